' Parses user records and user photos that a device sends as text, and stores them in SQL Server
' and on disk. In each batch the body starts after the first blank line, and the body is split on
' line feeds. Per-line parsers fill shared fields, then either append SQL VALUES rows (C_userAcc)
' or write a photo file and update the person record (C_UserPicAcc). In C_userAcc, usinlog resets
' the row builders, runs usinlogprocess, and only after parsing finishes sends the collected rows
' to the database. A per-line failure throws "exit loop", which ends the rest of the batch but
' keeps what was already collected.
Imports System.Data.SqlClient
Imports System.Text
Public Class C_userAcc
    Dim TmpNameSQL As String
    Dim dr As DataRow
    Dim Dt As New DataTable
    ''' <summary>
    ''' Device serial that tags every log message and every error file name.
    ''' </summary>
    Public SN As String
    ''' <summary>
    ''' Written unquoted into each person VALUES row, each pair row and each pair key, so it must be
    ''' a numeric literal for the generated SQL to parse.
    ''' </summary>
    Public MachID As String
    Public chkNewFW As Boolean
    Dim sb_UserInfo As StringBuilder
    Dim sb_UserInfo2 As StringBuilder
    ''' <summary>
    ''' Stays 1 until the first person-to-machine pair is appended. Both builders test it to leave
    ''' the leading comma off their first row.
    ''' </summary>
    Dim CountAtLog As Integer
    ''' <summary>
    ''' Raw buffer of the current batch, copied into error files. usinlogprocess puts exception text
    ''' in front of it on failure.
    ''' </summary>
    Dim temp As String
    Public inbio As Boolean = False
    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
    ''' <summary>
    ''' Counts the lines of the current batch, blank ones included. It is capped at 500 and written
    ''' into error files to locate the failing line.
    ''' </summary>
    Dim iLoop As Integer = 0
    Dim UsInid As String
    ''' <summary>
    ''' Each stillusinN is the rest of the line after its Nth tab, and each usinnumN is field N;
    ''' field 0 goes to UsInid. saveusinlog overwrites them for every line.
    ''' </summary>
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

    Public Sub usinlog(ByVal sBuffer As String)
        temp = sBuffer
        Dim pos As Integer
        Dim rdata As String
        Try
            ' The search starts at index 1, and the body is taken four characters past the match
            ' to skip the CRLF CRLF pair. An exception here is logged, and nothing is parsed or
            ' written.
            pos = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            rdata = sBuffer.Substring(pos + 4)

        Catch ex As Exception
            Main.WriteError_To_Listbox(Me.SN & "-->User:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        ' The builders and CountAtLog are reset for each batch but the two HashSets are not. A
        ' pin, or a pin/machine pair, already sent in an earlier batch on this instance is
        ' therefore not written again.
        sb_UserInfo = New StringBuilder()
        sb_UserInfo2 = New StringBuilder()
        CountAtLog = 1
        usinlogprocess(rdata)
        Dim sqlI1 As String = ""
        ' Opened without a handler, so an open failure leaves this method with the exception. The
        ' three statements then run in order, each with its own catch, so one failing still lets
        ' the next one run.
        Dim Conn As New SqlConnection(MemDB.C_ConStr)
        Conn.Open()
        If sb_UserInfo.ToString.Length <> 0 Then
            Try
                ' New persons are inserted only when Ck_TigerDB is False. The update below runs
                ' either way.
                If MemDB.Ck_TigerDB = False Then
                    ' "T" fills the FnameT/LnameT columns and anything else fills FnameE/LnameE.
                    ' Both versions skip rows whose PersonID already exists and leave out the
                    ' eleventh column, MachID.
                    If MemDB.SendLang = "T" Then
                        sqlI1 = " insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx ,group_,TZ) " & _
                                           "select  PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx ,group_,TZ " & _
                                           " from ( " & _
                                           " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) " & _
                                           ") as b  where not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                    Else
                        sqlI1 = " insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameE,LnameE,privilege_,pass_Word,CardProx ,group_,TZ) " & _
                                       "select  PersonID,PersonCode,PersonCardID,FnameE,LnameE,privilege_,pass_Word,CardProx ,group_,TZ " & _
                                       " from ( " & _
                                       " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameE,LnameE,privilege_,pass_Word,CardProx, group_,TZ,MachID) " & _
                                       ") as b  where not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                    End If
                    Dim Cmd1 As New SqlCommand(sqlI1, Conn)
                    Cmd1.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & sqlI1)
            End Try
            Try
                ' Matches on PersonCardID and refreshes only privilege, password, card and group,
                ' so the names and TZ of existing people stay as they were. Rows inserted just
                ' above are matched too and get the same values.
                sqlI1 = " update  ZFP_Person " & _
                    "SET  ZFP_Person.privilege_=b.privilege_,ZFP_Person.pass_Word=b.pass_Word,ZFP_Person.CardProx=b.CardProx,ZFP_Person.group_=b.group_" & _
                    " from ZFP_Person " & _
                    "inner join ( " & _
                    " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) " & _
                    ") as b on ZFP_Person.PersonCardID = b.PersonCardID  "
                Dim Cmd2 As New SqlCommand(sqlI1, Conn)
                Cmd2.ExecuteNonQuery()

            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & sqlI1)
            End Try

        End If
        ' Each pair row holds Val of the pin, not the formatpersonCode form written to ZFP_Person.
        ' A pair is inserted only when that PersonCardID and MachID pair is absent.
        If sb_UserInfo2.ToString.Length <> 0 Then
            Try
                sqlI1 = " insert into ZFP_Person_Machine(PersonCardID,MachID)" & _
                                  " select PersonCardID,MachID " & _
                                  " from ( " & _
                                  " select * from (values  " & sb_UserInfo2.ToString & ") as em (PersonCardID,MachID) " & _
                                  ") as b  where not exists (select * from ZFP_Person_Machine where ZFP_Person_Machine.PersonCardID=b.PersonCardID  and ZFP_Person_Machine.MachID=b.MachID )"
                Dim Cmd3 As New SqlCommand(sqlI1, Conn)
                Cmd3.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Machine:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & sqlI1)
            End Try

        End If
        Conn.Close()
    End Sub

    Sub usinlogprocess(ByVal sBuffer As String)
        iLoop = 0
        Try
            ' Split on LF only, so a line can keep a trailing CR; saveusinlog strips it from the
            ' last field.
            Dim lines() As String = sBuffer.Split(vbLf)
            For Each line In lines
                iLoop += 1
                ' After 500 lines the raw batch is dumped to a timestamped file and the remaining
                ' lines are dropped. Rows gathered so far are still written by usinlog.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " User Loop Error ")
                    Dim FilePath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUserOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(FilePath, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit For
                End If
                If line.Trim = "" Then
                    Continue For
                End If
                saveusinlog(line)
            Next
        Catch ex As Exception
            ' Reached when saveusinlog throws "exit loop" or anything else fails. The rest of the
            ' batch is skipped, and the exception text is put in front of temp before the dump.
            Dim FilePath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorusinlogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(FilePath, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try

    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value fits inside a quoted SQL literal, and turns Nothing into an
    ''' empty string. Example: O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal s As String) As String
        Return If(s, "").Replace("'", "''")
    End Function

    Public Sub saveusinlog(ByVal usinlog As String)
        usinlog = If(usinlog, "")

        Try
            ' The match is case-sensitive and index 0 does not count, so a line needs text before
            ' "pin". Lines that fail this add nothing.
            Dim index As Integer = usinlog.IndexOf("pin", 0)
            If index > 0 Then
                Try
                    ' Eleven tab-separated fields carry privilege= in field 8. Other counts use
                    ' superauthorize= there and end at field 9. A parse failure goes to the outer
                    ' catch, so no field keeps the previous line's value.
                    If usinlog.Split(vbTab).Length = 11 Then
                        ' Each step peels off one field: IndexOf finds the next tab, the Substring
                        ' before it is the field, and the part after it is the remainder. If a tab
                        ' is missing, Substring gets length -1 and throws.
                        UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                        stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                        usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                        stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                        usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                        stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                        usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                        stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                        usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                        stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                        usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                        stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                        usinnum6 = stillusin6.Substring(0, stillusin6.IndexOf(vbTab, 0))
                        stillusin7 = stillusin6.Substring(stillusin6.IndexOf(vbTab, 0) + 1)
                        usinnum7 = stillusin7.Substring(0, stillusin7.IndexOf(vbTab, 0))
                        stillusin8 = stillusin7.Substring(stillusin7.IndexOf(vbTab, 0) + 1)
                        usinnum8 = stillusin8.Substring(0, stillusin8.IndexOf(vbTab, 0))
                        stillusin9 = stillusin8.Substring(stillusin8.IndexOf(vbTab, 0) + 1)
                        usinnum9 = stillusin9.Substring(0, stillusin9.IndexOf(vbTab, 0))
                        stillusin10 = stillusin9.Substring(stillusin9.IndexOf(vbTab, 0) + 1)
                        ' The last field runs to the end of the line, and splitting on CR drops
                        ' the carriage return left by the line-feed split.
                        usinnum10 = stillusin10.Split(vbCr)(0)
                    Else
                        ' Also used for 12 or more fields, where usinnum9 then holds everything
                        ' from field 9 on. Fewer than 10 fields make a Substring throw.
                        UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                        stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                        usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                        stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                        usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                        stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                        usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                        stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                        usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                        stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                        usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                        stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                        usinnum6 = stillusin6.Substring(0, stillusin6.IndexOf(vbTab, 0))
                        stillusin7 = stillusin6.Substring(stillusin6.IndexOf(vbTab, 0) + 1)
                        usinnum7 = stillusin7.Substring(0, stillusin7.IndexOf(vbTab, 0))
                        stillusin8 = stillusin7.Substring(stillusin7.IndexOf(vbTab, 0) + 1)
                        usinnum8 = stillusin8.Substring(0, stillusin8.IndexOf(vbTab, 0))
                        stillusin9 = stillusin8.Substring(stillusin8.IndexOf(vbTab, 0) + 1)
                        usinnum9 = stillusin9.Split(vbCr)(0)
                    End If

                Catch ex As Exception
                    ' Passes parse errors on to the outer catch unchanged.
                    Throw
                End Try

                Try
                    ' Strips the "cardno=" prefix and the brackets, so cardno=[1234] becomes 1234.
                    ' On error the card is left empty.
                    usinnum1 = usinnum1.Replace("cardno=", "")
                    usinnum1 = usinnum1.Replace("[", "")
                    usinnum1 = usinnum1.Replace("]", "")
                Catch
                    usinnum1 = ""
                End Try
                ' Val reads the leading number after "pin=": pin=007 gives 7 and a non-numeric pin
                ' gives 0. HashSet.Add returns False for a key already seen, so each pin produces
                ' one person row per instance.
                If chkHashPerson.Add("(" & Val(usinnum2.Replace("pin=", "")) & ")") = False Then
                Else
                    Try
                        ' Only the first two space-separated words are kept: "Ann Lee Ray" gives
                        ' Fname Ann and Lname Lee. A single word makes index 1 throw, and the
                        ' catch keeps the whole name as Fname with an empty Lname.
                        Fname = usinnum7.Replace("name=", "").Split(" ")(0)
                        Lname = usinnum7.Replace("name=", "").Split(" ")(1)
                    Catch ex As Exception
                        Fname = usinnum7.Replace("name=", "")
                        Lname = ""
                    End Try
                    Try
                        ' Apostrophes are removed rather than doubled; names do not go through
                        ' SqlText.
                        Fname = Fname.Replace("'", "")
                        Lname = Lname.Replace("'", "")
                    Catch
                        Fname = ""
                        Lname = ""
                    End Try

                    ' The field count picks the privilege format. 11 fields carry privilege=, and
                    ' 10 carry superauthorize= with 15 mapped to 14.
                    If usinlog.Split(vbTab).Length = 11 Then
                        usinnum8 = usinnum8.Replace("privilege=", "")
                    ElseIf usinlog.Split(vbTab).Length = 10 Then
                        usinnum8 = usinnum8.Replace("superauthorize=", "")
                        If usinnum8 = "15" Then
                            usinnum8 = 14
                        End If
                    Else
                        ' Any other count: the card is read as hexadecimal and stored in decimal,
                        ' so 1A2B becomes 6699. A card that is not valid hex is kept as read.
                        Dim xnot As String
                        xnot = Nothing
                        Try
                            xnot = usinnum1
                            xnot = Int32.Parse(xnot, Globalization.NumberStyles.HexNumber)
                        Catch
                            xnot = usinnum1
                        End Try
                        usinnum1 = xnot
                        usinnum8 = usinnum8.Replace("superauthorize=", "")
                    End If
                    ' Columns follow the VALUES alias order in usinlog: numeric pin, the pin
                    ' formatted twice for PersonCode and PersonCardID, names, privilege, password,
                    ' card, group, the fixed TZ, then MachID unquoted.
                    If CountAtLog = 1 Then
                        sb_UserInfo.AppendLine("(" & Val(usinnum2.Replace("pin=", "")) & ",'" & Format(Val(usinnum2.Replace("pin=", "")), MemDB.formatpersonCode) & "','" & Format(Val(usinnum2.Replace("pin=", "")), MemDB.formatpersonCode) & "','" & Fname & "','" & Lname & "','" & SqlText(usinnum8) & "','" & SqlText(usinnum3.Replace("password=", "")) & "','" & SqlText(usinnum1) & "','" & SqlText(usinnum4.Replace("group=", "")) & "','" & "0001000000000000" & "'," & MachID & ")")
                    Else
                        ' Later rows start with a comma, so the builder's text joins into one
                        ' VALUES list.
                        sb_UserInfo.AppendLine(",(" & Val(usinnum2.Replace("pin=", "")) & ",'" & Format(Val(usinnum2.Replace("pin=", "")), MemDB.formatpersonCode) & "','" & Format(Val(usinnum2.Replace("pin=", "")), MemDB.formatpersonCode) & "','" & Fname & "','" & Lname & "','" & SqlText(usinnum8) & "','" & SqlText(usinnum3.Replace("password=", "")) & "','" & SqlText(usinnum1) & "','" & SqlText(usinnum4.Replace("group=", "")) & "','" & "0001000000000000" & "'," & MachID & ")")
                    End If
                End If

                ' Pairs are deduplicated separately, so a known person seen on a new machine still
                ' gets a pair row.
                If chkHashPersonToMach.Add("(" & Val(usinnum2.Replace("pin=", "")) & "," & MachID & ")") = False Then
                Else
                    If CountAtLog = 1 Then
                        sb_UserInfo2.AppendLine("(" & Val(usinnum2.Replace("pin=", "")) & "," & MachID & ")")
                    Else
                        sb_UserInfo2.AppendLine(",(" & Val(usinnum2.Replace("pin=", "")) & "," & MachID & ")")
                    End If
                    ' Incremented only here, after a pair row, so the first-row test for both
                    ' builders depends on this branch.
                    CountAtLog += 1
                End If
            End If

        Catch ex As Exception
            ' Logs the error and dumps the batch, the loop count, this line and its length. It
            ' then throws "exit loop" so usinlogprocess stops the batch.
            Main.WriteError_To_Listbox(SN & "-->User:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim FilePath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUsinlog" & SN & ".txt"
            System.IO.File.AppendAllText(FilePath, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & usinlog & vbCrLf & usinlog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

    End Sub
    ''' <summary>
    ''' Both sets live as long as the instance and are never cleared in this class.
    ''' </summary>
    Dim chkHashPersonToMach As New HashSet(Of String)
    Dim chkHashPerson As New HashSet(Of String)
End Class
Public Class C_UserPicAcc
    Dim TmpNameSQL As String
    Dim dr As DataRow
    Public SN As String
    Public MachID As String
    Public chkNewFW As Boolean
    Dim sb As StringBuilder
    Dim CountAtLog As Integer
    Public chkNotUploadPhoto As Boolean = False

    Dim sb_UserInfo As StringBuilder
    Dim sb_UserInfo2 As StringBuilder
    Dim CountUserInfo As Integer

    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
    Dim temp As String
    Dim iLoop As Integer = 0
    '***************Photo User New FW ********************************************************************************
    Dim EnBioid As String
    ''' <summary>
    ''' Same peeling pattern: EnBioid is field 0, bionum1 is field 1, bionum2 is field 2, and
    ''' bionum3 is everything after the third tab.
    ''' </summary>
    Dim stillBio1 As String
    Dim bionum1 As String
    Dim stillbio2 As String
    Dim bionum2 As String
    Dim stillbio3 As String
    Dim bionum3 As String
    Dim stillbio4 As String
    Dim bionum4 As String
    Dim stillbio5 As String
    Dim bionum5 As String
    Dim stillbio6 As String
    Dim bionum6 As String
    Dim stillbio7 As String
    Dim bionum7 As String
    Dim stillbio8 As String
    Dim bionum8 As String
    Dim stillbio9 As String
    Dim bionum9 As String

    ''' <summary>
    ''' Returns False only when the header split throws. A failure while handling lines still
    ''' returns True.
    ''' </summary>
    Public Function Biolog(ByVal sBuffer As String) As Boolean
        Biolog = True
        temp = sBuffer
        Dim pos As Integer, rdata As String
        Try
            ' Same header rule as usinlog: the body starts four characters past the first CRLF
            ' CRLF found from index 1.
            pos = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            rdata = sBuffer.Substring(pos + 4)
        Catch ex As Exception
            Biolog = False
            Main.WriteError_To_Listbox(SN & "-->Oplog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Function
        End Try
        BioDataprocess(rdata)
    End Function
    Private Sub BioDataprocess(ByVal sBuffer As String)
        iLoop = 0
        Try
            Dim lines() As String = sBuffer.Split(vbLf)
            For Each line In lines
                iLoop += 1
                ' Same 500-line cap as the user parser; lines after it are ignored.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Opt Loop Error ")
                    Dim FilePath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorOptOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(FilePath, temp & vbCrLf, System.Text.Encoding.UTF8)

                    Exit For
                End If
                If line.Trim = "" Then

                    Continue For
                End If
                If line.Trim.Length = 0 Then
                    Continue For
                End If
                ' Only lines containing "userpic pin", in any case, are handled, and none are when
                ' Ck_Case is Lorlera.
                If InStr(line.ToLower, "userpic pin") > 0 Then
                    If MemDB.Ck_Case = Type_Case.Lorlera Then
                    Else
                        saveBioDatalog(line)

                    End If
                Else
                    Continue For
                End If
            Next
        Catch ex As Exception

            ' Also reached by the "exit loop" throw from saveBioDatalog and by invalid Base64 or
            ' image content, which ends the batch. Photos already written stay on disk.
            Dim FilePath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(FilePath, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try

    End Sub

    Public Sub saveBioDatalog(ByVal Biolog As String)
        Try
            ' Case-insensitive here. The "userpic pin" text guaranteed by the caller puts pin past
            ' index 0.
            If Biolog.ToLower.IndexOf("pin", 0) > 0 Then
                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, stillBio1.IndexOf(vbTab, 0))
                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, stillbio2.IndexOf(vbTab, 0))
                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                ' The content keeps any trailing CR. Convert.FromBase64String ignores white space,
                ' so decoding is unaffected.
                bionum3 = stillbio3
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim FilePath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUserPic" & SN & ".txt"
            System.IO.File.AppendAllText(FilePath, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try
        ' Prefixes and apostrophes are stripped, and the pin text is used as sent, without Val.
        Dim EnBioid2 As String = Me.EnBioid.Replace("userpic pin=", "").Replace("'", "")
        Dim bionum12 As String = bionum1.Replace("filename=", "").Replace("'", "")
        Dim bionum32 As String = bionum3.Replace("content=", "").Replace("'", "")
        Dim cont As Byte() = Nothing
        Dim Path2 As String = ""
        Try
            ' The file name is resolved against the full photo folder and rejected if it lands
            ' outside it. For example, ..\x.jpg resolves one level up, so it is logged and skipped
            ' without touching the database.
            Dim photoDir As String = System.IO.Path.GetFullPath(MemDB.pathPhoto & "\pers\userpic\")
            Path2 = System.IO.Path.GetFullPath(photoDir & bionum12)
            If Not Path2.StartsWith(photoDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("filename: " & bionum12)
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' Not inside a handler: invalid Base64 throws out to BioDataprocess, which ends the batch.
        cont = Convert.FromBase64String(bionum32)
        ' Images over 30000 bytes are re-encoded as 320 by 420 JPEG before saving; smaller ones
        ' are written byte for byte.
        If cont.Length > 30000 Then
            cont = CreateUserPicNew(cont, bionum32.Length)
        End If
        Try
            ' A failed write is logged, and the database path is not updated.
            System.IO.File.WriteAllBytes(Path2, cont)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' Enrollment is logged only for the fenratra case. After that, the person's picture path
        ' is updated.
        If MemDB.Ck_Case = Type_Case.fenratra Then
            SaveLogEnroll(EnBioid2, "userpic")
        End If
        UpdateUserPicPath(EnBioid2)
    End Sub
    ''' <summary>
    ''' Decodes any format System.Drawing can read and scales it to exactly 320 by 420, ignoring
    ''' aspect ratio. An undecodable image throws out through saveBioDatalog to the batch handler.
    ''' </summary>
    Function CreateUserPicNew(ByVal content As Byte(), ByVal length As Decimal) As Byte()
        Dim imageSource = content
        Dim str = New System.IO.MemoryStream(imageSource)
        Dim bitmap = New System.Drawing.Bitmap(str)
        Dim ms = New System.IO.MemoryStream()
        Dim newImage = New System.Drawing.Bitmap(bitmap, 320, 420)
        newImage.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        content = ms.ToArray()
        newImage.Dispose()
        bitmap.Dispose()
        str.Close()
        str.Dispose()
        ms.Close()
        ms.Dispose()


        Return content
    End Function

    ''' <summary>
    ''' Inserts one enrollment row. Failures are swallowed without logging.
    ''' </summary>
    Public Sub SaveLogEnroll(ByVal P As String, ByVal nname As String)
        Try
            Dim xExe As New connExecute(MemDB.C_ConStr)
            ' Values are added in the order of the ? markers: person, machine, remark.
            xExe.sqlStr = " insert into ZFP_EnrollBio(PersonCardID,MachID,Remark) values(?,?,?)"
            xExe.cmdConnection()
            xExe.sqlParameter_Value("@p1", "NM", P)
            xExe.sqlParameter_Value("@p2", "NM", MachID)
            xExe.sqlParameter_Value("@p3", "NV", nname)
            xExe.ExecuteNonQuery()
            xExe.Close()
            xExe = Nothing
        Catch ex As Exception

        End Try

    End Sub
    Sub UpdateUserPicPath(ByVal P As String)
        Try
            Dim xExe As New connExecute(MemDB.C_ConStr)
            ' The stored path is /pers/userpic/ plus the pin plus .jpg, whatever file name was
            ' written to disk.
            xExe.sqlStr = " update ZFP_Person set UserPicPath=?,CommitTimeUserPic=? where PersonCardID=? or PersonCardID=? "
            xExe.cmdConnection()
            xExe.sqlParameter_Value("@p1", "NV", "/pers/userpic/" & P & ".jpg")
            xExe.sqlParameter_Value("@p2", "D", Now)
            xExe.sqlParameter_Value("@p3", "NV", If(P, ""))
            ' Matches the card ID either as sent or formatted with formatpersonCode, so pin 7
            ' matches rows keyed "7" or keyed with the formatted code.
            xExe.sqlParameter_Value("@p4", "NV", Format(Val(P), MemDB.formatpersonCode))
            xExe.ExecuteNonQuery()
            xExe.Close()
            xExe = Nothing
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try


    End Sub

End Class
