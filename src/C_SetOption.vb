''' <summary>
''' Takes a device message, cuts off the body after the first blank line and walks it line by line,
''' passing each option line to a saver chosen by the key it contains. Machine options (lock and
''' reader counts, IP, firmware, names) update the ZFM_Machine row and then add any missing ZFP_Door
''' and ZFP_Reader rows. Door1 settings update ZFP_Door. The temperature-detection flag updates
''' ZFM_Machine and, when it is on, copies matching keys into ZFP_ConfigTemp. Every write is keyed
''' by the public MachID, which the caller sets before calling Devicecmd_Process. Errors go to the
''' Mainserver form's list box or to a file under ErrorFile that holds the raw buffer.
''' </summary>
Public Class C_SetOption
    Dim TmpNameSQL As String
    Dim dr As DataRow
    ''' <summary>
    ''' Set by the caller. MachID picks the database rows that every save touches, and SN prefixes
    ''' each log line and error-file name.
    ''' </summary>
    Public SN, MachID, DeviceType As String

    Dim sb As System.Text.StringBuilder
    Dim sbCmd_ID As System.Text.StringBuilder
    Dim sbMach As System.Text.StringBuilder
    Dim CountAtLog As Int32
    Dim Main As Mainserver ' ประกาศรับ Form1 มาเพื่อใช้ตัวแปร Propertie
    Dim MemDB As C_DataBase
    Public inbio As Boolean = False
    ''' <summary>
    ''' Keeps the form used for error logging and the C_DataBase whose C_ConStr opens every
    ''' connection made here.
    ''' </summary>
    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        MyBase.New()
        Main = xMain 'set ค่าตัวแปร Form1 ไปไว้ตัวแปรภายใน
        MemDB = xMemDB
    End Sub
    ''' <summary>
    ''' Raw buffer from the latest Devicecmd_Process call. Devprocess dumps it to a file on error,
    ''' and its exception handler puts the error text in front of it.
    ''' </summary>
    Dim temp As String
    ''' <summary>
    ''' Entry point for one device message. It stores the raw text for error dumps, extracts the
    ''' body and hands the trimmed body to Devprocess.
    ''' </summary>
    Public Sub Devicecmd_Process(ByVal sBuffer As String)
        temp = sBuffer
        Dim CMD_INFO As String
        Dim i As Integer
        Try
            ' The body starts after the first CRLF CRLF pair, searched from index 1, and the +4
            ' skips those four characters. If no pair exists, i is -1 and the body is taken from
            ' index 3.
            i = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            CMD_INFO = sBuffer.Substring(i + 4)


        Catch ex As Exception
            ' A buffer too short for the substring ends up here; it is logged and nothing is
            ' saved.
            Main.WriteError_To_Listbox(SN & "-->Device:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            Exit Sub
        End Try
        sb = New System.Text.StringBuilder
        sbCmd_ID = New System.Text.StringBuilder
        CountAtLog = 1


        Devprocess(CMD_INFO.Trim)

    End Sub
    ''' <summary>
    ''' Handles a line carrying machine info. It pulls six values out by key, writes them to the
    ''' machine row, then calls UpdateDoor with the lock and reader counts.
    ''' </summary>
    Public Sub saveSetOption(ByVal Datainfo As String)
        Dim SQLStr As String = ""
        Try


            Dim DeviceName As String = ""
            Dim Locknumber As String = ""
            Dim Readernumber As String = ""
            Dim IPAddress As String = ""
            Dim FWVer As String = ""
            Dim DevName As String = ""
            Dim DevFP As String = ""
            ' InStr is 1-based and returns 0 when the key is absent, and Nothing compares as 0, so
            ' this tests for presence. The value runs from after the key to the next comma:
            ' "LockCount=2,ReaderCount=4" gives "2". A failed parse leaves the value empty.
            If InStr(Datainfo, "LockCount=") > Nothing Then
                Try
                    Locknumber = Datainfo.Substring(Datainfo.IndexOf("LockCount=") + 10)
                    Locknumber = Locknumber.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "ReaderCount=") > Nothing Then
                Try
                    Readernumber = Datainfo.Substring(Datainfo.IndexOf("ReaderCount=") + 12)
                    Readernumber = Readernumber.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            ' The key includes its tilde, so only "~DeviceName=" matches, and a bare DeviceName=
            ' is ignored.
            If InStr(Datainfo, "~DeviceName=") > Nothing Then
                Try
                    DevName = Datainfo.Substring(Datainfo.IndexOf("~DeviceName=") + 12)
                    DevName = DevName.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "~ZKFPVersion=") > Nothing Then
                Try
                    DevFP = Datainfo.Substring(Datainfo.IndexOf("~ZKFPVersion=") + 13)
                    DevFP = DevFP.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "FirmVer=") > Nothing Then
                Try
                    FWVer = Datainfo.Substring(Datainfo.IndexOf("FirmVer=") + 8)
                    FWVer = FWVer.Split(",")(0)

                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "IPAddress=") > Nothing Then
                Try
                    IPAddress = Datainfo.Substring(Datainfo.IndexOf("IPAddress=") + 10)
                    IPAddress = IPAddress.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            ' Every value is sent as a string. Keys absent from the line are still written, as
            ' empty strings.
            SQLStr = "update ZFM_Machine set LockCount=@LockCount,ReaderCount=@ReaderCount, " & _
                "IPAddress=@IPAddress,FWVersion=@FWVersion,DeviceName=@DeviceName,FPVersion=@FPVersion where MachID = @MachID "

            Dim local As New SqlClient.SqlConnection(MemDB.C_ConStr)
            local.Open()
            ' This local named Main hides the form field inside the Try block, which is why the
            ' inner handler logs through Me.Main. The outer Catch is outside that scope and
            ' reaches the field directly.
            Dim Main As New SqlClient.SqlCommand(SQLStr, local)
            Main.Parameters.AddWithValue("@LockCount", Locknumber)
            Main.Parameters.AddWithValue("@ReaderCount", Readernumber)
            Main.Parameters.AddWithValue("@IPAddress", IPAddress)
            Main.Parameters.AddWithValue("@FWVersion", FWVer)
            Main.Parameters.AddWithValue("@DeviceName", DevName)
            Main.Parameters.AddWithValue("@FPVersion", DevFP)
            Main.Parameters.AddWithValue("@MachID", MachID)

            ' A failed update is logged, but UpdateDoor still runs with the parsed counts.
            Try
                Main.ExecuteNonQuery()
            Catch ex As Exception
                Me.Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            local.Close()
            UpdateDoor(Locknumber, Readernumber)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Creates the door and reader rows implied by the counts, but only when the machine row
    ''' exists. Rows that already exist keep their settings.
    ''' </summary>
    Public Sub UpdateDoor(ByVal LockCount As String, ByVal ReaderCount As String)
        Dim Conn As New SqlClient.SqlConnection(MemDB.C_ConStr)
        Try
            Dim dt As New DataTable
            ' Val(MachID & "") turns an empty or non-numeric id into 0, so only a number is placed
            ' in the concatenated SQL. Fill opens and closes the connection itself, and Conn is
            ' opened explicitly only when the row is found.
            Dim dap As New SqlClient.SqlDataAdapter("select MachID,MachName,SN,IPAddress from ZFM_Machine Where MachID=" & Val(MachID & "") & "", Conn)
            dap.Fill(dt)
            If dt.Rows.Count > 0 Then
                Conn.Open()
                Try
                    Dim sqlstr2 As String = " update ZFM_Machine set LockCount=@LockCount,ReaderCount=@ReaderCount where MachID=" & Val(MachID & "") & " "
                    Dim cm2 As New SqlClient.SqlCommand(sqlstr2, Conn)
                    cm2.Parameters.AddWithValue("@LockCount", LockCount)
                    cm2.Parameters.AddWithValue("@ReaderCount", ReaderCount)
                    cm2.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                ' Declared outside the door loop, so reader numbers keep counting across doors
                ' rather than restarting at 1 for each door.
                Dim ReaderID As Integer = 0
                ' Val("") is 0, so an empty LockCount runs no iterations, and the division below
                ' is never reached with a zero lock count.
                For i As Integer = 1 To Val(LockCount)
                    Dim DoorName As String = ""
                    ' A door is named after the machine name, or after the IP address when the
                    ' name is empty, followed by its number, for example "Gate - 1".
                    If dt.Rows(0)("MachName") & "" <> "" Then
                        DoorName = dt.Rows(0)("MachName") & "" & " - " & i
                    Else
                        DoorName = dt.Rows(0)("IPAddress") & "" & " - " & i

                    End If
                    Dim dtad As New DataTable
                    Dim dapad As New SqlClient.SqlDataAdapter("select MachID from ZFP_Door where MachID=" & Val(MachID & "") & " and DoorNo=" & i & " ", Conn)
                    dapad.Fill(dtad)
                    ' Only missing doors are inserted, with fixed defaults for duration, sensor
                    ' delay, verify mode and time zones. Insert failures are ignored.
                    If dtad.Rows.Count = 0 Then
                        Try
                            Dim sqlstradmin As String = "insert into ZFP_Door(MachID,DoorNo,LockOpenDuration,Sensor_delay,VerifyMode,DoorActiveTimeZone,DoorPassageModeTimeZone,DoorSensorType,DoorName) "
                            sqlstradmin = sqlstradmin & " values(" & Val(MachID & "") & "," & i & ",5,15,0,1,0,0,@DoorName) "

                            Dim cmadmin As New SqlClient.SqlCommand(sqlstradmin, Conn)
                            cmadmin.Parameters.AddWithValue("@DoorName", DoorName)
                            cmadmin.ExecuteNonQuery()
                        Catch ex As Exception

                        End Try
                    End If
                    ' Readers per door use integer division. With LockCount 2 and ReaderCount 4,
                    ' each door gets 2: door 1 gets readers 1 In and 2 Out, and door 2 gets 3 In
                    ' and 4 Out. With 3 readers and 2 locks, each door gets 1, and reader 3 is
                    ' never created.
                    For k As Integer = 1 To Val(ReaderCount) \ Val(LockCount)
                        ReaderID += 1
                        Dim FromTo As String = ""
                        ' Odd numbers up to 7 are In and even numbers up to 8 are Out. Beyond 8,
                        ' FromTo stays empty and the reader name ends in " - ".
                        If ReaderID = 1 Or ReaderID = 3 Or ReaderID = 5 Or ReaderID = 7 Then FromTo = "In"
                        If ReaderID = 2 Or ReaderID = 4 Or ReaderID = 6 Or ReaderID = 8 Then FromTo = "Out"
                        Dim dta As New DataTable
                        Dim dap2 As New SqlClient.SqlDataAdapter("select MachID from ZFP_Reader Where MachID=" & Val(MachID & "") & " " & _
                                                                 "and DoorNo=" & i & " and ReaderNo=" & ReaderID & " ", Conn)
                        dap2.Fill(dta)
                        If dta.Rows.Count = 0 Then
                            Dim RName As String = DoorName & " - " & FromTo
                            Try

                                Dim sqlstr As String = " insert into ZFP_Reader(MachID,DoorNo,ReaderName,ReaderNo,ComType,InOutMode) "
                                sqlstr = sqlstr & " values(" & Val(MachID & "") & "," & i & ",@ReaderName," & ReaderID & ",1,@InOutMode) "

                                Dim cm As New SqlClient.SqlCommand(sqlstr, Conn)
                                cm.Parameters.AddWithValue("@ReaderName", RName)
                                cm.Parameters.AddWithValue("@InOutMode", FromTo)
                                cm.ExecuteNonQuery()
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                Next
                ' Closed only on the path where the machine row was found, because only that path
                ' opened it.
                Conn.Close()

            End If

        Catch ex As Exception
            Conn.Close()
            Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a line carrying Door1 settings. It parses six values the same way as saveSetOption
    ''' and writes them into ZFP_Door.
    ''' </summary>
    Public Sub saveGetOption(ByVal Datainfo As String)
        Dim SQLStr As String = ""
        Dim Conn As New SqlClient.SqlConnection(MemDB.C_ConStr)
        ' Opened outside the Try, so a failed Open is not logged here. It goes up to Devprocess's
        ' handler, which writes an error file.
        Conn.Open()
        Try
            Dim LockOpenDuration As String = ""
            Dim Sensor_delay As String = ""
            Dim Detector As String = ""
            Dim SensorType As String = ""
            Dim VerifyMode As String = ""
            Dim DoorActiveTimeZone As String = ""
            Dim DoorPassageModeTimeZone As String = ""
            ' Only Door1 keys are read.
            If InStr(Datainfo, "Door1Drivertime=") > Nothing Then
                Try
                    LockOpenDuration = Datainfo.Substring(Datainfo.IndexOf("Door1Drivertime=") + 16)
                    LockOpenDuration = LockOpenDuration.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "Door1Detectortime=") > Nothing Then
                Try
                    Sensor_delay = Datainfo.Substring(Datainfo.IndexOf("Door1Detectortime=") + 18)
                    Sensor_delay = Sensor_delay.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "Door1SensorType=") > Nothing Then
                Try
                    SensorType = Datainfo.Substring(Datainfo.IndexOf("Door1SensorType=") + 16)
                    SensorType = SensorType.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "Door1VerifyType=") > Nothing Then
                Try
                    VerifyMode = Datainfo.Substring(Datainfo.IndexOf("Door1VerifyType=") + 16)
                    VerifyMode = VerifyMode.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "Door1ValidTZ=") > Nothing Then
                Try
                    DoorActiveTimeZone = Datainfo.Substring(Datainfo.IndexOf("Door1ValidTZ=") + 13)
                    DoorActiveTimeZone = DoorActiveTimeZone.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            If InStr(Datainfo, "Door1KeepOpenTimeZone=") > Nothing Then
                Try
                    DoorPassageModeTimeZone = Datainfo.Substring(Datainfo.IndexOf("Door1KeepOpenTimeZone=") + 22)
                    DoorPassageModeTimeZone = DoorPassageModeTimeZone.Split(",")(0)
                Catch ex As Exception

                End Try
            End If
            ' The filter is MachID alone, so every door row of this machine receives the Door1
            ' values. Absent keys are written as empty strings.
            SQLStr = "update ZFP_Door set LockOpenDuration=@LockOpenDuration,Sensor_delay=@Sensor_delay, " & _
            "VerifyMode=@VerifyMode,DoorActiveTimeZone=@DoorActiveTimeZone,DoorPassageModeTimeZone=@DoorPassageModeTimeZone,DoorSensorType=@DoorSensorType where MachID = @MachID "
            If SQLStr <> "" Then
                Dim Main As New SqlClient.SqlCommand(SQLStr, Conn)
                Main.Parameters.AddWithValue("@LockOpenDuration", LockOpenDuration)
                Main.Parameters.AddWithValue("@Sensor_delay", Sensor_delay)
                Main.Parameters.AddWithValue("@VerifyMode", VerifyMode)
                Main.Parameters.AddWithValue("@DoorActiveTimeZone", DoorActiveTimeZone)
                Main.Parameters.AddWithValue("@DoorPassageModeTimeZone", DoorPassageModeTimeZone)
                Main.Parameters.AddWithValue("@DoorSensorType", SensorType)
                Main.Parameters.AddWithValue("@MachID", MachID)
                Main.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Door:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        Conn.Close()
    End Sub




    ''' <summary>
    ''' Stores the temperature-detection switch on the machine row. When the switch is on, it also
    ''' passes the whole line to UpdateInfo.
    ''' </summary>
    Public Sub saveIRTempDetectionFunOn(ByVal Datainfo As String)
        Dim Local As New SqlClient.SqlConnection(MemDB.C_ConStr)
        Local.Open()
        Try
            Dim SQLText As String = ""
            Dim Detector As String = ""
            Dim IRTempDetectionFunOn As Object = 0
            If InStr(Datainfo, "IRTempDetectionFunOn=") > Nothing Then
                Try
                    Detector = Datainfo.Substring(Datainfo.IndexOf("IRTempDetectionFunOn=") + 21)
                    Detector = Detector.Split(",")(0) & ""
                Catch ex As Exception
                    Detector = "0"
                End Try
            End If
            ' Only the exact text "1" turns the switch on. An absent key, a parse failure (set to
            ' "0") or any other text stores 0.
            If Detector = "1" Then
                IRTempDetectionFunOn = 1
            Else
                IRTempDetectionFunOn = 0
            End If

            ' The value can only be 0 or 1, so it is concatenated directly. The statement text is
            ' kept in the shared ModulClass.sqlStr.
            ModulClass.sqlStr = "update ZFM_Machine set IRTempDetectionFunOn=" & IRTempDetectionFunOn & " where MachID = @MachID "
            Dim Main As New SqlClient.SqlCommand(ModulClass.sqlStr, Local)
            Main.Parameters.AddWithValue("@MachID", MachID)
            Main.ExecuteNonQuery()
            ' This connection stays open while UpdateInfo runs on connections of its own.
            If IRTempDetectionFunOn = 1 Then
                UpdateInfo(Datainfo)
            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        Local.Close()
    End Sub
    ''' <summary>
    ''' Copies "~Key=Value" items from the line into this machine's ZFP_ConfigTemp row, creating the
    ''' row first when it is missing.
    ''' </summary>
    Public Sub UpdateInfo(ByVal Datainfo As String)
        Try
            Dim Datainfoarr() As String = Datainfo.Split(",")
            Dim Conn As New SqlClient.SqlConnection(MemDB.C_ConStr)
            Dim dt As DataTable
            Dim dap As SqlClient.SqlDataAdapter
            ' On the first pass with no row, a row holding only MachID is inserted on a separate
            ' connection and the loop selects again. A failed insert leaves the method. Once a row
            ' is found, it is filled and the loop ends.
            While (True)
                dt = New DataTable
                dap = New SqlClient.SqlDataAdapter("select MachID,EnalbeMaskDetection,EnableUnregisterPass,EnableTriggerAlarm,EnableWearMaskPass,IRTempUnit,IRTempCorrection,EnableNormalIRTempPass,IRTempThreshold,EnalbeIRTempDetection from ZFP_ConfigTemp Where MachID=@MachID ", Conn)
                dap.SelectCommand.Parameters.AddWithValue("@MachID", MachID)
                dap.Fill(dt)
                If dt.Rows.Count = 0 Then
                    Dim Conn2 As New SqlClient.SqlConnection(MemDB.C_ConStr)
                    Conn2.Open()
                    Try

                        Dim Main As New SqlClient.SqlCommand("insert into ZFP_ConfigTemp(MachID) values(@MachID)", Conn2)
                        Main.Parameters.AddWithValue("@MachID", MachID)
                        Main.ExecuteNonQuery()
                    Catch ex As Exception
                        Conn2.Close()
                        Exit Sub
                    End Try
                    Conn2.Close()
                Else
                    For Each line As String In Datainfoarr
                        Try

                            line = line.Replace("~", "")
                        Catch ex As Exception

                        End Try
                        Dim str() As String = line.Split("=")
                        Try
                            ' Items without "=" and keys that are not selected columns throw and
                            ' are skipped. For example, "~IRTempUnit=0" sets IRTempUnit to "0",
                            ' while an unknown key changes nothing.
                            dt.Rows(0)(str(0)) = str(1).Trim & ""
                        Catch ex As Exception

                        End Try
                    Next
                    Exit While
                End If

            End While

            ' SqlCommandBuilder derives the UPDATE from the adapter's SELECT and the table's key
            ' information. Update then writes back the changed row filled in the loop above.
            Dim cmd As New SqlClient.SqlCommandBuilder(dap)
            dap.Update(dt)

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->C_SetOption:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Line counter for Devprocess, reset at each call.
    ''' </summary>
    Dim iLoop As Integer = 0
    ''' <summary>
    ''' Splits the body into lines and sends each one to every saver whose key it contains. The
    ''' number of lines is capped to bound the work done for one message.
    ''' </summary>
    Public Sub Devprocess(ByVal sBuffer As String)
        iLoop = 0

        Try


            ' The body is split on LF only, so a trailing CR stays on each line; the Trim checks
            ' treat CR-only lines as blank.
            Dim Element As String() = sBuffer.Split(vbLf)
            For Each line As String In Element
                iLoop += 1
                ' Blank lines count too. After 500 lines it logs, writes the raw buffer to a
                ' timestamped file under ErrorFile and stops. Lines already handled stay saved.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Device Loop Error ")
                    Dim filename As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDeviceOverLoop" & SN & ".txt"

                    System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8) ' เปิดไฟล์ log วัน เดือน ปี ชั่วโมง นาที
                    Exit Sub
                End If
                If line.Trim = "" Then Continue For


                If line.Trim.Length = Nothing Then Continue For
                ' IndexOf > 0 requires the key to appear after the first character, so a line that
                ' begins with the key at index 0 is not sent. A line holding several keys goes to
                ' each matching saver in this order.
                If line.IndexOf("LockCount") > 0 Then
                    saveSetOption(line)
                End If
                If line.IndexOf("Door1Detectortime") > 0 Then

                    saveGetOption(line)
                End If
                If line.IndexOf("IRTempDetectionFunOn=") > 0 Then
                    saveIRTempDetectionFunOn(line)
                End If

            Next

            Exit Sub
        Catch ex As Exception
            ' Errors not handled inside the savers end up here. The file gets the message, the
            ' stack trace and the raw buffer, and temp keeps that prefix afterwards.
            Dim filename As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDevprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(filename, temp & vbCrLf, System.Text.Encoding.UTF8) ' เปิดไฟล์ log วัน เดือน ปี ชั่วโมง นาที

        End Try



    End Sub

End Class
