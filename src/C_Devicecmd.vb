' Handles a device's reply to queued commands. The body after the first blank line is split into
' lines, and each line is parsed as an ID/Return/CMD triple and added as one row of an SQL VALUES
' list. One UPDATE then sets the finish time and return code on the matching ZFP_CommanManchine
' rows. A line containing INFO passes the rest of the text to UpdateInfo, which copies key=value
' pairs into the device's ZFM_Machine row, found by SN. The builders, CountAtLog, iLoop and tmp
' are instance state shared by these methods, so Devicecmd_Process resets them first and calls on
' one instance must not overlap. If the body mentions CLEAR_PHOTO, RebootMach queues a REBOOT
' command for MachID.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Public Class C_Devicecmd
    Private TmpNameSQL As String
    Private dr As DataRow
    ''' <summary>
    ''' SN and MachID are set by the caller before processing; SN selects the ZFM_Machine row and
    ''' MachID the reboot target.
    ''' </summary>
    Public SN As String
    Public MachID As String
    Public DeviceType As String
    Private sb As StringBuilder
    Private sbCmd_ID As StringBuilder
    Private sbMach As StringBuilder
    Private CountAtLog As Integer
    Private Main As Mainserver
    Private MemDB As C_DataBase
    ''' <summary>
    ''' Keeps the raw buffer so the error files can dump the whole input.
    ''' </summary>
    Dim temp As String
    ''' <summary>
    ''' Counts the lines read by Devprocess; UpdateInfo's error file also records it.
    ''' </summary>
    Dim iLoop As Integer = 0
    Dim IDCMD As String
    Dim ReturnValue As String
    Dim CMD_type As String
    ''' <summary>
    ''' Reused by saveDevice for the &amp;-separated fields and by UpdateInfo for the info lines.
    ''' </summary>
    Dim tmp() As String

    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB


    End Sub
    Public Sub Devicecmd_Process(ByVal sBuffer As String)
        temp = sBuffer
        Dim l As Integer
        Dim Str As String
        Try
            ' The search starts at index 1, so an empty buffer throws and is logged here. The body
            ' begins four characters after the CRLF CRLF pair.
            l = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            Str = sBuffer.Substring(l + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Device:IN:" + Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Return
        End Try
        ' Fresh builders with CountAtLog = 1 make the first row of this call carry no leading
        ' comma.
        sb = New StringBuilder()
        sbCmd_ID = New StringBuilder()
        CountAtLog = 1
        Devprocess(Str.Trim)

        ' If no line produced a row, the VALUES list would be empty and the SQL invalid, so the
        ' database is skipped.
        If sb.ToString.Length = 0 Then
            Exit Sub
        End If
        Dim conn As SqlConnection
        conn = New SqlConnection(MemDB.C_ConStr)
        conn.Open()
        Try
            ' The rows become a derived table em(Cmd_ID, CmdReturn, CMD_type). Only queued
            ' commands whose Cmd_ID appears in the reply are stamped.
            Dim sqlstr As String = " update ZFP_CommanManchine set ZFP_CommanManchine.cmdovertime=getdate() ,ZFP_CommanManchine.cmdreturn=b.cmdreturn FROM ZFP_CommanManchine inner join  (  select * from (values " + sb.ToString() + ")  as em (Cmd_ID,CmdReturn,CMD_type) ) as b on ZFP_CommanManchine.Cmd_ID = b.Cmd_ID "
            'Update by Cmd_ID
            Dim cmd As SqlCommand
            cmd = New SqlCommand(sqlstr, conn)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Device:Sql:" + Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        conn.Close()
        ' Only a match at a position above 0 triggers the reboot.
        If (Str.Trim().IndexOf("CLEAR_PHOTO") > 0 Or Str.Trim().IndexOf("CLEAR PHOTO") > 0) Then
            RebootMach(Str.Trim())
        End If
    End Sub
    'Reboot Machine when CLEAR_PHOTO successful.
    Public Sub RebootMach(ByVal Devstr As String)
        'Save Reboot Machine command from SN to sql.
        Try
            ' The insert selects from ZFM_Machine, so a row is queued only if that MachID exists.
            ' Val turns an empty MachID into 0.
            cmdsqlStr = "insert into [ZFP_CommanManchine]([MachID],[CmdContent],[CmdCommitTime],[User_id])  select MachID,'REBOOT',GETDATE(),0 from ZFM_Machine with(nolock) where machid = " & Val(MachID & "")
            Using conn As New SqlConnection(MemDB.C_ConStr)
                conn.Open()
                Dim cmd As New SqlCommand(cmdsqlStr, conn)
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Reboot:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    Public Sub Devprocess(ByVal sBuffer As String)
        iLoop = 0

        Try
            Dim str() As String = sBuffer.Split(vbLf)
            For Each line As String In str
                iLoop += 1
                ' More than 500 lines stops parsing and saves the whole input to a file. Rows
                ' gathered before that point are still applied by the caller.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN + "-->" + Format(Now, "dd-MMM-yyy HH:mm ") & " Device Loop Error ")
                    Dim ErrorfilePath As String
                    ErrorfilePath = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDeviceOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(ErrorfilePath, (temp + vbCrLf), System.Text.Encoding.UTF8)
                    Exit Sub
                End If
                If line.Trim() = "" Then
                    Continue For
                End If

                If line.Trim.Length <> 0 Then

                    saveDevice(line)

                End If
                ' The INFO line has already gone through saveDevice above. Everything after the
                ' first INFO in the whole buffer goes to UpdateInfo, and later lines are not
                ' parsed as commands.
                If (line.IndexOf("INFO") > 0) Then
                    Dim iStart As Integer = sBuffer.IndexOf("INFO")
                    If iStart > 0 Then
                        Dim Datainfo As String = sBuffer.Substring(iStart + 4)

                        UpdateInfo(Datainfo)
                        Return
                    End If
                End If
            Next
        Catch ex3 As Exception
            Dim ErrorfilePath As String
            ErrorfilePath = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDevprocess" & SN & ".txt"
            ' An "exit loop" thrown by UpdateInfo also lands here, so that failure writes a second
            ' error file.
            temp = ex3.Message & vbCrLf & ex3.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(ErrorfilePath, (temp + vbCrLf), System.Text.Encoding.UTF8)
        End Try
    End Sub
    ''' <summary>
    ''' Expects fields in the order ID, Return, CMD. Val keeps only a leading number, so
    ''' "ID=12&amp;Return=0&amp;CMD=DATA" yields the row (12,0,0).
    ''' </summary>
    Public Sub saveDevice(ByVal oplog As String)

        Try
            tmp = oplog.Split("&")
            If CountAtLog = 1 Then

                ' A line with fewer than three fields throws and is skipped. CountAtLog stays
                ' unchanged, so the next good row still knows whether it needs a comma.
                sb.AppendLine("(" & Val(tmp(0).Replace("ID=", "") & "") & "," & Val(tmp(1).Replace("Return=", "") & "") & "," & Val(tmp(2).Replace("CMD=", "") & "") & ")")

                sbCmd_ID.AppendLine("(" & Val(tmp(0).Replace("ID=", "") & "") & ")")
            Else
                sb.AppendLine("," & "(" & Val(tmp(0).Replace("ID=", "") & "") & "," & Val(tmp(1).Replace("Return=", "") & "") & "," & Val(tmp(2).Replace("CMD=", "") & "") & ")")

                sbCmd_ID.AppendLine("," & "(" & Val(tmp(0).Replace("ID=", "") & "") & ")")
            End If
            CountAtLog += 1
        Catch ex As Exception


            Main.WriteError_To_Listbox(SN + "-->Device:Save:" + Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & sb.ToString)
            Return

        End Try

    End Sub
    ''' <summary>
    ''' Needs exactly one ZFM_Machine row for SN; with none or several, nothing is written.
    ''' </summary>
    Public Sub UpdateInfo(ByVal Datainfo As String)
        Try


            tmp = Datainfo.Split(vbLf)
            Dim cn As SqlConnection
            cn = New SqlConnection(MemDB.C_ConStr)
            Dim dt As New DataTable

            Dim cmd1 As New SqlDataAdapter("select MachID,FWVersion,TransactionCount,FPCount,UserCount,MainTime,FlashSize,FreeFlashSize,Language,IPAddress,FaceCount,PvCount,MaxFingerCount,MaxFaceCount,MaxFvCount,MaxPvCount,FPVersion,DeviceName from ZFM_Machine Where SN=@SN", cn)
            cmd1.SelectCommand.Parameters.AddWithValue("@SN", SN & "")
            cmd1.Fill(dt)
            If dt.Rows.Count <> 1 Then
                Exit Sub
            End If

            For Each info As String In tmp
                Try
                    ' Each pair is used as column=value, so "~UserCount=25" sets UserCount to
                    ' "25". Text after a second "=" is dropped.
                    info = info.Replace("~", "")
                Catch ex As Exception

                End Try
                Dim infoUnit As String() = info.Split("=")
                Try
                    ' ZKFPVersion maps to the FPVersion column, and an empty value is replaced by
                    ' "10".
                    If infoUnit(0) & "" = "ZKFPVersion" Then
                        If infoUnit(1) <> "" Then
                            dt.Rows(0)("FPVersion") = (infoUnit(1)).Trim() & ""
                        Else
                            dt.Rows(0)("FPVersion") = "10"
                        End If

                    Else

                        ' A key that is not a selected column, or a line without "=", throws and
                        ' is ignored for that line only.
                        dt.Rows(0)(infoUnit(0)) = (infoUnit(1)).Trim() & ""
                    End If
                Catch ex As Exception


                End Try

            Next

            ' The builder derives the UPDATE from the select. Update then writes back only the
            ' changed row.
            Dim cbd1 As New SqlCommandBuilder(cmd1)
            cmd1.Update(dt)
        Catch ex5 As Exception

            Main.WriteError_To_Listbox(SN + "-->Info:Save:" + Format(Now, "dd-MMM-yyy HH:mm ") & ex5.Message & "|" & ex5.StackTrace)

            Dim ErrorfilePath As String
            ErrorfilePath = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & SN & ".txt"
            System.IO.File.AppendAllText(ErrorfilePath, (temp + vbCrLf + "---xxxxxxxxxx---:" & iLoop & vbCrLf & Datainfo & vbCrLf & Datainfo.Length), System.Text.Encoding.UTF8)
            ' The rethrow ends Devprocess's loop through its own catch.
            Throw New Exception("exit loop")
        End Try

    End Sub
End Class
