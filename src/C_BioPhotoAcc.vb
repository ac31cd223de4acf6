' Stores photos sent by a device as files under the photo folder and records their path on the
' person row. Biolog skips the headers. BioDataprocess splits the body on LF and passes each line
' containing "biophoto pin" to saveBioDatalog, unless the case is Lorlera. That method splits the
' line, checks that the file name stays inside the biophoto folder, decodes the Base64 content,
' shrinks large images and writes the file. It then calls SaveLogEnroll in the fenratra case, and
' UpdateBioPhotoPath. A parse failure or content that cannot be decoded ends the whole buffer;
' path, write and SQL errors only skip the line or are logged or ignored.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports CalbeNor.Mainserver
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Public Class C_BioPhotoAcc

    Private TmpNameSQL As String
    Private dr As DataRow
    Public SN, MachID As String
    Public chkNewFW As Boolean

    Dim sb As StringBuilder

    Dim CountAtLog As Integer

    Dim sb_UserInfo, sb_UserInfo2 As StringBuilder
    Dim CountUserInfo As Integer

    Private Main As Mainserver
    Private MemDB As C_DataBase

    Dim temp As String

    Dim iLoop As Integer = 0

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

    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)

        Main = xMain
        MemDB = xMemDB

    End Sub

    ''' <summary>
    ''' Returns False only when locating the blank line after the headers throws, as for an empty
    ''' buffer; failures in the body are handled by BioDataprocess and still return True.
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
            ' Only LF is split on, so with CRLF endings each line keeps a trailing CR in its
            ' content field; Base64 decoding ignores such white space.
            Dim tSpl() As String = sBuffer.Split(vbLf)
            Dim sPckData As String

            For Each sPckData In tSpl
                iLoop += 1
                ' Blank lines count toward the 500-line limit. Going past it dumps the raw buffer
                ' to ErrorFile and returns, and photos from earlier lines stay written.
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
                    If InStr(sPckData.ToLower, "biophoto pin") > 0 Then
                        If MemDB.Ck_Case = Type_Case.Lorlera Then
                        Else
                            saveBioDatalog(sPckData)
                        End If
                    End If

                End If

            Next
        Catch ex As Exception
            Dim fileNameError As String
            fileNameError = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message + vbCrLf + ex.StackTrace + vbCrLf + temp
            File.AppendAllText(fileNameError, temp + vbCrLf, System.Text.Encoding.UTF8)
        End Try


    End Sub

    ''' <summary>
    ''' Expects four tab-separated fields: PIN, file name, one more field, and the Base64 content,
    ''' which takes the rest of the line. Fewer than three tabs throws, logs the line and rethrows
    ''' to abort the buffer.
    ''' </summary>
    Public Sub saveBioDatalog(ByVal Biolog As String)
        Dim strPIN, FileNameTail, fileNameTmp, strTmp2 As String
        Dim b As Byte()
        Try
            If (Biolog.ToLower.IndexOf("pin", 0) > 0) Then

                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, stillBio1.IndexOf(vbTab, 0))

                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, stillbio2.IndexOf(vbTab, 0))

                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                bionum3 = stillbio3.Substring(0, stillbio3.IndexOf(vbTab, 0))

                stillbio4 = stillbio3.Substring(stillbio3.IndexOf(vbTab, 0) + 1)
                bionum4 = stillbio4
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Face:Save:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Dim fileNameError As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"

            File.AppendAllText(fileNameError, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")

        End Try
        ' Prefixes are removed by position and with exact case, so "biophoto pin=12" gives "12"
        ' and "filename=12.jpg" gives "12.jpg".
        strPIN = EnBioid.Replace("biophoto pin=", "").Replace("'", "")
        FileNameTail = bionum1.Replace("filename=", "").Replace("'", "")
        strTmp2 = bionum4.Replace("content=", "").Replace("'", "")
        fileNameTmp = MemDB.pathPhoto + "\pers\biophoto\"
        Try
            Dim photoFolder As String = fileNameTmp
            fileNameTmp += FileNameTail
            ' Rejects a name that resolves outside the folder, such as "..\x.jpg". A name that
            ' GetFullPath cannot resolve throws and is logged below. Both cases end the line
            ' without writing.
            If Not IsInsideFolder(photoFolder, fileNameTmp) Then
                Main.WriteError_To_Listbox(SN + "-->Photo:File Name:" + Format(Now, "dd-MMM-yyy HH:mm ") + FileNameTail)
                Return
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Photo:File Name:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Return
        End Try

        ' Invalid Base64 throws outside any local catch, so it reaches BioDataprocess and ends the
        ' buffer.
        b = Convert.FromBase64String(strTmp2)
        ' Content that is not a readable image also throws up to BioDataprocess.
        If b.Length > 100000 Then
            b = CreateBioPhotoNew(b, strTmp2.Length)
        End If
        ' A failed write is logged, and the enrolment log and the path update below are skipped.
        Try
            File.WriteAllBytes(fileNameTmp, b)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN + "-->Photo:Save:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Return
        End Try
        If MemDB.Ck_Case = Type_Case.fenratra Then
            SaveLogEnroll(strPIN, "biophoto")
        End If
        ' The stored path is built from the PIN as "/pers/biophoto/<PIN>.jpg", not from the
        ' received file name.
        UpdateBioPhotoPath(strPIN)
    End Sub

    ''' <summary>
    ''' Both paths are made absolute, and the base gets a trailing separator so that a sibling such
    ''' as "biophoto2" cannot pass the prefix test. Example: base "C:\d\pers\biophoto\" with
    ''' "..\a.jpg" resolves to "C:\d\pers\a.jpg" and fails. The base itself fails the length test,
    ''' and case is ignored.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(baseFolder)
        If Not fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            fullBase &= Path.DirectorySeparatorChar
        End If
        Dim fullFile As String = Path.GetFullPath(filePath)
        Return fullFile.Length > fullBase.Length AndAlso fullFile.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Redraws the decoded bitmap at a fixed 720 by 1080 pixels, stretching it whatever its aspect
    ''' ratio, and re-encodes it as JPEG.
    ''' </summary>
    Public Function CreateBioPhotoNew(ByVal content As Byte(), ByVal length As Decimal) As Byte()
        Dim bytesIm As Byte() = content
        Dim StreamIm As System.IO.Stream = New IO.MemoryStream(bytesIm)
        Dim img As System.Drawing.Bitmap = New Bitmap(StreamIm)
        Dim s As MemoryStream = New MemoryStream()
        Dim b As Bitmap = New Bitmap(img, 720, 1080)
        b.Save(s, ImageFormat.Jpeg)
        bytesIm = s.ToArray()
        b.Dispose()
        img.Dispose()
        StreamIm.Close()
        StreamIm.Dispose()
        s.Close()
        s.Dispose()
        Return bytesIm
    End Function
    ''' <summary>
    ''' Any failure here is swallowed without logging, and the path update still runs.
    ''' </summary>
    Public Sub SaveLogEnroll(ByVal P As String, nname As String)
        Dim sql As connExecute
        Try
            sql = New connExecute(MemDB.C_ConStr)
            sql.sqlStr = " insert into ZFP_EnrollBio(PersonCardID,MachID,Remark) values(?,?,?)"
            sql.cmdConnection()
            sql.sqlParameter_Value("@p1", "NM", P)
            sql.sqlParameter_Value("@p2", "NM", MachID)
            sql.sqlParameter_Value("@p3", "NV", nname)
            sql.ExecuteNonQuery()
            sql.Close()
            sql = Nothing
        Catch ex As Exception
        End Try
    End Sub
    Public Sub UpdateBioPhotoPath(ByVal P As String)
        Dim sql As connExecute
        Try
            sql = New connExecute(MemDB.C_ConStr)
            ' Matches the person either by the PIN as given or by its numeric value formatted with
            ' formatpersonCode; with a format of "00000", for example, the PIN "12" also matches
            ' "00012".
            sql.sqlStr = " update ZFP_Person set BioPhotoPath=?,CommitTimeBioPhoto=? where PersonCardID=? or PersonCardID=? "
            sql.cmdConnection()
            sql.sqlParameter_Value("@p1", "NV", "/pers/biophoto/" + P + ".jpg")
            sql.sqlParameter_Value("@p2", "D", Now)
            sql.sqlParameter_Value("@p3", "NV", P & "")
            sql.sqlParameter_Value("@p4", "NV", Format(Val(P), MemDB.formatpersonCode))
            sql.ExecuteNonQuery()
            sql.Close()
            sql = Nothing
        Catch ex As Exception
            ' Only logged; the photo file stays written.
            Main.WriteError_To_Listbox(SN + "-->Photo:Sql:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
        End Try
    End Sub


End Class
