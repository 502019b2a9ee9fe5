' Each test drives a T102_dll against the board stand-in behind a virtual port of its own made by
' socat. One class, so that the tests do not run in parallel.
Public Class T102Tests
    Implements IDisposable

    ''' <summary>
    ''' A new instance per test gives each test its own link path, so socat links from different
    ''' tests never collide.
    ''' </summary>
    Dim Port As String = "/tmp/ttyT102-" & Guid.NewGuid().ToString("N")
    Dim Board As Process
    ''' <summary>
    ''' Lines the board writes to standard error arrive on another thread, hence a concurrent queue,
    ''' read in order by the tests.
    ''' </summary>
    Dim Said As New Concurrent.ConcurrentQueue(Of String)
    Dim T102 As T102_dll
    Dim Board10100001 As Boolean() = {True, False, True, False, False, False, False, True}

    Private Sub StartBoard(args As String)
        Dim dll = IO.Path.Combine(AppContext.BaseDirectory, "T102Board.dll")
        ' Socat makes a raw pseudo-terminal without echo, links it at Port and runs the board with
        ' the given arguments on its other end; only standard error is captured, since standard
        ' output is the serial line.
        Board = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={Port} EXEC:""dotnet {dll} {args}""") With {.RedirectStandardError = True})
        ' The handler is attached before BeginErrorReadLine so that no early line is missed.
        AddHandler Board.ErrorDataReceived, Sub(s, e) Said.Enqueue(e.Data)
        Board.BeginErrorReadLine()
        ' Socat creates the link a little after it starts, and connecting before that would fail.
        Assert.True(WaitFor(Function() IO.File.Exists(Port)))
    End Sub

    Private Sub Connect(args As String)
        StartBoard(args)
        T102 = New T102_dll With {.PortName = Port}
        Assert.True(T102.Connect())
    End Sub

    ''' <summary>
    ''' Polls every 20 ms for up to five seconds; the last check runs after the loop, so a condition
    ''' met at the deadline still counts as true.
    ''' </summary>
    Private Function WaitFor(done As Func(Of Boolean)) As Boolean
        Dim deadline = Date.Now.AddSeconds(5)
        While Not done() AndAlso Date.Now < deadline
            Threading.Thread.Sleep(20)
        End While
        Return done()
    End Function

    Private Function Inputs() As Boolean()
        Return {T102.ReadInput_1(), T102.ReadInput_2(), T102.ReadInput_3(), T102.ReadInput_4(),
                T102.ReadInput_5(), T102.ReadInput_6(), T102.ReadInput_7(), T102.ReadInput_8()}
    End Function

    ''' <summary>
    ''' Kill(True) ends the whole process tree, the board process under socat included.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        T102?.Disconnect()
        Board?.Kill(True)
        Board?.WaitForExit()
    End Sub

    <Fact>
    Sub ConnectReadsTheBoardsInputs()
        Connect("10100001")
        ' The inputs arrive only with a poll reply, so this waits first and then asserts, which
        ' gives a readable failure.
        WaitFor(Function() Inputs().SequenceEqual(Board10100001))
        Assert.Equal(Board10100001, Inputs())
    End Sub

    <Fact>
    Sub WriteOutputReachesTheBoard()
        Connect("00000000")
        Assert.True(T102.WriteOutput_2(True))
        Assert.True(T102.WriteOutput_7(True))
        Assert.False(T102.WriteOutput_8(False))
        ' The board logs outputs only when they change, so one line shows outputs 2 and 7 set
        ' together.
        Assert.True(WaitFor(Function() Said.Contains("Outputs: 01000010")))
    End Sub

    <Fact>
    Sub ResetClearsTheOutputs()
        Connect("00000000")
        T102.WriteOutput_1(True)
        Assert.True(WaitFor(Function() Said.Contains("Outputs: 10000000")))
        Assert.True(T102.Reset())
        Assert.True(WaitFor(Function() Said.Contains("Reset")))
        T102.WriteOutput_2(True)
        WaitFor(Function() Said.Last() = "Outputs: 01000000")
        ' The last line reads 01000000 and not 11000000, so the frame sent after the reset no
        ' longer carries output 1.
        Assert.Equal({"Outputs: 10000000", "Reset", "Outputs: 01000000"}, Said)
    End Sub

    <Fact>
    Sub ActivityFlipsWhileTheBoardAnswers()
        Connect("00000000")
        Assert.True(WaitFor(Function() T102.Activity = True))
        Assert.True(WaitFor(Function() T102.Activity = False))
    End Sub

    <Fact>
    Sub DisconnectEndsTheJobs()
        Connect("11111111")
        Assert.True(T102.WriteOutput_3(True))
        Assert.True(WaitFor(Function() T102.ReadInput_1()))
        Assert.True(T102.Disconnect())
        ' Eight False values are expected.
        Assert.Equal(New Boolean(7) {}, Inputs())
        Assert.False(T102.Reset())
        Assert.True(T102.WriteOutput_3(False))
    End Sub

    <Fact>
    Sub ConnectAndResetFailWithoutAPort()
        StartBoard("00000000")
        ' Port exists here, so the last two failures come from the zero baud rate and from
        ' resetting an instance that never connected.
        Assert.False((New T102_dll With {.PortName = ""}).Connect())
        Assert.False((New T102_dll With {.PortName = Port & "-missing"}).Connect())
        Assert.False((New T102_dll With {.PortName = Port, .BaudRate = 0}).Connect())
        Assert.False((New T102_dll With {.PortName = Port}).Reset())
    End Sub

    <Fact>
    Sub ReconnectingWhileTheBoardAnswersKeepsThePolling()
        Connect("10100001")
        Assert.True(WaitFor(Function() T102.ReadInput_1()))
        ' Each reconnect lands while a reply may be in flight; afterwards writes and reads must
        ' still work, showing the polling chain survived.
        For i = 1 To 20
            Threading.Thread.Sleep(30)
            T102.Disconnect()
            Assert.True(T102.Connect())
        Next
        T102.WriteOutput_4(True)
        Assert.True(WaitFor(Function() Said.Contains("Outputs: 00010000")))
        Assert.Equal(Board10100001, Inputs())
    End Sub

    <Fact>
    Sub AWrongModelIsShownAndItsInputsIgnored()
        Dim shown As New IO.StringWriter
        Dim savedOut = Console.Out
        Console.SetOut(shown)
        Try
            ' Model byte 13 replaces the expected 12.
            Connect("11111111 13")
            Assert.True(WaitFor(Function() T102.Activity = True))
            Assert.Contains("Model error!!!", shown.ToString())
            Assert.Equal(New Boolean(7) {}, Inputs())
        Finally
            Console.SetOut(savedOut)
        End Try
    End Sub
End Class
