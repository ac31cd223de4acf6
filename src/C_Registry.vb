Imports System.Data.SqlClient
Imports System.Text
Imports System.IO

''' <summary>
''' Reads a device info report and stores its LockCount and ReaderCount on the ZFM_Machine row for
''' MachID. It then creates any missing ZFP_Door rows and ZFP_Reader rows for that machine.
''' </summary>
Public Class C_Registry
    Dim TmpNameSQL As String
    Dim dr As DataRow

    Public SN As String
    Public MachID As String
    Public DeviceType As String
    Dim sb As StringBuilder
    Dim sbCmd_ID As StringBuilder
    Dim sbMach As StringBuilder
    Dim CountAtLog As Integer

    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub


    ''' <summary>
    ''' temp keeps the raw request so that error files can include it. Devprocess's error handler
    ''' prepends the exception text to it.
    ''' </summary>
    Dim temp As String
    ''' <summary>
    ''' The body after the first blank line is trimmed and passed to Devprocess. sb, sbCmd_ID and
    ''' CountAtLog are reset on each call.
    ''' </summary>
    Public Sub Devicecmd_Process(ByVal sBuffer As String, Optional ByVal ckinbio As Boolean = False)
        temp = sBuffer
        Dim Posic As Integer
        Dim Data_Comm As String

        Try
            Posic = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            Data_Comm = sBuffer.Substring(Posic + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Device:IN:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        sb = New StringBuilder
        sbCmd_ID = New StringBuilder
        CountAtLog = 1
        Devprocess(Data_Comm.Trim, ckinbio)
    End Sub

    Dim iLoop As Integer = 0
    Dim IDCMD As String
    Dim ReturnValue As String
    Dim CMD_type As String

    Sub Devprocess(ByVal sBuffer As String, ByVal inbio As Boolean)
        iLoop = 0
        Try

            ' The body is processed line by line. iLoop counts every line, including blank ones,
            ' so error files can report how far processing got.
            Dim sTmp() As String = sBuffer.Split(ControlChars.Lf)
            For Each stmpp As String In sTmp
                iLoop += 1
                ' More than 500 lines stops processing. The whole raw request is appended to a
                ' timestamped ErrorDeviceOverLoop file under ErrorFile.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now(), "dd-MMM-yyy HH:mm ") & " Device Loop Error ")
                    Dim FileErr As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDeviceOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(FileErr, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If

                If stmpp.Trim = "" Then
                    Continue For
                End If

                If stmpp.Trim.Length = 0 Then
                    Continue For
                End If

                Try
                    ' The count is read from the first "LockCount=" in the whole body, up to the
                    ' next comma. For "LockCount=2,ReaderCount=4" the value is 2, so UpdateInfo
                    ' receives this line.
                    If stmpp.IndexOf("LockCount") >= 0 Then
                        Dim TmpStr As String
                        TmpStr = sBuffer.Substring(sBuffer.IndexOf("LockCount=") + 10)
                        TmpStr = TmpStr.Split(","c)(0)
                        If Val(TmpStr) >= 1 Then
                            UpdateInfo(stmpp)
                        End If
                    End If
                Catch ex As Exception
                    ' UpdateInfo has logged the line; its "exit loop" ends the loop here.
                    Throw
                End Try
            Next

        Catch ex As Exception
            ' This handler also catches the rethrown "exit loop" exception. It writes the message,
            ' the stack and the raw request to an ErrorDevprocess file, which ends processing of
            ' the request.
            Dim FileErr As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDevprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            System.IO.File.AppendAllText(FileErr, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub

    Dim tmp() As String
    ''' <summary>
    ''' Both counts are taken from this one line as the text between the key and the next comma. A
    ''' missing key leaves an empty string. The values are stored as strings.
    ''' </summary>
    Sub UpdateInfo(ByVal Datainfo As String)
        Dim cn As SqlConnection = Nothing
        Try
            tmp = Datainfo.Split(ControlChars.Lf)
            Dim LockCount As String = ""
            Dim ReaderCount As String = ""
            If InStr(Datainfo, "LockCount=") > 0 Then
                Dim TmpStr As String
                TmpStr = Datainfo.Substring(Datainfo.IndexOf("LockCount=") + 10)
                LockCount = TmpStr.Split(","c)(0)
            End If
            If InStr(Datainfo, "ReaderCount=") > 0 Then
                Dim TmpStr As String
                TmpStr = Datainfo.Substring(Datainfo.IndexOf("ReaderCount=") + 12)
                ReaderCount = TmpStr.Split(","c)(0)
            End If

            cn = New SqlConnection(MemDB.C_ConStr)
            Dim dtb1 As New DataTable
            ' MachID goes through Val, so a non-numeric id becomes 0. Fill opens and closes the
            ' connection by itself. The explicit Open below is only needed for the commands that
            ' follow. If no machine row is found, nothing is written.
            Dim SDadpt_1 = New SqlDataAdapter("select MachID,MachName,SN,IPAddress from ZFM_Machine Where MachID=" & Val(MachID & "") & "", cn)
            SDadpt_1.Fill(dtb1)
            If dtb1.Rows.Count > 0 Then
                cn.Open()
                Try
                    ' If updating the counts fails, the error is logged and door and reader
                    ' creation still runs.
                    Dim Door_sqlstr As String = " update ZFM_Machine set LockCount=@LockCount,ReaderCount=@ReaderCount where MachID=" & Val(MachID & "") & " "
                    Dim objcmd3 As New SqlCommand(Door_sqlstr, cn)
                    objcmd3.Parameters.AddWithValue("@LockCount", LockCount)
                    objcmd3.Parameters.AddWithValue("@ReaderCount", ReaderCount)
                    objcmd3.ExecuteNonQuery()
                Catch ex As Exception
                    Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
                End Try
                Dim cntReader As Integer = 0
                ' One door is created per lock. It is named after MachName, or after IPAddress
                ' when MachName is empty, followed by " - " and the door number.
                For LoopDoor As Integer = 1 To Val(LockCount)
                    Dim DoorName As String = ""
                    If dtb1.Rows(0).Item("MachName") & "" <> "" Then
                        DoorName = dtb1.Rows(0).Item("MachName") & "" & " - " & LoopDoor
                    Else
                        DoorName = dtb1.Rows(0).Item("IPAddress") & "" & " - " & LoopDoor
                    End If

                    Dim dtb2 As New DataTable
                    Dim SDadpt_2 = New SqlDataAdapter("select MachID from ZFP_Door Where MachID=" & Val(MachID & "") & " and DoorNo=" & LoopDoor & " ", cn)
                    SDadpt_2.Fill(dtb2)
                    ' Existing doors are left untouched. New doors get fixed defaults, and insert
                    ' errors are ignored.
                    If dtb2.Rows.Count = 0 Then
                        Try
                            Dim Door_sqlstr As String = "insert into ZFP_Door(MachID,DoorNo,LockOpenDuration,Sensor_delay,VerifyMode,DoorActiveTimeZone,DoorPassageModeTimeZone,DoorSensorType,DoorName) "
                            Door_sqlstr &= " values(" & Val(MachID & "") & "," & LoopDoor & ",5,15,0,1,0,0,@DoorName) "
                            Dim objcmd3 As New SqlCommand(Door_sqlstr, cn)
                            objcmd3.Parameters.AddWithValue("@DoorName", DoorName)
                            objcmd3.ExecuteNonQuery()
                        Catch ex As Exception

                        End Try

                    End If

                    ' Each door gets ReaderCount \ LockCount readers, using integer division.
                    ' cntReader keeps counting across doors, so reader numbers are unique per
                    ' machine rather than per door. With LockCount 2 and ReaderCount 4, door 1
                    ' gets readers 1 (In) and 2 (Out), and door 2 gets readers 3 (In) and 4 (Out).
                    For LoopReader As Integer = 1 To Val(ReaderCount) \ Val(LockCount)
                        cntReader += 1
                        Dim InOut As String = ""
                        ' Odd reader numbers up to 7 are In and even numbers up to 8 are Out. Any
                        ' higher number leaves InOut empty.
                        If cntReader = 1 Or cntReader = 3 Or cntReader = 5 Or cntReader = 7 Then
                            InOut = "In"
                        End If
                        If cntReader = 2 Or cntReader = 4 Or cntReader = 6 Or cntReader = 8 Then
                            InOut = "Out"
                        End If
                        Dim dtb3 As New DataTable
                        Dim SDadpt_3 = New SqlDataAdapter("select MachID from ZFP_Reader where MachID=" & Val(MachID & "") & " and DoorNo=" & LoopDoor & " and ReaderNo=" & cntReader & " ", cn)
                        SDadpt_3.Fill(dtb3)
                        ' Readers are matched on MachID, DoorNo and ReaderNo, so running the
                        ' report again adds only readers that are missing.
                        If dtb3.Rows.Count = 0 Then
                            Dim ReaderName As String = DoorName & " - " & InOut
                            Try
                                Dim Reader_sqlstr As String = " insert into ZFP_Reader(MachID,DoorNo,ReaderName,ReaderNo,ComType,InOutMode) "
                                Reader_sqlstr &= " values(" & Val(MachID & "") & "," & LoopDoor & ",@ReaderName," & cntReader & ",1,'" & InOut & "') "
                                Dim objcmd4 As New SqlCommand(Reader_sqlstr, cn)
                                objcmd4.Parameters.AddWithValue("@ReaderName", ReaderName)
                                objcmd4.ExecuteNonQuery()
                            Catch ex As Exception

                            End Try
                        End If

                    Next


                Next
                ' The connection is closed here only on the path where it was opened. The catch
                ' below closes it on failure.
                cn.Close()
            End If

        Catch ex As Exception
            If cn IsNot Nothing Then cn.Close()
            Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim FileErr As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & SN & ".txt"
            ' The error file records the raw request, the loop counter, the failing line and that
            ' line's length.
            System.IO.File.AppendAllText(FileErr, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Datainfo & vbCrLf & Datainfo.Length, System.Text.Encoding.UTF8)
            ' Throwing makes Devprocess rethrow into its outer handler, which ends processing of
            ' the remaining lines.
            Throw New Exception("exit loop")
        End Try

    End Sub


End Class
