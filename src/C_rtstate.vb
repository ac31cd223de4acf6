' Parses a buffer of tab-separated attendance log lines and inserts them into ZFP_TimeInOut with a
' single SQL statement. attlog_Process cuts away the header block, resets the row counter and
' StringBuilder, and calls attlogprocess. attlogprocess splits the body into lines and passes each
' one to saveattlog. saveattlog parses one line, maps its status code by MemDB.Ck_Case, skips keys
' already in checkList, and appends a VALUES tuple to sb. The three methods share sb, CountAtLog,
' iLoop and temp, so they must run in that order on one instance.
Option Explicit On
Option Infer Off
Imports System.Text
Imports System.Data.SqlClient
Imports System.Linq
Imports System.IO

Public Class C_rtstate
    ''' <summary>
    ''' SN only labels error messages and error file names. MachID is written unquoted into every
    ''' tuple, so saveattlog rejects every row unless it holds digits only.
    ''' </summary>
    Public SN As String
    Public MachID As String


    Private TmpNameSQL As String
    Private dr As DataRow

    Dim sb As StringBuilder
    Dim CountAtLog As Integer

    Private Main As Mainserver
    Private MemDB As C_DataBase

    ''' <summary>
    ''' Holds the whole raw buffer of the current call so that error files can include it.
    ''' </summary>
    Dim temp As String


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
    Private deviceid As String

    ''' <summary>
    ''' Dedup keys made of enrolment number and formatted time. Nothing here clears the list, so a
    ''' key seen in an earlier batch on this instance also keeps that record out of later batches.
    ''' </summary>
    Private checkList As New List(Of String)

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)


        Main = xMain
        MemDB = xMemDB
    End Sub
    Function attlog_Process(ByVal sBuffer As String) As Boolean
        Dim Flag_Success As Boolean = True
        temp = sBuffer
        Dim attlogIndex As Integer
        Dim attlog As String
        Try
            ' The body starts after the first blank line (CRLF CRLF), searched from index 1, and
            ' the +4 skips those four characters.
            attlogIndex = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            attlog = sBuffer.Substring(attlogIndex + 4)
        Catch ex As Exception
            Flag_Success = False
            Main.WriteError_To_Listbox("attlog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Return Flag_Success
        End Try
        ' CountAtLog numbers rows from 1 for ID_TimeInout. A fresh sb makes sure only this batch's
        ' tuples are sent.
        CountAtLog = 1
        sb = New StringBuilder
        attlogprocess(attlog)

        ' An empty sb means nothing parsed or every row was a repeat, and that still counts as
        ' success.
        If sb.ToString.Length = 0 Then Return Flag_Success


        'ZFP_TimeInOut contrains (PersonCardID !='') and (MachID !='') unique (PersonCardID,MachID,TimeInout)
        Dim SQLComm As String
        Try
            ' The derived table names the seven tuple columns in the order saveattlog writes them.
            ' NOT EXISTS drops rows already stored for the same person, machine and time. ORDER BY
            ' ID_TimeInout inserts rows in arrival order, and ID_TimeInout itself is not stored.
            SQLComm = "insert into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode)  select  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode from  ( select * from (values " & sb.ToString() & ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode )) as b where not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) order by b.ID_TimeInout"
            Using xSQLConn As New SqlClient.SqlConnection(MemDB.C_ConStr)
                xSQLConn.Open()
                Dim xSQLCmd As New SqlCommand(SQLComm, xSQLConn)
                xSQLCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Flag_Success = False
            Main.WriteError_To_Listbox("attlog:SQL:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & SQLComm)
        End Try



        Return Flag_Success


    End Function


    Public Sub attlogprocess(ByVal sBuffer As String)

        iLoop = 0
        Try
            ' Splitting on CR and LF separately leaves an empty piece inside every CRLF pair.
            ' Those pieces are skipped below but are still counted by iLoop.
            Dim rowss As String() = sBuffer.Split(New Char() {vbCr, vbLf})

            For Each sItem As String In rowss
                iLoop += 1
                ' The cap counts every split piece, empty ones included, so a CRLF-delimited body
                ' stops after about 250 records. Rows already appended stay in sb and are still
                ' inserted.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Time Log Loop Error ")
                    ' File.AppendAllText does not create folders, so ErrorFile must already exist
                    ' under the startup path.
                    Dim ErrPath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorTimeLogOverLoop" & SN & ".txt"
                    File.AppendAllText(ErrPath, temp & vbNewLine, System.Text.Encoding.UTF8)
                    Exit Sub
                End If

                If sItem.Trim() = "" Then
                    Continue For
                End If

                'UserID   Time      Status	VerifyType  Workcode
                '0)      224	2017-02-09 10:37	0	1	0	11	8061
                saveattlog(sItem)
            Next

        Catch ex As Exception
            ' This is also reached when saveattlog rethrows after a bad line, which ends the loop.
            ' Tuples already in sb are kept.
            Dim ErrPath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorattlogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace + vbCrLf + temp
            File.AppendAllText(ErrPath, temp & vbNewLine, System.Text.Encoding.UTF8)
        End Try


    End Sub

    Private Shared Function IsDigits(ByVal value As String) As Boolean
        ' The value is trimmed before the test, so Nothing or whitespace fails. Char.IsDigit also
        ' accepts non-ASCII Unicode digits.
        Return value IsNot Nothing AndAlso value.Trim().Length > 0 AndAlso value.Trim().All(AddressOf Char.IsDigit)
    End Function

    Public Sub saveattlog(ByVal attlog As String)
        Try
            ' Fields are tab-separated. IndexOf starts at 1, so each field must be at least one
            ' character long. A missing first, second or third tab gives Substring a length of -1,
            ' which throws to the outer catch. For the sample line below: EnrollNumber "224",
            ' atttime "2017-02-09 10:37", status "0", verifymode "1", workcode "0", and deviceid
            ' gets the rest.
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
            deviceid = ""
            Try
                verifymode = still3.Substring(0, still3.IndexOf(vbTab, 1))
                still4 = still3.Substring(still3.IndexOf(vbTab, 1) + 1)
                workcode = still4.Substring(0, still4.IndexOf(vbTab, 1))
                still5 = still4.Substring(still4.IndexOf(vbTab, 1) + 1)
                deviceid = still5
            Catch ex As Exception
                ' With fewer than five tabs, everything after status becomes verifymode, and
                ' workcode defaults to "0".
                verifymode = still3    ' 8000 offline ---vbtab
                workcode = "0"
                deviceid = "---"
            End Try

            Dim dDateTime As Date
            Dim CkDate As String

            ' HUMAN keeps the raw status. mimevo maps 0–3 to "01"–"04". Every other case maps 0 to
            ' "I" and 1 to "O". Any other value becomes "-".
            If MemDB.Ck_Case = Type_Case.HUMAN Then

            ElseIf MemDB.Ck_Case = Type_Case.mimevo Then
                Select Case status
                    Case "0"
                        status = "01"
                    Case "1"
                        status = "02"
                    Case "2"
                        status = "03"
                    Case "3"
                        status = "04"
                    Case Else
                        status = "-"
                End Select
            Else
                Select Case status
                    Case "1"
                        status = "O"
                    Case "0"
                        status = "I"
                    Case Else
                        status = "-"
                End Select
            End If
            dDateTime = Date.Parse(atttime, cien)
            ' Ck_Case values 13 and 18 keep seconds. The others truncate to the minute, so
            ' 10:37:45 becomes 10:37:00, and two punches in the same minute collapse into one.
            Select Case MemDB.Ck_Case
                Case 13, 18
                    CkDate = EnrollNumber & "-" & dDateTime.ToString("yyyy-MM-dd HH:mm:ss", cien)
                Case Else
                    CkDate = EnrollNumber & "-" & dDateTime.ToString("yyyy-MM-dd HH:mm:00", cien)
            End Select
            ' These three values go into SQL unquoted, so they must be digits. A failure here goes
            ' to the outer catch, which stops the whole batch.
            If Not IsDigits(EnrollNumber) OrElse Not IsDigits(MachID) OrElse Not IsDigits(verifymode) Then
                Throw New FormatException("invalid attlog field")
            End If
            ' status and workcode are placed inside quotes, so single quotes are doubled.
            status = status.Replace("'", "''")
            workcode = workcode.Replace("'", "''")
            ' The key leaves out MachID, so the same person and time from two machines in one
            ' batch keeps only the first tuple.
            If Not checkList.Contains(CkDate) Then
                checkList.Add(CkDate)

                ' The first row appended opens the VALUES list; every later row starts with a comma.
                If sb.Length = 0 Then
                    Select Case MemDB.Ck_Case
                        Case 13, 18
                            sb.AppendLine("(" + EnrollNumber + "," + MachID + ",'" + dDateTime.ToString("yyyy-MM-dd HH:mm:ss", cien) + "'," + CStr(CountAtLog) + ",'" + status + "'," + verifymode + ",'" + workcode.Trim + "')")
                        Case Else
                            sb.AppendLine("(" + EnrollNumber + "," + MachID + ",'" + dDateTime.ToString("yyyy-MM-dd HH:mm:00", cien) + "'," + CStr(CountAtLog) + ",'" + status + "'," + verifymode + ",'" + workcode.Trim + "')")
                    End Select
                Else
                    Select Case MemDB.Ck_Case
                        Case 13, 18
                            sb.AppendLine(",(" + EnrollNumber + "," + MachID + ",'" + dDateTime.ToString("yyyy-MM-dd HH:mm:ss", cien) + "'," + CStr(CountAtLog) + ",'" + status + "'," + verifymode + ",'" + workcode.Trim + "')")
                        Case Else
                            sb.AppendLine(",(" + EnrollNumber + "," + MachID + ",'" + dDateTime.ToString("yyyy-MM-dd HH:mm:00", cien) + "'," + CStr(CountAtLog) + ",'" + status + "'," + verifymode + ",'" + workcode.Trim + "')")
                    End Select
                End If
            End If

            ' The counter also advances for skipped repeats, so ID_TimeInout follows line position
            ' rather than tuple position.
            CountAtLog += 1
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->attlog:Savelog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim ErrPath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & SN & ".txt"
            File.AppendAllText(ErrPath, temp & vbCrLf & "---xxxxxxxxxx---:" & CStr(iLoop) & vbCrLf & attlog & vbCrLf & CStr(attlog.Length), System.Text.Encoding.UTF8)
            ' Rethrowing makes attlogprocess's catch end its loop, so a bad line drops itself and
            ' every line after it.
            Throw New Exception("exit loop")

        End Try


    End Sub

End Class
