Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.IO.Ports
Public Class Client_Tcp
    Dim PathofImage As String = ""
    Dim sMimeType1 As String = "text/plain"
    ''' <summary>
    ''' Holds everything after the first "SN=" of the latest request, including any trailing query
    ''' text and headers. getSNNew reduces it to the bare serial held in the local MachSN.
    ''' </summary>
    Dim machineSN As String
    Dim SN As String
    Dim sHttpVersion As String = ""

    ''' <summary>
    ''' Owning server form. Every handler logs through it, and the getrequest branch reads pending
    ''' manual commands from its TextBox2 and CmdPhoto.
    ''' </summary>
    Dim Main As Mainserver
    Public Replay As String
    ''' <summary>
    ''' Cached machine state for this instance. Each handler replaces it with the object that
    ''' ProcessCheckMachine returns, so stamps, device type, timezone and timers read later in the
    ''' same call all come from that lookup.
    ''' </summary>
    Dim ck_manchine As C_Machine

    ''' <summary>
    ''' Must be assigned by the caller before Analysis runs. Send and SendDate set its status and
    ''' headers, write the body and close its stream.
    ''' </summary>
    Public response As System.Net.HttpListenerResponse
    Dim ck_ManchineRegister As C_Server
    ''' <summary>
    ''' Reassigned in Analysis for every request and again by the ConfigDatabase clear in
    ''' ProcessLineNotify.
    ''' </summary>
    Dim xDataBase As C_DataBase
    ''' <summary>
    ''' Creates a first C_Machine so that the first ProcessCheckMachine call has an instance to run
    ''' on. That call returns the object that replaces it.
    ''' </summary>
    Sub New(ByVal xMain As Mainserver)
        Main = xMain
        ck_manchine = New C_Machine(Main)
    End Sub


    ''' <summary>
    ''' Entry point for one decoded request. It answers Line-clear calls at once, then resolves the
    ''' machine serial and its database, and then tests each URL marker in turn. The marker tests
    ''' are separate If blocks, not ElseIf, so a buffer that holds two markers runs both handlers.
    ''' Each handler except devicecmdProcess writes the reply itself through Send.
    ''' </summary>
    Public Sub Analysis(ByVal bReceive As Byte())
        Dim sBuffer As String = ""
        Dim DBName As String = ""
        Dim ConStr As String = ""

        Dim xMemDB As New C_DataBase(Main)
        Try
            ' On failure the error and the partial buffer are logged, and the method returns
            ' without writing any reply.
            sBuffer = System.Text.Encoding.UTF8.GetString(bReceive)

        Catch ex As Exception
            Main.WriteError_To_Listbox("Analysis:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & sBuffer)
            Exit Sub
        End Try
        ' IndexOf must be above 0, so a marker at the very start does not count. Request text
        ' begins with the HTTP method, so a real marker never sits at index 0. The reply "OK" is
        ' written before the clear runs, so a slow or failing clear does not delay the device.
        If sBuffer.IndexOf("Line/clr_Line") > 0 Then
            Send("OK", False, True, "acc", 7)
            ProcessLineNotify(bReceive)

            Main.WriteError_To_Listbox("Clr Line : " & sBuffer)
            Exit Sub
        End If

        Dim MachSN As String = ""


        ' Example: for "GET /iclock/cdata?SN=AB12&options=all HTTP/1.1", machineSN becomes
        ' "AB12&options=all HTTP/1.1" plus whatever follows, and getSNNew fills MachSN from it.
        ' Without "SN=", MachSN stays "", and the handlers that check SN log an error and return.
        If InStr(sBuffer, "SN=") > 0 Then
            machineSN = sBuffer.Substring(sBuffer.IndexOf("SN=") + 3)
            getSNNew(machineSN, MachSN)
        End If


        ' With more than one in-memory database, the serial is looked up in the machine
        ' registration to find its database name and connection string. With zero or one entry,
        ' the single configuration in ModulClass is used for every machine.
        If C_DataBase.MemDB.Values.Count > 1 Then

            ck_ManchineRegister = New C_Server
            Dim xMachineRegister As New C_Server

            ' An empty TDBName means the serial is not registered. The machine still gets "OK",
            ' and the method stops before any database or handler work.
            xMachineRegister = ck_ManchineRegister.CheckMachineREG(MachSN)
            DBName = xMachineRegister.TDBName
            ConStr = xMachineRegister.C_ConStr
            If xMachineRegister.TDBName = "" Then
                Main.WriteError_To_Listbox(MachSN & "--> ไม่มีในระบบ")
                Send("OK", False, True, "acc", 7)

                Exit Sub
            Else
                Main.WriteError_To_Listbox(MachSN & "--> มีในระบบ [" & xMachineRegister.TDBName & "]")

            End If

        Else
            DBName = ModulClass.TDBName
            ConStr = ModulClass.xConRegisty

        End If

        ' The database object from CheckDataBase replaces the placeholder xMemDB created at the
        ' top. That object is the one handed to every handler below.
        xDataBase = New C_DataBase(Main)
        xMemDB = xDataBase.CheckDataBase(DBName, ConStr)


        ' Each handler has its own Try, so an exception in one is logged with the serial and does
        ' not stop the marker tests that follow.
        If sBuffer.IndexOf("cdata?") > 0 Then
            Try
                cdataProcess(bReceive, MachSN, DBName, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(MachSN & "-->Receive cdata:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try

        End If
        If sBuffer.IndexOf("registry?") > 0 Then
            Try
                registry(bReceive, MachSN, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(MachSN & "-->Receive registry:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try

        End If
        If sBuffer.IndexOf("push?") > 0 Then
            Main.WriteText_To_Listbox(MachSN & " Receive push|" & sBuffer)
            Try
                push(bReceive, MachSN, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(MachSN & "-->Receive registry:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try
        End If
        If sBuffer.IndexOf("getrequest?") > 0 Then

            ' A manual command typed on the form, or a queued photo command, is sent in place of
            ' the normal getrequest processing. The first device to poll after the command is
            ' entered receives it.
            If Main.TextBox2.Text <> "" Or Main.CmdPhoto <> "" Then
                Main.WriteText_To_Listbox(MachSN & " Receive getrequest|" & sBuffer & " " & Now)
                Dim sResponseSend = Main.TextBox2.Text
                Dim sWriteShow = ""

                ' CmdPhoto is used only when TextBox2 is blank, and it is cleared as soon as it is
                ' taken, so it goes out once. Only the text before "content=" is logged, to keep
                ' the payload out of the list.
                If sResponseSend.Trim = "" And Main.CmdPhoto <> "" Then
                    sResponseSend = Main.CmdPhoto
                    Main.CmdPhoto = ""
                    sWriteShow = sResponseSend.Substring(0, sResponseSend.ToLower.IndexOf("content="))
                Else
                    sWriteShow = sResponseSend
                End If

                ' Reached when TextBox2 holds only spaces and CmdPhoto is empty. The outer test
                ' passes on the untrimmed text, but the Trim here finds nothing, so the reply
                ' falls back to "OK".
                If sResponseSend.Trim = "" Then
                    sResponseSend = "OK"
                    sWriteShow = "OK"
                End If
                ' The fixed flags here give a UTF-8 body with no extra headers, whatever the
                ' machine's own settings.
                Send(sResponseSend, False, True, "acc", 7)
                ' TextBox2 is cleared only after something other than "OK" was sent. When CmdPhoto
                ' was used, TextBox2 was already blank.
                If sResponseSend <> "OK" Then
                    Main.WriteText_To_Listbox("Send|" & sWriteShow)
                    Main.TextBox2.Text = ""

                End If
            Else
                ' CheckBox1 turns on logging of routine polls. Without it, ordinary getrequest
                ' traffic is not written to the list.
                If Main.CheckBox1.Checked = True Then
                    Main.WriteText_To_Listbox(MachSN & " Receive getrequest|" & sBuffer & " " & Now)

                End If

                Try
                    getrequestProcess(bReceive, MachSN, DBName, xMemDB)

                Catch ex As Exception
                    Main.WriteError_To_Listbox(MachSN & "-->Receive getrequest:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

                End Try
            End If

        End If
        If sBuffer.IndexOf("querydata?") > 0 Then

            Try
                querydata(bReceive, MachSN, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(MachSN & "-->Receive cdata:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try

        End If


        ' getrequestProcess writes the reply, carrying the next queued commands. devicecmdProcess
        ' then only records the device's command result and writes nothing.
        If sBuffer.IndexOf("devicecmd?") > 0 Then
            Main.WriteText_To_Listbox(MachSN & " Receive devicecmd|" & sBuffer)
            Try
                getrequestProcess(bReceive, MachSN, DBName, xMemDB)
                devicecmdProcess(bReceive, MachSN, xMemDB)

            Catch ex As Exception
                Main.WriteError_To_Listbox(MachSN & "-->Receive devicecmd:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try

        End If

        ' An fdata request is answered exactly like a getrequest poll.
        If sBuffer.IndexOf("fdata?") > 0 Then
            Main.WriteText_To_Listbox(MachSN & " Receive fdata|" & sBuffer)
            Try
                getrequestProcess(bReceive, MachSN, DBName, xMemDB)

            Catch ex As Exception
                Main.WriteError_To_Listbox(MachSN & "-->Receive fdata:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try
        End If


        ' Answers from the current ck_manchine fields without refreshing them. The values come
        ' from an earlier handler on this instance, or from the C_Machine made in the constructor.
        If sBuffer.IndexOf("ping?") > 0 Then
            Main.WriteText_To_Listbox(MachSN & " Receive ping|" & sBuffer)
            Send("OK", ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)

        End If
        If sBuffer.IndexOf("rtdata?") > 0 Then
            Main.WriteText_To_Listbox(MachSN & " Receive rtdata|" & sBuffer)

            ' Refreshes the machine first, so the timezone and device flags used below belong to
            ' this serial.
            ck_manchine = ck_manchine.ProcessCheckMachine(MachSN, xMemDB)

            ' Rebuilding from its parts drops the fractional seconds of Now. Subtracting 420
            ' minutes then shifts the value back seven hours before it is encoded.
            Dim datenow As New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)
            '+0700(min)
            datenow = datenow.AddMinutes(-420)

            ' The {0} placeholder takes the machine timezone: a Timezone of 7 yields
            ' "ServerTZ=+0700".
            Dim ReturnTime As String = "DateTime=" & OldEncodeTime(datenow.Year, datenow.Month, datenow.Day, datenow.Hour, datenow.Minute, datenow.Second) & ",ServerTZ=+0{0}00"
            ReturnTime = String.Format(ReturnTime, ck_manchine.Timezone)
            Send(ReturnTime, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)


        End If
    End Sub

    ''' <summary>
    ''' Packs a date and time into seconds on a scale where every month has 31 days and every year
    ''' 372, counted from year 2000. For example, year 2001, month 2, day 3 at 04:05:06 gives (372 +
    ''' 31 + 2) × 86400 + 14706 = 35006706. The sum is Integer arithmetic, so (year − 2000) of 67 or
    ''' more overflows. A year before 2000 gives a negative value, and CUInt then throws
    ''' OverflowException.
    ''' </summary>
    Private Function OldEncodeTime(ByVal year As Integer, _
                ByVal mon As Integer, _
                ByVal day As Integer, _
                ByVal hour As Integer, _
                ByVal min As Integer, _
                ByVal sec As Integer) As UInteger

        Dim d As UInteger
        d = CUInt(((year - 2000) * 12 * 31 + (mon - 1) * 31 + day - 1) * 86400 + (hour * 60 + min) * 60 + sec)

        Return (d)
    End Function
    ''' <summary>
    ''' The raw text is split on "/". Index 2 must be "clr_Line", index 3 is the target name, index
    ''' 4 is the action and index 5 is the item. A request with too few segments throws
    ''' IndexOutOfRangeException, which is logged. An unknown action does nothing.
    ''' </summary>
    Public Sub ProcessLineNotify(ByVal bReceive As Byte())
        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)
        Try
            Dim listFiles() As String = sBuffer.Split("/")
            Select Case listFiles(2)
                Case "clr_Line"
                    Dim xLine As New C_LineAPINotifyPlus
                    Select Case listFiles(4)
                        Case "ALL"
                            xLine.MEM_deleteDatabase(Trim(listFiles(3)))
                        Case "USER"
                            xLine.MEM_deleteUser(Trim(listFiles(3)), Trim(listFiles(5)))
                        Case "DEP"
                            xLine.MEM_deleteDepartmentName(Trim(listFiles(3)), Trim(listFiles(5)))
                        Case "MACHINE"
                            xLine.MEM_deleteMachine(Trim(listFiles(3)), Trim(listFiles(5)))
                        Case "ConfigDatabase"
                            xDataBase = New C_DataBase(Main)
                            xDataBase.ClearConfigDataBase(Trim(listFiles(3)), "")
                        Case "loadmachine"
                            ' Replacing ck_manchine discards the machine state this instance had
                            ' cached before segment 5 is cleared.
                            ck_manchine = New C_Machine(Main)
                            ck_manchine.ClearMachine(Trim(listFiles(5)))
                    End Select
            End Select


        Catch ex2 As Exception
            Main.WriteError_To_Listbox("Clr Line:" & ex2.Message & "|" & ex2.StackTrace)
        End Try


    End Sub
    ''' <summary>
    ''' Handles a device's command poll. A GET returns queued commands or, when none are queued,
    ''' timed housekeeping commands. A POST stores an attached photo or the reported FPVersion. The
    ''' method always ends in exactly one Send, unless the serial is empty or the machine lookup
    ''' fails.
    ''' </summary>
    Public Sub getrequestProcess(ByVal bReceive As Byte(), ByVal SN As String, ByVal xDB_Name As String, ByVal xMemDB As C_DataBase)
        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)

        Dim Response As String = ""
        sHttpVersion = ""

        Try

            ' Returns before any Send when the serial is missing.
            If SN = "" Then
                Main.WriteError_To_Listbox("SN ไม่ถูกต้อง " & Format(Now, "dd-MMM-yyy HH:mm "))
                Exit Sub
            End If
            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getrequestProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        Response = "OK"

        Try
            ' Any exception in this block, including a buffer too short for these Substring calls,
            ' is logged at the Catch below. Response then stays "OK" and is still sent.
            If sBuffer.Substring(0, 3) = "GET" Then
                ' In "GET /iclock/getrequest?SN=...", indices 0–3 are "GET " and 4–11 are
                ' "/iclock/", so "getrequest" occupies indices 12 to 21. A different path prefix
                ' fails this test and leaves "OK".
                If sBuffer.Substring(12, 10) = "getrequest" Then

                    ' INFO and options polls are answered with "OK" without loading any queued
                    ' commands.
                    If sBuffer.IndexOf("INFO") > 0 Then
                        Response = "OK"

                    ElseIf sBuffer.IndexOf("options") > 0 Then
                        Response = "OK"

                    Else


                        ' An unvalidated machine gets only "OK" and never receives queued
                        ' commands.
                        If ck_manchine.IsValidate = True Then
                            Dim ck_Comman As New C_LoadComman(Main, xMemDB)
                            ck_Comman.MachID = ck_manchine.MachID
                            ck_Comman.DeviceType = ck_manchine.deviceType
                            ck_Comman.isNotFaceRegconize = ck_manchine.isNotFaceRegconize
                            Response = ck_Comman.LoadComman()


                            ' Reset on every validated poll, and set again only when LoadComman
                            ' flagged a stamp clear. cdataProcess reads this value to decide which
                            ' stamps to blank, until the next poll overwrites it.
                            ck_manchine.Comman_Check = ""

                            If ck_Comman.CkClear_Stamp = True Then
                                ck_manchine.Comman_Check = ck_Comman.ckReStamp
                            End If


                            ' Housekeeping runs only when no commands were queued. There are four
                            ' tiers: a one-time start-up burst, counts every 30 minutes, a plain
                            ' "OK" every 5 hours, and otherwise a clock resync for "acc" devices.
                            If Response = "" Then
                                ' TimeCheckInFo_Start flips to True, so the start-up burst is sent
                                ' once per machine state object.
                                If ck_manchine.TimeCheckInFo_Start = False Then
                                    ck_manchine.TimeCheckInFo_Start = True
                                    Select Case ck_manchine.deviceType
                                        Case "acc"


                                            ' Commands are numbered C:1 upward and separated by
                                            ' three CRLF pairs. With Timezone 7 the first command
                                            ' reads "C:1:SET OPTIONS MachineTZ=+0700".
                                            Response += String.Format("C:1:SET OPTIONS MachineTZ=+0{0}00", ck_manchine.Timezone) & vbCrLf & vbCrLf & vbCrLf
                                            Response += "C:2:SET OPTIONS DateTime=" & SetDateTimeACC() & vbCrLf & vbCrLf & vbCrLf
                                            Response += "C:3:SET OPTIONS WGFmtWithSitecodeOn=1" & vbCrLf & vbCrLf & vbCrLf
                                            Response += "C:4:DATA QUERY tablename=transaction,fielddesc=*,filter=NewRecord" & vbCrLf & vbCrLf & vbCrLf
                                            Response += "C:5:DATA COUNT user" & vbCrLf & vbCrLf & vbCrLf
                                            Response += "C:6:DATA COUNT transaction" & vbCrLf & vbCrLf & vbCrLf
                                            ' FPVersion comes from a POST INFO handled further
                                            ' down. While it is still unknown (""), the template
                                            ' count falls back to templatev10.
                                            If ck_manchine.FPVersion = "10" Or ck_manchine.FPVersion = "" Then
                                                Response += "C:7:DATA COUNT templatev10" & vbCrLf & vbCrLf & vbCrLf
                                            Else
                                                Response += "C:7:DATA COUNT biodata Type=1" & vbCrLf & vbCrLf & vbCrLf
                                            End If
                                            Response += "C:8:GET OPTIONS ~DeviceName,FirmVer,LockCount,ReaderCount,~ZKFPVersion,IPAddress,~SerialNumber" & vbCrLf & vbCrLf & vbCrLf
                                            Response += "C:9:GET OPTIONS ~SerialNumber,ComPwd,PhotoFunOn,AutoServerFunOn,MaskDetectionFunOn,IRTempDetectionFunOn,EnalbeIRTempDetection,EnableNormalIRTempPass,EnalbeMaskDetection,EnableWearMaskPass,IRTempThreshold,IRTempUnit,EnableUnregisterPass,EnableTriggerAlarm,IRTempCorrection" & vbCrLf & vbCrLf & vbCrLf
                                            If ck_manchine.inbio = False Then
                                                Response += "C:10:DATA COUNT biophoto"

                                            End If

                                        Case Else


                                            ' For the Jalratro case nothing is added. Response
                                            ' stays empty and is turned into "OK" before sending.
                                            If xMemDB.Ck_Case = Type_Case.Jalratro Then

                                            Else
                                                Response += "C:1:INFO" & vbLf
                                            End If

                                    End Select



                                Else
                                    ' DateDiff in minutes counts minute boundaries crossed, so
                                    ' more than 30 means at least 31. TimeCheckInfo is updated
                                    ' only in this branch, not by the start-up burst.
                                    If DateDiff(DateInterval.Minute, ck_manchine.TimeCheckInfo, Now) > 30 Then
                                        Select Case ck_manchine.deviceType
                                            Case "acc"


                                                Response += "C:1:DATA COUNT user" & vbCrLf & vbCrLf & vbCrLf
                                                Response += "C:2:DATA COUNT transaction" & vbCrLf & vbCrLf & vbCrLf
                                                ' Unlike the start-up burst, an empty FPVersion here
                                                ' selects the biodata count.
                                                If ck_manchine.FPVersion = "10" Then
                                                    Response += "C:3:DATA COUNT templatev10" & vbCrLf & vbCrLf & vbCrLf
                                                Else
                                                    Response += "C:3:DATA COUNT biodata Type=1" & vbCrLf & vbCrLf & vbCrLf
                                                End If

                                                Response += "C:4:DATA COUNT biophoto"


                                            Case Else
                                                Response += "C:1:INFO" & vbLf
                                        End Select


                                        ck_manchine.TimeCheckInfo = Now
                                    Else
                                        ' Once more than 5 hour boundaries have passed, the only
                                        ' effect is to reset TimeCheckRETime and answer "OK". Both
                                        ' device-type branches reply the same way.
                                        If DateDiff(DateInterval.Hour, ck_manchine.TimeCheckRETime, Now) > 5 Then
                                            ck_manchine.TimeCheckRETime = Now
                                            Select Case ck_manchine.deviceType
                                                Case "acc"
                                                    Response = "OK"


                                                Case Else
                                                    Response = "OK"
                                            End Select

                                        Else

                                            Select Case ck_manchine.deviceType
                                                Case "acc"
                                                    ' The clock is resent at most once every two
                                                    ' minutes. It is also resent when SetTimeACC lies in
                                                    ' the future, for example after the host clock has
                                                    ' been moved back, because the two-minute test would
                                                    ' otherwise wait too long.
                                                    If DateDiff(DateInterval.Minute, ck_manchine.SetTimeACC, Now) >= 2 Then

                                                        Response += "C:1:SET OPTIONS DateTime=" & SetDateTimeACC()
                                                        ck_manchine.SetTimeACC = Now
                                                    Else

                                                        If Now < ck_manchine.SetTimeACC Then
                                                            Response += "C:1:SET OPTIONS DateTime=" & SetDateTimeACC()
                                                            ck_manchine.SetTimeACC = Now
                                                        Else
                                                            Response = "OK"
                                                        End If


                                                    End If

                                                Case Else
                                                    Response = "OK"
                                            End Select


                                        End If

                                    End If


                                End If

                            End If
                        Else
                            Response = "OK"
                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getrequestProcess:GET:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)


        End Try

        Try
            ' A POST may carry an attendance photo or the device INFO. The photo branch skips
            ' OPLOG uploads.
            If sBuffer.Substring(0, 4) = "POST" Then
                If sBuffer.IndexOf("Stamp", 1) > 0 Then
                    If sBuffer.IndexOf("Photo", 1) > 0 OrElse sBuffer.IndexOf("ATTPHOTO", 1) > 0 Then

                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then

                            ' The stamp is the run of digits right after "Stamp=". It is stored on
                            ' the machine before attpholog runs, so it advances even if storing
                            ' the photo fails.
                            Dim StampText As String = sBuffer.Substring(sBuffer.IndexOf("Stamp=") + 6)
                            Dim Stamp As String = ""
                            getnumber(StampText, Stamp)
                            ck_manchine.PHOTOStamp = Stamp
                            Dim ck As New C_Photo(Main, xMemDB)
                            ck.SN = SN
                            ck.attpholog(sBuffer, bReceive)

                        End If

                    End If
                End If
                ' Only the first two characters of the value are kept: "10" from a value that
                ' begins with "10". A shorter value makes Substring throw, and the empty Catch
                ' leaves the previous FPVersion unchanged.
                If sBuffer.IndexOf("INFO") > 0 Then
                    Try
                        If InStr(sBuffer, "FPVersion=") > 0 Then
                            Dim FPVersion As String = ""
                            getReturn(sBuffer.Substring(sBuffer.IndexOf("FPVersion=") + 10), FPVersion)
                            FPVersion = FPVersion.Substring(0, 2)
                            ck_manchine.FPVersion = FPVersion
                        End If
                    Catch ex As Exception

                    End Try
                End If


            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getrequestProcess:Pos:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

        End Try
        ' Empty means no queued or housekeeping command applied. "OK" is what the device receives
        ' in that case.
        If Response = "" Then
            Response = "OK"
        End If
        If Response <> "OK" Then
            Dim sWriteShow = ""
            Try

                ' Logs only the text before "content=", so command bodies with embedded data do
                ' not flood the list. If Response is short or unusual, the full text is logged
                ' instead.
                If Response.ToLower.IndexOf("content=") > 0 Then
                    sWriteShow = Response.Substring(0, Response.ToLower.IndexOf("content="))
                Else
                    sWriteShow = Response
                End If
            Catch ex As Exception
                sWriteShow = Response
            End Try

            Main.WriteText_To_Listbox(SN & " send|" & sWriteShow)
        End If

        Send(Response, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)

        Response = ""


    End Sub

    ''' <summary>
    ''' Current local time on the 31-day-month, 372-day-year scale from 2000 (see OldEncodeTime), as
    ''' an Integer. It is sent in the SET OPTIONS DateTime commands for "acc" devices.
    ''' </summary>
    Public Function SetDateTimeACC() As Integer
        Return (((Now.Year - 2000) * 12 * 31 + (Now.Month - 1) * 31 + (Now.Day - 1)) * 86400 + (((Now.Hour * 60 * 60) + (Now.Minute * 60) + (Now.Second))))


    End Function


    ''' <summary>
    ''' Same scale, six hours earlier, by subtracting 6 from the hour term. Before 06:00 that term
    ''' goes negative: at 02:00 it contributes −4 × 3600, which lands the total in the previous
    ''' day's range.
    ''' </summary>
    Public Function ReTime() As Integer
        Return (((Now.Year - 2000) * 12 * 31 + (Now.Month - 1) * 31 + (Now.Day - 1)) * 86400 + ((((Now.Hour - 6) * 60 * 60) + (Now.Minute * 60) + (Now.Second))))


    End Function

    ''' <summary>
    ''' Same scale, but the day term uses tomorrow's day of the month while year and month come from
    ''' today. On day 14 it encodes day 15.
    ''' </summary>
    Public Function ReTime2() As Integer
        Return (((Now.Year - 2000) * 12 * 31 + (Now.Month - 1) * 31 + (Now.AddDays(+1).Day - 1)) * 86400 + (((Now.Hour * 60 * 60) + (Now.Minute * 60) + (Now.Second))))


    End Function
    ''' <summary>
    ''' Same scale, with the day term taken from yesterday's day of the month.
    ''' </summary>
    Public Function ReTimePeriadDay() As Integer
        Return (((Now.Year - 2000) * 12 * 31 + (Now.Month - 1) * 31 + (Now.AddDays(-1).Day - 1)) * 86400 + (((Now.Hour * 60 * 60) + (Now.Minute * 60) + (Now.Second))))


    End Function


    ''' <summary>
    ''' Same scale, but the hour comes from Now minus 6 hours while the day term stays today's. At
    ''' 03:00 the hour term is 21.
    ''' </summary>
    Public Function ReTimePeriadHour() As Integer
        Return (((Now.Year - 2000) * 12 * 31 + (Now.Month - 1) * 31 + (Now.Day - 1)) * 86400 + (((Now.AddHours(-6).Hour * 60 * 60) + (Now.Minute * 60) + (Now.Second))))


    End Function


    ''' <summary>
    ''' Handles the main data channel. A GET is the device's start-up handshake and is answered with
    ''' upload stamps and push options. A POST carries attendance, operation, photo, biometric and
    ''' realtime records, which are stored, and whose stamps are saved only when storing succeeds.
    ''' </summary>
    Public Sub cdataProcess(ByVal bReceive As Byte(), ByVal SN As String, ByVal xDB_Name As String, ByVal xMemDB As C_DataBase)
        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)


        Try

            If SN = "" Then
                Main.WriteError_To_Listbox("SN ไม่ถูกต้อง " & Format(Now, "dd-MMM-yyy HH:mm "))
                Exit Sub
            End If
            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try


        Try

            ' The handshake reply tells the device where each upload stream stands. The values
            ' come from the stamps saved on the machine by earlier POSTs.
            If sBuffer.Substring(0, 3) = "GET" Then
                Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)

                Dim TimeZoneClock As String = ""
                Dim ATTLOGStamp As String = ""
                Dim OPERLOGStamp As String = ""
                Dim USERINFOStamp As String = ""
                Dim ATTPHOTOStamp As String = ""
                Dim BIODATAStamp As String = ""

                Dim ErrorDelay As String = "60"
                Dim Delay As String = "30"
                Dim TransTimes As String = ""
                Dim TransInterval As String = ""
                Dim TransFlag As String = ""
                Dim Realtime As String = ""
                Dim Encrypt As String = ""

                If ck_manchine.ATTLOGStamp.Length > 0 Then
                    ATTLOGStamp = ck_manchine.ATTLOGStamp
                Else
                    ATTLOGStamp = ""
                End If
                If ck_manchine.USERINFOStamp.Length > 0 Then
                    USERINFOStamp = ck_manchine.USERINFOStamp
                Else
                    USERINFOStamp = ""
                End If
                If ck_manchine.OPERLOGStamp.Length > 0 Then
                    OPERLOGStamp = ck_manchine.OPERLOGStamp
                Else
                    OPERLOGStamp = ""
                End If
                If ck_manchine.PHOTOStamp.Length > 0 Then
                    ATTPHOTOStamp = ck_manchine.PHOTOStamp
                Else
                    ATTPHOTOStamp = ""
                End If
                If ck_manchine.BIODATAStamp.Length > 0 Then
                    BIODATAStamp = ck_manchine.BIODATAStamp
                Else
                    BIODATAStamp = ""
                End If

                ' Comman_Check is set by getrequestProcess from LoadComman. Blanking a stamp sends
                ' it empty in this reply. CHECK blanks all four stamps, and RETIMESTAMP leaves
                ' them as they are.
                Select Case ck_manchine.Comman_Check
                    Case "RELOG"
                        ATTLOGStamp = ""
                    Case "REPHOTO"
                        ATTPHOTOStamp = ""

                    Case "REUSERINFO"
                        OPERLOGStamp = ""
                        BIODATAStamp = ""
                    Case "CHECK"
                        ATTPHOTOStamp = ""
                        ATTLOGStamp = ""
                        OPERLOGStamp = ""
                        BIODATAStamp = ""

                    Case "RETIMESTAMP"

                    Case "RETIME6H"
                        Try

                            ' Moves the attendance stamp to the encoded time 24 hours ago (see
                            ' TimeStampReTime). Appending "" turns the Double into its digit
                            ' string.
                            ATTLOGStamp = TimeStampReTime() & ""
                        Catch ex As Exception
                        End Try


                End Select

                Dim Transaction_Count = "1"
                Dim User_Count = "1"
                Dim FP_Count = "1"
                Dim Face_Count = "1"
                Dim BioPhoto_Count = "1"
                Dim BioData_Count = "0"
                Dim Visible_Is_Light = "1"
                Dim MaskSwitch = "1"
                Dim Body_Temperature = "0"
                Dim DetectZone = "1"
                Dim Call_Back = "1"
                Dim Agent_Debug_Info = "1"

                ' The twelve one-digit flags are joined in this order, giving "111110110111" with
                ' the values above.
                TransFlag = Transaction_Count & User_Count & FP_Count & Face_Count & BioPhoto_Count & BioData_Count _
                            & Visible_Is_Light & MaskSwitch & Body_Temperature & DetectZone & Call_Back & Agent_Debug_Info

                Realtime = "1"
                TransTimes = "00:00;14:05"
                Encrypt = "0"


                TimeZoneClock = "1"
                TransInterval = "1"


                ' Sent as a bare number, for example "7". The ServerTZ and MachineTZ strings
                ' elsewhere wrap it as "+0700".
                Dim MachineTZ As String = CStr(ck_manchine.Timezone)
                Dim Response As String
                ' "acc" devices get only the push protocol flags. Stamps and schedule are not part
                ' of their reply.
                If ck_manchine.deviceType = "acc" Then

                    Response = "OK" & vbCrLf & _
                                    "PushOptionsFlag=1" & vbCrLf & _
                                    "PushProtVer=3.1.2" & vbCrLf & _
                                    "Encrypt=0"
                Else


                    ' Face-capable devices (isNotFaceRegconize False) get the longer block with
                    ' ServerVer, PushOptions and SupportPing. The other devices get the older
                    ' block below, ending in TimeZoneclock and TableNameStamp.
                    If ck_manchine.isNotFaceRegconize = False Then

                        Dim ServerVer As String = "2.2.14"
                        Dim PushProtVer As String = "2.4.0"
                        Dim PushOptionsFlag As String = "1"
                        Dim PushOptions As String = "RegDeviceType,FingerFunOn,FaceFunOn,FPVersion,FaceVersion,BioPhotoFun,BioDataFun,VisilightFun"
                        Response = "GET OPTION FROM: " & SN & vbCrLf &
                           "ATTLOGStamp=" & ATTLOGStamp & vbCrLf &
                           "OPERLOGStamp=" & OPERLOGStamp & vbCrLf &
                           "ATTPHOTOStamp=" & ATTPHOTOStamp & vbCrLf &
                           "BIODATAStamp=" & BIODATAStamp & vbCrLf &
                           "ErrorDelay=" & ErrorDelay & vbCrLf &
                           "Delay=" & Delay & vbCrLf &
                           "TransTimes=" & TransTimes & vbCrLf &
                           "TransInterval=" & TransInterval & vbCrLf &
                           "TransFlag=" & TransFlag & vbCrLf &
                           "TimeZone=" & MachineTZ & vbCrLf &
                           "Realtime=" & Realtime & vbCrLf &
                                       "ServerVer=" & ServerVer & vbCrLf &
                                       "PushOptions=" & PushOptions & vbCrLf &
                                       "SupportPing=1" & vbCrLf &
                                       "PushProtVer=" & PushProtVer & vbCrLf &
                                       "PushOptionsFlag=1" & vbCrLf &
                                       "Encrypt=" & Encrypt

                    Else

                        Response = "GET OPTION FROM: " & SN & vbCrLf &
                           "ATTLOGStamp=" & ATTLOGStamp & vbCrLf &
                           "OPERLOGStamp=" & OPERLOGStamp & vbCrLf &
                           "ATTPHOTOStamp=" & ATTPHOTOStamp & vbCrLf &
                           "BIODATAStamp=" & BIODATAStamp & vbCrLf &
                           "ErrorDelay=" & ErrorDelay & vbCrLf &
                           "Delay=" & Delay & vbCrLf &
                           "TransTimes=" & TransTimes & vbCrLf &
                           "TransInterval=" & TransInterval & vbCrLf &
                           "TransFlag=" & TransFlag & vbCrLf &
                           "Realtime=" & Realtime & vbCrLf &
                                       "Encrypt=" & Encrypt & vbCrLf &
                                       "TimeZoneclock=" & TimeZoneClock & vbCrLf &
                                       "TimeZone=" & MachineTZ & vbCrLf &
                                       "TableNameStamp" & vbCrLf


                    End If
                End If


                Main.WriteText_To_Listbox(SN & " send|" & Response)

                Send(Response, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)





                ' Leaving here sends exactly one reply for the GET and skips the POST block below.
                Exit Sub

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:GET:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)


        End Try

        Try
            ' The reply defaults to "OK". The ATTLOG and OPERLOG branches append ":n" when they
            ' run.
            Dim Response As String = "OK"


            If sBuffer.Substring(0, 4) = "POST" Then
                ' An unvalidated machine stores nothing but is still answered with "OK" by the
                ' Send below.
                If ck_manchine.IsValidate = True Then

                    ' For ATTPHOTO uploads the stamp is saved after attpholog, so it advances
                    ' whether or not the photo was stored.
                    If sBuffer.IndexOf("Stamp", 1) > 0 Then
                        If sBuffer.IndexOf("ATTPHOTO", 1) > 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)
                            Dim StampText As String = sBuffer.Substring(sBuffer.IndexOf("Stamp=") + 6)
                            Dim Stamp As String = ""
                            getnumber(StampText, Stamp)
                            Dim ck As New C_Photo(Main, xMemDB)
                            ck.SN = SN
                            ck.attpholog(sBuffer, bReceive)
                            ck_manchine.PHOTOStamp = Stamp

                        End If
                    End If
                    If sBuffer.IndexOf("Stamp", 1) > 0 Then
                        If sBuffer.IndexOf("OPERLOG", 1) < 0 Then
                            ' Attendance records only. Uploads mentioning OPERLOG or OPLOG are
                            ' left to the operation-log branch.
                            If sBuffer.IndexOf("ATTLOG", 1) > 0 Then
                                If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                                    Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)
                                    Dim StampText As String = sBuffer.Substring(sBuffer.IndexOf("Stamp=") + 6)
                                    Dim Stamp As String = ""
                                    getnumber(StampText, Stamp)
                                    Dim ck As New C_attlog(Main, xMemDB)
                                    ck.SN = SN
                                    ck.MachID = ck_manchine.MachID
                                    ck.MachName = ck_manchine.ManchinName

                                    ' The stamp advances only after a successful store, so the
                                    ' next handshake asks again from the old stamp. Ck_CountRelog
                                    ' goes from 0 to 1 on a failure, is left unchanged if already
                                    ' above 0, and returns to 0 on success.
                                    If ck.attlog_Process(sBuffer) = True Then
                                        ck_manchine.ATTLOGStamp = Stamp
                                        ck_manchine.Ck_CountRelog = 0
                                    Else
                                        If ck_manchine.Ck_CountRelog = 0 Then
                                            ck_manchine.Ck_CountRelog = 1
                                        End If

                                    End If
                                    Try

                                        ' The count is the number of LF-separated pieces minus 2.
                                        ' A buffer with five LF characters splits into six pieces
                                        ' and gives "OK:4".
                                        Dim dd = sBuffer.Split(vbLf).Length
                                        Response &= ":" & dd - 2
                                    Catch ex As Exception

                                    End Try


                                End If

                            End If
                        End If
                    End If

                    If sBuffer.IndexOf("Stamp", 1) > 0 Then
                        If sBuffer.IndexOf("OPERLOG", 1) > 0 Then
                            ' Operation-log uploads may embed content. Only the part before
                            ' "Content=" is logged.
                            If InStr(sBuffer, "Content=") > 0 Then
                                Dim sWrite As String = sBuffer.Substring(0, sBuffer.IndexOf("Content="))
                                Main.WriteText_To_Listbox(SN & " Receive cdata|" & sWrite)
                            Else
                                Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)

                            End If

                            Dim StampText As String = sBuffer.Substring(sBuffer.IndexOf("Stamp=") + 6)
                            Dim Stamp As String = ""
                            getnumber(StampText, Stamp)
                            Dim ck As New C_oplog(Main, xMemDB)
                            ck.SN = SN
                            ck.MachID = ck_manchine.MachID
                            ck.chkNotUploadPhoto = ck_manchine.chkNotUploadPhoto
                            ' The operation-log stamp advances only when oplog reports success.
                            If ck.oplog(sBuffer) = True Then

                                ck_manchine.OPERLOGStamp = Stamp
                            End If
                            Try

                                Dim dd = sBuffer.Split(vbLf).Length
                                Response &= ":" & dd - 2
                            Catch ex As Exception

                            End Try


                        End If
                    End If

                    If sBuffer.IndexOf("Stamp", 1) > 0 Then
                        If sBuffer.IndexOf("BIODATA", 1) > 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)
                            Dim StampText As String = sBuffer.Substring(sBuffer.IndexOf("Stamp=") + 6)
                            Dim Stamp As String = ""
                            getnumber(StampText, Stamp)

                            Dim ck As New C_BioData(Main, xMemDB)
                            ck.SN = SN

                            ck.MachID = ck_manchine.MachID
                            ' As with the other streams, the BIODATA stamp is saved only after
                            ' Biolog succeeds.
                            If ck.Biolog(sBuffer) = True Then
                                ck_manchine.BIODATAStamp = Stamp
                            End If

                        End If
                    End If
                    ' Photos in table format are cut at "photo=" for the log. They update no
                    ' stamp.
                    If sBuffer.IndexOf("table=tabledata", 1) > 0 Then
                        If sBuffer.IndexOf("tablename=ATTPHOTO", 1) > 0 Then

                            Dim Rb As String = sBuffer.Substring(0, sBuffer.IndexOf("photo="))

                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & Rb)
                            Dim ck As New C_PhotoAcc(Main, xMemDB)
                            ck.SN = SN
                            ck.attpholog(sBuffer, bReceive)

                        End If
                    End If
                    ' Realtime event records are stored through C_rtlog. No stamp is kept for
                    ' them.
                    If sBuffer.IndexOf("table=rtlog", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then

                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)
                            Dim ck As New C_rtlog(Main, xMemDB)
                            ck.SN = SN

                            ck.MachID = ck_manchine.MachID
                            ck.MachName = ck_manchine.ManchinName
                            ck.attlog_Process(sBuffer)


                        End If

                    End If
                    ' Realtime state uploads are only logged. No handler stores them.
                    If sBuffer.IndexOf("table=rtstate", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then

                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)


                        End If

                    End If


                    ' The trailing "&" keeps "tablename=userpic" from matching this user branch.
                    If sBuffer.IndexOf("tablename=user&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)

                            Dim ck As New C_userAcc(Main, xMemDB)
                            ck.SN = SN
                            ck.MachID = ck_manchine.MachID
                            ck.usinlog(sBuffer)


                        End If

                    End If


                    If sBuffer.IndexOf("tablename=userpic&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Dim sWrite = sBuffer.Substring(0, sBuffer.IndexOf("content="))
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sWrite)

                            Dim xUserPic As New C_UserPicAcc(Main, xMemDB)
                            xUserPic.SN = SN
                            xUserPic.MachID = ck_manchine.MachID
                            ' For the mimevo case, user pictures are dropped when the machine is
                            ' set not to upload photos. All other cases store them.
                            If xMemDB.Ck_Case = Type_Case.mimevo Then
                                If ck_manchine.chkNotUploadPhoto <> True Then
                                    xUserPic.Biolog(sBuffer)

                                End If

                            Else

                                xUserPic.Biolog(sBuffer)

                            End If
                        End If

                    End If


                    If sBuffer.IndexOf("tablename=biophoto", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Dim sWrite = sBuffer.Substring(0, sBuffer.IndexOf("content="))
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sWrite)

                            Dim xBioPhoto As New C_BioPhotoAcc(Main, xMemDB)
                            xBioPhoto.SN = SN
                            xBioPhoto.MachID = ck_manchine.MachID

                            ' The same mimevo photo rule as for user pictures applies to biophoto
                            ' records.
                            If xMemDB.Ck_Case = Type_Case.mimevo Then
                                If ck_manchine.chkNotUploadPhoto <> True Then
                                    xBioPhoto.Biolog(sBuffer)

                                End If

                            Else

                                xBioPhoto.Biolog(sBuffer)

                            End If


                        End If
                    End If

                    If sBuffer.IndexOf("tablename=biodata", 1) > 0 Then

                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)

                            Dim xBioData As New C_BioDataACC(Main, xMemDB)
                            xBioData.SN = SN
                            xBioData.MachID = ck_manchine.MachID

                            xBioData.Biolog(sBuffer)

                        End If
                    End If
                    If sBuffer.IndexOf("tablename=templatev10", 1) > 0 Then

                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)

                            Dim ck_temp10 As New C_templatev10(Main, xMemDB)
                            ck_temp10.SN = SN
                            ck_temp10.MachID = ck_manchine.MachID
                            ck_temp10.Tmp10log(sBuffer)

                        End If
                    End If

                    ' The test is case-sensitive. A buffer holding both "tablename=biodata" and
                    ' "type=BioData" is passed to Biolog twice, once by each block.
                    If sBuffer.IndexOf("type=BioData", 1) > 0 Then

                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive cdata|" & sBuffer)

                            Dim xBioData As New C_BioDataACC(Main, xMemDB)
                            xBioData.SN = SN
                            xBioData.MachID = ck_manchine.MachID
                            xBioData.Biolog(sBuffer)

                        End If
                    End If

                End If
                ' Sent for every POST, including unvalidated machines, with "OK" or the "OK:n"
                ' form built above.
                Send(Response, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:Pos:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

        End Try

    End Sub
    ''' <summary>
    ''' Handles device registration. A GET writes no reply here. A validated POST may create lock
    ''' records and is answered with a registry code. An unvalidated POST gets no reply from this
    ''' method.
    ''' </summary>
    Public Sub registry(ByVal bReceive As Byte(), ByVal SN As String, ByVal xMemDB As C_DataBase)
        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)
        'GET  /iclock/registry?SN=6539163D3863A7C3&=0.35530001 HTTP/1.1

        Try

            If SN = "" Then
                Main.WriteError_To_Listbox("SN ไม่ถูกต้อง " & Format(Now, "dd-MMM-yyy HH:mm "))
                Exit Sub
            End If
            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try


        Try

            If sBuffer.Substring(0, 3) = "GET" Then

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:GET:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)


        End Try

        Try

            If sBuffer.Substring(0, 4) = "POST" Then
                If ck_manchine.IsValidate = True Then
                    Main.WriteText_To_Listbox(SN & " Receive registry|" & sBuffer)


                    Try
                        ' Takes the text after "LockCount=" up to the first comma:
                        ' "LockCount=2,ReaderCount=4" gives "2". Val gives 0 for non-numeric text,
                        ' and any parse failure is swallowed.
                        Dim LockCount As String = sBuffer.Substring(sBuffer.IndexOf("LockCount=") + 10)
                        LockCount = LockCount.Split(",")(0)
                        ' Only devices reporting more than one lock are passed to C_Registry. The
                        ' reply below is the same either way.
                        If Val(LockCount) > 1 Then
                            Dim ck As New C_Registry(Main, xMemDB)
                            ck.SN = SN
                            ck.MachID = ck_manchine.MachID
                            ck.Devicecmd_Process(sBuffer, False)
                        Else


                        End If
                    Catch ex As Exception

                    End Try


                    Send("RegistryCode=Uy47fxftP3", ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)
                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:Pos:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

        End Try

    End Sub
    ''' <summary>
    ''' Answers the push handshake. A validated GET receives the server timing options. A POST
    ''' receives the same options plus the registration acknowledgement, without the IsValidate
    ''' check.
    ''' </summary>
    Public Sub push(ByVal bReceive As Byte(), ByVal SN As String, ByVal xMemDB As C_DataBase)
        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)

        Try

            If SN = "" Then
                Main.WriteError_To_Listbox("SN ไม่ถูกต้อง " & Format(Now, "dd-MMM-yyy HH:mm "))
                Exit Sub
            End If
            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        Try
            If sBuffer.Substring(0, 3) = "GET" Then
                If ck_manchine.IsValidate = True Then
                    Dim ErrorDelay = "60"
                    Dim Delay = "30"
                    Dim Realtime = "1"
                    Dim TransTimes = "00:00;14:05"
                    Dim TransInterval = "1"

                    Dim ResponseAnswer As String = ""

                    ' Fixed option block. Only the delay and transfer values above vary it, and
                    ' they are constants here.
                    ResponseAnswer = "ServerVersion=3.0.1" & vbCrLf & "ServerName=ADMS" & vbCrLf & "PushVersion=3.0.1" & vbCrLf & "ErrorDelay=" & ErrorDelay & _
                                     vbCrLf & "RequestDelay=" & Delay & vbCrLf & "TransTimes=" & TransTimes & vbCrLf & "TransInterval=" & TransInterval & vbCrLf & _
                                     "TransTables=User   Transaction" & vbCrLf & "Realtime=" & Realtime & vbCrLf & "SessionID=30BFB04B2C8AECC72C01C03BFD549D15" _
                                     & vbCrLf & "TimeoutSec=10"
                    Main.WriteText_To_Listbox(SN & " send|" & ResponseAnswer)

                    Send(ResponseAnswer, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)


                    Exit Sub
                End If
            Else
                If sBuffer.Substring(0, 4) = "POST" Then
                    Dim ErrorDelay = "60"
                    Dim Delay = "30"
                    Dim Realtime = "1"
                    Dim TransTimes = "00:00;14:05"
                    Dim TransInterval = "1"

                    Dim ResponseAnswer As String = ""

                    ResponseAnswer = "registry=ok" & vbCrLf & _
                                     "RegistryCode=Uy47fxftP3" & vbCrLf & _
                                     "ServerVersion=3.1.1" & vbCrLf & _
                                     "ServerName=ADMS" & vbCrLf & _
                                     "PushProtVer=3.1.1" & vbCrLf & _
                                     "ErrorDelay=" & ErrorDelay & vbCrLf & _
                                     "RequestDelay=" & Delay & vbCrLf & _
                                     "TransTimes=" & TransTimes & vbCrLf & _
                                     "TransInterval=" & TransInterval & vbCrLf & _
                                     "TransTables=User   Transaction" & vbCrLf & _
                                     "Realtime=" & Realtime & vbCrLf & _
                                     "SessionID=30BFB04B2C8AECC72C01C03BFD549D15" & vbCrLf & _
                                     "TimeoutSec=10"
                    Main.WriteText_To_Listbox(SN & " send|" & ResponseAnswer)

                    Send(ResponseAnswer, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)

                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->push: " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)


        End Try

    End Sub

    ''' <summary>
    ''' Stores records that answer the server's DATA QUERY and DATA COUNT commands. The reply is
    ''' "&lt;table&gt;=&lt;count&gt;" for the last matching table, or "OK" when none matched.
    ''' </summary>
    Public Sub querydata(ByVal bReceive As Byte(), ByVal SN As String, ByVal xMemDB As C_DataBase)

        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)

        Try

            If SN = "" Then
                Main.WriteError_To_Listbox("SN ไม่ถูกต้อง " & Format(Now, "dd-MMM-yyy HH:mm "))
                Exit Sub
            End If
            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        Try

            If sBuffer.Substring(0, 3) = "GET" Then

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:GET:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)


        End Try

        Try

            Dim Response As String = "OK"
            If sBuffer.Substring(0, 4) = "POST" Then

                If ck_manchine.IsValidate = True Then

                    ' With And, both IndexOf calls are evaluated. Each table needs
                    ' "type=tabledata&" and its own tablename.
                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=user&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)


                            Dim ck As New C_userAcc(Main, xMemDB)
                            ck.SN = SN
                            ck.MachID = ck_manchine.MachID
                            ck.usinlog(sBuffer)
                            ' The count is the text after "count=" up to the next "&":
                            ' "count=25&packcnt=1" gives "user=25". A later matching block
                            ' overwrites Response, so only the last table's count is sent.
                            Dim recount = sBuffer.Substring(sBuffer.IndexOf("count=") + 6)
                            Response = "user=" & recount.Split("&")(0)
                        End If

                    End If
                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=biodata&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)

                            Dim xBioData = New C_BioDataACC(Main, xMemDB)
                            xBioData.SN = SN
                            xBioData.MachID = ck_manchine.MachID

                            xBioData.Biolog(sBuffer)
                            Dim recount = sBuffer.Substring(sBuffer.IndexOf("count=") + 6)
                            Response = "biodata=" & recount.Split("&")(0)
                        End If

                    End If
                    ' Logging stops at "content=". When that marker is missing, Substring throws
                    ' and the Catch logs the whole buffer instead.
                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=userpic&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Dim sWrite = ""
                            Try

                                sWrite = sBuffer.Substring(0, sBuffer.IndexOf("content="))
                                Main.WriteText_To_Listbox(SN & " Receive querydata|" & sWrite)
                            Catch ex As Exception
                                Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)

                            End Try

                            Dim xUserPic = New C_UserPicAcc(Main, xMemDB)
                            xUserPic.SN = SN
                            xUserPic.MachID = ck_manchine.MachID
                            xUserPic.Biolog(sBuffer)
                            Dim recount = sBuffer.Substring(sBuffer.IndexOf("count=") + 6)
                            Response = "userpic=" & recount.Split("&")(0)
                        End If
                    End If

                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=biophoto", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Dim sWrite = ""
                            Try

                                sWrite = sBuffer.Substring(0, sBuffer.IndexOf("content="))
                                Main.WriteText_To_Listbox(SN & " Receive querydata|" & sWrite)
                            Catch ex As Exception
                                Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)

                            End Try

                            Dim xBioPhoto = New C_BioPhotoAcc(Main, xMemDB)
                            xBioPhoto.SN = SN
                            xBioPhoto.MachID = ck_manchine.MachID
                            xBioPhoto.Biolog(sBuffer)
                            Dim recount = sBuffer.Substring(sBuffer.IndexOf("count=") + 6)
                            Response = "biophoto=" & recount.Split("&")(0)
                        End If
                    End If

                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=transaction&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)


                            Dim ck As New C_transaction(Main, xMemDB)
                            ck.SN = SN
                            ck.MachID = ck_manchine.MachID

                            ck.attlog_Process(sBuffer)
                            Dim recount = sBuffer.Substring(sBuffer.IndexOf("count=") + 6)
                            Response = "transaction=" & recount.Split("&")(0)
                        End If
                    End If
                    ' Photo rows are stored, but no count is returned for them. Response keeps its
                    ' previous value.
                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=ATTPHOTO&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Dim sWrite = ""
                            Try

                                sWrite = sBuffer.Substring(0, sBuffer.IndexOf("photo="))
                                Main.WriteText_To_Listbox(SN & " Receive querydata|" & sWrite)
                            Catch ex As Exception
                                Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)

                            End Try

                            Dim ck As New C_PhotoAcc(Main, xMemDB)
                            ck.SN = SN
                            ck.attpholog(sBuffer, bReceive)
                        End If
                    End If

                    If sBuffer.IndexOf("type=tabledata&", 1) > 0 And sBuffer.IndexOf("tablename=templatev10&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)


                            Dim ck_temp10 As New C_templatev10(Main, xMemDB)
                            ck_temp10.SN = SN
                            ck_temp10.MachID = ck_manchine.MachID
                            ck_temp10.Tmp10log(sBuffer)
                            Dim recount = sBuffer.Substring(sBuffer.IndexOf("count=") + 6)
                            Response = "templatev10=" & recount.Split("&")(0)

                        End If
                    End If




                    ' Option rows go to C_SetOption. Like the count handler below, they leave
                    ' Response unchanged.
                    If sBuffer.IndexOf("tablename=options&", 1) > 0 Then
                        If sBuffer.IndexOf("OPLOG", 1) < 0 Then
                            Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)


                            Dim ck_ChkSetoption As New C_SetOption(Main, xMemDB)
                            ck_ChkSetoption.SN = SN
                            ck_ChkSetoption.MachID = ck_manchine.MachID
                            ck_ChkSetoption.Devicecmd_Process(sBuffer)

                        End If
                    End If

                    If sBuffer.IndexOf("type=count&", 1) > 0 And sBuffer.IndexOf("tablename=", 1) > 0 Then

                        Main.WriteText_To_Listbox(SN & " Receive querydata|" & sBuffer)

                        Dim xCount = New C_Count(Main, xMemDB)
                        xCount.SN = SN
                        xCount.MachID = ck_manchine.MachID
                        xCount.CountData(sBuffer)


                    End If


                End If
                ' Sent for every POST. An unvalidated machine receives "OK".
                Send(Response, ck_manchine.isNotFaceRegconize, ck_manchine.chkNewFW, ck_manchine.deviceType, ck_manchine.Timezone)
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:Pos:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Records a device's result for an executed command. It writes no reply, because Analysis
    ''' calls getrequestProcess first for devicecmd requests and that call answers.
    ''' </summary>
    Public Sub devicecmdProcess(ByVal bReceive As Byte(), ByVal SN As String, ByVal xMemDB As C_DataBase)

        Dim sBuffer As String = System.Text.Encoding.UTF8.GetString(bReceive)
        Dim sBufferCheck As String = sBuffer

        If ck_manchine.deviceType = "att" Then
            ' "att" devices are flagged when "Return=0" is not found after the first character.
            ' For example, "ID=0&Return=-2005&CMD=DATA" is flagged.
            If sBufferCheck.IndexOf("Return=0") <= 0 Then
                Main.WriteText_To_Listbox(SN & "-->Error! Please try again! [Response Device]")
            End If
            'ID=0&Return=0&CMD=CHECK
            'ID=0&Return=-2005&CMD=DATA
            Try


                Dim xDevicecmd = New C_Devicecmd(Main, xMemDB)
                xDevicecmd.SN = SN
                xDevicecmd.MachID = ck_manchine.MachID
                xDevicecmd.DeviceType = ck_manchine.deviceType
                xDevicecmd.Devicecmd_Process(sBuffer)
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->devicecmdProcess:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
        Else
            Dim ck_return As String = ""
            ' Other types parse the value after "Return=" and flag only negatives. When "Return="
            ' is absent, ck_return stays "", Val gives 0 and nothing is flagged.
            If InStr(sBufferCheck, "Return=") > 0 Then
                Dim ck1 As String = sBufferCheck.Substring(sBufferCheck.IndexOf("Return=") + 7)
                getReturn(ck1, ck_return)
            End If

            If Val(ck_return) < 0 Then
                Main.WriteText_To_Listbox(SN & "-->Error! Please try again! [Response Device]")
            End If
            Try


                ' Both branches hand the full buffer to C_Devicecmd in the same way. The type test
                ' only changes how a failed result is detected.
                Dim xDevicecmd = New C_Devicecmd(Main, xMemDB)
                xDevicecmd.SN = SN
                xDevicecmd.MachID = ck_manchine.MachID
                xDevicecmd.DeviceType = ck_manchine.deviceType
                xDevicecmd.Devicecmd_Process(sBuffer)
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->devicecmdProcess:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Writes one complete HTTP 200 reply and closes it. Because the stream is closed at the end,
    ''' each request must reach Send exactly once.
    ''' </summary>
    Public Sub Send(ByVal responseString As String,
                    ByVal isNotFaceRegconize As Boolean,
                            chkNewFW As Boolean,
                            ByVal deviceType As String,
                            Timezone As Integer)
        Dim buffer As Byte()
        ' chkNewFW selects UTF-8. Otherwise the text is encoded with the windows-874 code page, so
        ' the byte count can differ for the same string.
        If chkNewFW = True Then
            buffer = System.Text.Encoding.UTF8.GetBytes(responseString)

        Else

            buffer = System.Text.Encoding.GetEncoding("windows-874").GetBytes(responseString)

        End If

        ' Get a response stream and write the response to it.
        Dim output As System.IO.Stream = response.OutputStream

        response.StatusCode = 200
        response.StatusDescription = "OK"
        ' The length is taken from the encoded bytes, not the string, and is set before any body
        ' byte is written.
        response.ContentLength64 = buffer.Length


        ' Only devices with isNotFaceRegconize True get the plain-text type and no-cache headers.
        If isNotFaceRegconize = True Then
            response.ContentType = "text/plain"
            response.AddHeader("Accept-Ranges", "bytes")
            response.AddHeader("Pragma", "no-cache")
            response.AddHeader("Cache-Control", "no-store")


        End If



        output.Write(buffer, 0, buffer.Length)

        ' You must close the output stream.
        output.Close()


    End Sub
    ''' <summary>
    ''' Same as Send, but it also adds a Date header built from UTC. Its optional flags default to
    ''' UTF-8 with no extra headers.
    ''' </summary>
    Public Sub SendDate(ByVal responseString As String,
                    Optional ByVal isNotFaceRegconize As Boolean = False, Optional chkNewFW As Boolean = True)
        Dim buffer As Byte()
        If chkNewFW = True Then
            buffer = System.Text.Encoding.UTF8.GetBytes(responseString)
        Else

            buffer = System.Text.Encoding.GetEncoding("windows-874").GetBytes(responseString)

        End If

        ' Get a response stream and write the response to it.
        Dim output As System.IO.Stream = response.OutputStream

        response.StatusCode = 200
        response.StatusDescription = "OK"
        response.ContentLength64 = buffer.Length

        If isNotFaceRegconize = True Then
            response.ContentType = "text/plain"
            response.AddHeader("Accept-Ranges", "bytes")
            response.AddHeader("Pragma", "no-cache")
            response.AddHeader("Cache-Control", "no-store")

        End If

        ' Takes the first three letters of the day name, so "Monday" becomes "Mon".
        Dim strday As String = System.DateTime.UtcNow.DayOfWeek.ToString.Remove(3)
        Dim strmonth As String = ""
        Select Case System.DateTime.UtcNow.Month
            Case 1
                strmonth = "Jan"
            Case 2
                strmonth = "Feb"
            Case 3
                strmonth = "Mar"
            Case 4
                strmonth = "Apr"
            Case 5
                strmonth = "May"
            Case 6
                strmonth = "Jun"
            Case 7
                strmonth = "Jul"
            Case 8
                strmonth = "Aug"
            Case 9
                strmonth = "Sep"
            Case 10
                strmonth = "Oct"
            Case 11
                strmonth = "Nov"
            Case 12
                strmonth = "Dec"

        End Select

        ' The hour is UTC plus one hour, while minute and second are plain UTC. All three are
        ' padded to two digits.
        Dim strHours As String = System.DateTime.UtcNow.AddHours(+1).Hour.ToString("00")
        Dim strMinute As String = System.DateTime.UtcNow.Minute.ToString("00")
        Dim strSecond As String = System.DateTime.UtcNow.Second.ToString("00")

        ' The header takes the form "Mon, 5 Feb 2001 14:05:06 GMT". The day of the month is not
        ' padded.
        response.AddHeader("Date", strday & ", " & System.DateTime.UtcNow.Day & " " & strmonth & " " & System.DateTime.UtcNow.Year & _
                           " " & strHours & ":" & strMinute & ":" & strSecond & " GMT")

        output.Write(buffer, 0, buffer.Length)

        ' You must close the output stream.
        output.Close()


    End Sub

    ''' <summary>
    ''' Returns in numberstr the leading run of ASCII digits (codes 48 to 57) and stops at the first
    ''' other character. For example, "123&amp;SN=x" gives "123". Text that does not start with a
    ''' digit gives "".
    ''' </summary>
    Public Sub getnumber(ByVal sBuffer As String, ByRef numberstr As String)
        numberstr = ""
        Try

            For i As Integer = 0 To sBuffer.Length - 1

                If Asc(sBuffer(i)) > 47 AndAlso Asc(sBuffer(i)) < 58 Then
                    numberstr &= sBuffer(i)
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getnumber:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Encodes the time 24 hours ago on the same 31-day-month scale as SetDateTimeACC. The day
    ''' count is computed as Integer, but the multiplication by 86400 happens in the Double, so it
    ''' cannot overflow.
    ''' </summary>
    Public Function TimeStampReTime() As Double


        Dim oldTime As Double
        Dim NewTime As Date = Now.AddDays(-1)


        oldTime = 0.0
        oldTime = (NewTime.Year - 2000) * 12 * 31 + (NewTime.Month - 1) * 31 + (NewTime.Day - 1)
        oldTime *= 86400
        oldTime += (NewTime.Hour * 60 * 60)
        oldTime += (NewTime.Minute * 60)
        oldTime += NewTime.Second

        Return oldTime
    End Function


End Class
