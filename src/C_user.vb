''' <summary>
''' Turns a text buffer of user records from a device into rows of ZFP_Person and
''' ZFP_Person_Machine. usinlog drops everything up to the first blank line and resets the builders,
''' then usinlogprocess splits the rest into lines and hands each non-blank one to saveusinlog.
''' saveusinlog cuts the tab-separated fields into the class fields and appends a VALUES tuple to
''' sb_UserInfo and to sb_UserInfo2. usinlog then wraps both lists in insert-if-missing and update
''' statements on one connection. SN, MachID and chkNewFW must be set before usinlog runs, and the
''' two hash sets persist across calls on the same instance.
''' </summary>
Public Class C_user
    Dim TmpNameSQL As String
    Dim dr As DataRow
    Dim Dt As New DataTable
    Public SN As String
    Public MachID As String
    ''' <summary>
    ''' When False, the card field is read as little-endian hex and stored as a decimal number; when
    ''' True it is stored as received, minus the prefix and brackets.
    ''' </summary>
    Public chkNewFW As Boolean
    Dim sb_UserInfo As System.Text.StringBuilder
    Dim sb_UserInfo2 As System.Text.StringBuilder
    ''' <summary>
    ''' Decides whether the next tuple in either builder gets a leading comma; both builders share
    ''' it, but only the machine list advances it.
    ''' </summary>
    Dim CountAtLog As Integer
    ''' <summary>
    ''' Raw buffer of the current call, copied into error files.
    ''' </summary>
    Dim temp As String
    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    ''' <summary>
    ''' Line counter for the current buffer, capped at 500 and written into error files.
    ''' </summary>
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

    ''' <summary>
    ''' Keys look like "(pin,MachID)" and "(pin)"; nothing shown clears them, so a pair or person
    ''' queued once is skipped on later calls.
    ''' </summary>
    Dim chkHashPersonToMach As New HashSet(Of String)
    Dim chkHashPerson As New HashSet(Of String)


    ''' <summary>
    ''' Main only receives error messages; MemDB supplies the connection string, the language and
    ''' database flags and the person code format.
    ''' </summary>
    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Sub usinlog(ByVal sBuffer As String)
        temp = sBuffer
        Dim index As Integer
        Dim stillus As String
        Try
            ' The search starts at index 1; with "ABC" & vbCrLf & vbCrLf & "USER…", index is 3 and
            ' the body starts at 7, past the two CRLF pairs.
            index = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            stillus = sBuffer.Substring(index + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->" & "User:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try     'find start : USER PIN=1	Name=Name1	Pri=0	Passwd=	Card=0	Grp=1	TZ=0000000000000000
        ' Fresh builders and CountAtLog = 1 on every call, so each call produces its own VALUES
        ' lists.
        sb_UserInfo = New System.Text.StringBuilder
        sb_UserInfo2 = New System.Text.StringBuilder
        CountAtLog = 1
        usinlogprocess(stillus)

        Dim TJ_SQL As String = ""
        ' All three statements share this connection; each has its own Try, so one failing
        ' statement does not stop the next.
        Dim Cn As New SqlClient.SqlConnection(MemDB.C_ConStr)
        Cn.Open()


        '--insert

        If sb_UserInfo.ToString.Length <> 0 Then
            Try
                ' The insert runs only when Ck_TigerDB is False; the update below runs either way.
                If MemDB.Ck_TigerDB = False Then
                    ' "T" puts the name into FnameT, anything else into FnameE; the derived table
                    ' always calls that column FnameT.
                    If MemDB.SendLang = "T" Then
                        TJ_SQL = " insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx ,group_,TZ) select  PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx ,group_,TZ  from ( "
                        ' The alias names ten columns in the order saveusinlog writes them; MachID
                        ' is the tenth and is not inserted, and rows whose PersonID already exists
                        ' are skipped.
                        TJ_SQL += " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b " & " where not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                    Else
                        TJ_SQL = " insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameE,privilege_,pass_Word,CardProx ,group_,TZ) select  PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx ,group_,TZ  from ( "
                        TJ_SQL += " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b " & " where not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                    End If


                    Dim CmmSQL As New SqlClient.SqlCommand(TJ_SQL, Cn)
                    CmmSQL.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & TJ_SQL)
            End Try

            '--update
            Try
                ' Matches on PersonCardID, which saveusinlog fills with the formatted PIN, and
                ' refreshes privilege, password and card for rows already present.
                TJ_SQL = " update  ZFP_Person SET  ZFP_Person.privilege_=b.privilege_, "
                TJ_SQL += " ZFP_Person.pass_Word=b.pass_Word ,"
                TJ_SQL += " ZFP_Person.CardProx =b.CardProx  "
                TJ_SQL += " from ZFP_Person inner join ( "
                TJ_SQL += " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b"
                TJ_SQL += " on ZFP_Person.PersonCardID = b.PersonCardID  "
                Dim CmmSQL As New SqlClient.SqlCommand(TJ_SQL, Cn)
                CmmSQL.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & TJ_SQL)
            End Try

        End If


        If sb_UserInfo2.ToString.Length <> 0 Then

            Try
                ' Each tuple is the numeric PIN and MachID; a pair already in ZFP_Person_Machine
                ' is not inserted again.
                TJ_SQL = " insert into ZFP_Person_Machine(PersonCardID,MachID) select PersonCardID,MachID  from ( "
                TJ_SQL += " select * from (values  " & sb_UserInfo2.ToString & ") as em (PersonCardID,MachID) ) as b "
                TJ_SQL += " where not exists (select * from ZFP_Person_Machine where ZFP_Person_Machine.PersonCardID=b.PersonCardID  and ZFP_Person_Machine.MachID=b.MachID )"

                Dim CmmSQL As New SqlClient.SqlCommand(TJ_SQL, Cn)
                CmmSQL.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Machine:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & TJ_SQL)
            End Try
        End If

        Cn.Close()
    End Sub
    ''' <summary>
    ''' Splitting on LF alone leaves a CR at each line end; Trim hides it for the blank test, but
    ''' saveusinlog receives it.
    ''' </summary>
    Sub usinlogprocess(ByVal sBuffer As String)
        iLoop = 0
        Try
            For Each line In sBuffer.Split(vbLf)
                iLoop += 1
                ' Beyond 500 lines the raw buffer goes to a timestamped file named with SN; tuples
                ' built so far are still written by usinlog.
                If iLoop > 500 Then

                    Main.WriteError_To_Listbox(SN + "-->" + Format(Now, "dd-MMM-yyy HH:mm ") + " User Loop Error ")

                    Dim fileName As String = System.Windows.Forms.Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUserOverLoop" + SN + ".txt"
                    System.IO.File.AppendAllText(fileName, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If
                If line.Trim = "" Then
                Else
                    saveusinlog(line)
                End If
            Next
        Catch ex As Exception
            ' Also reached when saveusinlog rethrows, so parsing stops at the failing line while
            ' earlier tuples are kept.
            Dim fileName As String = System.Windows.Forms.Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorusinlogprocess" + SN + ".txt"
            temp = ex.Message + vbCrLf + ex.StackTrace + vbCrLf + temp
            System.IO.File.AppendAllText(fileName, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub


    Sub saveusinlog(ByVal usinlog As String)
        ' Concatenation turns Nothing into an empty string, so IndexOf below does not see a null.
        usinlog = usinlog & ""

        Try
            ' The match must be past index 0; in "USER PIN=1" it is at 5, and lines without it are
            ' ignored.
            If usinlog.IndexOf("PIN", 0) > 0 Then

                Try
                    ' Expected order is PIN, Name, Pri, Passwd, Card, Grp, TZ; for the sample
                    ' above, usinnum5 is "Grp=1" and usinnum6 is "TZ=0000000000000000".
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
                    ' "TZ=" plus sixteen digits is 19 characters, so the fixed length also leaves
                    ' out the trailing CR.
                    usinnum6 = stillusin6.Substring(0, 19)
                Catch ex As Exception
                    ' Reached when a tab is missing and IndexOf returns -1; this layout reads PIN,
                    ' Name, Passwd, Card, Grp, TZ, then takes the rest after TZ as the privilege.
                    UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                    stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))

                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin5.Substring(0, 19)

                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin6
                End Try
                Try
                    usinnum4 = usinnum4.Replace("Card=", "") : usinnum4 = usinnum4.Replace("[", "") : usinnum4 = usinnum4.Replace("]", "")
                    If chkNewFW = False Then
                        If Trim(usinnum4 & "") <> "" Then
                            Try
                                ' Reverses byte order before conversion: "0A0B0C0D" becomes
                                ' "0D0C0B0A", which is 218893066.
                                usinnum4 = usinnum4.Substring(6, 2) & usinnum4.Substring(4, 2) & usinnum4.Substring(2, 2) & usinnum4.Substring(0, 2)
                                usinnum4 = Convert.ToInt64(usinnum4, 16)
                                If Val(usinnum4 & "") = 0 Then usinnum4 = ""
                            Catch ex As Exception
                                ' Six-digit fallback: "0A0B0C" becomes "0C0B0A", which is 789258;
                                ' shorter input such as "0" fails both and the outer Catch blanks
                                ' it.
                                usinnum4 = usinnum4.Substring(4, 2) & usinnum4.Substring(2, 2) & usinnum4.Substring(0, 2)
                                usinnum4 = Convert.ToInt64(usinnum4, 16)
                                If Val(usinnum4 & "") = 0 Then usinnum4 = ""
                            End Try
                        End If
                    Else
                        usinnum4 = usinnum4
                    End If


                Catch ex As Exception
                    usinnum4 = ""
                End Try


                ' Val of "1" gives 1 and the key "(1)"; the tuple holds the PIN, the PIN formatted
                ' twice as code and card id, then the quoted fields and MachID unquoted.
                If chkHashPerson.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & ")") = True Then
                    If CountAtLog = 1 Then
                        sb_UserInfo.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" & SqlText(usinnum1.Replace("Name=", "")) & "','" & SqlText(usinnum2.Replace("Pri=", "")) & "','" & SqlText(usinnum3.Replace("Passwd=", "")) & "','" & SqlText(usinnum4) & "','" & SqlText(usinnum5.Replace("Grp=", "")) & "','" & SqlText(usinnum6.Replace("TZ=", "")) & "'," & MachID & ")")
                    Else
                        sb_UserInfo.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" & SqlText(usinnum1.Replace("Name=", "")) & "','" & SqlText(usinnum2.Replace("Pri=", "")) & "','" & SqlText(usinnum3.Replace("Passwd=", "")) & "','" & SqlText(usinnum4) & "','" & SqlText(usinnum5.Replace("Grp=", "")) & "','" & SqlText(usinnum6.Replace("TZ=", "")) & "'," & MachID & ")")
                    End If
                End If


                ' Keyed by PIN and MachID, so the same person on another machine still gets a row
                ' here.
                If chkHashPersonToMach.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")") = True Then

                    If CountAtLog = 1 Then
                        sb_UserInfo2.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")")
                    Else
                        sb_UserInfo2.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")")
                    End If
                    CountAtLog += 1
                End If

            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->" + "User:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim fileName As String = System.Windows.Forms.Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUsinlog" + SN + ".txt"
            System.IO.File.AppendAllText(fileName, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & usinlog & vbCrLf & usinlog.Length, System.Text.Encoding.UTF8)
            Throw New System.Exception("exit loop")
        End Try

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value fits in a quoted SQL literal, turning O'Neil into
    ''' O''Neil; Nothing comes back unchanged and concatenates as empty.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

End Class
