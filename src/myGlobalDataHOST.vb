''' <summary>
''' Shared globals: the server Main builds and stops, thread and listener slots, the culture name
''' Main sets, and q.
''' </summary>
Module myGlobalDataHOST

    Public vServer As myServer
    Public Th2 As System.Threading.Thread
    Public listener2 As System.Net.Sockets.TcpListener

    Public vMassThForClient As System.Threading.Thread()
    Public vMassListenerForClient As System.Net.Sockets.TcpListener()

    Public vCultureInfo As String


    Public q As New myFunction

End Module
