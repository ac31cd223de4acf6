Imports System.Text
Imports System.Data.SqlClient
''' <summary>
''' Turns one uploaded operation-log body into database rows. Operation and user records are
''' gathered as SQL VALUES text in the StringBuilder fields and written in bulk at the end of oplog.
''' Fingerprint, face and photo records are written as each line is read. The three HashSets are
''' never cleared, so they suppress duplicates across every oplog call made on the same object,
''' while the builders and counters are reset at the start of each call.
''' </summary>
Public Class C_oplog
    Dim TmpNameSQL As String
    Dim dr As DataRow
    ''' <summary>
    ''' SN appears only in error messages and error-file names. MachID is pasted unquoted into the
    ''' VALUES rows, so it must be numeric text for the batched SQL to parse.
    ''' </summary>
    Public SN, MachID As String
    ''' <summary>
    ''' chkNewFW and the fields TmpNameSQL and dr are not read by any method in this class.
    ''' </summary>
    Public chkNewFW As Boolean
    Dim sb As StringBuilder
    ''' <summary>
    ''' Starts at 1 and rises only when an operation row is appended. Value 1 means the builder is
    ''' still empty, so the next row gets no leading comma. The same number is written as the Opt_ID
    ''' column, which orders the final insert by arrival.
    ''' </summary>
    Dim CountAtLog As Integer
    ''' <summary>
    ''' Read only when Ck_Case is mimevo; True makes BIOPHOTO and USERPIC lines be skipped.
    ''' </summary>
    Public chkNotUploadPhoto As Boolean = False
    ''' <summary>
    ''' Rows of eleven values (PIN, code, card id, first name, last name, Pri, Passwd, Card, Grp,
    ''' TZ, MachID) for the ZFP_Person statements.
    ''' </summary>
    Dim sb_UserInfo As StringBuilder
    ''' <summary>
    ''' Rows of (PIN, MachID) for ZFP_Person_Machine.
    ''' </summary>
    Dim sb_UserInfo2 As StringBuilder

    ''' <summary>
    ''' Decides the leading comma for both user builders, but it rises only when a new
    ''' person-machine pair is appended, not when a person row is appended.
    ''' </summary>
    Dim CountUserInfo As Integer
    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    ''' <summary>
    ''' Holds the raw buffer of the current oplog call. Error handlers dump it to files, and some
    ''' prepend exception text to it, so later dumps in the same call include earlier errors.
    ''' </summary>
    Dim temp As String

    ''' <summary>
    ''' Count of lines seen by the current oplogprocess pass; used for the 500-line cap and written
    ''' into parse-error files.
    ''' </summary>
    Dim iLoop As Integer = 0

    ''' <summary>
    ''' Key is the formatted time, then "',", then Val of the type field. MachID is not part of the
    ''' key, and HashSet.Add returning False is what drops a repeat.
    ''' </summary>
    Dim chkHashTime As New HashSet(Of String)
    Dim chkHashPersonToMach As New HashSet(Of String)
    Dim chkHashPerson As New HashSet(Of String)
    ''' <summary>
    ''' Only stores the two references; every database call later reads MemDB.C_ConStr, so MemDB
    ''' must be set before oplog runs.
    ''' </summary>
    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
#Region "OPLog And Save to FP"
    ''' <summary>
    ''' Returns False only when the body cannot be cut out or the operation-log insert fails.
    ''' Failures in the person section are logged or swallowed and leave the result True.
    ''' </summary>
    Public Function oplog(ByVal sBuffer As String) As Boolean
        oplog = True
        temp = sBuffer
        Dim pos_p As Integer
        Dim sBuffer_p As String
        Try
            ' Searches from index 1 for the first blank line and takes the body after the four CR
            ' LF characters. For "abc" + CRLFCRLF + "BODY", pos_p is 3 and the body starts at
            ' index 7. If there is no blank line, pos_p is -1 and the body starts at index 3.
            pos_p = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            sBuffer_p = sBuffer.Substring(pos_p + 4)

        Catch ex As Exception
            oplog = False
            Main.WriteError_To_Listbox(SN & "-->Oplog:IN:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Function
        End Try
        ' Fresh builders and counters for every call; oplogprocess appends into them through the
        ' save handlers.
        sb = New StringBuilder()
        CountAtLog = 1
        sb_UserInfo = New StringBuilder
        sb_UserInfo2 = New StringBuilder
        CountUserInfo = 1
        oplogprocess(sBuffer_p)
        Dim TmpSQLAt As String
        If sb.ToString.Length <> 0 Then
            Try
                ' The VALUES text becomes derived table em with four columns. NOT EXISTS skips
                ' rows already stored with the same MachID, OPTime and OptypeID, and ORDER BY
                ' Opt_ID inserts in the order the lines arrived.
                TmpSQLAt = " insert into ZFP_OpLogManchine(MachID,OPTime,OptypeID) select MachID,OPTime,OptypeID " _
                                 & " from (  select * from (values  " & sb.ToString & ") as em (MachID,OPTime,OptypeID,Opt_ID) ) as b " _
                                 & " where not exists (select * from ZFP_OpLogManchine where ZFP_OpLogManchine.MachID=b.MachID" _
                                 & " and  ZFP_OpLogManchine.OPTime=b.OPTime  and  ZFP_OpLogManchine.OptypeID=b.OptypeID  ) " _
                                 & " order by  b.Opt_ID "
                'insert DB Attlog
                Dim conInsertAtt As New SqlConnection(MemDB.C_ConStr)
                ' A failure to open the connection is caught by the outer Catch; the Finally
                ' closes the connection even when the insert throws.
                conInsertAtt.Open()
                Dim cmdInsertAtt As New SqlCommand(TmpSQLAt, conInsertAtt)
                Try
                    cmdInsertAtt.ExecuteNonQuery()
                Finally
                    conInsertAtt.Close()
                End Try
            Catch ex As Exception
                oplog = False
                ' The full statement is logged so the rejected VALUES text can be inspected.
                Main.WriteError_To_Listbox(SN & "-->Optlog:Sql:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & ":" & TmpSQLAt)

            End Try
        End If
        'Save New User
        Try
            ' The whole person section runs only when at least one new USER PIN row was built. A
            ' failure to open the connection falls into the empty outer Catch and does not change
            ' the return value.
            If sb_UserInfo.ToString.Length <> 0 Then
                Dim con As New SqlConnection(MemDB.C_ConStr)
                con.Open()


                Try
                    ' Only the insert depends on Ck_TigerDB; the update and the machine link below
                    ' run either way.
                    If MemDB.Ck_TigerDB = False Then
                        '--------------------------------------------------------------------
                        If MemDB.SendLang = "T" Then
                            TmpSQLAt = " insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx ,group_,TZ)" _
                        & " select PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx ,group_,TZ " _
                        & " from (  select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b " _
                        & " where not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                        Else
                            TmpSQLAt = " insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameE,LnameE,privilege_,pass_Word,CardProx ,group_,TZ)" _
                     & " select PersonID,PersonCode,PersonCardID,FnameE,LnameE,privilege_,pass_Word,CardProx ,group_,TZ " _
                     & " from (  select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameE,LnameE,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b " _
                     & " where not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "

                        End If
                        ' Errors are only logged, so the update and the machine link still run on
                        ' the same open connection.
                        Dim myCommand0 As SqlCommand = New SqlCommand(TmpSQLAt, con)

                        myCommand0.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & TmpSQLAt)
                End Try
                Try
                    ' Joins on PersonCardID, which saveusinlog fills with the PIN formatted by
                    ' MemDB.formatpersonCode. With a format of "00000", PIN 12 matches
                    ' PersonCardID '00012'. Only privilege_, pass_Word and CardProx are copied.
                    TmpSQLAt = " update  ZFP_Person set ZFP_Person.privilege_=b.privilege_, ZFP_Person.pass_Word=b.pass_Word ,"
                    TmpSQLAt = TmpSQLAt & " ZFP_Person.CardProx =b.CardProx from ZFP_Person inner join"
                    TmpSQLAt = TmpSQLAt & " ( "
                    ' The derived-table column names are always FnameT/LnameT whatever SendLang
                    ' says; the update reads none of the name columns.
                    TmpSQLAt = TmpSQLAt & " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,LnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID)"
                    TmpSQLAt = TmpSQLAt & " ) as b on ZFP_Person.PersonCardID = b.PersonCardID  "
                    Dim myCommand0 As SqlCommand = New SqlCommand(TmpSQLAt, con)
                    myCommand0.ExecuteNonQuery()

                Catch ex As Exception
                    Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & TmpSQLAt)
                End Try
                ' sb_UserInfo2 rows carry Val(PIN) without formatting, so
                ' ZFP_Person_Machine.PersonCardID receives the plain number. NOT EXISTS skips
                ' pairs already stored.
                If sb_UserInfo2.ToString.Length <> 0 Then
                    Try
                        TmpSQLAt = " insert into ZFP_Person_Machine(PersonCardID,MachID)" _
 & " select PersonCardID,MachID " _
 & " from (  select * from (values  " & sb_UserInfo2.ToString & ") as em (PersonCardID,MachID) ) as b " _
 & " where not exists (select * from ZFP_Person_Machine where ZFP_Person_Machine.PersonCardID=b.PersonCardID " _
 & " and ZFP_Person_Machine.MachID=b.MachID )"
                        Dim myCommand1 As SqlCommand = New SqlCommand(TmpSQLAt, con)
                        myCommand1.ExecuteNonQuery()
                    Catch ex As Exception
                        Main.WriteError_To_Listbox("User:Sql Machine:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & TmpSQLAt)
                    End Try
                End If

                con.Close()
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Splits the body on LF and sends each non-blank line to a handler chosen by its tag. A CR
    ''' before each LF stays at the end of the line.
    ''' </summary>
    Private Sub oplogprocess(ByVal sBuffer As String)
        iLoop = 0
        Dim oplogs() As String
        Try
            oplogs = sBuffer.Split(vbLf)
            For Each onelog As String In oplogs
                iLoop += 1
                ' On the 501st line it logs, appends the whole raw buffer to a file under
                ' ErrorFile and stops. Rows already gathered are still written by oplog.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now(), "dd-MMM-yyy HH:mm ") & " Opt Loop Error ")
                    Dim Path As String
                    Path = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "ErrorOptOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(Path, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If
                If onelog.Trim = "" Then Continue For
                If Not (onelog.Trim.Length = 0) Then
                    ' The tags do not overlap: "USERPIC PIN" has no "USER PIN", and "FACE PIN" and
                    ' "BIOPHOTO PIN" have no "FP PIN", so the order of the tests does not change
                    ' the result.
                    If InStr(onelog, "USER PIN") > 0 Then
                        saveusinlog(onelog)
                    ElseIf InStr(onelog, "FP PIN") > 0 Then
                        ' In the Lorlera case, fingerprint and face lines are read but ignored.
                        If MemDB.Ck_Case = Type_Case.Lorlera Then

                        Else
                            saveenfplogNew(onelog)
                        End If
                    ElseIf InStr(onelog, "FACE PIN") > 0 Then
                        If MemDB.Ck_Case = Type_Case.Lorlera Then

                        Else
                            saveFacelog(onelog)
                        End If
                    ElseIf InStr(onelog, "BIOPHOTO PIN") > 0 Then
                        ' mimevo honours chkNotUploadPhoto, Lorlera ignores photos, and every
                        ' other case saves them.
                        If MemDB.Ck_Case = Type_Case.mimevo Then
                            If chkNotUploadPhoto = False Then
                                saveBioPhotolog(onelog)
                            End If
                        ElseIf MemDB.Ck_Case = Type_Case.Lorlera Then

                        Else
                            saveBioPhotolog(onelog)
                        End If
                    ElseIf InStr(onelog, "USERPIC PIN") > 0 Then
                        If MemDB.Ck_Case = Type_Case.mimevo Then
                            If chkNotUploadPhoto = False Then
                                saveUserpiclog(onelog)
                            End If
                        ElseIf MemDB.Ck_Case = Type_Case.Lorlera Then

                        Else
                            saveUserpiclog(onelog)
                        End If
                    Else
                        ' Any untagged line is treated as an operation record; saveoplog drops
                        ' lines it cannot parse without any message.
                        saveoplog(onelog)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Reached when a handler rethrows "exit loop" or an unguarded photo step throws. The
            ' remaining lines are skipped, and the exception text is prepended to temp before it
            ' is dumped.
            Dim pathOp As String
            pathOp = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(pathOp, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub
    ''' <summary>
    ''' Needs at least seven tab-separated fields. The first field minus its first six characters is
    ''' the operation type, and the third field is the time; the other fields are ignored. Any
    ''' missing tab makes Substring(0, -1) throw, and the empty Catch drops the line.
    ''' </summary>
    Private Sub saveoplog(ByVal oplog As String)
        Try
            Dim useles As String
            ' The search starts at index 1, so a tab at index 0 is not taken as the first
            ' separator.
            useles = oplog.Substring(0, oplog.IndexOf(vbTab, 1))
            ' A first field of "ABCDEF7" gives oplogid "7", and Val turns it into 7 for OptypeID;
            ' non-numeric text gives 0.
            Dim oplogid As String = useles.Substring(6)
            Dim stilloplog1 As String = oplog.Substring(oplog.IndexOf(vbTab, 1) + 1)
            Dim opnum1 As String = stilloplog1.Substring(0, stilloplog1.IndexOf(vbTab, 1))
            Dim stilloplog2 As String = stilloplog1.Substring(stilloplog1.IndexOf(vbTab, 1) + 1)
            Dim opnum2 As String = stilloplog2.Substring(0, stilloplog2.IndexOf(vbTab, 1))
            Dim stilloplog3 As String = stilloplog2.Substring(stilloplog2.IndexOf(vbTab, 1) + 1)
            Dim opnum3 As String = stilloplog3.Substring(0, stilloplog3.IndexOf(vbTab, 1))
            Dim stilloplog4 As String = stilloplog3.Substring(stilloplog3.IndexOf(vbTab, 1) + 1)
            Dim opnum4 As String = stilloplog4.Substring(0, stilloplog4.IndexOf(vbTab, 1))
            Dim stilloplog5 As String = stilloplog4.Substring(stilloplog4.IndexOf(vbTab, 1) + 1)
            Dim opnum5 As String = stilloplog5.Substring(0, stilloplog5.IndexOf(vbTab, 1))
            Dim oplognum As String = stilloplog5.Substring(stilloplog5.IndexOf(vbTab, 1) + 1)

            Dim OpUser As String = oplognum
            Dim sopuser As String = oplogid.TrimEnd()
            Dim chkNewUser As String = ""
            ' Parsed with cien and written back with the same culture as "yyyy-MM-dd HH:mm:ss".
            ' Text that does not parse throws, and the line is dropped.
            Dim doinOpUser As DateTime = DateTime.Parse(opnum2, cien)

            ' Only the first occurrence of a time and type pair in this object's lifetime is
            ' queued; repeats within or across uploads are skipped before they reach SQL.
            If chkHashTime.Add(doinOpUser.ToString("yyyy-MM-dd HH:mm:ss", cien) + "'," & Val(sopuser)) Then
                If CountAtLog = 1 Then
                    ' The row shape (MachID,'time',type,Opt_ID) matches the four columns declared
                    ' for em in oplog.
                    sb.AppendLine("(" & MachID & ",'" & doinOpUser.ToString("yyyy-MM-dd HH:mm:ss", cien) _
                                                                    & "'," & Val(sopuser) _
                                                                    & "," & CountAtLog & ")")
                Else
                    sb.AppendLine(",(" & MachID & ",'" & doinOpUser.ToString("yyyy-MM-dd HH:mm:ss", cien) _
                                                                   & "'," & Val(sopuser) _
                                                                   & "," & CountAtLog & ")")
                End If
                CountAtLog += 1
            End If
        Catch ex As Exception

        End Try
    End Sub
#Region "Save Function New Firmware Tigat"
    ''' <summary>
    ''' Accepts two tab layouts. The first is PIN, Name, Pri, Passwd, Card, Grp, TZ. If that parse
    ''' throws, it tries PIN, Name, Passwd, Card, Grp, TZ, Pri. A line that fails both is dumped to
    ''' an ErrorSaveusinlog file and skipped without stopping the loop.
    ''' </summary>
    Public Sub saveusinlog(ByVal usinlog As String)
        usinlog = If(usinlog Is Nothing, "", usinlog)
        Try
            If (usinlog.IndexOf("PIN", 0) > 0) Then
                Try
                    UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                    stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, (stillusin1.IndexOf(vbTab, 0)))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin2.Substring(0, (stillusin2.IndexOf(vbTab, 0)))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin3.Substring(0, (stillusin3.IndexOf(vbTab, 0)))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin4.Substring(0, (stillusin4.IndexOf(vbTab, 0)))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin5.Substring(0, (stillusin5.IndexOf(vbTab, 0)))
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    ' TZ is the first 19 characters of the seventh field. A shorter field throws
                    ' here and sends the line to the second layout.
                    usinnum6 = stillusin6.Substring(0, 19)
                Catch ex As Exception
                    UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                    stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, (stillusin1.IndexOf(vbTab, 0)))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin2.Substring(0, (stillusin2.IndexOf(vbTab, 0)))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin3.Substring(0, (stillusin3.IndexOf(vbTab, 0)))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin4.Substring(0, (stillusin4.IndexOf(vbTab, 0)))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    ' In the second layout, TZ is the first 19 characters of the sixth field, and
                    ' everything after its tab becomes the Pri value.
                    usinnum6 = stillusin5.Substring(0, 19)
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin6
                End Try

                Try
                    ' Strips the card wrapper, so "Card=[1234]" becomes "1234".
                    usinnum4 = usinnum4.Replace("Card=", "")
                    usinnum4 = usinnum4.Replace("[", "")
                    usinnum4 = usinnum4.Replace("]", "")
                Catch ex As Exception
                    usinnum4 = ""
                End Try

                ' Keyed on the numeric PIN, so "USER PIN=0012" and "USER PIN=12" count as one
                ' person. Later lines for a PIN already seen by this object add no person row,
                ' even if their details changed.
                If chkHashPerson.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & ")") Then
                    Try
                        ' Splits the name on spaces and keeps the first two tokens: "Name=Ann Lee
                        ' Roe" gives Ann and Lee. A one-word name throws on index 1, and the
                        ' fallback keeps the whole name with an empty last name.
                        Fname = usinnum1.Replace("Name=", "").Split(" ")(0)
                        Lname = usinnum1.Replace("Name=", "").Split(" ")(1)
                    Catch ex As Exception
                        Fname = usinnum1.Replace("Name=", "")
                        Lname = ""
                    End Try
                    Try
                        ' Apostrophes are removed from names, while the other text values below
                        ' have them doubled.
                        Fname = Fname.Replace("'", "")
                        Lname = Lname.Replace("'", "")
                    Catch ex As Exception
                        Fname = ""
                        Lname = ""
                    End Try

                    If CountUserInfo = 1 Then
                        ' PersonCode and PersonCardID both get the PIN formatted with
                        ' formatpersonCode. The eleven values match the em column lists in oplog.
                        sb_UserInfo.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) _
                                                & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "'" _
                                                & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "'" _
                                                & ",'" & Fname & "','" & Lname & "'" _
                                                & ",'" & usinnum2.Replace("Pri=", "").Replace("'", "''") & "'" _
                                                & ",'" & usinnum3.Replace("Passwd=", "").Replace("'", "''") & "'" _
                                                & ",'" & usinnum4.Replace("'", "''") & "'" _
                                                & ",'" & usinnum5.Replace("Grp=", "").Replace("'", "''") & "'" _
                                                & ",'" & usinnum6.Replace("TZ=", "").Replace("'", "''") & "'," & MachID & ")")

                    Else
                        sb_UserInfo.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) _
                                                & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "'" _
                                                & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "'" _
                                                & ",'" & Fname & "','" & Lname & "'" _
                                                & ",'" & usinnum2.Replace("Pri=", "").Replace("'", "''") & "'" _
                                                & ",'" & usinnum3.Replace("Passwd=", "").Replace("'", "''") & "'" _
                                                & ",'" & usinnum4.Replace("'", "''") & "'" _
                                                & ",'" & usinnum5.Replace("Grp=", "").Replace("'", "''") & "'" _
                                                & ",'" & usinnum6.Replace("TZ=", "").Replace("'", "''") & "'," & MachID & ")")
                    End If
                End If
                ' The pair key includes MachID, so the same person seen on another machine still
                ' gets a link row.
                If chkHashPersonToMach.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")") Then
                    If CountUserInfo = 1 Then
                        sb_UserInfo2.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) _
                            & "," & MachID & ")")
                    Else
                        sb_UserInfo2.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) _
                            & "," & MachID & ")")
                    End If
                    CountUserInfo += 1
                End If
            End If
        Catch ex As Exception
            Dim Path As String
            Path = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "ErrorSaveusinlog" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(Path, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try

    End Sub
    ''' <summary>
    ''' Parse results are kept in class fields and are overwritten by each line handled.
    ''' </summary>
    Dim UsInid As String, stillusin1 As String, usinnum1 As String, stillusin2 As String, usinnum2 As String, stillusin3 As String, usinnum3 As String, stillusin4 As String, usinnum4 As String
    Dim stillusin5 As String, usinnum5 As String, stillusin6 As String, usinnum6 As String

    Dim EnFPid As String, stillenfp1 As String, enfpnum1 As String, stillenfp2 As String, enfpnum2 As String, stillenfp3 As String, enfpnum3 As String, stillenfp4 As String, enfpnum4 As String

    ''' <summary>
    ''' Layout: PIN, FID, two ignored fields, then the template as the rest of the line. A parse
    ''' failure is logged, the buffer and the line are dumped, and "exit loop" is thrown to stop
    ''' oplogprocess.
    ''' </summary>
    Public Sub saveenfplogNew(ByVal enfplog As String)
        Try
            If enfplog.IndexOf("PIN", 0) > 0 Then
                EnFPid = enfplog.Substring(0, enfplog.IndexOf(vbTab, 0))
                stillenfp1 = enfplog.Substring(enfplog.IndexOf(vbTab, 0) + 1)
                enfpnum1 = stillenfp1.Substring(0, (stillenfp1.IndexOf(vbTab, 0)))
                stillenfp2 = stillenfp1.Substring(stillenfp1.IndexOf(vbTab, 0) + 1)
                enfpnum2 = stillenfp2.Substring(0, (stillenfp2.IndexOf(vbTab, 0)))
                stillenfp3 = stillenfp2.Substring(stillenfp2.IndexOf(vbTab, 0) + 1)
                enfpnum3 = stillenfp3.Substring(0, (stillenfp3.IndexOf(vbTab, 0)))
                stillenfp4 = stillenfp3.Substring(stillenfp3.IndexOf(vbTab, 0) + 1)
                enfpnum4 = stillenfp4
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim Path As String
            Path = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "ErrorEnfplog" & SN & ".txt"
            System.IO.File.AppendAllText(Path, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & enfplog & vbCrLf & enfplog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

        Try
            If enfplog.IndexOf("PIN", 0) > 0 Then

                Dim PIN_p As String = EnFPid.Replace("FP PIN=", "").Replace("'", "")
                Dim FID_p As String = enfpnum1.Replace("FID=", "").Replace("'", "")
                Dim TMP_p As String = enfpnum4.Replace("TMP=", "").Replace("'", "")
                ' With Option Strict off these numbers become strings. They bind by array
                ' position, not by name: @p3 to @p9 receive 0,1,0,1,10,0,0. So TemplateIndex=0,
                ' ValidFlag=1, IsDuress=0, BioType=1, MajorVer=10, MinorVer=0 and DataFormat=0.
                Dim ValidFlag_p As String = 0
                Dim IsDuress_p As String = 1
                Dim BioType_p As String = 0
                Dim MajorVer_p As String = 1
                Dim MinorVer_p As String = 10
                Dim Major1_p As String = 0
                Dim Major2_p As String = 0


                ' Nothing is written when the PIN or the template is empty.
                If PIN_p = "" Or TMP_p = "" Then Exit Sub

                ' Upsert keyed on PersonCardID, TemplateNo and MajorVer; an existing row gets only
                ' its Template replaced. PersonCardID here is the PIN as sent, not formatted.
                Dim TmpsqlFin As String = "IF EXISTS(select * from ZFP_BioTemplate where PersonCardID=@p0 and TemplateNo=@p1 and MajorVer=@p7 ) " &
                                          vbCrLf & " update ZFP_BioTemplate set Template=@p2 where PersonCardID=@p0 and TemplateNo=@p1 and MajorVer=@p7 " &
                                          vbCrLf & " else " &
                                          vbCrLf & " INSERT INTO ZFP_BioTemplate(PersonCardID,TemplateNo,Template,TemplateIndex,ValidFlag,IsDuress,BioType,MajorVer,MinorVer,DataFormat) values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)"
                Dim conInsertBio As New SqlConnection(MemDB.C_ConStr)
                conInsertBio.Open()
                Dim cmdInsertBio As New SqlCommand(TmpsqlFin, conInsertBio)
                Dim Values_p() As String = {PIN_p, FID_p, TMP_p, ValidFlag_p, IsDuress_p, BioType_p, MajorVer_p, MinorVer_p, Major1_p, Major2_p}
                For i As Integer = 0 To Values_p.Length - 1
                    cmdInsertBio.Parameters.AddWithValue("@p" & i, Values_p(i))
                Next
                Try
                    cmdInsertBio.ExecuteNonQuery()
                Finally
                    conInsertBio.Close()
                End Try
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Sql:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    Dim EnFaceid As String, stillface1 As String, facenum1 As String, stillface2 As String, facenum2 As String, stillface3 As String, facenum3 As String, stillface4 As String
    Dim facenum4 As String
    ''' <summary>
    ''' Layout: PIN, FID, SIZE, VALID, then the template as the rest of the line. Parse failures
    ''' stop the loop the same way as fingerprints.
    ''' </summary>
    Public Sub saveFacelog(ByVal facelog As String)
        Try
            If facelog.IndexOf("PIN", 0) > 0 Then
                EnFaceid = facelog.Substring(0, facelog.IndexOf(vbTab, 0))
                stillface1 = facelog.Substring(facelog.IndexOf(vbTab, 0) + 1)
                facenum1 = stillface1.Substring(0, (stillface1.IndexOf(vbTab, 0)))
                stillface2 = stillface1.Substring(stillface1.IndexOf(vbTab, 0) + 1)
                facenum2 = stillface2.Substring(0, (stillface2.IndexOf(vbTab, 0)))
                stillface3 = stillface2.Substring(stillface2.IndexOf(vbTab, 0) + 1)
                facenum3 = stillface3.Substring(0, (stillface3.IndexOf(vbTab, 0)))
                stillface4 = stillface3.Substring(stillface3.IndexOf(vbTab, 0) + 1)
                facenum4 = stillface4

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim Path As String
            Path = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"
            System.IO.File.AppendAllText(Path, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & facelog & vbCrLf & facelog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

        Try
            If facelog.IndexOf("PIN", 0) > 0 Then

                Dim PIN_p As String = EnFaceid.Replace("FACE PIN=", "").Replace("'", "")
                Dim FID_p As String = facenum1.Replace("FID=", "").Replace("'", "")
                Dim TMP_p As String = facenum4.Replace("TMP=", "").Replace("'", "")
                Dim SIZE_p As String = facenum2.Replace("SIZE=", "").Replace("'", "")
                Dim VALID_p As String = facenum3.Replace("VALID=", "").Replace("'", "")

                ' Upsert keyed on PersonCardID and FID; an existing row has Template, Size_ and
                ' Valid_ replaced.
                Dim TmpsqlFace As String = "IF EXISTS(select * from ZFP_PersonFace where PersonCardID=@p0 AND FID=@p1) " _
                                           & vbCrLf & " update ZFP_PersonFace set Template=@p2,Size_=@p3,Valid_=@p4 where PersonCardID=@p0 AND FID=@p1 " _
                                           & vbCrLf & "else  " _
                                           & vbCrLf & "  INSERT INTO ZFP_PersonFace(PersonCardID,FID,Template,Size_,Valid_) values(@p0,@p1,@p2,@p3,@p4)"
                Dim conInsertFace As New SqlConnection(MemDB.C_ConStr)
                conInsertFace.Open()
                Dim cmdInsertFace As New SqlCommand(TmpsqlFace, conInsertFace)
                ' Only SIZE goes through Val and is sent as a number (Val of non-numeric text is
                ' 0); the other values stay strings.
                Dim Values_p() As Object = {PIN_p, FID_p, TMP_p, Val(SIZE_p), VALID_p}
                For i As Integer = 0 To Values_p.Length - 1
                    cmdInsertFace.Parameters.AddWithValue("@p" & i, Values_p(i))
                Next
                Try
                    cmdInsertFace.ExecuteNonQuery()
                Finally
                    conInsertFace.Close()
                End Try

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Sql:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

        End Try
    End Sub
    Dim EnBioid As String, stillBio1 As String, bionum1 As String, stillbio2 As String, bionum2 As String, stillbio3 As String, bionum3 As String, stillbio4 As String
    Dim bionum4 As String, stillbio5 As String, bionum5 As String, stillbio6 As String, bionum6 As String, stillbio7 As String, bionum7 As String, stillbio8 As String
    Dim bionum8 As String, stillbio9 As String, bionum9 As String
    ''' <summary>
    ''' Layout: PIN, FileName, two ignored fields, then Base64 content as the rest of the line. The
    ''' file is written under pathPhoto\pers\biophoto.
    ''' </summary>
    Public Sub saveBioPhotolog(ByVal Biolog As String)
        Try
            If Biolog.IndexOf("PIN", 0) > 0 Then
                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, (stillBio1.IndexOf(vbTab, 0)))
                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, (stillbio2.IndexOf(vbTab, 0)))
                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                bionum3 = stillbio3.Substring(0, (stillbio3.IndexOf(vbTab, 0)))
                stillbio4 = stillbio3.Substring(stillbio3.IndexOf(vbTab, 0) + 1)
                bionum4 = stillbio4


            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim pathErr As String
            pathErr = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"
            System.IO.File.AppendAllText(pathErr, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

        Dim PIN_p As String = EnBioid.Replace("BIOPHOTO PIN=", "").Replace("'", "")
        Dim FileName_p As String = bionum1.Replace("FileName=", "").Replace("'", "")
        Dim Content_p As String = bionum4.Replace("Content=", "").Replace("'", "")
        Dim path As String = MemDB.pathPhoto & "\pers\biophoto\"
        Try
            Dim folder As String = path
            path &= FileName_p
            ' A name that resolves outside the folder, such as "..\x.jpg", is logged and skipped.
            ' Path errors thrown by GetFullPath land in the same Catch.
            If Not IsInsideFolder(folder, path) Then Throw New ArgumentException("FileName=" & FileName_p)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            Exit Sub
        End Try
        ' Not guarded: invalid Base64 here, or an image Bitmap cannot read, propagates to
        ' oplogprocess and ends the remaining lines.
        Dim bytes As Byte() = System.Convert.FromBase64String(Content_p)
        ' Payloads over 100000 bytes are re-encoded as a 720x1080 JPEG; smaller ones are saved as
        ' received.
        If bytes.Length > 100000 Then
            bytes = CreateBioPhotoNew(bytes, Content_p.Length)
        End If
        Try
            System.IO.File.WriteAllBytes(path, bytes)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' Only the fenratra case records the enrolment; the path update runs in every case once
        ' the file is written.
        If MemDB.Ck_Case = Type_Case.fenratra Then
            SaveLogEnroll(PIN_p, "biophoto")
        End If
        ' The stored path is built from the PIN, so it names the written file only when FileName
        ' is PIN.jpg.
        UpdateBioPhotoPath(PIN_p)
    End Sub
    ''' <summary>
    ''' Loads the bytes into a Bitmap and draws it at exactly 720x1080 without keeping the aspect
    ''' ratio (a 1000x1000 image comes out stretched to 720x1080). It then saves that as JPEG into a
    ''' new stream and returns the stream's bytes.
    ''' </summary>
    Function CreateBioPhotoNew(ByVal content As Byte(), ByVal length As Decimal) As Byte()
        Dim biophoto As Byte() = content
        Dim msPhoto As IO.Stream = New IO.MemoryStream(biophoto)
        Dim imageBioPhoto As New System.Drawing.Bitmap(msPhoto)
        Dim ms As System.IO.MemoryStream = New IO.MemoryStream()

        Dim newsize2 = New Bitmap(imageBioPhoto, 720, 1080)


        newsize2.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        biophoto = ms.ToArray()
        newsize2.Dispose()
        imageBioPhoto.Dispose()
        msPhoto.Close()
        msPhoto.Dispose()
        ms.Close()
        ms.Dispose()
        Return biophoto
    End Function
    Public Sub saveUserpiclog(ByVal Biolog As String)
        Try
            If Biolog.IndexOf("PIN", 0) > 0 Then
                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, (stillBio1.IndexOf(vbTab, 0)))
                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, (stillbio2.IndexOf(vbTab, 0)))
                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                bionum3 = stillbio3


            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim pathErr As String
            pathErr = Application.StartupPath & "\ErrorFile\" & Format(Now(), "dd-MMM-yyyy HH-mm-ss") & "ErrorUserPic" & SN & ".txt"
            System.IO.File.AppendAllText(pathErr, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

        Dim PIN_p As String = EnBioid.Replace("USERPIC PIN=", "").Replace("'", "")
        Dim FileName_p As String = bionum1.Replace("FileName=", "").Replace("'", "")
        Dim Content_p As String = bionum3.Replace("Content=", "").Replace("'", "")
        Dim path As String = MemDB.pathPhoto & "\pers\userpic\"
        Try
            Dim folder As String = path
            path &= FileName_p
            If Not IsInsideFolder(folder, path) Then Throw New ArgumentException("FileName=" & FileName_p)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            Exit Sub
        End Try
        Dim bytes As Byte() = System.Convert.FromBase64String(Content_p)
        If bytes.Length > 30000 Then
            bytes = CreateUserPicNew(bytes, Content_p.Length)
        End If

        Try
            System.IO.File.WriteAllBytes(path, bytes)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        If MemDB.Ck_Case = Type_Case.fenratra Then
            SaveLogEnroll(PIN_p, "userpic")
        End If
        UpdateUserPicPath(PIN_p)
    End Sub
    Private Function IsInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        Dim baseFull As String = System.IO.Path.GetFullPath(folder)
        If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fileFull As String = System.IO.Path.GetFullPath(filePath)
        Return fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Same as CreateBioPhotoNew but draws the image at exactly 320x420.
    ''' </summary>
    Function CreateUserPicNew(ByVal content As Byte(), ByVal length As Decimal) As Byte()
        Dim biophoto As Byte() = content
        Dim msPhoto As IO.Stream = New IO.MemoryStream(biophoto)
        Dim imageBioPhoto As New System.Drawing.Bitmap(msPhoto)
        Dim ms As System.IO.MemoryStream = New IO.MemoryStream()
        Dim newsize2 = New Bitmap(imageBioPhoto, 320, 420)


        newsize2.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        biophoto = ms.ToArray()
        newsize2.Dispose()
        imageBioPhoto.Dispose()
        msPhoto.Close()
        msPhoto.Dispose()
        ms.Close()
        ms.Dispose()
        Return biophoto
    End Function
#End Region
    ''' <summary>
    ''' Any failure, including a bad connection string, is swallowed, so the caller's path update
    ''' still runs.
    ''' </summary>
    Sub SaveLogEnroll(ByVal P As String, ByVal nname As String)
        Try
            Dim connect As New connExecute(MemDB.C_ConStr)
            connect.sqlStr = " INSERT INTO ZFP_EnrollBio(PersonCardID,MachID,Remark) VALUES(?,?,?)"
            connect.cmdConnection()
            connect.sqlParameter_Value("@p1", "NM", P)
            connect.sqlParameter_Value("@p2", "NM", MachID)
            connect.sqlParameter_Value("@p3", "NV", nname)

            connect.ExecuteNonQuery()

            connect.Close()
            connect = Nothing
        Catch ex As Exception

        End Try
    End Sub
    Sub UpdateBioPhotoPath(ByVal P As String)
        Try
            Dim connect As New connExecute(MemDB.C_ConStr)
            ' Matches either the raw PIN or its formatted form, because person rows from
            ' saveusinlog hold the formatted code. With a format of "00000", P "12" matches '12'
            ' or '00012'; a non-numeric P gives Val 0.
            connect.sqlStr = " update ZFP_Person set BioPhotoPath=?,CommitTimeBioPhoto=? where PersonCardID=? or PersonCardID=? "
            connect.cmdConnection()
            connect.sqlParameter_Value("@p1", "NV", "/pers/biophoto/" & P & ".jpg")
            connect.sqlParameter_Value("@p2", "D", Now)
            ' A null P is sent as an empty string, although the path text built above still uses P
            ' as it is.
            connect.sqlParameter_Value("@p3", "NV", If(P Is Nothing, "", P))
            connect.sqlParameter_Value("@p4", "NV", Format(Val(P), MemDB.formatpersonCode))

            connect.ExecuteNonQuery()

            connect.Close()
            connect = Nothing
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same matching as UpdateBioPhotoPath, for the UserPicPath and CommitTimeUserPic columns;
    ''' errors are swallowed.
    ''' </summary>
    Sub UpdateUserPicPath(ByVal P As String)
        Try
            Dim connect As New connExecute(MemDB.C_ConStr)
            connect.sqlStr = " update ZFP_Person set UserPicPath=?,CommitTimeUserPic=? where PersonCardID=? or PersonCardID=? "
            connect.cmdConnection()
            connect.sqlParameter_Value("@p1", "NV", "/pers/userpic/" & P & ".jpg")
            connect.sqlParameter_Value("@p2", "D", Now)
            connect.sqlParameter_Value("@p3", "NV", If(P Is Nothing, "", P))
            connect.sqlParameter_Value("@p4", "NV", Format(Val(P), MemDB.formatpersonCode))

            connect.ExecuteNonQuery()

            connect.Close()
            connect = Nothing
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
