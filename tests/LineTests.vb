Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Job 23: LINE alerts (C_LineAPINotifyPlus) for scans and scan photos, through the LINE Notify
''' stand-in, whose log gets one line per alert.
''' </summary>
Public Class LineTests
    ''' <summary>
    ''' Resolved four directories above the test binaries; Alerts reads it, expecting one
    ''' tab-separated line per alert that starts with token= and the token.
    ''' </summary>
    Private Shared ReadOnly LineLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../linenotify.log")
    ''' <summary>
    ''' Seed for person and department IDs: whole seconds of the clock mod 400000, plus 100000, so
    ''' it lies in 100000..499999 and differs between runs started at different seconds. NewPerson
    ''' adds 1 before each use.
    ''' </summary>
    Private Shared Pin As Integer = CInt(DateTime.Now.Ticks \ 10000000 Mod 400000) + 100000

    ''' <summary>
    ''' Stores the alert settings and has the program drop its cached settings the way it is told
    ''' to (Line/clr_Line/&lt;DB&gt;/ConfigDatabase), then reads them again as Client_Tcp.Analysis does.
    ''' </summary>
    Private Function Config(ByVal Person As Integer, ByVal Cmb As Integer, ByVal Mach As Integer, ByVal Image As Integer) As C_DataBase
        ' Writes the four Line flags on the id=1 settings row. The tests use them as person token,
        ' department token, machine token and image sending, each 1 or 0.
        Sql("update ZFM_ConfigServer set chkLinePerson=@p0,chkLineCmb=@p1,chkLineMach=@p2,Ck_LineNotifyImage=@p3 where id=1", Person, Cmb, Mach, Image)
        Request("/Line/clr_Line/" & ModulClass.TDBName & "/ConfigDatabase/")
        ' Waiting for the cached entry to disappear keeps CheckDataBase from returning settings
        ' loaded before the update. Until gives up after about 5 s without failing.
        Until(Function() Not C_DataBase.MemDB.ContainsKey(ModulClass.TDBName))
        Return New C_DataBase(Main).CheckDataBase(ModulClass.TDBName, ModulClass.xConRegisty)
    End Function

    ''' <summary>A person in a department of its own, with the given tokens.</summary>
    Private Function NewPerson(ByVal Token As String, ByVal DepToken As String) As String
        Pin += 1
        ' One number serves as department ID and name suffix, and below as person ID, card ID and
        ' the person's department link (@p0), so each person gets a department no one else shares.
        Sql("insert into ZFM_Cmb1(Cmb1ID,Cmb1NameT,UID) values(@p0,@p1,@p2)", Pin, "Dep" & Pin, DepToken)
        ' LnameE ends in the number, so the English name in access alerts is unique per person.
        ' For example, Pin 123457 gives Jaidee123457. The Thai names are the same for everyone.
        Sql("insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT,FnameE,LnameE,Cmb1ID,UID) values(@p0,@p1,@p0,@p2,@p3,@p4,@p5,@p0,@p6)",
            Pin, Pin.ToString, "สมชาย", "ใจดี", "Somchai", "Jaidee" & Pin, Token)
        Return Pin.ToString
    End Function

    ''' <summary>Now, to the second: the alerts drop scans older than the time their cache was loaded.</summary>
    Private Function Second() As Date
        Dim n As Date = Date.Now
        ' Drops the milliseconds, so 10:15:42.730 becomes 10:15:42.000. That is the precision of
        ' the scan text's yyyy-MM-dd HH:mm:ss, so the date in the expected alert matches the one
        ' parsed back from the scan.
        Return New Date(n.Year, n.Month, n.Day, n.Hour, n.Minute, n.Second)
    End Function

    ''' <summary>The stand-in's log lines for a token, waiting a few seconds for Count of them.</summary>
    Private Function Alerts(ByVal Token As String, Optional ByVal Count As Integer = 1) As String()
        Dim Found As String() = {}
        Until(Function()
                  ' Rereads the whole log on each poll and keeps only this token's lines. The tab
                  ' after the token stops tokP12 from also matching tokP123.
                  If File.Exists(LineLog) Then Found = File.ReadAllLines(LineLog).Where(Function(l) l.StartsWith("token=" & Token & vbTab)).ToArray
                  Return Found.Length >= Count
              End Function)
        ' Returns whatever was found even when fewer than Count lines arrived, so a missing alert
        ' shows up as a failed equality rather than a timeout.
        Return Found
    End Function

    <Fact>
    Public Sub LineAlerts_ScanSendsPersonAndDepartmentTextThenPhotoSendsTheirImages()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN)
        ' The ampersand in the machine name checks that it reaches the alert text unchanged.
        Sql("update ZFM_Machine set MachName=@p0 where SN=@p1", "Gate 1&2 " & SN, SN)
        Dim P As String = NewPerson("tokP" & SN, "tokD" & SN)
        ' Both of this person's tokens are empty, and the end of the test checks that the person's
        ' scan raised no alert.
        Dim NoToken As String = NewPerson("", "")
        Try
            ' Person and department alerts with images on; machine alerts off.
            Dim db As C_DataBase = Config(1, 1, 0, 1)
            Dim T As Date = Second()
            Dim ck As New C_attlog(Main, db)
            ck.SN = SN
            ck.MachID = MachID
            ck.MachName = "Gate 1&2 " & SN
            ' Two ATTLOG records, one per person and both at T. Each has the pin, the time and
            ' five status fields, tab-separated and ended by a line feed.
            Assert.True(ck.attlog_Process("POST /iclock/cdata?SN=" & SN & "&table=ATTLOG&Stamp=1" & vbCrLf & vbCrLf &
                                          P & vbTab & T.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
                                          NoToken & vbTab & T.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf))
            ' VB strings have no escape sequences, so \n is two literal characters here, as the
            ' log holds them. The date uses th-TH formatting with full month names, and image=0
            ' marks a text-only alert.
            Dim Text As String = "message=รหัสบัตรรูด : " & P & "\nชื่อ : สมชาย ใจดี\nวันที่ : " & T.ToString("dd/MMMM/yyyy HH:mm", New CultureInfo("th-TH")) & "\nชื่อเครื่อง : Gate 1&2 " & SN & "\n" & vbTab & "image=0"
            ' The person's token and the department's token each receive one line with identical
            ' text.
            Assert.Equal({"token=tokP" & SN & vbTab & Text}, Alerts("tokP" & SN))
            Assert.Equal({"token=tokD" & SN & vbTab & Text}, Alerts("tokD" & SN))

            Dim Img As Byte() = Jpeg(64, 48)
            ' The head names the photo file by scan time plus one second and the pin, then gives
            ' SN, size and CMD lines. A NUL byte ends the head, and the raw JPEG bytes follow it.
            Dim Head As Byte() = Encoding.UTF8.GetBytes("PIN=" & T.AddSeconds(1).ToString("yyyyMMddHHmmss") & "-" & P & ".jpg" & vbLf & "SN=" & SN & vbLf & "size=" & Img.Length & vbLf & "CMD=uploadphoto" & vbNullChar)
            Using wc As New WebClient
                wc.UploadData("http://127.0.0.1:" & Main.txtPort.Text & "/iclock/getrequest?SN=" & SN & "&table=ATTPHOTO&Stamp=2", Head.Concat(Img).ToArray)
            End Using
            ' The expected size is that of the image after convertImage, not of the uploaded JPEG.
            Dim Size As Integer = New C_LineAPINotifyPlus().convertImage(Img).Length
            ' The photo alert is each token's second line and carries a single-space message.
            Assert.Equal("token=tokP" & SN & vbTab & "message= " & vbTab & "image=" & Size, Alerts("tokP" & SN, 2).Last)
            Assert.Equal("token=tokD" & SN & vbTab & "message= " & vbTab & "image=" & Size, Alerts("tokD" & SN, 2).Last)
            ' The trailing \n keeps a longer ID that begins with NoToken's digits from matching.
            Assert.DoesNotContain(File.ReadAllLines(LineLog), Function(l) l.Contains("รหัสบัตรรูด : " & NoToken & "\n"))
        Finally
            ' Turns all four flags off even after a failed assertion, so later tests start with
            ' alerts disabled.
            Config(0, 0, 0, 0)
        End Try
    End Sub

    <Fact>
    Public Sub LineAlerts_AccScanSendsMachineTextThenQueuesScanForMachineImage()
        Dim SN As String = NewSN()
        Dim MachID As String = NewMachine(SN, "acc")
        ' The row's UID holds the machine token. Its name differs from the bare serial given to
        ' the handler as MachName, so the expected text shows the device name comes from
        ' ZFM_Machine.
        Sql("update ZFM_Machine set MachName=@p0,UID=@p1 where SN=@p2", "Door " & SN, "tokM" & SN, SN)
        ' A second access panel with no token set, whose scan must raise no alert.
        Dim Other As String = NewSN()
        Dim OtherID As String = NewMachine(Other, "acc")
        ' Both person tokens are empty, so only the machine token can receive alerts.
        Dim P As String = NewPerson("", "")
        ' An rtlog scan as an access panel sends it, handled as cdataProcess does.
        Dim Scan = Sub(db As C_DataBase, Machine As String, ID As String, T As Date)
                       Dim ck As New C_rtlog(Main, db)
                       ck.SN = Machine
                       ck.MachID = ID
                       ck.MachName = Machine
                       ' One rtlog record of key=value fields for person P, timed at T.
                       ck.attlog_Process("POST /iclock/cdata?SN=" & Machine & "&table=rtlog" & vbCrLf & vbCrLf &
                                         "time=" & T.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "pin=" & P & vbTab & "cardno=0" & vbTab & "eventaddr=1" & vbTab & "event=0" & vbTab &
                                         "inoutstatus=0" & vbTab & "verifytype=15" & vbTab & "index=7" & vbTab & "sitecode=0" & vbTab & "linkid=0" & vbTab & "maskflag=0" & vbTab & "temperature=0" & vbLf)
                   End Sub
        Try
            Dim db As C_DataBase = Config(0, 0, 1, 0)
            Dim T As Date = Second()
            Scan(db, SN, MachID, T)
            Scan(db, Other, OtherID, T)
            ' Access alerts use English labels and the English names, with an en-US dd/MM/yyyy
            ' HH:mm:ss date that includes seconds, unlike the Thai attendance text.
            Assert.Equal({"token=tokM" & SN & vbTab & "message=Personnel ID : " & P & "\nName : Somchai Jaidee" & P & "\nDate : " & T.ToString("dd/MM/yyyy HH:mm:ss", New CultureInfo("en-US")) & "\nDevice : Door " & SN & "\n" & vbTab & "image=0"},
                         Alerts("tokM" & SN))

            ' Turning images on needs a fresh settings load, so db is replaced and the next scan
            ' and photo use it.
            db = Config(0, 0, 1, 1)
            ' Two seconds after the first scan, so the photo's file name and the alert date are
            ' distinct from T.
            Dim T2 As Date = T.AddSeconds(2)
            Scan(db, SN, MachID, T2)
            Dim Img As Byte() = Jpeg(64, 48)
            Dim ck As New C_PhotoAcc(Main, db)
            ck.SN = SN
            ' The photo record names its file by T2 and P, tying it to the scan just sent, and
            ' carries the JPEG as base64.
            Dim Buffer As String = "POST /iclock/cdata?SN=" & SN & "&table=tabledata&tablename=ATTPHOTO&count=1" & vbCrLf & vbCrLf &
                                   "pin=" & T2.ToString("yyyyMMddHHmmss") & "-" & P & ".jpg" & vbTab & "SN=" & SN & vbTab & "size=" & Img.Length & vbTab & "photo=" & Convert.ToBase64String(Img) & vbLf
            ' The handler receives the same request both as text and as its UTF-8 bytes.
            ck.attpholog(Buffer, Encoding.UTF8.GetBytes(Buffer))
            ' Here image= is the uploaded JPEG's own length and the text is that of the T2 scan,
            ' so the photo's alert repeats its scan's text.
            Assert.Equal("token=tokM" & SN & vbTab & "message=Personnel ID : " & P & "\nName : Somchai Jaidee" & P & "\nDate : " & T2.ToString("dd/MM/yyyy HH:mm:ss", New CultureInfo("en-US")) & "\nDevice : Door " & SN & "\n" & vbTab & "image=" & Img.Length,
                         Alerts("tokM" & SN, 2).Last)
            ' No alert ever names the tokenless panel.
            Assert.DoesNotContain(File.ReadAllLines(LineLog), Function(l) l.Contains("Device : " & Other))
        Finally
            ' Restores all flags to off whatever the outcome.
            Config(0, 0, 0, 0)
        End Try
    End Sub
End Class
