' Sends LINE Notify text and image alerts when a card scan arrives from a device. A scan goes
' either to the person's own token and their department group token, or to the device's token.
' Three shared dictionaries cache tokens and names per database: person entries use the key
' "database name_card ID" and device entries use "database name_serial number". The Load methods
' fill these caches once, and the Map methods look up or lazily add entries, then update LastTime
' to drop repeated or older scans before calling SendMessages. When image notify is on,
' MapMachine_LineUID only queues the scan in the device's TimeTable, and SendImageByMachine later
' takes that entry by key and posts the text with the picture; the MEM_delete methods evict
' entries so the next scan reloads them from the database.
Imports System.Net

Imports System.Globalization
Imports System.Text
Imports System.Data
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net.Http


Public Class C_LineAPINotifyPlus

    Public LineToken As String
    Public TigerDataBase As String = ""
    Public CKSendMessages As Boolean
    ''' <summary>
    ''' Holds the outcome of the last SendMessages call: "OK", or the exception text followed by the
    ''' message that failed. SendMessages also returns it.
    ''' </summary>
    Public strError As String
    Public Line_Get_content As String
    ''' <summary>
    ''' en-US formats the English message dates and the TimeTable keys; th-TH formats the Thai
    ''' message dates.
    ''' </summary>
    Public CIEn As New CultureInfo("en-US")
    ''' <summary>
    ''' th-TH uses the Thai Buddhist calendar by default, so a scan in 2024 prints its year as 2567.
    ''' </summary>
    Public CITH As New CultureInfo("th-TH")
    ''' <summary>
    ''' The LINE Notify address: the LineNotifyURL setting, else the service's own address.
    ''' </summary>
    Public Shared NotifyURL As String = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Tiger\ZKPlus")?.GetValue("LineNotifyURL", "https://notify-api.line.me/api/notify")
    ''' <summary>
    ''' Shared by every instance. Holds the personal token (UID), the department group token
    ''' (UIDGroup), the last scan time that was handled, and the Cmb1ID as DepartmentName.
    ''' LoadMemLine must create it before any Map, Send or MEM_delete call uses it.
    ''' </summary>
    Private Shared Mem_LineUID As Dictionary(Of String, Line_PersonPlus)

    ''' <summary>
    ''' Because of the inner join, a person whose Cmb1ID has no ZFM_Cmb1 row is never returned, so
    ''' that person is never cached or notified.
    ''' </summary>
    Private sql_person As String = "SELECT ZFP_Person.PersonCode,ZFP_Person.FnameT,ZFP_Person.LnameT,ZFP_Person.PersonCardID ,ZFP_Person.UID , ZFM_Cmb1.UID AS UIDGroup , ZFM_Cmb1.Cmb1ID " &
        "FROM ZFP_Person INNER JOIN  ZFM_Cmb1 ON ZFP_Person.Cmb1ID = ZFM_Cmb1.Cmb1ID "

    ''' <summary>
    ''' Shared device cache keyed "database name_SN". Each value also carries a TimeTable of scans
    ''' that are waiting for their image.
    ''' </summary>
    Private Shared Mem_LineMachineUID As Dictionary(Of String, Line_MachinePlus)
    ''' <summary>
    ''' Bulk loading skips devices without a token. MapMachine_LineUID still adds such devices one
    ''' by one when they scan, with an empty UID.
    ''' </summary>
    Private sql_Machine As String = " SELECT SN, UID, MachName FROM  ZFM_Machine where UID <> '' and UID is not null "

    Private Shared Mem_Person As Dictionary(Of String, Line_Person)


    ''' <summary>
    ''' Per-instance cache from card ID to display name. It is filled by GetNamePerson in whatever
    ''' language the first lookup used.
    ''' </summary>
    Dim Mem_NamePerson As New Hashtable
    ''' <summary>
    ''' Runs its query only on the first call in the process. Once the dictionary exists, later
    ''' calls do nothing, even for another database. If the first call passes a card ID, only that
    ''' person is loaded, and later calls still skip the load.
    ''' </summary>
    Public Sub LoadMemLine(xDBName As C_DataBase, Optional PersoncardID As String = "")
        If Mem_LineUID Is Nothing Then
            Mem_LineUID = New Dictionary(Of String, Line_PersonPlus)
            Dim da As DataSet = New DataSet
            Dim MyConn As Mydata = New Mydata(xDBName.C_ConStr)  ' New Mydata
            ' A new DataSet has no "UID" table, so Clear throws here; the empty Catch swallows
            ' that.
            Try
                da.Tables("UID").Clear()
            Catch ex As Exception

            End Try
            sqlStr = sql_person
            If PersoncardID <> "" Then
                ' Doubling single quotes keeps a card ID such as O'1 inside the SQL string
                ' literal.
                sqlStr &= " where ZFP_Person.PersonCardID='" & Replace(PersoncardID, "'", "''") & "'"
            End If
            MyConn.GetDataset(da, sqlStr, "UID", False)
            For Each xdr As DataRow In da.Tables("UID").Rows
                ' A row is kept only if it has a card ID and at least one of the two tokens.
                If Trim(xdr("PersonCardID") & "") <> "" And (Trim(xdr("UID") & "") <> "" Or Trim(xdr("UIDGroup") & "") <> "") Then
                    ' Add throws on a duplicate key, for example the same card ID listed twice.
                    ' The Catch keeps the first row.
                    Try
                        ' LastTime starts one minute in the past, so a scan stamped in the current
                        ' minute passes the LastTime >= check in MapPerson_LineUID.
                        Mem_LineUID.Add(xDBName.TDBName & "_" & xdr("PersonCardID") & "", New Line_PersonPlus With {.UID = xdr("UID") & "",
                                        .LastTime = Date.Now.AddMinutes(-1), .Name_Surname = xdr("FnameT") & "" & " " & xdr("LnameT") & "",
                                        .UIDGroup = xdr("UIDGroup") & "", .DatabaseName = xDBName.TDBName, .DepartmentName = xdr("Cmb1ID") & ""})
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads at most once per process, like LoadMemLine. Only devices with both a serial number and
    ''' a token are cached.
    ''' </summary>
    Public Sub LoadMemLineMachine(xDBName As C_DataBase)
        If Mem_LineMachineUID Is Nothing Then
            Mem_LineMachineUID = New Dictionary(Of String, Line_MachinePlus)
            Dim da As DataSet = New DataSet
            Dim MyConn As Mydata = New Mydata(xDBName.C_ConStr)  ' New Mydata
            Try
                da.Tables("UID_Machine").Clear()
            Catch ex As Exception

            End Try
            sqlStr = sql_Machine
            MyConn.GetDataset(da, sqlStr, "UID_Machine", False)
            For Each xdr As DataRow In da.Tables("UID_Machine").Rows
                If Trim(xdr("SN") & "") <> "" And Trim(xdr("UID") & "") <> "" Then
                    Try
                        Mem_LineMachineUID.Add(xDBName.TDBName & "_" & xdr("SN"), New Line_MachinePlus With {.UID = xdr("UID") & "",
                                        .LastTime = Date.Now.AddMinutes(-1), .MachName = xdr("MachName") & "", .UIDGroup = "",
                                        .DatabaseName = xDBName.TDBName, .DepartmentName = "", .LastTime_Clr = Date.Now.AddHours(6)})
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses left joins, so a person with no department, sub-group or position is still cached with
    ''' empty names. Duplicate card IDs keep the first row.
    ''' </summary>
    Public Sub LoadMemPerson(xDBName As C_DataBase)
        If Mem_Person Is Nothing Then
            Mem_Person = New Dictionary(Of String, Line_Person)
            Dim da As DataSet = New DataSet
            Dim MyConn As Mydata = New Mydata(xDBName.C_ConStr)  ' New Mydata
            Try
                da.Tables("UID").Clear()
            Catch ex As Exception

            End Try
            sqlStr = "SELECT ZFP_Person.PersonCode, ZFP_Person.FnameT, ZFP_Person.LnameT, ZFP_Person.PersonCardID ,ZFM_Cmb1.Cmb1NameT, ZFM_Position.PositionNameT, ZFM_Cmb2.Cmb2NameT  " &
                "FROM ZFP_Person left JOIN ZFM_Cmb1 ON ZFP_Person.Cmb1ID = ZFM_Cmb1.Cmb1ID left JOIN  ZFM_Position ON ZFP_Person.PositionID = ZFM_Position.PositionID " &
                "left JOIN  ZFM_Cmb2 ON ZFP_Person.Cmb2ID = ZFM_Cmb2.Cmb2ID "
            MyConn.GetDataset(da, sqlStr, "UID", False)
            For Each xdr As DataRow In da.Tables("UID").Rows
                Try
                    Mem_Person.Add(xDBName.TDBName & "_" & xdr("PersonCardID") & "", New Line_Person With {.Name_Surname = Trim(xdr("FnameT") & "") & " " & Trim(xdr("LnameT") & ""),
                                                     .Cm1Name = xdr("Cmb1NameT") & "", .Cm2Name = xdr("Cmb2NameT") & "", .PositionName = xdr("PositionNameT") & ""})
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Normalizes the card ID, collapses scans to the minute, and fetches an uncached person on
    ''' demand. It then sends the same text to the person's token and to their group token, each
    ''' depending on its own database switch.
    ''' </summary>
    Sub MapPerson_LineUID(personCode As String, TimeStampR As Date, xDBName As C_DataBase, xMain As Mainserver,
                          machname As String, temperature As String, SN As String, TimeSendImage As Date)
        Try
            Dim Result As String = ""
            ' Val reads leading digits and the database format pads them. For example, "123" with
            ' format "00000" becomes "00123", "12A3" becomes "00012", and non-numeric text becomes
            ' "00000".
            personCode = Format(Val(personCode & ""), xDBName.formatpersonCode)
            ' Drops the seconds, so scans at 08:15:42 and 08:15:55 both become 08:15:00. The
            ' second scan then meets LastTime >= and exits, which means one notification per
            ' person per minute.
            TimeStampR = New Date(TimeStampR.Year, TimeStampR.Month, TimeStampR.Day, TimeStampR.Hour, TimeStampR.Minute, 0)
            If Mem_LineUID.ContainsKey(xDBName.TDBName & "_" & personCode) Then
                With Mem_LineUID(xDBName.TDBName & "_" & personCode)
                    ' Also drops scans older than the last one handled, for example when they
                    ' arrive out of order.
                    If .LastTime >= TimeStampR Then
                        Exit Sub
                    End If
                End With
            Else
                Dim da As DataSet = New DataSet
                Dim MyConn As Mydata = New Mydata(xDBName.C_ConStr)  ' New Mydata
                Try
                    da.Tables("UID").Clear()
                Catch ex As Exception

                End Try
                sqlStr = sql_person & "  Where ZFP_Person.PersonCardID='" & personCode & "'"
                MyConn.GetDataset(da, sqlStr, "UID", False)
                If da.Tables("UID").Rows.Count > 0 Then
                    Dim dr As DataRow = da.Tables("UID").Rows(0)
                    Dim Keyname = xDBName.TDBName & "_" & personCode
                    Mem_LineUID.Add(Keyname, New Line_PersonPlus With {.UID = dr("UID") & "",
                                    .LastTime = Date.Now.AddMinutes(-1), .Name_Surname = dr("FnameT") & "" & " " & dr("LnameT") & "",
                                    .UIDGroup = dr("UIDGroup") & "", .DatabaseName = xDBName.TDBName, .DepartmentName = dr("Cmb1ID") & ""})
                Else
                    ' An unknown card sends nothing and caches nothing, so each later scan of it
                    ' queries the database again.
                    Exit Sub
                End If
            End If
            With Mem_LineUID(xDBName.TDBName & "_" & personCode)
                ' LastTime is updated before sending, so a send that fails is not retried for the
                ' same minute.
                .LastTime = TimeStampR
                ' The personal message depends on chkLinePerson and a non-empty personal token.
                If xDBName.chkLinePerson Then
                    If .UID & "" <> "" Then
                        Dim datetemp As String = ""

                        datetemp = "รหัสบัตรรูด : " & personCode & vbNewLine
                        datetemp &= "ชื่อ : " & .Name_Surname & vbNewLine
                        datetemp &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm", CITH) & vbNewLine
                        datetemp &= "ชื่อเครื่อง : " & machname & vbNewLine
                        ' The temperature line is added only when the database uses temperature
                        ' and a reading was passed in.
                        If xDBName.useTemp Then
                            If temperature <> "" Then
                                datetemp &= "อุณหภูมิ : " & temperature
                            End If
                        End If
                        xMain.WriteError_To_Listbox("เริ่มส่งไลน์แบบบุคคล รหัสบัตรรูด : " & personCode)
                        ' Result is "OK" or the error text; it is only logged and changes nothing
                        ' else.
                        Result = SendMessages(.UID, datetemp)
                        xMain.WriteError_To_Listbox("ผลการส่งแบบรายบุคคล : " & Result)
                    End If
                End If
                ' The group message is built the same way and goes to UIDGroup when chkLineCmb is
                ' on. One scan can therefore send two messages.
                If xDBName.chkLineCmb Then
                    If .UIDGroup & "" <> "" Then
                        Dim datetemp As String = ""

                        datetemp = "รหัสบัตรรูด : " & personCode & vbNewLine
                        datetemp &= "ชื่อ : " & .Name_Surname & vbNewLine
                        datetemp &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm", CITH) & vbNewLine
                        datetemp &= "ชื่อเครื่อง : " & machname & vbNewLine
                        If xDBName.useTemp Then
                            If temperature <> "" Then
                                datetemp &= "อุณหภูมิ : " & temperature
                            End If
                        End If
                        xMain.WriteError_To_Listbox("เริ่มส่งไลน์แบบ Cmb1 รหัสบัตรรูด : " & personCode)
                        Result = SendMessages(.UIDGroup, datetemp)
                        xMain.WriteError_To_Listbox("ผลการส่งแบบ Cmb1 : " & Result)
                    End If
                End If
            End With
        Catch ex As Exception
            ' Any failure, including a cache that LoadMemLine never created, is logged and the
            ' scan is dropped.
            xMain.WriteError_To_Listbox("Error try 194 : " & ex.Message & " " & Format(Now(), "dd-MMM-yyy HH:mm "))
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Builds the device message in Thai or English according to SendLang. It then either sends it
    ''' at once or, when image notify is on, queues it for SendImageByMachine.
    ''' </summary>
    Sub MapMachine_LineUID(SN As String, TimeStampR As Date, xDBName As C_DataBase, temperature As String, personcode As String, Mask As String,
                           xMain As Mainserver)
        Dim personText As String
        Dim namepersonText As String = ""
        Try
            ' A card ID whose value is 0, such as "" or "0000", is reported as an unregistered
            ' person and no name is looked up.
            If Val(personcode & "") = 0 Then
                If xDBName.SendLang = "T" Then
                    personText = "รหัสบัตรรูด : บุคคลภายนอก"
                Else
                    personText = "Personnel ID : Unregister"
                End If

                personcode = ""
            Else
                personcode = Format(Val(personcode & ""), xDBName.formatpersonCode)
                If xDBName.SendLang = "T" Then
                    personText = "รหัสบัตรรูด : " & personcode
                Else
                    personText = "Personnel ID : " & personcode
                End If
            End If

            ' Only "0" means no mask. Any other value, including empty, is reported as wearing a
            ' mask.
            If Mask & "" = "0" Then
                If xDBName.SendLang = "T" Then
                    Mask = "Mask : ไม่ใส่หน้ากาก"
                Else
                    Mask = "Mask : No mask"
                End If

            Else
                If xDBName.SendLang = "T" Then
                    Mask = "Mask : ใส่หน้ากาก"
                Else
                    Mask = "Mask : Mask"
                End If
            End If
            ' Repeats are filtered per device, and TimeStampR keeps its seconds here. Two people
            ' scanning at 08:15:42 and 08:15:43 both get a message, but two scans stamped 08:15:42
            ' send only once.
            If Mem_LineMachineUID.ContainsKey(xDBName.TDBName & "_" & SN) Then
                With Mem_LineMachineUID(xDBName.TDBName & "_" & SN)
                    If .LastTime >= TimeStampR Then
                        Exit Sub
                    End If
                End With
            Else
                Dim da As DataSet = New DataSet
                Dim MyConn As Mydata = New Mydata(xDBName.C_ConStr)  ' New Mydata
                Try
                    da.Tables("UID_Machine").Clear()
                Catch ex As Exception

                End Try
                ' Fetches the device by serial number and caches it even when its UID is empty, so
                ' later scans stop at the UID check without touching the database.
                sqlStr = "SELECT SN, UID, MachName FROM ZFM_Machine where SN='" & Replace(SN & "", "'", "''") & "'"
                MyConn.GetDataset(da, sqlStr, "UID_Machine", False)
                If da.Tables("UID_Machine").Rows.Count > 0 Then
                    Dim dr As DataRow = da.Tables("UID_Machine").Rows(0)
                    Mem_LineMachineUID.Add(xDBName.TDBName & "_" & dr("SN"), New Line_MachinePlus With {.UID = dr("UID") & "",
                                    .LastTime = Date.Now.AddMinutes(-1), .MachName = dr("MachName") & "", .UIDGroup = "",
                                    .DatabaseName = xDBName.TDBName, .DepartmentName = "", .LastTime_Clr = Date.Now.AddHours(6)})
                Else
                    Exit Sub
                End If
            End If
            With Mem_LineMachineUID(xDBName.TDBName & "_" & SN)
                ' Updated before the token check, so repeats are filtered even for devices that
                ' have no token.
                .LastTime = TimeStampR
                If .UID & "" <> "" Then
                    If Val(personcode & "") > 0 Then
                        ' A name is fetched only once per card ID for this instance. If no row is
                        ' found, nothing is stored and later scans query again.
                        If Mem_NamePerson.Contains(personcode) = False Then
                            GetNamePerson(xDBName.C_ConStr, personcode, xDBName.SendLang)
                        End If
                        Try
                            namepersonText = Mem_NamePerson(personcode)
                        Catch ex As Exception
                            namepersonText = ""
                        End Try

                    End If

                    ' Text-only path. The mask line appears only together with a temperature
                    ' reading.
                    If xDBName.Ck_LineNotifyImage = False Then
                        Dim datetemp As String = ""

                        datetemp = personText & vbNewLine
                        If xDBName.SendLang = "T" Then
                            datetemp &= "ชื่อ : " & namepersonText & vbNewLine
                            datetemp &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm:ss", CITH) & vbNewLine
                            datetemp &= "ชื่อเครื่อง : " & .MachName & vbNewLine
                            If xDBName.useTemp Then
                                If temperature <> "" Then
                                    datetemp &= "อุณหภูมิ : " & temperature & vbNewLine
                                    datetemp &= Mask
                                End If
                            End If
                        Else
                            datetemp &= "Name : " & namepersonText & vbNewLine
                            datetemp &= "Date : " & TimeStampR.ToString("dd/MM/yyyy HH:mm:ss", CIEn) & vbNewLine
                            datetemp &= "Device : " & .MachName & vbNewLine
                            If xDBName.useTemp Then
                                If temperature <> "" Then
                                    datetemp &= "Temperature : " & temperature & vbNewLine
                                    datetemp &= Mask
                                End If
                            End If
                        End If
                        xMain.WriteError_To_Listbox("เริ่มส่งแบบรายเครื่อง รหัสบัตรรูด : " & personcode)
                        Dim Result = SendMessages(.UID, datetemp)
                        xMain.WriteError_To_Listbox("ผลการส่งแบบรายเครื่อง : " & Result)
                    Else
                        ' Queue key is the serial number plus the time to the second. For example,
                        ' device ABC at 08:15:42 on 5 March 2024 gives "ABC-20240305081542". The
                        ' image sender must pass exactly this string as strTemp. A duplicate key
                        ' cannot occur here, because the LastTime check has already dropped equal
                        ' times.
                        Dim mykey = SN & "-" & TimeStampR.ToString("yyyyMMddHHmmss", CIEn)
                        .TimeTable.Add(mykey, New TimeRow With {.PersonCode = personcode, .Temp = temperature})
                        xMain.WriteError_To_Listbox("Mem ส่งไลน์แบบรูปภาพ : " & mykey)
                    End If

                End If
            End With
        Catch ex As Exception
            ' Errors here are swallowed without a log entry.
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Decodes any image format that System.Drawing reads and scales it to exactly 150×150 without
    ''' keeping the aspect ratio. It then re-encodes the result as JPEG. Bytes that are not a valid
    ''' image throw from the Bitmap constructor.
    ''' </summary>
    Public Function convertImage(b As Byte()) As Byte()
        Dim imgStream As Stream = New MemoryStream(b)
        Dim Thumb As New System.Drawing.Bitmap(imgStream)
        Dim rStream As New MemoryStream
        Dim b1 As New System.Drawing.Bitmap(Thumb, 150, 150)
        b1.Save(rStream, System.Drawing.Imaging.ImageFormat.Jpeg)

        Dim convertedimagebytes = rStream.ToArray
        b1.Dispose()
        Thumb.Dispose()
        imgStream.Close()
        imgStream.Dispose()

        rStream.Close()
        rStream.Dispose()

        Return convertedimagebytes
    End Function

    ''' <summary>
    ''' Uses ImageConverter to turn the image into bytes in its own format.
    ''' </summary>
    Shared Function ImageToByte(ByVal img As System.Drawing.Image) As Byte()
        Dim tempConverter = New ImageConverter()
        Return tempConverter.ConvertTo(img, GetType(Byte()))
    End Function


    ''' <summary>
    ''' Posts one form-encoded "message" field to NotifyURL, with LineUID sent as the bearer token.
    ''' It returns strError: "OK" when the upload raised no exception, or the exception text plus
    ''' the message. WebClient raises on error status codes, so a rejected token ends up in the
    ''' error path. The response body is not read.
    ''' </summary>
    Function SendMessages(LineUID As String, StrMessage As String) As String
        CKSendMessages = False
        Try
            '----------- เริ่มทำการส่ง Message --------------

            'Here is how to send a message
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            Dim StrURL = NotifyURL
            Dim httpClient As WebClient = New WebClient
            httpClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            httpClient.Headers.Add("Authorization", "Bearer " & LineUID)

            ' URL-encoding turns the line breaks and the Thai text into percent-escaped UTF-8, as
            ' form encoding requires.
            Dim byteArray = Encoding.UTF8.GetBytes("message=" & WebUtility.UrlEncode(StrMessage))
            Dim byteResponse = httpClient.UploadData(New Uri(StrURL), "POST", byteArray)

            strError = "OK"

        Catch ex As Exception
            SendMessages = True
            strError = ex.Message & " message=" & StrMessage

        End Try
        SendMessages = strError
    End Function
    ''' <summary>
    ''' Fetches one person's full name into Mem_NamePerson. The lang value becomes the suffix of the
    ''' name columns, so "T" reads FnameT and LnameT. Because of isnull, a missing last name gives
    ''' the first name followed by a space. If the card ID is already cached, the Catch ignores the
    ''' duplicate Add.
    ''' </summary>
    Sub GetNamePerson(conn As String, p As String, lang As String)
        Dim da As DataSet = New DataSet
        Dim MyConn As Mydata = New Mydata(conn)  ' New Mydata
        Try
            da.Tables("ZFP_Person").Clear()
        Catch ex As Exception

        End Try
        sqlStr = "SELECT isnull(Fname{0},'')+' '+isnull(Lname{0},'') as nname FROM ZFP_Person where PersonCardID='" & Replace(p & "", "'", "''") & "'"
        MyConn.GetDataset(da, String.Format(sqlStr, lang), "ZFP_Person", False)
        If da.Tables("ZFP_Person").Rows.Count > 0 Then
            Try
                Mem_NamePerson.Add(p, da.Tables("ZFP_Person").Rows(0)("nname") & "")

            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Keys are copied to an array first, because removing from a Dictionary while enumerating it
    ''' throws.
    ''' </summary>
    Function MEM_deleteDatabase(T_DBName As String)
        Dim query = From el In Mem_LineUID Where el.Value.DatabaseName = T_DBName
        Dim removeKey() As String = query.Select(Function(el) el.Key).ToArray
        For Each rKey In removeKey
            Mem_LineUID.Remove(rKey)
        Next

    End Function

    ''' <summary>
    ''' DepartmentName holds the Cmb1ID, so the caller passes a department ID, not a department
    ''' name.
    ''' </summary>
    Function MEM_deleteDepartmentName(T_DBName As String, DepartmentName As String)
        Dim query = From el In Mem_LineUID Where el.Value.DatabaseName = T_DBName And el.Value.DepartmentName = DepartmentName
        Dim removeKey() As String = query.Select(Function(el) el.Key).ToArray
        For Each rKey In removeKey
            Mem_LineUID.Remove(rKey)
        Next

    End Function

    ''' <summary>
    ''' personCode must already be in the same formatted form that the cache key uses.
    ''' </summary>
    Function MEM_deleteUser(T_DBName As String, personCode As String)
        If Mem_LineUID.ContainsKey(T_DBName & "_" & personCode) Then
            Mem_LineUID.Remove(T_DBName & "_" & personCode)
        End If

    End Function

    ''' <summary>
    ''' Removes one device, including any scans still queued in its TimeTable.
    ''' </summary>
    Function MEM_deleteMachine(T_DBName As String, SN As String)
        If Mem_LineMachineUID.ContainsKey(T_DBName & "_" & SN) Then
            Mem_LineMachineUID.Remove(T_DBName & "_" & SN)
        End If

    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it or see its failures; every error is caught and logged
    ''' here. It acts only when image notify is on and the device has a queued scan under strTemp.
    ''' Removing that entry means each queued scan sends at most once, and this method does not
    ''' check LastTime before sending. The picture is sent as given, without resizing.
    ''' </summary>
    Async Sub SendImageByMachine(SN As String, TimeStampR As Date, xDBName As C_DataBase, ImagePerson As Byte(), strTemp As String, xMain As Mainserver)
        Dim personText As String = ""
        Dim personcode As String = ""
        Dim Temp As String = ""
        Dim namepersonText As String = ""

        Try
            If xDBName.Ck_LineNotifyImage Then
                If Mem_LineMachineUID.ContainsKey(xDBName.TDBName & "_" & SN) Then
                    With Mem_LineMachineUID(xDBName.TDBName & "_" & SN)
                        If .TimeTable.ContainsKey(strTemp) Then
                            personcode = .TimeTable(strTemp).PersonCode
                            Temp = .TimeTable(strTemp).Temp
                            ' The entry is removed before the token check, so a device without a
                            ' token still uses up its queued scans.
                            .TimeTable.Remove(strTemp)
                        Else
                            Exit Sub
                        End If

                    End With
                Else
                    Exit Sub
                End If
                With Mem_LineMachineUID(xDBName.TDBName & "_" & SN)
                    .LastTime = TimeStampR
                    If Val(personcode & "") = 0 Then
                        If xDBName.SendLang = "T" Then
                            personText = "รหัสบัตรรูด : บุคคลภายนอก"
                        Else
                            personText = "Personnel ID : Unregister"
                        End If

                    Else

                        If Mem_NamePerson.Contains(personcode) = False Then
                            GetNamePerson(xDBName.C_ConStr, personcode, xDBName.SendLang)
                        End If
                        If xDBName.SendLang = "T" Then
                            personText = "รหัสบัตรรูด : " & personcode
                        Else
                            personText = "Personnel ID : " & personcode
                        End If

                        Try
                            namepersonText = Mem_NamePerson(personcode)
                        Catch ex As Exception
                            namepersonText = ""
                        End Try
                    End If

                    Dim datetemp As String = ""

                    datetemp = personText & vbNewLine
                    If xDBName.SendLang = "T" Then
                        datetemp &= "ชื่อ : " & namepersonText & vbNewLine
                        datetemp &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm:ss", CITH) & vbNewLine
                        datetemp &= "ชื่อเครื่อง : " & .MachName & vbNewLine

                        ' Unlike the text path, the temperature line is added even when empty, and
                        ' no mask line is sent.
                        If xDBName.useTemp Then
                            datetemp &= "อุณหภูมิ : " & Temp
                        End If

                    Else
                        datetemp &= "Name : " & namepersonText & vbNewLine
                        datetemp &= "Date : " & TimeStampR.ToString("dd/MM/yyyy HH:mm:ss", CIEn) & vbNewLine
                        datetemp &= "Device : " & .MachName & vbNewLine
                        If xDBName.useTemp Then

                            datetemp &= "Temperature : " & Temp

                        End If
                    End If

                    If .UID & "" = "" Then
                        Exit Sub
                    End If

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                    xMain.WriteError_To_Listbox("เริ่มส่งรูป : " & personcode)

                    ' A new client with a 60-second timeout is created for each image. A timeout
                    ' throws and is logged by the Catch below.
                    Dim httpClient As HttpClient = New HttpClient

                    Dim PostURL As String = NotifyURL

                    httpClient.Timeout = New TimeSpan(0, 0, 60)
                    httpClient.BaseAddress = New Uri(PostURL)
                    httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & .UID)
                    '-------------- Add message ------------

                    Dim content = New MultipartFormDataContent()
                    content.Add(New StringContent(datetemp), "message")
                    content.Add(New ByteArrayContent(ImagePerson), "imageFile", Guid.NewGuid().ToString & ".jpg")
                    ' The response status is not checked, so "success" is logged for any reply,
                    ' including a rejection.
                    Dim responseUpload As HttpResponseMessage = Await httpClient.PostAsync(PostURL, content)

                    xMain.WriteError_To_Listbox("ส่งรูป : " & personcode & " สำเร็จ")
                End With
            End If
        Catch ex As Exception
            xMain.WriteError_To_Listbox("LineNotify:Image:" & ex.Message & "|" & ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Sends the picture to the person's token and to the group token, each depending on its
    ''' switch. It shares LastTime with MapPerson_LineUID but compares the time with its seconds.
    ''' For example, if text was sent at 08:15:00 and the image arrives for 08:15:42, the image goes
    ''' out and LastTime becomes 08:15:42. A later text scan at 08:15:50 is then cut to 08:15:00 and
    ''' dropped. Unknown people are not fetched from the database.
    ''' </summary>
    Async Sub SendImageByPerson(SN As String, TimeStampR As Date, xDBName As C_DataBase, ImagePerson As Byte(), strTemp As String, personCode As String, xMain As Mainserver)
        personCode = Format(Val(personCode & ""), xDBName.formatpersonCode)
        Try
            If xDBName.Ck_LineNotifyImage Then
                If Mem_LineUID.ContainsKey(xDBName.TDBName & "_" & personCode) Then
                    With Mem_LineUID(xDBName.TDBName & "_" & personCode)
                        If .LastTime >= TimeStampR Then
                            Exit Sub
                        End If
                    End With
                Else
                    Exit Sub
                End If
                With Mem_LineUID(xDBName.TDBName & "_" & personCode)
                    .LastTime = TimeStampR
                    Dim MsImage As String = ""
                    '----------- เริ่มทำการส่ง Message --------------

                    'Here is how to send a message
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                    If xDBName.chkLinePerson Then
                        If .UID & "" <> "" Then
                            xMain.WriteError_To_Listbox("เริ่มส่งรูป : " & personCode)

                            Dim httpClient As HttpClient = New HttpClient

                            Dim PostURL As String = NotifyURL

                            httpClient.Timeout = New TimeSpan(0, 0, 60)
                            httpClient.BaseAddress = New Uri(PostURL)
                            httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & .UID)
                            '-------------- Add message ------------
                            MsImage = " "
                            Dim content = New MultipartFormDataContent()
                            ' The image is shrunk to 150×150 JPEG and sent with a one-space
                            ' message text. This happens separately for each token.
                            Dim data As Byte() = convertImage(ImagePerson)
                            content.Add(New StringContent(MsImage), "message")
                            content.Add(New ByteArrayContent(data), "imageFile", Guid.NewGuid().ToString & ".jpg")
                            Dim responseUpload As HttpResponseMessage = Await httpClient.PostAsync(PostURL, content)

                            xMain.WriteError_To_Listbox("ส่งรูป : " & personCode & " สำเร็จ")
                        End If
                    End If

                    If xDBName.chkLineCmb Then
                        If .UIDGroup & "" <> "" Then
                            xMain.WriteError_To_Listbox("เริ่มส่งรูป : " & personCode)

                            Dim httpClient As HttpClient = New HttpClient

                            Dim PostURL As String = NotifyURL

                            httpClient.Timeout = New TimeSpan(0, 0, 60)
                            httpClient.BaseAddress = New Uri(PostURL)
                            ' The group token gets its own client and its own copy of the
                            ' converted image.
                            httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & .UIDGroup)
                            '-------------- Add message ------------
                            MsImage = " "
                            Dim content = New MultipartFormDataContent()
                            Dim data As Byte() = convertImage(ImagePerson)
                            content.Add(New StringContent(MsImage), "message")
                            content.Add(New ByteArrayContent(data), "imageFile", Guid.NewGuid().ToString & ".jpg")
                            Dim responseUpload As HttpResponseMessage = Await httpClient.PostAsync(PostURL, content)

                            xMain.WriteError_To_Listbox("ส่งรูป : " & personCode & " สำเร็จ")
                        End If
                    End If

                End With
            End If
        Catch ex As Exception
            xMain.WriteError_To_Listbox("LineNotify:Image:" & ex.Message & "|" & ex.StackTrace)

        End Try

    End Sub
End Class
