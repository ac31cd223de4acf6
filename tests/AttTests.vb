Imports System.IO
Imports System.Net

''' <summary>
''' Jobs 8-13: the machine check, the cdata options reply, and what an attendance terminal pushes
''' (ATTLOG, OPERLOG, ATTPHOTO, BIODATA). The licensed handlers are called as
''' Client_Tcp.cdataProcess calls them.
''' </summary>
Public Class AttTests
    ''' <summary>
    ''' Shared starting pin: seconds since year 1 modulo 400000, plus 500000, so it lies in
    ''' 500000..899999. Tests that create people first increment it, so each run and each test gets
    ''' a fresh pin.
    ''' </summary>
    Private Shared Pin As Integer = CInt(DateTime.Now.Ticks \ 10000000 Mod 400000) + 500000

    ''' <summary>The buffer Mainserver.Tcp_Socket hands Client_Tcp for a cdata POST.</summary>
    Private Function Buffer(ByVal SN As String, ByVal Table As String, ByVal Body As String) As String
        ' Stamp=9999 is the same for every call; only the SN, table and body differ.
        Return Buf("/iclock/cdata?SN=" & SN & "&table=" & Table & "&Stamp=9999", Body)
    End Function

    ''' <summary>The ATTLOG handler as cdataProcess calls it for a machine.</summary>
    Private Function AttLog(ByVal SN As String, ByVal MachID As String, ByVal Body As String) As Boolean
        ' MachName is set to the SN, the same name an unknown SN's machine row receives.
        Dim ck As New C_attlog(Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ck.MachName = SN
        Return ck.attlog_Process(Buffer(SN, "ATTLOG", Body))
    End Function

    Private Function Scans(ByVal MachID As String) As DataTable
        ' Sorted by scan time, so tests can index rows in the order the scans happened.
        Return Sql("select PersonCardID,TimeInout,InOutMode,VerifyMode,WorkCode from ZFP_TimeInOut where MachID=@p0 order by TimeInout", MachID)
    End Function

    <Fact>
    Public Sub MachineCheck_UnknownSNGetsRowAndUnvalidatedOnlyGetsOK()
        Dim SN As String = NewSN()
        ' An ATTLOG line of seven tab-separated fields: pin, time, then five more.
        Dim Body As String = "1001" & vbTab & "2026-12-01 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf
        ' An SN with no machine row still gets "OK", and the request creates the row.
        Assert.Equal("OK", Request("/iclock/cdata?SN=" & SN & "&table=ATTLOG&Stamp=1", Body))
        Dim m As DataTable = Sql("select MachID,MachName,SN_Code,Last_Time from ZFM_Machine where SN=@p0", SN)
        Assert.Equal(1, m.Rows.Count)
        Assert.Equal(SN, m.Rows(0)("MachName"))
        ' The new row has an empty SN_Code and a Last_Time set, which shows the request was
        ' recorded.
        Assert.Equal("", m.Rows(0)("SN_Code"))
        Assert.False(IsDBNull(m.Rows(0)("Last_Time")))
        ' Two SN_Code values, one short and one long, are set in turn. Each still gets only "OK",
        ' and neither lets scans through.
        For Each Code As String In {"ZZ", "3F9A0C12B4D6E8F00112233445566778"}
            Sql("update ZFM_Machine set SN_Code=@p0 where SN=@p1", Code, SN)
            Assert.Equal("OK", Request("/iclock/cdata?SN=" & SN & "&table=ATTLOG&Stamp=1", Body))
        Next
        Assert.Equal(0, Scans(m.Rows(0)("MachID").ToString).Rows.Count)
        ' The repeated requests reuse the one machine row for this SN.
        Assert.Equal(1, Sql("select count(*) from ZFM_Machine where SN=@p0", SN).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CdataGet_RepliesOptionsForAccAndForAttWithAndWithoutFace()
        Dim Acc As String = NewSN()
        NewMachine(Acc, "acc")
        ' An acc machine gets a four-line reply that echoes the requested pushver 3.1.2 as
        ' PushProtVer.
        Assert.Equal("OK" & vbCrLf & "PushOptionsFlag=1" & vbCrLf & "PushProtVer=3.1.2" & vbCrLf & "Encrypt=0",
                     Request("/iclock/cdata?SN=" & Acc & "&options=all&pushver=3.1.2"))

        Dim Face As String = NewSN()
        NewMachine(Face, "att")
        ' A face-capable att machine with stored stamps, which should appear in the reply.
        Sql("update ZFM_Machine set isNotFaceRegconize=0,ATTLOGStamp='7766',OPERLOGStamp='5544' where SN=@p0", Face)
        Dim Reply As String = Request("/iclock/cdata?SN=" & Face & "&options=all&pushver=2.4.1")
        Assert.StartsWith("GET OPTION FROM: " & Face & vbCrLf & "ATTLOGStamp=7766" & vbCrLf & "OPERLOGStamp=5544" & vbCrLf, Reply)
        ' The reply gives PushProtVer 2.4.0 although 2.4.1 was requested.
        Assert.Contains("PushProtVer=2.4.0" & vbCrLf, Reply)
        Assert.Contains("TimeZone=7" & vbCrLf, Reply)
        Assert.DoesNotContain("TableNameStamp", Reply)

        Dim NoFace As String = NewSN()
        NewMachine(NoFace, "att")
        Sql("update ZFM_Machine set isNotFaceRegconize=1 where SN=@p0", NoFace)
        Reply = Request("/iclock/cdata?SN=" & NoFace & "&options=all")
        ' With no stored ATTLOGStamp, the reply carries the key with an empty value.
        Assert.StartsWith("GET OPTION FROM: " & NoFace & vbCrLf & "ATTLOGStamp=" & vbCrLf, Reply)
        ' This reply ends with TimeZoneclock, TimeZone and a bare TableNameStamp line, which the
        ' face machine's reply above does not contain.
        Assert.EndsWith("TimeZoneclock=1" & vbCrLf & "TimeZone=7" & vbCrLf & "TableNameStamp" & vbCrLf, Reply)
        Assert.DoesNotContain("PushProtVer", Reply)
    End Sub

    <Fact>
    Public Sub AttLog_StoresScansInTimeInOut()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        ' Ten fields a line. The second line shows the order: pin, time, InOutMode 1, VerifyMode
        ' 15, WorkCode 3.
        Dim Body As String = "1001" & vbTab & "2026-12-01 08:01:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
                             "1002" & vbTab & "2026-12-01 17:30:00" & vbTab & "1" & vbTab & "15" & vbTab & "3" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf
        Assert.True(AttLog(SN, MachID, Body))
        Dim t As DataTable = Scans(MachID)
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(1001D, CDec(t.Rows(0)("PersonCardID")))
        Assert.Equal(#12/1/2026 8:01:00 AM#, CDate(t.Rows(0)("TimeInout")))
        Assert.Equal(1002D, CDec(t.Rows(1)("PersonCardID")))
        Assert.Equal("1", t.Rows(1)("InOutMode"))
        Assert.Equal(15D, CDec(t.Rows(1)("VerifyMode")))
        Assert.Equal("3", t.Rows(1)("WorkCode"))
    End Sub

    <Fact>
    Public Sub AttLog_ZeroesSecondsSkipsDuplicatesAndBadLines()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        Dim Line As Func(Of String, String, String) = Function(P, Tm) P & vbTab & Tm & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf
        ' Seconds are zeroed (Ck_Case 1, UseSecound 0): both scans of 08:15 make one row.
        Assert.True(AttLog(SN, MachID, Line("2001", "2026-12-02 08:15:42") & Line("2001", "2026-12-02 08:15:59") &
                                       Line("0", "2026-12-02 08:20:00") & Line("abc", "2026-12-02 08:21:00")))
        ' The same scan sent again by a new request is not stored twice.
        Assert.True(AttLog(SN, MachID, Line("2001", "2026-12-02 08:15:10") & Line("2002", "2026-12-02 09:00:00")))
        ' A line that cannot be cut stops the batch; rows before it are kept.
        Assert.True(AttLog(SN, MachID, Line("2003", "2026-12-02 10:00:00") & "2004 no tabs" & vbLf & Line("2005", "2026-12-02 11:00:00")))
        Dim t As DataTable = Scans(MachID)
        ' Three batches leave three rows: the 08:15:10 resend matched the stored 08:15:00.
        Assert.Equal({"2001 08:15:00", "2002 09:00:00", "2003 10:00:00"},
                     t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("PersonCardID")) & " " & CDate(r("TimeInout")).ToString("HH:mm:ss")).ToArray)
        ' The rejected lines leave a "Savelog" entry in the log.
        Assert.True(LogHas(SN & "-->attlog:Savelog:"))
    End Sub

    <Fact>
    Public Sub OperLog_StoresOpLogPersonTemplatesFaceAndPhotos()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        ' A new pin for the person this test creates.
        Pin += 1
        Dim P As String = Pin.ToString
        Dim Photo As String = Convert.ToBase64String(Jpeg(40, 40))
        ' One OPERLOG batch: an OPLOG line (type 4), a USER line, a fingerprint (FP) and a face
        ' template (FACE).
        Dim Body As String =
            "OPLOG 4" & vbTab & "0" & vbTab & "2026-12-03 09:10:11" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
            "USER PIN=" & P & vbTab & "Name=Somchai Jaidee" & vbTab & "Pri=14" & vbTab & "Passwd=123" & vbTab & "Card=[0001234567]" & vbTab & "Grp=1" & vbTab & "TZ=0000000100000000" & vbTab & "Verify=0" & vbLf &
            "FP PIN=" & P & vbTab & "FID=6" & vbTab & "Size=8" & vbTab & "Valid=1" & vbTab & "TMP=TVNTMjEAAAA=" & vbLf &
            "FACE PIN=" & P & vbTab & "FID=0" & vbTab & "SIZE=8" & vbTab & "VALID=1" & vbTab & "TMP=RkFDRURBVEE=" & vbLf
        ' The photos come in a later batch, once the person exists (the paths are set on ZFP_Person).
        Dim Photos As String =
            "BIOPHOTO PIN=" & P & vbTab & "FileName=" & P & ".jpg" & vbTab & "Type=9" & vbTab & "Size=" & Photo.Length & vbTab & "Content=" & Photo & vbLf &
            "USERPIC PIN=" & P & vbTab & "FileName=" & P & ".jpg" & vbTab & "Size=" & Photo.Length & vbTab & "Content=" & Photo & vbLf
        Dim ck As New C_oplog(Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' Photo uploads are switched on for this handler so the BIOPHOTO and USERPIC lines are
        ' acted on.
        ck.chkNotUploadPhoto = False
        Assert.True(ck.oplog(Buffer(SN, "OPERLOG", Body)))
        ' A fresh handler is used for the second batch, as a new request would create one.
        ck = New C_oplog(Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ck.chkNotUploadPhoto = False
        Assert.True(ck.oplog(Buffer(SN, "OPERLOG", Photos)))

        Dim op As DataTable = Sql("select OPTime,OptypeID from ZFP_OpLogManchine where MachID=@p0", MachID)
        Assert.Equal(1, op.Rows.Count)
        Assert.Equal(#12/3/2026 9:10:11 AM#, CDate(op.Rows(0)("OPTime")))
        ' The number after "OPLOG" becomes OptypeID.
        Assert.Equal(4D, CDec(op.Rows(0)("OptypeID")))
        Dim pr As DataTable = Sql("select * from ZFP_Person where PersonID=@p0", Pin)
        Assert.Equal(1, pr.Rows.Count)
        Assert.Equal("Somchai", pr.Rows(0)("FnameE"))
        Assert.Equal("Jaidee", pr.Rows(0)("LnameE"))
        Assert.Equal("14", pr.Rows(0)("privilege_"))
        ' The card is sent in brackets as [0001234567] and stored without them.
        Assert.Equal("0001234567", pr.Rows(0)("CardProx"))
        Assert.Equal("/pers/biophoto/" & P & ".jpg", pr.Rows(0)("BioPhotoPath"))
        Assert.Equal("/pers/userpic/" & P & ".jpg", pr.Rows(0)("UserPicPath"))
        Assert.Equal(1, Sql("select count(*) from ZFP_Person_Machine where PersonCardID=@p0 and MachID=@p1", Pin, MachID).Rows(0)(0))
        ' FP FID=6 becomes TemplateNo 6 in ZFP_BioTemplate.
        Assert.Equal("TVNTMjEAAAA=", Sql("select Template from ZFP_BioTemplate where PersonCardID=@p0 and TemplateNo=6", Pin).Rows(0)(0))
        ' The face template goes to its own table, ZFP_PersonFace, keyed by FID.
        Assert.Equal("RkFDRURBVEE=", Sql("select Template from ZFP_PersonFace where PersonCardID=@p0 and FID=0", Pin).Rows(0)(0))
        Assert.Equal(Convert.FromBase64String(Photo), File.ReadAllBytes(MemDB().pathPhoto & "/pers/biophoto/" & P & ".jpg"))
        Assert.Equal(Convert.FromBase64String(Photo), File.ReadAllBytes(MemDB().pathPhoto & "/pers/userpic/" & P & ".jpg"))
    End Sub

    <Fact>
    Public Sub OperLog_ResentBatchUpdatesPersonWithoutDuplicatesAndRefusesPhotoOutsideFolder()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        Pin += 1
        Dim User As Func(Of String, String) = Function(Pri) "OPLOG 6" & vbTab & "0" & vbTab & "2026-12-05 10:00:00" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
            "USER PIN=" & Pin & vbTab & "Name=Anan" & vbTab & "Pri=" & Pri & vbTab & "Passwd=" & vbTab & "Card=[0000000001]" & vbTab & "Grp=1" & vbTab & "TZ=0000000100000000" & vbTab & "Verify=0" & vbLf
        ' Two batches with the same OPLOG line and person. The second raises Pri from 0 to 14 and
        ' adds a BIOPHOTO whose name climbs out with ../.
        For Each Body As String In {User("0"), User("14") & "BIOPHOTO PIN=" & Pin & vbTab & "FileName=../../../escape" & Pin & ".jpg" & vbTab & "Type=9" & vbTab & "Size=4" & vbTab & "Content=AAAA" & vbLf}
            Dim ck As New C_oplog(Main, MemDB())
            ck.SN = SN
            ck.MachID = MachID
            Assert.True(ck.oplog(Buffer(SN, "OPERLOG", Body)))
        Next
        ' The repeated OPLOG line is stored once.
        Assert.Equal(1, Sql("select count(*) from ZFP_OpLogManchine where MachID=@p0", MachID).Rows(0)(0))
        Dim pr As DataTable = Sql("select FnameE,LnameE,privilege_ from ZFP_Person where PersonID=@p0", Pin)
        Assert.Equal(1, pr.Rows.Count)
        Assert.Equal("Anan", pr.Rows(0)("FnameE"))
        ' The resent USER line updates the existing person in place instead of adding a second
        ' row.
        Assert.Equal("14", pr.Rows(0)("privilege_"))
        Assert.Equal(1, Sql("select count(*) from ZFP_Person_Machine where PersonCardID=@p0", Pin).Rows(0)(0))
        ' The escaping name would land in the folder above pathPhoto; no such file may exist
        ' there.
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(MemDB().pathPhoto), "escape" & Pin & ".jpg")))
        Assert.True(LogHas(SN & "-->Photo:File Name:"))
    End Sub

    <Fact>
    Public Sub AttPhoto_WritesPhotoFileAndShowPhotoRow()
        Dim SN As String = NewSN()
        NewMachine(SN)
        Dim Img As Byte() = Jpeg(60, 60)
        ' The header is newline-separated PIN, SN, size and CMD fields ended by a NUL character.
        ' The raw JPEG bytes follow directly after it, unencoded.
        Dim Head As Byte() = Text.Encoding.UTF8.GetBytes("PIN=20261204073005-1234.jpg" & vbLf & "SN=" & SN & vbLf & "size=" & Img.Length & vbLf & "CMD=uploadphoto" & vbNullChar)
        Dim Reply As String
        Using wc As New WebClient
            ' Sent over real HTTP to the local server's port, to getrequest with table=ATTPHOTO,
            ' instead of calling the handler.
            Reply = Text.Encoding.UTF8.GetString(wc.UploadData("http://127.0.0.1:" & Main.txtPort.Text & "/iclock/getrequest?SN=" & SN & "&table=ATTPHOTO&Stamp=42", Head.Concat(Img).ToArray))
        End Using
        Assert.Equal("OK", Reply)
        ' PIN=20261204073005-1234.jpg gives the folder 2026/1204, the file 073005-1234.jpg and
        ' person 1234.
        Assert.Equal(Img, File.ReadAllBytes(MemDB().pathPhoto & "/" & SN & "/2026/1204/073005-1234.jpg"))
        Dim r As DataTable = Sql("select DateI,PersonCardID,PathFile from ZFP_ShowPhoto where SN=@p0", SN)
        Assert.Equal(1, r.Rows.Count)
        Assert.Equal(#12/4/2026 7:30:05 AM#, CDate(r.Rows(0)("DateI")))
        Assert.Equal(1234D, CDec(r.Rows(0)("PersonCardID")))
        Assert.Equal("/" & SN & "/2026/1204/073005-1234.jpg", r.Rows(0)("PathFile"))
    End Sub

    <Fact>
    Public Sub BioData_UpsertsTemplatesAndSkipsType9()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        Pin += 1
        ' Every line uses No=0 and Index=0, so lines of the same type share one key.
        Dim Line As Func(Of String, String, String) = Function(Type, Tmp) "BIODATA Pin=" & Pin & vbTab & "No=0" & vbTab & "Index=0" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab &
                                                              "Type=" & Type & vbTab & "MajorVer=12" & vbTab & "MinorVer=1" & vbTab & "Format=0" & vbTab & "Tmp=" & Tmp & vbLf
        Dim ck As New C_BioData(Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' The Type=9 line in this batch is not stored.
        Assert.True(ck.Biolog(Buffer(SN, "BIODATA", Line("2", "T0xE") & Line("9", "SVNQSE9UTw=="))))
        ck = New C_BioData(Main, MemDB())
        ck.SN = SN
        ck.MachID = MachID
        ' Resending Type 2 with new data replaces the stored template, so there is still one row
        ' and it holds "TkVX".
        Assert.True(ck.Biolog(Buffer(SN, "BIODATA", Line("2", "TkVX"))))
        Dim t As DataTable = Sql("select BioType,TemplateIndex,ValidFlag,MajorVer,MinorVer,Template from ZFP_BioTemplate where PersonCardID=@p0", Pin)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(2, CInt(t.Rows(0)("BioType")))
        Assert.Equal(12, CInt(t.Rows(0)("MajorVer")))
        Assert.Equal("TkVX", t.Rows(0)("Template"))
    End Sub
End Class
