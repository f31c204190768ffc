Imports System.IO
Imports System.Net.Sockets

Module FTP

#Region "Public parameters"
    Public sRemoteHost As String
    Public sRemoteUser As String
    Public sRemotePassword As String
    Public iRemotePort As Integer = 21
    ' The server's last reply line, or the error's message when the connection failed.
    Public FTP_MessageString As String

    Dim Client As TcpClient
    Dim Reader As StreamReader
    Dim Writer As StreamWriter
#End Region

    ''' <summary>
    ''' Opens the control connection and logs in with USER and PASS. True on 230; on any other
    ''' reply, or when the connection fails, the connection is closed and the function returns False.
    ''' </summary>
    Public Function Login() As Boolean
        Login = False
        Try
            Client = New TcpClient(sRemoteHost, iRemotePort)
            Reader = New StreamReader(Client.GetStream(), Text.Encoding.ASCII)
            Writer = New StreamWriter(Client.GetStream(), Text.Encoding.ASCII)
            Writer.NewLine = vbCrLf
            Writer.AutoFlush = True
            If ReadReply() = 220 Then
                Dim Code As Integer = SendCommand("USER " & sRemoteUser)
                If Code = 331 Then
                    Code = SendCommand("PASS " & sRemotePassword)
                End If
                If Code = 230 Then
                    Return True
                End If
            End If
            Client.Close()
        Catch ex As Exception
            FTP_MessageString = ex.Message
            If Client IsNot Nothing Then
                Client.Close()
            End If
        End Try
    End Function

    Public Sub CloseConnection()
        Try
            SendCommand("QUIT")
        Catch ex As Exception
            FTP_MessageString = ex.Message
        Finally
            Client.Close()
        End Try
    End Sub

    Private Function SendCommand(ByVal Command As String) As Integer
        Writer.WriteLine(Command)
        Return ReadReply()
    End Function

    ''' <summary>
    ''' Reads one reply, which may span several lines ("220-..." up to "220 ..."), keeps its last
    ''' line in FTP_MessageString and returns its code.
    ''' </summary>
    Private Function ReadReply() As Integer
        Dim Line As String
        Do
            Line = Reader.ReadLine()
            If Line Is Nothing Then
                Throw New IOException("The server closed the connection")
            End If
        Loop Until Line.Length > 3 AndAlso Line.Chars(3) = " "c AndAlso IsNumeric(Line.Substring(0, 3))
        FTP_MessageString = Line
        Return CInt(Line.Substring(0, 3))
    End Function

End Module
