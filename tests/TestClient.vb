''' <summary>
''' A Gomoku client for the tests: listens on a loopback port, keeps what the server sends and
''' acknowledges it as a client does.
''' </summary>
Public Class TestClient
    Implements IDisposable

    ' Answered with "Update" and their own name
    Private Shared ReadOnly vUpdates As String() = {"GamePoleCreated", "LastCourse", "Record_of_courses", "Your_course", "NickName_Player1", "NickName_Player2", "Player1BehindATable", "Player2BehindATable", "GameIsFinished", "GameBegun", "DrawnGameEnabled", "SurrenderEnabled", "PlayOnceAgainEnabled", "Chat", "BeginNewGame"}
    ''' <summary>
    ''' Messages acknowledged with a reply of another name, each followed by the table number.
    ''' </summary>
    Private Shared ReadOnly vOtherAcks As New Dictionary(Of String, String) From {
        {"Get_data_pole", "UpdatePole"}, {"Symbol1", "UpdateButtonACourseAndTextBox_P1P2"},
        {"P1Ready", "P1Ready_updated"}, {"P2Ready", "P2Ready_updated"},
        {"FileName_Player1", "UpdatePlayer1_FileName"}, {"FileName_Player2", "UpdatePlayer2_FileName"},
        {"Player1_Mod", "Mods_player1_is_updated"}, {"Player2_Mod", "Mods_player2_is_updated"}}

    ''' <summary>
    ''' Port this client listens on; fSend also gives it as the return address.
    ''' </summary>
    Public ReadOnly vPort As Integer
    ''' <summary>
    ''' Table number sent with every acknowledgement and fField; 0 unless set.
    ''' </summary>
    Public vTable As Integer
    Public vAnswersPresence As Boolean = True
    ' Names of the messages that this client leaves unanswered
    Public vUnanswered As String() = {}
    Private ReadOnly vServerPort As Integer
    Private ReadOnly vListener As TcpListener
    ''' <summary>
    ''' Received name and value pairs in arrival order, shared by the receiving thread and the test,
    ''' so each access takes the lock.
    ''' </summary>
    Private ReadOnly vMessages As New List(Of KeyValuePair(Of String, String))

    Public Sub New(vPort1 As Integer, vServerPort1 As Integer)
        vPort = vPort1
        vServerPort = vServerPort1
        vListener = New TcpListener(IPAddress.Loopback, vPort)
        vListener.Start()
        ' A background thread does not keep the test process alive.
        Dim vTh As New Thread(AddressOf fReceive) With {.IsBackground = True}
        vTh.Start()
    End Sub

    Private Sub fReceive()
        While True
            Dim vText As String
            Try
                Using vClient = vListener.AcceptTcpClient()
                    Dim vReader As New IO.BinaryReader(vClient.GetStream())
                    ' One connection per message: a 4-byte length, then that many bytes, as
                    ' fSignal writes them.
                    vText = Text.Encoding.Default.GetString(vReader.ReadBytes(vReader.ReadInt32()))
                End Using
            Catch ex As ObjectDisposedException
                Exit Sub
            Catch ex As Exception
                Continue While
            End Try
            ' <length>_<Name>; or <length>_<Name>_<value>; or the bare text
            Dim vName = vText, vValue = "", vLength As Integer
            Dim vPoz = vText.IndexOf("_")
            If vPoz > 0 AndAlso Integer.TryParse(vText.Substring(0, vPoz), vLength) Then
                ' The length, not the next underscore, bounds the name, so names with underscores
                ' survive: 9_GameBegun_1; gives name GameBegun and value 1, and 11_Your_course;
                ' gives an empty value.
                vName = vText.Substring(vPoz + 1, vLength)
                Dim vRest = vText.Substring(vPoz + 1 + vLength)
                If vRest.Length > 1 Then vValue = vRest.Substring(1, vRest.Length - 2)
            End If
            SyncLock vMessages
                vMessages.Add(New KeyValuePair(Of String, String)(vName, vValue))
            End SyncLock
            ' The message is already kept in vMessages, so an unanswered one can still be waited
            ' for.
            If Array.IndexOf(vUnanswered, vName) >= 0 Then Continue While
            Select Case vName
                Case "Check_on_presence"
                    If vAnswersPresence Then fSend("I_am_present", "")
                Case "Check_on_presence_player1", "Check_on_presence_player2"
                    ' Check_on_presence_player1 is answered as I_am_presence_player1 with the
                    ' table number.
                    If vAnswersPresence Then fSend(vName.Replace("Check_on", "I_am"), "_" & vTable)
                Case "We_were_connected"
                    ' Echoes the value back as confirmation.
                    fSend("We_were_connected_i confirm", "_" & vValue)
                Case Else
                    If Array.IndexOf(vUpdates, vName) >= 0 Then fSend("Update" & vName, "_" & vTable)
                    If vOtherAcks.ContainsKey(vName) Then fSend(vOtherAcks(vName), "_" & vTable)
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Sends &lt;IP&gt;_&lt;port&gt;_&lt;length&gt;_&lt;command&gt;&lt;rest&gt;; framed as on the wire.
    ''' </summary>
    Public Sub fSend(vCommand As String, vRest As String)
        Dim vBytes = Text.Encoding.Default.GetBytes("127.0.0.1_" & vPort & "_" & vCommand.Length & "_" & vCommand & vRest & ";")
        Using vClient As New TcpClient("127.0.0.1", vServerPort)
            vClient.GetStream().Write(BitConverter.GetBytes(vBytes.Length), 0, 4)
            vClient.GetStream().Write(vBytes, 0, vBytes.Length)
        End Using
        Thread.Sleep(150) ' keeps the order in which the server's threads take the messages
    End Sub

    Public Sub fField(vField As String, vValue As String)
        ' Wraps a table field in Table_number: Port_P1 set to 30151 on table 0 sends
        ' _0_7_Port_P1_30151.
        fSend("Table_number", "_" & vTable & "_" & vField.Length & "_" & vField & "_" & vValue)
    End Sub

    ''' <summary>
    ''' Takes the first message of that name (and value, where given) and returns its value.
    ''' </summary>
    Public Function fWait(vName As String, Optional vValue As String = Nothing, Optional vSeconds As Integer = 40) As String
        ' Polls every 100 ms until vSeconds pass.
        Dim vEnd = DateTime.Now.AddSeconds(vSeconds)
        Do
            SyncLock vMessages
                ' The earliest match wins; Nothing for vValue accepts any value.
                Dim vIndex = vMessages.FindIndex(Function(m) m.Key = vName And (vValue Is Nothing OrElse m.Value = vValue))
                If vIndex >= 0 Then
                    Dim vFound = vMessages(vIndex).Value
                    ' Removing the match makes a later wait for the same name need a new message.
                    vMessages.RemoveAt(vIndex)
                    Return vFound
                End If
            End SyncLock
            Thread.Sleep(100)
        Loop While DateTime.Now < vEnd
        Throw New Xunit.Sdk.XunitException($"port {vPort}: no {vName} {vValue}")
    End Function

    Public Function fHas(vName As String) As Boolean
        SyncLock vMessages
            ' Looks without removing.
            Return vMessages.Exists(Function(m) m.Key = vName)
        End SyncLock
    End Function

    Public Sub fClear()
        SyncLock vMessages
            vMessages.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops accepting on vPort.
        vListener.Stop()
    End Sub

End Class

''' <summary>
''' Starts myServer in-process as Main does, each time on ports of its own, and stops it as Main
''' does.
''' </summary>
Public Class ServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Shared across fixtures: each takes the next hundred, 30100 first, leaving room for player
    ''' ports from vPort+1 and clients from vPort+51.
    ''' </summary>
    Private Shared vNextPort As Integer = 30000
    Public ReadOnly vPort As Integer

    Public Sub New()
        vNextPort += 100
        vPort = vNextPort
        Dim vFlagError As Integer
        ' vServer is where the tests read the server's tables and settings.
        vServer = New myServer
        vServer.fSetName("Test server", vFlagError)
        vServer.fSetIP_address_LAN("127.0.0.1", vFlagError)
        vServer.fSetMaxNumPlayers(10, vFlagError)
        vServer.fSetMaxNumGame_Tables(5, vFlagError)
        vServer.fSetPort(vPort, vFlagError)
        ' fInit comes before reception starts.
        vServer.fInit()
        vServer.fStartProcessOfReceptionOfData()
    End Sub

    Public Function fClient(vNumber As Integer) As TestClient
        ' Client 1 listens on vPort+51, client 2 on vPort+52.
        Return New TestClient(vPort + 50 + vNumber, vPort)
    End Function

    ''' <summary>
    ''' Overridable so TableTests can stop table timers before this runs.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        vServer.fStopProcessOfReceptionOfData()
        vServer.fExit()
    End Sub

End Class
