Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Runs the built program as its users do, `mono MojERacun.exe <URL>` on the display that
' xvfb-run gives, in a copy of its output folder, with buttons clicked through xdotool and
' the service stand-in from stubs/ started as a process of its own.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Runs the built program end to end from a fresh temporary copy of its output folder, drives
    ''' its form by clicking fixed positions with xdotool, and dismisses message boxes with Return.
    ''' It then checks the program's sendLog.txt and the console lines of the stub service. Each
    ''' test instance gets its own folder, loopback port and process list. The constructor copies
    ''' the binaries, every process is started through Start so Dispose can kill it, and Dispose
    ''' deletes the folder. Helpers poll through WaitFor because windows and stub output appear
    ''' asynchronously.
    ''' </summary>
    Shared ReadOnly Config As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."))
    ''' <summary>
    ''' Horizontal offsets of the send and close buttons inside the form; Click uses y 184 for both,
    ''' so they sit on one row.
    ''' </summary>
    Const SendX = 52, CloseX = 138
    ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "mojeracun-" & Guid.NewGuid().ToString("N"))
    ReadOnly _url As String = "http://127.0.0.1:" & FreePort() & "/"
    ReadOnly _processes As New List(Of Process)
    ReadOnly _stubLines As New List(Of String)

    Public Sub New()
        ' The program's data folder, where it reads ERacun.JSon and writes sendLog.txt; the
        ' binaries go into _dir itself, which Start also uses as the working directory.
        Directory.CreateDirectory(Path.Combine(_dir, "MojERacun"))
        For Each f In Directory.GetFiles(Path.Combine(Root, "src", "bin", Config, "net48"))
            File.Copy(f, Path.Combine(_dir, Path.GetFileName(f)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In _processes
            ' Waiting after Kill lets the processes release their files before the folder is
            ' deleted.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SendsTheInvoiceOnceLogsTheAnswerAndCloses()
        StartStub()
        WriteSampleInvoice()
        Dim program = StartProgram(_url)
        Dim form = FormWindow()
        Assert.Equal("Moj-eRacun v2.0", Xdotool("getwindowname", form))
        ' The second send click, made after the box is closed, must send nothing: the stub's
        ' output and the log are each expected to show invoice 1-1-1 exactly once.
        Click(form, SendX)
        CloseBox()
        Click(form, SendX)
        Click(form, CloseX)
        Assert.True(program.WaitForExit(20000), "Zatvori did not end the program")
        SyncLock _stubLines
            ' The stub prints an accepted invoice number with spaces around it, so one matching
            ' line means one acceptance.
            Assert.Single(_stubLines.Where(Function(l) l.Contains(" 1-1-1 ")))
        End SyncLock
        Dim log = SendLog()
        Assert.Single(log.Where(Function(l) l.EndsWith(" Slanje računa broj: 1-1-1")))
        Assert.Contains(log, Function(l) l.Contains("""StatusName"":""Zaprimljen"""))
    End Sub

    <Fact>
    Public Sub DemoUrlMarksTheTitle()
        ' No stub is needed, because the test only reads the title that the "demo/" URL produces.
        StartProgram(_url & "demo/")
        Assert.Equal("Moj-eRacun v2.0 DEMO", Xdotool("getwindowname", FormWindow()))
    End Sub

    ' Without a URL or a readable invoice the send button stays disabled: a click on it opens
    ' no message box, so the click on "Zatvori" that follows still ends the program.
    <Theory>
    <InlineData(False, Nothing)>
    <InlineData(True, Nothing)>
    <InlineData(True, "{ ""File"": ""<Invoice><IssueDate/></Invoice>"" }")>
    Public Sub NothingIsSentWithoutUrlOrInvoice(withUrl As Boolean, invoice As String)
        If invoice IsNot Nothing Then File.WriteAllText(Path.Combine(_dir, "MojERacun", "ERacun.JSon"), invoice)
        Dim program = If(withUrl, StartProgram(_url), StartProgram())
        Dim form = FormWindow()
        Click(form, SendX)
        Click(form, CloseX)
        Assert.True(program.WaitForExit(20000), "a message box kept the program open")
        Dim log = SendLog()
        Assert.DoesNotContain(log, Function(l) l.Contains("Slanje računa"))
        Assert.Equal(invoice IsNot Nothing, log.Any(Function(l) l.Contains(" EXCEPTION ")))
    End Sub

    <Fact>
    Public Sub RefusedInvoiceIsLoggedAndShownInABox()
        StartStub()
        WriteSampleInvoice()
        ' The second run posts the same invoice number, so the stub answers with a Messages
        ' refusal under File. That answer comes with HTTP 200, so no EXCEPTION may be logged.
        For Each run In {1, 2}
            Dim program = StartProgram(_url)
            Dim form = FormWindow()
            Click(form, SendX)
            CloseBox()
            Click(form, CloseX)
            Assert.True(program.WaitForExit(20000), "Zatvori did not end the program")
        Next
        Dim log = SendLog()
        Assert.Contains(log, Function(l) l.Contains("""Messages"":[""Račun 1-1-1 je već zaprimljen.""]"))
        Assert.DoesNotContain(log, Function(l) l.Contains(" EXCEPTION "))
    End Sub

    <Fact>
    Public Sub FailedRequestLogsAnException()
        ' No stub is started, so nothing listens on _url and the request fails.
        WriteSampleInvoice()
        StartProgram(_url)
        Click(FormWindow(), SendX)
        CloseBox()
        Assert.Contains(SendLog(), Function(l) l.Contains(" EXCEPTION "))
    End Sub

    Sub WriteSampleInvoice()
        File.Copy(Path.Combine(Root, "stubs", "ERacun.JSon"), Path.Combine(_dir, "MojERacun", "ERacun.JSon"))
    End Sub

    Function SendLog() As String()
        Dim logFile = Path.Combine(_dir, "MojERacun", "sendLog.txt")
        ' An empty array when the program never wrote a log.
        Return If(File.Exists(logFile), File.ReadAllLines(logFile), {})
    End Function

    Function StartProgram(ParamArray args As String()) As Process
        ' The exe path goes first so mono gets it before the URL; with no arguments the program
        ' starts without a URL.
        Return Start(args.Prepend(Path.Combine(_dir, "MojERacun.exe")), False)
    End Function

    Sub StartStub()
        Dim stub = Start({Path.Combine(Root, "stubs", "ServiceStub", "bin", Config, "net48", "ServiceStub.exe"), _url}, True)
        ' The handler runs on another thread, hence the lock; a Nothing line marks the end of the
        ' stream.
        AddHandler stub.OutputDataReceived, Sub(sender, e)
                                                SyncLock _stubLines
                                                    If e.Data IsNot Nothing Then _stubLines.Add(e.Data)
                                                End SyncLock
                                            End Sub
        stub.BeginOutputReadLine()
        ' The stub prints its first line only after listener.Start, so any line means it is
        ' listening.
        Assert.True(WaitFor(Function()
                                SyncLock _stubLines
                                    Return _stubLines.Count > 0
                                End SyncLock
                            End Function), "the stand-in did not start")
    End Sub

    Function Start(args As IEnumerable(Of String), readOutput As Boolean) As Process
        Dim p = Process.Start(New ProcessStartInfo("mono", args) With {.WorkingDirectory = _dir, .RedirectStandardOutput = readOutput})
        _processes.Add(p)
        Return p
    End Function

    Shared Function FormWindow() As String
        Dim window As String = Nothing
        Assert.True(WaitFor(Function()
                                ' Several matching window ids may come back separated by newlines;
                                ' Xdotool trims the output, so an empty string means none.
                                window = Xdotool("search", "--onlyvisible", "--name", "^Moj-eRacun")
                                Return window <> ""
                            End Function), "the form did not open")
        Return window.Split(vbLf)(0)
    End Function

    ' A message box is a window of its own, named "Moj-eRačun".
    Shared Function BoxWindow() As String
        ' The search pattern matches both the form and the box; dropping windows whose name starts
        ' with the form's title prefix leaves only the box, or Nothing.
        Return Xdotool("search", "--onlyvisible", "--name", "Moj-eRa").Split(vbLf).FirstOrDefault(
            Function(w) w <> "" AndAlso Not Xdotool("getwindowname", w).StartsWith("Moj-eRacun"))
    End Function

    Shared Sub CloseBox()
        Dim box As String = Nothing
        Assert.True(WaitFor(Function()
                                box = BoxWindow()
                                Return box IsNot Nothing
                            End Function), "no message box appeared")
        Xdotool("windowfocus", box)
        ' Return presses the box's default button once it has focus.
        Xdotool("key", "Return")
        Assert.True(WaitFor(Function() BoxWindow() Is Nothing), "the message box stayed open")
    End Sub

    Shared Sub Click(window As String, x As Integer)
        ' Moves the pointer to (x, 184) relative to the window and left-clicks.
        Xdotool("mousemove", "--window", window, x.ToString(), "184", "click", "1")
    End Sub

    Shared Function Xdotool(ParamArray args As String()) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True})
            ' Reading all output before WaitForExit keeps a full pipe from blocking xdotool.
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim watch = Stopwatch.StartNew()
        ' The condition is checked before any sleep, then every 200 ms, and polling gives up after
        ' a little over 30 seconds.
        Do Until condition()
            If watch.ElapsedMilliseconds > 30000 Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port; stopping the listener frees it for the stub's
        ' HttpListener.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function
End Class
