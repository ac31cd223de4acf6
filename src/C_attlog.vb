' Turns a device buffer of attendance lines into one batched insert into ZFP_TimeInOut.
' attlog_Process removes the header, resets the row counter, SQL text builder and parameter list,
' and calls attlogprocess. attlogprocess feeds each line to saveattlog, which parses tab-separated
' fields and builds a dedup key from person and time. Each new key adds one VALUES row with
' numbered parameters. attlog_Process then sends all rows in one INSERT that skips records already
' in the table. checkList persists across calls on the same instance.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class C_attlog
    Private TmpNameSQL As String
    Private dr As DataRow


    ''' <summary>
    ''' MachID is written directly into every VALUES row as the machine column. SN and MachName only
    ''' go to logs, file names and notifications.
    ''' </summary>
    Public SN, MachID, MachName As String
    Private sb As StringBuilder
    ''' <summary>
    ''' sbParams holds the SqlParameters whose names appear in sb, so the two must stay in step.
    ''' Both are rebuilt on each attlog_Process call.
    ''' </summary>
    Private sbParams As List(Of SqlParameter)
    Private CountAtLog As Integer
    Private Main As Mainserver
    Private MemDB As C_DataBase
    Private temp As String
    Private iLoop As Integer = 0

    Private EnrollNumber As String
    Private still1 As String
    Private atttime As String
    Private still2 As String
    Private status As String
    Private still3 As String
    Private verifymode As String
    Private workcode As String
    Private still4 As String
    Private still5 As String
    Private still6 As String
    Private still7 As String
    Private still8 As String
    Private still9 As String
    Private reserved As String
    Private param6 As String
    Private param7 As String
    Private param8 As String
    Private Temperature As String

    ''' <summary>
    ''' checkList is never cleared, so a key seen in an earlier buffer on this instance is also
    ''' skipped in later buffers.
    ''' </summary>
    Private checkList As New List(Of String)

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    ''' <summary>
    ''' Returns False if the header cannot be split off or the batched insert fails. A buffer with
    ''' no usable lines writes nothing and returns True.
    ''' </summary>
    Public Function attlog_Process(ByVal sBuffer As String) As Boolean
        attlog_Process = True

        temp = sBuffer

        Dim x As Integer
        Dim sData As String
        Dim tmpCom As String

        Try
            x = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            sData = sBuffer.Substring(x + 4)
        Catch ex As Exception
            attlog_Process = False
            Main.WriteError_To_Listbox("attlog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Function
        End Try

        ' Row numbers start at 1. They name the parameters (@e1, @s1, ...) and fill ID_TimeInout.
        CountAtLog = 1
        sb = New StringBuilder()
        sbParams = New List(Of SqlParameter)

        ' Rows built before a failing line stay in sb, because the failure only ends the loop
        ' inside attlogprocess. They are still inserted below.
        attlogprocess(sData)


        If sb.ToString.Length <> 0 Then
            Try

                ' The VALUES list becomes a derived table. Rows whose person, time and machine
                ' already exist are filtered out. The rest are inserted in reading order using
                ' ID_TimeInout, which is not stored.
                tmpCom = "insert into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature) " & _
                         " select  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature from  " & _
                         " ( select * from (values " & sb.ToString & ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature )) as b " & _
                         " where not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) " & _
                         " order by b.ID_TimeInout"
                Using scon As New SqlConnection(MemDB.C_ConStr)
                    scon.Open()
                    Dim scom As New SqlCommand(tmpCom, scon)
                    scom.Parameters.AddRange(sbParams.ToArray())
                    scom.ExecuteNonQuery()
                End Using
            Catch ex As Exception

                attlog_Process = False
                Main.WriteError_To_Listbox("attlog:SQL:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & tmpCom)
            End Try
        End If

    End Function

    Public Sub attlogprocess(ByVal sBuffer As String)

        iLoop = 0
        Try
            Dim lines() As String = sBuffer.Split(vbLf)
            For Each line In lines

                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Time Log Loop Error ")
                    Dim filename = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorTimeLogOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If


                If line.Trim = "" Then Continue For
                ' Any non-blank line goes to saveattlog, and one that cannot be parsed makes it
                ' throw, which ends this loop.
                saveattlog(line)

            Next
        Catch ex As Exception
            Dim filename = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorattlogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub


    Public Sub saveattlog(ByVal attlog As String)


        Dim c As System.DateTime
        Dim d As System.DateTime

        Try
            ' Both branches read person, time and status, then up to seven optional fields. They
            ' differ only in Temperature. With exactly 11 fields, Temperature is the text up to
            ' the next tab; otherwise it is everything left after param7. Tab searches start at
            ' index 1, so a tab at the very start of a remainder is not treated as a separator.
            If attlog.Split(vbTab).Length = 11 Then
                EnrollNumber = attlog.Substring(0, attlog.IndexOf(vbTab, 1))
                still1 = attlog.Substring(attlog.IndexOf(vbTab, 1) + 1)
                atttime = still1.Substring(0, still1.IndexOf(vbTab, 1))
                still2 = still1.Substring(still1.IndexOf(vbTab, 1) + 1)
                status = still2.Substring(0, still2.IndexOf(vbTab, 1))
                still3 = still2.Substring(still2.IndexOf(vbTab, 1) + 1)
                verifymode = ""
                workcode = ""
                still4 = ""
                still5 = ""
                reserved = ""
                still6 = ""
                still7 = ""
                still8 = ""
                still9 = ""
                Temperature = ""
                ' A missing optional field stops parsing there. Fields read so far keep their
                ' values, and Temperature stays blank.
                Try
                    verifymode = still3.Substring(0, still3.IndexOf(vbTab, 1))
                    still4 = still3.Substring(still3.IndexOf(vbTab, 1) + 1)
                    workcode = still4.Substring(0, still4.IndexOf(vbTab, 1))
                    still5 = still4.Substring(still4.IndexOf(vbTab, 1) + 1)
                    reserved = still5.Substring(0, still5.IndexOf(vbTab, 1))
                    still6 = still5.Substring(still5.IndexOf(vbTab, 1) + 1)
                    param6 = still6.Substring(0, still6.IndexOf(vbTab, 1))
                    still7 = still6.Substring(still6.IndexOf(vbTab, 1) + 1)
                    param7 = still7.Substring(0, still7.IndexOf(vbTab, 1))
                    still8 = still7.Substring(still7.IndexOf(vbTab, 1) + 1)
                    Temperature = still8.Substring(0, still8.IndexOf(vbTab, 1))
                Catch ex As Exception
                    Temperature = ""
                End Try

            Else
                EnrollNumber = attlog.Substring(0, attlog.IndexOf(vbTab, 1))
                still1 = attlog.Substring(attlog.IndexOf(vbTab, 1) + 1)
                atttime = still1.Substring(0, still1.IndexOf(vbTab, 1))
                still2 = still1.Substring(still1.IndexOf(vbTab, 1) + 1)
                status = still2.Substring(0, still2.IndexOf(vbTab, 1))
                still3 = still2.Substring(still2.IndexOf(vbTab, 1) + 1)
                verifymode = ""
                workcode = ""
                still4 = ""
                still5 = ""
                reserved = ""
                still6 = ""
                still7 = ""
                still8 = ""
                still9 = ""
                Temperature = ""
                Try
                    verifymode = still3.Substring(0, still3.IndexOf(vbTab, 1))
                    still4 = still3.Substring(still3.IndexOf(vbTab, 1) + 1)
                    workcode = still4.Substring(0, still4.IndexOf(vbTab, 1))
                    still5 = still4.Substring(still4.IndexOf(vbTab, 1) + 1)
                    reserved = still5.Substring(0, still5.IndexOf(vbTab, 1))
                    still6 = still5.Substring(still5.IndexOf(vbTab, 1) + 1)
                    param6 = still6.Substring(0, still6.IndexOf(vbTab, 1))
                    still7 = still6.Substring(still6.IndexOf(vbTab, 1) + 1)
                    param7 = still7.Substring(0, still7.IndexOf(vbTab, 1))
                    still8 = still7.Substring(still7.IndexOf(vbTab, 1) + 1)
                    Temperature = still8
                Catch ex As Exception
                    Temperature = ""
                End Try
            End If

            ' A time that cannot be parsed with cien throws, and the line is then handled as a
            ' failed line.
            c = Date.Parse(atttime, cien)


            d = Date.Parse(atttime, cien)


            Dim iCheckCaseLog As String
            Dim iCheckCaseLogSend As String

            ' The key pairs the enroll number with the time. HUMAN, Prodigy or UseSecound keep
            ' seconds; other setups zero them. With seconds zeroed, 08:15:42 and 08:15:10 for the
            ' same person give one key, so only the first is kept.
            Select Case MemDB.Ck_Case

                Case Type_Case.HUMAN, Type_Case.Prodigy
                    iCheckCaseLog = EnrollNumber & "-" & c.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    iCheckCaseLogSend = c.ToString("yyyy-MM-dd HH:mm:ss", cien)

                Case Else

                    If MemDB.UseSecound Then
                        iCheckCaseLog = EnrollNumber & "-" & c.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        iCheckCaseLogSend = c.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    Else
                        iCheckCaseLog = EnrollNumber & "-" & c.ToString("yyyy-MM-dd HH:mm:00", cien)
                        iCheckCaseLogSend = c.ToString("yyyy-MM-dd HH:mm:00", cien)
                    End If

            End Select

            ' Only lines whose enroll number starts with a positive number become rows.
            If Val(EnrollNumber & "") > 0 Then
                If Not checkList.Contains(iCheckCaseLog) Then
                    checkList.Add(iCheckCaseLog)
                    Dim pEnroll As String = "@e" & CountAtLog
                    Dim pStatus As String = "@s" & CountAtLog
                    Dim pWork As String = "@w" & CountAtLog
                    Dim pTemp As String = "@t" & CountAtLog
                    ' Row 3 with MachID 7 and verify mode 1 is written as
                    ' (@e3,7,'<time>',3,@s3,1,@w3,@t3). Every row after the first is preceded by a
                    ' comma.
                    sbParams.Add(New SqlParameter(pEnroll, CDec(EnrollNumber)))
                    sbParams.Add(New SqlParameter(pStatus, status))
                    sbParams.Add(New SqlParameter(pWork, workcode.Trim))
                    sbParams.Add(New SqlParameter(pTemp, Temperature))
                    If sb.Length = 0 Then
                        sb.AppendLine("(" & pEnroll & "," & MachID & ",'" & iCheckCaseLogSend & "'," & CountAtLog & "," & pStatus & "," & Val(verifymode & "") & "," & pWork & "," & pTemp & ")")
                    Else
                        sb.AppendLine(",(" & pEnroll & "," & MachID & ",'" & iCheckCaseLogSend & "'," & CountAtLog & "," & pStatus & "," & Val(verifymode & "") & "," & pWork & "," & pTemp & ")")
                    End If
                End If

                ' The notification runs for every line with a positive enroll number, including
                ' ones skipped as duplicates.
                If MemDB.Ck_LineNotifyPlus Then
                    MemDB.Service_LineNotifyPlus.MapPerson_LineUID(EnrollNumber, c, MemDB, Main, MachName, "", SN, d)
                End If

                ' CountAtLog also advances for duplicates, so row numbers can have gaps, but
                ' parameter names never repeat within a buffer.
                CountAtLog += 1
            End If
        Catch ex As Exception
            ' The line is logged and saved with the raw buffer and loop count. The exception is
            ' then rethrown so that attlogprocess stops reading this buffer.
            Main.WriteError_To_Listbox(SN & "-->" & "attlog:Savelog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim filename = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & SN & ".txt"
            System.IO.File.AppendAllText(filename, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & attlog & vbCrLf & attlog.Length, System.Text.Encoding.UTF8)
            Throw New System.Exception("exit loop")
        End Try
    End Sub

End Class
