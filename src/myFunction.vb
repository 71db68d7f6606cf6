''' <summary>
''' Helpers that the server and its tables share: cell numbers, number checks, free ports and
''' sending one message to a client.
''' </summary>
Public Class myFunction

    ''' <summary>
    ''' Column (i) and row (j) of the cell that fRez_N last took apart.
    ''' </summary>
    Public i, j As Integer

    ''' <summary>
    ''' Inverse of vvG = vSize_Pole * vvj + vvi: on a 15 board cell 47 is row 3, column 2. A cell
    ''' before the board gives a negative row and one past it a row of vSize_Pole or more.
    ''' </summary>
    Public Sub fRez_N(ByVal vSize_Pole As Integer, ByVal vN As Integer)
        j = CInt(Math.Floor(vN / vSize_Pole))
        i = vN - vSize_Pole * j
    End Sub

    ' True, если Convert.ToInt32 примет строку
    Public Function fCheckInteger(ByVal vStr As String) As Boolean
        Dim vNumber As Integer
        Return Integer.TryParse(vStr, vNumber)
    End Function

    ' True, если на адресе и порте сейчас можно начать прослушивание
    Public Function fCheckOpenPort(ByVal vIP_address As System.Net.IPAddress, ByVal vPort As Integer) As Boolean
        Try
            Dim vListener As New System.Net.Sockets.TcpListener(vIP_address, vPort)
            vListener.Start()
            vListener.Stop()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one message over a new connection as fClient reads it: a 4-byte Int32 length, then
    ''' the Encoding.Default bytes. A client that can't be reached is left to the caller's checks.
    ''' </summary>
    Public Sub fSignal(ByVal vIP As String, ByVal vPort As Integer, ByVal vMessage As String)
        Try
            Dim vBytes() As Byte = System.Text.Encoding.Default.GetBytes(vMessage)
            Using vClient As New System.Net.Sockets.TcpClient(vIP, vPort)
                vClient.GetStream().Write(System.BitConverter.GetBytes(vBytes.Length), 0, 4)
                vClient.GetStream().Write(vBytes, 0, vBytes.Length)
            End Using
        Catch ex As Exception

        End Try
    End Sub

End Class
