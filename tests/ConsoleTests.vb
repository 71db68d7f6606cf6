''' <summary>
''' Jobs 1 to 3: the built Server.exe started the README's way, in a network namespace whose
''' loopback holds 127.0.0.2 (or 127.0.0.1 alone), its prompts answered.
''' </summary>
Public Class ConsoleTests
    Implements IDisposable

    ''' <summary>
    ''' First prompt; fStart waits for it, and stopping a running server with answer 1 shows it
    ''' again.
    ''' </summary>
    Private Const cMenu = "To start a server with your own settings, enter '1', with the default settings, enter '2'"
    Private vProcess As Process
    ''' <summary>
    ''' Output lines in arrival order, filled from the output event thread, so each read takes the
    ''' lock.
    ''' </summary>
    Private ReadOnly vLines As New List(Of String)
    ''' <summary>
    ''' First unconsumed index in vLines; fExpect moves it past each match, so expected lines must
    ''' come in the order they are asked for.
    ''' </summary>
    Private vRead As Integer

    Private Sub fStart(Optional vSecondAddress As Boolean = True)
        vProcess = Process.Start(New ProcessStartInfo("unshare", "--net sh -c ""ip link set lo up; " & If(vSecondAddress, "ip addr add 127.0.0.2/8 dev lo; ", "") & "exec mono '" & GetType(myServer).Assembly.Location & "'""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        AddHandler vProcess.OutputDataReceived, Sub(s, e)
                                                    SyncLock vLines
                                                        If e.Data IsNot Nothing Then vLines.Add(e.Data)
                                                    End SyncLock
                                                End Sub
        vProcess.BeginOutputReadLine()
        vRead = 0
        fExpect(cMenu)
    End Sub

    Private Sub fAnswer(vText As String)
        vProcess.StandardInput.WriteLine(vText)
        vProcess.StandardInput.Flush()
    End Sub

    ' Waits for the line among those not yet read
    Private Sub fExpect(vLine As String)
        ' 300 tries 100 ms apart, about 30 seconds in all.
        For k = 1 To 300
            SyncLock vLines
                ' Whole-line match from vRead on, so a consumed line never satisfies a later wait.
                Dim vIndex = vLines.IndexOf(vLine, vRead)
                If vIndex >= 0 Then vRead = vIndex + 1 : Exit Sub
            End SyncLock
            Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("no line: " & vLine & " in " & String.Join("|", vLines))
    End Sub

    ' A listening socket on 127.0.0.2 and the port, as the namespace's /proc/net/tcp shows it
    Private Function fListens(vPort As Integer) As Boolean
        ' The port is written as four uppercase hex digits: 27020 is looked for as 698C.
        Return IO.File.ReadAllText($"/proc/{vProcess.Id}/net/tcp").Contains($"0200007F:{vPort:X4} 00000000:0000 0A")
    End Function

    Private Sub fStopsAtAKey()
        fExpect("Press any key to exit.")
        ' Closing standard input is how the final key prompt is answered; the process must then
        ' exit within 60 seconds.
        vProcess.StandardInput.Close()
        Assert.True(vProcess.WaitForExit(60000))
    End Sub

    <Fact>
    Public Sub DefaultSettings_StartsOn27020AndStops()
        fStart()
        fAnswer("2")
        For Each vLine In {"Server name: Gomoku server", "IP address: 127.0.0.2", "Maximum number of players: 10", "Maximum number of game tables: 5", "Port: 27020", "The server is running."}
            fExpect(vLine)
        Next
        Assert.True(fListens(27020))
        fAnswer("0")
        fExpect("The server is stopped.")
        fStopsAtAKey()
    End Sub

    <Fact>
    Public Sub DefaultSettings_OnAHostWithOneAddressServesThatOne()
        fStart(False)
        fAnswer("2")
        fExpect("IP address: 127.0.0.1")
        fExpect("The server is running.")
        fAnswer("0")
        fExpect("The server is stopped.")
        fStopsAtAKey()
    End Sub

    <Fact>
    Public Sub OwnSettings_StartsAndRestarts()
        fStart()
        fAnswer("1")
        fExpect("Enter the name of the server:")
        fAnswer("My server")
        fExpect("IP address: 127.0.0.2")
        ' Players, tables and port, written without waiting for each prompt; standard input holds
        ' them until they are read.
        For Each vAnswer In {"4", "2", "27100"}
            fAnswer(vAnswer)
        Next
        fExpect("The server is running.")
        Assert.True(fListens(27100))
        fAnswer("1")
        fExpect("The server is stopped.")
        fExpect(cMenu)
        ' Stopping frees the port.
        Assert.False(fListens(27100))
        fAnswer("3")
        fExpect("No server was started.")
        fStopsAtAKey()
    End Sub

    <Fact>
    Public Sub Mistakes_EmptyNameOrNoNumberEndsAtOnceAndOtherMenuAnswerStartsNothing()
        fStart()
        fAnswer("1")
        fExpect("Enter the name of the server:")
        ' An empty name ends the process without the final key prompt.
        fAnswer("")
        Assert.True(vProcess.WaitForExit(30000))
        Assert.DoesNotContain("Press any key to exit.", vLines)

        fStart()
        fAnswer("1")
        fExpect("Enter the name of the server:")
        fAnswer("My server")
        fExpect("Enter the maximum number of players:")
        ' A non-number for players also ends it, with exit code 0.
        fAnswer("ten")
        Assert.True(vProcess.WaitForExit(30000))
        Assert.Equal(0, vProcess.ExitCode)

        fStart()
        fAnswer("3")
        fExpect("No server was started.")
        fStopsAtAKey()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not vProcess.HasExited Then vProcess.Kill()
    End Sub

End Class
