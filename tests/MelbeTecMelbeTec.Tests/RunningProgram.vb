Imports System.Configuration
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built program, started from src/bin/Debug under a pseudo-terminal as a user starts it, with
''' a connection to it as the terminal on port 18101.
''' </summary>
Friend NotInheritable Class RunningProgram
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "bin", "Debug"))
    Private ReadOnly _process As Process
    Private ReadOnly _output As New StringBuilder()
    Private _terminal As TcpClient
    Private _reader As StreamReader
    Private _writer As StreamWriter

    Public Sub New()
        Dim start As New ProcessStartInfo("script", "-qec ""mono MelbeTecMelbeTec.exe"" /dev/null") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' Mono's console needs a terminal type that reads keys, whatever the caller's is.
        start.EnvironmentVariables("TERM") = "xterm"
        _process = Process.Start(start)
        AddHandler _process.OutputDataReceived, Sub(sender, e)
                                                    SyncLock _output
                                                        _output.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        _process.BeginOutputReadLine()
        WaitFor("SubscribeResult - Success")
    End Sub

    Public Shared Function Setting(key As String) As String
        Return ConfigurationManager.OpenExeConfiguration(Path.Combine(Folder, "MelbeTecMelbeTec.exe")).AppSettings.Settings(key).Value
    End Function

    Public ReadOnly Property Output As String
        Get
            SyncLock _output
                Return _output.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits until the program has printed the text, and returns all it printed.</summary>
    Public Function WaitFor(text As String) As String
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do Until Output.Contains(text)
            If DateTime.Now > deadline Then Throw New TimeoutException("No """ & text & """ in:" & vbLf & Output)
            Threading.Thread.Sleep(50)
        Loop
        Return Output
    End Function

    ''' <summary>Sends one request line as the terminal and returns the reply line.</summary>
    Public Function Send(request As String) As String
        If _terminal Is Nothing Then
            _terminal = New TcpClient("127.0.0.1", 18101) With {.ReceiveTimeout = 20000}
            _reader = New StreamReader(_terminal.GetStream(), New UTF8Encoding(False))
            _writer = New StreamWriter(_terminal.GetStream(), New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
        End If
        _writer.WriteLine(request)
        Return _reader.ReadLine()
    End Function

    ''' <summary>Connects as the till on the TillPort setting; a reader of its lines is handed back too.</summary>
    Public Shared Function ConnectTill(ByRef lines As StreamReader) As TcpClient
        Dim till As New TcpClient("127.0.0.1", CInt(Setting("TillPort"))) With {.ReceiveTimeout = 20000}
        lines = New StreamReader(till.GetStream(), Encoding.ASCII)
        ' The program takes the till on in the background.
        Threading.Thread.Sleep(500)
        Return till
    End Function

    ''' <summary>Presses a key, as the program asks, and waits for it to exit.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _terminal IsNot Nothing Then _terminal.Close()
        _process.StandardInput.Write("x")
        _process.StandardInput.Flush()
        If Not _process.WaitForExit(20000) Then _process.Kill()
        _process.WaitForExit()
    End Sub
End Class
