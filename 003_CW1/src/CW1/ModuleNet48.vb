Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace CW1

''' <summary>
''' The few .NET 5+ APIs that the code uses and net48 lacks, in one place. Instance members
''' come as extension methods (the calls stay as written); static ones are called here by name.
''' </summary>
Public Module ModuleNet48

    Private ReadOnly _sharedRandom As New ThreadLocal(Of Random)(Function() New Random(Guid.NewGuid().GetHashCode()))
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _tickBase As Long = Environment.TickCount

    ''' <summary>Random.Shared: one generator a thread, safe to call from any thread.</summary>
    Public ReadOnly Property SharedRandom As Random
        Get
            Return _sharedRandom.Value
        End Get
    End Property

    ''' <summary>Environment.TickCount64: milliseconds that never wrap.</summary>
    Public ReadOnly Property TickCount64 As Long
        Get
            Return _tickBase + _clock.ElapsedMilliseconds
        End Get
    End Property

    Public Function Clamp(value As Integer, min As Integer, max As Integer) As Integer
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Public Function Clamp(value As Long, min As Long, max As Long) As Long
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Public Function Clamp(value As Single, min As Single, max As Single) As Single
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Public Function Clamp(value As Double, min As Double, max As Double) As Double
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Public Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Public Function FromHexString(hex As String) As Byte()
        If hex.Length Mod 2 <> 0 Then Throw New FormatException("Hex string has an odd length.")
        Dim result(hex.Length \ 2 - 1) As Byte
        For i = 0 To result.Length - 1
            result(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return result
    End Function

    Public Function ToHexString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    ''' <summary>RandomNumberGenerator.GetBytes(count).</summary>
    Public Function RandomBytes(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Using rng = Global.System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return bytes
    End Function

    ''' <summary>File.Move(source, target, overwrite).</summary>
    Public Sub MoveFile(source As String, target As String, overwrite As Boolean)
        If overwrite AndAlso File.Exists(target) Then File.Delete(target)
        File.Move(source, target)
    End Sub

    ''' <summary>TextBox.PlaceholderText: a grey hint inside the box while it is empty and not focused.</summary>
    Public Sub SetPlaceholderText(box As TextBox, text As String)
        Dim hint As New Label With {.Text = text, .AutoSize = True, .ForeColor = SystemColors.GrayText,
                                    .BackColor = Color.Transparent, .Location = New Point(1, 1), .Cursor = Cursors.IBeam}
        Dim update = Sub() hint.Visible = box.TextLength = 0 AndAlso Not box.Focused
        AddHandler hint.Click, Sub() box.Focus()
        AddHandler box.TextChanged, Sub() update()
        AddHandler box.GotFocus, Sub() update()
        AddHandler box.LostFocus, Sub() update()
        AddHandler box.FontChanged, Sub() hint.Font = box.Font
        hint.Font = box.Font
        box.Controls.Add(hint)
        update()
    End Sub

    <Extension>
    Public Async Function WaitAsync(task As Task, timeout As TimeSpan) As Task
        If Await Task.WhenAny(task, Task.Delay(timeout)).ConfigureAwait(False) IsNot task Then Throw New TimeoutException()
        Await task.ConfigureAwait(False)
    End Function

    <Extension>
    Public Async Function WaitAsync(Of T)(task As Task(Of T), timeout As TimeSpan) As Task(Of T)
        If Await Task.WhenAny(task, Task.Delay(timeout)).ConfigureAwait(False) IsNot task Then Throw New TimeoutException()
        Return Await task.ConfigureAwait(False)
    End Function

    <Extension>
    Public Async Function WaitAsync(task As Task, timeout As TimeSpan, ct As CancellationToken) As Task
        Using linked = CancellationTokenSource.CreateLinkedTokenSource(ct)
            If Await Task.WhenAny(task, Task.Delay(timeout, linked.Token)).ConfigureAwait(False) IsNot task Then
                ct.ThrowIfCancellationRequested()
                Throw New TimeoutException()
            End If
            linked.Cancel()
        End Using
        Await task.ConfigureAwait(False)
    End Function

    <Extension>
    Public Async Function WaitAsync(task As Task, ct As CancellationToken) As Task
        If Await Task.WhenAny(task, Task.Delay(Timeout.Infinite, ct)).ConfigureAwait(False) IsNot task Then ct.ThrowIfCancellationRequested()
        Await task.ConfigureAwait(False)
    End Function

    <Extension>
    Public Async Function WaitAsync(Of T)(task As Task(Of T), ct As CancellationToken) As Task(Of T)
        If Await Task.WhenAny(task, Task.Delay(Timeout.Infinite, ct)).ConfigureAwait(False) IsNot task Then ct.ThrowIfCancellationRequested()
        Return Await task.ConfigureAwait(False)
    End Function

    <Extension>
    Public Async Function WaitAsync(Of T)(task As Task(Of T), timeout As TimeSpan, ct As CancellationToken) As Task(Of T)
        If Await Task.WhenAny(task, Task.Delay(timeout, ct)).ConfigureAwait(False) IsNot task Then
            ct.ThrowIfCancellationRequested()
            Throw New TimeoutException()
        End If
        Return Await task.ConfigureAwait(False)
    End Function

    <Extension>
    Public Function Split(text As String, separator As Char, options As StringSplitOptions) As String()
        Return text.Split(New Char() {separator}, options)
    End Function

    <Extension>
    Public Function Contains(text As String, value As String, comparison As StringComparison) As Boolean
        Return text.IndexOf(value, comparison) >= 0
    End Function

    <Extension>
    Public Sub Clear(Of T)(queue As ConcurrentQueue(Of T))
        Dim item As T = Nothing
        While queue.TryDequeue(item)
        End While
    End Sub

    ''' <summary>The cancellable accept: cancelling stops the listener, as the callers do on shutdown.</summary>
    <Extension>
    Public Async Function AcceptTcpClientAsync(listener As TcpListener, ct As CancellationToken) As Task(Of TcpClient)
        Using ct.Register(Sub() listener.Stop())
            Try
                Return Await listener.AcceptTcpClientAsync().ConfigureAwait(False)
            Catch ex As Exception When ct.IsCancellationRequested
                Throw New OperationCanceledException(ct)
            End Try
        End Using
    End Function

    <Extension>
    Public Async Function ReceiveAsync(client As UdpClient, ct As CancellationToken) As Task(Of UdpReceiveResult)
        Return Await client.ReceiveAsync().WaitAsync(ct).ConfigureAwait(False)
    End Function

    <Extension>
    Public Async Function ConnectAsync(client As TcpClient, host As String, port As Integer, ct As CancellationToken) As Task
        Using ct.Register(Sub() client.Close())
            Try
                Await client.ConnectAsync(host, port).ConfigureAwait(False)
            Catch ex As Exception When ct.IsCancellationRequested
                Throw New OperationCanceledException(ct)
            End Try
        End Using
    End Function

    <Extension>
    Public Function ReadAsStreamAsync(content As HttpContent, ct As CancellationToken) As Task(Of Stream)
        Return content.ReadAsStreamAsync()
    End Function

    <Extension>
    Public Sub AddOrUpdate(Of TKey As Class, TValue As Class)(table As ConditionalWeakTable(Of TKey, TValue), key As TKey, value As TValue)
        table.Remove(key)
        table.Add(key, value)
    End Sub

    Private _deviceDpiMissing As Boolean

    ''' <summary>Control.DeviceDpi, which Mono's forms lack; they draw at 96 DPI.</summary>
    Public Function DeviceDpiOf(control As Control) As Integer
        If Not _deviceDpiMissing Then
            Try
                Return ReadDeviceDpi(control)
            Catch ex As MissingMethodException
                _deviceDpiMissing = True
            End Try
        End If
        Return 96
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function ReadDeviceDpi(control As Control) As Integer
        Return control.DeviceDpi
    End Function

End Module

End Namespace
