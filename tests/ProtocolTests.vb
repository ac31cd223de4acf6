Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>Jobs 15-18, 21, 22: getrequest, devicecmd, fdata/ping/rtdata, push, clr_Line, several databases.</summary>
Public Class ProtocolTests
    ''' <summary>
    ''' Queues a command row and takes the highest Cmd_ID for the machine as its ID, which holds
    ''' because tests run one at a time. New rows start with CmdTransTime empty.
    ''' </summary>
    Private Shared Function Queue(ByVal MachID As String, ByVal Cmd As String) As String
        Sql("insert into ZFP_CommanManchine(MachID,CmdContent,CmdCommitTime,User_id) values(@p0,@p1,getdate(),0)", CInt(MachID), Cmd)
        Return Sql("select max(Cmd_ID) from ZFP_CommanManchine where MachID=@p0", CInt(MachID)).Rows(0)(0).ToString
    End Function

    ''' <summary>As Client_Tcp.getrequestProcess does for a validated machine.</summary>
    Private Shared Function LoadComman(ByVal MachID As String, ByVal DeviceType As String) As C_LoadComman
        ' Built on the MemDB of the moment, so a settings reload between calls is picked up.
        ' DeviceType selects the att or acc wording of photo commands.
        Dim ck_Comman As New C_LoadComman(Main, MemDB())
        ck_Comman.MachID = MachID
        ck_Comman.DeviceType = DeviceType
        ck_Comman.isNotFaceRegconize = False
        Return ck_Comman
    End Function

    <Fact>
    Public Sub Getrequest_HandsOutQueuedCommandsOnce_AndDevicecmdStoresTheReplies()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        ' The serial's last seven characters serve as a PIN. For example, T123456789001 gives
        ' 6789001.
        Dim PIN As String = SN.Substring(6)
        Dim Photo As Byte() = {&HFF, &HD8, &HFF, &HE0, 1, 2, 3}
        ' sendbiophoto reads its photo from pers\biophoto under the configured photo path.
        File.WriteAllBytes(MemDB.pathPhoto & "\pers\biophoto\" & PIN & ".jpg", Photo)
        Dim ID1 As String = Queue(MachID, "DATA QUERY ATTLOG StartTime=2024-01-01 00:00:00")
        Dim ID2 As String = Queue(MachID, "sendbiophoto=" & PIN)

        ' The unvalidated terminal is only told OK; its queue stays as it is.
        Assert.Equal("OK", Request("/iclock/getrequest?SN=" & SN))
        ' Even with INFO in both query and body, an unvalidated terminal gets only OK and nothing
        ' is handed out.
        Assert.Equal("OK", Request("/iclock/getrequest?SN=" & SN & "&INFO=Ver 8.0,2,0,0,192.168.1.201,10,7,12,3,111", "INFO=FPVersion=12"))
        Assert.Equal(2, Sql("select count(*) from ZFP_CommanManchine where MachID=@p0 and CmdTransTime is null", CInt(MachID)).Rows(0)(0))

        Dim B64 As String = Convert.ToBase64String(Photo)
        ' Each command goes out as C:<Cmd_ID>:<text> plus a line feed. sendbiophoto becomes a
        ' BIOPHOTO update whose Size is the base64 length, 12 for these 7 bytes, not the byte
        ' count.
        Assert.Equal("C:" & ID1 & ":DATA QUERY ATTLOG StartTime=2024-01-01 00:00:00" & vbLf &
                     "C:" & ID2 & ":DATA UPDATE BIOPHOTO PIN=" & PIN & vbTab & "FileName=" & PIN & ".jpg" & vbTab & "Type=9" & vbTab & "Size=" & B64.Length & vbTab & "Content=" & B64 & vbLf,
                     LoadComman(MachID, "att").LoadComman())
        ' Handing the commands out sets CmdTransTime on every row, so the next call returns an
        ' empty string.
        Assert.Equal(0, Sql("select count(*) from ZFP_CommanManchine where MachID=@p0 and CmdTransTime is null", CInt(MachID)).Rows(0)(0))
        Assert.Equal("", LoadComman(MachID, "att").LoadComman())

        ' The terminal's replies, as it posts them to devicecmd.
        Assert.Equal("OK", Request("/iclock/devicecmd?SN=" & SN, "ID=" & ID1 & "&Return=0&CMD=DATA" & vbLf & "ID=" & ID2 & "&Return=-1001&CMD=DATA" & vbLf))
        ' Rows are updated after OK is sent, hence the wait for CmdOverTime.
        Assert.True(Until(Function() Sql("select count(*) from ZFP_CommanManchine where MachID=@p0 and CmdOverTime is not null", CInt(MachID)).Rows(0)(0) = 2))
        Dim dt As DataTable = Sql("select CmdReturn from ZFP_CommanManchine where MachID=@p0 order by Cmd_ID", CInt(MachID))
        Assert.Equal({0, -1001}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray)
    End Sub

    <Fact>
    Public Sub LoadComman_StampCommandsGoOutAsCheck_AccPhotosLowerCase_MissingPhotoLogged()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim PIN As String = SN.Substring(6)
        Dim Photo As Byte() = {&HFF, &HD8, 9}
        File.WriteAllBytes(MemDB.pathPhoto & "\pers\userpic\" & PIN & ".jpg", Photo)
        Dim ID1 As String = Queue(MachID, "RELOG")
        Dim ID2 As String = Queue(MachID, "senduserpic=" & PIN)
        Dim ID3 As String = Queue(MachID, "retime6h")

        Dim B64 As String = Convert.ToBase64String(Photo)
        Dim lc As C_LoadComman = LoadComman(MachID, "acc")
        ' For acc, photos go out with lower-case keys, userpic instead of BIOPHOTO and no Type
        ' field. size is again the base64 length, 4 for 3 bytes. RELOG and retime6h both go out as
        ' CHECK.
        Assert.Equal("C:" & ID1 & ":CHECK" & vbLf &
                     "C:" & ID2 & ":DATA UPDATE userpic pin=" & PIN & vbTab & "filename=" & PIN & ".jpg" & vbTab & "size=" & B64.Length & vbTab & "content=" & B64 & vbLf &
                     "C:" & ID3 & ":CHECK" & vbLf, lc.LoadComman())
        Assert.True(lc.CkClear_Stamp)
        ' ckReStamp holds retime6h upper-cased, not RELOG.
        Assert.Equal("RETIME6H", lc.ckReStamp)
        Dim lc2 As C_LoadComman = LoadComman(MachID, "acc")
        Assert.Equal("", lc2.LoadComman())
        ' Only a call that hands out a stamp command sets the flag.
        Assert.False(lc2.CkClear_Stamp)

        ' A photo that is not on disk: logged, and the row stays queued.
        Queue(MachID, "sendbiophoto=NOFILE" & PIN)
        ' With no file, nothing is returned for the row, an error is logged under the MachID and
        ' CmdTransTime stays empty. The three earlier rows were already sent, so exactly one
        ' remains queued.
        Assert.Equal("", LoadComman(MachID, "acc").LoadComman())
        Assert.True(Until(Function() LogHas(MachID & "-->LoadComman:")))
        Assert.Equal(1, Sql("select count(*) from ZFP_CommanManchine where MachID=@p0 and CmdTransTime is null", CInt(MachID)).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Devicecmd_InfoLinesUpdateMachine_ClearPhotoQueuesReboot_BadLineLogged()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        Dim ID1 As String = Queue(MachID, "INFO")
        ' An INFO reply carries key=value lines after its first line. The tilde keys ~DeviceName
        ' and ~ZKFPVersion fill DeviceName and FPVersion.
        Assert.Equal("OK", Request("/iclock/devicecmd?SN=" & SN, "ID=" & ID1 & "&Return=0&CMD=INFO" & vbLf & "~DeviceName=F18" & vbLf & "FWVersion=Ver 6.60 Apr 28 2017" & vbLf &
                                   "UserCount=12" & vbLf & "~ZKFPVersion=10" & vbLf & "IPAddress=192.168.1.201" & vbLf & "Unknown=1" & vbLf))
        ' The machine row is read only once the command row is closed, since updates happen after
        ' the reply.
        Assert.True(Until(Function() Sql("select CmdOverTime from ZFP_CommanManchine where Cmd_ID=@p0", CInt(ID1)).Rows(0)(0) IsNot DBNull.Value))
        Dim m As DataRow = Sql("select DeviceName,FWVersion,UserCount,FPVersion,IPAddress from ZFM_Machine where SN=@p0", SN).Rows(0)
        Assert.Equal({"F18", "Ver 6.60 Apr 28 2017", "12", "10", "192.168.1.201"}, m.ItemArray.Select(Function(v) v.ToString).ToArray)
        Assert.Equal(0, Sql("select CmdReturn from ZFP_CommanManchine where Cmd_ID=@p0", CInt(ID1)).Rows(0)(0))

        Dim ID2 As String = Queue(MachID, "CLEAR_PHOTO")
        ' A successful CLEAR_PHOTO reply leads the program to queue a REBOOT row for the same
        ' machine.
        Request("/iclock/devicecmd?SN=" & SN, "ID=" & ID2 & "&Return=0&CMD=CLEAR_PHOTO" & vbLf)
        Assert.True(Until(Function() Sql("select count(*) from ZFP_CommanManchine where MachID=@p0 and CmdContent='REBOOT' and CmdTransTime is null", CInt(MachID)).Rows(0)(0) = 1))

        ' A line without its Return and CMD parts is logged and nothing is stored.
        Dim ID3 As String = Queue(MachID, "CHECK")
        Request("/iclock/devicecmd?SN=" & SN, "ID=" & ID3 & vbLf)
        Assert.True(Until(Function() LogHas(SN & "-->Device:Save:")))
        ' CmdOverTime staying empty shows the row was left as queued.
        Assert.Equal(DBNull.Value, Sql("select CmdOverTime from ZFP_CommanManchine where Cmd_ID=@p0", CInt(ID3)).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FdataPingRtdata_Reply()
        Dim SN As String = NewSN()
        NewMachine(SN)
        Assert.Equal("OK", Request("/iclock/fdata?SN=" & SN, "PIN=1" & vbTab & "FID=0"))
        Assert.Equal("OK", Request("/iclock/ping?SN=" & SN))
        Dim Reply As String = Request("/iclock/rtdata?SN=" & SN & "&type=time")
        Dim d As Date = Now.AddMinutes(-420)
        ' DateTime counts seconds from 2000 with every month taken as 31 days, on the clock moved
        ' back 420 minutes to match ServerTZ=+0700. For example, 2001-02-03 00:00:00 gives
        ' (372+31+2)*86400 = 34992000.
        Dim Expected As Long = ((d.Year - 2000) * 12 * 31 + (d.Month - 1) * 31 + d.Day - 1) * 86400L + (d.Hour * 60 + d.Minute) * 60 + d.Second
        Dim mt As Match = Regex.Match(Reply, "^DateTime=(\d+),ServerTZ=\+0700$")
        Assert.True(mt.Success, Reply)
        ' ±5 s allows for the time between the reply and computing Expected.
        Assert.InRange(CLng(mt.Groups(1).Value), Expected - 5, Expected + 5)
        Assert.True(LogHas(SN & " Receive rtdata|"))
    End Sub

    <Fact>
    Public Sub PushPost_RepliesServerConfiguration()
        Dim SN As String = NewSN()
        NewMachine(SN, "acc")
        Dim Reply As String = Request("/iclock/push?SN=" & SN & "&pushver=3.1.1", "")
        ' Only the two ends are fixed; the lines between them are not checked.
        Assert.StartsWith("registry=ok" & vbCrLf & "RegistryCode=Uy47fxftP3" & vbCrLf & "ServerVersion=3.1.1" & vbCrLf, Reply)
        Assert.EndsWith("RequestDelay=30" & vbCrLf & "TransTimes=00:00;14:05" & vbCrLf & "TransInterval=1" & vbCrLf & "TransTables=User   Transaction" & vbCrLf &
                        "Realtime=1" & vbCrLf & "SessionID=30BFB04B2C8AECC72C01C03BFD549D15" & vbCrLf & "TimeoutSec=10", Reply)
        Assert.True(LogHas(SN & " Receive push|"))
    End Sub

    <Fact>
    Public Sub ClrLine_ConfigDatabase_ReloadsTheDatabaseSettings()
        Start()
        Dim Before As C_DataBase = MemDB()
        ' Text after ConfigDatabase/ is accepted, and the whole request line is logged.
        Assert.Equal("OK", Request("/Line/clr_Line/" & ModulClass.TDBName & "/ConfigDatabase/x"))
        Assert.True(Until(Function() Not C_DataBase.MemDB.ContainsKey(ModulClass.TDBName)))
        Assert.True(LogHas("Clr Line : GET /Line/clr_Line/" & ModulClass.TDBName & "/ConfigDatabase/x"))
        ' After the entry is dropped, a terminal request leads to a new C_DataBase with the same
        ' photo path.
        Request("/iclock/ping?SN=" & NewSN())
        Assert.NotSame(Before, MemDB())
        Assert.Equal(Before.pathPhoto, MemDB.pathPhoto)
    End Sub

    <Fact>
    Public Sub SeveralDatabases_TerminalRoutedByRegMachine()
        Start()
        Const DB2 As String = "CalbeNorHR2"
        Dim Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        ' Creates DB2 from db/schema.sql only when its data file is absent, and waits so it exists
        ' before being registered.
        If Not File.Exists(Path.Combine(Root, "sqldata", DB2 & ".db")) Then
            Dim p As Process = Process.Start(New ProcessStartInfo("dotnet", "stubs/sqlserver/bin/Debug/net10.0/sqlserver-standin.dll run --data sqldata -d " & DB2 & " -i db/schema.sql") With {.WorkingDirectory = Root, .UseShellExecute = False})
            p.WaitForExit()
        End If
        Dim SN As String = NewSN()
        Dim Other As String = NewSN()
        Dim Gone As String = NewSN()
        Dim ConStr As String = "server=127.0.0.1;database=" & DB2 & ";uid=sa;pwd=calbenor"
        Try
            Using cn As New SqlConnection(ModulClass.xConMicrosoftDataBase)
                cn.Open()
                ' SN is routed to DB2 on the local server. Gone points at AAGone on port 1, which
                ' the test expects to fail to load.
                Dim cmd As New SqlCommand("insert into REG_Machine(SN,TDBName,ServerName,UserID,PWD,Status) values(@SN,@DB,'127.0.0.1','sa','calbenor',1),(@Gone,'AAGone','127.0.0.1,1','sa','x',1)", cn)
                cmd.Parameters.AddWithValue("@SN", SN)
                cmd.Parameters.AddWithValue("@Gone", Gone)
                cmd.Parameters.AddWithValue("@DB", DB2)
                cmd.ExecuteNonQuery()
            End Using
            ' A database that can't be reached is logged, and the others still load.
            Main.LoadDBOnServer()
            Assert.True(LogHas("LoadDBOnServer:AAGone:"))

            ' A registered terminal gets its options, and its machine row is created in DB2 rather
            ' than in the main database.
            Assert.StartsWith("GET OPTION FROM: " & SN, Request("/iclock/cdata?SN=" & SN & "&options=all"))
            Assert.True(LogHas(SN & "--> มีในระบบ [" & DB2 & "]"))
            Using da As New SqlDataAdapter("select count(*) from ZFM_Machine where SN='" & SN & "'", ConStr)
                Dim dt As New DataTable
                da.Fill(dt)
                Assert.Equal(1, dt.Rows(0)(0))
            End Using
            Assert.Equal(0, Sql("select count(*) from ZFM_Machine where SN=@p0", SN).Rows(0)(0))

            ' An unregistered serial gets OK and a log line, and no machine row is created.
            Assert.Equal("OK", Request("/iclock/cdata?SN=" & Other & "&options=all"))
            Assert.True(LogHas(Other & "--> ไม่มีในระบบ"))
            Assert.Equal(0, Sql("select count(*) from ZFM_Machine where SN=@p0", Other).Rows(0)(0))
        Finally
            ' Drops the cached DB2 and both registrations, so later reloads see neither.
            C_DataBase.MemDB.Remove(DB2)
            Using cn As New SqlConnection(ModulClass.xConMicrosoftDataBase)
                cn.Open()
                Dim cmd As New SqlCommand("delete from REG_Machine where SN in (@SN,@Gone)", cn)
                cmd.Parameters.AddWithValue("@SN", SN)
                cmd.Parameters.AddWithValue("@Gone", Gone)
                cmd.ExecuteNonQuery()
            End Using
        End Try
    End Sub
End Class
