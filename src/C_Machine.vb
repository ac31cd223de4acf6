''' <summary>
''' Keeps one C_Machine per device serial number in a dictionary shared by all instances, and keeps
''' its last-seen time and five log stamps in step with the ZFM_Machine table. ProcessCheckMachine
''' is the entry point. For a cached serial, it writes the cached stamps back when the machine was
''' last seen one to ten minutes ago, and past ten minutes it can also reload them. For an unknown
''' serial, it loads the row, inserting a default row first if there is none, then checks SN_Code
''' against the serial before caching. The first constructor call creates the shared dictionary and
''' decryptor, and ClearMachine drops a serial so the next call reloads it.
''' </summary>
Public Class C_Machine
    ''' <summary>
    ''' Compared with Date.Now to choose the write-back branch, and reset to Now at load and after
    ''' each cached-path call that writes.
    ''' </summary>
    Public LastTime As Date = Date.Now
    Public MachID As String = ""
    Public SN_Code As String = ""
    ''' <summary>
    ''' Each stamp field mirrors the ZFM_Machine column of the same name; all five are read and
    ''' written together.
    ''' </summary>
    Public ATTLOGStamp As String = ""
    Public OPERLOGStamp As String = ""
    Public PHOTOStamp As String = ""
    Public USERINFOStamp As String = ""
    Public BIODATAStamp As String = ""
    ''' <summary>
    ''' Set False by a one-to-ten-minute write-back and True by the reload past ten minutes, so that
    ''' reload runs only while it is False.
    ''' </summary>
    Public Check_Status As Boolean
    Public Comman_Check As String = ""
    Public ManchinName As String = ""
    ''' <summary>
    ''' These three times are set to Now when a machine is loaded from the database.
    ''' </summary>
    Public TimeCheckInfo As Date
    Public TimeCheckInFo_Start As Boolean
    Public TimeCheckRETime As Date
    Public SetTimeACC As Date
    Public Ck_CountRelog As Integer = 0
    Dim Main As Mainserver
    Public chkNewFW As Boolean = True
    Public deviceType As String = ""
    Public FPVersion As String = "10"
    Public isNotFaceRegconize As Boolean = False
    Public inbio As Boolean = False
    Public chkNotUploadPhoto As Boolean = False
    ''' <summary>
    ''' Default 7 matches the timezone value inserted for new rows, and is also used when the column
    ''' cannot be read.
    ''' </summary>
    Public Timezone As Integer = 7
    ''' <summary>
    ''' Keyed by serial number; only machines that pass validation are added.
    ''' </summary>
    Private Shared Mem As Dictionary(Of String, C_Machine)
    Private Shared H_Lock_SN As HexEncrypt
    Public IsValidate As Boolean = False
    Public Sub New(xMain As Mainserver)
        Main = xMain
        ' Only the first construction creates these, so every later instance shares the same
        ' dictionary and decryptor.
        If Mem Is Nothing Then
            Mem = New Dictionary(Of String, C_Machine)
            H_Lock_SN = New HexEncrypt
        End If
    End Sub
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal; for example, O'Neil
    ''' becomes O''Neil. Appending "" turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlText(Value As String) As String
        Return (Value & "").Replace("'", "''")
    End Function
    ''' <summary>
    ''' After removal, the next ProcessCheckMachine for this serial goes through the database load
    ''' path. An absent serial is ignored.
    ''' </summary>
    Public Sub ClearMachine(SN As String)
        If Mem.ContainsKey(SN) Then
            Mem.Remove(SN)
        End If
    End Sub
    ''' <summary>
    ''' When True, a machine must pass the SN_Code check to be cached; when False, every machine is
    ''' accepted.
    ''' </summary>
    Dim ck_CloseSN As Boolean = True
    ''' <summary>
    ''' Set True after this call inserts a row, so the next loop pass writes the stamps back.
    ''' </summary>
    Dim ck_newMachine As Boolean
    ''' <summary>
    ''' Timing examples for a cached serial: last seen 30 seconds ago, nothing is written; 3 minutes
    ''' ago, the stamps are written back; 15 minutes ago, they are written and reloaded, if
    ''' Check_Status is False. An uncached serial is loaded into Me, which is returned whether or
    ''' not it validated.
    ''' </summary>
    Public Function ProcessCheckMachine(SN As String, DBSERVER As C_DataBase) As C_Machine
        If Mem.ContainsKey(SN) Then
            Dim xMach As C_Machine = Mem.Item(SN)
            Try
                If Date.Now.Subtract(xMach.LastTime).TotalMinutes >= 1 And Date.Now.Subtract(xMach.LastTime).TotalMinutes <= 10 Then
                    Dim xCon As New connExecute(DBSERVER.C_ConStr)
                    xCon.Open()
                    xCon.cmdConnection()
                    ' Update failures are swallowed, so LastTime still advances and the next write
                    ' waits another minute.
                    xCon.sqlStr = " update ZFM_Machine set Last_Time= getdate()," & _
                            "ATTLOGStamp='" & SqlText(xMach.ATTLOGStamp) & "'," & _
                            "OPERLOGStamp='" & SqlText(xMach.OPERLOGStamp) & "'," & _
                            "PHOTOStamp='" & SqlText(xMach.PHOTOStamp) & "'," & _
                            "USERINFOStamp='" & SqlText(xMach.USERINFOStamp) & "'," & _
                            "BIODATAStamp='" & SqlText(xMach.BIODATAStamp) & "' where SN ='" & SqlText(SN) & "' "
                    xCon.cmdTxt()
                    Try
                        xCon.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                    xCon.Close()
                    xMach.LastTime = Date.Now
                    Check_Status = False
                ElseIf Date.Now.Subtract(xMach.LastTime).TotalMinutes > 10 Then
                    If Check_Status = False Then
                        Dim xCon As New connExecute(DBSERVER.C_ConStr)
                        xCon.Open()
                        xCon.cmdConnection()
                        xCon.sqlStr = " update ZFM_Machine set Last_Time= getdate()," & _
                         "ATTLOGStamp='" & SqlText(xMach.ATTLOGStamp) & "'," & _
                         "OPERLOGStamp='" & SqlText(xMach.OPERLOGStamp) & "'," & _
                         "PHOTOStamp='" & SqlText(xMach.PHOTOStamp) & "'," & _
                         "USERINFOStamp='" & SqlText(xMach.USERINFOStamp) & "'," & _
                         "BIODATAStamp='" & SqlText(xMach.BIODATAStamp) & "'  where SN ='" & SqlText(SN) & "' "
                        xCon.cmdTxt()
                        Try
                            xCon.ExecuteNonQuery()
                        Catch ex As Exception
                        End Try
                        Dim rs As IDataReader = xCon.ExecuteReader("select * from ZFM_Machine with(nolock) where SN='" & SqlText(SN) & "'", Nothing, CommandBehavior.Default)
                        While rs.Read
                            xMach.ATTLOGStamp = rs("ATTLOGStamp") & ""
                            xMach.OPERLOGStamp = rs("OPERLOGStamp") & ""
                            xMach.PHOTOStamp = rs("PHOTOStamp") & ""
                            xMach.USERINFOStamp = rs("USERINFOStamp") & ""
                            xMach.BIODATAStamp = rs("BIODATAStamp") & ""
                        End While
                        xCon.Close()
                        Check_Status = True
                    End If
                    ' Reset even when Check_Status was True and nothing was written, so a call one
                    ' minute later takes the write-back branch.
                    xMach.LastTime = Date.Now
                End If
            Catch ex As Exception
                ' Any error is logged, and the cached object is still returned.
                Main.WriteError_To_Listbox(SN & "-->Manchine:Mem:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            Return xMach
        Else
            Dim newMach As Boolean = False
            Dim xCon As New connExecute(DBSERVER.C_ConStr)
            Dim sw As New Text.StringBuilder
            xCon.Open()
            Try
                ck_newMachine = False
                ' A first pass that finds no row inserts a default row and loops; the second pass
                ' then finds it and exits. If the insert throws, the exception reaches the outer
                ' catch.
                While True
                    Dim rs As IDataReader = xCon.ExecuteReader("select * from ZFM_Machine where SN='" & SqlText(SN) & "'", Nothing, CommandBehavior.Default)
                    While rs.Read
                        newMach = True
                        MachID = rs("MachID") & ""
                        SN_Code = rs("SN_Code") & ""
                        LastTime = Date.Now
                        ATTLOGStamp = rs("ATTLOGStamp") & ""
                        OPERLOGStamp = rs("OPERLOGStamp") & ""
                        PHOTOStamp = rs("PHOTOStamp") & ""
                        USERINFOStamp = rs("USERINFOStamp") & ""
                        BIODATAStamp = rs("BIODATAStamp") & ""
                        ManchinName = Trim(rs("MachName") & "")
                        Check_Status = False
                        deviceType = rs("DeviceType") & ""
                        ' Each optional column has its own Try, so a missing column or a value
                        ' that won't convert falls back to that field's default.
                        Try
                            isNotFaceRegconize = rs("isNotFaceRegconize")
                        Catch ex As Exception
                            isNotFaceRegconize = False
                        End Try
                        Try
                            chkNewFW = rs("chkNewFW")
                        Catch ex As Exception
                            chkNewFW = True
                        End Try
                        Try
                            inbio = rs("inbio")
                        Catch ex As Exception
                            inbio = False
                        End Try
                        Try
                            chkNotUploadPhoto = rs("chkNotUploadPhoto")
                        Catch ex As Exception
                            chkNotUploadPhoto = False
                        End Try
                        Try
                            Timezone = rs("Timezone")
                        Catch ex As Exception
                            Timezone = 7
                        End Try
                    End While
                    rs.Close()
                    ' Runs only on the pass after an insert, writing the just-loaded stamps back.
                    If newMach And ck_newMachine Then
                        xCon.sqlStr = " update ZFM_Machine set Last_Time= getdate()," & _
                             "ATTLOGStamp='" & SqlText(ATTLOGStamp) & "' ," & _
                              "OPERLOGStamp='" & SqlText(OPERLOGStamp) & "'," & _
                              "PHOTOStamp='" & SqlText(PHOTOStamp) & "'," & _
                              "USERINFOStamp='" & SqlText(USERINFOStamp) & "'," & _
                              "BIODATAStamp='" & SqlText(BIODATAStamp) & "' where SN ='" & SqlText(SN) & "' "
                        xCon.cmdTxt()
                        Try
                            xCon.ExecuteNonQuery()
                        Catch ex As Exception
                        End Try
                    End If
                    If newMach = True Then
                        Exit While
                    End If

                    ' The new row uses the serial as both MachName and SN, with an empty SN_Code,
                    ' empty stamps, chkNewFW 1 and timezone 7. With ck_CloseSN on, it therefore
                    ' fails validation until SN_Code is filled in.
                    xCon.sqlStr = " insert into ZFM_Machine(MachName,SN,SN_Code,Last_Time,ATTLOGStamp,OPERLOGStamp,PHOTOStamp,USERINFOStamp,BIODATAStamp,chkNewFW,timezone) values('" & SqlText(SN) & "','" & SqlText(SN) & "','',getdate(),'','','','','',1,7)"
                    xCon.cmdTxt()
                    Try
                        xCon.ExecuteNonQuery()
                    Catch ex As Exception
                        ' Without the row the select would never end the loop, so the outer
                        ' catch logs the failure instead.
                        Throw
                    End Try
                    MachID = ""
                    SN_Code = ""
                    ATTLOGStamp = ""
                    Check_Status = False
                    ck_newMachine = True
                End While
                If ck_CloseSN Then
                    If SN_Code = "" Then
                        IsValidate = False
                    Else
                        Try
                            ' For a 19-character serial, the first three characters are dropped
                            ' and every 0 becomes 1. For example, ABC0000000000001234 gives
                            ' 1111111111111234, which must equal the decrypted SN_Code.
                            If SN.Length = 19 Then
                                If SN.Substring(3).Replace("0", "1") = H_Lock_SN.Decrypt(SN_Code) Then
                                    IsValidate = True
                                Else
                                    IsValidate = False
                                End If
                            Else
                                ' For other lengths, digits are kept, each non-digit becomes 0,
                                ' and then every 0 becomes 1. For example, AB12C0 gives 001200 and
                                ' then 111211.
                                Dim OldSN As String = ""
                                For Each ch As Char In SN.ToCharArray
                                    If IsNumeric(ch) Then
                                        If OldSN = "" Then
                                            OldSN = CStr(ch)
                                        Else
                                            OldSN &= CStr(ch)
                                        End If
                                    Else
                                        If OldSN = "" Then
                                            OldSN = ch.ToString.Replace(CStr(ch), "0")
                                        Else
                                            OldSN &= ch.ToString.Replace(CStr(ch), "0")
                                        End If
                                    End If
                                Next
                                If OldSN.Replace("0", "1") = H_Lock_SN.Decrypt(SN_Code) Then
                                    IsValidate = True
                                Else
                                    IsValidate = False
                                End If
                            End If

                        Catch ex As Exception
                            IsValidate = False
                        End Try
                    End If
                Else
                    IsValidate = True
                End If

                TimeCheckInfo = Now
                TimeCheckRETime = Now
                SetTimeACC = Now
                TimeCheckInFo_Start = False
                ' A valid machine is cached and its stamps are written. An invalid one only has
                ' Last_Time updated and is not cached, so each later call repeats the database
                ' load.
                If IsValidate Then
                    ' If the serial is already in Mem, Add throws and the outer catch logs it,
                    ' skipping the connect log and the update.
                    Mem.Add(SN, Me)
                    Main.WriteError_To_Listbox(Mem.Count & ":" & SN & ":" & ManchinName & "--> Connect : " & Format(Now, "dd-MMM-yyy HH:mm "))
                    xCon.sqlStr = " update ZFM_Machine set Last_Time= getdate()," & _
                        "ATTLOGStamp='" & SqlText(ATTLOGStamp) & "' ," & _
                         "OPERLOGStamp='" & SqlText(OPERLOGStamp) & "'," & _
                         "PHOTOStamp='" & SqlText(PHOTOStamp) & "'," & _
                         "USERINFOStamp='" & SqlText(USERINFOStamp) & "'," & _
                         "BIODATAStamp='" & SqlText(BIODATAStamp) & "'  where SN ='" & SqlText(SN) & "' "
                    xCon.cmdTxt()
                    Try
                        xCon.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                Else
                    xCon.sqlStr = " update ZFM_Machine set Last_Time= getdate()  where SN ='" & SqlText(SN) & "' "
                    xCon.cmdTxt()
                    Try
                        xCon.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                End If

            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Manchine:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            ' Closed on both outcomes. The caller reads IsValidate on the returned object.
            xCon.Close()
            Return Me
        End If
    End Function
End Class
