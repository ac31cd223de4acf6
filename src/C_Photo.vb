Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Stores one photo that a device uploads. The photo goes on disk under pathPhoto\SN\, and a row is
''' added to ZFP_ShowPhoto. It may also be forwarded through Service_LineNotifyPlus. Every failure
''' is written to Main's error list and ends processing quietly.
''' </summary>
Public Class C_Photo
    Public SN As String
    Dim ImageName As String

    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    ''' <summary>
    ''' sBuffer is the request text, and its first body line names the image. bReceive is the raw
    ''' request, whose image bytes start after its first zero byte. Steps run in a fixed order:
    ''' parse, check paths, write the file, insert the row, notify.
    ''' </summary>
    Public Sub attpholog(ByVal sBuffer As String, ByVal bReceive As Byte())
        Dim Posic As Integer
        Dim Data_Comm As String
        Try
            Posic = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            ' Adding 4 skips the CR LF CR LF that separates the headers from the body.
            Data_Comm = sBuffer.Substring(Posic + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:IN:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        ' With no photo folder configured, the upload is dropped without logging.
        If MemDB.pathPhoto.Trim = "" Then
            Exit Sub
        End If

        ImageName = ""
        Try
            ' If the body has no LF after index 0, IndexOf returns -1 and Substring throws, which
            ' is logged here.
            ImageName = Data_Comm.Substring(0, Data_Comm.IndexOf(vbLf, 1))
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Image Name:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        If Trim(ImageName & "") = "" Then
            Exit Sub
        End If

        Dim ImageByte() As Byte
        Dim Pic_start As Integer
        Try
            Pic_start = 0
            ' Pic_start stops at the first zero byte and is then moved one past it. For a 10-byte
            ' buffer with a zero at index 3, bytes 4 to 9 are copied into a 6-byte array. With no
            ' zero byte, Pic_start becomes the length and the copy is empty.
            For loop1_ = 0 To bReceive.Length - 1
                Pic_start = loop1_
                If bReceive(loop1_) = 0 Then
                    Exit For
                End If
            Next
            Pic_start += 1
            ReDim ImageByte(bReceive.Length - Pic_start - 1)
            Array.Copy(bReceive, Pic_start, ImageByte, 0, bReceive.Length - Pic_start)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Img Receive:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        ImageName = ImageName.Replace("PIN=", "")
        ' tmp(0) holds the capture time as yyyyMMddHHmmss followed by the file-name rest. tmp(1),
        ' when a '-' is present, starts with the person id.
        Dim tmp() As String = ImageName.Split("-"c)


        Dim FullFilename As String
        Try
            ' The folder is pathPhoto\SN\ plus the first four characters of tmp(0), then the next
            ' four. A name shorter than 8 characters throws here.
            FullFilename = MemDB.pathPhoto & "\" & SN & "\" & tmp(0).Substring(0, 4) & "\" & tmp(0).Substring(4, 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        ' SN and the image name both come from the device, so the folder must resolve inside
        ' pathPhoto before anything is created.
        If Not IsUnderPhotoFolder(FullFilename) Then
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now(), "dd-MMM-yyy HH:mm ") & "Invalid path|" & FullFilename)
            Exit Sub
        End If

        Try
            ' MkDir errors, such as the folder already existing, are ignored so that repeat
            ' uploads still save.
            MkDir(FullFilename)
        Catch ex As Exception

        End Try
        Try
            MkDir(FullFilename & "\ID_Null")
        Catch ex As Exception

        End Try

        Dim PersonId As String
        Dim dateCapture As Date
        Try
            ' A name without '-' is saved under ID_Null with PersonId 0. Otherwise Val takes the
            ' leading digits of tmp(1), so a trailing extension is dropped from the id.
            If tmp.Length = 1 Then
                FullFilename = FullFilename & "\ID_Null\" & tmp(0).Substring(8)
                PersonId = 0
            Else
                FullFilename = FullFilename & "\" & tmp(0).Substring(8) & "-" & tmp(1)
                PersonId = Val(tmp(1) & "")
            End If

            ' Each part of tmp(0) converts implicitly to Integer. A short or invalid timestamp
            ' throws, and nothing is saved.
            dateCapture = New Date(tmp(0).Substring(0, 4), tmp(0).Substring(4, 2), tmp(0).Substring(6, 2), tmp(0).Substring(8, 2), tmp(0).Substring(10, 2), tmp(0).Substring(12, 2))

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name(2):" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        ' The path is checked again because the appended file name also comes from the device.
        If Not IsUnderPhotoFolder(FullFilename) Then
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name(2):" & Format(Now(), "dd-MMM-yyy HH:mm ") & "Invalid path|" & FullFilename)
            Exit Sub
        End If

        Try
            ' WriteAllBytes replaces any existing file with the same name.
            File.WriteAllBytes(FullFilename, ImageByte)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        Dim cnCB_save As New connExecute(MemDB.C_ConStr)
        Try
            cnCB_save.sqlStr = " insert into ZFP_ShowPhoto(SN,DateI,PersonCardID,PathFile) values(?,?,?,?)"
            cnCB_save.cmdConnection()
            cnCB_save.sqlParameter_Value("@p1", "NV", SN)
            cnCB_save.sqlParameter_Value("@p2", "D", dateCapture)
            cnCB_save.sqlParameter_Value("@p3", "NM", PersonId)
            ' The stored path is relative to pathPhoto and uses forward slashes. For example,
            ' pathPhoto\SN\x\y\f is stored as /SN/x/y/f.
            cnCB_save.sqlParameter_Value("@p4", "NV", FullFilename.Replace(MemDB.pathPhoto, "").Replace("\", "/"))
            cnCB_save.ExecuteNonQuery()
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Sql:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        ' The connection is closed even when the insert failed. A failed insert does not stop the
        ' notification below.
        cnCB_save.Close()
        cnCB_save = Nothing

        If MemDB.Ck_LineNotifyPlus = True Then
            Dim username As String = SN & "-" & dateCapture.ToString("yyyyMMddHHmmss", cien)
            ' chkLineMach chooses between sending per machine and sending per person. Only the
            ' per-person call receives PersonId.
            If MemDB.chkLineMach = True Then
                MemDB.Service_LineNotifyPlus.SendImageByMachine(SN, dateCapture, MemDB, ImageByte, username, Main)
            Else
                MemDB.Service_LineNotifyPlus.SendImageByPerson(SN, dateCapture, MemDB, ImageByte, username, PersonId, Main)
            End If
        End If

    End Sub

    ''' <summary>
    ''' GetFullPath resolves ".." segments before the comparison. The base is forced to end in
    ''' exactly one separator, so a sibling folder such as pathPhoto &amp; "2" does not match. The
    ''' comparison ignores case, and any exception counts as outside.
    ''' </summary>
    Private Function IsUnderPhotoFolder(ByVal candidate As String) As Boolean
        Try
            Dim baseFull As String = Path.GetFullPath(MemDB.pathPhoto).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim candFull As String = Path.GetFullPath(candidate)
            Return candFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
