''' <summary>
''' Jobs 7 to 14: a game table with two clients, Alice (player 1, "+") and Bob (player 2), and
''' Rating.txt in a folder of the test's own.
''' </summary>
Public Class TableTests
    Inherits ServerFixture

    ''' <summary>
    ''' Field initializers run after the fixture's constructor, so vPort is already set; Alice
    ''' listens on vPort+51, Bob on vPort+52.
    ''' </summary>
    Private ReadOnly vAlice As TestClient = fClient(1)
    Private ReadOnly vBob As TestClient = fClient(2)

    Public Sub New()
        ' Rating.txt is read and written in the current directory, so each test gets a folder
        ' named by its port; the directory is process-wide.
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "gomoku-" & vPort)).FullName
        ' Every test starts with no ratings; a player not yet listed is written with 1500, as the
        ' draw test shows.
        IO.File.Delete("Rating.txt")
    End Sub

    Public Overrides Sub Dispose()
        ' Stopping a server leaves its tables' timers running, and they rate through vServer
        For Each vTable In If(vServer.vMassGame_Tables, {})
            vTable?.fStopTimer2()
        Next
        MyBase.Dispose()
        vAlice.Dispose()
        vBob.Dispose()
    End Sub

    ' Alice creates the table and both take their seats as clients do
    Private Sub fSeatBoth(vSize As Integer, vTicks As Integer, vTurnChange As Integer)
        ' Fields: board size, ticks per move, Alice's symbol, turn change setting, her name, then
        ' 0.
        vAlice.fSend("Create_table", $"_{vSize}_{vTicks}_+_{vTurnChange}_Alice_0")
        Assert.Equal("0", vAlice.fWait("The_table_is_created_Table_number"))
        For Each vClient In {vAlice, vBob}
            Dim vNum = If(vClient Is vAlice, 1, 2)
            ' Each seat is set through table fields: the address and port the server answers to,
            ' then the seat flag; Alice also marks the table created.
            vClient.fField("IP_address_P" & vNum, "127.0.0.1")
            vClient.fField("Port_P" & vNum, vClient.vPort.ToString())
            vClient.fField($"Set_Player{vNum}BehindATable", "1")
            If vClient Is vAlice Then vAlice.fField("Table_created", "1")
        Next
        vBob.fField("Set_name_player_2", "Bob")
        vAlice.fWait("NickName_Player2", "Bob")
    End Sub

    ' A new board, both ready: the game begins with Alice to move
    Private Sub fStartGame()
        vAlice.fSend("Begin_new_game_Table_number", "_0")
        vBob.fWait("BeginNewGame")
        vAlice.fSend("Set_P1Ready_1_Table_number", "_0")
        vBob.fSend("Set_P2Ready_1_Table_number", "_0")
        ' With both ready flags set the game begins and Alice, player 1, is told to move.
        vAlice.fWait("GameBegun", "1")
        vAlice.fWait("Your_course")
    End Sub

    ' Plays the moves in turn from vClient on, each time waiting until the other is told to move
    Private Sub fMoves(vClient As TestClient, ParamArray vCells As Integer())
        For Each vCell In vCells
            Dim vOther = If(vClient Is vAlice, vBob, vAlice)
            ' Clearing first makes sure the Your_course waited for comes from this move, not an
            ' earlier one.
            vOther.fClear()
            ' The value is symbol:cell, with cell = 15*row+column on a 15 board: 108 is row 7,
            ' column 3.
            vClient.fField("Set_symbol_in_data_pole", If(vClient Is vAlice, "+", "0") & ":" & vCell)
            vOther.fWait("Your_course")
            vClient = vOther
        Next
    End Sub

    <Fact>
    Public Sub CreateTable_SeatsBothPlayers()
        fSeatBoth(15, 20, 1)
        vAlice.fField("Get_Player2BehindATable", "")
        Assert.Equal("1", vAlice.fWait("Player2BehindATable", "1"))
        vBob.fField("Get_TimeForACourse", "")
        Assert.Equal("20", vBob.fWait("TimeForACourse"))
        Assert.Equal(1, vServer.vMassGame_Tables(0).fGetCreated())
    End Sub

    <Fact>
    Public Sub Ready_BeginsAndStopsTheGame()
        fSeatBoth(15, 20, 1)
        fStartGame()
        vBob.fWait("GameBegun", "1")
        vAlice.fClear()
        vBob.fClear()
        vBob.fSend("Set_P2Ready_0_Table_number", "_0")
        vAlice.fWait("GameBegun", "0")
        vBob.fWait("GameBegun", "0")
    End Sub

    <Fact>
    Public Sub Moves_FiveInARowWinsRatesAndSwapsSeats()
        IO.File.WriteAllLines("Rating.txt", {"Alice 1500", "Carol 1600"})
        fSeatBoth(15, 40, 1)
        fStartGame()
        fMoves(vAlice, 108)
        ' Bob replays the taken cell and Alice sends two more moves out of turn; the asserts below
        ' show cell 108 keeping + and the move number staying 2.
        vBob.fField("Set_symbol_in_data_pole", "0:108")
        vAlice.fField("Set_symbol_in_data_pole", "+:0")
        vAlice.fField("Set_symbol_in_data_pole", "0:1")
        Thread.Sleep(1000)
        Assert.Equal("+"c, vServer.vMassGame_Tables(0).vpole1(7, 3))
        Assert.Equal(2, vServer.vMassGame_Tables(0).vCourseNumber)
        ' Alice fills 109 to 111 between Bob's 123 to 126, so her 112 makes 108 to 112, row 7
        ' columns 3 to 7.
        fMoves(vBob, 123, 109, 124, 110, 125, 111, 126)
        vAlice.fField("Set_symbol_in_data_pole", "+:112")
        vBob.fWait("GameIsFinished", "1")
        ' A win moves 10 points: Alice from 1500 in the file to 1510, and Bob, unlisted, from 1500
        ' to 1490, added after Carol's untouched line.
        Assert.Equal("7_Player1_Alice_7_Player2_Bob_17_ChangeNumRatingP1_10_17_ChangeNumRatingP2_-10_14_NewNumRatingP1_1510_14_NewNumRatingP2_1490", vBob.fWait("Statistics"))
        vAlice.fWait("TurnChange")
        Assert.Equal({"Alice 1510", "Carol 1600", "Bob 1490"}, IO.File.ReadAllLines("Rating.txt"))
        ' Turn change 1 swaps seats after the game: Bob becomes player 1 and Alice's port moves to
        ' player 2.
        Assert.Equal("Bob", vServer.vMassGame_Tables(0).fGetName_Player_1())
        Assert.Equal(vAlice.vPort, vServer.vMassGame_Tables(0).vPort_P2)
    End Sub

    <Fact>
    Public Sub Moves_StopSendingTheBoardToAPlayerThatNeverTakesIt()
        fSeatBoth(15, 40, 0)
        fStartGame()
        ' Bob never acknowledges the board; with four cycles the resending must be over within 10
        ' seconds, so the next 5 bring none.
        vServer.vMaxNumCycles = 4
        vBob.vUnanswered = {"Get_data_pole"}
        vAlice.fField("Set_symbol_in_data_pole", "+:0")
        vBob.fWait("Get_data_pole")
        Thread.Sleep(10000)
        vBob.fClear()
        Thread.Sleep(5000)
        Assert.False(vBob.fHas("Get_data_pole"))
    End Sub

    <Fact>
    Public Sub Moves_FullBoardIsADraw()
        fSeatBoth(3, 40, 0)
        fStartGame()
        ' On the 3 board these nine moves fill every cell, Alice on 0, 2, 3, 7 and 8, with no five
        ' possible, so the game ends drawn and both are written at 1500.
        fMoves(vAlice, 0, 1, 2, 4, 3, 5, 7, 6)
        vAlice.fField("Set_symbol_in_data_pole", "+:8")
        vBob.fWait("GameIsFinished", "1")
        Assert.Contains("_ChangeNumRatingP1_0_", vBob.fWait("Statistics"))
        Assert.Equal({"Alice 1500", "Bob 1500"}, IO.File.ReadAllLines("Rating.txt"))
    End Sub

    <Fact>
    Public Sub TimePerMove_TheSideToMoveThatWaitsLoses()
        ' 2 ticks per move and Alice never moves, so she loses 10.
        fSeatBoth(15, 2, 0)
        fStartGame()
        vAlice.fWait("At_you_time_has_ended")
        vBob.fWait("At_the_opponent_time_has_ended")
        Assert.Contains("_NewNumRatingP1_1490_", vBob.fWait("Statistics"))
        Assert.Equal({"Alice 1490", "Bob 1510"}, IO.File.ReadAllLines("Rating.txt"))
        vBob.fSend("Get_game_time_Table_number", "_0")
        Assert.InRange(CInt(vBob.fWait("GameTime")), 1, 3)
    End Sub

    <Fact>
    Public Sub DrawSurrenderAndPlayAgain_TellTheOpponentAndRate()
        fSeatBoth(15, 40, 0)
        fStartGame()
        ' A draw offered and accepted leaves ratings at 1500; the surrender then moves 10 to Bob.
        vAlice.fField("DrawnGame_Player", "1")
        vBob.fWait("DrawnGame")
        vBob.fField("Drawn_game_is_accepted_Player", "2")
        vAlice.fWait("Drawn_game_is_accepted")
        Assert.Contains("_ChangeNumRatingP1_0_", vAlice.fWait("Statistics"))
        vBob.fWait("Statistics")
        vAlice.fField("Surrender_Player", "1")
        vBob.fWait("Opponent_has_surrendered")
        Assert.Contains("_NewNumRatingP2_1510", vBob.fWait("Statistics"))
        Assert.Equal({"Alice 1490", "Bob 1510"}, IO.File.ReadAllLines("Rating.txt"))
        vAlice.fField("Play_once_again_Player", "1")
        vBob.fWait("Play_once_again")
    End Sub

    <Fact>
    Public Sub BeginNewGame_GivesAFreshBoard()
        Dim vFresh = "Size_pole_5_Symbols_pole_" & New String("."c, 25)
        fSeatBoth(5, 40, 0)
        fStartGame()
        ' Cell 12 is the centre, row 2 column 2; a new game must clear it for both players.
        fMoves(vAlice, 12)
        vAlice.fSend("Begin_new_game_Table_number", "_0")
        vBob.fWait("BeginNewGame")
        vBob.fSend("Get_data_pole_Table_number", "_0")
        vBob.fWait("Get_data_pole", vFresh)
        vAlice.fSend("To_take_a_game_field_if_it_it_is_created", "_0")
        vAlice.fWait("GamePoleCreated", "1")
        vAlice.fWait("Get_data_pole", vFresh)
    End Sub

    <Fact>
    Public Sub Chat_ReachesBothPlayers()
        fSeatBoth(15, 40, 0)
        vAlice.fSend("Chat_message", "_Table_number_0_PlayerNum_1_Message_hello")
        vAlice.fWait("Chat", "Alice:hello" & vbCrLf)
        vBob.fWait("Chat", "Alice:hello" & vbCrLf)
        vBob.fField("Get_chat_messages", "")
        vBob.fWait("Chat", "Alice:hello" & vbCrLf)
    End Sub

    <Fact>
    Public Sub LeavingAndClosing_EmptyTablesGo()
        fSeatBoth(15, 40, 0)
        fStartGame()
        ' Leaving mid-game counts as a loss for Bob: Alice goes to 1510.
        vBob.fField("Player_left_because_of_a_table_Player", "2")
        Assert.Contains("_NewNumRatingP1_1510_", vAlice.fWait("Statistics"))
        vAlice.fWait("Player2BehindATable", "0")
        vAlice.fField("Player_left_because_of_a_table_Player", "1")
        For k = 1 To 90
            If vServer.vMassGame_Tables(0) Is Nothing Then Exit For
            Thread.Sleep(1000)
        Next
        Assert.Null(vServer.vMassGame_Tables(0))

        vAlice.fSend("Create_table", "_15_40_+_0_Alice_0")
        ' The table number comes back from the create reply; after closing, the table list is
        ' empty.
        vAlice.fSend("Close_game_table", "_" & vAlice.fWait("The_table_is_created_Table_number"))
        vAlice.fSend("Get_inf_game_tables", "")
        Assert.Equal("", vAlice.fWait("Inf_game_tables"))
    End Sub

    ''' <summary>
    ''' Five marks from (row, column) in steps of vStep cells: 1 across, 15 down, 16 down-right, 14
    ''' down-left; a false case has four marks or wraps past a row end, as 208 to 212 do from row 13
    ''' into row 14.
    ''' </summary>
    <Theory>
    <InlineData(True, 7, 3, 1, 5)>
    <InlineData(True, 2, 9, 15, 5)>
    <InlineData(True, 0, 0, 16, 5)>
    <InlineData(True, 10, 14, 14, 5)>
    <InlineData(False, 7, 3, 1, 4)>
    <InlineData(False, 13, 13, 1, 5)>
    <InlineData(False, 4, 12, 16, 5)>
    Public Sub FiveInARow_WinsInEachDirectionButNotWithFourOrPastARowEnd(vWins As Boolean, vRow As Integer, vColumn As Integer, vStep As Integer, vCount As Integer)
        Dim vTable As New myGame_Table
        vTable.fSetSize_Pole(15, 0)
        vTable.fNewGame()
        For z = 0 To vCount - 1
            ' From (4,12) in steps of 16 this gives 72, 88, 104, then 120, which is row 8 column
            ' 0.
            Dim vCell = vRow * 15 + vColumn + z * vStep
            vTable.vpole1(vCell \ 15, vCell Mod 15) = "0"c
        Next
        Assert.Equal(vWins, vTable.fLine5_main())
        ' vWin is 2 for a five of 0 marks, and stays 0 without one.
        Assert.Equal(If(vWins, 2, 0), vTable.vWin)
    End Sub

End Class
