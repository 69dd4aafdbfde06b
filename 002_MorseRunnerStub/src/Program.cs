using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using static MorseRunnerStub.Native;

namespace MorseRunnerStub
{
    internal static class Program
    {
        // Held for the process lifetime: if the GC collects the wrapper delegate,
        // Windows calls through a dangling function pointer and the process dies
        // silently -- no window, no crash dialog, nothing.
        private static WndProc _wndProcDelegate;

        // OpenShack side of the interface.  The stub is spawned per port with
        // "-r1" / "-r2" to pick the window title; the pipe is shared and the
        // stub announces which radio it speaks for in its HELLO line.
        private static BridgeLink _bridge;
        private const string BridgePipeName = "OpenShack.N1MMBridge";

        // How long to keep a stub's log files before the next stub removes them.
        // Assessment sessions are short and a stub start is a one-off event, so
        // a week of logs is plenty to work out what happened -- and the folder
        // would otherwise fill up with one file per stub ever run.
        private const int LogRetentionDays = 7;

        /// <summary>
        /// Single-threaded apartment for the Win32 message loop; window procedure calls arrive on
        /// this thread.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // Raw Win32: no Application.Run, no message loop framework.

            // A new file for every run.  Overwriting on start threw away the only
            // record of the run in which the failure occurred.
            string runId = DateTime.Now.ToString("yyyyMMdd_HHmmss");
            // Run id plus process id keeps two stubs started in the same second, one per radio,
            // from sharing a file.
            Log.Init(Path.Combine(PrepareLogFolder(),
                "MorseRunnerStub_" + runId + "_" + Process.GetCurrentProcess().Id + ".log"));
            Log.Line("=== MorseRunnerStub started (raw Win32) ===");
            Log.Line("exe:  " + Process.GetCurrentProcess().MainModule.FileName);
            Log.Line("args: [" + string.Join(" ", args) + "]");
            Log.Line("pid:  " + Process.GetCurrentProcess().Id);

            string radioSuffix = "";
            foreach (string a in args)
            {
                // The last -r1 or -r2 argument wins; with neither, the form title is just "Morse
                // Runner" and the HELLO line still says r1.
                if (string.Equals(a, "-r1", StringComparison.OrdinalIgnoreCase)) radioSuffix = ":  R1";
                else if (string.Equals(a, "-r2", StringComparison.OrdinalIgnoreCase)) radioSuffix = ":  R2";
            }
            string formTitle = "Morse Runner" + radioSuffix;
            IntPtr hInstance = Native.GetModuleHandle(null);
            // Stored in the static field before its function pointer is taken so the delegate
            // stays reachable for the whole message loop.
            _wndProcDelegate = WindowProc;

            var wc = new WNDCLASS
            {
                lpfnWndProc = Marshal.GetFunctionPointerForDelegate(_wndProcDelegate),
                hInstance = hInstance,
                lpszClassName = "TMorseRunnerStubWindow",
            };

            // RegisterClass returns zero on failure; the class must exist before either window can
            // be created with it.
            if (RegisterClass(ref wc) == 0)
            {
                Log.Line("FATAL: RegisterClass failed, err=" + Marshal.GetLastWin32Error());
                Log.Close();
                return;
            }

            // Two top-level windows of the same class:
            //   APP  "Morse Runner"        N1MM FindWindow's this by exact name
            //   FORM "Morse Runner:  R1"   the keying target, which N1MM polls
            //        with WM_GETTXSTATUS
            IntPtr appWnd = CreateWindowEx(0, wc.lpszClassName, "Morse Runner",
                WS_OVERLAPPEDWINDOW, 0, 0, 300, 200, IntPtr.Zero, IntPtr.Zero, hInstance, IntPtr.Zero);
            // FORM must have the desktop as parent - N1MM's FindWindow(NULL, "Morse Runner ...")
            // walks top-level windows only.
            IntPtr formWnd = CreateWindowEx(0, wc.lpszClassName, formTitle,
                WS_OVERLAPPEDWINDOW, 0, 0, 300, 200, IntPtr.Zero, IntPtr.Zero, hInstance, IntPtr.Zero);

            // Only the FORM handle is checked; a failed APP window leaves a zero handle that is
            // still registered as "APP" below.
            if (formWnd == IntPtr.Zero)
            {
                Log.Line("FATAL: CreateWindowEx failed, err=" + Marshal.GetLastWin32Error());
                Log.Close();
                return;
            }

            WindowTag.Register(formWnd, "FORM");
            WindowTag.Register(appWnd, "APP");
            Log.Line(string.Format("windows: FORM=0x{0:X} '{1}'   APP=0x{2:X} 'Morse Runner'",
                formWnd.ToInt64(), formTitle, appWnd.ToInt64()));

            // Self-check the same way N1MM will reach us.
            IntPtr found = FindWindow(null, formTitle);
            Log.Line(string.Format("self FindWindow(NULL, '{0}') -> 0x{1:X}  (N1MM uses this exact call)",
                formTitle, found.ToInt64()));

            _bridge = new BridgeLink(BridgePipeName, radioSuffix == ":  R2" ? "r2" : "r1");
            _bridge.Start();
            Log.Line("bridge link started -> pipe \\\\.\\pipe\\" + BridgePipeName);

            // Timer id 1 fires WM_TIMER every 60,000 ms, driving the heartbeat and periodic
            // counter dump.
            SetTimer(formWnd, new IntPtr(1), 60000, IntPtr.Zero);

            MSG msg;
            // GetMessage returns 0 after PostQuitMessage and -1 on error; both end the loop.
            while (GetMessage(out msg, IntPtr.Zero, 0, 0) > 0)
            {
                // Log every keyboard and WM_APP-range message that arrives, regardless of which window.
                // Answers: "does our window even receive messages" + "what do we see there".
                uint m = msg.message;
                // 0x0100-0x0109 is WM_KEYDOWN through WM_UNICHAR; 0x8000-0x8FFF is the WM_APP
                // range used by the logger. Messages sent with SendMessage bypass this loop and
                // show up only in WindowProc.
                if ((m >= WM_KEYDOWN && m <= 0x0109) || (m >= WM_APP && m <= 0x8FFF))
                    Log.Line(string.Format("[LOOP] msg=0x{0:X} hwnd=0x{1:X} wParam=0x{2:X} lParam=0x{3:X}",
                        m, msg.hwnd.ToInt64(), msg.wParam.ToInt64(), msg.lParam.ToInt64()));

                TranslateMessage(ref msg);
                DispatchMessage(ref msg);
            }

            // The bridge is stopped before the log closes so its final disconnect line can still
            // be written, though the background thread may not get there before exit.
            _bridge?.Stop();
            WindowTag.DumpAllCounters("final");
            Log.Line("=== MorseRunnerStub exiting ===");
            Log.Close();
        }

        // Where this stub's log files live, and housekeeping: a stub start is an
        // event, not a stream, so the folder must not grow without bound.
        //
        // Called BEFORE the log file is opened, and MUST NOT THROW - an
        // exception here happens before Log.Init and would take the whole stub
        // down with it.
        private static string PrepareLogFolder()
        {
            try
            {
                string folder = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "OpenShack", "DEBUG", "N1MMBridge");
                Directory.CreateDirectory(folder);

                // Each start owns its own file, so the one we are about to write
                // to is always fine to examine later.  Only stub logs are pruned -
                // other files in the folder are left alone.
                DateTime cutoff = DateTime.Now.AddDays(-LogRetentionDays);
                // The pattern matches only this stub's own file names, so other logs in the shared
                // folder are never pruned.
                foreach (string old in Directory.GetFiles(folder, "MorseRunnerStub_*.log"))
                {
                    try
                    {
                        // A file still being written by another running stub has a recent write
                        // time and so stays.
                        if (File.GetLastWriteTime(old) < cutoff)
                            File.Delete(old);
                    }
                    catch { /* nothing we can do about one file - keep the stub running */ }
                }
                return folder;
            }
            catch
            {
                // Logging must never be able to stop the stub starting.
                return AppDomain.CurrentDomain.BaseDirectory;
            }
        }

        private static IntPtr WindowProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            WindowTag tag = WindowTag.For(hWnd);

            switch (msg)
            {
                // Both windows answer this, so it works whichever handle the logger found.
                case 32780: // WM_GETTXSTATUS
                    tag.TxStatusCount++;
                    // This single integer is the whole of the rig-keying path: N1MM's
                    // PTT is pure polling, and a nonzero return is "transmitting".
                    // OpenShack relays which emulated radio is being keyed in, here.
                    bool tx = _bridge != null && _bridge.TxActive;
                    // Logs the first 10 polls, then every 200th, because the logger polls
                    // continuously and full logging would flood the file.
                    if (tag.TxStatusCount <= 10 || tag.TxStatusCount % 200 == 0)
                        Log.Line(string.Format("[{0}] WM_GETTXSTATUS (#{1}) -> returning {2}", tag.Name, tag.TxStatusCount, tx ? 1 : 0));
                    return tx ? new IntPtr(1) : IntPtr.Zero;

                case WM_COPYDATA:
                    // N1MM helper.exe speaks this: strings in and out.
                    // lParam -> COPYDATASTRUCT { dwData (message type), cbData, lpData }.
                    HandleCopyData(tag, lParam);
                    // Returning nonzero tells the sender the data was handled, even when decoding
                    // failed or no verb matched.
                    return new IntPtr(1);   // "accepted"

                case WM_TIMER:
                    Log.Line(string.Format("[{0}] heartbeat", tag.Name));
                    WindowTag.DumpAllCounters("periodic");
                    return IntPtr.Zero;

                case WM_DESTROY:
                    Log.Line(string.Format("[{0}] WM_DESTROY", tag.Name));
                    // Destroying either window ends the whole process, because both share this
                    // window procedure.
                    PostQuitMessage(0);
                    return IntPtr.Zero;

                case WM_CLOSE:
                    Log.Line(string.Format("[{0}] WM_CLOSE -> quitting", tag.Name));
                    PostQuitMessage(0);
                    return IntPtr.Zero;

                default:
                    // N1MM's own messages (WM_CQWW 32771, WM_SETBC 32790, ...).
                    // This is where named-window FindWindow + SendMessage is supposed to land.
                    if (msg >= WM_APP && msg <= 0x8FFF)
                    {
                        string extra = "";
                        if (msg == 32790) // WM_SETBC
                            extra = string.Format("  [sub={0} value={1}]",
                                MsgNames.App((int)wParam), lParam.ToInt64());
                        Log.Line(string.Format("[{0}] {1} wParam=0x{2:X} lParam=0x{3:X}{4}",
                            tag.Name, MsgNames.App((int)msg), wParam.ToInt64(), lParam.ToInt64(), extra));

                        // N1MM's radio commands become OpenShack bridge verbs:
                        // the CW each one generates arrives separately as WM_COPYDATA.
                        ForwardApp((int)msg, wParam, lParam);

                        if (msg == 32797) // WM_END
                        {
                            Log.Line(string.Format("[{0}] WM_END received -> quitting", tag.Name));
                            PostQuitMessage(0);
                            return IntPtr.Zero;
                        }

                        return IntPtr.Zero;  // "accepted"
                    }
                    // Keyboard reaching the form is logged, and every key-down is
                    // passed on to OpenShack as a KEY verb.
                    if (msg == WM_KEYDOWN || msg == WM_KEYUP || msg == WM_SYSKEYDOWN)
                    {
                        string kind;
                        switch (msg)
                        {
                            case WM_KEYUP: kind = "WM_KEYUP"; break;
                            case WM_SYSKEYDOWN: kind = "WM_SYSKEYDOWN"; break;
                            default: kind = "WM_KEYDOWN"; break;
                        }
                        Log.Line(string.Format("[{0}] {1} {2} lParam=0x{3:X}",
                            tag.Name, kind, MsgNames.Vk(wParam.ToInt64()), lParam.ToInt64()));
                        // Only plain key-downs are forwarded; key-ups and system keys are logged
                        // but not sent.
                        if (msg == WM_KEYDOWN)
                        {
                            // Keys that start the transmitter latch TX locally
                            // until OpenShack reports the rig is on.
                            if (Wire.WaitsForTx(wParam.ToInt64()) && _bridge != null)
                            {
                                // The latch is set before the KEY line is queued so a status poll
                                // arriving in between already reads as transmitting.
                                _bridge.MarkTxPending();
                                Log.Line(string.Format("[{0}] send key -> TX latched until DX Arena reports TX", tag.Name));
                            }
                            _bridge?.Send("KEY " + Wire.Key(wParam.ToInt64()));
                        }
                        return DefWindowProc(hWnd, msg, wParam, lParam);
                    }
                    if (msg == WM_CHAR || msg == WM_SYSCHAR)
                    {
                        Log.Line(string.Format("[{0}] {1} '{2}' (0x{3:X})",
                            tag.Name, msg == WM_CHAR ? "WM_CHAR" : "WM_SYSCHAR",
                            (char)wParam.ToInt64(), wParam.ToInt64()));
                        return DefWindowProc(hWnd, msg, wParam, lParam);
                    }
                    tag.CountOther(msg);
                    return DefWindowProc(hWnd, msg, wParam, lParam);
            }
        }

        private static void HandleCopyData(WindowTag tag, IntPtr lParam)
        {
            try
            {
                // The struct is read from the sender's memory, which Windows maps in only for the
                // length of this SendMessage.
                var data = (COPYDATASTRUCT)Marshal.PtrToStructure(lParam, typeof(COPYDATASTRUCT));
                int type = (int)data.dwData;
                string payload = "";
                string rawBytes = "";
                if (data.lpData != IntPtr.Zero && data.cbData > 0)
                {
                    // N1MM writes a plain C string (ANSI code page) into lpData, no length - trust cbData only as upper bound.
                    // Defensive cap: if cbData is garbage, don't let one bad field take the whole process down.
                    int cap = Math.Min(data.cbData, 512);
                    byte[] buf = new byte[cap];
                    Marshal.Copy(data.lpData, buf, 0, cap);
                    int nul = Array.IndexOf(buf, (byte)0);
                    // Without a terminator in the first cap bytes, all cap bytes become the
                    // payload.
                    if (nul < 0) nul = cap;
                    // Encoding.Default is the system ANSI code page on .NET Framework, matching a
                    // C string from the sender.
                    payload = Encoding.Default.GetString(buf, 0, nul);
                    var hex = new StringBuilder();
                    // Only the first 32 bytes go to the hex dump to keep each log line short.
                    for (int i = 0; i < Math.Min(cap, 32); i++) hex.AppendFormat("{0:X2} ", buf[i]);
                    rawBytes = hex.ToString().TrimEnd();
                }
                Log.Line(string.Format("[{0}] WM_COPYDATA dwData={1} cbData={2} payload='{3}' bytes=[{4}]",
                    tag.Name, MsgNames.App(type), data.cbData, payload, rawBytes));

                string verb = Wire.CopyVerb(type);
                if (verb != null)
                    _bridge?.Send(verb + " " + payload);
            }
            catch (Exception ex)
            {
                Log.Line(string.Format("[{0}] WM_COPYDATA decode error: {1}", tag.Name, ex.Message));
            }
        }

        private static void ForwardApp(int msg, IntPtr wParam, IntPtr lParam)
        {
            if (_bridge == null) return;
            switch (msg)
            {
                case 32771:  /* WM_CQWW */       _bridge.Send("START CQWW");  break;
                case 32772:  /* WM_CQWPX */      _bridge.Send("START CQWPX"); break;
                case 32770:  /* WM_STOP */       _bridge.Send("STOP");        break;
                case 32797:  /* WM_END */        _bridge.Send("END");         break;
                case 32779:  /* WM_SETAUDIO */   _bridge.Send("AUDIO " + lParam.ToInt64()); break;
                case 32790:  /* WM_SETBC */
                    string sub = Wire.BcName((int)wParam);
                    // Unrecognised sub-messages are dropped rather than sent with no name.
                    if (sub != null) _bridge.Send("BC " + sub + " " + lParam.ToInt64());
                    break;
                case 32791:  /* WM_RITUP */      _bridge.Send("RIT UP");   break;
                case 32792:  /* WM_RITDOWN */    _bridge.Send("RIT DOWN"); break;
                case 32793:  /* WM_VOLUMEUP */   _bridge.Send("VOL UP");   break;
                case 32794:  /* WM_VOLUMEDOWN */ _bridge.Send("VOL DOWN"); break;
                case 32795:  /* WM_BWUP */       _bridge.Send("BW UP");    break;
                case 32796:  /* WM_BWDOWN */     _bridge.Send("BW DOWN");  break;
                case 32800:  /* WM_PITCHUP */    _bridge.Send("PITCH UP");   break;
                case 32801:  /* WM_PITCHDOWN */  _bridge.Send("PITCH DOWN"); break;
            }
        }

    }

    // The pipe < > window mappings, named once: the verbs OpenShack's bridge
    // speaks, and which Morse Runner key each key-down maps to.
    internal static class Wire
    {
        // WM_COPYDATA message types whose string goes on to the bridge, and the
        // verb each is sent as.
        public static string CopyVerb(int type)
        {
            switch (type)
            {
                case 32778:           return "WPM";        // WM_SETCWSPEED
                case 32773:           return "MYCALL";     // WM_SETMYCALL
                case 32774:           return "MYZONE";     // WM_SETMYZONE
                case 32784:           return "ACTIVITY";   // WM_SETACTIVITY
                case 32798:           return "DURATION";   // helper's N1MM_DURATION
                case 32802:           return "PITCH";      // WM_PITCHSET
                case 32781:           return "MSGCQ";      // WM_SETMSGCQ
                case 32783:           return "MSGTU";      // WM_SETMSGTU
                case 32782:           return "MSGNR";      // WM_SETMSGNR
                case 32775:           return "CALL";       // WM_SETCALL
                case 32776:           return "RST";        // WM_SETRST
                case 32777:           return "NR";         // WM_SETNR
                default:              return null;
            }
        }

        public static string BcName(int sub)
        {
            switch (sub)
            {
                case 32785: return "QRN";      // WM_SETQRN
                case 32786: return "QRM";      // WM_SETQRM
                case 32787: return "QSB";      // WM_SETQSB
                case 32788: return "FLUTTER";  // WM_SETFLUTTER
                case 32789: return "LIDS";     // WM_SETLIDS
                default:    return null;
            }
        }

        // Keys that make Morse Runner start transmitting; all other keys just
        // need the controller told what the operator did.
        public static bool WaitsForTx(long vk)
        {
            switch (vk)
            {
                case VK_INSERT:
                case VK_ADD:
                case VK_F1: case VK_F2: case VK_F4: case VK_F5:
                case VK_F6: case VK_F7:
                    return true;
                default: return false;
            }
        }

        public static string Key(long vk)
        {
            var fn = vk - Native.VK_F1;
            // VK_F1 through VK_F12 are consecutive codes, so an offset of 0-11 becomes "F1" to
            // "F12".
            if (fn >= 0 && fn <= 11) return "F" + (fn + 1);
            switch (vk)
            {
                case Native.VK_ESCAPE: return "ESCAPE";
                case 45: return "INSERT";
                case 107: return "ADD";
                case 186: return "SEMICOLON";
                case 13: return "RETURN";
                // Unmapped keys still go out as "VK" plus two or more hex digits so the controller
                // sees every key-down.
                default: return "VK" + vk.ToString("X2");
            }
        }
    }

    // WindowProc-side bookkeeping, per window (the stub has two).
    internal sealed class WindowTag
    {
        /// <summary>
        /// Not locked: it is filled before the bridge starts and used only on the window thread.
        /// </summary>
        private static readonly System.Collections.Generic.Dictionary<IntPtr, WindowTag> Map
            = new System.Collections.Generic.Dictionary<IntPtr, WindowTag>();
        /// <summary>
        /// Messages for a handle never registered, such as those arriving during CreateWindowEx
        /// before Register runs, are all counted under this shared "?" tag.
        /// </summary>
        private static readonly WindowTag Unknown = new WindowTag("?");

        public string Name { get; }
        public int TxStatusCount;
        private readonly System.Collections.Generic.Dictionary<uint, int> _otherCounts
            = new System.Collections.Generic.Dictionary<uint, int>();

        private WindowTag(string name) { Name = name; }

        public static void Register(IntPtr hWnd, string name) => Map[hWnd] = new WindowTag(name);
        public static WindowTag For(IntPtr hWnd) => Map.TryGetValue(hWnd, out var t) ? t : Unknown;

        public void CountOther(uint msg)
        {
            _otherCounts.TryGetValue(msg, out int n);
            _otherCounts[msg] = n + 1;
        }

        public static void DumpAllCounters(string reason)
        {
            foreach (var t in Map.Values) t.Dump(reason);
        }

        private void Dump(string reason)
        {
            if (TxStatusCount > 0)
                Log.Line(string.Format("[{0}] WM_GETTXSTATUS total so far: {1} ({2})", Name, TxStatusCount, reason));
            if (_otherCounts.Count > 0)
            {
                var sb = new StringBuilder();
                foreach (var kv in _otherCounts)
                {
                    if (sb.Length > 0) sb.Append(", ");
                    sb.AppendFormat("0x{0:X}={1}", kv.Key, kv.Value);
                }
                Log.Line(string.Format("[{0}] unlogged message counts ({1}): {2}", Name, reason, sb.ToString()));
            }
        }
    }

    internal static class MsgNames
    {
        // N1MM's own WM_APP+n values.
        private static readonly System.Collections.Generic.Dictionary<int, string> AppMap =
            new System.Collections.Generic.Dictionary<int, string>
            {
                { 32770, "WM_STOP" }, { 32771, "WM_CQWW" }, { 32772, "WM_CQWPX" },
                { 32773, "WM_SETMYCALL" }, { 32774, "WM_SETMYZONE" },
                { 32775, "WM_SETCALL" }, { 32776, "WM_SETRST" }, { 32777, "WM_SETNR" },
                { 32778, "WM_SETCWSPEED" }, { 32779, "WM_SETAUDIO" },
                { 32780, "WM_GETTXSTATUS" }, { 32781, "WM_SETMSGCQ" },
                { 32782, "WM_SETMSGNR" }, { 32783, "WM_SETMSGTU" },
                { 32784, "WM_SETACTIVITY" }, { 32785, "WM_SETQRN" },
                { 32786, "WM_SETQRM" }, { 32787, "WM_SETQSB" },
                { 32788, "WM_SETFLUTTER" }, { 32789, "WM_SETLIDS" },
                { 32790, "WM_SETBC" },
                { 32791, "WM_RITUP" }, { 32792, "WM_RITDOWN" },
                { 32793, "WM_VOLUMEUP" }, { 32794, "WM_VOLUMEDOWN" },
                { 32795, "WM_BWUP" }, { 32796, "WM_BWDOWN" },
                { 32797, "WM_END" }, { 32798, "WM_SETDURATION" },
                { 32799, "WM_SETFREQUENCY" },
                { 32800, "WM_PITCHUP" }, { 32801, "WM_PITCHDOWN" },
                { 32802, "WM_PITCHSET" },
            };

        public static string App(int msg)
        {
            return AppMap.TryGetValue(msg, out string name) ? name : string.Format("WM_APP+0x{0:X}", msg - WM_APP);
        }

        private static readonly System.Collections.Generic.Dictionary<int, string> VkMap =
            new System.Collections.Generic.Dictionary<int, string>
            {
                { Native.VK_BACK, "VK_BACK" }, { Native.VK_TAB, "VK_TAB" }, { Native.VK_RETURN, "VK_RETURN" },
                { Native.VK_ESCAPE, "VK_ESCAPE" }, { Native.VK_SPACE, "VK_SPACE" },
                { Native.VK_PRIOR, "VK_PRIOR" }, { Native.VK_NEXT, "VK_NEXT" }, { Native.VK_END, "VK_END" },
                { Native.VK_HOME, "VK_HOME" }, { Native.VK_LEFT, "VK_LEFT" }, { Native.VK_UP, "VK_UP" },
                { Native.VK_RIGHT, "VK_RIGHT" }, { Native.VK_DOWN, "VK_DOWN" },
                { Native.VK_INSERT, "VK_INSERT" }, { Native.VK_DELETE, "VK_DELETE" },
                { Native.VK_ADD, "VK_ADD" }, { Native.VK_OEM_1, "VK_OEM_1(;)" }, { Native.VK_OEM_PLUS, "VK_OEM_PLUS" },
                { Native.VK_F1, "VK_F1" }, { Native.VK_F2, "VK_F2" }, { Native.VK_F3, "VK_F3" },
                { Native.VK_F4, "VK_F4" }, { Native.VK_F5, "VK_F5" }, { Native.VK_F6, "VK_F6" },
                { Native.VK_F7, "VK_F7" }, { Native.VK_F8, "VK_F8" }, { Native.VK_F9, "VK_F9" },
                { Native.VK_F10, "VK_F10" }, { Native.VK_F11, "VK_F11" }, { Native.VK_F12, "VK_F12" },
            };

        public static string Vk(long vk)
        {
            if (VkMap.TryGetValue((int)vk, out var name)) return name;
            // 0x30-0x39 and 0x41-0x5A are the digit and letter keys, whose codes equal their ASCII
            // characters.
            if (vk >= 0x30 && vk <= 0x5A) return "VK '" + (char)vk + "'";  // 0-9, A-Z
            return string.Format("VK 0x{0:X2}", vk);
        }
    }

    internal static class Log
    {
        private static readonly object Gate = new object();
        private static StreamWriter _writer;

        public static void Init(string path)
        {
            // false overwrites; each run already gets a unique file name. AutoFlush keeps the log
            // intact if the process dies.
            _writer = new StreamWriter(path, false, new UTF8Encoding(false)) { AutoFlush = true };
        }

        public static void Line(string text)
        {
            lock (Gate)
            {
                // Lines written before Init or after Close are dropped silently, which lets the
                // bridge thread log after shutdown.
                if (_writer == null) return;
                _writer.WriteLine("{0:HH:mm:ss.fff}  {1}", DateTime.Now, text);
            }
        }

        public static void Close()
        {
            lock (Gate)
            {
                if (_writer != null)
                {
                    _writer.Flush();
                    _writer.Close();
                    _writer = null;
                }
            }
        }
    }
}
