using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Security.Principal;
using System.Text;
using System.Threading;

namespace MorseRunnerStub
{
    // Pipe client to OpenShack's N1MM bridge (DEBUG/N1MMBridge.cs, pipe server).
    //  -> "HELLO <r1|r2>"   once per connection, so OpenShack knows which
    //     emulated port is talking
    //  -> "KEY F1" / "WPM 32" / "CALL <call>" / "BC QRN 5" / "AUDIO 800" ...
    //  <- "TX 1" / "TX 0"   from OpenShack, and nothing else
    // Entirely optional: with no OpenShack radio waiting, the pipe simply isn't
    // there and the stub behaves as it always did.  Outbound messages queue up
    // while the pipe is down and go out when it next connects.
    internal sealed class BridgeLink
    {
        private readonly string _pipeName;
        private readonly string _radio;

        private volatile bool _stop;
        private volatile bool _connected;
        private volatile bool _txActive;
        private Thread _connThread;

        // The transmitter is mechanical: once Morse Runner is told to send, it
        // goes to the air on its own schedule (~a quarter second), whether or
        // not the band controller has noticed.
        //
        // OpenShack turns TX on as soon as it hears the stub open its
        // transmitter, so there is a short window in which the rig is about to
        // come on but OpenShack has not said so yet.  After sending anything
        // that starts the transmitter we therefore ASSUME TX true locally, for a
        // short interval, until the controller's own answer arrives.  0.8 s is
        // comfortably more than OpenShack's turn-on latency and comfortably less
        // than anyone would call a long gap.
        private const long TxLatchMs = 800;
        private long _txPendingUntil;     // Stopwatch ticks; 0 = nothing pending

        public void MarkTxPending()
        {
            // The deadline is now plus 800 ms in Stopwatch ticks; with a 10 MHz frequency that is
            // 8,000,000 ticks. Calling it again while latched pushes the deadline out rather than
            // stacking.
            Interlocked.Exchange(
                ref _txPendingUntil,
                Stopwatch.GetTimestamp()
                + TxLatchMs * Stopwatch.Frequency / 1000);
        }

        /// <summary>
        /// Bounded at 2000 lines; once full, TryAdd in Send returns false at once and the newest
        /// line is dropped rather than blocking the window thread.
        /// </summary>
        private readonly BlockingCollection<string> _outbound
            = new BlockingCollection<string>(new ConcurrentQueue<string>(), 2000);

        public BridgeLink(string pipeName, string radio)
        {
            _pipeName = pipeName;
            _radio = radio;
        }

        // True when OpenShack is currently transmitting for OUR emulated radio.
        // Polled on every WM_GETTXSTATUS, so this is the feedback path to N1MM.
        //
        // ORed with the local pending latch: the rig is not keyed YET, but MR is
        // about to key it.
        public bool TxActive
        {
            get
            {
                // A real "TX 1" from the controller wins outright; the latch only matters before
                // that answer arrives.
                if (_txActive)
                    return true;
                long d = Interlocked.Read(ref _txPendingUntil);
                // Zero means no latch; otherwise TX reads true only until the stored deadline
                // passes, then falls back to the controller's state without anyone clearing it.
                return d != 0 && Stopwatch.GetTimestamp() < d;
            }
        }
        public bool Connected => _connected;

        public void Start()
        {
            _connThread = new Thread(ConnectionLoop) { IsBackground = true, Name = "BridgeLink" };
            _connThread.Start();
        }

        public void Stop()
        {
            _stop = true;
            // CompleteAdding makes later TryAdd calls throw, which Send swallows; the connection
            // loop still exits on the next check of _stop, within about 250 ms.
            try { _outbound.CompleteAdding(); } catch { }
        }

        public void Send(string line)
        {
            // Null lines are dropped here so the writer never emits an empty line for them.
            if (_stop || line == null) return;
            try { _outbound.TryAdd(line); } catch { }
        }

        private void ConnectionLoop()
        {
            // Keep trying, forever, for as long as the stub runs.  OpenShack may
            // launch us before it has created its pipe, or not at all this
            // session - either way we must be ready the moment it shows up.
            while (!_stop)
            {
                NamedPipeClientStream pipe = null;
                try
                {
                    pipe = new NamedPipeClientStream(".", _pipeName,
                        PipeDirection.InOut, PipeOptions.Asynchronous,
                        TokenImpersonationLevel.None);
                    // A 1.5 s timeout plus the 1 s sleep below gives one connection attempt
                    // roughly every 2.5 s while the pipe server is absent.
                    pipe.Connect(1500);

                    var writer = new StreamWriter(pipe, new UTF8Encoding(false)) { AutoFlush = true };
                    var reader = new StreamReader(pipe, new UTF8Encoding(false));
                    // Reading runs on its own thread because this thread blocks in TryTake; the
                    // reader ends by itself when the pipe breaks or is disposed.
                    var readThread = new Thread(() => ReadLoop(reader))
                    {
                        IsBackground = true,
                        Name = "BridgeLinkRead"
                    };
                    readThread.Start();

                    // Set before HELLO is written so a failure on that first write is still logged
                    // as a pipe error and a disconnect.
                    _connected = true;
                    Log.Line("[bridge] connected to OpenShack pipe \\\\.\\pipe\\" + _pipeName);
                    // HELLO must be the first line on every connection, ahead of any queued
                    // commands, so the server can tell which radio the following lines belong to.
                    writer.WriteLine("HELLO " + _radio);

                    while (!_stop && pipe.IsConnected)
                    {
                        string s;
                        // The 250 ms wait bounds how long a dropped pipe or a stop request goes
                        // unnoticed between outbound lines.
                        if (_outbound.TryTake(out s, 250))
                            writer.WriteLine(s);
                    }
                }
                catch (TimeoutException)
                {
                    // OpenShack isn't running - the normal case, not an error.
                }
                catch (Exception ex)
                {
                    if (_connected)
                        Log.Line("[bridge] pipe write error: " + ex.Message);
                }
                finally
                {
                    if (_connected)
                        Log.Line("[bridge] disconnected from OpenShack pipe");
                    _connected = false;
                    // TX from a lost connection is cleared so a disconnect never leaves the logger
                    // seeing a keyed rig; the pending latch is left to expire on its own.
                    _txActive = false;
                    // Disposing the pipe also breaks the read thread out of ReadLoop.
                    try { pipe?.Dispose(); } catch { }
                }

                if (!_stop)
                    Thread.Sleep(1000);
            }
        }

        private void ReadLoop(StreamReader reader)
        {
            try
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    // Only lines starting "TX " with at least one more character are acted on;
                    // anything else from the pipe is ignored.
                    if (line.Length >= 4 && line[0] == 'T' && line[1] == 'X' && line[2] == ' ')
                    {
                        // Any character other than '1' counts as off, so "TX 0" and malformed
                        // values both clear TX.
                        bool on = line[3] == '1';
                        _txActive = on;
                        if (on)
                            Interlocked.Exchange(ref _txPendingUntil, 0);   // the controller has answered
                    }
                }
            }
            catch { /* dead pipe - connection loop will notice and reconnect */ }
        }
    }
}
