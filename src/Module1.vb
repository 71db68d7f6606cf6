' Main is a console loop that picks a UI and formatting culture, then builds and starts a game
' server from operator answers or built-in defaults. It first maps the current culture to a fixed
' regional culture, or reads one from the registry. Each pass then creates a new vServer and feeds
' it name, LAN address, player and table limits and port through setters that report failure in
' vFlagError. If fInit succeeds, reception starts and vServerStarted becomes 1. Answering '1'
' afterwards stops that server and repeats setup; any other answer ends the loop, shuts the server
' down and waits for a key.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Globalization
Imports System.Resources

Module Module1

    ''' <summary>
    ''' Read after each setter call; a value of 1 returns from Main at once, which skips the
    ''' shutdown calls and the final key wait.
    ''' </summary>
    Private vFlagError As Integer
    Private vStr As String

    ''' <summary>
    ''' Set to 1 only after fInit succeeds and reception starts; it decides whether
    ''' fStopProcessOfReceptionOfData and fExit are owed.
    ''' </summary>
    Private vServerStarted As Integer
    Private vLocRM As ResourceManager


    Sub Main()

        vServerStarted = 0
        ' GetString looks strings up by the thread's CurrentUICulture at call time, so the culture
        ' set below still applies to every message.
        vLocRM = New ResourceManager("Server.WinFormsStrings", GetType(Module1).Assembly)

        ' CultureInfo
        vCultureInfo = System.Globalization.CultureInfo.CurrentCulture.ToString()
        ' A culture name of two characters or fewer, such as the invariant culture's empty name,
        ' skips the mapping and keeps the thread's cultures. For example, "en-GB" gives "en" and
        ' becomes "en-US".
        If (vCultureInfo.Length > 2) Then

            Dim vAbbreviation As String
            vAbbreviation = vCultureInfo.Substring(0, 2)

            Select Case (vAbbreviation)

                Case "en"
                    vCultureInfo = "en-US"
                    Exit Select

                Case "zh"
                    vCultureInfo = "zh-HK"
                    Exit Select

                Case "ru"
                    vCultureInfo = "ru-RU"
                    Exit Select

                Case "ja"
                    vCultureInfo = "ja-JP"
                    Exit Select

                Case "ko"
                    vCultureInfo = "ko-KR"
                    Exit Select

                Case Else

                    ' For any other language, a missing registry key or value yields Nothing, and
                    ' the test below then leaves the cultures unchanged.
                    vCultureInfo = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Gomoku", "CultureInfo", Nothing))

            End Select

            If Not (vCultureInfo = "" Or vCultureInfo Is Nothing) Then
                ' Both are set, so resource lookups and number or date formatting follow the same
                ' culture.
                System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(vCultureInfo)
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(vCultureInfo)
            End If

        End If


        Do

            ' On a repeat pass, the server started in the previous pass is stopped before a new
            ' one replaces it.
            If (vServerStarted = 1) Then

                vServer.fStopProcessOfReceptionOfData()
                vServer.fExit()
                System.Console.WriteLine(vLocRM.GetString("String1"))

            End If

            If (vServer IsNot Nothing) Then
                vServer = Nothing
            End If

            vServerStarted = 0

            System.Console.WriteLine(vLocRM.GetString("String2") + " '1', " + vLocRM.GetString("String3") + " '2'")

            vStr = System.Console.ReadLine()

            ' The server is created before the answer is checked, so an answer other than "1" or
            ' "2" leaves it unstarted and prints String21 instead.
            vServer = New myServer

            If (vStr = "1") Then

                System.Console.WriteLine(vLocRM.GetString("String4"))
                vStr = System.Console.ReadLine()

                vServer.fSetName(vStr, vFlagError)
                If (vFlagError = 1) Then Exit Sub

                ' Takes the second address DNS returns for this host, not the first; a host with
                ' one address gets that one.
                vStr = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName()).Take(2).Last().ToString()
                vServer.fSetIP_address_LAN(vStr, vFlagError)
                If (vFlagError = 1) Then Exit Sub

                System.Console.WriteLine(vLocRM.GetString("String11") + " " + vStr)


                System.Console.WriteLine(vLocRM.GetString("String6"))
                vStr = System.Console.ReadLine()

                ' An answer that is no whole number goes to the setter as -1, which it refuses.
                vServer.fSetMaxNumPlayers(If(q.fCheckInteger(vStr), CInt(vStr), -1), vFlagError)
                If (vFlagError = 1) Then Exit Sub


                System.Console.WriteLine(vLocRM.GetString("String7"))
                vStr = System.Console.ReadLine()

                vServer.fSetMaxNumGame_Tables(If(q.fCheckInteger(vStr), CInt(vStr), -1), vFlagError)
                If (vFlagError = 1) Then Exit Sub


                System.Console.WriteLine(vLocRM.GetString("String8"))
                vStr = System.Console.ReadLine()

                vServer.fSetPort(If(q.fCheckInteger(vStr), CInt(vStr), -1), vFlagError)
                If (vFlagError = 1) Then Exit Sub

                ' If fInit returns False, vServerStarted stays 0 and the loop ends after printing
                ' String21.
                If (vServer.fInit()) Then
                    vServer.fStartProcessOfReceptionOfData()
                    vServerStarted = 1
                End If

            ElseIf (vStr = "2") Then

                ' In the default path the server name comes from the resources, so it changes with
                ' the chosen culture.
                vStr = vLocRM.GetString("String10")


                vServer.fSetName(vStr, vFlagError)
                If (vFlagError = 1) Then Exit Sub

                System.Console.WriteLine(vLocRM.GetString("String9") + " " + vStr)

                vStr = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName()).Take(2).Last().ToString()
                vServer.fSetIP_address_LAN(vStr, vFlagError)

                If (vFlagError = 1) Then Exit Sub

                System.Console.WriteLine(vLocRM.GetString("String11") + " " + vStr)

                ' The defaults are 10 players, 5 tables and port 27020. They are held as strings
                ' so the same text can be echoed to the console.
                vStr = "10"
                vServer.fSetMaxNumPlayers(CInt(vStr), vFlagError)
                If (vFlagError = 1) Then Exit Sub

                System.Console.WriteLine(vLocRM.GetString("String12") + " " + vStr)

                vStr = "5"
                vServer.fSetMaxNumGame_Tables(CInt(vStr), vFlagError)
                If (vFlagError = 1) Then Exit Sub

                System.Console.WriteLine(vLocRM.GetString("String13") + " " + vStr)


                vStr = "27020"
                vServer.fSetPort(CInt(vStr), vFlagError)
                If (vFlagError = 1) Then Exit Sub

                System.Console.WriteLine(vLocRM.GetString("String14") + " " + vStr)

                If (vServer.fInit()) Then
                    vServer.fStartProcessOfReceptionOfData()
                    vServerStarted = 1
                End If

            End If


            If (vServerStarted = 1) Then

                vFlagError = 0
                System.Console.WriteLine(vLocRM.GetString("String15"))
                System.Console.WriteLine(vLocRM.GetString("String16") + " '1', " + vLocRM.GetString("String17") + " '1' " + vLocRM.GetString("String18"))

                vStr = System.Console.ReadLine()

                ' Only "1" restarts. Continue Do returns to the top of the loop, where the running
                ' server is stopped and dropped.
                If (vStr = "1") Then
                    Continue Do
                End If
            Else
                System.Console.WriteLine(vLocRM.GetString("String21"))
            End If

            Exit Do

        Loop

        ' The same shutdown as at the top of the loop, run once when the loop ends normally.
        If (vServerStarted = 1) Then

            vServer.fStopProcessOfReceptionOfData()
            vServer.fExit()
            System.Console.WriteLine(vLocRM.GetString("String1"))

        End If

        If (vServer IsNot Nothing) Then
            vServer = Nothing
        End If

        System.Console.WriteLine(vLocRM.GetString("String19"))
        ' Waits for a key so the console window stays open to show the last message.
        System.Console.ReadKey()
    End Sub

End Module
