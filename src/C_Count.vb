' Parses a device's text payload of counts and writes each one to the ZFM_Machine row for the
' current MachID. CountData drops everything up to the first blank line and passes the body to
' Countprocess. Countprocess splits it into lines, lowercases each one and sends it by keyword to
' saveCount, which runs a single UPDATE. SN and MachID must be set before calling, and temp keeps
' the raw buffer for error files.
Imports System.IO
Imports System.Data.SqlClient
Public Class C_Count
    Dim TmpNameSQL As String
    Dim dr As DataRow
    Public SN As String
    Public MachID As String
    Dim sb As Text.StringBuilder
    Dim CountAtLog As Integer
    Private Main As Mainserver
    Private MemDB As C_DataBase
    Dim temp As String
    Dim iLoop As Integer = 0
    Dim UsInid As String
    Dim stillusin1 As String
    Dim usinnum1 As String
    Dim stillusin2 As String
    Dim usinnum2 As String
    Dim stillusin3 As String
    Dim usinnum3 As String
    Dim stillusin4 As String
    Dim usinnum4 As String
    Dim stillusin5 As String
    Dim usinnum5 As String
    Dim stillusin6 As String
    Dim usinnum6 As String
    Dim stillusin7 As String
    Dim usinnum7 As String
    Dim stillusin8 As String
    Dim usinnum8 As String
    Dim stillusin9 As String
    Dim usinnum9 As String
    Dim stillusin10 As String
    Dim usinnum10 As String
    Dim checkList As New List(Of String)
    Dim EnBioid As String
    Dim stillBio1 As String
    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
#Region "Count"
    Public Function CountData(sBuffer As String) As Boolean
        CountData = True
        temp = sBuffer
        Dim iPos As Integer
        Dim sAttParam As String
        Try
            ' The header is separated from the body by CRLF CRLF, which is four characters, hence
            ' the +4 below.
            iPos = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            sAttParam = sBuffer.Substring(iPos + 4)
        Catch ex As Exception
            CountData = False
            Main.WriteError_To_Listbox("attlog:IN:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Exit Function
        End Try

        Call Countprocess(sAttParam)
    End Function

    Public Sub Countprocess(sBuffer As String)
        ' The counter restarts on every call. A body longer than 500 lines is abandoned and the
        ' whole raw buffer is written to an error file.
        iLoop = 0
        Try
            Dim strArr() As String = sBuffer.Split(vbLf)
            For Each line As String In strArr

                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN + "-->" + Format(Now, "dd-MMM-yyy HH:mm ") + " Time Log Loop Error ")
                    Dim XLogFile As String = Application.StartupPath + "\ErrorFile\" + Format(Now(), "dd-MMM-yyyy HH-mm-ss") + "ErrorTimeLogOverLoop" + SN + ".txt"
                    File.AppendAllText(XLogFile, temp + vbCrLf, Text.Encoding.UTF8)
                    Exit Sub
                End If

                Dim tmpVal As String = line
                tmpVal = tmpVal.ToLower
                If tmpVal.Trim = "" Then Continue For
                If tmpVal.Trim.Length Then

                    ' The first matching keyword wins, so a line containing both "user" and
                    ' "transaction" only updates the transaction count.
                    If InStr(tmpVal, "transaction") > 0 Then
                        Call saveCount(tmpVal, "transaction")

                    ElseIf InStr(tmpVal, "user") > 0 Then
                        Call saveCount(tmpVal, "user")

                    ElseIf InStr(tmpVal, "biodata") > 0 Then
                        Call saveCount(tmpVal, "biodata")

                    ElseIf InStr(tmpVal, "templatev10") > 0 Then
                        Call saveCount(tmpVal, "templatev10")

                    ElseIf InStr(tmpVal, "biophoto") > 0 Then
                        Call saveCount(tmpVal, "biophoto")

                    End If
                End If
            Next
        Catch ex As Exception
            ' The file name joins a timestamp and SN, and the exception text is put in front of
            ' the raw buffer before it is written.
            Dim TFileName As String = Application.StartupPath + "\ErrorFile\" + Format(Now(), "dd-MMM-yyyy HH-mm-ss") + "Errorattlogprocess" + SN + ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            File.AppendAllText(TFileName, temp + vbCrLf, Text.Encoding.UTF8)

        End Try
    End Sub
#End Region

#Region "Count"
    Public Sub saveCount(Biolog As String, CountCmd As String)
        Dim cmdText As String = ""
        Dim Conn As New SqlConnection(MemDB.C_ConStr)
        ' Open sits outside the Try, so a connection failure reaches Countprocess's Catch and
        ' stops the remaining lines.
        Conn.Open()
        Try
            ' For example, "transaction=12" becomes "12" and converts to 12. Text that is not
            ' numeric throws here, and the empty Catch skips the update for that line.
            Dim number As Integer = Biolog.Replace(CountCmd + "=", "").Replace("'", "")
            Select Case CountCmd
                Case "transaction"
                    cmdText = "update ZFM_Machine set TransactionCount=" & Val(number & "") & " where MachID = @MachID "
                Case "user"
                    cmdText = "update ZFM_Machine set UserCount=" & Val(number & "") & " where MachID = @MachID "
                Case "biodata", "templatev10"
                    ' biodata and templatev10 both write to FPCount, so whichever line comes later
                    ' in the body sets the stored value.
                    cmdText = "update ZFM_Machine set FPCount=" & Val(number & "") & " where MachID = @MachID "
                Case "biophoto"
                    cmdText = "update ZFM_Machine set FaceCount=" & Val(number & "") & " where MachID = @MachID "


            End Select
            If cmdText <> "" Then
                Dim cmd As New SqlCommand(cmdText, Conn)
                ' A Nothing MachID is sent as an empty string, so the update only changes rows
                ' whose MachID is empty.
                cmd.Parameters.AddWithValue("@MachID", If(MachID, ""))
                cmd.ExecuteNonQuery()
            End If
        Catch
        End Try
        Conn.Close()
    End Sub
#End Region


End Class
