Imports System.IO

''' <summary>
''' Jobs 14, 19, 20: what an access-control panel uploads (cdata tables, registry, querydata).
''' These paths sit behind the licence check, so each handler is called as Client_Tcp calls it:
''' same fields set and the buffer as Mainserver.Tcp_Socket builds it ("POST " RawUrl, a blank
''' line, the body).
''' </summary>
Public Class AccTests
    ''' <summary>A person number no earlier run has used.</summary>
    Private Shared Function NewPin() As Long
        ' The 2 ms pause makes two back-to-back calls read different millisecond counts, so two
        ' pins drawn in one test differ.
        Threading.Thread.Sleep(2)
        ' \ binds tighter than Mod, and Mod tighter than +. The result is 700000000000 plus the
        ' milliseconds since year 1 taken modulo 10^11, so every pin lies in
        ' 700000000000..799999999999 and cannot collide with the small fixed pins the tests use,
        ' such as 0 or 57.
        Return 700000000000L + (DateTime.Now.Ticks \ 10000) Mod 100000000000L
    End Function

    ''' <summary>
    ''' Nine raw bytes, matching the size=9 field of the ATTPHOTO bodies. Their base64 form is 12
    ''' characters long, which is the size=12 given in the userpic and biophoto lines.
    ''' </summary>
    Private Shared ReadOnly Jpg As String = Convert.ToBase64String(New Byte() {&HFF, &HD8, &HFF, &HE0, 1, 2, 3, &HFF, &HD9})

    ''' <summary>
    ''' Builds one rtlog record as tab-separated key=value pairs ending in a line feed. The pin is
    ''' the only field given as a number, and cardno is always 0. The fixed maskflag=1 and
    ''' eventaddr=1 are what the temperature test later reads back from ZFP_TimeInOut as "|1|1".
    ''' </summary>
    Private Shared Function RtLine(ByVal Time As String, ByVal Pin As Long, ByVal Temperature As String) As String
        Return "time=" & Time & vbTab & "pin=" & Pin & vbTab & "cardno=0" & vbTab & "eventaddr=1" & vbTab & "event=0" & vbTab &
               "inoutstatus=0" & vbTab & "verifytype=1" & vbTab & "index=12" & vbTab & "sitecode=0" & vbTab & "linkid=0" & vbTab &
               "maskflag=1" & vbTab & "temperature=" & Temperature & vbTab & "convtemperature=0" & vbLf
    End Function

    <Fact>
    Public Sub AccPhoto_SavesPhotoFileAndShowPhotoRow()
        Dim SN As String = NewSN()
        NewMachine(SN, "acc")
        ' The pin field carries both a timestamp and a person number. "20260115083005-57.jpg"
        ' should become the folder 2026\0115, the file 083005-57.jpg, the time 2026-01-15 08:30:05
        ' and the PersonCardID 57.
        Dim sBuffer As String = Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=ATTPHOTO&count=1",
                                    "pin=20260115083005-57.jpg" & vbTab & "sn=" & SN & vbTab & "size=9" & vbTab & "photo=" & Jpg & vbLf)
        Dim ck As New C_PhotoAcc(Program.Main, MemDB())
        ck.SN = SN
        ' attpholog receives the text buffer together with its UTF-8 bytes, so the photo can be
        ' taken from the bytes while the fields are read from the text.
        ck.attpholog(sBuffer, Text.Encoding.UTF8.GetBytes(sBuffer))

        ' The file sits under pathPhoto\SN\yyyy\MMdd\ with backslashes. The stored PathFile below
        ' uses forward slashes and is relative to pathPhoto.
        Assert.Equal(Convert.FromBase64String(Jpg), File.ReadAllBytes(MemDB.pathPhoto & "\" & SN & "\2026\0115\083005-57.jpg"))
        Dim r As DataRow = Sql("select DateI,PersonCardID,PathFile from ZFP_ShowPhoto where SN=@p0", SN).Rows(0)
        Assert.Equal(New Date(2026, 1, 15, 8, 30, 5), CDate(r("DateI")))
        Assert.Equal(57, CInt(r("PersonCardID")))
        Assert.Equal("/" & SN & "/2026/0115/083005-57.jpg", r("PathFile"))

        ' A body short of its fields, and a photo that is not base64, are logged and dropped.
        ck.attpholog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=ATTPHOTO&count=1", "pin=20260115083006-58.jpg" & vbLf), Nothing)
        ' The first call has only a pin field. This one has every field, but its photo value "#"
        ' is not valid base64. Neither may add a ZFP_ShowPhoto row.
        ck.attpholog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=ATTPHOTO&count=1",
                         "pin=20260115083007-59.jpg" & vbTab & "sn=" & SN & vbTab & "size=9" & vbTab & "photo=#" & vbLf), Nothing)
        ' Each failure kind leaves its own log text: the short body logs "Image Body" and the bad
        ' base64 logs "Save".
        Assert.True(LogHas(SN & "-->Photo:Image Body:") AndAlso LogHas(SN & "-->Photo:Save:"))
        ' Only the good upload from the start of the test remains for this SN.
        Assert.Equal(1, Sql("select count(*) from ZFP_ShowPhoto where SN=@p0", SN).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Rtlog_StoresScanInTimeInOutAndTemperatureInZfpTemperature()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        Dim db As C_DataBase = MemDB()
        Dim Was As Boolean = db.chkUnRegisPerson
        db.chkUnRegisPerson = True  ' ZFM_ConfigServer.chkUnRegisPerson on: temperatures are kept
        ' Try/Finally puts the shared flag back even when an assertion fails, so later tests see
        ' chkUnRegisPerson as it was.
        Try
            Dim ck As New C_rtlog(Program.Main, db)
            ck.SN = SN
            ck.MachID = MachID
            ck.MachName = ""
            ' The second line is an unregistered person (pin 0): only the temperature is kept.
            Assert.True(ck.attlog_Process(Buf("/iclock/cdata?SN=" & SN & "&table=rtlog&Stamp=9999",
                                              RtLine("2026-01-15 08:30:05", Pin, "36.7") & RtLine("2026-01-15 08:32:00", 0, "38.1"))))

            Dim t As DataTable = Sql("select PersonCardID,TimeInout,InOutMode,VerifyMode,Temperature,maskflag,eventaddr from ZFP_TimeInOut where MachID=@p0", MachID)
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal(Pin, CLng(t.Rows(0)("PersonCardID")))
            ' The scan time 08:30:05 is stored as 08:30:00, because the seconds are dropped.
            Assert.Equal(New Date(2026, 1, 15, 8, 30, 0), CDate(t.Rows(0)("TimeInout")))
            Assert.Equal("36.7|1|1", t.Rows(0)("Temperature") & "|" & t.Rows(0)("maskflag") & "|" & t.Rows(0)("eventaddr"))
            Dim tp As DataTable = Sql("select PersonCardID,Temperature from ZFP_Temperature where MachID=@p0 order by PersonCardID", MachID)
            ' One temperature row per line: the registered pin and pin 0 each get one, although
            ' ZFP_TimeInOut got only one row.
            Assert.Equal(2, tp.Rows.Count)
            ' Ordering by PersonCardID puts pin 0 first, so the unregistered person's 38.1 comes
            ' before the registered 36.7.
            Assert.Equal("0:38.1", tp.Rows(0)("PersonCardID") & ":" & tp.Rows(0)("Temperature"))
            Assert.Equal("36.7", tp.Rows(1)("Temperature"))
        Finally
            db.chkUnRegisPerson = Was
            ' The temperature rows for this machine are deleted after the test ends.
            Sql("delete from ZFP_Temperature where MachID=@p0", MachID)
        End Try
    End Sub

    <Fact>
    Public Sub Rtlog_SkipsScansOfTheSameMinuteAndResentScans()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        ' The three scans fall in two minutes: 08:30:05 and 08:30:40 both truncate to 08:30, and
        ' 08:31:10 truncates to 08:31.
        Dim sBuffer As String = Buf("/iclock/cdata?SN=" & SN & "&table=rtlog&Stamp=9999",
                                    RtLine("2026-01-15 08:30:05", Pin, "0") & RtLine("2026-01-15 08:30:40", Pin, "0") & RtLine("2026-01-15 08:31:10", Pin, "0"))
        ' The identical buffer is sent twice, each time through a fresh handler, so duplicates
        ' must be caught against stored rows rather than inside one handler.
        For i As Integer = 1 To 2
            Dim ck As New C_rtlog(Program.Main, MemDB())
            ck.SN = SN
            ck.MachID = MachID
            ck.MachName = ""
            Assert.True(ck.attlog_Process(sBuffer))
        Next
        Dim t As DataTable = Sql("select TimeInout from ZFP_TimeInOut where MachID=@p0 order by TimeInout", MachID)
        ' Six lines sent in all, yet only two rows are kept: one each for 08:30 and 08:31.
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(New Date(2026, 1, 15, 8, 31, 0), CDate(t.Rows(1)(0)))
    End Sub

    <Fact>
    Public Sub AccUser_StoresPersonAndPersonMachine()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        Dim ck As New C_userAcc(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' The first line has the full user field set; the second stops after an empty password.
        ' The name "Somchai Jaidee" should split at the space into FnameE and LnameE.
        ck.usinlog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=user&count=1",
                       "user uid=1" & vbTab & "cardno=123" & vbTab & "pin=" & Pin & vbTab & "password=9" & vbTab & "group=1" & vbTab &
                       "starttime=0" & vbTab & "endtime=0" & vbTab & "name=Somchai Jaidee" & vbTab & "privilege=14" & vbTab & "disable=0" & vbTab & "verify=0" & vbLf &
                       "user uid=2" & vbTab & "cardno=0" & vbTab & "pin=" & Pin + 1 & vbTab & "password=" & vbLf))

        ' The pin becomes both PersonID and PersonCardID, and its text form becomes PersonCode.
        Dim r As DataRow = Sql("select * from ZFP_Person where PersonID=@p0", Pin).Rows(0)
        Assert.Equal(Pin, CLng(r("PersonCardID")))
        Assert.Equal(Pin.ToString, r("PersonCode"))
        ' Checks how the fields map to columns: privilege to privilege_, password to pass_Word,
        ' cardno to CardProx and group to group_.
        Assert.Equal("Somchai|Jaidee|14|9|123|1", r("FnameE") & "|" & r("LnameE") & "|" & r("privilege_") & "|" & r("pass_Word") & "|" & r("CardProx") & "|" & r("group_"))
        Assert.Equal(1, Sql("select count(*) from ZFP_Person_Machine where PersonCardID=@p0 and MachID=@p1", Pin, MachID).Rows(0)(0))
        ' A line short of fields takes nothing from the line before it.
        Assert.Equal(0, Sql("select count(*) from ZFP_Person where PersonID=@p0 and FnameE='Somchai'", Pin + 1).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AccUserPic_SavesFileAndUserPicPath()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        ' The person row is created first, because the test expects the upload to set UserPicPath
        ' on an existing row.
        Sql("insert into ZFP_Person(PersonID,PersonCode,PersonCardID) values(@p0,@p1,@p0)", Pin, Pin.ToString)
        Dim ck As New C_UserPicAcc(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ck.Biolog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=userpic&count=1",
                      "userpic pin=" & Pin & vbTab & "filename=" & Pin & ".jpg" & vbTab & "size=12" & vbTab & "content=" & Jpg & vbLf))

        Assert.Equal(Convert.FromBase64String(Jpg), File.ReadAllBytes(MemDB.pathPhoto & "\pers\userpic\" & Pin & ".jpg"))
        ' The stored path is relative to pathPhoto and uses forward slashes.
        Assert.Equal("/pers/userpic/" & Pin & ".jpg", Sql("select UserPicPath from ZFP_Person where PersonID=@p0", Pin).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AccBioPhoto_SavesFileBioPhotoPathAndEnrollLog()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        Sql("insert into ZFP_Person(PersonID,PersonCode,PersonCardID) values(@p0,@p1,@p0)", Pin, Pin.ToString)
        Dim db As C_DataBase = MemDB()
        Dim Was As Integer = db.Ck_Case
        db.Ck_Case = 2  ' ZFM_Case.Tcase 2: enrolments are logged
        Try
            Dim ck As New C_BioPhotoAcc(Program.Main, db)
            ck.SN = SN
            ck.MachID = MachID
            ck.Biolog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=biophoto&count=1",
                          "biophoto pin=" & Pin & vbTab & "filename=" & Pin & ".jpg" & vbTab & "type=9" & vbTab & "size=12" & vbTab & "content=" & Jpg & vbLf))
        Finally
            db.Ck_Case = Was
        End Try

        Assert.Equal(Convert.FromBase64String(Jpg), File.ReadAllBytes(MemDB.pathPhoto & "\pers\biophoto\" & Pin & ".jpg"))
        Assert.Equal("/pers/biophoto/" & Pin & ".jpg", Sql("select BioPhotoPath from ZFP_Person where PersonID=@p0", Pin).Rows(0)(0))
        ' With enrolment logging on, the upload also writes a ZFP_EnrollBio row for this person
        ' and machine, with remark "biophoto".
        Assert.Equal("biophoto", Sql("select Remark from ZFP_EnrollBio where PersonCardID=@p0 and MachID=@p1", Pin, MachID).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PhotoUploads_RefuseNamesOutsideThePhotoFolder()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        Sql("insert into ZFP_Person(PersonID,PersonCode,PersonCardID) values(@p0,@p1,@p0)", Pin, Pin.ToString)
        ' Outside is the folder one level above pathPhoto, with a trailing slash. Each "../" name
        ' below tries to climb out of the photo folder into places such as this one.
        Dim Outside As String = Path.GetFullPath(MemDB.pathPhoto & "/..") & "/"

        Dim pic As New C_UserPicAcc(Program.Main, MemDB())
        pic.SN = SN
        pic.MachID = MachID
        ' A userpic filename starting with ../../../ must not be written and must not set
        ' UserPicPath.
        pic.Biolog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=userpic&count=1",
                       "userpic pin=" & Pin & vbTab & "filename=../../../" & Pin & ".jpg" & vbTab & "size=12" & vbTab & "content=" & Jpg & vbLf))
        Dim bio As New C_BioPhotoAcc(Program.Main, MemDB())
        bio.SN = SN
        bio.MachID = MachID
        ' The biophoto upload gets a different file name (suffix b), so each of the three refusals
        ' is checked against its own path.
        bio.Biolog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=biophoto&count=1",
                       "biophoto pin=" & Pin & vbTab & "filename=../../../" & Pin & "b.jpg" & vbTab & "type=9" & vbTab & "size=12" & vbTab & "content=" & Jpg & vbLf))
        Dim sBuffer As String = Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=ATTPHOTO&count=1",
                                    "pin=20260115083005-../../../../../../" & Pin & "c" & vbTab & "sn=" & SN & vbTab & "size=9" & vbTab & "photo=" & Jpg & vbLf)
        Dim photo As New C_PhotoAcc(Program.Main, MemDB())
        photo.SN = SN
        photo.attpholog(sBuffer, Text.Encoding.UTF8.GetBytes(sBuffer))

        Assert.False(File.Exists(Outside & Pin & ".jpg"))
        Assert.False(File.Exists(Outside & Pin & "b.jpg"))
        Assert.False(File.Exists(Outside & Pin & "c"))
        Dim r As DataRow = Sql("select UserPicPath,BioPhotoPath from ZFP_Person where PersonID=@p0", Pin).Rows(0)
        ' Both paths stay NULL, so a refused file also leaves the person row untouched.
        Assert.True(IsDBNull(r(0)) AndAlso IsDBNull(r(1)))
        Assert.Equal(0, Sql("select count(*) from ZFP_ShowPhoto where SN=@p0", SN).Rows(0)(0))
        ' At least one of the refusals is logged with "Photo:File Name:".
        Assert.True(LogHas(SN & "-->Photo:File Name:"))
    End Sub

    <Fact>
    Public Sub AccBioData_StoresBiodataAndBioDataTemplates()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        Dim ck As New C_BioDataACC(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' The lowercase form: tablename=biodata, with each line prefixed "biodata" and keys in
        ' lowercase.
        ck.Biolog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=biodata&count=1",
                      "biodata pin=" & Pin & vbTab & "no=3" & vbTab & "index=0" & vbTab & "valid=1" & vbTab & "duress=0" & vbTab &
                      "type=1" & vbTab & "majorver=12" & vbTab & "minorver=0" & vbTab & "format=0" & vbTab & "tmp=SmFpZGVl" & vbLf))
        Dim ck2 As New C_BioDataACC(Program.Main, MemDB())
        ck2.SN = SN
        ck2.MachID = MachID
        ' The second request uses type=BioData instead of tablename and mixes two line shapes. One
        ' is an upper-case TYPE/NO/PIN/TMP line without MajorVer; the other is a "BIODATA" line
        ' with mixed-case keys and a CRLF ending.
        ck2.Biolog(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&type=BioData",
                       "TYPE=2" & vbTab & "NO=4" & vbTab & "PIN=" & Pin & vbTab & "TMP=U29tY2hhaQ==" & vbLf &
                       "BIODATA Pin=" & Pin & vbTab & "No=5" & vbTab & "Index=0" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab &
                       "Type=1" & vbTab & "MajorVer=12" & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=QUJD" & vbCrLf))

        Dim t As DataTable = Sql("select TemplateNo,BioType,MajorVer,Template from ZFP_BioTemplate where PersonCardID=@p0 order by TemplateNo", Pin)
        ' One row per template number: 3 from the first request, 4 and 5 from the second.
        Assert.Equal(3, t.Rows.Count)
        Assert.Equal("3|1|12|SmFpZGVl", String.Join("|", t.Rows(0).ItemArray))
        ' The line without MajorVer is stored with MajorVer 10.
        Assert.Equal("4|2|10|U29tY2hhaQ==", String.Join("|", t.Rows(1).ItemArray))
        Assert.Equal("5|1|12|QUJD", String.Join("|", t.Rows(2).ItemArray))
    End Sub

    <Fact>
    Public Sub AccTemplateV10_StoresFingerTemplate()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        Dim ck As New C_templatev10(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' A templatev10 line is a fingerprint: fingerid 6 should become TemplateNo 6 with BioType
        ' 1 and MajorVer 10.
        ck.Tmp10log(Buf("/iclock/cdata?SN=" & SN & "&table=tabledata&tablename=templatev10&count=1",
                        "templatev10 size=8" & vbTab & "uid=1" & vbTab & "pin=" & Pin & vbTab & "fingerid=6" & vbTab & "valid=1" & vbTab &
                        "template=RmluZ2Vy" & vbTab & "endtag=" & vbLf))

        Dim t As DataTable = Sql("select TemplateNo,BioType,MajorVer,Template from ZFP_BioTemplate where PersonCardID=@p0", Pin)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal("6|1|10|RmluZ2Vy", String.Join("|", t.Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub Registry_AccPanelDoorsAndReadersIntoZfpDoorAndZfpReader()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        ' The machine name gives the prefix of every door and reader name below, such as "Gate -
        ' 1".
        Sql("update ZFM_Machine set MachName='Gate' where MachID=@p0", MachID)
        ' The registry body is comma-separated key=value lines. LockCount=4 and ReaderCount=8
        ' decide how many doors and readers are made.
        Dim sBuffer As String = Buf("/iclock/registry?SN=" & SN,
                                    "DeviceType=acc,~DeviceName=Panel,FirmVer=AC Ver 4.7.8,PushVersion=Ver 2.0.33,CommType=ethernet,IPAddress=10.0.0.9" & vbLf &
                                    "LockCount=4,ReaderCount=8,AuxInCount=4,AuxOutCount=4" & vbLf)
        ' Client_Tcp.registry passes on panels with more than one lock (LockCount=4 here).
        Dim ck As New C_Registry(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ck.Devicecmd_Process(sBuffer, False)

        Assert.Equal("4|8", String.Join("|", Sql("select LockCount,ReaderCount from ZFM_Machine where MachID=@p0", MachID).Rows(0).ItemArray))
        Dim d As DataTable = Sql("select DoorNo,DoorName from ZFP_Door where MachID=@p0 order by DoorNo", MachID)
        ' One door per lock, numbered from 1 and named "<MachName> - <DoorNo>".
        Assert.Equal("1|Gate - 1;2|Gate - 2;3|Gate - 3;4|Gate - 4", String.Join(";", d.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
        ' Two readers a door, In then Out.
        Dim rd As DataTable = Sql("select DoorNo,ReaderNo,ReaderName,InOutMode from ZFP_Reader where MachID=@p0 order by ReaderNo", MachID)
        ' Reader k belongs to door (k+1)\2. Odd readers are In and even readers are Out; for
        ' example reader 5 is door 3, In.
        Assert.Equal("1|1|Gate - 1 - In|In;1|2|Gate - 1 - Out|Out;2|3|Gate - 2 - In|In;2|4|Gate - 2 - Out|Out;3|5|Gate - 3 - In|In;3|6|Gate - 3 - Out|Out;4|7|Gate - 4 - In|In;4|8|Gate - 4 - Out|Out",
                     String.Join(";", rd.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub QueryData_TransactionIntoTimeInOut()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim Pin As Long = NewPin()
        ' time_second as the panel counts it: ((years since 2000 * 12 + month - 1) * 31 + day - 1) days, plus the time of day.
        Dim Stamp As Long = (((2026 - 2000) * 12 + 0) * 31 + 14) * 86400L + 8 * 3600 + 30 * 60 + 5
        Dim ck As New C_transaction(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        Assert.True(ck.attlog_Process(Buf("/iclock/querydata?SN=" & SN & "&type=tabledata&cmdid=5&tablename=transaction&count=1&packcnt=1&packidx=1",
                                          "transaction index=1" & vbTab & "cardno=0" & vbTab & "pin=" & Pin & vbTab & "verified=1" & vbTab & "doorid=1" & vbTab &
                                          "eventtype=0" & vbTab & "inoutstate=1" & vbTab & "time_second=" & Stamp & vbTab & "maskflag=1" & vbTab &
                                          "temperature=36.5" & vbTab & "convtemperature=0" & vbLf)))

        Dim r As DataRow = Sql("select PersonCardID,TimeInout,InOutMode,VerifyMode,Temperature from ZFP_TimeInOut where MachID=@p0", MachID).Rows(0)
        Assert.Equal(Pin, CLng(r("PersonCardID")))
        ' The decoded 08:30:05 is stored without its seconds.
        Assert.Equal(New Date(2026, 1, 15, 8, 30, 0), CDate(r("TimeInout")))
        ' inoutstate=1 becomes InOutMode and verified=1 becomes VerifyMode. The temperature is
        ' kept as it was sent.
        Assert.Equal("1|1|36.5", r("InOutMode") & "|" & r("VerifyMode") & "|" & r("Temperature"))
    End Sub

    <Fact>
    Public Sub QueryData_OptionsIntoMachineDoorsAndConfigTemp()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim ck As New C_SetOption(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' The options body mixes machine facts (locks, readers, firmware, IP, fingerprint version)
        ' with temperature and mask settings, all on comma-separated lines.
        ck.Devicecmd_Process(Buf("/iclock/querydata?SN=" & SN & "&type=options&cmdid=6&tablename=options&count=1&packcnt=1&packidx=1",
                                 "~DeviceName=Panel,LockCount=4,ReaderCount=8,FirmVer=AC Ver 4.7.8,IPAddress=10.0.0.9,~ZKFPVersion=10" & vbLf &
                                 "~SerialNumber=" & SN & ",IRTempDetectionFunOn=1,EnalbeIRTempDetection=1,IRTempThreshold=37.5,EnalbeMaskDetection=1,IRTempUnit=0" & vbLf))

        ' ~ZKFPVersion=10 is stored as FPVersion and IRTempDetectionFunOn=1 reads back as True.
        ' Both fields are held in ZFM_Machine.
        Assert.Equal("4|8|10.0.0.9|AC Ver 4.7.8|Panel|10|True", String.Join("|", Sql("select LockCount,ReaderCount,IPAddress,FWVersion,DeviceName,FPVersion,IRTempDetectionFunOn from ZFM_Machine where MachID=@p0", MachID).Rows(0).ItemArray))
        ' As in the registry test, the lock and reader counts also create the door and reader
        ' rows.
        Assert.Equal(4, Sql("select count(*) from ZFP_Door where MachID=@p0", MachID).Rows(0)(0))
        Assert.Equal(8, Sql("select count(*) from ZFP_Reader where MachID=@p0", MachID).Rows(0)(0))
        ' The temperature and mask options are stored for this machine in ZFP_ConfigTemp.
        Assert.Equal("1|37.5|1|0", String.Join("|", Sql("select EnalbeIRTempDetection,IRTempThreshold,EnalbeMaskDetection,IRTempUnit from ZFP_ConfigTemp where MachID=@p0", MachID).Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub QueryData_CountIntoMachineCounts_UnlicensedGetsOnlyOK()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        Dim RawUrl As String = "/iclock/querydata?SN=" & SN & "&type=count&cmdid=7&tablename=user,transaction,biodata,biophoto&count=4&packcnt=1&packidx=1"
        Dim Body As String = "user=3" & vbLf & "transaction=7" & vbLf & "biodata=2" & vbLf & "biophoto=1" & vbLf
        ' Through HTTP the unlicensed panel is told OK and nothing is stored.
        Assert.Equal("OK", Request(RawUrl, Body))
        ' UserCount is still NULL, which shows the HTTP path stored nothing.
        Assert.True(IsDBNull(Sql("select UserCount from ZFM_Machine where MachID=@p0", MachID).Rows(0)(0)))

        Dim ck As New C_Count(Program.Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' Calling the handler directly, as the licensed path would, does store the counts.
        Assert.True(ck.CountData(Buf(RawUrl, Body)))
        ' Each count lands in its column: biodata is stored as FPCount and biophoto as FaceCount.
        Assert.Equal("3|7|2|1", String.Join("|", Sql("select UserCount,TransactionCount,FPCount,FaceCount from ZFM_Machine where MachID=@p0", MachID).Rows(0).ItemArray))
    End Sub
End Class
