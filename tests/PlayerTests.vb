''' <summary>
''' Jobs 4 to 6: players on the server.
''' </summary>
Public Class PlayerTests
    Inherits ServerFixture

    <Fact>
    Public Sub Connect_GivesFreePortsAndRefusesTakenNicknameOrKey()
        ' Four clients on ports vPort+51 to vPort+54, each listening for the server's replies.
        Using vAlice = fClient(1), vBob = fClient(2), vCopy = fClient(3), vKeyCopy = fClient(4)
            vAlice.fSend("Connect_to_server", "_PlayerNickname_Alice_Key_k1")
            ' We_were_connected carries the port given to the player: vPort+1 for the first to
            ' join, vPort+2 for the next.
            Assert.Equal((vPort + 1).ToString(), vAlice.fWait("We_were_connected"))
            vBob.fSend("Connect_to_server", "_PlayerNickname_Bob_Key_k2")
            Assert.Equal((vPort + 2).ToString(), vBob.fWait("We_were_connected"))

            vCopy.fSend("Connect_to_server", "_PlayerNickname_Alice_Key_k3")
            vCopy.fWait("Nickname_it_is_occupied")
            vKeyCopy.fSend("Connect_to_server", "_PlayerNickname_Carol_Key_k1")
            vKeyCopy.fWait("Key_is_occupied")
            ' Gives a late We_were_connected time to arrive before the check.
            Thread.Sleep(1000)
            Assert.False(vCopy.fHas("We_were_connected") Or vKeyCopy.fHas("We_were_connected"))
        End Using
    End Sub

    <Fact>
    Public Sub Connect_StopsAskingAClientThatNeverConfirms()
        ' With one cycle and no confirmation, the test expects a single We_were_connected; fWait
        ' removes that one, so any resend in the next 15 seconds would show.
        vServer.vMaxNumCycles = 1
        Using vAlice = fClient(1)
            vAlice.vUnanswered = {"We_were_connected"}
            vAlice.fSend("Connect_to_server", "_PlayerNickname_Alice_Key_k1")
            vAlice.fWait("We_were_connected")
            Thread.Sleep(15000)
            Assert.False(vAlice.fHas("We_were_connected"))
        End Using
    End Sub

    <Fact>
    Public Sub Leaving_RemovesPlayerAndFreesNickname()
        Using vAlice = fClient(1)
            vAlice.fSend("You_are_present", "")
            vAlice.fWait("Server_is_present")
            vAlice.fSend("Connect_to_server", "_PlayerNickname_Alice_Key_k1")
            vAlice.fWait("We_were_connected")
            ' Leaving frees the nickname, so the same nickname and key connect again.
            vAlice.fSend("The_person_left_from_a_server_Nick_name", "_Alice")
            vAlice.fWait("You_are_removed")
            vAlice.fSend("Connect_to_server", "_PlayerNickname_Alice_Key_k1")
            vAlice.fWait("We_were_connected")
        End Using
    End Sub

    <Fact>
    Public Sub Presence_RemovesOnlyThePlayerThatStopsAnswering()
        Using vBob = fClient(1), vCarol = fClient(2)
            ' Carol leaves presence checks unanswered and must be removed within 120 seconds,
            ' while Bob, also checked, stays.
            vCarol.vAnswersPresence = False
            vBob.fSend("Connect_to_server", "_PlayerNickname_Bob_Key_k1")
            vCarol.fSend("Connect_to_server", "_PlayerNickname_Carol_Key_k2")
            vCarol.fWait("You_are_removed", vSeconds:=120)
            vBob.fWait("Check_on_presence")
            Assert.False(vBob.fHas("You_are_removed"))
            ' fCheckNickName is False for a nickname still held and True once it is freed, as
            ' these two asserts use it.
            Assert.False(vServer.fCheckNickName("Bob"))
            Assert.True(vServer.fCheckNickName("Carol"))
        End Using
    End Sub

    <Fact>
    Public Sub ServerInformation_NameAndTables()
        Using vAlice = fClient(1)
            vAlice.fSend("Get_name_server", "")
            Assert.Equal("Test server", vAlice.fWait("Name_server"))
            ' The first table created gets number 0.
            vAlice.fSend("Create_table", "_15_20_+_1_Alice_0")
            Assert.Equal("0", vAlice.fWait("The_table_is_created_Table_number"))
            vAlice.fSend("Get_inf_game_tables", "")
            ' 5 is the length of Table, in the same length-prefixed form as message names.
            Assert.Equal("5_Table_0_" & vServer.vMassGame_Tables(0).fGetName_GT() & "_1_2_15_20_1", vAlice.fWait("Inf_game_tables"))
        End Using
    End Sub

End Class
