Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

''' <summary>
''' Server side of a two-player board game on a LAN. An accept thread hands each incoming connection
''' to fClient on a new thread. fClient parses the text request and either answers the sender or
''' changes a game table and pushes the change to the seated players, resending until they
''' acknowledge. fInit starts two background loops that probe registered players and created tables
''' and drop those that stop answering. All these threads share the player slot arrays and
''' vMassGame_Tables.
''' </summary>
Public Class myServer
    ' FCheckOfPlayers
    Private vName As String
    ''' <summary>
    ''' Address as dotted text. fStartProcessOfReceptionOfData parses it into vIP_address2, so
    ''' fSetIP_address_LAN has to be called before reception starts, or the parse throws and nothing
    ''' listens.
    ''' </summary>
    Private vIP_address_LAN As String
    ''' <summary>
    ''' Upper bound for player slots. fInit sizes the per-client thread, listener, port and
    ''' confirmation arrays from it, so fSetMaxNumPlayers must run before fInit. A player slot at or
    ''' above this number cannot get a dedicated listener, and fAddPlayer then returns without a
    ''' port.
    ''' </summary>
    Private vMaxNumPlayers As Integer
    ''' <summary>
    ''' Only stored and returned through its own accessors in this class; fCreate_Game_Table does
    ''' not compare against it.
    ''' </summary>
    Private vMaxNumGame_Tables As Integer
    ''' <summary>
    ''' Number of occupied player slots. fAddPlayer and fAddNickName raise it and fDelPlayer lowers
    ''' it. The arrays grow when this count would pass vNum_Last_Player, so it must stay in step
    ''' with the slots really in use.
    ''' </summary>
    Private vNum_Players As Integer
    ''' <summary>
    ''' Number of live tables. fCreate_Game_Table increments it before choosing a slot, and
    ''' fCountingGameTables recomputes it after a removal.
    ''' </summary>
    Private vNum_Game_Tables As Integer
    ''' <summary>
    ''' Highest table index that loops scan and the upper bound vMassGame_Tables is kept at.
    ''' fCreate_Game_Table raises it when the array grows. fCountingGameTables lowers it to the last
    ''' live index and leaves it as it was when no table remains.
    ''' </summary>
    Private vNum_Last_Game_Table As Integer
    ''' <summary>
    ''' Tables indexed by the table number clients send in their requests. A Nothing entry is a free
    ''' number that fCreate_Game_Table hands out again. A table is removed anywhere in this class
    ''' simply by assigning Nothing to its entry.
    ''' </summary>
    Public vMassGame_Tables() As myGame_Table

    ''' <summary>
    ''' Receives the error out-argument of the myGame_Table setters and of this class's own setters
    ''' when they are called internally.
    ''' </summary>
    Private vFlagError As Integer

    Private vMass_Val_GTs() As Integer

    ''' <summary>
    ''' Parallel player arrays that share one slot index: nickname, key, address text, reply port
    ''' and presence flag. A Nothing nickname marks a free slot, which fAddPlayer fills before using
    ''' a new one. fAddPlayer grows all five together, and fDelPlayer clears all five for a slot.
    ''' </summary>
    Public vMass_NickName() As String
    Public vMass_Key() As String
    Public vMass_IP_address() As String
    Public vMass_Port() As Integer
    ''' <summary>
    ''' Per slot, 1 means the client answered. fCheckOfPlayers sets it to 0 before each probe, and
    ''' fIAmPresent sets it back to 1 from a request thread when the matching client replies. A slot
    ''' still at 0 after all waits is deleted.
    ''' </summary>
    Public vMass_Presence() As Integer
    ''' <summary>
    ''' Per slot, set to 1 when a "We_were_connected_i confirm" request arrives carrying the
    ''' dedicated port given to that slot. The Connect_to_server branch of fClient polls this value
    ''' to stop announcing the port.
    ''' </summary>
    Public vMass_PresenceToConnectClient() As Integer
    ''' <summary>
    ''' Dedicated listening port per slot, or -1 when the slot has none. fInit sets every entry to
    ''' -1, and fFindNumClientOnPort maps a port number back to its slot.
    ''' </summary>
    Public vMass_PortForClient() As Integer

    ''' <summary>
    ''' Highest player slot in use, -1 when there are none. Player loops run from 0 to this value.
    ''' fDelPlayer lowers it only when the very last slot is removed.
    ''' </summary>
    Private vNum_Last_Player As Integer
    ''' <summary>
    ''' Slot index chosen by fAddPlayer or fAddNickName while filling a slot. It is a field, so
    ''' calls from different request threads use the same variable.
    ''' </summary>
    Private vNum_Selected_Slot As Integer

    ' FStartProcessOfReceptionOfData
    Private vIP_address2 As IPAddress
    ''' <summary>
    ''' Main listening port set by fSetPort. fAddPlayer searches for per-client ports starting at
    ''' the number after it, and fInitTh1 reopens the main listener on it.
    ''' </summary>
    Private vPort2 As Integer

    ' THREADS
    Private vvi3 As Integer
    ''' <summary>
    ''' Thread running fCheckOfPlayers. fInit creates it, and fInitTh3 replaces it when that loop
    ''' throws.
    ''' </summary>
    Private vTh3 As Thread
    ''' <summary>
    ''' Thread running fCheckOfTables. fInit creates it, and fInitTh4 replaces it when that loop
    ''' throws.
    ''' </summary>
    Private vTh4 As Thread
    ''' <summary>
    ''' Cursor of fCheckOfTables over table indexes. It is reset to 0 whenever it passes
    ''' vNum_Last_Game_Table.
    ''' </summary>
    Private vvi4 As Integer
    ''' <summary>
    ''' Stop requests for the two checker loops. fExit sets them to 1, and each loop clears its own
    ''' flag as it returns, so a later restart of that loop is not stopped at once.
    ''' </summary>
    Private vStopOfAStreamNumber3 As Integer
    Private vStopOfAStreamNumber4 As Integer

    ''' <summary>
    ''' Seat number taken from a chat request. It is a class field, so chat requests handled at the
    ''' same time on different threads overwrite each other's value.
    ''' </summary>
    Private vPlayerNum As Integer

    ''' <summary>
    ''' Retry budget for every acknowledgement loop, set to 10 by fInit. Counters rise by one per
    ''' round and are compared for equality, so a loop stops after exactly this many unanswered
    ''' rounds.
    ''' </summary>
    Public vMaxNumCycles As Integer
    ''' <summary>
    ''' When 1, every acknowledgement loop returns at its next budget check.
    ''' fStopProcessOfReceptionOfData sets it, and fInit resets it to 0.
    ''' </summary>
    Public vStopThreads As Integer

    ''' <summary>
    ''' Endless loop on its own thread that probes one player slot per step, wrapping around the
    ''' slots. For a live slot it clears the presence flag and sends Check_on_presence up to three
    ''' times. After each send it waits up to three 5 second sleeps for fIAmPresent to set the flag
    ''' again. A silent player therefore costs at most 45 seconds before fDelPlayer removes it and
    ''' sends You_are_removed. Any exception ends this thread, and the catch starts a new one
    ''' through fInitTh3, which begins again at slot 0.
    ''' </summary>
    Public Sub fCheckOfPlayers()
        Try
            vvi3 = 0 ' i from 0 to last player
            While 1 = 1
                ' The stop request is checked only here, so after fExit the loop can still finish
                ' a probe of up to 45 seconds, or a 20 second rest, before it returns.
                If vStopOfAStreamNumber3 = 1 Then vStopOfAStreamNumber3 = 0 : Exit Sub
                ' This rest happens only when the cursor has gone beyond the last slot. That
                ' includes the idle case where vNum_Last_Player is -1 and slot 0 is already past
                ' it, so an empty server checks every 20 seconds. A pass that ends exactly on the
                ' last slot wraps to 0 below without resting.
                If vvi3 > vNum_Last_Player Then
                    vvi3 = 0
                    Thread.Sleep(20000)
                End If
                If vvi3 <= vNum_Last_Player Then
                    ' The player arrays stay Nothing until the first fAddPlayer call creates them.
                    If Not (vMass_NickName Is Nothing) And Not (vMass_IP_address Is Nothing) And Not (vMass_Port Is Nothing) Then
                        ' A slot freed by fDelPlayer has a Nothing nickname and address, so it is
                        ' stepped over without a probe.
                        If Not (vMass_NickName(vvi3) Is Nothing) And Not (vMass_IP_address(vvi3) Is Nothing) And vMass_Port(vvi3) >= 0 Then
                            ' Cleared before sending, so only a reply that arrives during this
                            ' probe counts.
                            vMass_Presence(vvi3) = 0

                            Dim j2 As Integer
                            j2 = 0
                            While j2 <= 2
                                ' Type 1 framing sends the name alone, as 17_Check_on_presence; to
                                ' the player's stored address and reply port.
                                fSendMessageToClient("Check_on_presence", "", vMass_IP_address(vvi3), vMass_Port(vvi3), 1)
                                Dim j3 As Integer
                                j3 = 0
                                While j3 <= 2
                                    Thread.Sleep(5000)
                                    ' The wait is cut short as soon as the flag turns 1. With an
                                    ' immediate reply the probe costs one 5 second sleep.
                                    If vMass_Presence(vvi3) = 1 Then Exit While
                                    j3 = j3 + 1
                                End While
                                If vMass_Presence(vvi3) = 1 Then Exit While
                                j2 = j2 + 1
                            End While
                            ' Removal requires the flag to be still 0 after all three rounds.
                            ' fIAmPresent may have set it from a request thread at any point
                            ' during the sleeps.
                            If vNum_Last_Player > -1 Then
                                If Not (vMass_Presence Is Nothing) Then
                                    If vMass_Presence(vvi3) = 0 Then
                                        fDelPlayer(vMass_NickName(vvi3))
                                    End If
                                End If
                            End If

                            ' Wrapping to 0 on the last slot skips the rest. If fDelPlayer lowered
                            ' vNum_Last_Player below the cursor, neither branch moves it, and the
                            ' check at the top of the loop resets it and rests.
                            If vvi3 = vNum_Last_Player Then
                                vvi3 = 0
                            Else
                                If vvi3 < vNum_Last_Player Then
                                    vvi3 = vvi3 + 1
                                End If
                            End If
                        Else
                            ' Empty slot: move on. This is the step that can carry the cursor
                            ' beyond the last slot and so trigger the rest.
                            vvi3 = vvi3 + 1
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            ' The failing thread ends after this call, and the new thread starts again with vvi3
            ' set to 0.
            fInitTh3()
        End Try
    End Sub

    ''' <summary>
    ''' The same probing scheme for tables. For a table whose created flag is 1, it clears both seat
    ''' presence flags and pings each seated address with Check_on_presence_player1 or
    ''' Check_on_presence_player2. The answers arrive as the I_am_present_player1 and
    ''' I_am_present_player2 requests, which fClient turns into cases 50 and 51. A table where
    ''' neither seat answered is removed. The loop rests 10 seconds after a pass, and an exception
    ''' restarts it through fInitTh4.
    ''' </summary>
    Private Sub fCheckOfTables()
        Try
            ' Each new thread starts scanning at table 0.
            vvi4 = 0
            While 1 = 1
                ' Checked only once per step, so a stop request can wait behind a probe of up to
                ' 90 seconds.
                If vStopOfAStreamNumber4 = 1 Then vStopOfAStreamNumber4 = 0 : Exit Sub
                ' Reached after stepping over an empty slot at the end, or at once when no table
                ' index is in range. A pass that ends on the last live table wraps to 0 below
                ' without resting.
                If vvi4 > vNum_Last_Game_Table Then
                    vvi4 = 0
                    Thread.Sleep(10000)
                End If
                If vvi4 <= vNum_Last_Game_Table Then
                    If Not (vMassGame_Tables Is Nothing) Then
                        If Not (vMassGame_Tables(vvi4) Is Nothing) Then
                            ' Only tables whose created flag is 1 are probed at once; the Else
                            ' branch below gives other tables a grace period.
                            If (vMassGame_Tables(vvi4).fGetCreated() = 1) Then
' Also the jump target for a table whose created flag is still 0 after the 3 second grace period,
' which is then probed the same way.
CheckTable:
                                vMassGame_Tables(vvi4).vPresencePlayer1 = 0
                                vMassGame_Tables(vvi4).vPresencePlayer2 = 0
                                ' The addresses and ports are copied once, so both probes use the
                                ' seat data seen at the start of the check even if a seat changes
                                ' meanwhile.
                                Dim a1, a2 As IPAddress, pp1, pp2 As Integer
                                a1 = vMassGame_Tables(vvi4).vIP_address_P1
                                a2 = vMassGame_Tables(vvi4).vIP_address_P2
                                pp1 = vMassGame_Tables(vvi4).vPort_P1
                                pp2 = vMassGame_Tables(vvi4).vPort_P2
                                ' A seat without an address is not probed and its flag stays 0. A
                                ' table where neither seat has an address is therefore removed
                                ' without any waiting.
                                If Not (a1 Is Nothing) Then
                                    Dim j2 As Integer
                                    j2 = 0
                                    ' Up to three sends, each followed by up to three 5 second
                                    ' waits, as in fCheckOfPlayers. That is at most 45 seconds per
                                    ' seat and 90 seconds per table.
                                    While j2 <= 2
                                        ' Sent with type 1 framing, as
                                        ' 25_Check_on_presence_player1; to seat 1's stored port.
                                        fSendMessageToClient("Check_on_presence_player1", "", a1.ToString(), pp1, 1)
                                        Dim j3 As Integer
                                        j3 = 0
                                        While j3 <= 2
                                            Thread.Sleep(5000)
                                            If vMassGame_Tables(vvi4).vPresencePlayer1 = 1 Then Exit While
                                            j3 = j3 + 1
                                        End While
                                        If vMassGame_Tables(vvi4).vPresencePlayer1 = 1 Then Exit While
                                        j2 = j2 + 1
                                    End While
                                End If
                                ' Seat 2 is probed only after seat 1 has answered or timed out, so
                                ' the two waits add up rather than overlap.
                                If Not (a2 Is Nothing) Then
                                    Dim j2 As Integer
                                    j2 = 0
                                    While j2 <= 2
                                        ' Sent with type 1 framing, as
                                        ' 25_Check_on_presence_player2; to seat 2's stored port.
                                        fSendMessageToClient("Check_on_presence_player2", "", a2.ToString(), pp2, 1)
                                        Dim j3 As Integer
                                        j3 = 0
                                        While j3 <= 2
                                            Thread.Sleep(5000)
                                            If vMassGame_Tables(vvi4).vPresencePlayer2 = 1 Then Exit While
                                            j3 = j3 + 1
                                        End While
                                        If vMassGame_Tables(vvi4).vPresencePlayer2 = 1 Then Exit While
                                        j2 = j2 + 1
                                    End While
                                End If
                                ' One answering seat is enough to keep the table.
                                If vNum_Last_Game_Table > -1 Then
                                    ' Assigning Nothing frees the table number for
                                    ' fCreate_Game_Table, but vNum_Game_Tables and
                                    ' vNum_Last_Game_Table are not recounted here.
                                    If (vMassGame_Tables(vvi4).vPresencePlayer1 = 0 And vMassGame_Tables(vvi4).vPresencePlayer2 = 0) Then
                                        vMassGame_Tables(vvi4) = Nothing
                                    End If
                                End If
                                ' On the last index the cursor wraps to 0 and the next pass starts
                                ' without the 10 second rest.
                                If vvi4 = vNum_Last_Game_Table Then
                                    vvi4 = 0
                                Else
                                    If vvi4 < vNum_Last_Game_Table Then
                                        vvi4 = vvi4 + 1
                                    End If
                                End If
                            Else
                                ' Created flag other than 1: wait 3 seconds. If the flag is still
                                ' 0, the table is probed as if created. If it changed, the cursor
                                ' stays put, and the next step re-reads the flag for the same
                                ' table.
                                Thread.Sleep(3000)
                                If vMassGame_Tables(vvi4).fGetCreated() = 0 Then GoTo CheckTable
                            End If
                        Else
                            ' Empty slot: move on. This is the step that can carry the cursor past
                            ' the last index and cause the rest.
                            vvi4 = vvi4 + 1
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            ' The failing thread ends after this call, and the new thread starts again at table 0.
            fInitTh4()
        End Try
    End Sub

    ''' <summary>
    ''' Marks the first player slot whose stored address text and reply port both equal the
    ''' sender's, which answers a Check_on_presence probe from fCheckOfPlayers. The address must
    ''' match exactly the text that IPAddress.ToString gave when the player was added. Exceptions,
    ''' such as arrays that do not exist yet, are swallowed, and an unmatched sender changes
    ''' nothing.
    ''' </summary>
    Public Sub fIAmPresent(vIP_address1 As String, vPort1 As Integer)
        Try
            Dim i As Integer
            For i = 0 To vNum_Last_Player
                ' Freed slots have a Nothing address, which VB compares as an empty string, so
                ' they cannot match a real address.
                If vMass_IP_address(i) = vIP_address1 And vMass_Port(i) = vPort1 Then
                    vMass_Presence(i) = 1 : Exit Sub
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts fCheckOfTables on a new thread. The checker's catch block uses it to restart the loop
    ''' after an exception. Errors while starting are swallowed.
    ''' </summary>
    Public Sub fInitTh4()
        Try
            vTh4 = New Thread(AddressOf fCheckOfTables)
            vTh4.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts fCheckOfPlayers on a new thread. The checker's catch block uses it to restart the
    ''' loop after an exception. Errors while starting are swallowed.
    ''' </summary>
    Public Sub fInitTh3()
        Try
            vTh3 = New Thread(AddressOf fCheckOfPlayers)
            vTh3.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resets the counters, starts both checker threads and prepares the per-client arrays.
    ''' vMaxNumPlayers must already be set. With 5 it creates slots 0 to 4 in the thread, listener,
    ''' port and confirmation arrays, marks every port as -1 and sets the retry budget to 10.
    ''' Returns False only if an exception is thrown along the way.
    ''' </summary>
    Public Function fInit() As Boolean
        Try
            ' Cleared first, so an earlier fExit does not stop the new checker threads at their
            ' first check.
            vStopOfAStreamNumber3 = 0
            vStopOfAStreamNumber4 = 0

            ' The counters are reset, but the player and table arrays are kept as they are.
            vNum_Players = 0
            vNum_Game_Tables = 0
            ' -1 means no player slot is in use, which keeps fCheckOfPlayers in its 20 second rest
            ' until the first player is added.
            vNum_Last_Player = -1

            ' The checker threads start before the arrays below are sized. They use only the
            ' player arrays that fAddPlayer creates and vMassGame_Tables.
            vTh3 = New Thread(AddressOf fCheckOfPlayers)
            vTh3.Start()

            vTh4 = New Thread(AddressOf fCheckOfTables)
            vTh4.Start()

            ' Sized once, from vMaxNumPlayers at this moment. Changing the maximum later does not
            ' resize them.
            ReDim vMassThForClient(vMaxNumPlayers - 1)
            ReDim vMassListenerForClient(vMaxNumPlayers - 1)
            ReDim vMass_PortForClient(vMaxNumPlayers - 1)
            ReDim vMass_PresenceToConnectClient(vMaxNumPlayers - 1)
            Dim i As Integer
            ' -1 marks a slot without a dedicated port, and fFindNumClientOnPort uses this value
            ' as its "not found" marker.
            For i = 0 To vMaxNumPlayers - 1
                vMass_PortForClient(i) = -1
            Next

            ' Every acknowledgement loop gives up after this many unanswered rounds.
            vMaxNumCycles = 10
            vStopThreads = 0

            ' True once both threads are running and the arrays exist.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the main listener on vIP_address_LAN and vPort2 and passes it to Getfile on a new
    ''' thread. fSetIP_address_LAN and fSetPort must be called first. An invalid address or a port
    ''' already in use is swallowed, and then nothing listens.
    ''' </summary>
    Public Sub fStartProcessOfReceptionOfData() ' тот комп на котором запущен процесс Client_Server(Server) принимает и отпр. данные
        Try
            ' Parsed once and kept, so fInitTh1 and fAddPlayer can open listeners on the same
            ' address later.
            vIP_address2 = IPAddress.Parse(vIP_address_LAN)
            Th2 = New Thread(AddressOf Getfile)
            listener2 = New TcpListener(vIP_address2, vPort2)
            listener2.Start() ' указанный порт будет прослушиваться
            Th2.Start(listener2) ' важно именно в этом месте задать начальное значение для listener2
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shuts reception down. Setting vStopThreads makes every request thread leave its
    ''' acknowledgement loop at the next budget check. The accept thread and each per-client thread
    ''' are then aborted and their listeners stopped. All steps share one Try, so an exception in
    ''' any of them skips the rest of the teardown.
    ''' </summary>
    Public Sub fStopProcessOfReceptionOfData() ' ОПАСНОЕ !!!!
        Try

            ' Set before the aborts, so request threads already running wind down on their own at
            ' their next check.
            vStopThreads = 1
            ' Aborting the accept thread before stopping its listener keeps its catch block from
            ' reopening the listener through fInitTh1.
            Th2.Abort()
            listener2.Stop()

            ' Walks every per-client slot that fInit created, whether or not a player holds it.
            Dim i As Integer
            For i = 0 To vMaxNumPlayers - 1
                If Not (vMassThForClient(i) Is Nothing) Then vMassThForClient(i).Abort()
                If Not (vMassListenerForClient(i) Is Nothing) Then vMassListenerForClient(i).Stop()
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks both checker loops to stop. Each returns only when it next reaches its flag check,
    ''' which can follow a sleep or a probe that is still running, and then clears its own flag.
    ''' </summary>
    Public Sub fExit()
        vStopOfAStreamNumber3 = 1
        vStopOfAStreamNumber4 = 1
    End Sub

    ''' <summary>
    ''' Accept loop that runs on its own thread, both for the main listener and for each per-client
    ''' listener opened by fAddPlayer. Every accepted TcpClient is handled by fClient on a new
    ''' thread, so requests, even from one client, are processed concurrently.
    ''' </summary>
    Private Sub Getfile(vTcpListener As TcpListener)
        ' A Nothing listener ends the thread at once.
        If vTcpListener Is Nothing Then Exit Sub
        While True
            Try
                ' A new thread per connection, so a request that waits in a long acknowledgement
                ' loop does not delay the next accept.
                Dim vThClient As New Thread(AddressOf fClient)
                vThClient.Start(vTcpListener.AcceptTcpClient()) ' получение подключения в новом потоке и получение файла
            Catch ex As Exception
                ' Only a connection forcibly closed by the remote side, recognised by this exact
                ' localized message text, leads to a rebuild. fInitTh1 always recreates listener2
                ' on vPort2, whichever listener this loop was serving. Any other exception is
                ' ignored and the loop calls AcceptTcpClient again.
                If ex.Message = "Не удается прочитать данные из транспортного соединения: Удаленный хост принудительно разорвал существующее подключение." Then
                    fInitTh1()
                    Exit Sub
                End If
            End Try
        End While
    End Sub

    ''' <summary>
    ''' True when the table number has a live entry. The number must lie within the array bounds,
    ''' because an index outside them throws to the caller.
    ''' </summary>
    Private Function fCheckOnTablePresenceOnAServer(vNum_Selected_GT_1 As Integer) As Boolean
        If Not (vMassGame_Tables Is Nothing) Then
            If Not (vMassGame_Tables(vNum_Selected_GT_1) Is Nothing) Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stops the main listener and starts a new listener and Getfile thread on the same address and
    ''' port. The calling Getfile thread returns right after, so only one accept loop serves the
    ''' main port. Failures, such as the port still being held, are swallowed.
    ''' </summary>
    Private Sub fInitTh1()
        Try
            ' The old listener is stopped before the new one binds the same port.
            listener2.Stop() : listener2 = Nothing : Th2 = Nothing
            Th2 = New Thread(AddressOf Getfile)
            listener2 = New TcpListener(vIP_address2, vPort2)
            listener2.Start() ' указанный порт будет прослушиваться
            Th2.Start(listener2) ' важно именно в этом месте задать начальное значение для listener2
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Frames a message for one client and passes it to q.fSignal along with that client's address
    ''' text and port. Type 0 sends vMessage1 unchanged. Type 1 sends length_name;, so
    ''' Check_on_presence becomes 17_Check_on_presence;. Type 2 adds a value:
    ''' The_table_is_created_Table_number with 4 becomes 33_The_table_is_created_Table_number_4;.
    ''' The length prefix marks where a name containing underscores ends, the same way fClient reads
    ''' incoming commands.
    ''' </summary>
    Public Sub fSendMessageToClient(vMessage1 As String, vMessage2 As String, vIP_Client As String, vPort_Client As Integer, vType As Integer)
        ' Negative types send nothing. Any other type not handled below still passes an empty
        ' string on.
        If vType < 0 Then Exit Sub

        Dim vMessage3 As String

        vMessage3 = ""

        ' Type 0 is used for messages that need no framing, such as the nickname and key clash
        ' notices.
        If vType = 0 Then ' адресованное само на себя
            vMessage3 = vMessage1
        End If

        ' The length counts characters of vMessage1 only, not the value.
        If vType = 1 Then
            vMessage3 = vMessage1.Length.ToString() + "_" + vMessage1 + ";"
        End If
        ' vMessage2 is written after the name without its own length, so it runs up to the closing
        ' semicolon.
        If vType = 2 Then
            vMessage3 = vMessage1.Length.ToString() + "_" + vMessage1 + "_" + vMessage2 + ";"
        End If

        ' Each call hands over one complete framed string.
        q.fSignal(vIP_Client, vPort_Client, vMessage3)
    End Sub

    ''' <summary>
    ''' Same framing, but for a message meant for both seats of a table, which fSignal_2P delivers.
    ''' Type 3 adds a value, type 4 sends the name alone, and type 5 passes a prebuilt string
    ''' unchanged. Every other type passes an empty string on. The table number arrives as text and
    ''' is converted with CInt, so text that is not a number throws to the caller.
    ''' </summary>
    Public Sub fSendMessageToClient(vMessage1 As String, vMessage2 As String, vNum_Selected_GT As String, vType As Integer)
        If vType < 0 Then Exit Sub

        Dim vMessage3 As String

        vMessage3 = ""

        ' Type 3 gives the same text as type 2 on the single-client overload, e.g. 9_GameBegun_1;.
        If vType = 3 Then
            vMessage3 = vMessage1.Length.ToString() + "_" + vMessage1 + "_" + vMessage2 + ";"
        End If
        If vType = 4 Then
            vMessage3 = vMessage1.Length.ToString() + "_" + vMessage1 + ";"
        End If
        ' Type 5 is used by fRatingChange, which builds its whole message, including the closing
        ' semicolon, itself.
        If vType = 5 Then ' Вполне возможно что при этом варианте ("5") ничего не получится
            vMessage3 = vMessage1
        End If

        ' A table that no longer exists makes fSignal_2P send nothing.
        fSignal_2P(vMessage3, CInt(vNum_Selected_GT))
    End Sub

    ''' <summary>
    ''' Handles one inbound request from start to finish. It reads a 4 byte length and that many
    ''' bytes, closes the connection, and parses text of the form address_port_length_command
    ''' followed by underscore-separated arguments and a closing semicolon. The command selects a
    ''' branch number j2. Each branch either answers the sender on its reply port or changes a table
    ''' and pushes the change to the seated players until they acknowledge or the retry budget is
    ''' used up. Every reply goes out through fSendMessageToClient on a new connection.
    ''' </summary>
    Private Sub fClient(client2 As TcpClient) ' 1 client(реализация in server_Client)
        Try
            ' kol is the announced body length in bytes.
            Dim kol As Integer
            Dim strRequest As String

            Dim bytes_read As Integer

            Dim mass1(3) As Byte ' mass1 - длина
            ' The first 4 bytes hold the body length as an Int32 in the machine's byte order, as
            ' BitConverter reads it.
            client2.GetStream().Read(mass1, 0, mass1.Length)
            kol = System.BitConverter.ToInt32(mass1, 0)
            ' A length of 0 ends the request before any body is read.
            If kol = 0 Then
                client2.Close()
                Exit Sub
            End If
            ' The body is read in chunks of at most 4096 bytes and never past kol, so bytes after
            ' the announced length stay unread. A 10000 byte body, for example, arrives as reads
            ' of 4096, 4096 and 1808 bytes.
            Dim mass_part(4095) As Byte
            Dim vReceived As New MemoryStream()
            ' MemoryStream.Length is a Long, so the remaining count is computed as a Long and
            ' narrowed to an Integer for the read.
            While vReceived.Length < kol
                bytes_read = client2.GetStream().Read(mass_part, 0, CInt(Math.Min(mass_part.Length, kol - vReceived.Length)))
                ' A closed stream ends the loop with whatever has arrived, and parsing then works
                ' on the shorter text.
                If bytes_read <= 0 Then Exit While
                vReceived.Write(mass_part, 0, bytes_read)
            End While
            ' The collected bytes form the whole request.
            Dim mass_byte2() As Byte = vReceived.ToArray()

            ' Encoding.Default is the system ANSI code page on .NET Framework, so sender and
            ' server need the same code page for non-ASCII names and chat text to survive.
            strRequest = Encoding.Default.GetString(mass_byte2)

            ' The reply port is taken from the message text, not from this socket, so the
            ' connection can be closed before any processing. Long acknowledgement loops below
            ' therefore hold no socket open.
            client2.Close()

            ' An empty body, including one that decoded to nothing, is ignored.
            If strRequest = "" Then
                Exit Sub
            End If

            ' Обрабатываем пришедший массив
            Dim kolCycles As Integer
            Dim vIP_Client As IPAddress
            Dim strAnswer1 As String
            Dim ch4, ch6 As String
            Dim Poz1, j1, j2, j3, a1, kol1, kol2 As Integer
            Dim vNumberOfThePlayer, v9, kol4, kol5, kol6, kol7, vNum_Selected_GT, vNumTypeSend As Integer
            Dim v3_1, v3_2, Size_Pole_1, f1, f2, f4, f5, a2, vPort_ToMove, vNumClient, vPortForClient, vNumNewClient, p As Integer
            Dim vSymbol_HOST, vName_Player_HOST, vPlayer_Nickname, gg, vKey, vNickName, ch7 As String
            Dim vIP_address_ToMove As IPAddress

            ' kolCycles is the retry counter for this whole request. Every acknowledgement loop
            ' below adds to the same counter, so once vMaxNumCycles retries have been spent across
            ' all loops of one request, the Sub returns and skips any later steps.
            kolCycles = 0
            vIP_Client = Nothing
            strAnswer1 = ""
            ' ch6 holds the request text while parsing. Several branches reuse it later as the
            ' name of the reply, after the text is no longer needed. Example:
            ' ADDR_5001_12_I_am_present; carries the sender's address ADDR, the reply port 5001
            ' and the command I_am_present.
            ch6 = strRequest
            j2 = 0
            j3 = 0
            Poz1 = 0
            a1 = 0
            kol2 = 0
            ' Определяем IP-адрес (vIP_Client)
            For j1 = 0 To ch6.Length - 1
                ' The address runs up to the first underscore.
                ch4 = ch6.Substring(j1, 1)
                If ch4 = "_" Then
                    Poz1 = j1
                    ch4 = ch6.Substring(0, Poz1)
                    ' Text that is not an address makes IPAddress.Parse throw, and the catch drops
                    ' the request.
                    vIP_Client = IPAddress.Parse(ch4)
                    j3 = 1 ' означает что значение IP-адрес получено
                    Exit For
                End If
            Next
            ' A request without any underscore is ignored.
            If j3 = 0 Then GoTo End1 ' Если IP-адрес не принят то выход
            ' kol2 now points at the first character of the port.
            kol2 = j1 + 1
            ' Определяем номер приходящего порта
            j3 = 0
            For j1 = kol2 To ch6.Length - 1
                ch4 = ch6.Substring(j1, 1)
                If ch4 = "_" Then
                    Poz1 = j1 - kol2
                    ch4 = ch6.Substring(kol2, Poz1)
                    ' kol1 stores the port minus one, and every reply adds the 1 back, so kol1 + 1
                    ' is always the port the client sent, e.g. 5001. If the port text is not an
                    ' integer, kol1 keeps its starting value 0, and replies go to port 1.
                    If q.fCheckInteger(ch4) = True Then
                        kol1 = Convert.ToInt32(ch4)
                        kol1 = kol1 - 1 ' вычисленный номер приходящего порта
                    End If
                    j3 = 1
                    Exit For
                End If
            Next
            ' A request without a second underscore is ignored.
            If j3 = 0 Then GoTo End1
            ' kol2 now points at the command length.
            kol2 = j1 + 1
            ' Определяем тип вопроса (a1 - длина)
            For j1 = kol2 To ch6.Length - 1
                ch4 = ch6.Substring(j1, 1)
                If ch4 = "_" Then
                    Poz1 = j1 - kol2
                    ch4 = ch6.Substring(kol2, Poz1)
                    ' a1 is the command length. The command is cut by this length rather than at
                    ' the next underscore, because command names contain underscores themselves.
                    If q.fCheckInteger(ch4) = True Then
                        a1 = Convert.ToInt32(ch4)
                    End If

                    ' An underscore right after the length separator means an empty command, and
                    ' the request is dropped.
                    ch4 = ch6.Substring(kol2 + Poz1 + 1, 1)
                    If ch4 = "_" Then GoTo End1
                    '_##_ - разделяет длину символов(##) от самих символов(ch4)
                    ch4 = ch6.Substring(kol2 + Poz1 + 1, a1)
                    ' Known commands only set j2, and the blocks after this loop act on it. An
                    ' unknown command leaves j2 at 0, so nothing else happens. I_am_present is
                    ' handled at once: fIAmPresent marks the slot that matches the sender's
                    ' address and the port it sent.
                    Select Case ch4
                        Case "I_am_present"
                            fIAmPresent(vIP_Client.ToString(), kol1 + 1)
                        Case "Create_table"
                            j2 = 1
                        Case "Get_name_player_1_Table_number"
                            j2 = 2
                        Case "Get_name_player_2_Table_number"
                            j2 = 3
                        Case "Get_filename_player_1_Table_number"
                            j2 = 4
                        Case "Get_filename_player_2_Table_number"
                            j2 = 5
                        Case "Get_symbol_HOST_Table_number"
                            j2 = 6
                        Case "Set_P1Ready_1_Table_number"
                            j2 = 7
                        Case "Set_P2Ready_1_Table_number"
                            j2 = 8
                        Case "Set_P1Ready_0_Table_number"
                            j2 = 9
                        Case "Set_P2Ready_0_Table_number"
                            j2 = 10
                        Case "Begin_new_game_Table_number"
                            j2 = 11
                        Case "Get_data_pole_Table_number"
                            j2 = 12
                        Case "Table_number"
                            j2 = 13
                        Case "Get_name_server"
                            j2 = 14
                        Case "Get_inf_game_tables"
                            j2 = 15
                        Case "Close_game_table"
                            j2 = 16
                        Case "The_person_left_from_a_server_Nick_name"
                            j2 = 18
                        Case "Get_game_time_Table_number"
                            j2 = 19
                        Case "Connect_to_server"
                            j2 = 20
                        Case "Chat_message"
                            j2 = 21
                        Case "You_are_present"
                            j2 = 22
                        Case "Mods_player1_is_updated"
                            j2 = 23
                        Case "Mods_player2_is_updated"
                            j2 = 24
                        Case "P1Ready_updated"
                            j2 = 25
                        Case "P2Ready_updated"
                            j2 = 26
                        Case "We_were_connected_i confirm"
                            j2 = 27 ' сервер ждет данное сообщение
                        Case "UpdateNickName_Player1"
                            j2 = 28
                        Case "UpdateNickName_Player2"
                            j2 = 29
                        Case "UpdateGamePoleCreated"
                            j2 = 30
                        Case "UpdateBeginNewGame"
                            j2 = 31
                        Case "To_take_a_game_field_if_it_it_is_created"
                            j2 = 32
                        Case "UpdatePole"
                            j2 = 33
                        Case "UpdatePlayer1BehindATable"
                            j2 = 34
                        Case "UpdatePlayer2BehindATable"
                            j2 = 35
                        Case "Get_quantity_the_person_behind_a_table_Table_number"
                            j2 = 36
                        Case "UpdatePlayer1_FileName"
                            j2 = 37
                        Case "UpdatePlayer2_FileName"
                            j2 = 38
                        Case "UpdateButtonACourseAndTextBox_P1P2"
                            j2 = 39
                        Case "UpdateButtonACourseAndTextBoxP1P2"
                            j2 = 40
                        Case "UpdateYour_course"
                            j2 = 41
                        Case "UpdateLastCourse"
                            j2 = 42
                        Case "UpdateRecord_of_courses"
                            j2 = 43
                        Case "UpdateGameIsFinished"
                            j2 = 44
                        Case "UpdateGameBegun"
                            j2 = 45
                        Case "UpdateDrawnGameEnabled"
                            j2 = 46
                        Case "UpdateSurrenderEnabled"
                            j2 = 47
                        Case "UpdatePlayOnceAgainEnabled"
                            j2 = 48
                        Case "UpdateChat"
                            j2 = 49
                        Case "I_am_present_player1"
                            j2 = 50
                        Case "I_am_present_player2"
                            j2 = 51
                    End Select
                    ' Only the first command in the text is read.
                    Exit For
                End If
            Next
            ' You_are_present is answered at once with Server_is_present, sent to the port the
            ' client gave.
            If j2 = 22 Then
                fSendMessageToClient("Server_is_present", "", vIP_Client.ToString(), kol1 + 1, 1)
            End If
            ' Commands whose arguments are read by position: Create_table, removal of a player by
            ' nickname, and the connection confirmation.
            If j2 = 1 Or j2 = 17 Or j2 = 18 Or j2 = 27 Then ' (j2 - Type_Question)
                vSymbol_HOST = ""
                vName_Player_HOST = ""

                ' v9 numbers the argument being read, starting at 1.
                v9 = 1

                ' kol2 moves past the length, its underscore, the command and the underscore after
                ' it, so it points at the first argument. In
                ' ADDR_5001_12_Create_table_15_30_+_1_HOST_0; it now points at 15.
                kol2 = kol2 + (Poz1 + 1 + a1 + 1)

' Reads one argument per pass. An underscore after it sets j3 so the GoTo below reads the next
' one, and a semicolon ends the list.
Indentificator2:
                j3 = 0
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    ' Arguments are cut at the next underscore, so an argument value itself cannot
                    ' contain an underscore or semicolon.
                    If ch4 = "_" Or ch4 = ";" Then
                        If ch4 = ";" Then j3 = 0 Else j3 = 1
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)

                        ' Create_table arguments in order: field size, time per move, host symbol,
                        ' turn change, host nickname and requested table number. In the example
                        ' above these are 15, 30, +, 1, HOST and 0. A numeric argument that is not
                        ' an integer leaves its variable at its previous value.
                        If j2 = 1 Then
                            Select Case v9
                                Case 1
                                    If q.fCheckInteger(ch4) = True Then kol5 = Convert.ToInt32(ch4)
                                Case 2
                                    If q.fCheckInteger(ch4) = True Then kol6 = Convert.ToInt32(ch4)
                                Case 3
                                    vSymbol_HOST = ch4
                                Case 4
                                    If q.fCheckInteger(ch4) = True Then kol7 = Convert.ToInt32(ch4)
                                Case 5
                                    vName_Player_HOST = ch4
                                Case 6
                                    If q.fCheckInteger(ch4) = True Then vNum_Selected_GT = Convert.ToInt32(ch4)
                            End Select
                        End If
                        ' The nickname to remove is the first argument.
                        If j2 = 17 Or j2 = 18 Then
                            If v9 = 1 Then vPlayer_Nickname = ch4
                        End If
                        ' Connection confirmation. The first argument is the dedicated port the
                        ' client was given. The matching slot is marked, which lets the
                        ' Connect_to_server loop running in another request thread stop resending,
                        ' and this request ends here.
                        If j2 = 27 Then
                            If v9 = 1 Then
                                If q.fCheckInteger(ch4) = True Then
                                    vNumClient = fFindNumClientOnPort(Convert.ToInt32(ch4))
                                    If vNumClient <> -1 Then vMass_PresenceToConnectClient(vNumClient) = 1
                                    Exit Sub
                                End If
                            End If
                        End If
                        ' After the loop, v9 is one more than the number of arguments read.
                        v9 = v9 + 1
                        ' Skips the argument and its separator, so kol2 starts the next argument.
                        kol2 = kol2 + (Poz1 + 1)
                        GoTo EndIndentificator2
                    End If
                Next
' A request that ends without a semicolon also leaves j3 at 0 and stops here.
EndIndentificator2:
                If j3 = 1 Then GoTo Indentificator2
                ' The table is built only when exactly six arguments arrived. fCreate_Game_Table
                ' overwrites vNum_Selected_GT through ByRef with the slot it actually used, and
                ' that number is what the creator is told.
                If v9 = 7 And j2 = 1 Then
                    fCreate_Game_Table(kol5, kol6, vSymbol_HOST, kol7, vName_Player_HOST, vNum_Selected_GT)
                    fSendMessageToClient("The_table_is_created_Table_number", vNum_Selected_GT.ToString(), vIP_Client.ToString(), kol1 + 1, 2)
                End If
                ' Removal by nickname happens only when exactly one argument was given.
                If v9 = 2 And j2 = 18 Then
                    fDelPlayer(vPlayer_Nickname)
                End If
            End If
            ' Commands whose single argument is a table number. For example,
            ' ADDR_5001_30_Get_name_player_1_Table_number_2; asks about table 2.
            If (j2 >= 2 And j2 <= 12) Or j2 = 16 Or j2 = 19 Or (j2 >= 23 And j2 <= 26) Or (j2 >= 28 And j2 <= 51) Then
                v9 = 0

                ' Same skip as above, so kol2 points at the table number.
                kol2 = kol2 + (Poz1 + 1 + a1 + 1)

' Reads every argument but keeps only the first. v9 counts all of them, which the check below
' relies on.
Indentificator3:
                j3 = 0
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    If ch4 = "_" Or ch4 = ";" Then
                        If ch4 = ";" Then j3 = 0 Else j3 = 1
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)

                        ' The table number. Text that is not an integer leaves kol5 at its
                        ' previous value, 0 on entry.
                        If v9 = 0 Then
                            If q.fCheckInteger(ch4) = True Then kol5 = Convert.ToInt32(ch4)
                        End If

                        ' Counts the argument whether or not it was a valid number.
                        v9 = v9 + 1
                        kol2 = kol2 + (Poz1 + 1)
                        GoTo EndIndentificator3
                    End If
                Next
EndIndentificator3:
                If j3 = 1 Then GoTo Indentificator3

                ' Handled only when exactly one argument arrived. A request that names a missing
                ' table is silently ignored below.
                If v9 = 1 Then
                    ' Проверяем тип вопроса
                    ' Находим номер столика указанного в сообщении, копируем в ПЕРЕМЕННУЮ
                    ' Определяем номер игрока по адресу
                    ' Выводим интересующие переменные

                    kol4 = kol5
                    ' The result is 1 or 2 for the seat whose stored address and port match the
                    ' sender, and -1 otherwise. Case 32 uses it to serve only the sender's seat.
                    vNumberOfThePlayer = fToLearnNumberOfPlayer(kol4, vIP_Client.ToString(), kol1 + 1)
                    ' vNumTypeSend selects the reply after the Select. 1 answers only the sender,
                    ' 0 sends to both seats through fSignal_2P, and -1, kept by cases that reply
                    ' themselves or not at all, sends nothing.
                    vNumTypeSend = -1
                    strAnswer1 = ""
                    ' A table number outside the array throws here, and the catch drops the
                    ' request.
                    If Not (vMassGame_Tables Is Nothing) Then
                        If Not (vMassGame_Tables(kol4) Is Nothing) Then
                            Select Case j2
                                Case 2
                                    ' A seat whose flag is 0 is answered with an empty name, even
                                    ' if a name is stored.
                                    If (vMassGame_Tables(kol4).fGetFlagP1() <> 0) Then strAnswer1 = vMassGame_Tables(kol4).fGetName_Player_1()
                                    ch6 = "NickName_Player1"
                                    vNumTypeSend = 0
                                Case 3
                                    If vMassGame_Tables(kol4).fGetFlagP2() <> 0 Then strAnswer1 = vMassGame_Tables(kol4).fGetName_Player_2()
                                    ch6 = "NickName_Player2"
                                    vNumTypeSend = 0
                                Case 4
                                    strAnswer1 = vMassGame_Tables(kol4).vFileNameP1
                                    ch6 = "FileName_Player1"
                                    vNumTypeSend = 0
                                Case 5
                                    strAnswer1 = vMassGame_Tables(kol4).vFileNameP2
                                    ch6 = "FileName_Player2"
                                    vNumTypeSend = 0
                                Case 6
                                    strAnswer1 = vMassGame_Tables(kol4).fGetSymbol_Player_HOST()
                                    ch6 = "Symbol_HOST"
                                    vNumTypeSend = 1
                                ' Player 1 is ready. fCheckGameBegun starts the game if seat 2 is
                                ' ready too, and otherwise announces that it has not begun. The
                                ' P1Ready value is then pushed to both seats until each seated
                                ' player has acknowledged it.
                                Case 7
                                    'Check_up_Ready_for_a_game
                                    vMassGame_Tables(kol4).vP1Ready = 1
                                    ' Called before the push, so GameBegun and, when both are
                                    ' ready, Your_course go out first.
                                    fCheckGameBegun(kol4)
                                    vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1 = 0
                                    vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    ' Acknowledgement loop pattern used throughout. Each round
                                    ' sends to every seated player whose done flag is still 0,
                                    ' since fMessagesToClients skips the others. After the wait, a
                                    ' player counts as done once an acknowledgement request,
                                    ' handled by fFlagsP1P2BehindATable on another thread, has set
                                    ' that player's flag on the table to 1. Each unfinished round
                                    ' adds 1 to kolCycles. With 1 second waits, a silent player
                                    ' holds this request for about 10 seconds.
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        strAnswer1 = vMassGame_Tables(kol4).vP1Ready.ToString()
                                        ch6 = "P1Ready"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(1000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2 = 1 Then v3_2 = 1
                                        End If
                                        ' An empty seat never holds the loop back. Another round
                                        ' runs only while a seated player has not acknowledged.
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                ' Player 2 is ready. The steps are the same as for player 1, using
                                ' seat 2's flags.
                                Case 8
                                    vMassGame_Tables(kol4).vP2Ready = 1
                                    fCheckGameBegun(kol4)
                                    vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1 = 0
                                    vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        strAnswer1 = vMassGame_Tables(kol4).vP2Ready.ToString()
                                        ch6 = "P2Ready"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(1000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                ' Player 1 is no longer ready. fCheckGameBegun then marks the game
                                ' as not begun and broadcasts GameBegun 0 before P1Ready is
                                ' pushed.
                                Case 9
                                    vMassGame_Tables(kol4).vP1Ready = 0
                                    fCheckGameBegun(kol4)
                                    vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1 = 0
                                    vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        strAnswer1 = vMassGame_Tables(kol4).vP1Ready.ToString()
                                        ch6 = "P1Ready"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(1000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                ' Player 2 is no longer ready. The steps match the player 1 case,
                                ' using seat 2's flags.
                                Case 10
                                    vMassGame_Tables(kol4).vP2Ready = 0
                                    fCheckGameBegun(kol4)
                                    vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1 = 0
                                    vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        strAnswer1 = vMassGame_Tables(kol4).vP2Ready.ToString()
                                        ch6 = "P2Ready"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(1000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                ' A new game starts at the table. After fNewGame, six loops push
                                ' GameIsFinished 0, DrawnGameEnabled 0, SurrenderEnabled 0,
                                ' P1Ready 0 and P2Ready 0, each with its own acknowledgement loop,
                                ' and the BeginNewGame loop follows. All of them share kolCycles.
                                ' If the retries run out in an earlier loop, the later values are
                                ' never pushed.
                                Case 11
                                    'Check_up_begin_new_game
                                    vMassGame_Tables(kol4).fNewGame()
                                    ' Each value's acknowledgement flags are cleared just before
                                    ' its loop, so an old acknowledgement cannot end the new loop.
                                    vMassGame_Tables(kol4).vFlagUpdateGameIsFinished_P1 = 0
                                    vMassGame_Tables(kol4).vFlagUpdateGameIsFinished_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        vMassGame_Tables(kol4).vGameIsFinished = 0
                                        ch6 = "GameIsFinished"
                                        strAnswer1 = vMassGame_Tables(kol4).vGameIsFinished.ToString()
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(400)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateGameIsFinished_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateGameIsFinished_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                    ' Draw offers are switched off for the new game.
                                    vMassGame_Tables(kol4).vFlagUpdateDrawnGameEnabled_P1 = 0
                                    vMassGame_Tables(kol4).vFlagUpdateDrawnGameEnabled_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        vMassGame_Tables(kol4).vDrawnGameEnabled = 0
                                        ch6 = "DrawnGameEnabled"
                                        strAnswer1 = vMassGame_Tables(kol4).vDrawnGameEnabled.ToString()
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(400)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateDrawnGameEnabled_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateDrawnGameEnabled_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                    ' Surrender is switched off for the new game.
                                    vMassGame_Tables(kol4).vFlagUpdateSurrenderEnabled_P1 = 0
                                    vMassGame_Tables(kol4).vFlagUpdateSurrenderEnabled_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        vMassGame_Tables(kol4).vSurrenderEnabled = 0
                                        ch6 = "SurrenderEnabled"
                                        strAnswer1 = vMassGame_Tables(kol4).vSurrenderEnabled.ToString()
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(400)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateSurrenderEnabled_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateSurrenderEnabled_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                    ' The play-again option is switched off for the new game.
                                    vMassGame_Tables(kol4).vFlagUpdatePlayOnceAgainEnabled_P1 = 0
                                    vMassGame_Tables(kol4).vFlagUpdatePlayOnceAgainEnabled_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        vMassGame_Tables(kol4).vPlayOnceAgainEnabled = 0
                                        ch6 = "PlayOnceAgainEnabled"
                                        strAnswer1 = vMassGame_Tables(kol4).vPlayOnceAgainEnabled.ToString()
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(400)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdatePlayOnceAgainEnabled_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdatePlayOnceAgainEnabled_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While

                                    ' Both seats are marked not ready again, so both players have
                                    ' to confirm readiness before the next game begins.
                                    vMassGame_Tables(kol4).vP1Ready = 0
                                    fCheckGameBegun(kol4)
                                    vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1 = 0
                                    vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        strAnswer1 = vMassGame_Tables(kol4).vP1Ready.ToString()
                                        ch6 = "P1Ready"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(1000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                    ' Same reset for seat 2, with its own broadcast of GameBegun 0
                                    ' from fCheckGameBegun.
                                    vMassGame_Tables(kol4).vP2Ready = 0
                                    fCheckGameBegun(kol4)
                                    vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1 = 0
                                    vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        strAnswer1 = vMassGame_Tables(kol4).vP2Ready.ToString()
                                        ch6 = "P2Ready"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(1000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While

                                    ' BeginNewGame is the final notice of the sequence.
                                    vMassGame_Tables(kol4).vFlagUpdateBeginNewGame_P1 = 0
                                    vMassGame_Tables(kol4).vFlagUpdateBeginNewGame_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    ' BeginNewGame carries no value, so it uses type 1 framing and
                                    ' a shorter 200 ms wait.
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        fMessagesToClients("BeginNewGame", "", kol4, v3_1, v3_2, 1)
                                        Thread.Sleep(200)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateBeginNewGame_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateBeginNewGame_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                ' Serialises the board as Size_pole_N_Symbols_pole_ followed by
                                ' N*N cell characters, with the first index changing fastest. For
                                ' N = 3 the nine characters are vpole1(0,0), vpole1(1,0),
                                ' vpole1(2,0), vpole1(0,1) and so on. The result is sent to both
                                ' seats.
                                Case 12
                                    Size_Pole_1 = vMassGame_Tables(kol4).fGetSize_Pole()
                                    ' The size is inside the value, so a reader can split the cell
                                    ' characters that follow into rows.
                                    strAnswer1 = "Size_pole_" + Size_Pole_1.ToString() + "_Symbols_pole_"
                                    For f2 = 0 To Size_Pole_1 - 1
                                        For j1 = 0 To Size_Pole_1 - 1
                                            strAnswer1 = strAnswer1 & vMassGame_Tables(kol4).vpole1(j1, f2)
                                        Next
                                    Next
                                    ch6 = "Get_data_pole"
                                    vNumTypeSend = 0
                                ' Closes the table at once, whoever sent the request, and
                                ' recounts. p only receives the error flags of the two setters.
                                Case 16 ' Close_game_table
                                    vMassGame_Tables(kol4) = Nothing
                                    ' The recount updates vNum_Game_Tables and
                                    ' vNum_Last_Game_Table, and the setter below stores the same
                                    ' count again.
                                    fCountingGameTables()
                                    fSetNum_Game_Tables(vNum_Game_Tables, p)
                                    fSetNum_Players(vNum_Players, p)
                                ' The game time is returned only to the sender.
                                Case 19
                                    strAnswer1 = vMassGame_Tables(kol4).vGameTime.ToString()
                                    ch6 = "GameTime"
                                    vNumTypeSend = 1
                                    Thread.Sleep(1500)
                                ' Acknowledgement requests: cases 23 to 26, 28 to 31, 33 to 35, 37
                                ' to 39 and 41 to 49. Each passes one pair of per-seat flags, and
                                ' fFlagsP1P2BehindATable sets the one that belongs to the sender's
                                ' seat. That is what ends the matching loop in the request thread
                                ' waiting for it.
                                Case 23
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagModsPlayer1IsUpdated_P1, vMassGame_Tables(kol4).vFlagModsPlayer1IsUpdated_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 24
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagModsPlayer2IsUpdated_P1, vMassGame_Tables(kol4).vFlagModsPlayer2IsUpdated_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 25
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P1, vMassGame_Tables(kol4).vFlagP1ReadyUpdated_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 26
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P1, vMassGame_Tables(kol4).vFlagP2ReadyUpdated_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 28
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P1, vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 29
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P1, vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 30
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P1, vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 31
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateBeginNewGame_P1, vMassGame_Tables(kol4).vFlagUpdateBeginNewGame_P2, vIP_Client.ToString(), kol1 + 1)
                                ' Sends the sender's seat the field once it exists. It first waits
                                ' in 1 second steps while vGamePoleCreated is 0. It then resends
                                ' GamePoleCreated until that seat acknowledges, and after that
                                ' sends the board every 5 seconds until the board is acknowledged.
                                ' Only the sender's own seat is checked, so a sender that matches
                                ' neither seat never finishes and uses up the retry budget.
                                Case 32
                                    If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P1 = 0
                                    If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
' Entered again for every waiting round and every resend of GamePoleCreated. The budget check
' comes first, so neither can repeat beyond vMaxNumCycles.
TakeField:
                                    If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                    strAnswer1 = vMassGame_Tables(kol4).vGamePoleCreated.ToString()
                                    ' The flag is compared as text, so any nonzero value counts as
                                    ' created.
                                    If strAnswer1 = "0" Then
                                        Thread.Sleep(1000)
                                        kolCycles = kolCycles + 1
                                        GoTo TakeField
                                    End If
                                    ch6 = "GamePoleCreated"
                                    ' Sent only to the sender, with type 2 framing.
                                    fSendMessageToClient(ch6, strAnswer1, vIP_Client.ToString(), kol1 + 1, 2)
                                    Thread.Sleep(200)
                                    If fCheckOnTablePresenceOnAServer(kol4) = True Then
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P2 = 1 Then v3_2 = 1
                                        End If
                                        If v3_1 = 0 And v3_2 = 0 Then
                                            kolCycles = kolCycles + 1
                                            GoTo TakeField
                                        End If
                                    End If
                                    ' The board flag is cleared for the sender's seat before the
                                    ' board loop.
                                    If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdatePole_P1 = 0
                                    If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdatePole_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    ' The board is rebuilt every round, so a move made during the
                                    ' wait is included in the next send.
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        Size_Pole_1 = vMassGame_Tables(kol4).fGetSize_Pole()
                                        strAnswer1 = "Size_pole_" + Size_Pole_1.ToString() + "_Symbols_pole_"
                                        For f2 = 0 To Size_Pole_1 - 1
                                            For j1 = 0 To Size_Pole_1 - 1
                                                strAnswer1 = strAnswer1 & vMassGame_Tables(kol4).vpole1(j1, f2)
                                            Next
                                        Next
                                        ch6 = "Get_data_pole"
                                        fSendMessageToClient(ch6, strAnswer1, vIP_Client.ToString(), kol1 + 1, 2)
                                        ' A 5 second wait per round gives up to about 50 seconds
                                        ' when the whole budget goes to this loop.
                                        Thread.Sleep(5000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdatePole_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdatePole_P2 = 1 Then v3_2 = 1
                                        End If
                                        If v3_1 = 0 And v3_2 = 0 Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                ' Board acknowledgement. It ends the board loops of case 32 and of
                                ' the move handling.
                                Case 33
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdatePole_P1, vMassGame_Tables(kol4).vFlagUpdatePole_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 34
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdatePlayer1BehindATable_P1, vMassGame_Tables(kol4).vFlagUpdatePlayer1BehindATable_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 35
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdatePlayer2BehindATable_P1, vMassGame_Tables(kol4).vFlagUpdatePlayer2BehindATable_P2, vIP_Client.ToString(), kol1 + 1)
                                ' The player count comes from the table and is sent only to the
                                ' sender.
                                Case 36
                                    strAnswer1 = vMassGame_Tables(kol4).fGetNum_Players().ToString()
                                    ch6 = "Quantity_the_person_behind_a_table"
                                    vNumTypeSend = 1
                                Case 37
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateFileName_Player1_P1, vMassGame_Tables(kol4).vFlagUpdateFileName_Player1_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 38
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateFileName_Player2_P1, vMassGame_Tables(kol4).vFlagUpdateFileName_Player2_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 39
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P1, vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P2, vIP_Client.ToString(), kol1 + 1)
                                ' Pushes the side to move, vSymbol1, to both seats until both
                                ' acknowledge, with 5 second waits.
                                Case 40
                                    vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P1 = 0
                                    vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P2 = 0
                                    v3_1 = 0
                                    v3_2 = 0
                                    While 1 = 1
                                        If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                        ' Read fresh each round, so a move made meanwhile is
                                        ' reflected.
                                        strAnswer1 = vMassGame_Tables(kol4).vSymbol1
                                        ch6 = "Symbol1"
                                        fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                        Thread.Sleep(5000)
                                        If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                        If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P1 = 1 Then v3_1 = 1
                                        End If
                                        If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                            If vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P2 = 1 Then v3_2 = 1
                                        End If
                                        If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                            kolCycles = kolCycles + 1
                                        Else
                                            Exit While
                                        End If
                                    End While
                                Case 41
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateYour_course_P1, vMassGame_Tables(kol4).vFlagUpdateYour_course_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 42
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateLastCourse_P1, vMassGame_Tables(kol4).vFlagUpdateLastCourse_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 43
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateRecord_of_courses_P1, vMassGame_Tables(kol4).vFlagUpdateRecord_of_courses_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 44
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateGameIsFinished_P1, vMassGame_Tables(kol4).vFlagUpdateGameIsFinished_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 45
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateGameBegun_P1, vMassGame_Tables(kol4).vFlagUpdateGameBegun_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 46
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateDrawnGameEnabled_P1, vMassGame_Tables(kol4).vFlagUpdateDrawnGameEnabled_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 47
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateSurrenderEnabled_P1, vMassGame_Tables(kol4).vFlagUpdateSurrenderEnabled_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 48
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdatePlayOnceAgainEnabled_P1, vMassGame_Tables(kol4).vFlagUpdatePlayOnceAgainEnabled_P2, vIP_Client.ToString(), kol1 + 1)
                                Case 49
                                    fFlagsP1P2BehindATable(kol4, vMassGame_Tables(kol4).vFlagUpdateChat_P1, vMassGame_Tables(kol4).vFlagUpdateChat_P2, vIP_Client.ToString(), kol1 + 1)
                                ' Answers to the seat probe sent by fCheckOfTables. Setting the
                                ' flag keeps the table alive through the current check.
                                Case 50
                                    vMassGame_Tables(kol4).vPresencePlayer1 = 1
                                ' Same for seat 2.
                                Case 51
                                    vMassGame_Tables(kol4).vPresencePlayer2 = 1
                            End Select
                            ' Replies to the sender use type 2 framing, e.g. 11_Symbol_HOST_+;.
                            If vNumTypeSend = 1 Then fSendMessageToClient(ch6, strAnswer1, vIP_Client.ToString(), kol1 + 1, 2)
                            ' Replies for both seats use type 3 framing through fSignal_2P, e.g.
                            ' 16_NickName_Player1_NAME;.
                            If vNumTypeSend = 0 Then fSendMessageToClient(ch6, strAnswer1, CStr(kol4), 3)
                        End If
                    End If
                End If
            End If
            ' Field access on one table. ADDR_5001_12_Table_number_3_17_Set_name_player_1_NAME;
            ' names table 3, then the length-prefixed field name Set_name_player_1, then the
            ' value. Get_ fields answer the sender at once. Set_ fields and actions apply each
            ' following underscore-separated value in turn.
            If j2 = 13 Then
                kol2 = kol2 + (Poz1 + 1 + a1 + 1)
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    If ch4 = "_" Or ch4 = ";" Then
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)

                        If q.fCheckInteger(ch4) = True Then
                            kol4 = Convert.ToInt32(ch4) 'номер столика
                        End If
                        Exit For
                    End If
                Next
                ' Text that is not a number leaves kol4 at its previous value, 0 on entry, so only
                ' an explicit -1 stops here.
                If kol4 = -1 Then Exit Sub

                ' Определяем имя поля
                v9 = 0
                ' Skips the table number and its underscore, so kol2 points at the field name
                ' length.
                kol2 = kol2 + (Poz1 + 1)
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    If ch4 = "_" Then
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)
                        If q.fCheckInteger(ch4) = True Then a1 = Convert.ToInt32(ch4)
                        ' Field names contain underscores, so they too are cut by the length a1
                        ' that was just read.
                        ch4 = ch6.Substring(kol2 + Poz1 + 1, a1)
                        ' f1 tells the value loop below what to do with each value. Get_ fields
                        ' answer here and leave f1 at a number that has no case in the value loop,
                        ' so any value after them is ignored.
                        vNumTypeSend = -1
                        f1 = 0
                        ' A field name that matches no case leaves f1 at 0 and vNumTypeSend at -1,
                        ' so the request has no effect.
                        Select Case ch4
                            Case "IP_address_P1"
                                f1 = 1
                                vNumTypeSend = 0
                            Case "IP_address_P2"
                                f1 = 2
                                vNumTypeSend = 0
                            Case "Port_P1"
                                f1 = 3
                                vNumTypeSend = 0
                            Case "Port_P2"
                                f1 = 4
                                vNumTypeSend = 0
                            Case "Set_name_player_1"
                                f1 = 5
                                vNumTypeSend = 0
                            Case "Set_name_player_2"
                                f1 = 6
                                vNumTypeSend = 0
                            Case "Set_file_name_player_1"
                                f1 = 7
                                vNumTypeSend = 0
                            Case "Set_file_name_player_2"
                                f1 = 8
                                vNumTypeSend = 0
                            Case "Get_Player1_Mod"
                                f1 = 9
                                strAnswer1 = vMassGame_Tables(kol4).vPlayer1_Mode.ToString()
                                ch6 = "Player1_Mod"
                                vNumTypeSend = 1
                            Case "Get_Player2_Mod"
                                f1 = 10
                                strAnswer1 = vMassGame_Tables(kol4).vPlayer2_Mode.ToString()
                                ch6 = "Player2_Mod"
                                vNumTypeSend = 1
                            Case "Set_Player1_Mod"
                                f1 = 11
                                vNumTypeSend = 0
                            Case "Set_Player2_Mod"
                                f1 = 12
                                vNumTypeSend = 0
                            Case "Set_symbol_in_data_pole"
                                f1 = 13
                                vNumTypeSend = 0
                            Case "Get_LastCourse"
                                f1 = 14
                                strAnswer1 = vMassGame_Tables(kol4).vLastCourse.ToString()
                                ch6 = "LastCourse"
                                vNumTypeSend = 1
                            Case "Get_Symbol1"
                                f1 = 15
                                strAnswer1 = vMassGame_Tables(kol4).vSymbol1
                                ch6 = "Symbol1"
                                vNumTypeSend = 1
                            Case "Get_Record_of_courses"
                                f1 = 16
                                strAnswer1 = vMassGame_Tables(kol4).vRecordOfCourses
                                ch6 = "Record_of_courses"
                                vNumTypeSend = 1
                            Case "Get_P1Ready"
                                f1 = 17
                                strAnswer1 = vMassGame_Tables(kol4).vP1Ready.ToString()
                                ch6 = "P1Ready"
                                vNumTypeSend = 1
                            Case "Get_P2Ready"
                                f1 = 18
                                strAnswer1 = vMassGame_Tables(kol4).vP2Ready.ToString()
                                ch6 = "P2Ready"
                                vNumTypeSend = 1
                            Case "Play_once_again_Player"
                                f1 = 19
                                vNumTypeSend = 0
                            Case "Get_PlayOnceAgainEnabled"
                                f1 = 20
                                strAnswer1 = vMassGame_Tables(kol4).vPlayOnceAgainEnabled.ToString()
                                ch6 = "PlayOnceAgainEnabled"
                                vNumTypeSend = 1
                            Case "Set_PlayOnceAgainEnabled"
                                f1 = 21
                                vNumTypeSend = 0
                            Case "DrawnGame_Player"
                                f1 = 22
                                vNumTypeSend = 0
                            Case "Get_DrawnGameEnabled"
                                f1 = 23
                                strAnswer1 = vMassGame_Tables(kol4).vDrawnGameEnabled.ToString()
                                ch6 = "DrawnGameEnabled"
                                vNumTypeSend = 1
                            Case "Set_DrawnGameEnabled"
                                f1 = 24
                                vNumTypeSend = 0
                            Case "Drawn_game_is_accepted_Player"
                                f1 = 25
                                vNumTypeSend = 0
                            Case "Surrender_Player"
                                f1 = 26
                                vNumTypeSend = 0
                            Case "Get_SurrenderEnabled"
                                f1 = 27
                                strAnswer1 = vMassGame_Tables(kol4).vSurrenderEnabled.ToString()
                                ch6 = "SurrenderEnabled"
                                vNumTypeSend = 1
                            Case "Set_SurrenderEnabled"
                                f1 = 28
                                vNumTypeSend = 0
                            Case "Set_symbol_HOST"
                                f1 = 29
                                vNumTypeSend = 0
                            Case "Set_Player1BehindATable"
                                f1 = 30
                                vNumTypeSend = 0
                            Case "Set_Player2BehindATable"
                                f1 = 31
                                vNumTypeSend = 0
                            Case "Get_Player1BehindATable"
                                f1 = 32
                                strAnswer1 = vMassGame_Tables(kol4).vPlayer1BehindATable.ToString()
                                ch6 = "Player1BehindATable"
                                vNumTypeSend = 1
                            Case "Get_Player2BehindATable"
                                f1 = 33
                                strAnswer1 = vMassGame_Tables(kol4).vPlayer2BehindATable.ToString()
                                ch6 = "Player2BehindATable"
                                vNumTypeSend = 1
                            Case "Player_left_because_of_a_table_Player"
                                f1 = 34
                                vNumTypeSend = 0
                            Case "Get_GameIsFinished"
                                f1 = 35
                                strAnswer1 = vMassGame_Tables(kol4).vGameIsFinished.ToString()
                                ch6 = "GameIsFinished"
                                vNumTypeSend = 1
                            Case "Get_GameTimePlayer1"
                                f1 = 36
                                strAnswer1 = vMassGame_Tables(kol4).vGameTimePlayer1.ToString()
                                ch6 = "GameTimePlayer1"
                                vNumTypeSend = 1
                                Thread.Sleep(1500)
                            Case "Get_GameTimePlayer2"
                                f1 = 37
                                strAnswer1 = vMassGame_Tables(kol4).vGameTimePlayer2.ToString()
                                ch6 = "GameTimePlayer2"
                                vNumTypeSend = 1
                                Thread.Sleep(1500)
                            Case "Get_TimeForACourse"
                                f1 = 38
                                strAnswer1 = vMassGame_Tables(kol4).fGetTime_To_Hod().ToString()
                                ch6 = "TimeForACourse"
                                vNumTypeSend = 1
                            ' Marks the table as created. From then on fCheckOfTables probes its
                            ' seats and removes it when neither answers.
                            Case "Table_created"
                                vMassGame_Tables(kol4).fSetCreated(1, vFlagError)
                            ' Presence question answered to the sender's own port, not to the
                            ' table.
                            Case "Check_up_server_presence"
                                fSendMessageToClient("Server_is_present", "", vIP_Client.ToString(), kol1 + 1, 1)
                            Case "Get_chat_messages"
                                f1 = 39
                                strAnswer1 = vMassGame_Tables(kol4).vChat
                                ch6 = "Chat"
                                vNumTypeSend = 1
                            Case "Whether_to_learn_the_field_is_created"
                                f1 = 40
                                strAnswer1 = vMassGame_Tables(kol4).vGamePoleCreated.ToString()
                                ch6 = "GamePoleCreated"
                                vNumTypeSend = 1
                        End Select
                        ' Get_ answers go only to the sender, before any values are read.
                        If vNumTypeSend = 1 Then fSendMessageToClient(ch6, strAnswer1, vIP_Client.ToString(), kol1 + 1, 2)
                        Exit For
                    End If
                Next

                ' Записываем значение поля
                kol2 = kol2 + (Poz1 + 1 + a1 + 1)
' Applies each value in turn with the same f1. Values are split at underscores and semicolons, so
' a value cannot contain either character.
Indentificator9:
                j3 = 0
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    If ch4 = "_" Or ch4 = ";" Then
                        If ch4 = ";" Then j3 = 0 Else j3 = 1
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)
                        ' Reset for every value. Only the seat updates in cases 30 and 31 set it
                        ' to 1, and their change is then broadcast to both seats after the Select.
                        vNumTypeSend = 0
                        ' A table removed while the values are processed makes the remaining
                        ' values have no effect.
                        If Not (vMassGame_Tables Is Nothing) Then
                            If Not (vMassGame_Tables(kol4) Is Nothing) Then
                                Select Case f1
                                    Case 1
                                        vMassGame_Tables(kol4).vIP_address_P1 = IPAddress.Parse(ch4)
                                    Case 2
                                        vMassGame_Tables(kol4).vIP_address_P2 = IPAddress.Parse(ch4)
                                    Case 3
                                        If q.fCheckInteger(ch4) = True Then vMassGame_Tables(kol4).vPort_P1 = Convert.ToInt32(ch4)
                                    Case 4
                                        If q.fCheckInteger(ch4) = True Then vMassGame_Tables(kol4).vPort_P2 = Convert.ToInt32(ch4)
                                    ' Setting seat 1's name also sets its flag: 1 for a non-empty
                                    ' name and 0 for an empty one. The flag decides whether
                                    ' NickName_Player1 replies carry the name. The new name is
                                    ' then pushed to both seats until acknowledged.
                                    Case 5
                                        vMassGame_Tables(kol4).fSetName_Player_1(ch4, vFlagError)
                                        If ch4 <> "" Then
                                            vMassGame_Tables(kol4).fSetFlagP1(1, vFlagError)
                                        Else
                                            vMassGame_Tables(kol4).fSetFlagP1(0, vFlagError)
                                        End If
                                        vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P1 = 0
                                        vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P2 = 0
                                        v3_1 = 0
                                        v3_2 = 0
                                        While 1 = 1
                                            ' The budget is shared with any earlier loop of this
                                            ' request.
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            strAnswer1 = ""
                                            If vMassGame_Tables(kol4).fGetFlagP1() <> 0 Then strAnswer1 = vMassGame_Tables(kol4).fGetName_Player_1()
                                            ch6 = "NickName_Player1"
                                            fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                            Thread.Sleep(5000)
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P2 = 1 Then v3_2 = 1
                                            End If
                                            If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While
                                    ' The same for seat 2's name and flag.
                                    Case 6
                                        vMassGame_Tables(kol4).fSetName_Player_2(ch4, vFlagError)
                                        If ch4 <> "" Then
                                            vMassGame_Tables(kol4).fSetFlagP2(1, vFlagError)
                                        Else
                                            vMassGame_Tables(kol4).fSetFlagP2(0, vFlagError)
                                        End If
                                        vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P1 = 0
                                        vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P2 = 0
                                        v3_1 = 0
                                        v3_2 = 0
                                        While 1 = 1
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            strAnswer1 = ""
                                            If vMassGame_Tables(kol4).fGetFlagP2() <> 0 Then strAnswer1 = vMassGame_Tables(kol4).fGetName_Player_2()
                                            ch6 = "NickName_Player2"
                                            fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                            Thread.Sleep(5000)
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P2 = 1 Then v3_2 = 1
                                            End If
                                            If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While
                                    ' Stores seat 1's file name and pushes it to both seats until
                                    ' acknowledged, with 5 second waits.
                                    Case 7
                                        vMassGame_Tables(kol4).vFileNameP1 = ch4
                                        vMassGame_Tables(kol4).vFlagUpdateFileName_Player1_P1 = 0
                                        vMassGame_Tables(kol4).vFlagUpdateFileName_Player1_P2 = 0
                                        v3_1 = 0
                                        v3_2 = 0
                                        While 1 = 1
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            strAnswer1 = vMassGame_Tables(kol4).vFileNameP1
                                            ch6 = "FileName_Player1"
                                            fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                            Thread.Sleep(5000)
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateFileName_Player1_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateFileName_Player1_P2 = 1 Then v3_2 = 1
                                            End If
                                            If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While
                                    ' Stores seat 2's file name and pushes it in the same way.
                                    Case 8
                                        vMassGame_Tables(kol4).vFileNameP2 = ch4
                                        vMassGame_Tables(kol4).vFlagUpdateFileName_Player2_P1 = 0
                                        vMassGame_Tables(kol4).vFlagUpdateFileName_Player2_P2 = 0
                                        v3_1 = 0
                                        v3_2 = 0
                                        While 1 = 1
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            strAnswer1 = vMassGame_Tables(kol4).vFileNameP2
                                            ch6 = "FileName_Player2"
                                            fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                            Thread.Sleep(5000)
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateFileName_Player2_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateFileName_Player2_P2 = 1 Then v3_2 = 1
                                            End If
                                            If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While
                                    ' A mode change is applied only for an integer value, and it
                                    ' is then pushed to both seats with 5 second waits. Text that
                                    ' is not a number changes nothing and sends nothing.
                                    Case 11
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vPlayer1_Mode = Convert.ToInt32(ch4)
                                            vMassGame_Tables(kol4).vFlagModsPlayer1IsUpdated_P1 = 0
                                            vMassGame_Tables(kol4).vFlagModsPlayer1IsUpdated_P2 = 0
                                            v3_1 = 0
                                            v3_2 = 0
                                            While 1 = 1
                                                If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                                strAnswer1 = vMassGame_Tables(kol4).vPlayer1_Mode.ToString()
                                                ch6 = "Player1_Mod"
                                                fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                                Thread.Sleep(5000)
                                                If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagModsPlayer1IsUpdated_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagModsPlayer1IsUpdated_P2 = 1 Then v3_2 = 1
                                                End If
                                                If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                    kolCycles = kolCycles + 1
                                                Else
                                                    Exit While
                                                End If
                                            End While
                                        End If
                                    ' Seat 2's mode is handled in the same way.
                                    Case 12
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vPlayer2_Mode = Convert.ToInt32(ch4)
                                            vMassGame_Tables(kol4).vFlagModsPlayer2IsUpdated_P1 = 0
                                            vMassGame_Tables(kol4).vFlagModsPlayer2IsUpdated_P2 = 0
                                            v3_1 = 0
                                            v3_2 = 0
                                            While 1 = 1
                                                If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                                strAnswer1 = vMassGame_Tables(kol4).vPlayer2_Mode.ToString()
                                                ch6 = "Player2_Mod"
                                                fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                                Thread.Sleep(5000)
                                                If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagModsPlayer2IsUpdated_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagModsPlayer2IsUpdated_P2 = 1 Then v3_2 = 1
                                                End If
                                                If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                    kolCycles = kolCycles + 1
                                                Else
                                                    Exit While
                                                End If
                                            End While
                                        End If
                                    ' Makes a move. The value's first character is the symbol, and
                                    ' the characters from the third one onward are the cell
                                    ' number. q.fRez_N receives the field size and that number,
                                    ' and the board indexes are then read from q.j and q.i.
                                    Case 13
                                        gg = ch4.Substring(0, 1)
                                        ' Only + and 0 are accepted as symbols. An empty value
                                        ' throws at the Substring, and the catch drops the
                                        ' request.
                                        If gg <> "+" And gg <> "0" Then GoTo End1
                                        ' Only the side to move may move: "+" is player 1's symbol and "0" player 2's
                                        If gg <> vMassGame_Tables(kol4).vSymbol1 Or fToLearnNumberOfPlayer(kol4, vIP_Client.ToString(), kol1 + 1) <> If(gg = "+", 1, 2) Then GoTo End1
                                        ' Length of the number part, e.g. 3 for a five-character
                                        ' value. A value of one character makes it -1, and the
                                        ' Substring throws.
                                        a1 = ch4.Length - 2
                                        ch7 = ch4.Substring(2, a1) ' номер
                                        ' A number part that is not an integer leaves a2 at its
                                        ' previous value, 0 on entry.
                                        If q.fCheckInteger(ch7) = True Then a2 = Convert.ToInt32(ch7)
                                        q.fRez_N(vMassGame_Tables(kol4).fGetSize_Pole(), a2)
                                        kol6 = q.j
                                        kol7 = q.i
                                        ' Only an empty cell, marked ".", can take a move.
                                        ' Otherwise the request ends with nothing changed.
                                        If vMassGame_Tables(kol4).vpole1(kol6, kol7) <> "." Then GoTo End1

                                        ' The move is stored, the record gets a line such as 12. +
                                        ' (42) followed by CRLF, the move counter advances and the
                                        ' side to move flips, all before any client is told.
                                        vMassGame_Tables(kol4).vpole1(kol6, kol7) = gg
                                        vMassGame_Tables(kol4).vLastCourse = a2
                                        ' The record is cumulative, so a Get_Record_of_courses
                                        ' reply carries every move of the game so far.
                                        vMassGame_Tables(kol4).vRecordOfCourses += vMassGame_Tables(kol4).vCourseNumber.ToString() + ". " + gg + " (" + a2.ToString() + ")" + vbCrLf
                                        vMassGame_Tables(kol4).vCourseNumber += 1
                                        ' + always alternates with 0, so vSymbol1 names the side
                                        ' that moves next.
                                        If vMassGame_Tables(kol4).vSymbol1 = "+" Then  ' Меняем символ текущего хода
                                            vMassGame_Tables(kol4).vSymbol1 = "0"
                                        Else
                                            vMassGame_Tables(kol4).vSymbol1 = "+"
                                        End If
                                        ' The second timer is always stopped, and it is started
                                        ' again only while a game is running.
                                        vMassGame_Tables(kol4).fStopTimer2()
                                        If vMassGame_Tables(kol4).vGameBegun = 1 Then vMassGame_Tables(kol4).fSetTimer2()

                                        ' vSymbol1 has already flipped, so this picks the player
                                        ' who moves next: 0 means seat 2 and + means seat 1.
                                        If vMassGame_Tables(kol4).vSymbol1 = "0" Then
                                            vIP_address_ToMove = vMassGame_Tables(kol4).vIP_address_P2
                                            vPort_ToMove = vMassGame_Tables(kol4).vPort_P2
                                            vNumberOfThePlayer = 2
                                        Else
                                            vIP_address_ToMove = vMassGame_Tables(kol4).vIP_address_P1
                                            vPort_ToMove = vMassGame_Tables(kol4).vPort_P1
                                            vNumberOfThePlayer = 1
                                        End If

                                        ' Without an address for the next seat, nothing more is
                                        ' sent, and the end-of-game checks below are skipped as
                                        ' well.
                                        If vIP_address_ToMove Is Nothing Then Exit Sub

                                        ' Обновляем поле для одного игрока
                                        vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P1 = 0
                                        ' Both seats first learn whose turn it is, and wait until
                                        ' both have acknowledged.
                                        vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P2 = 0
                                        v3_1 = 0
                                        v3_2 = 0
                                        ' The shorter 400 ms wait keeps the turn change quick, at
                                        ' up to about 4 seconds when it is not acknowledged.
                                        While 1 = 1
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            strAnswer1 = vMassGame_Tables(kol4).vSymbol1
                                            ch6 = "Symbol1"
                                            fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                            Thread.Sleep(400)
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vMassGame_Tables(kol4).vFlagUpdateButtonACourseAndTextBox_P1P2_P2 = 1 Then v3_2 = 1
                                            End If
                                            If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While

                                        ' Clears the next player's acknowledgement flags for field
                                        ' creation, board, last move, turn and record, before the
                                        ' combined loop below.
                                        If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P1 = 0
                                        If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P2 = 0
                                        If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdatePole_P1 = 0
                                        If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdatePole_P2 = 0
                                        If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdateLastCourse_P1 = 0
                                        If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdateLastCourse_P2 = 0
                                        If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdateYour_course_P1 = 0
                                        If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdateYour_course_P2 = 0
                                        If vNumberOfThePlayer = 1 Then vMassGame_Tables(kol4).vFlagUpdateRecord_of_courses_P1 = 0
                                        If vNumberOfThePlayer = 2 Then vMassGame_Tables(kol4).vFlagUpdateRecord_of_courses_P2 = 0
                                        ' Each round sends GamePoleCreated, the board, the last
                                        ' move and the record to the next player only. It then
                                        ' checks that player's acknowledgements in that order. The
                                        ' first one still missing costs a retry and starts the
                                        ' round again. The loop ends once all four are set or the
                                        ' table is gone.
                                        While 1 = 1
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            strAnswer1 = vMassGame_Tables(kol4).vGamePoleCreated.ToString()
                                            If strAnswer1 = "0" Then
                                                Thread.Sleep(1000)
                                                kolCycles = kolCycles + 1
                                                GoTo TakeField
                                            End If
                                            ch6 = "GamePoleCreated"
                                            ' Sent to the stored address and port of the next
                                            ' seat, not to the sender.
                                            fSendMessageToClient(ch6, strAnswer1, vIP_address_ToMove.ToString(), vPort_ToMove, 2)
                                            Thread.Sleep(200)

                                            ' The board is serialised as in case 12.
                                            Size_Pole_1 = vMassGame_Tables(kol4).fGetSize_Pole()
                                            strAnswer1 = "Size_pole_" + Size_Pole_1.ToString() + "_Symbols_pole_"
                                            For f4 = 0 To Size_Pole_1 - 1
                                                For f5 = 0 To Size_Pole_1 - 1
                                                    strAnswer1 = strAnswer1 & vMassGame_Tables(kol4).vpole1(f5, f4)
                                                Next
                                            Next

                                            ch6 = "Get_data_pole"
                                            fSendMessageToClient(ch6, strAnswer1, vIP_address_ToMove.ToString(), vPort_ToMove, 2)
                                            Thread.Sleep(400)
                                            strAnswer1 = vMassGame_Tables(kol4).vLastCourse.ToString()
                                            ch6 = "LastCourse"
                                            fSendMessageToClient(ch6, strAnswer1, vIP_address_ToMove.ToString(), vPort_ToMove, 2)

                                            strAnswer1 = vMassGame_Tables(kol4).vRecordOfCourses
                                            ch6 = "Record_of_courses"
                                            fSendMessageToClient(ch6, strAnswer1, vIP_address_ToMove.ToString(), vPort_ToMove, 2)

                                            ' A pause after the four sends gives that seat time to
                                            ' acknowledge before the checks.
                                            Thread.Sleep(1000)

                                            ' The flags are reset before each check so that only
                                            ' the current acknowledgement counts.
                                            v3_1 = 0
                                            v3_2 = 0
                                            If fCheckOnTablePresenceOnAServer(kol4) = True Then
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdateGamePoleCreated_P2 = 1 Then v3_2 = 1
                                                End If
                                                If v3_1 = 0 And v3_2 = 0 Then
                                                    kolCycles = kolCycles + 1
                                                    Continue While
                                                End If
                                            End If

                                            v3_1 = 0
                                            v3_2 = 0
                                            If fCheckOnTablePresenceOnAServer(kol4) = True Then
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdatePole_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdatePole_P2 = 1 Then v3_2 = 1
                                                End If
                                                If v3_1 = 0 And v3_2 = 0 Then
                                                    kolCycles = kolCycles + 1
                                                    Continue While
                                                End If
                                            End If

                                            v3_1 = 0
                                            v3_2 = 0
                                            If fCheckOnTablePresenceOnAServer(kol4) = True Then
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdateLastCourse_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdateLastCourse_P2 = 1 Then v3_2 = 1
                                                End If
                                                If v3_1 = 0 And v3_2 = 0 Then
                                                    kolCycles = kolCycles + 1
                                                    Continue While
                                                End If
                                            End If

                                            ' Only this last check can leave the loop when the
                                            ' table has disappeared.
                                            v3_1 = 0
                                            v3_2 = 0
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdateRecord_of_courses_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdateRecord_of_courses_P2 = 1 Then v3_2 = 1
                                            End If
                                            If v3_1 = 0 And v3_2 = 0 Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While

                                        ' Once the move counter reaches the field size squared
                                        ' plus one, e.g. 226 on a field of size 15, the game is
                                        ' ended and rated as a draw.
                                        If vMassGame_Tables(kol4).vCourseNumber = Math.Pow(vMassGame_Tables(kol4).fGetSize_Pole(), 2) + 1 Then
                                            fGameIsFinished(kol4)
                                            fRatingChange(1, 0, kol4)
                                            vMassGame_Tables(kol4).fTurnChange(kol4)
                                        End If
                                        ' When fLine5_main reports True, the table's vWin goes to
                                        ' fRatingChange, which scores player 1 as the winner for 1
                                        ' and the loser for 2.
                                        If vMassGame_Tables(kol4).fLine5_main() = True Then
                                            fGameIsFinished(kol4)
                                            fRatingChange(2, vMassGame_Tables(kol4).vWin, kol4)
                                            vMassGame_Tables(kol4).fTurnChange(kol4)
                                        End If

                                        ' fGameIsFinished clears vGameBegun, so a finished game
                                        ' skips the turn notice. If its retries ran out before
                                        ' that point, the notice below is still sent.
                                        If vMassGame_Tables(kol4).vGameBegun = 0 Then Exit Sub

                                        ' Уведомляем одного игрока
                                        v3_1 = 0
                                        v3_2 = 0
                                        ' Tells only the next player that it is their turn,
                                        ' repeating every 400 ms until that seat acknowledges.
                                        While 1 = 1
                                            If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                            fSendMessageToClient("Your_course", "", vIP_address_ToMove.ToString(), vPort_ToMove, 1)
                                            Thread.Sleep(400)
                                            If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                            If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                If vNumberOfThePlayer = 1 And vMassGame_Tables(kol4).vFlagUpdateYour_course_P1 = 1 Then v3_1 = 1
                                            End If
                                            If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                If vNumberOfThePlayer = 2 And vMassGame_Tables(kol4).vFlagUpdateYour_course_P2 = 1 Then v3_2 = 1
                                            End If
                                            If v3_1 = 0 And v3_2 = 0 Then
                                                kolCycles = kolCycles + 1
                                            Else
                                                Exit While
                                            End If
                                        End While
                                    ' Play-again request. The value is the requesting seat, and
                                    ' fMessageSending forwards Play_once_again to the other seat.
                                    Case 19
                                        gg = ch4
                                        ch6 = "Play_once_again"
                                        fMessageSending(gg, ch6, kol4)
                                    ' Integer values only; anything else leaves the setting
                                    ' unchanged.
                                    Case 21
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vPlayOnceAgainEnabled = Convert.ToInt32(ch4)
                                        End If
                                    ' Draw offer. It is forwarded to the other seat, and draw
                                    ' offers are then switched off at the table.
                                    Case 22
                                        gg = ch4
                                        ch6 = "DrawnGame"
                                        fMessageSending(gg, ch6, kol4)
                                        vMassGame_Tables(kol4).vDrawnGameEnabled = 0
                                    ' Integer values only; anything else leaves the setting
                                    ' unchanged.
                                    Case 24
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vDrawnGameEnabled = Convert.ToInt32(ch4)
                                        End If
                                    ' Accepted draw. The other seat is told, the game ends, it is
                                    ' rated as a draw, and fTurnChange is called on the table.
                                    Case 25
                                        gg = ch4
                                        ch6 = "Drawn_game_is_accepted"
                                        fMessageSending(gg, ch6, kol4)
                                        fGameIsFinished(kol4)
                                        fRatingChange(1, 0, kol4)
                                        vMassGame_Tables(kol4).fTurnChange(kol4)
                                    Case 26 ' Сдался ' Уведомляем другого игрока
                                        gg = ch4
                                        ch6 = "Opponent_has_surrendered"
                                        fMessageSending(gg, ch6, kol4)
                                        fGameIsFinished(kol4)
                                        ' The surrendering seat loses: seat 1 gives result 2
                                        ' (player 1 loses), and seat 2 gives result 1 (player 1
                                        ' wins).
                                        If gg = "1" Then fRatingChange(2, 2, kol4)
                                        If gg = "2" Then fRatingChange(2, 1, kol4)
                                        vMassGame_Tables(kol4).fTurnChange(kol4)
                                    ' Integer values only; anything else leaves the setting
                                    ' unchanged.
                                    Case 28
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vSurrenderEnabled = Convert.ToInt32(ch4)
                                        End If
                                    Case 29
                                        ' Any other host symbol is ignored.
                                        If ch4 = "+" Or ch4 = "0" Then vMassGame_Tables(kol4).fSetSymbol_Player_HOST(ch4, vFlagError)
                                    ' Seat occupancy change. The value is stored and the seats are
                                    ' recounted by fCountUpQuantityOfPlayersBehindATable, which
                                    ' removes the table when both seats are empty. The new value
                                    ' is broadcast to both seats after the Select.
                                    Case 30
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vPlayer1BehindATable = Convert.ToInt32(ch4)
                                            strAnswer1 = vMassGame_Tables(kol4).vPlayer1BehindATable.ToString()
                                            ch6 = "Player1BehindATable"
                                            vNumTypeSend = 1
                                        End If
                                        fCountUpQuantityOfPlayersBehindATable(kol4)
                                    ' The same for seat 2.
                                    Case 31
                                        If q.fCheckInteger(ch4) = True Then
                                            vMassGame_Tables(kol4).vPlayer2BehindATable = Convert.ToInt32(ch4)
                                            strAnswer1 = vMassGame_Tables(kol4).vPlayer2BehindATable.ToString()
                                            ch6 = "Player2BehindATable"
                                            vNumTypeSend = 1
                                        End If
                                        fCountUpQuantityOfPlayersBehindATable(kol4)
                                    Case 34
                                        ' fGameIsFinished sets vGameBegun to 0, so the leaver's loss is rated by the value before it
                                        Dim vGameBegun1 As Integer = vMassGame_Tables(kol4).vGameBegun
                                        If vGameBegun1 = 1 Then fGameIsFinished(kol4)
                                        ' The recount runs before the leaving seat's flag is
                                        ' cleared below, so the leaving player is still counted in
                                        ' it.
                                        fCountUpQuantityOfPlayersBehindATable(kol4)
                                        ' Один из игроков вышел из-за стола
                                        If ch4 = "1" Then ' Конец игры и регистрация рейтинга
                                            ' Leaving a running game counts as a loss for the
                                            ' leaver. Seat 1 is then emptied: mode 0, no file, not
                                            ' ready, no name, not seated, no address and port -1.
                                            If vGameBegun1 = 1 Then fRatingChange(2, 2, kol4)
                                            ' With its address gone, seat 1 is skipped by every
                                            ' later broadcast for this table.
                                            vMassGame_Tables(kol4).vPlayer1_Mode = 0 '0 - Пусто, 1 - Человек, 2 - Комп
                                            vMassGame_Tables(kol4).vFileNameP1 = ""
                                            vMassGame_Tables(kol4).vP1Ready = 0
                                            vMassGame_Tables(kol4).fSetName_Player_1("", vFlagError)
                                            vMassGame_Tables(kol4).vPlayer1BehindATable = 0
                                            vMassGame_Tables(kol4).vIP_address_P1 = Nothing
                                            vMassGame_Tables(kol4).vPort_P1 = -1
                                            vMassGame_Tables(kol4).fSetFlagP1(0, p)
                                            vMassGame_Tables(kol4).vFlagUpdatePlayer1BehindATable_P1 = 0
                                            vMassGame_Tables(kol4).vFlagUpdatePlayer1BehindATable_P2 = 0
                                            v3_1 = 0
                                            v3_2 = 0
                                            While 1 = 1
                                                If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                                strAnswer1 = vMassGame_Tables(kol4).vPlayer1BehindATable.ToString()
                                                ch6 = "Player1BehindATable"
                                                fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                                Thread.Sleep(5000)
                                                If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdatePlayer1BehindATable_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdatePlayer1BehindATable_P2 = 1 Then v3_2 = 1
                                                End If
                                                If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                    kolCycles = kolCycles + 1
                                                Else
                                                    Exit While
                                                End If
                                            End While
                                            ' The now empty name is pushed as well, and remaining
                                            ' players receive an empty NickName_Player1.
                                            vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P1 = 0
                                            vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P2 = 0
                                            v3_1 = 0
                                            v3_2 = 0
                                            While 1 = 1
                                                If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                                strAnswer1 = ""
                                                If vMassGame_Tables(kol4).fGetFlagP1() <> 0 Then strAnswer1 = vMassGame_Tables(kol4).fGetName_Player_1()
                                                ch6 = "NickName_Player1"
                                                fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                                Thread.Sleep(5000)
                                                If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdateNickName_Player1_P2 = 1 Then v3_2 = 1
                                                End If
                                                If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                    kolCycles = kolCycles + 1
                                                Else
                                                    Exit While
                                                End If
                                            End While
                                        End If
                                        ' Seat 2 leaving: a running game is rated as a win for
                                        ' player 1, and seat 2 is emptied and announced the same
                                        ' way.
                                        If ch4 = "2" Then ' Конец игры и регистрация рейтинга
                                            If vGameBegun1 = 1 Then fRatingChange(2, 1, kol4)
                                            vMassGame_Tables(kol4).vPlayer2_Mode = 0 '0 - Пусто, 1 - Человек, 2 - Комп
                                            vMassGame_Tables(kol4).vFileNameP2 = ""
                                            vMassGame_Tables(kol4).vP2Ready = 0
                                            vMassGame_Tables(kol4).fSetName_Player_2("", vFlagError)
                                            vMassGame_Tables(kol4).vPlayer2BehindATable = 0
                                            vMassGame_Tables(kol4).vIP_address_P2 = Nothing
                                            vMassGame_Tables(kol4).vPort_P2 = -1
                                            vMassGame_Tables(kol4).fSetFlagP2(0, p)
                                            vMassGame_Tables(kol4).vFlagUpdatePlayer2BehindATable_P1 = 0
                                            vMassGame_Tables(kol4).vFlagUpdatePlayer2BehindATable_P2 = 0
                                            v3_1 = 0
                                            v3_2 = 0
                                            While 1 = 1
                                                If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                                strAnswer1 = vMassGame_Tables(kol4).vPlayer2BehindATable.ToString()
                                                ch6 = "Player2BehindATable"
                                                fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                                Thread.Sleep(5000)
                                                If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdatePlayer2BehindATable_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdatePlayer2BehindATable_P2 = 1 Then v3_2 = 1
                                                End If
                                                If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                    kolCycles = kolCycles + 1
                                                Else
                                                    Exit While
                                                End If
                                            End While
                                            vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P1 = 0
                                            vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P2 = 0
                                            v3_1 = 0
                                            v3_2 = 0
                                            While 1 = 1
                                                If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                                                strAnswer1 = ""
                                                If vMassGame_Tables(kol4).fGetFlagP2() <> 0 Then strAnswer1 = vMassGame_Tables(kol4).fGetName_Player_2()
                                                ch6 = "NickName_Player2"
                                                fMessagesToClients(ch6, strAnswer1, kol4, v3_1, v3_2, 2)
                                                Thread.Sleep(5000)
                                                If fCheckOnTablePresenceOnAServer(kol4) = False Then Exit While
                                                If vMassGame_Tables(kol4).vPlayer1BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P1 = 1 Then v3_1 = 1
                                                End If
                                                If vMassGame_Tables(kol4).vPlayer2BehindATable = 1 Then
                                                    If vMassGame_Tables(kol4).vFlagUpdateNickName_Player2_P2 = 1 Then v3_2 = 1
                                                End If
                                                If (v3_1 = 0 And vMassGame_Tables(kol4).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(kol4).vPlayer2BehindATable = 1) Then
                                                    kolCycles = kolCycles + 1
                                                Else
                                                    Exit While
                                                End If
                                            End While
                                        End If
                                End Select
                                ' Only cases 30 and 31 reach this with vNumTypeSend at 1.
                                If vNumTypeSend = 1 Then fSendMessageToClient(ch6, strAnswer1, CStr(kol4), 3)
                            End If
                        End If
                    End If
                Next
                ' Reads the next value when an underscore followed the current one.
                If j3 = 1 Then GoTo Indentificator9
            End If
            ' Returns the server name, or an empty value when none is set.
            If j2 = 14 Then
                strAnswer1 = fGetName()
                ch6 = "Name_server"
                fSendMessageToClient(ch6, strAnswer1, vIP_Client.ToString(), kol1 + 1, 2)
            End If
            ' Builds one record per live table, joined by underscores. Each record is 5_Table_
            ' followed by id, name, players, maximum players, field size, time per move and turn
            ' change. For table 2 with one of two players, field 15, 30 per move and turn change
            ' 1, the record is 5_Table_2_<name>_1_2_15_30_1. With no tables the value is empty.
            If j2 = 15 Then ' Get_inf_game_tables
                strAnswer1 = ""
                gg = "Table" 'inf.game.tables (  ID_Game_Table_1 + Name_Game_Table_2 + Num_Players_3  )
                ' f1 turns 1 after the first record is written, so no underscore is put before the
                ' first record.
                f1 = 0
                For j1 = 0 To vNum_Last_Game_Table
                    ' The separator is added before each later index, even when that slot turns
                    ' out to be empty.
                    If f1 = 1 Then strAnswer1 = strAnswer1 + "_"
                    If Not (vMassGame_Tables Is Nothing) Then
                        If Not (vMassGame_Tables(j1) Is Nothing) Then
                            ' The record holds the table's stored vID, which fCreate_Game_Table
                            ' sets to its index.
                            strAnswer1 = strAnswer1 + gg.Length.ToString() + "_" + gg + "_" + vMassGame_Tables(j1).vID.ToString() + "_" + vMassGame_Tables(j1).fGetName_GT() + "_" + vMassGame_Tables(j1).fGetNum_Players().ToString() + "_" + vMassGame_Tables(j1).fGetMax_Num_Players().ToString() + "_" + vMassGame_Tables(j1).fGetSize_Pole().ToString() + "_" + vMassGame_Tables(j1).fGetTime_To_Hod().ToString() + "_" + vMassGame_Tables(j1).fGetTurnChange().ToString()
                            If f1 = 0 Then f1 = 1
                        End If
                    End If
                Next
                ch6 = "Inf_game_tables"
                fSendMessageToClient(ch6, strAnswer1, vIP_Client.ToString(), kol1 + 1, 2)
            End If
            ' Registers a player. The arguments are label and value pairs, PlayerNickname and then
            ' Key, e.g. ADDR_5001_17_Connect_to_server_PlayerNickname_NICK_Key_KEY;. Reading stops
            ' after the Key value, so the nickname has to come first.
            If j2 = 20 Then ' Подключение игрока к серверу
                ' kol2 now points at the first label.
                kol2 = kol2 + (Poz1 + 1 + a1 + 1)
                v9 = 0
                f1 = 0
' Each pass reads one token. v9 = 1 or 2 means a label was just read and the next token is its
' value. f1 = 1 means a nickname was stored and the Key pair is still to come.
Entry2:
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    If ch4 = "_" Or ch4 = ";" Then
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)
                        ' An empty value token is not stored.
                        If v9 > 0 Then
                            If ch4 <> "" Then
                                Select Case v9
                                    Case 1
                                        vNickName = ch4
                                        f1 = 1
                                    Case 2
                                        vKey = ch4
                                        f1 = 0
                                End Select
                                If v9 > 0 Then kol2 = j1 + 1
                                v9 = 0
                                GoTo EndEntry2
                            End If
                        End If

                        ' A token that matches no label leaves v9 at 0.
                        If v9 = 0 Then
                            Select Case ch4
                                Case "PlayerNickname"
                                    v9 = 1
                                Case "Key"
                                    v9 = 2
                            End Select
                            If v9 > 0 Then kol2 = j1 + 1 : GoTo EndEntry2 ' отступаем от регионального значения
                        End If
                    End If
                Next
EndEntry2:
                ' The loop stops once the Key value has cleared both v9 and f1.
                If v9 > 0 Or f1 = 1 Then GoTo Entry2
                v9 = 0
                f1 = 0
                ' Проверяем, нет ли совпадений ника и ключа
                ' Если нет, добавляем игрока и выдаем ему порт
                ' Ждем подтверждения подключения от клиента

                If fCheckNickName(vNickName) = True Then v9 = 1 Else fSendMessageToClient("Nickname_it_is_occupied", "", vIP_Client.ToString(), kol1 + 1, 0)
                If fCheckKey(vKey) = True Then f1 = 1 Else fSendMessageToClient("Key_is_occupied", "", vIP_Client.ToString(), kol1 + 1, 0)
                ' Both the nickname and the key must be unused. A clash is reported to the sender
                ' as unframed type 0 text, and no player is added.
                If v9 = 1 And f1 = 1 Then
                    ' fAddPlayer returns the dedicated port and the slot through ByRef. The 0 and
                    ' -1 set here remain when it fails, for example with an empty key or when no
                    ' free port is found, and the nickname is then deleted again.
                    vPortForClient = 0
                    vNumNewClient = -1
                    fAddPlayer(vNickName, vKey, vIP_Client.ToString(), kol1 + 1, vPortForClient, vNumNewClient)
                    If vPortForClient <> 0 And vNumNewClient <> -1 Then
' Announces the dedicated port to the client every 10 seconds until the confirmation request sets
' vMass_PresenceToConnectClient for this slot. That is at most 10 announcements, or about 100
' seconds.
del:                    If kolCycles = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                        fSendMessageToClient("We_were_connected", vPortForClient.ToString(), vIP_Client.ToString(), kol1 + 1, 2)
                        Thread.Sleep(10000)
                        kolCycles = kolCycles + 1
                        ' The confirmation is handled by another request thread through
                        ' fFindNumClientOnPort, which sets this flag.
                        If vMass_PresenceToConnectClient(vNumNewClient) = 0 Then GoTo del
                    Else
                        ' If no port was obtained, fDelPlayer sends You_are_removed and clears any
                        ' entry made for this nickname.
                        fDelPlayer(vNickName)
                    End If
                    f1 = 18
                End If
            End If
            ' Chat message, made of label and value pairs. The PlayerNum value appends that seat's
            ' nickname and a colon to vChat. The Message value appends the text and CRLF, and
            ' fUpdateChat then pushes the whole chat to both seats. A table number that names no
            ' live table ends the request.
            If j2 = 21 Then
                kol2 = kol2 + (Poz1 + 1 + a1 + 1)
                v9 = 0
                f1 = 0
                j3 = 0

' Same label and value reading as Entry2. f1 = 1 keeps the loop going after the table and seat
' values, so the message value can follow.
Entry3:
                For j1 = kol2 To ch6.Length - 1
                    ch4 = ch6.Substring(j1, 1)
                    If ch4 = "_" Or ch4 = ";" Then
                        Poz1 = j1 - kol2
                        ch4 = ch6.Substring(kol2, Poz1)
                        If v9 > 0 Then
                            If ch4 <> "" Then
                                Select Case v9
                                    Case 1
                                        ' A missing table sets j3, which ends the request at endP.
                                        If q.fCheckInteger(ch4) = True Then
                                            kol4 = Convert.ToInt32(ch4)
                                            If Not (vMassGame_Tables Is Nothing) Then
                                                If Not (vMassGame_Tables(kol4) Is Nothing) Then

                                                Else
                                                    j3 = 1 ' So that goes out
                                                End If
                                            Else
                                                j3 = 1 ' So that goes out
                                            End If
                                            f1 = 1
                                            If j3 = 1 Then GoTo endP ' So that goes out
                                        End If
                                    Case 2
                                        ' A seat other than 1 or 2 leaves gg at its previous
                                        ' value, which may be Nothing, so the line below then adds
                                        ' only the colon.
                                        If q.fCheckInteger(ch4) = True Then vPlayerNum = Convert.ToInt32(ch4)
                                        If vPlayerNum = 1 Then
                                            gg = vMassGame_Tables(kol4).fGetName_Player_1()
                                        End If
                                        If vPlayerNum = 2 Then
                                            gg = vMassGame_Tables(kol4).fGetName_Player_2()
                                        End If
                                        ' The nickname and colon are added before the message text
                                        ' arrives in the next pair.
                                        vMassGame_Tables(kol4).vChat += gg + ":"
                                        f1 = 1
                                    Case 3
                                        ' Each message becomes one line of the cumulative chat,
                                        ' and the whole text is resent every time.
                                        vMassGame_Tables(kol4).vChat += ch4 + vbCrLf
                                        fUpdateChat(kol4)
                                        f1 = 0
                                End Select
                                If v9 > 0 Then kol2 = j1 + 1
                                v9 = 0
                                GoTo endP
                            End If
                        End If

                        If v9 = 0 Then
                            Select Case ch4
                                Case "Table_number"
                                    v9 = 1
                                Case "PlayerNum"
                                    v9 = 2
                                Case "Message"
                                    v9 = 3
                            End Select
                            If v9 > 0 Then kol2 = j1 + 1 : GoTo endP ' отступаем от регионального значения
                        End If

                    End If
                Next
endP:
                ' j3 = 1 is set only by the missing-table check here.
                If j3 = 1 Then GoTo End1
                If v9 > 0 Or f1 = 1 Then GoTo Entry3
            End If
' Every early exit of the parsing ends here. The client connection was already closed above.
End1:
        Catch ex As Exception
            ' Any parse or lookup error, such as a table number outside the array, drops the
            ' request. Closing a TcpClient that is already closed has no further effect.
            client2.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Seat 1 is tested first, so if both seats hold the same address and port the answer is 1. The
    ''' address is compared as the text IPAddress.ToString gives.
    ''' </summary>
    Private Function fToLearnNumberOfPlayer(vNum_Selected_GT As Integer, vIP As String, vPort As Integer) As Integer
        ' Возвращает 1 - если адрес 1-го игрока, 2 - если адрес 2-го игрока, -1 - если адрес не найден

        ' Проверяем и сравниваем адреса игрока с пришедшим нам
        If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = True Then '
            ' A seat without an address can never match.
            If Not (vMassGame_Tables(vNum_Selected_GT).vIP_address_P1 Is Nothing) Then
                If vIP = vMassGame_Tables(vNum_Selected_GT).vIP_address_P1.ToString() And vPort = vMassGame_Tables(vNum_Selected_GT).vPort_P1 Then
                    Return 1
                End If
            End If
            If Not (vMassGame_Tables(vNum_Selected_GT).vIP_address_P2 Is Nothing) Then
                If vIP = vMassGame_Tables(vNum_Selected_GT).vIP_address_P2.ToString() And vPort = vMassGame_Tables(vNum_Selected_GT).vPort_P2 Then
                    Return 2
                End If
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Sets vFlag1 when the sender is seat 1, vFlag2 when it is seat 2, and neither for any other
    ''' sender. Callers pass a table's own flag fields ByRef, so the 1 is written onto the table,
    ''' where a waiting acknowledgement loop on another thread reads it.
    ''' </summary>
    Private Sub fFlagsP1P2BehindATable(vNum_Selected_GT As Integer, ByRef vFlag1 As Integer, ByRef vFlag2 As Integer, vIP As String, vPort As Integer)
        ' Проверяем и сравниваем адреса игрока с пришедшим нам
        If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = True Then
            If Not (vMassGame_Tables(vNum_Selected_GT).vIP_address_P1 Is Nothing) Then
                If vIP = vMassGame_Tables(vNum_Selected_GT).vIP_address_P1.ToString() And vPort = vMassGame_Tables(vNum_Selected_GT).vPort_P1 Then
                    vFlag1 = 1
                    Exit Sub
                End If
            End If
            If Not (vMassGame_Tables(vNum_Selected_GT).vIP_address_P2 Is Nothing) Then
                If vIP = vMassGame_Tables(vNum_Selected_GT).vIP_address_P2.ToString() And vPort = vMassGame_Tables(vNum_Selected_GT).vPort_P2 Then
                    vFlag2 = 1
                Else

                End If
            Else

            End If
        Else

        End If
    End Sub

    ''' <summary>
    ''' Sends one message to each seat whose flag argument is 0 and whose address is set.
    ''' Acknowledgement loops pass their done flags here, so seats that already acknowledged are not
    ''' sent the update again. Type 2 carries vParam as a value and type 1 sends the name alone;
    ''' other types, or a missing table, send nothing.
    ''' </summary>
    Private Sub fMessagesToClients(vStr1 As String, vParam As String, vNum_Selected_GT As Integer, vFlagP1 As Integer, vFlagP2 As Integer, vType As Integer)
        ' Types 0 and 3 to 5 are not accepted here.
        If vType <> 1 And vType <> 2 Then Exit Sub
        If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = True Then '
            ' The flags are passed ByVal, so nothing here changes the caller's flags.
            If vFlagP1 = 0 Then
                Dim ipp1 As IPAddress
                Dim portp1 As Integer
                ipp1 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P1
                portp1 = vMassGame_Tables(vNum_Selected_GT).vPort_P1
                If Not (ipp1 Is Nothing) Then
                    If vType = 2 Then fSendMessageToClient(vStr1, vParam, ipp1.ToString(), portp1, vType)
                    If vType = 1 Then fSendMessageToClient(vStr1, "", ipp1.ToString(), portp1, vType)
                End If
            End If
            If vFlagP2 = 0 Then
                Dim ipp1 As IPAddress
                Dim portp1 As Integer
                ipp1 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P2
                portp1 = vMassGame_Tables(vNum_Selected_GT).vPort_P2
                If Not (ipp1 Is Nothing) Then
                    If vType = 2 Then fSendMessageToClient(vStr1, vParam, ipp1.ToString(), portp1, vType)
                    If vType = 1 Then fSendMessageToClient(vStr1, "", ipp1.ToString(), portp1, vType)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates both players' ratings in Rating.txt and reports the change to the table. A decisive
    ''' result uses vWin1 = 1 for a player 1 win and 2 for a player 1 loss; any other vWin1 scores
    ''' player 1 as 0. Nothing happens unless both seats have nicknames. Exceptions are swallowed,
    ''' which can leave Rating2.txt behind.
    ''' </summary>
    Public Sub fRatingChange(vFlag1 As Integer, vWin1 As Integer, vNum_Selected_GT As Integer) ' Изменение рейтинга
        ' Рейтинг белых и черных

        ' vFlag1 = 1(Ничья игроков) 2(Выигрыш одного и проигрыш другого)
        If vFlag1 <= 0 Then Exit Sub

        Try
            Dim NickName1, NickName2 As String

            ' The names are read before any file is opened, so a seat without a name leaves the
            ' files untouched.
            NickName1 = vMassGame_Tables(vNum_Selected_GT).fGetName_Player_1()
            If NickName1 = "" Then Exit Sub
            NickName2 = vMassGame_Tables(vNum_Selected_GT).fGetName_Player_2()
            If NickName2 = "" Then Exit Sub

            Dim fName, fName2 As String
            ' The updated ratings are written to Rating2.txt, which then replaces Rating.txt. Both
            ' are relative paths, resolved against the process's current directory.
            fName2 = "Rating2.txt"            'Определяем выходной файл

            ' в созданный файл записываем данные которые не были изменены, а также данные которые были изменены
            Dim writer As StreamWriter
            ' Created, or emptied if it exists, before the old file is read.
            writer = File.CreateText(fName2)
            If writer Is Nothing Then Exit Sub

            ' Переменные которые используются только здесь
            Dim file_exist As Integer
            Dim vRating1, vRating2 As Integer
            Dim vLine1, vLine2 As Integer
            Dim dd1 As String
            Dim i_1 As Integer

            file_exist = 0
            vLine1 = -1 ' Номер строки рейтинга первого игрока в файле
            vLine2 = -1 ' Номер строки рейтинга второго игрока в файле

            Dim reader As StreamReader
            reader = Nothing
            fName = "Rating.txt"
            ' Without a rating file both players start from 1500.
            If File.Exists(fName) = False Then
                file_exist = 1
            Else
                reader = File.OpenText(fName)
                If Not (reader Is Nothing) Then
                    Dim k1_1, k2_1, k3_1 As Integer
                    Dim k_4 As Integer ' Счетчик символов в строке
                    Dim dd2, dd3 As String
                    Dim k_2 As Integer
                    Dim good1, vEmpty, kolFound As Integer

                    good1 = 0
                    vEmpty = 0
                    kolFound = 0
                    i_1 = 0

                    ' Имена: Обрабатываем строки
                    dd1 = reader.ReadLine() ' Считываем строку из файла в DD1
                    ' Comparing with Nothing treats Nothing as an empty string, so a blank line
                    ' ends the scan just as the end of the file does.
                    While dd1 <> Nothing
                        k_2 = dd1.Length ' Длина строки
                        ' Each line is split at its first space into name and rating. A line
                        ' without a space is ignored.
                        For k_4 = 0 To k_2 - 1
                            dd2 = dd1.Substring(k_4, 1) ' Делим на слова(нужно писать слова в файле без пробелов)
                            If dd2 = " " Then
                                k3_1 = k_4
                                dd2 = dd1.Substring(0, k3_1) ' Имя
                                k1_1 = k_4 + 1 ' Номер рейтинга
                                k2_1 = k_2 - k1_1 ' Длина строки рейтинга
                                dd3 = dd1.Substring(k1_1, k2_1) ' Рейтинг

                                ' Узнаем файл пуст или в нем записаны одни пробелы
                                If dd3 = "" Then
                                    ' An empty rating after the space sets vEmpty, and vEmpty is
                                    ' never cleared. Every later matching line therefore also
                                    ' reads as 1500 and leaves its line number unrecorded.
                                    vEmpty = 1
                                    good1 = 1
                                End If

                                If vEmpty = 0 Then
                                    If q.fCheckInteger(dd3) = True Then
                                        ' The line index is kept so the copy pass below can
                                        ' replace exactly that line. A rating that is not an
                                        ' integer is ignored.
                                        If dd2 = NickName1 Then ' Число
                                            vRating1 = Convert.ToInt32(dd3)
                                            vLine1 = i_1
                                            kolFound = kolFound + 1
                                        End If
                                        If dd2 = NickName2 Then ' Число
                                            vRating2 = Convert.ToInt32(dd3)
                                            vLine2 = i_1
                                            kolFound = kolFound + 1
                                        End If
                                    End If
                                End If
                                ' In this mode a match only gives the default 1500, so the
                                ' player's line is not replaced and a new line is appended below.
                                If vEmpty = 1 Then
                                    If dd2 = NickName1 Then
                                        vRating1 = 1500
                                        kolFound = kolFound + 1
                                    End If
                                    If dd2 = NickName2 Then
                                        vRating2 = 1500
                                        kolFound = kolFound + 1
                                    End If
                                End If
                                Exit For
                            End If
                        Next

                        ' The scan stops once both names are found. The copy pass below reads the
                        ' whole file again anyway.
                        If kolFound = 2 Then ' Если оба рейтинга получены то заканчиваем цикл
                            Exit While
                        End If
                        dd1 = reader.ReadLine() ' Переходим на следующую строку
                        i_1 += 1
                    End While

                    reader.Close()
                Else
                    file_exist = 1
                End If
            End If

            ' Players without a recorded line start from 1500.
            If vLine1 = -1 Then vRating1 = 1500
            If vLine2 = -1 Then vRating2 = 1500

            Dim vNewRating1, vNewRating2 As Integer ' Новые очки игроков
            vNewRating1 = -1
            vNewRating2 = -1

            Dim vChange1 As Integer
            Dim vChange2 As Integer
            Dim W1 As Double
            ' W1 is player 1's score: 0.5 for a draw, 1 for a win, 0 for a loss.
            If vFlag1 = 1 Then ' Ничья игроков
                W1 = 0.5
            End If
            If vFlag1 = 2 Then
                If vWin1 = 1 Then
                    W1 = 1 ' Выигрыш
                End If
                If vWin1 = 2 Then
                    W1 = 0 ' Проигрыш
                End If
            End If
            Dim K_1 As Double
            K_1 = 20
            Dim Ea1 As Double
            ' Elo expected score for player 1, with K = 20. For 1600 against 1400, Ea1 =
            ' 1/(1+10^-0.5), about 0.760. A win adds 20*(1-0.760), about 4.8, which becomes 5 when
            ' stored as an Integer, so the ratings become 1605 and 1395. With equal 1500 ratings a
            ' win moves them by 10 and a draw by 0.
            Ea1 = 1 / (1 + 10 ^ ((vRating2 - vRating1) / 400))
            vNewRating1 = vRating1 + K_1 * (W1 - Ea1)

            vChange1 = vNewRating1 - vRating1
            ' Player 1's change is limited to twice K_1, 40 points either way.
            If vChange1 > K_1 * 2 Then
                vChange1 = K_1 * 2
                vNewRating1 = vRating1 + vChange1
            End If
            If vChange1 < K_1 * 2 * -1 Then
                vChange1 = K_1 * 2 * -1
                vNewRating1 = vRating1 + vChange1
            End If
            ' Player 2 gets exactly the opposite change, so the two ratings add up to the same
            ' total before and after.
            vChange2 = vChange1 * -1
            vNewRating2 = vRating2 + vChange2

            If vNewRating1 = -1 Then vLine1 = -1
            If vNewRating2 = -1 Then vLine2 = -1

            ' Обрабатываем файл рейтинг
            Dim vWritten1 As Integer
            Dim vWritten2 As Integer
            vWritten1 = 0
            vWritten2 = 0
            ' The rating file is read a second time to copy it into Rating2.txt.
            If File.Exists(fName) = False Then
                file_exist = 1
            Else
                reader = File.OpenText(fName)
                If Not (reader Is Nothing) Then
                    i_1 = 0
                    dd1 = reader.ReadLine() ' Считываем строку из файла в DD1
                    ' Copies every line to the new file, replacing the two recorded lines with the
                    ' new ratings. The same comparison with Nothing ends the copy at a blank line.
                    While dd1 <> Nothing ' Пока не дойдем до конца файла
                        If i_1 = vLine1 Then
                            dd1 = NickName1 + " " + vNewRating1.ToString()
                            vWritten1 = 1
                        End If
                        If i_1 = vLine2 Then
                            dd1 = NickName2 + " " + vNewRating2.ToString()
                            vWritten2 = 1
                        End If
                        ' Each line is written whether or not it was replaced.
                        writer.WriteLine(dd1)

                        dd1 = reader.ReadLine() ' Переходим на следующую строку
                        i_1 = i_1 + 1
                    End While
                End If
                reader.Close()
            End If

            ' Players not found in the file are appended at the end.
            If vWritten1 = 0 And vNewRating1 >= 0 Then
                dd1 = NickName1 + " " + vNewRating1.ToString()
                vWritten1 = 1
                writer.WriteLine(dd1)
            End If
            If vWritten2 = 0 And vNewRating2 >= 0 Then
                dd1 = NickName2 + " " + vNewRating2.ToString()
                vWritten2 = 1
                writer.WriteLine(dd1)
            End If

            ' Закрываем созданный файл
            writer.Close()

            ' Удаляем старый рейтинг
            If File.Exists(fName) = False Then
            Else
                ' The old file is deleted and the new one is renamed to its name. RenameFile takes
                ' the new name without a path, and fName has none.
                My.Computer.FileSystem.DeleteFile(fName)
            End If

            ' Переименовываем наш новый рейтинг
            If File.Exists(fName2) = False Then
            Else
                ' Rename fails if Rating.txt still exists, which is why it was deleted first.
                My.Computer.FileSystem.RenameFile(fName2, fName)
            End If

            ' Отправляем информацию о происходящем всем присутствующим за столиком
            Dim NewStr As String
            Dim myStr As String
            NewStr = ""
            myStr = "Statistics"
            ' Statistics is sent unframed as a ready-made chain of length_name_value pairs, e.g.
            ' 7_Player1_NAME_ and 17_ChangeNumRatingP1_5_, with a semicolon after the last value.
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_"
            myStr = "Player1"
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_" + NickName1 + "_"
            myStr = "Player2"
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_" + NickName2 + "_"
            myStr = "ChangeNumRatingP1"
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_" + vChange1.ToString() + "_"
            myStr = "ChangeNumRatingP2"
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_" + vChange2.ToString() + "_"
            myStr = "NewNumRatingP1"
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_" + vNewRating1.ToString() + "_"
            myStr = "NewNumRatingP2"
            NewStr = NewStr + myStr.Length.ToString() + "_" + myStr + "_" + vNewRating2.ToString() + ";"
            ' Type 5 passes the prebuilt string to both seats of the table unchanged.
            fSendMessageToClient(NewStr, "", CStr(vNum_Selected_GT), 5)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Counts the occupied seats into the table. With none left, the table is removed and the
    ''' server counts are refreshed, so after this call the table entry may be Nothing.
    ''' </summary>
    Private Sub fCountUpQuantityOfPlayersBehindATable(vNum_Selected_GT As Integer)
        Dim i, j As Integer

        i = 0
        If vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1 Then i = i + 1
        If vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1 Then i = i + 1
        vMassGame_Tables(vNum_Selected_GT).fSetNum_Players(i, vFlagError)
        ' j only receives the error flags of the setters.
        If i = 0 Then
            vMassGame_Tables(vNum_Selected_GT) = Nothing
            fCountingGameTables()
            fSetNum_Game_Tables(vNum_Game_Tables, j)
            fSetNum_Players(vNum_Players, j)
        End If
    End Sub

    ''' <summary>
    ''' Recounts live tables and moves vNum_Last_Game_Table down to the highest live index. With no
    ''' table left, the old value is kept. For example, live tables at 0 and 3 with last index 5
    ''' give a count of 2 and a last index of 3.
    ''' </summary>
    Private Sub fCountingGameTables()
        Dim vLast_Game_Table, i As Integer
        vLast_Game_Table = -1
        vNum_Game_Tables = 0
        For i = 0 To vNum_Last_Game_Table
            If Not (vMassGame_Tables Is Nothing) Then
                If Not (vMassGame_Tables(i) Is Nothing) Then
                    vNum_Game_Tables = vNum_Game_Tables + 1
                    vLast_Game_Table = i
                End If
            End If
        Next
        ' Never grows the index; only fCreate_Game_Table does that.
        If vLast_Game_Table > -1 Then vNum_Last_Game_Table = vLast_Game_Table
    End Sub

    ''' <summary>
    ''' Passes the same prepared string to q.fSignal once for each seat that has an address. A
    ''' missing table sends nothing, and errors are swallowed.
    ''' </summary>
    Public Sub fSignal_2P(vStr2 As String, vNum_Selected_GT As Integer)
        Try
            If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = True Then '
                Dim a1, a2 As IPAddress
                Dim pp1, pp2 As Integer
                a1 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P1
                a2 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P2
                pp1 = vMassGame_Tables(vNum_Selected_GT).vPort_P1
                pp2 = vMassGame_Tables(vNum_Selected_GT).vPort_P2
                If Not (a1 Is Nothing) Then
                    q.fSignal(a1.ToString(), pp1, vStr2)
                End If
                If Not (a2 Is Nothing) Then
                    q.fSignal(a2.ToString(), pp2, vStr2)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts the game only when both ready flags are 1. It then marks the game begun, calls
    ''' fSetTimer and fStartTimer, sends Your_course to seat 1 only, enables draw and surrender, and
    ''' restarts the second timer. Otherwise it marks the game not begun. In both cases both seats
    ''' receive GameBegun with 1 or 0, e.g. 9_GameBegun_1;.
    ''' </summary>
    Private Sub fCheckGameBegun(vNum_Selected_GT As Integer)
        Dim ch6 As String
        Dim x1 As IPAddress
        Dim p1 As Integer
        ' Any other pair of ready values, including one seat not yet seated, counts as not begun.
        If vMassGame_Tables(vNum_Selected_GT).vP1Ready = 1 And vMassGame_Tables(vNum_Selected_GT).vP2Ready = 1 Then
            vMassGame_Tables(vNum_Selected_GT).vGameBegun = 1
            ch6 = "1"
            vMassGame_Tables(vNum_Selected_GT).fSetTimer()
            vMassGame_Tables(vNum_Selected_GT).fStartTimer() ' Запускаем таймер
            x1 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P1
            p1 = vMassGame_Tables(vNum_Selected_GT).vPort_P1
            ' Seat 1 without an address receives no turn notice.
            If Not (x1 Is Nothing) Then fSendMessageToClient("Your_course", "", x1.ToString(), p1, 1)
            vMassGame_Tables(vNum_Selected_GT).vDrawnGameEnabled = 1
            vMassGame_Tables(vNum_Selected_GT).vSurrenderEnabled = 1
            vMassGame_Tables(vNum_Selected_GT).fStopTimer2()
            vMassGame_Tables(vNum_Selected_GT).fSetTimer2()
        Else
            vMassGame_Tables(vNum_Selected_GT).vGameBegun = 0
            ch6 = "0"
        End If
        ' Sent once, without an acknowledgement loop.
        fSendMessageToClient("GameBegun", ch6, CStr(vNum_Selected_GT), 3)
    End Sub

    ''' <summary>
    ''' Allocates a table number and configures the new table. The array grows only when the count
    ''' would pass the last index, and the first Nothing slot is then taken, so freed numbers are
    ''' reused: with tables at 0 and 2 the next table gets number 1. The chosen number is written
    ''' back through vNum_Selected_GT_1 and also stored as the table's vID.
    ''' </summary>
    Public Sub fCreate_Game_Table(vSize_Pole_1 As Integer, vTime_To_Hod As Integer, vSymbol As String, vTurnChange As Integer, vName_Player_HOST As String, ByRef vNum_Selected_GT_1 As Integer)
        vNum_Game_Tables = vNum_Game_Tables + 1 ' Записываем в счетчик количество игр.столов
        Dim i As Integer
        ' When tables existed before, this keeps the array size and only re-applies the same
        ' bound. When the array is Nothing, ReDim Preserve creates it.
        If vNum_Last_Game_Table <= vNum_Game_Tables - 1 Then
            vNum_Last_Game_Table = vNum_Game_Tables - 1
            ReDim Preserve vMassGame_Tables(vNum_Last_Game_Table)
        End If
        ' Searches from 0, so the lowest free number wins.
        For i = 0 To vNum_Last_Game_Table
            If vMassGame_Tables(i) Is Nothing Then vNum_Selected_GT_1 = i : Exit For
        Next
        vMassGame_Tables(vNum_Selected_GT_1) = New myGame_Table()
        If vMassGame_Tables(vNum_Selected_GT_1) Is Nothing Then Exit Sub
        vMassGame_Tables(vNum_Selected_GT_1).fSetSize_Pole(vSize_Pole_1, vFlagError) ' Размер поля
        vMassGame_Tables(vNum_Selected_GT_1).fSetTime_To_Hod(vTime_To_Hod, vFlagError) ' Время на ход
        vMassGame_Tables(vNum_Selected_GT_1).fSetSymbol_Player_HOST(vSymbol, vFlagError) ' Какими символами играют
        vMassGame_Tables(vNum_Selected_GT_1).fSetTurnChange(vTurnChange, vFlagError) ' Смена очередности хода
        ' The host's nickname goes to seat 1 when the host symbol is + and to seat 2 when it is 0.
        ' Any other symbol seats the host nowhere.
        If vName_Player_HOST.Length > 0 Then
            If vMassGame_Tables(vNum_Selected_GT_1).fGetSymbol_Player_HOST() = "+" Then
                vMassGame_Tables(vNum_Selected_GT_1).fSetName_Player_1(vName_Player_HOST, vFlagError)
                vMassGame_Tables(vNum_Selected_GT_1).fSetFlagP1(1, vFlagError)
            End If
            If vMassGame_Tables(vNum_Selected_GT_1).fGetSymbol_Player_HOST() = "0" Then
                vMassGame_Tables(vNum_Selected_GT_1).fSetName_Player_2(vName_Player_HOST, vFlagError)
                vMassGame_Tables(vNum_Selected_GT_1).fSetFlagP2(1, vFlagError)
            End If
        End If
        ' Every table holds two players.
        vMassGame_Tables(vNum_Selected_GT_1).fSetMax_Num_Players(2, vFlagError) ' Максимально возможное колл. игроков(2)
        ' The display name is a fixed label followed by the table number.
        vMassGame_Tables(vNum_Selected_GT_1).fSetName_GT("Игровой стол №" + vNum_Selected_GT_1.ToString(), vFlagError) ' Имя игрового Стола
        Dim i1 As Integer
        i1 = 0
        If vMassGame_Tables(vNum_Selected_GT_1).fGetName_Player_1() IsNot Nothing Then i1 = i1 + 1
        If vMassGame_Tables(vNum_Selected_GT_1).fGetName_Player_2() IsNot Nothing Then i1 = i1 + 1

        vMassGame_Tables(vNum_Selected_GT_1).fSetNum_Players(i1, vFlagError) ' Количество игроков
        ' vID is the index in vMassGame_Tables, which Get_inf_game_tables reports as the table id.
        vMassGame_Tables(vNum_Selected_GT_1).vID = vNum_Selected_GT_1
    End Sub

    ''' <summary>
    ''' Forwards a name-only message to the opponent of the given seat. "1" sends to seat 2's
    ''' address and "2" to seat 1's. Any other value, or an opponent without an address, sends
    ''' nothing.
    ''' </summary>
    Private Sub fMessageSending(vStr_3 As String, vStr_1 As String, vNum_Selected_GT As Integer)
        If vStr_3 = "1" Then
            Dim x1 As IPAddress
            Dim p1 As Integer
            x1 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P2
            p1 = vMassGame_Tables(vNum_Selected_GT).vPort_P2
            If Not (x1 Is Nothing) Then fSendMessageToClient(vStr_1, "", x1.ToString(), p1, 1)
        End If
        If vStr_3 = "2" Then
            Dim x1 As IPAddress
            Dim p1 As Integer
            x1 = vMassGame_Tables(vNum_Selected_GT).vIP_address_P1
            p1 = vMassGame_Tables(vNum_Selected_GT).vPort_P1
            If Not (x1 Is Nothing) Then fSendMessageToClient(vStr_1, "", x1.ToString(), p1, 1)
        End If
    End Sub

    ''' <summary>
    ''' Ends a game and pushes the end state: GameIsFinished 1, DrawnGameEnabled 0, SurrenderEnabled
    ''' 0 and GameBegun 0, each until every seated player acknowledges. The four loops share the
    ''' local counter j1, which starts at 0, against vMaxNumCycles. vGameBegun is cleared only
    ''' inside the last loop, so if the retries run out earlier the table still reads as begun.
    ''' </summary>
    Public Sub fGameIsFinished(vNum_Selected_GT As Integer)
        Dim j1 As Integer
        Try
            ' Timers are stopped only for a running game, so calling this again after the game has
            ' ended skips that step.
            If vMassGame_Tables(vNum_Selected_GT).vGameBegun = 1 Then
                vMassGame_Tables(vNum_Selected_GT).fStopTimer()          ' Останов таймеров(Так как уже конец)
                vMassGame_Tables(vNum_Selected_GT).fStopTimer2()
            End If
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameIsFinished_P1 = 0
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameIsFinished_P2 = 0
            Dim v3_1, v3_2 As Integer
            v3_1 = 0
            v3_2 = 0
            While 1 = 1
                ' j1 counts unanswered rounds of all four loops together.
                If j1 = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                vMassGame_Tables(vNum_Selected_GT).vGameIsFinished = 1
                Dim ch6, strAnswer1 As String
                ch6 = "GameIsFinished"
                strAnswer1 = vMassGame_Tables(vNum_Selected_GT).vGameIsFinished.ToString()
                fMessagesToClients(ch6, strAnswer1, vNum_Selected_GT, v3_1, v3_2, 2)
                Thread.Sleep(400)
                If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = False Then Exit While
                If vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameIsFinished_P1 = 1 Then v3_1 = 1
                End If
                If vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameIsFinished_P2 = 1 Then v3_2 = 1
                End If
                If (v3_1 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1) Then
                    j1 = j1 + 1
                Else
                    Exit While
                End If
            End While
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateDrawnGameEnabled_P1 = 0
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateDrawnGameEnabled_P2 = 0
            v3_1 = 0
            v3_2 = 0
            While 1 = 1
                If j1 = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                vMassGame_Tables(vNum_Selected_GT).vDrawnGameEnabled = 0
                Dim ch6, strAnswer1 As String
                ch6 = "DrawnGameEnabled"
                strAnswer1 = vMassGame_Tables(vNum_Selected_GT).vDrawnGameEnabled.ToString()
                fMessagesToClients(ch6, strAnswer1, vNum_Selected_GT, v3_1, v3_2, 2)
                Thread.Sleep(400)
                If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = False Then Exit While
                If vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateDrawnGameEnabled_P1 = 1 Then v3_1 = 1
                End If
                If vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateDrawnGameEnabled_P2 = 1 Then v3_2 = 1
                End If
                If (v3_1 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1) Then
                    j1 = j1 + 1
                Else
                    Exit While
                End If
            End While
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateSurrenderEnabled_P1 = 0
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateSurrenderEnabled_P2 = 0
            v3_1 = 0
            v3_2 = 0
            While 1 = 1
                If j1 = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                vMassGame_Tables(vNum_Selected_GT).vSurrenderEnabled = 0
                Dim ch6, strAnswer1 As String
                ch6 = "SurrenderEnabled"
                strAnswer1 = vMassGame_Tables(vNum_Selected_GT).vSurrenderEnabled.ToString()
                fMessagesToClients(ch6, strAnswer1, vNum_Selected_GT, v3_1, v3_2, 2)
                Thread.Sleep(400)
                If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = False Then Exit While
                If vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateSurrenderEnabled_P1 = 1 Then v3_1 = 1
                End If
                If vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateSurrenderEnabled_P2 = 1 Then v3_2 = 1
                End If
                If (v3_1 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1) Then
                    j1 = j1 + 1
                Else
                    Exit While
                End If
            End While
            ' This last loop is where vGameBegun becomes 0. Case 34 of fClient reads the value
            ' before calling this method for that reason.
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameBegun_P1 = 0
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameBegun_P2 = 0
            v3_1 = 0
            v3_2 = 0
            While 1 = 1
                If j1 = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                ' The value is set again every round, just before it is sent.
                vMassGame_Tables(vNum_Selected_GT).vGameBegun = 0
                Dim ch6, strAnswer1 As String
                ch6 = "GameBegun"
                strAnswer1 = vMassGame_Tables(vNum_Selected_GT).vGameBegun.ToString()
                fMessagesToClients(ch6, strAnswer1, vNum_Selected_GT, v3_1, v3_2, 2)
                Thread.Sleep(400)
                If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = False Then Exit While
                If vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameBegun_P1 = 1 Then v3_1 = 1
                End If
                If vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateGameBegun_P2 = 1 Then v3_2 = 1
                End If
                If (v3_1 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1) Then
                    j1 = j1 + 1
                Else
                    Exit While
                End If
            End While
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Pushes the full chat text to each seated player every 400 ms until that player's chat
    ''' acknowledgement arrives, for at most vMaxNumCycles rounds. Errors, such as a missing table,
    ''' are swallowed.
    ''' </summary>
    Public Sub fUpdateChat(vNum_Selected_GT As Integer)
        Dim j1 As Integer
        Try
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateChat_P1 = 0
            vMassGame_Tables(vNum_Selected_GT).vFlagUpdateChat_P2 = 0
            Dim v3_1, v3_2 As Integer
            v3_1 = 0
            v3_2 = 0
            While 1 = 1
                If j1 = vMaxNumCycles Or vStopThreads = 1 Then Exit Sub
                Dim ch6, strAnswer1 As String
                ch6 = "Chat"
                strAnswer1 = vMassGame_Tables(vNum_Selected_GT).vChat
                fMessagesToClients(ch6, strAnswer1, vNum_Selected_GT, v3_1, v3_2, 2)
                Thread.Sleep(400)
                If fCheckOnTablePresenceOnAServer(vNum_Selected_GT) = False Then Exit While
                If vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateChat_P1 = 1 Then v3_1 = 1
                End If
                If vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1 Then
                    If vMassGame_Tables(vNum_Selected_GT).vFlagUpdateChat_P2 = 1 Then v3_2 = 1
                End If
                If (v3_1 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer1BehindATable = 1) Or (v3_2 = 0 And vMassGame_Tables(vNum_Selected_GT).vPlayer2BehindATable = 1) Then
                    j1 = j1 + 1
                Else
                    Exit While
                End If
            End While
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' True when no occupied slot holds this nickname. Before the first player the array is Nothing
    ''' and every name is free.
    ''' </summary>
    Public Function fCheckNickName(vNickName As String) As Boolean
        Dim i As Integer
        If vMass_NickName Is Nothing Then Return True
        For i = 0 To vNum_Last_Player
            If Not (vMass_NickName(i) Is Nothing) Then
                If vMass_NickName(i) = vNickName Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same test for the key, which must also be unused before fAddPlayer is called.
    ''' </summary>
    Public Function fCheckKey(vKey As String) As Boolean
        Dim i As Integer
        If vMass_Key Is Nothing Then Return True
        For i = 0 To vNum_Last_Player
            If Not (vMass_Key(i) Is Nothing) Then
                If vMass_Key(i) = vKey Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Stores a nickname in the first free slot and grows only vMass_NickName. The other player
    ''' arrays are not resized here. An empty nickname is ignored.
    ''' </summary>
    Public Sub fAddNickName(vNickName As String)
        If vNickName = "" Then Exit Sub
        vNum_Players = vNum_Players + 1
        If vNum_Last_Player <= vNum_Players - 1 Then
            vNum_Last_Player = vNum_Players - 1
            ReDim Preserve vMass_NickName(vNum_Last_Player)
        End If
        Dim i As Integer
        For i = 0 To vNum_Last_Player
            If vMass_NickName(i) Is Nothing Then vNum_Selected_Slot = i : Exit For
        Next
        vMass_NickName(vNum_Selected_Slot) = vNickName
    End Sub

    ''' <summary>
    ''' Adds a player and gives it a dedicated listener. The five player arrays grow together when
    ''' the count passes vNum_Last_Player, and the first slot with a Nothing nickname is filled. A
    ''' port is then searched from vPort2 + 1 upward, over up to 10001 candidates, taking the first
    ''' one for which q.fCheckOpenPort returns True. A listener on that port feeds a new Getfile
    ''' thread. The port and slot go to vPort4 and vNumClient only on success.
    ''' </summary>
    Public Sub fAddPlayer(vPlayer_Nickname1 As String, vKey1 As String, vIP_address1 As String, vPort1 As Integer, ByRef vPort4 As Integer, ByRef vNumClient As Integer)
        Try
            If vKey1 = "" Then Exit Sub
            ' The count rises before the slot is chosen, so the array bound is raised to at least
            ' count - 1.
            vNum_Players = vNum_Players + 1
            If vNum_Last_Player <= vNum_Players - 1 Then
                vNum_Last_Player = vNum_Players - 1
                ReDim Preserve vMass_NickName(vNum_Last_Player)
                ReDim Preserve vMass_Key(vNum_Last_Player)
                ReDim Preserve vMass_IP_address(vNum_Last_Player)
                ReDim Preserve vMass_Port(vNum_Last_Player)
                ReDim Preserve vMass_Presence(vNum_Last_Player)
            End If
            Dim i As Integer
            ' Reuses the lowest freed slot, which can lie below vNum_Last_Player.
            For i = 0 To vNum_Last_Player
                If vMass_NickName(i) Is Nothing Then vNum_Selected_Slot = i : Exit For
            Next
            vMass_NickName(vNum_Selected_Slot) = vPlayer_Nickname1
            vMass_Key(vNum_Selected_Slot) = vKey1
            vMass_IP_address(vNum_Selected_Slot) = vIP_address1
            vMass_Port(vNum_Selected_Slot) = vPort1
            vMass_Presence(vNum_Selected_Slot) = 1

            Dim i1, i2, i3 As Integer
            ' Indexed by the slot, so a slot at or above vMaxNumPlayers throws into the catch and
            ' leaves the outputs unchanged.
            vMassThForClient(vNum_Selected_Slot) = New Thread(AddressOf Getfile)
            i1 = vPort2
            i2 = 0
            ' With vPort2 = 5000 the first candidate is 5001 and the last is 15001.
            For i3 = 0 To 10000
                i1 = i1 + 1
                If q.fCheckOpenPort(vIP_address2, i1) = True Then
                    ' номер порта i1
                    i2 = 1
                    Exit For
                End If
            Next
            ' Without a port the slot keeps the player data, and the caller then removes it
            ' through fDelPlayer.
            If i2 = 1 And i1 <> 0 Then
                vMassListenerForClient(vNum_Selected_Slot) = New TcpListener(vIP_address2, i1)
                vMassListenerForClient(vNum_Selected_Slot).Start() ' указанный порт будет прослушиваться
                vMass_PortForClient(vNum_Selected_Slot) = i1

                vMassThForClient(vNum_Selected_Slot).Start(vMassListenerForClient(vNum_Selected_Slot))

            Else
                Exit Sub
            End If

            ' Set last, so callers can detect failure by their own starting values.
            vPort4 = vMass_PortForClient(vNum_Selected_Slot)
            vNumClient = vNum_Selected_Slot
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Linear search over all vMaxNumPlayers entries. -1 means no slot owns the port.
    ''' </summary>
    Public Function fFindNumClientOnPort(vPort As Integer) As Integer
        Dim i As Integer
        For i = 0 To vMaxNumPlayers - 1
            If vMass_PortForClient(i) = vPort Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Removes the first slot holding this nickname. It tells the client You_are_removed, clears
    ''' the slot so fAddPlayer can reuse it, aborts the slot's Getfile thread and stops its
    ''' listener, and marks the port as -1. Errors are swallowed.
    ''' </summary>
    Public Sub fDelPlayer(vNickName As String)
        Try
            If vMass_NickName Is Nothing Then Exit Sub
            Dim i As Integer
            For i = 0 To vNum_Last_Player
                If Not (vMass_NickName(i) Is Nothing) Then
                    If vMass_NickName(i) = vNickName Then
                        ' The notice is sent before the address and port are cleared, because it
                        ' needs them.
                        fSendMessageToClient("You_are_removed", "", vMass_IP_address(i), vMass_Port(i), 1)
                        vMass_NickName(i) = Nothing
                        vMass_Key(i) = Nothing
                        vMass_IP_address(i) = Nothing
                        ' Assigning Nothing to an Integer stores 0.
                        vMass_Port(i) = Nothing
                        vMass_Presence(i) = 0

                        vMassThForClient(i).Abort()
                        If Not (vMassListenerForClient(i) Is Nothing) Then vMassListenerForClient(i).Stop()
                        vMassListenerForClient(i) = Nothing
                        vMass_PortForClient(i) = -1

                        ' vNum_Last_Player drops by one only when the very last slot is removed,
                        ' so empty slots below it stay inside the scanned range until reused.
                        If i = vNum_Last_Player Then
                            vNum_Last_Player = vNum_Last_Player - 1
                        End If

                        vNum_Players = vNum_Players - 1

                        vMassThForClient(i) = Nothing
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The accessors below share one convention. Getter functions return "" or -1 for an unset or
    ''' negative value. The ByRef getters set vFlagError1 to 1 instead of writing the output.
    ''' Setters reject "" or negatives by setting vFlagError1 to 1 and keeping the old value. The
    ''' flag is never reset to 0, so a reused flag also shows earlier failures.
    ''' </summary>
    Public Function fGetName() As String
        If vName = "" Then Return ""
        Return vName
    End Function

    ''' <summary>
    ''' On failure vName1 keeps whatever the caller passed.
    ''' </summary>
    Public Sub fGetName(ByRef vName1 As String, ByRef vFlagError1 As Integer)
        If vName = "" Then vFlagError1 = 1 : Exit Sub
        vName1 = vName
    End Sub

    ''' <summary>
    ''' An empty name is refused, so once a name is set it can only be replaced, never cleared.
    ''' </summary>
    Public Sub fSetName(vName1 As String, ByRef vFlagError1 As Integer)
        If vName1 = "" Then vFlagError1 = 1 : Exit Sub
        vName = vName1
    End Sub

    Public Function fGetIP_address_LAN() As String
        If vIP_address_LAN = "" Then Return ""
        Return vIP_address_LAN
    End Function

    Public Sub fGetIP_address_LAN(ByRef vIP_address_LAN_1 As String, ByRef vFlagError1 As Integer)
        If vIP_address_LAN = "" Then vFlagError1 = 1 : Exit Sub
        vIP_address_LAN_1 = vIP_address_LAN
    End Sub

    Public Sub fSetIP_address_LAN(vIP_address_LAN_1 As String, ByRef vFlagError1 As Integer)
        If vIP_address_LAN_1 = "" Then vFlagError1 = 1 : Exit Sub
        vIP_address_LAN = vIP_address_LAN_1
    End Sub

    ''' <summary>
    ''' 0, the field's default, is returned as is; only negatives count as unset.
    ''' </summary>
    Public Function fGetPort() As Integer
        If vPort2 <= -1 Then Return -1
        Return vPort2
    End Function

    Public Sub fGetPort(ByRef vPort1 As Integer, ByRef vFlagError1 As Integer)
        If vPort2 <= -1 Then vFlagError1 = 1 : Exit Sub
        vPort1 = vPort2
    End Sub

    ''' <summary>
    ''' 0 is accepted.
    ''' </summary>
    Public Sub fSetPort(vPort1 As Integer, ByRef vFlagError1 As Integer)
        If vPort1 <= -1 Then vFlagError1 = 1 : Exit Sub
        vPort2 = vPort1
    End Sub

    Public Sub fGetMaxNumPlayers(ByRef vMaxNumPlayers1 As Integer, ByRef vFlagError1 As Integer)
        If vMaxNumPlayers <= -1 Then vFlagError1 = 1 : Exit Sub
        vMaxNumPlayers1 = vMaxNumPlayers
    End Sub

    Public Function fGetMaxNumPlayers() As Integer
        If vMaxNumPlayers <= -1 Then Return -1
        Return vMaxNumPlayers
    End Function

    ''' <summary>
    ''' Must be called before fInit, which sizes the per-client arrays from this value.
    ''' </summary>
    Public Sub fSetMaxNumPlayers(vMaxNumPlayers1 As Integer, ByRef vFlagError1 As Integer)
        If vMaxNumPlayers1 <= -1 Then vFlagError1 = 1 : Exit Sub
        vMaxNumPlayers = vMaxNumPlayers1
    End Sub

    Public Function fGetMaxNumGame_Tables() As Integer
        If vMaxNumGame_Tables <= -1 Then Return -1
        Return vMaxNumGame_Tables
    End Function

    Public Sub fGetMaxNumGame_Tables(ByRef vMaxNumGame_Tables1 As Integer, ByRef vFlagError1 As Integer)
        If vMaxNumGame_Tables <= -1 Then vFlagError1 = 1 : Exit Sub
        vMaxNumGame_Tables1 = vMaxNumGame_Tables
    End Sub

    Public Sub fSetMaxNumGame_Tables(vMaxNumGame_Tables1 As Integer, ByRef vFlagError1 As Integer)
        If vMaxNumGame_Tables1 <= -1 Then vFlagError1 = 1 : Exit Sub
        vMaxNumGame_Tables = vMaxNumGame_Tables1
    End Sub

    Public Function fGetNum_Players() As Integer
        If vNum_Players <= -1 Then Return -1
        Return vNum_Players

    End Function

    Public Sub fGetNum_Players(ByRef vNum_Players1 As Integer, ByRef vFlagError1 As Integer)
        If vNum_Players <= -1 Then vFlagError1 = 1 : Exit Sub
        vNum_Players1 = vNum_Players
    End Sub

    ''' <summary>
    ''' fClient and fCountUpQuantityOfPlayersBehindATable also use it to store a recount.
    ''' </summary>
    Public Sub fSetNum_Players(vNum_Players1 As Integer, ByRef vFlagError1 As Integer)
        If vNum_Players1 <= -1 Then vFlagError1 = 1 : Exit Sub
        vNum_Players = vNum_Players1
    End Sub

    Public Function fGetNum_Game_Tables()
        If vNum_Game_Tables <= -1 Then Return -1
        Return vNum_Game_Tables
    End Function

    Public Sub fGetNum_Game_Tables(ByRef vNum_Game_Tables1 As Integer, ByRef vFlagError1 As Integer)
        If vNum_Game_Tables <= -1 Then vFlagError1 = 1 : Exit Sub
        vNum_Game_Tables1 = vNum_Game_Tables
    End Sub

    ''' <summary>
    ''' Used after a recount to store vNum_Game_Tables again.
    ''' </summary>
    Public Sub fSetNum_Game_Tables(vNum_Game_Tables1 As Integer, ByRef vFlagError1 As Integer)
        If vNum_Game_Tables1 <= -1 Then vFlagError1 = 1 : Exit Sub
        vNum_Game_Tables = vNum_Game_Tables1
    End Sub

End Class
