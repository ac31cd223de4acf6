' Stores biometric template records from a device buffer in ZFP_BioTemplate. Biolog removes the
' header up to the first blank line and passes the body to BioDataprocess. BioDataprocess splits
' the body into lines and hands each "BIODATA Pin" line to saveBioDatalog. saveBioDatalog first
' splits the line into ten tab-separated fields, kept in instance fields, and then upserts one row
' per line. temp holds the raw buffer so that any error file can include it, and iLoop counts the
' lines handled in the current buffer.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb


Public Class C_BioData
    Private TmpNameSQL As String
    Private dr As DataRow
    ''' <summary>
    ''' SN is prefixed to every log message and error file name written here, so each entry can be
    ''' traced to its device.
    ''' </summary>
    Public SN, MachID As String
    Public chkNewFW As Boolean

    Private sb As StringBuilder
    Private CountAtLog As Integer

    Private sb_UserInfo As StringBuilder
    Private sb_UserInfo2 As StringBuilder
    Private CountUserInfo As Integer

    Private Main As Mainserver
    Private MemDB As C_DataBase
    Private temp As String
    Private iLoop As Integer = 0

    ''' <summary>
    ''' These fields hold one parsed BIODATA line. EnBioid holds the Pin field and each bionumN
    ''' holds the Nth field after it. Each stillbioN holds the rest of the line after the previous
    ''' field. They carry values from the parsing block of saveBioDatalog to its saving block.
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

    Private EnBioid As String
    Private stillBio1 As String
    Private bionum1 As String
    Private stillbio2 As String
    Private bionum2 As String
    Private stillbio3 As String
    Private bionum3 As String
    Private stillbio4 As String
    Private bionum4 As String
    Private stillbio5 As String
    Private bionum5 As String
    Private stillbio6 As String
    Private bionum6 As String
    Private stillbio7 As String
    Private bionum7 As String
    Private stillbio8 As String
    Private bionum8 As String
    Private stillbio9 As String
    Private bionum9 As String

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    ''' <summary>
    ''' Returns False only when the header cannot be split off. Failures while processing lines are
    ''' handled in BioDataprocess and leave the result True. The body starts four characters after
    ''' the first CRLF CRLF pair found from index 1, just past the blank line.
    ''' </summary>
    Public Function Biolog(ByVal sBuffer As String) As Boolean
        Biolog = True
        temp = sBuffer

        Dim x As Integer
        Dim sData As String

        Try
            x = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            sData = sBuffer.Substring(x + 4)
        Catch ex As Exception
            Biolog = False
            Main.WriteError_To_Listbox(SN & "-->" & "Oplog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Function
        End Try
        BioDataprocess(sData)

    End Function


    Private Sub BioDataprocess(ByVal sBuffer As String)
        iLoop = 0

        Try
            Dim lines() As String = sBuffer.Split(vbLf)
            For Each line In lines

                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Opt Loop Error ")
                    Dim filename = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorOptOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If


                ' Splitting on LF alone leaves any CR on each line, so blank lines are detected
                ' after trimming.
                If line.Trim = "" Then Continue For
                If line.Trim.Length Then
                    If InStr(line, "BIODATA Pin") > 0 Then

                        ' Lines are saved for every Ck_Case except Lorlera, for which BIODATA
                        ' lines are matched but not stored.
                        Select Case MemDB.Ck_Case

                            Case Type_Case.Lorlera

                            Case Else
                                saveBioDatalog(line)
                        End Select

                    End If
                End If


            Next
        Catch ex As Exception
            ' This runs when saveBioDatalog rethrows after a bad line. The loop ends here, and the
            ' error text is written ahead of the raw buffer.
            Dim filename = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub
    Public Sub saveBioDatalog(ByVal Biolog As String)

        Try

            ' "Pin" must appear after the start of the line, which holds for lines beginning
            ' "BIODATA Pin". The line needs at least nine tabs. For "BIODATA
            ' Pin=5<TAB>No=0<TAB>...<TAB>Tmp=ABC", EnBioid becomes "BIODATA Pin=5", bionum1
            ' becomes "No=0" and bionum9 becomes "Tmp=ABC". Fewer tabs make Substring throw.
            If Biolog.IndexOf("Pin", 0) > 0 Then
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
            ' A parse failure is logged and saved with the buffer, the line and the loop count. It
            ' is then rethrown so that BioDataprocess stops the whole buffer.
            Main.WriteError_To_Listbox(SN & "-->" & "Face:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim filename = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"
            System.IO.File.AppendAllText(filename, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New System.Exception("exit loop")

        End Try
        Try
            If Biolog.IndexOf("Pin", 0) > 0 Then
                ' Each field loses its name prefix and any single quotes. Pin, Type, Index and
                ' Format then go through Val, so "5" is sent as the number 5 and text without
                ' leading digits becomes 0.
                Dim Pin As String = EnBioid.Replace("BIODATA Pin=", "").Replace("'", "")
                Dim No As String = bionum1.Replace("No=", "").Replace("'", "")
                Dim Index As String = bionum2.Replace("Index=", "").Replace("'", "")
                Dim Valid As String = bionum3.Replace("Valid=", "").Replace("'", "")
                Dim Duress As String = bionum4.Replace("Duress=", "").Replace("'", "")
                Dim [Type] As String = bionum5.Replace("Type=", "").Replace("'", "")
                Dim MajorVer As String = bionum6.Replace("MajorVer=", "").Replace("'", "")
                Dim MinorVer As String = bionum7.Replace("MinorVer=", "").Replace("'", "")
                Dim Format As String = bionum8.Replace("Format=", "").Replace("'", "")
                Dim Tmp As String = bionum9.Replace("Tmp=", "").Replace("'", "")
                If [Type] = "9" Then Exit Sub

                ' Upserts one template keyed by PersonCardID, TemplateNo, BioType, TemplateIndex
                ' and MajorVer. A matching row gets its flags, MinorVer, format and template
                ' replaced; otherwise a row is inserted.
                Dim xfpiSql As String = "IF EXISTS(select * from ZFP_BioTemplate where PersonCardID=@p0 and TemplateNo=@p1 and BioType=@p2 and TemplateIndex=@p3 and MajorVer=@p6) " & vbCrLf & " update ZFP_BioTemplate set ValidFlag=@p4,IsDuress=@p5,MinorVer=@p7,DataFormat=@p8,Template=@p9 where PersonCardID=@p0 and TemplateNo=@p1 and BioType=@p2 and TemplateIndex=@p3 and MajorVer=@p6 " & vbCrLf &
                                          "else  " & vbCrLf &
                                          "  insert into ZFP_BioTemplate(PersonCardID,TemplateNo,BioType,TemplateIndex,ValidFlag,IsDuress,MajorVer,MinorVer,DataFormat,Template) values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)"


                Dim cnnix As New SqlConnection(MemDB.C_ConStr)
                cnnix.Open()
                Dim cmdix As New SqlCommand(xfpiSql, cnnix)
                cmdix.Parameters.AddWithValue("@p0", Val(Pin & ""))
                cmdix.Parameters.AddWithValue("@p1", No)
                cmdix.Parameters.AddWithValue("@p2", Val([Type] & ""))
                cmdix.Parameters.AddWithValue("@p3", Val(Index & ""))
                cmdix.Parameters.AddWithValue("@p4", Valid)
                cmdix.Parameters.AddWithValue("@p5", Duress)
                cmdix.Parameters.AddWithValue("@p6", MajorVer)
                cmdix.Parameters.AddWithValue("@p7", MinorVer)
                cmdix.Parameters.AddWithValue("@p8", Val(Format & ""))
                cmdix.Parameters.AddWithValue("@p9", Tmp)
                ' A failed upsert is logged and does not stop the batch. The next line is
                ' still processed.
                Try
                    cmdix.ExecuteNonQuery()
                Finally
                    cnnix.Close()
                End Try
            End If

        Catch ex As System.Exception
            ' SQL and connection errors end here and are only logged, unlike parse errors.
            Main.WriteError_To_Listbox(SN & "-->BioData:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try




    End Sub
End Class
