' Receives a raw device buffer, skips everything up to the first blank line, and stores each
' biometric template line from the body in the ZFP_BioTemplate table. Tmp10log strips the header,
' Tmp10process walks the body line by line, and saveenfplogNew parses one tab-separated line and
' runs an insert-or-update against SQL Server. The raw buffer is kept in temp so that any failure
' can dump it to a file under ErrorFile. A parse failure stops the rest of the buffer, while an
' SQL failure only logs and moves on.
Imports System.Data.SqlClient
Public Class C_templatev10
    Dim TmpNameSQL As String
    Dim dr As DataRow
    Public SN As String
    Public MachID As String
    Public chkNewFW As Boolean
    Dim sb As Text.StringBuilder
    Dim CountAtLog As Integer
    Dim sb_UserInfo As Text.StringBuilder
    Dim sb_UserInfo2 As Text.StringBuilder
    Dim CountUserInfo As Integer
    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    ''' <summary>
    ''' Main receives error messages for its listbox; MemDB supplies the case setting checked per
    ''' line and the connection string.
    ''' </summary>
    Public Sub New(xMain As Mainserver, xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Dim temp As String
    ''' <summary>
    ''' Returns False only when the header cannot be split off; failures in individual lines do not
    ''' change the result.
    ''' </summary>
    Public Function Tmp10log(ByVal sBuffer As String) As Boolean
        Dim bresult As Boolean = True
        temp = sBuffer

        Dim findok As Integer
        Dim startinfo As String
        Try
            ' When no blank line exists, IndexOf returns -1 and the body starts at index 3; a
            ' buffer shorter than 3 characters then throws here. For "HDR\r\n\r\nbody" findok is 3
            ' and startinfo is "body".
            findok = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            startinfo = sBuffer.Substring(findok + 4)
        Catch inEx As Exception
            bresult = False
            Main.WriteError_To_Listbox(SN & "-->Oplog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & inEx.Message & "|" & inEx.StackTrace)
            Return bresult
        End Try

        Tmp10process(startinfo)
        Return bresult
    End Function
    Dim iLoop As Integer = 0
    Dim chkHashTime As New HashSet(Of String)
    Dim chkHashPersonToMach As New HashSet(Of String)
    Dim chkHashPerson As New HashSet(Of String)
    Private Sub Tmp10process(ByVal sBuffer As String)
        ' iLoop is reset for each buffer, and saveenfplogNew reads it when it writes its error
        ' dump.
        iLoop = 0
        Try
            ' Splits on LF only, so each line keeps its trailing CR; Trim removes it for the blank
            ' check.
            Dim chk As String() = sBuffer.Split(ControlChars.Lf)
            Dim txt As String
            For Each txt In chk
                iLoop += 1
                ' At most 500 lines are handled; the 501st stops processing and writes the whole
                ' raw buffer to a timestamped file.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Opt Loop Error ")
                    Dim filename As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorOptOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Return
                End If
                If txt.Trim = "" Then
                    GoTo contfor
                End If
                If txt.Trim.Length = 0 Then
                    GoTo contfor
                End If

                If InStr(txt, "templatev10") > 0 Then
                    ' When MemDB.Ck_Case is Lorlera, matching lines are skipped.
                    If MemDB.Ck_Case = Type_Case.Lorlera Then

                    Else
                        saveenfplogNew(txt)

                    End If

                End If

contfor:
            Next

        Catch ex As Exception
            ' Also reached when saveenfplogNew rethrows after a parse error. The message and stack
            ' trace are prepended to temp before the dump.
            Dim filename As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try

    End Sub


    ''' <summary>
    ''' Each stillenfpN holds the text after the Nth tab, and each enfpnumN holds the field between
    ''' the Nth and (N+1)th tab.
    ''' </summary>
    Private EnFPid As String
    Private stillenfp1 As String
    Private enfpnum1 As String
    Private stillenfp2 As String
    Private enfpnum2 As String
    Private stillenfp3 As String
    Private enfpnum3 As String
    Private stillenfp4 As String
    Private enfpnum4 As String
    Private stillenfp5 As String
    Private enfpnum5 As String


    Public Sub saveenfplogNew(ByVal enfplog As String)

        Try
            ' Lines without "pin" after position 0 are ignored by both blocks.
            If enfplog.IndexOf("pin", 0) > 0 Then
                ' For example, "templatev10
                ' size=512\tuid=3\tpin=1001\tfingerid=6\tx\ttemplate=ABC\t" gives EnFPid
                ' "templatev10 size=512", enfpnum2 "pin=1001" and enfpnum5 "template=ABC". Fewer
                ' than six tabs makes Substring(0, -1) throw.
                EnFPid = enfplog.Substring(0, enfplog.IndexOf(vbTab, 0))

                stillenfp1 = enfplog.Substring(enfplog.IndexOf(vbTab, 0) + 1)
                enfpnum1 = stillenfp1.Substring(0, stillenfp1.IndexOf(vbTab, 0))


                stillenfp2 = stillenfp1.Substring(stillenfp1.IndexOf(vbTab, 0) + 1)
                enfpnum2 = stillenfp2.Substring(0, stillenfp2.IndexOf(vbTab, 0))

                stillenfp3 = stillenfp2.Substring(stillenfp2.IndexOf(vbTab, 0) + 1)
                enfpnum3 = stillenfp3.Substring(0, stillenfp3.IndexOf(vbTab, 0))

                stillenfp4 = stillenfp3.Substring(stillenfp3.IndexOf(vbTab, 0) + 1)
                enfpnum4 = stillenfp4.Substring(0, stillenfp4.IndexOf(vbTab, 0))

                stillenfp5 = stillenfp4.Substring(stillenfp4.IndexOf(vbTab, 0) + 1)
                enfpnum5 = stillenfp5.Substring(0, stillenfp5.IndexOf(vbTab, 0))
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim filename As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorEnfplog" & SN & ".txt"
            System.IO.File.AppendAllText(filename, temp & vbCrLf & "---xxxxxxxxxx---" & ":" & iLoop & vbCrLf & enfplog & vbCrLf & enfplog.Length, System.Text.Encoding.UTF8)
            ' Raises the error into Tmp10process's catch, so no further lines of this buffer are
            ' processed.
            Throw New Exception("exit loop")
        End Try
        Try
            If enfplog.IndexOf("pin", 0) > 0 Then

                ' Strips the key prefix and single quotes, so "pin='1001'" becomes "1001". If the
                ' prefix is spelled differently, the field text is kept whole.
                Dim strEnFPid As String = EnFPid.Replace("templatev10 size=", "").Replace("'", "")
                Dim strenfpuid As String = enfpnum1.Replace("uid=", "").Replace("'", "")
                Dim strpin As String = enfpnum2.Replace("pin=", "").Replace("'", "")
                Dim strenfpfingerid As String = enfpnum3.Replace("fingerid=", "").Replace("'", "")
                Dim strfinger As String = enfpnum5.Replace("template=", "").Replace("'", "")


                ' These constants are converted to strings, such as "0" and "10", and sent as
                ' string parameters.
                Dim strTemplateDataID As String = 0
                Dim strValidFlag As String = 1
                Dim intDuressFinger As String = 0
                Dim intBioTypepalm As String = 1
                Dim strMajorVer As String = 10
                Dim strMinorVer As String = 0
                Dim strDataFormat As String = 0


                ' Nothing is saved when the person number or the template is empty.
                If strpin = "" Or strfinger = "" Then
                    Exit Sub
                End If
                ' The upsert is keyed on PersonCardID, TemplateNo and MajorVer, where MajorVer is
                ' always "10". An existing row only gets its Template replaced, and a new row
                ' receives the constant columns.
                Dim strsql As String = "IF EXISTS(select * from ZFP_BioTemplate where PersonCardID=@PersonCardID AND TemplateNo=@TemplateNo and MajorVer=@MajorVer ) " & vbCrLf & _
                                        " update ZFP_BioTemplate set Template=@Template where PersonCardID=@PersonCardID AND TemplateNo=@TemplateNo and MajorVer=@MajorVer " & vbCrLf & _
                                        "else  " & vbCrLf & _
                                        " insert into ZFP_BioTemplate(PersonCardID,TemplateNo,Template,TemplateIndex,ValidFlag,IsDuress,BioType,MajorVer,MinorVer,DataFormat) values(@PersonCardID,@TemplateNo,@Template,@TemplateIndex,@ValidFlag,@IsDuress,@BioType,@MajorVer,@MinorVer,@DataFormat)"

                ' Each saved line opens its own connection, and the Finally below closes it even
                ' when the statement fails.
                Dim connection As New SqlConnection(MemDB.C_ConStr)
                connection.Open()
                Dim cmdsaveF As New SqlCommand(strsql, connection)
                cmdsaveF.Parameters.AddWithValue("@PersonCardID", strpin)
                cmdsaveF.Parameters.AddWithValue("@TemplateNo", strenfpfingerid)
                cmdsaveF.Parameters.AddWithValue("@Template", strfinger)
                cmdsaveF.Parameters.AddWithValue("@TemplateIndex", strTemplateDataID)
                cmdsaveF.Parameters.AddWithValue("@ValidFlag", strValidFlag)
                cmdsaveF.Parameters.AddWithValue("@IsDuress", intDuressFinger)
                cmdsaveF.Parameters.AddWithValue("@BioType", intBioTypepalm)
                cmdsaveF.Parameters.AddWithValue("@MajorVer", strMajorVer)
                cmdsaveF.Parameters.AddWithValue("@MinorVer", strMinorVer)
                cmdsaveF.Parameters.AddWithValue("@DataFormat", strDataFormat)
                ' A failed statement is logged, and processing continues with the next line.
                Try
                    cmdsaveF.ExecuteNonQuery()
                Finally
                    connection.Close()
                End Try
            End If
        Catch ex As Exception
            ' Open and SQL failures end here and are not rethrown, unlike the parse failures
            ' above.
            Main.WriteError_To_Listbox(SN & "-->Finger:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub

End Class
