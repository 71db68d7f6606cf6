' Keeps the host-side state of one game table: two player seats, a square board of "+"/"0" marks,
' a whole-game clock and a per-move clock. fNewGame builds and clears the board,
' fSetTimer/fSetTimer2 create the clocks, and after each move fLine5_main looks for five equal
' marks in a row. A win sets vWin, clears the ready flags and stops both clocks. If the per-move
' clock runs out instead, OnTimedEvent2 runs fStopGame, reports the rating change and calls
' fTurnChange, which swaps the two seats when vTurnChange is 1. The timer callbacks and the scan
' share fields, and most scalar fields also have accessor pairs that reject negative values
' through an error flag.
Imports System.Net

Public Class myGame_Table


    ''' <summary>
    ''' vSize_Pole is the board's edge length and the stride of the linear cell numbers.
    ''' vTime_To_Hod is measured in 1.5-second ticks of vTimer2, not in seconds.
    ''' </summary>
    Private vSize_Pole, vTime_To_Hod As Integer
    ''' <summary>
    ''' fTurnChange toggles this between "+" and "0" each time it swaps the seats.
    ''' </summary>
    Private vSymbol_Player_HOST As String          'основной игрок хоста
    ''' <summary>
    ''' fTurnChange does nothing unless this is exactly 1.
    ''' </summary>
    Private vTurnChange As Integer
    Private vName_Player_1, vName_Player_2 As String
    Private vFlagP1, vFlagP2 As Integer
    Private vName_GT As String
    Public vNum_Players As Integer
    Private vMax_Num_Players As Integer
    Private vCreated As Integer 'столик  ещё не создан
    Public vFileNameP1, vFileNameP2 As String
    Public vP1Ready, vP2Ready As Integer 'игроки готовы
    Public vGameBegun As Integer ' для открытия игрового столика игроком
    ''' <summary>
    ''' Cells hold "." (empty, set by fNewGame), "+" or "0"; fLine5_main looks only for "+" and "0".
    ''' </summary>
    Public vpole1(,) As Char ' игроваое поле
    Public vGamePoleCreated As Integer
    Public vIP_address_P1 As IPAddress ' стартовые настройки
    Public vIP_address_P2 As IPAddress ' стартовые настройки
    Public vPort_P1 As Integer ' стартовые настройки
    Public vPort_P2 As Integer ' стартовые настройки
    Public vID As Integer
    ''' <summary>
    ''' Counts 1.5-second ticks of vTimer1, so 40 means 60 seconds of play.
    ''' </summary>
    Public vGameTime As Integer 'игровое время игры
    Private vTimer1 As System.Timers.Timer
    Public vPlayer1_Mode As Integer
    Public vPlayer2_Mode As Integer
    Public vLastCourse As Integer
    ''' <summary>
    ''' Marks whose move it is: "+" means player 1 and "0" means player 2. OnTimedEvent2 and
    ''' fStopGame use it to choose whose clock runs and who lost on time.
    ''' </summary>
    Public vSymbol1 As String
    Public vRecordOfCourses As String
    Public vCourseNumber As Integer
    Public vPlayOnceAgainEnabled As Integer
    Public vDrawnGameEnabled As Integer
    Public vSurrenderEnabled As Integer
    Public vPlayer1BehindATable As Integer
    Public vPlayer2BehindATable As Integer
    Public vGameIsFinished As Integer 'если игра закончена
    ''' <summary>
    ''' fSetTimer2 sets the waiting player's counter to -1 and the moving player's counter to 0.
    ''' </summary>
    Public vGameTimePlayer1 As Integer 'время игры первого игрока
    Public vGameTimePlayer2 As Integer 'время игры второго игрока
    '==========
    Private vTimer2 As System.Timers.Timer
    ''' <summary>
    ''' fNewGame sets it to 0, meaning no winner yet.
    ''' </summary>
    Public vWin As Integer 'победа в игре  значение  1 или 2
    Public vChat As String
    Public vFlagModsPlayer1IsUpdated_P1 As Integer
    Public vFlagModsPlayer1IsUpdated_P2 As Integer
    Public vFlagModsPlayer2IsUpdated_P1 As Integer
    Public vFlagModsPlayer2IsUpdated_P2 As Integer
    Public vFlagP1ReadyUpdated_P1 As Integer
    Public vFlagP1ReadyUpdated_P2 As Integer
    Public vFlagP2ReadyUpdated_P1 As Integer
    Public vFlagP2ReadyUpdated_P2 As Integer
    Public vFlagUpdateNickName_Player1_P1 As Integer
    Public vFlagUpdateNickName_Player1_P2 As Integer

    Public vFlagUpdateNickName_Player2_P1 As Integer
    Public vFlagUpdateNickName_Player2_P2 As Integer

    Public vFlagUpdateGamePoleCreated_P1 As Integer
    Public vFlagUpdateGamePoleCreated_P2 As Integer

    Public vFlagUpdateBeginNewGame_P1 As Integer
    Public vFlagUpdateBeginNewGame_P2 As Integer
    Public vFlagUpdatePole_P1 As Integer
    Public vFlagUpdatePole_P2 As Integer

    Public vFlagUpdatePlayer1BehindATable_P1 As Integer
    Public vFlagUpdatePlayer1BehindATable_P2 As Integer

    Public vFlagUpdatePlayer2BehindATable_P1 As Integer
    Public vFlagUpdatePlayer2BehindATable_P2 As Integer

    Public vFlagUpdateFileName_Player1_P1 As Integer
    Public vFlagUpdateFileName_Player1_P2 As Integer

    Public vFlagUpdateFileName_Player2_P1 As Integer
    Public vFlagUpdateFileName_Player2_P2 As Integer

    Public vFlagUpdateButtonACourseAndTextBox_P1P2_P1 As Integer
    Public vFlagUpdateButtonACourseAndTextBox_P1P2_P2 As Integer

    Public vFlagUpdateYour_course_P1 As Integer
    Public vFlagUpdateYour_course_P2 As Integer

    Public vFlagUpdateLastCourse_P1 As Integer
    Public vFlagUpdateLastCourse_P2 As Integer

    Public vFlagUpdateRecord_of_courses_P1 As Integer
    Public vFlagUpdateRecord_of_courses_P2 As Integer

    Public vFlagUpdateGameIsFinished_P1 As Integer
    Public vFlagUpdateGameIsFinished_P2 As Integer

    Public vFlagUpdateGameBegun_P1 As Integer
    Public vFlagUpdateGameBegun_P2 As Integer

    Public vFlagUpdateDrawnGameEnabled_P1 As Integer
    Public vFlagUpdateDrawnGameEnabled_P2 As Integer

    Public vFlagUpdateSurrenderEnabled_P1 As Integer
    Public vFlagUpdateSurrenderEnabled_P2 As Integer

    Public vFlagUpdatePlayOnceAgainEnabled_P1 As Integer
    Public vFlagUpdatePlayOnceAgainEnabled_P2 As Integer

    Public vFlagUpdateChat_P1 As Integer
    Public vFlagUpdateChat_P2 As Integer

    Public vPresencePlayer1 As Integer
    Public vPresencePlayer2 As Integer

    ''' <summary>
    ''' Scratch state shared by fLine5_main, fShablon5 and fNewGame. Because these are instance
    ''' fields, two of these calls must not run at once on the same table.
    ''' </summary>
    Private vFStep As Integer

    ''' <summary>
    ''' Set to 1 by fShablon5 when a line is found; fLine5_main resets it to 0 before scanning.
    ''' </summary>
    Private vFlag As Integer

    Private z As Integer

    ''' <summary>
    ''' vvG is the linear number of the start cell (size*row+column), and vvL is the cell z steps
    ''' away from it.
    ''' </summary>
    Private vvL As Integer
    Private vvG As Integer
    Private vvi As Integer
    Private vvj As Integer

    ''' <summary>
    ''' Direction offsets for the scan, each in -1..1. They are combined into vFStep.
    ''' </summary>
    Private vi As Integer
    Private vj As Integer

    ''' <summary>
    ''' Number of matching cells among the five examined from one start cell.
    ''' </summary>
    Private vKol As Integer

    Private vCell As Char
    
    ''' <summary>
    ''' Tries "+" first and then "0". For each symbol it tries the eight directions in turn, and
    ''' fShablon5 scans the whole board for each one. The first line found wins, so if both symbols
    ''' had a line, "+" would be reported. Returns True on a win and False after all sixteen scans
    ''' fail.
    ''' </summary>
    Public Function fLine5_main() As Boolean


        Dim vNumSymbol As Integer

        vNumSymbol = 0
        ' fShablon5 only ever sets vFlag, so it must be cleared here, or a line from an earlier
        ' call would be reported again.
        vFlag = 0

        Dim vSymbol As String = ""


        ' The loop runs twice. GoTo NextSymbol jumps to the label just before Loop, which starts
        ' the pass for the next symbol.
        Do

            If vNumSymbol = 0 Then
                vSymbol = "+"
            End If
            If vNumSymbol = 1 Then
                vSymbol = "0"
            End If

            For vj = -1 To 1
                For vi = -1 To 1

                    ' A step of 0 would read the same cell five times, so any single mark would
                    ' count as a line.
                    If vj = 0 And vi = 0 Then GoTo NextStep

                    ' On a 15-wide board, vj=1 and vi=-1 give a step of 14: one row down and one
                    ' column to the left.
                    vFStep = vSize_Pole * vj + vi

                    fShablon5(vSymbol)


                    If vFlag = 1 Then 'если найдена линия из пяти символов
                        ' Clears the begun and ready flags, so both players must confirm again
                        ' before the next game.
                        vGameBegun = 0
                        vP1Ready = 0
                        vP2Ready = 0

                        ' vNumSymbol 0 is "+", giving 1; vNumSymbol 1 is "0", giving 2.
                        vWin = vNumSymbol + 1
                        ' Stopping the per-move clock here keeps OnTimedEvent2 from declaring a
                        ' time loss after the game is already won.
                        fStopTimer2()
                        fStopTimer()
                        Return True

                    End If


NextStep:
                Next vi
            Next vj


            vNumSymbol = vNumSymbol + 1
            ' After "0" (vNumSymbol 1) the value becomes 2, so this branch is skipped and the
            ' function returns False.
            If vNumSymbol <= 1 Then GoTo NextSymbol

            ' Reached only when no direction matched for either symbol.
            Return False

NextSymbol:

        Loop

    End Function

    ''' <summary>
    ''' Scans every start cell for five cells of vSymbol along vFStep. Only the first character of
    ''' the string passed by fLine5_main is used. It sets vFlag to 1 and never clears it, so the
    ''' caller must reset it.
    ''' </summary>
    Private Sub fShablon5(ByVal vSymbol As Char)

        '///Найдём координаты первого X или О на поле///

        '***Выбор первой ячейки***
        For vvj = 0 To vSize_Pole - 1
            ' Every cell is tried as the start of a line. Start cells whose run would leave the
            ' board are rejected by fZonaPole and never counted.
            For vvi = 0 To vSize_Pole - 1

                '***Выбор первой ячейки***

                'Преобразование координат в номер ячейки
                vvG = vSize_Pole * vvj + vvi


                'проходим заданную строку
                vKol = 0
                ' Example on a 15-wide board: a start at row 2, column 3 gives vvG 33. With step
                ' 14, z=2 gives vvL 61, which is row 4, column 1.
                For z = 0 To 4

                    '***Нахождение позиции***

                    'вычисление текущей позиции
                    vvL = vvG + z * vFStep

                    ' The j and i values read from q right after this call are used as row and
                    ' column, both for the bounds check and for indexing vpole1.
                    myGlobalDataHOST.q.fRez_N(vSize_Pole, vvL)


                    '***Проверка на выход за границы координат поля vpole1(j, i)***
                    If fZonaPole(myGlobalDataHOST.q.j, myGlobalDataHOST.q.i, vFStep, z, 4) = True Then
                        ' Leaving early keeps vKol below 5, so a run that goes off the board or
                        ' wraps to the next row is never taken for a line.
                        Exit For
                    End If


                    '***проверка на соотвествие полю***
                    vCell = vpole1(myGlobalDataHOST.q.j, myGlobalDataHOST.q.i)

                    ' Only exact matches count. A "." or the other player's mark just leaves vKol
                    ' unchanged, so the run must be five of five.
                    If vCell = vSymbol Then
                        vKol = vKol + 1
                    End If
                Next z

                ' Requires all five positions of this start cell to match. Four marks plus the
                ' edge do not count.
                If vKol = 5 Then vFlag = 1


                ' Stops at the first line found, so vFlag is 1 when control returns to
                ' fLine5_main.
                If vFlag = 1 Then 'если найдена линия из пяти символов
                    Exit Sub
                End If

            Next vvi
        Next vvj


        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns True when the cell (j, i) is outside the board, or when a run starting there would
    ''' wrap past a row end. The wrap can happen because linear numbers continue from the last
    ''' column of one row into the first column of the next. g is the number of further steps after
    ''' the start cell, which is 4 here.
    ''' </summary>
    Private Function fZonaPole(ByVal j As Integer, ByVal i As Integer, ByVal vstep As Integer, ByVal z As Integer, ByVal g As Integer) As Boolean

        If (i < 0) Or (i > vSize_Pole - 1) Then

            Return True

        End If

        If (j < 0) Or (j > vSize_Pole - 1) Then

            Return True

        End If

        '***при z=0 проверка, хватает ли ячеек до края строки***
        ' g - колличество лишних ячеек

        If (i < g) And (z = 0) And (vstep = vSize_Pole * 1 - 1) Then
            Return True
        End If

        ' Steps size-1, -1 and -size-1 all move one column left. From a column below g, the fifth
        ' cell would land in the previous row. For example, from column 2 with step -1, z=3
        ' reaches the last column of the row above.
        If (i < g) And (z = 0) And (vstep = vSize_Pole * 0 - 1) Then
            Return True
        End If

        If (i < g) And (z = 0) And (vstep = vSize_Pole * (-1) - 1) Then
            Return True
        End If



        ' Steps -size+1, +1 and size+1 move right. A start column above size-1-g, such as column
        ' 11 or more on a 15-wide board, would wrap into the next row. These checks apply only at
        ' z=0 because the start column alone decides this.
        If (i > (vSize_Pole - 1 - g)) And (z = 0) And (vstep = vSize_Pole * (-1) + 1) Then
            Return True
        End If

        If (i > (vSize_Pole - 1 - g)) And (z = 0) And (vstep = vSize_Pole * 0 + 1) Then
            Return True
        End If

        If (i > (vSize_Pole - 1 - g)) And (z = 0) And (vstep = vSize_Pole * 1 + 1) Then
            Return True
        End If


        ' Функция вернула "Ложь", если заданные коорд(инаты)(а) не являются лишними.
        Return False
    End Function

    ' фунция устанавливает таймер полной  игры
    Public Sub fSetTimer()
        ' Replaces any earlier vTimer1 with a new 1.5-second repeating timer. Setting Enabled to
        ' True starts it at once, and the game time counts from 0 again.
        vTimer1 = New System.Timers.Timer(1500)


        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so vGameTime is changed
        ' outside the caller's thread.
        AddHandler vTimer1.Elapsed, AddressOf OnTimedEvent

        vTimer1.AutoReset = True

        vTimer1.Enabled = True


        vGameTime = 0
    End Sub
    ' фунция запускает таймер полной  игры
    Public Sub fStartTimer()


        ' fSetTimer must have run first; until then vTimer1 is Nothing and this call throws.
        vTimer1.Start()


    End Sub
    ' фунция останавливает таймер полной  игры
    Public Sub fStopTimer()
        ' Any exception, including one from calling this before fSetTimer, is caught and ignored,
        ' so the stop call can be made at any time.
        Try
            vTimer1.Stop()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub OnTimedEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        vGameTime = vGameTime + 1

    End Sub

    ' фунция устанавливает таймер для каждого игрока
    Public Sub fSetTimer2()
        ' Creates and starts a new 1.5-second repeating per-move timer.
        vTimer2 = New System.Timers.Timer(1500)


        AddHandler vTimer2.Elapsed, AddressOf OnTimedEvent2

        vTimer2.AutoReset = True

        vTimer2.Enabled = True
        ' If vSymbol1 is neither "+" nor "0", both counters keep their previous values.
        If vSymbol1 = "+" Then
            vGameTimePlayer1 = 0
            vGameTimePlayer2 = -1
        End If
        If vSymbol1 = "0" Then
            vGameTimePlayer1 = -1
            vGameTimePlayer2 = 0
        End If

    End Sub
    ' фунция запускает таймер для каждого игрока
    Public Sub fStartTimer2()


        vTimer2.Start()


    End Sub

    ' фунция останавливает таймер для каждого игрока
    Public Sub fStopTimer2()
        Try
            vTimer2.Stop()
        Catch ex As Exception

        End Try

    End Sub
    ' фунция управляет таймером 
    Private Sub OnTimedEvent2(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        ' On each tick, only the counter of the player named by vSymbol1 advances. The other
        ' counter stays where it is.
        If vSymbol1 = "+" Then

            vGameTimePlayer1 = vGameTimePlayer1 + 1
            ' With vTime_To_Hod 20, a counter starting at 0 reaches 20 on the 20th tick, which is
            ' 30 seconds. With vTime_To_Hod 0, the first tick already ends the game.
            If vGameTimePlayer1 >= vTime_To_Hod Then
                fStopGame()
                ' Время игрока 1 вышло: Победил игрок 2

                myGlobalDataHOST.vServer.fRatingChange(2, 2, vID)

                ' The seat swap takes place only when vTurnChange is 1. Otherwise the seats stay
                ' as they are and only the timers stop.
                fTurnChange(vID)
                fStopTimer2()
                fStopTimer()

            End If

        End If

        If vSymbol1 = "0" Then

            vGameTimePlayer2 = vGameTimePlayer2 + 1
            If vGameTimePlayer2 >= vTime_To_Hod Then

                fStopGame()
                ' Время игрока 2 вышло: Победил игрок 1
                myGlobalDataHOST.vServer.fRatingChange(2, 1, vID)
                fTurnChange(vID)

                fStopTimer2()
                fStopTimer()


            End If

        End If

    End Sub


    ' фунция смены ходоы
    Public Sub fTurnChange(ByVal vNum_Selected_GT As Integer)
        ' если истинно, при обновлении сменить ход и отправить клиентам сообщение о смене хода

        If vTurnChange <> 1 Then Exit Sub

        ' смена кто за кого играет
        'поменять буквы кто за чьё играет
        If vSymbol_Player_HOST = "+" Then
            ' A symbol other than "+" or "0" is left unchanged, but the seats below are still
            ' swapped.
            vSymbol_Player_HOST = "0"
        ElseIf vSymbol_Player_HOST = "0" Then
            vSymbol_Player_HOST = "+"
        End If

        ' These locals have the same names as the fields and hide them inside this method. That is
        ' why every field access below must be written with Me.
        Dim vPlayer1_Mode As Integer
        Dim vFileNameP1 As String
        Dim vP1Ready As Integer
        Dim vName_Player1_1 As String
        Dim vPlayer1BehindATable As Integer
        Dim vFlagP1 As Integer
        Dim vIP_address_P1 As IPAddress
        Dim vPort_P1 As Integer

        Dim vPlayer2_Mode As Integer
        Dim vFileNameP2 As String
        Dim vP2Ready As Integer
        Dim vName_Player2_1 As String
        Dim vPlayer2BehindATable As Integer
        Dim vFlagP2 As Integer
        Dim vIP_address_P2 As IPAddress
        Dim vPort_P2 As Integer


        ' Seat 1 is copied into locals first, because the next block overwrites the seat-1 fields
        ' with seat 2.
        vPlayer1_Mode = Me.vPlayer1_Mode
        vFileNameP1 = Me.vFileNameP1
        vP1Ready = Me.vP1Ready
        vName_Player1_1 = Me.fGetName_Player_1
        vPlayer1BehindATable = Me.vPlayer1BehindATable
        vFlagP1 = Me.vFlagP1
        vIP_address_P1 = Me.vIP_address_P1
        vPort_P1 = Me.vPort_P1

        vPlayer2_Mode = Me.vPlayer2_Mode
        vFileNameP2 = Me.vFileNameP2
        vP2Ready = Me.vP2Ready
        vName_Player2_1 = Me.fGetName_Player_2
        vPlayer2BehindATable = Me.vPlayer2BehindATable
        vFlagP2 = Me.vFlagP2
        vIP_address_P2 = Me.vIP_address_P2
        vPort_P2 = Me.vPort_P2

        ' The swapped fields are mode, file name, ready flag, name, behind-table flag, flag, IP
        ' address and port. Fields not listed here, such as presence and the per-player clocks,
        ' stay with their seat.
        Me.vPlayer1_Mode = Me.vPlayer2_Mode
        Me.vFileNameP1 = Me.vFileNameP2
        Me.vP1Ready = Me.vP2Ready
        Me.vName_Player_1 = Me.vName_Player_2
        Me.vPlayer1BehindATable = Me.vPlayer2BehindATable
        Me.vFlagP1 = Me.vFlagP2
        Me.vIP_address_P1 = Me.vIP_address_P2
        Me.vPort_P1 = Me.vPort_P2

        '.......
        Me.vPlayer2_Mode = vPlayer1_Mode
        Me.vFileNameP2 = vFileNameP1
        Me.vP2Ready = vP1Ready
        Me.vName_Player_2 = vName_Player1_1
        Me.vPlayer2BehindATable = vPlayer1BehindATable
        Me.vFlagP2 = vFlagP1
        Me.vIP_address_P2 = vIP_address_P1
        Me.vPort_P2 = vPort_P1
        ' Tells the clients that the seats changed, passing the table number given by the caller.
        myGlobalDataHOST.vServer.fSendMessageToClient("TurnChange", "", CStr(vNum_Selected_GT), 4)

    End Sub

    Private Sub fStopGame()

        ' Reports the finished game before the two players are told the result.
        myGlobalDataHOST.vServer.fGameIsFinished(vID)
        Dim vWho As Integer
        Dim vWho2 As Integer
        ' In a single-line If, both statements after the colon belong to the Then. If vSymbol1 is
        ' neither symbol, vWho and vWho2 stay 0, both Else branches run, and seat 2 receives both
        ' messages.
        If vSymbol1 = "+" Then vWho = 1 : vWho2 = 2
        If vSymbol1 = "0" Then vWho = 2 : vWho2 = 1

        ' The player whose clock ran out gets the time-ended message. A seat without an IP address
        ' is skipped.
        If vWho = 1 Then '1 - кто проиграл время. 2 - кому оставшемуся выйгрышному


            If vIP_address_P1 IsNot Nothing Then

                myGlobalDataHOST.vServer.fSendMessageToClient("At_you_time_has_ended", "", vIP_address_P1.ToString, vPort_P1, 1)

            End If


        Else

            If vIP_address_P2 IsNot Nothing Then

                myGlobalDataHOST.vServer.fSendMessageToClient("At_you_time_has_ended", "", vIP_address_P2.ToString, vPort_P2, 1)

            End If

        End If


        ' The other player gets the opponent's-time-ended message.
        If vWho2 = 1 Then '1 - кто проиграл время. 2 - кому оставшемуся выйгрышному


            If vIP_address_P1 IsNot Nothing Then

                myGlobalDataHOST.vServer.fSendMessageToClient("At_the_opponent_time_has_ended", "", vIP_address_P1.ToString, vPort_P1, 1)

            End If


        Else

            If vIP_address_P2 IsNot Nothing Then

                myGlobalDataHOST.vServer.fSendMessageToClient("At_the_opponent_time_has_ended", "", vIP_address_P2.ToString, vPort_P2, 1)

            End If

        End If

    End Sub

    ' создание новой игры
    Public Sub fNewGame()

        '-----Обнуление массивов------
        vpole1 = Nothing

        'объявление массивоы---
        ReDim Preserve vpole1(vSize_Pole - 1, vSize_Pole - 1)



        ' Fills every cell with "." before play. Because the board is square, the swapped index
        ' order still reaches every cell.
        For vvj = 0 To vSize_Pole - 1
            For vvi = 0 To vSize_Pole - 1

                vpole1(vvi, vvj) = "."

            Next vvi

        Next vvj

        ' Marks the board as newly created.
        vGamePoleCreated = 1 ' игровое поле на сервере и клиенте обновилось

        vLastCourse = -1 ' процесс игры
        ' "+" moves first, so player 1 starts. Course numbering restarts at 1, and -1 in
        ' vLastCourse means no move yet.
        vSymbol1 = "+"
        vRecordOfCourses = ""

        vCourseNumber = 1

        vPlayOnceAgainEnabled = 0 ' 0 - запрещено 1 разрешено - вкл/выкл  кнопка сыграть ещё раз
        vGameBegun = 0
        vGameTime = 0 'таймер
        vDrawnGameEnabled = 0 ' запретить кнопку ничья
        vP1Ready = 0
        vP2Ready = 0
        vSurrenderEnabled = 0 ' запретить кнопку сдаться
        vGameIsFinished = 0 'если игра закончена
        vWin = 0 'победа в игре  значение  1 или 2
    End Sub

    ' фунции создания столик описание
    Public Function fGetCreated() As Integer
        ' Returns -1 for any negative value, so callers see a single sentinel.
        If vCreated <= -1 Then
            Return -1
        Else
            Return vCreated
        End If
    End Function
    ''' <summary>
    ''' Writes vCreated_1 only on success. On failure it sets vFlagError1 to 1 and never resets it
    ''' to 0, so the caller must set it to 0 beforehand. The other ByRef accessor pairs follow the
    ''' same rule.
    ''' </summary>
    Public Sub fGetCreated(ByRef vCreated_1 As Integer, ByRef vFlagError1 As Integer)
        If vCreated <= -1 Then
            vFlagError1 = 1
        Else
            vCreated_1 = vCreated
        End If
    End Sub
    ''' <summary>
    ''' A negative value is rejected and the old one kept. Zero is accepted.
    ''' </summary>
    Public Sub fSetCreated(ByVal vCreated_1 As Integer, ByRef vFlagError1 As Integer)
        If vCreated_1 <= -1 Then
            vFlagError1 = 1
        Else
            vCreated = vCreated_1
        End If
    End Sub

    Public Function fGetSize_Pole() As Integer
        If vSize_Pole <= -1 Then
            Return -1
        Else
            Return vSize_Pole
        End If
    End Function
    Public Sub fGetSize_Pole(ByRef vSize_Pole_1 As Integer, ByRef vFlagError1 As Integer)
        If vSize_Pole <= -1 Then
            vFlagError1 = 1
        Else
            vSize_Pole_1 = vSize_Pole
        End If
    End Sub
    ''' <summary>
    ''' Zero is accepted here. fNewGame would then create an empty board, and fLine5_main would
    ''' always return False.
    ''' </summary>
    Public Sub fSetSize_Pole(ByVal vSize_Pole_1 As Integer, ByRef vFlagError1 As Integer)
        If vSize_Pole_1 <= -1 Then
            vFlagError1 = 1
        Else
            vSize_Pole = vSize_Pole_1
        End If
    End Sub

    Public Function fGetTime_To_Hod() As Integer
        If vTime_To_Hod <= -1 Then
            Return -1
        Else
            Return vTime_To_Hod
        End If
    End Function
    Public Sub fGetTime_To_Hod(ByRef vTime_To_Hod_1 As Integer, ByRef vFlagError1 As Integer)
        If vTime_To_Hod <= -1 Then
            vFlagError1 = 1
        Else
            vTime_To_Hod_1 = vTime_To_Hod
        End If
    End Sub
    ''' <summary>
    ''' The value is compared against tick counts in OnTimedEvent2, not against seconds.
    ''' </summary>
    Public Sub fSetTime_To_Hod(ByVal vTime_To_Hod_1 As Integer, ByRef vFlagError1 As Integer)
        If vTime_To_Hod_1 <= -1 Then
            vFlagError1 = 1
        Else
            vTime_To_Hod = vTime_To_Hod_1
        End If
    End Sub

    ' vTurnChange: если имеет значение 1 то произошла смена хода
    Public Function fGetTurnChange() As Integer
        If vTurnChange <= -1 Then
            Return -1
        Else
            Return vTurnChange
        End If
    End Function
    Public Sub fGetTurnChange(ByRef vTurnChange_1 As Integer, ByRef vFlagError1 As Integer)
        If vTurnChange <= -1 Then
            vFlagError1 = 1
        Else
            vTurnChange_1 = vTurnChange
        End If
    End Sub
    ''' <summary>
    ''' fTurnChange acts only when this is set to 1.
    ''' </summary>
    Public Sub fSetTurnChange(ByVal vTurnChange_1 As Integer, ByRef vFlagError1 As Integer)
        If vTurnChange_1 <= -1 Then
            vFlagError1 = 1
        Else
            vTurnChange = vTurnChange_1
        End If
   
    
    End Sub


    Public Function fGetSymbol_Player_HOST() As String

        Return vSymbol_Player_HOST

    End Function
    Public Sub fGetSymbol_Player_HOST(ByRef vSymbol_Player_HOST_1 As String, ByRef vFlagError1 As Integer)
        ' An empty string marks an unset symbol here. In Visual Basic, a string that is Nothing
        ' also compares equal to "".
        If vSymbol_Player_HOST = "" Then
            vFlagError1 = 1
        Else
            vSymbol_Player_HOST_1 = vSymbol_Player_HOST
        End If
    End Sub 'если  vFlagError=1 то ошибка метода
    Public Sub fSetSymbol_Player_HOST(ByVal vSymbol_Player_HOST_1 As String, ByRef vFlagError1 As Integer)
        If vSymbol_Player_HOST_1 = "" Then
            vFlagError1 = 1
        Else
            vSymbol_Player_HOST = vSymbol_Player_HOST_1
        End If
    End Sub

    Public Function fGetName_Player_1() As String

        Return vName_Player_1

    End Function
    ''' <summary>
    ''' Unlike the other accessors, the name accessors never set vFlagError1, and they accept any
    ''' value.
    ''' </summary>
    Public Sub fGetName_Player_1(ByRef vName_Player_1_1 As String, ByRef vFlagError1 As Integer)
        vName_Player_1_1 = vName_Player_1
    End Sub
    Public Sub fSetName_Player_1(ByVal vName_Player_1_1 As String, ByRef vFlagError1 As Integer)
        vName_Player_1 = vName_Player_1_1
    End Sub

    Public Function fGetName_Player_2() As String

        Return vName_Player_2

    End Function
    Public Sub fGetName_Player_2(ByRef vName_Player_2_1 As String, ByRef vFlagError1 As Integer)
        vName_Player_2_1 = vName_Player_2
    End Sub
    Public Sub fSetName_Player_2(ByVal vName_Player_2_1 As String, ByRef vFlagError1 As Integer)
        vName_Player_2 = vName_Player_2_1
    End Sub

    Public Function fGetFlagP1() As Integer
        If vFlagP1 <= -1 Then
            Return -1
        Else
            Return vFlagP1
        End If
    End Function
    Public Sub fGetFlagP1(ByRef vFlagP1_1 As Integer, ByRef vFlagError1 As Integer)
        If vFlagP1 <= -1 Then
            vFlagError1 = 1
        Else
            vFlagP1_1 = vFlagP1
        End If
    End Sub
    Public Sub fSetFlagP1(ByVal vFlagP1_1 As Integer, ByRef vFlagError1 As Integer)
        If vFlagP1_1 <= -1 Then
            vFlagError1 = 1
        Else
            vFlagP1 = vFlagP1_1
        End If
    End Sub

    Public Function fGetFlagP2() As Integer
        If vFlagP2 <= -1 Then
            Return -1
        Else
            Return vFlagP2
        End If
    End Function
    Public Sub fGetFlagP2(ByRef vFlagP2_1 As Integer, ByRef vFlagError1 As Integer)
        If vFlagP2 <= -1 Then
            vFlagError1 = 1
        Else
            vFlagP2_1 = vFlagP2
        End If
    End Sub
    Public Sub fSetFlagP2(ByVal vFlagP2_1 As Integer, ByRef vFlagError1 As Integer)
        If vFlagP2_1 <= -1 Then
            vFlagError1 = 1
        Else
            vFlagP2 = vFlagP2_1
        End If
    End Sub

    Public Function fGetName_GT() As String

        Return vName_GT

    End Function
    ''' <summary>
    ''' An empty table name is reported as an error, and the out parameter keeps its old value.
    ''' </summary>
    Public Sub fGetName_GT(ByRef vName_GT_1 As String, ByRef vFlagError1 As Integer)
        If vName_GT = "" Then
            vFlagError1 = 1
        Else
            vName_GT_1 = vName_GT
        End If
    End Sub 'если  vFlagError=1 то ошибка метода
    Public Sub fSetName_GT(ByVal vName_GT_1 As String, ByRef vFlagError1 As Integer)
        If vName_GT_1 = "" Then
            vFlagError1 = 1
        Else
            vName_GT = vName_GT_1
        End If
    End Sub

    Public Function fGetNum_Players() As Integer
        If vNum_Players <= -1 Then
            Return -1
        Else
            Return vNum_Players
        End If
    End Function
    Public Sub fGetNum_Players(ByRef vNum_Players_1 As Integer, ByRef vFlagError1 As Integer)
        If vNum_Players <= -1 Then
            vFlagError1 = 1
        Else
            vNum_Players_1 = vNum_Players
        End If
    End Sub
    ''' <summary>
    ''' This setter does not compare the count with vMax_Num_Players.
    ''' </summary>
    Public Sub fSetNum_Players(ByVal vNum_Players_1 As Integer, ByRef vFlagError1 As Integer)
        If vNum_Players_1 <= -1 Then
            vFlagError1 = 1
        Else
            vNum_Players = vNum_Players_1
        End If
    End Sub

    Public Function fGetMax_Num_Players() As Integer
        If vMax_Num_Players <= -1 Then
            Return -1
        Else
            Return vMax_Num_Players
        End If
    End Function
    Public Sub fGetMax_Num_Players(ByRef vMax_Num_Players_1 As Integer, ByRef vFlagError1 As Integer)
        If vMax_Num_Players <= -1 Then
            vFlagError1 = 1
        Else
            vMax_Num_Players_1 = vMax_Num_Players
        End If
    End Sub
    Public Sub fSetMax_Num_Players(ByVal vMax_Num_Players_1 As Integer, ByRef vFlagError1 As Integer)
        If vMax_Num_Players_1 <= -1 Then
            vFlagError1 = 1
        Else
            vMax_Num_Players = vMax_Num_Players_1
        End If
    End Sub




End Class
