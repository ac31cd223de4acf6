' Parses biometric template records sent by a device and upserts each one into the ZFP_BioTemplate
' table. Biolog drops everything up to the first blank line. BioDataprocess splits the rest into
' lines and hands each nonblank line to saveBioDatalog and saveBioDataType1, unless the database
' case is Lorlera. Each save method first splits the line on tabs into the shared class fields. It
' then strips the key prefixes, builds the parameters and runs the upsert. A parse failure in the
' first phase rethrows and abandons the rest of the buffer, while SQL failures in the second phase
' are only logged.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports CalbeNor.Mainserver

Public Class C_BioDataACC

    Private TmpNameSQL As String
    Private dr As DataRow
    ''' <summary>
    ''' SN is the prefix of every log message and error file name this class writes.
    ''' </summary>
    Public SN, MachID As String
    Public chkNewFW As Boolean

    Dim sb As StringBuilder

    Dim CountAtLog As Integer

    Dim sb_UserInfo, sb_UserInfo2 As StringBuilder
    Dim CountUserInfo As Integer

    Private Main As Mainserver
    Private MemDB As C_DataBase

    ''' <summary>
    ''' Holds the raw buffer from Biolog so that error dumps can include it; BioDataprocess puts the
    ''' exception text in front of it when it fails.
    ''' </summary>
    Dim temp As String

    ''' <summary>
    ''' Counts the lines of the current buffer. BioDataprocess resets it, and the save methods write
    ''' it into their error dumps.
    ''' </summary>
    Dim iLoop As Integer = 0

    ''' <summary>
    ''' Tab-split pieces of the line being parsed: EnBioid is the text before the first tab, each
    ''' bionumN is the Nth field after it, and each stillbioN is the remainder it was cut from. As
    ''' class fields they carry values from the first phase of each save method to its second, and
    ''' saveBioDataType1 overwrites EnBioid and bionum1 to bionum3 after saveBioDatalog has run on
    ''' the same line.
    ''' </summary>
    Dim EnBioid As String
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
    ''' Keeps the server object, which the code uses only for error logging, and the database
    ''' object, which supplies the connection string and the case setting.
    ''' </summary>
    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)

        Main = xMain
        MemDB = xMemDB

    End Sub

    ''' <summary>
    ''' Returns False only when the header split throws, as for an empty buffer, because the search
    ''' starts at index 1. Errors in the body are handled inside BioDataprocess, so they still
    ''' return True. Example: for "H: x\r\n\r\nBODY" the blank line is found at 4 and the body
    ''' starts at 8.
    ''' </summary>
    Public Function Biolog(ByVal sBuffer As String) As Boolean

        Dim sP As Integer
        Dim sTmp As String
        Dim XResult As Boolean

        XResult = True
        temp = sBuffer
        Try
            sP = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            sTmp = sBuffer.Substring(sP + 4)
        Catch ex As Exception
            XResult = False
            Main.WriteError_To_Listbox(SN + "-->Oplog:IN:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            GoTo GoOut
        End Try

        BioDataprocess(sTmp)
GoOut:

        Return XResult

    End Function


    Private Sub BioDataprocess(ByVal sBuffer As String)
        iLoop = 0


        Try
            ' CRs are dropped before splitting on LF, so the last field of a record keeps no CR.
            Dim tSpl() As String = sBuffer.Replace(vbCr, "").Split(vbLf)
            Dim sPckData As String

            For Each sPckData In tSpl
                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN + "-->" + Format(Now, "dd-MMM-yyy HH:mm ") + " Opt Loop Error ")
                    Dim fileNameError As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorOptOverLoop" & SN & ".txt"
                    File.AppendAllText(fileNameError, temp + vbCrLf, System.Text.Encoding.UTF8)
                    Return
                End If

                If sPckData.Trim = "" Then
                    Continue For
                End If

                If (sPckData.Trim.Length <> 0) Then
                    ' The key is matched case-insensitively anywhere in the line; in the Lorlera
                    ' case nothing is saved.
                    If InStr(sPckData.ToLower, "biodata pin") > 0 Then
                        If MemDB.Ck_Case = Type_Case.Lorlera Then
                        Else
                            saveBioDatalog(sPckData)
                        End If

                    End If
                    If InStr(sPckData, "NO=") >= 0 Then
                        If MemDB.Ck_Case = Type_Case.Lorlera Then
                        Else
                            saveBioDataType1(sPckData)
                        End If

                    End If

                End If

            Next
        Catch ex As Exception
            ' Also reached by the "exit loop" exception that the save methods throw after a parse
            ' failure, so the remaining lines of the buffer are dropped. The message, stack trace
            ' and raw buffer go to a timestamped file.
            Dim fileNameError As String
            fileNameError = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message + vbCrLf + ex.StackTrace + vbCrLf + temp
            File.AppendAllText(fileNameError, temp + vbCrLf, System.Text.Encoding.UTF8)
        End Try


    End Sub

    ''' <summary>
    ''' Expects ten tab-separated fields in the order PIN, NO, INDEX, VALID, DURESS, TYPE, MAJORVER,
    ''' MINORVER, FORMAT, TMP, the last taking the rest of the line. Fields are taken by position,
    ''' so a key out of place keeps its prefix text in the value.
    ''' </summary>
    Public Sub saveBioDatalog(ByVal Biolog As String)
        Try
            If (Biolog.ToLower.IndexOf("pin", 0) > 0) Then

                ' Each step cuts the text before the next tab and keeps the rest, so nine tabs are
                ' needed. With fewer, IndexOf returns -1, Substring throws, and the catch below
                ' logs the line and rethrows to abort the buffer.
                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, stillBio1.IndexOf(vbTab, 0))

                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, stillbio2.IndexOf(vbTab, 0))

                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                bionum3 = stillbio3.Substring(0, stillbio3.IndexOf(vbTab, 0))

                stillbio4 = stillbio3.Substring(stillbio3.IndexOf(vbTab, 0) + 1)
                bionum4 = stillbio4.Substring(0, stillbio4.IndexOf(vbTab, 0))

                stillbio5 = stillbio4.Substring(stillbio4.IndexOf(vbTab, 0) + 1)
                bionum5 = stillbio5.Substring(0, stillbio5.IndexOf(vbTab, 0))

                stillbio6 = stillbio5.Substring(stillbio5.IndexOf(vbTab, 0) + 1)
                bionum6 = stillbio6.Substring(0, stillbio6.IndexOf(vbTab, 0))

                stillbio7 = stillbio6.Substring(stillbio6.IndexOf(vbTab, 0) + 1)
                bionum7 = stillbio7.Substring(0, stillbio7.IndexOf(vbTab, 0))

                stillbio8 = stillbio7.Substring(stillbio7.IndexOf(vbTab, 0) + 1)
                bionum8 = stillbio8.Substring(0, stillbio8.IndexOf(vbTab, 0))

                stillbio9 = stillbio8.Substring(stillbio8.IndexOf(vbTab, 0) + 1)
                bionum9 = stillbio9


            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Face:Save:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Dim fileNameError As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"

            ' Dumps the raw buffer, the loop count and the failing line with its length, then
            ' throws so that BioDataprocess stops the whole buffer.
            File.AppendAllText(fileNameError, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")

        End Try
        Try
            If (Biolog.ToLower.IndexOf("pin", 0) > 0) Then

                ' Prefix removal ignores case, as the match on "biodata pin" does, so "Pin=5"
                ' gives 5.
                Dim enrollid As String = Replace(EnBioid, "biodata pin=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num1 As String = Replace(bionum1, "no=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num2 As String = Replace(bionum2, "index=", "", Compare:=CompareMethod.Text).Replace("'", "")

                Dim num3 As String = Replace(bionum3, "valid=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num4 As String = Replace(bionum4, "duress=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num5 As String = Replace(bionum5, "type=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num6 As String = Replace(bionum6, "majorver=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num7 As String = Replace(bionum7, "minorver=", "", Compare:=CompareMethod.Text).Replace("'", "")
                Dim num8 As String = Replace(bionum8, "format=", "", Compare:=CompareMethod.Text).Replace("'", "")
                ' Count:=1 strips only the first "tmp=", so any later occurrence inside the
                ' template text is kept.
                Dim num9 As String = Replace(bionum9, "tmp=", "", Count:=1, Compare:=CompareMethod.Text).Replace("'", "")


                ' Records with TYPE=9 are skipped before any database work.
                If num5 = "9" Then 'pass
                    Return
                End If


                ' A template of one character or none is not stored.
                If num9.ToString.Length > 1 Then

                    ' Upserts one row keyed on person, template number, type, index and major
                    ' version. An existing row gets its flags, minor version, format and template
                    ' replaced; otherwise a new row is inserted.
                    Dim strInsertUserBio As String = "IF EXISTS(select * from ZFP_BioTemplate where PersonCardID=@p0 and TemplateNo=@p1 and BioType=@p2 and TemplateIndex=@p3 and MajorVer=@p6) " + vbCr + vbLf +
                                              " update ZFP_BioTemplate set ValidFlag=@p4,IsDuress=@p5,MinorVer=@p7,DataFormat=@p8,Template=@p9 where PersonCardID=@p0 and TemplateNo=@p1 and BioType=@p2 and TemplateIndex=@p3 and MajorVer=@p6 " + vbCr + vbLf +
                                              "else  " + vbCr + vbLf +
                                              "  insert into ZFP_BioTemplate(PersonCardID,TemplateNo,BioType,TemplateIndex,ValidFlag,IsDuress,MajorVer,MinorVer,DataFormat,Template)" +
                                              " values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)"

                    Dim ConnectionDB As New SqlConnection(MemDB.C_ConStr)

                    ConnectionDB.Open()

                    Dim commInsertUserBio = New SqlCommand(strInsertUserBio, ConnectionDB)
                    ' Val reads the leading number and CStr turns it back into text, so "PIN=0012"
                    ' is stored as "12" and a non-numeric value as "0". Type, index and format are
                    ' converted the same way.
                    commInsertUserBio.Parameters.AddWithValue("@p0", CStr(Val(enrollid & String.Empty)))
                    commInsertUserBio.Parameters.AddWithValue("@p1", num1)
                    commInsertUserBio.Parameters.AddWithValue("@p2", CStr(Val(num5 & String.Empty)))
                    commInsertUserBio.Parameters.AddWithValue("@p3", CStr(Val(num2 & String.Empty)))
                    commInsertUserBio.Parameters.AddWithValue("@p4", num3)
                    commInsertUserBio.Parameters.AddWithValue("@p5", num4)
                    commInsertUserBio.Parameters.AddWithValue("@p6", num6)
                    commInsertUserBio.Parameters.AddWithValue("@p7", num7)
                    commInsertUserBio.Parameters.AddWithValue("@p8", CStr(Val(num8 & String.Empty)))
                    commInsertUserBio.Parameters.AddWithValue("@p9", num9)
                    ' A failed statement is logged by the catch below. Finally still closes the
                    ' connection.
                    Try
                        commInsertUserBio.ExecuteNonQuery()
                    Finally
                        ConnectionDB.Close()
                    End Try
                    Return
                Else
                    Return
                End If
            End If
        Catch ex As Exception
            ' Errors in this second phase are logged and end only the current line, and the loop
            ' goes on. In the first phase they abort the whole buffer.
            Main.WriteError_To_Listbox(SN + "-->BioData:Sql:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Return
        End Try

    End Sub
    ''' <summary>
    ''' Expects four tab-separated fields: TYPE=, NO=, PIN=, TMP=, the last taking the rest of the
    ''' line. Keys are matched case-sensitively. A line containing "PIN=" past its first character
    ''' but with fewer than three tabs throws and aborts the buffer.
    ''' </summary>
    Public Sub saveBioDataType1(ByVal Biolog As String)
        Try
            If (Biolog.IndexOf("PIN=", 0) > 0) Then

                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, stillBio1.IndexOf(vbTab, 0))

                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, stillbio2.IndexOf(vbTab, 0))

                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                bionum3 = stillbio3

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Face:Save:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Dim fileNameError As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"

            File.AppendAllText(fileNameError, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")

        End Try
        Try
            If (Biolog.IndexOf("PIN", 0) > 0) Then

                ' Despite its name, enrollid holds the TYPE value, which becomes BioType, and num2
                ' holds the PIN, which becomes PersonCardID.
                Dim enrollid As String = EnBioid.Replace("TYPE=", "").Replace("'", "")
                Dim num1 As String = bionum1.Replace("NO=", "").Replace("'", "")
                Dim num2 As String = bionum2.Replace("PIN=", "").Replace("'", "")
                Dim num3 As String = bionum3.Replace("TMP=", "").Replace("'", "")


                ' Lines with TYPE=9 are skipped before any database access.
                If enrollid = "9" Then 'pass
                    Return
                End If


                If num3.ToString.Length > 1 Then

                    Dim strInsertUserBio As String = "IF EXISTS(select * from ZFP_BioTemplate where PersonCardID=@p0 and TemplateNo=@p1 and BioType=@p2 and TemplateIndex=@p3 and MajorVer=@p6) " + vbCr + vbLf +
                                              " update ZFP_BioTemplate set ValidFlag=@p4,IsDuress=@p5,MinorVer=@p7,DataFormat=@p8,Template=@p9 where PersonCardID=@p0 and TemplateNo=@p1 and BioType=@p2 and TemplateIndex=@p3 and MajorVer=@p6 " + vbCr + vbLf +
                                              " else " + vbCr + vbLf +
                                              " insert into ZFP_BioTemplate(PersonCardID,TemplateNo,BioType,TemplateIndex,ValidFlag,IsDuress,MajorVer,MinorVer,DataFormat,Template)" +
                                              " values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)"

                    Dim ConnectionDB As New SqlConnection(MemDB.C_ConStr)

                    ConnectionDB.Open()

                    Dim commInsertUserBio = New SqlCommand(strInsertUserBio, ConnectionDB)
                    ' Example: "TYPE=1\tNO=3\tPIN=0007\tTMP=abc" stores PersonCardID "7",
                    ' TemplateNo "3", BioType "1" and template "abc". The fields this line format
                    ' lacks are fixed: index 0, valid 1, not duress, major version 10, minor
                    ' version 0 and format 0, so the upsert key always uses major version 10.
                    commInsertUserBio.Parameters.AddWithValue("@p0", CStr(Val(num2 & String.Empty)))
                    commInsertUserBio.Parameters.AddWithValue("@p1", num1)
                    commInsertUserBio.Parameters.AddWithValue("@p2", CStr(Val(enrollid & String.Empty)))
                    commInsertUserBio.Parameters.AddWithValue("@p3", 0)
                    commInsertUserBio.Parameters.AddWithValue("@p4", 1)
                    commInsertUserBio.Parameters.AddWithValue("@p5", 0)
                    commInsertUserBio.Parameters.AddWithValue("@p6", 10)
                    commInsertUserBio.Parameters.AddWithValue("@p7", 0)
                    commInsertUserBio.Parameters.AddWithValue("@p8", 0)
                    commInsertUserBio.Parameters.AddWithValue("@p9", num3)
                    Try
                        commInsertUserBio.ExecuteNonQuery()
                    Finally
                        ConnectionDB.Close()
                    End Try
                    Return
                Else
                    Return
                End If
            End If
        Catch ex As Exception
            ' Only logged, so the loop goes on with the next line.
            Main.WriteError_To_Listbox(SN + "-->BioData:Sql:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Return
        End Try

    End Sub

End Class
