' Helpers for answering device requests over a raw socket in HTTP form. The get routines pull the
' leading token out of a request buffer. SendHeader builds a response header stamped with the
' current UTC time and hands the bytes to SendToBrowser. The header text is encoded with the
' gb2312 code page before sending. Send problems are reported in message boxes rather than thrown
' to the caller.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Net.Sockets


Module Module1
    Private tcp As TcpListener
    Private listenThread As Thread
    Private listening As Boolean = False
    Dim ATTLOGStamp As String = ""
    Dim OPERLOGStamp As String = ""
    Dim USERINFOStamp As String = ""
    Dim ATTPHOTOStamp As String = ""
    Dim strImageNumber As String = ""
    Dim PathofImage As String = ""
    Dim flagreboot As Boolean = False
    Dim flagshell As Boolean = False
    Dim flagcheck As Boolean = False
    Dim flaginfo As Boolean = False
    Dim flagoption As Boolean = False
    Dim flagclear As Boolean = False
    Dim flagupduserinfo As Boolean = False
    Dim flagusersms As Boolean = False
    Dim flaguserpersonalsms As Boolean = False
    Dim flagunlock As Boolean = False
    Dim flagdeluserinfo As Boolean = False
    Dim flagshowone As Boolean = False
    Dim flagpershowone As Boolean = False
    Dim shellinput As String = ""
    Dim optioninput As String = ""
    Dim clearinput As String = ""
    Dim upduserinfoinput As String = ""
    Dim usersmsinput As String = ""
    Dim userpersonalsmsinput As String = ""
    Dim deluserinfoinput As String = ""
    Dim smstypeinput As String = ""
    ''' <summary>
    ''' Takes the first line of the buffer, keeps the text before the first "&amp;", trims it and
    ''' left-pads it with zeros to 13 characters. For example, "123&amp;x" gives "0000000000123".
    ''' Longer values are kept whole, and an empty buffer yields thirteen zeros.
    ''' </summary>
    Public Sub getSNNew(ByVal sBuffer As String, ByRef numberstr As String)
        Dim s, line As String()
        numberstr = ""
        s = sBuffer.Split(vbCrLf)
        If s.Length > 0 Then
            Try
                line = s(0).Split("&")
                numberstr = line(0).Trim
            Catch ex As Exception
                numberstr = ""
            End Try
        End If
        If numberstr.Length < 13 Then
            numberstr = numberstr.PadLeft(13, "0")
        End If
    End Sub
    ''' <summary>
    ''' Same extraction as getSNNew but without the zero padding, so an empty buffer returns an
    ''' empty string.
    ''' </summary>
    Public Sub getReturn(ByVal sBuffer As String, ByRef numberstr As String)
        Dim s, line As String()
        numberstr = ""
        s = sBuffer.Split(vbCrLf)
        If s.Length > 0 Then
            Try
                line = s(0).Split("&")
                numberstr = line(0).Trim
            Catch ex As Exception
                numberstr = ""
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes the status line, fixed Server, Content-Type and Accept-Ranges headers, a Date header,
    ''' and Content-Length followed by the blank line that ends the header block. sHttpVersion and
    ''' sStatusCode are joined with no separator, so the caller must supply the space between them.
    ''' </summary>
    Public Sub SendHeader(ByVal sHttpVersion As String, ByVal sMIMEHeader As String, ByVal iTotBytes As Integer, ByVal sStatusCode As String, ByRef mySocket As Socket)
        Dim sBuffer As String = Nothing
        If sMIMEHeader.Length = 0 Then
            sMIMEHeader = "text/html"
        End If
        sBuffer = sBuffer & sHttpVersion & sStatusCode & vbCrLf
        sBuffer = sBuffer & "Server: cx1193719-b" & vbCrLf
        sBuffer = sBuffer & "Content-Type: " & sMIMEHeader & vbCrLf
        sBuffer = sBuffer & "Accept-Ranges: bytes" & vbCrLf
        ' The weekday enum name is cut to its first three letters, and the month number is mapped
        ' below to its English abbreviation. This produces the HTTP date form without depending on
        ' the current culture.
        Dim d1 As String = DateTime.UtcNow.DayOfWeek.ToString.Remove(3)
        Dim d2 As String = DateTime.UtcNow.Month.ToString
        If d2 = "1" Then
            d2 = "Jan"
        End If
        If d2 = "2" Then
            d2 = "Feb"
        End If
        If d2 = "3" Then
            d2 = "Mar"
        End If
        If d2 = "4" Then
            d2 = "Apr"
        End If
        If d2 = "5" Then
            d2 = "May"
        End If
        If d2 = "6" Then
            d2 = "Jun"
        End If
        If d2 = "7" Then
            d2 = "Jul"
        End If
        If d2 = "8" Then
            d2 = "Aug"
        End If
        If d2 = "9" Then
            d2 = "Sep"
        End If
        If d2 = "10" Then
            d2 = "Oct"
        End If
        If d2 = "11" Then
            d2 = "Nov"
        End If
        If d2 = "12" Then
            d2 = "Dec"
        End If

        ' The date and time are given in UTC, as the GMT label says.
        Dim d3 As String = DateTime.UtcNow.Hour.ToString
        Dim d4 As String = DateTime.UtcNow.Minute.ToString
        Dim d5 As String = DateTime.UtcNow.Second.ToString
        ' Hour, minute and second are padded to two digits, so 7 becomes "07". The day of the
        ' month is not padded.
        If d3.Length = 1 Then
            d3 = "0" & d3
        End If
        If d4.Length = 1 Then
            d4 = "0" & d4
        End If
        If d5.Length = 1 Then
            d5 = "0" & d5
        End If
        sBuffer = sBuffer & "Date: " & d1 & ", " & DateTime.UtcNow.Day & " " & d2 & " " & DateTime.UtcNow.Year & " " & d3 & ":" & d4 & ":" & d5 & " GMT" & vbCrLf
        ' iTotBytes must equal the byte length of the body sent afterwards, because the header
        ' block ends here.
        sBuffer = sBuffer & "Content-Length: " & iTotBytes & vbCrLf & vbCrLf
        Dim sendData As Byte()
        sendData = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sBuffer)
        SendToBrowser(sendData, mySocket)

    End Sub
    ''' <summary>
    ''' Sends the whole buffer only when the socket reports a connection. A disconnected socket, a
    ''' failed send or any exception shows a message box instead of passing the error to the caller.
    ''' </summary>
    Public Sub SendToBrowser(ByVal bSendData As Byte(), ByRef mySocket As Socket)
        Dim numBytes As Integer = 0
        Try
            If mySocket.Connected Then
                If mySocket.Send(bSendData, bSendData.Length, SocketFlags.None) = -1 Then
                    MessageBox.Show("Socket Error: Cannot Send Packet", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                End If
            Else
                MessageBox.Show("Link Failed...", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Module
