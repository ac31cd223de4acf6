''' <summary>
''' Saves a photo upload from a device and records it in the database. attpholog splits the body
''' into a name line and tab-separated fields, takes the base64 image after the third tab, and
''' writes it under pathPhoto by serial, year and month-day folders. It stores the relative path in
''' ZFP_ShowPhoto and, when enabled, sends the image through MemDB.Service_LineNotifyPlus. The
''' public SN field goes into the folder path and log lines, so it needs a value before the call.
''' Each parsing step logs and exits on failure.
''' </summary>
Public Class C_PhotoAcc
    Private Main As Mainserver
    Dim MemDB As C_DataBase
    Public SN As String
    ''' <summary>
    ''' Holds the first body line, later with "pin=" removed and split on "-".
    ''' </summary>
    Private ImageName As String
    Public Sub New(xMain As Mainserver, xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Public Sub attpholog(ByVal sBuffer As String, ByVal bReceive() As Byte)
        Dim iStartImage As Integer
        Dim sDataInfo, sDataBody As String
        Try
            ' The header ends at the first blank line, searched from index 1, and the body starts
            ' four characters after it. If there is no blank line, IndexOf returns -1 and the body
            ' starts at index 3.
            iStartImage = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            sDataBody = sBuffer.Substring(iStartImage + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' An empty photo path turns saving off, and nothing is logged.
        If MemDB.pathPhoto.Trim = "" Then
            Exit Sub
        End If
        Dim sImaBody As String
        ImageName = ""
        Try
            ImageName = sDataBody.Substring(0, sDataBody.IndexOf(vbLf, 1))
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Image Name:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        If Trim(ImageName & "") = "" Then
            Exit Sub
        End If
        Try
            ' The image data is everything after the third tab of the body.
            sDataInfo = sDataBody.Substring(0, sDataBody.IndexOf(vbTab, 0))
            sDataBody = sDataBody.Substring(sDataBody.IndexOf(vbTab, 0) + 1)
            Dim sTmp As String = sDataBody.Substring(0, sDataBody.IndexOf(vbTab, 0))
            sDataBody = sDataBody.Substring(sDataBody.IndexOf(vbTab, 0) + 1)

            Dim imgSize As String = sDataBody.Substring(0, sDataBody.IndexOf(vbTab, 0))
            Dim iStartImg As String = sDataBody.Substring(sDataBody.IndexOf(vbTab, 0) + 1)
            sImaBody = iStartImg
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Image Body:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ImageName = ImageName.Replace("pin=", "")
        ' The part before "-" holds the timestamp digits: 0-3 the year, 4-7 the month-day folder,
        ' and from 8 the time used in the file name. For example, "-42.jpg" after it gives
        ' imgName(1) "42.jpg".
        Dim imgName() As String = ImageName.Split("-")
        Dim FileSave As String
        Try
            FileSave = MemDB.pathPhoto & "\" & SN & "\" & imgName(0).Substring(0, 4) & "\" & imgName(0).Substring(4, 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' Resolves the path and exits if it lands outside pathPhoto, before any folder is created.
        If Not IsInsidePhotoFolder(FileSave) Then
            Exit Sub
        End If
        ' Errors are ignored, since the folder can already exist.
        Try
            MkDir(FileSave)
        Catch ex As Exception
        End Try
        Try
            MkDir(FileSave & "\ID_Null")
        Catch ex As Exception
        End Try
        Dim PapersonID As String
        Dim DateTaken As Date
        Try
            ' A name with no "-" goes to ID_Null with PapersonID 0. Otherwise Val reads the
            ' leading number of the second part, so "42.jpg" gives 42.
            If imgName.Length = 1 Then
                FileSave = FileSave & "\ID_Null\" & imgName(0).Substring(8).Split(vbTab)(0)
                PapersonID = 0
            Else
                FileSave = FileSave & "\" & imgName(0).Substring(8) & "-" & imgName(1).Split(vbTab)(0)
                PapersonID = Val(imgName(1) & "")
            End If
            ' Built from the same digits; digits that are not a valid date throw and are logged.
            DateTaken = New Date(imgName(0).Substring(0, 4), imgName(0).Substring(4, 2), imgName(0).Substring(6, 2), imgName(0).Substring(8, 2), imgName(0).Substring(10, 2), imgName(0).Substring(12, 2))
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name(2):" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' Checked again now that the file name, taken from device input, has been appended.
        If Not IsInsidePhotoFolder(FileSave) Then
            Exit Sub
        End If
        ' "photo=" and single quotes are stripped before base64 decoding.
        Dim str1 As String = sImaBody.Replace("photo=", "").Replace("'", "")
        Dim bytes() As Byte = Nothing
        Try
            ' If the decoding or the write fails, it is logged and nothing is recorded or forwarded.
            bytes = Convert.FromBase64String(str1)
            IO.File.WriteAllBytes(FileSave, bytes)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        Dim xCon As New connExecute(MemDB.C_ConStr)
        Try
            ' Parameters are positional. The stored path has the pathPhoto prefix removed and uses
            ' forward slashes.
            xCon.sqlStr = " insert into ZFP_ShowPhoto(SN,DateI,PersonCardID,PathFile) values(?,?,?,?)"
            xCon.cmdConnection()
            xCon.sqlParameter_Value("@p1", "NV", SN)
            xCon.sqlParameter_Value("@p2", "D", DateTaken)
            xCon.sqlParameter_Value("@p3", "NM", PapersonID)
            xCon.sqlParameter_Value("@p4", "NV", FileSave.Replace(MemDB.pathPhoto, "").Replace("\", "/"))
            xCon.ExecuteNonQuery()
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        xCon.Close()
        xCon = Nothing
        ' A failed insert above is logged, and the notification still goes out.
        If MemDB.Ck_LineNotifyPlus Then
            Dim timeStamp As String = SN & "-" & DateTaken.ToString("yyyyMMddHHmmss", ModulClass.cien)
            If MemDB.chkLineMach Then
                MemDB.Service_LineNotifyPlus.SendImageByMachine(SN, DateTaken, MemDB, bytes, timeStamp, Main)
            Else
                MemDB.Service_LineNotifyPlus.SendImageByPerson(SN, DateTaken, MemDB, bytes, timeStamp, PapersonID, Main)
            End If

        End If

    End Sub

    ''' <summary>
    ''' A separator is appended to the base folder, so a sibling such as PhotosOld does not match
    ''' Photos. Any path error returns False.
    ''' </summary>
    Private Function IsInsidePhotoFolder(ByVal path As String) As Boolean
        Try
            Dim baseDir As String = IO.Path.GetFullPath(MemDB.pathPhoto).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
            Dim fullPath As String = IO.Path.GetFullPath(path)
            Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
