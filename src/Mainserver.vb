Imports Microsoft.Win32
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Thread
Imports System.Security
Imports System.Net
Imports System.Threading.Tasks

Public Class Mainserver


    ''' <summary>
    ''' Set to True just before the listener starts and cleared by Btstart before it stops the
    ''' listener. ListenClient logs a caught exception only while this is True, so the exception
    ''' raised by a deliberate stop is not logged.
    ''' </summary>
    Private listening As Boolean = False
    ''' <summary>
    ''' Thread started by Btstart to run ListenClient. Btstart aborts it when stopping, and SaveIP
    ''' aborts it when the protocol changes.
    ''' </summary>
    Private listenThread As Thread
    Public DataCheckTcp As New DataTable
    ''' <summary>
    ''' When the list holds more than this many lines (2000), the next write saves the whole list to
    ''' a file and clears it before adding the new line.
    ''' </summary>
    Private MaxShowList As Integer = 2000
    ''' <summary>
    ''' Gates only WriteText_To_Listbox. WriteError_To_Listbox ignores it, so error lines appear
    ''' even while the list is disabled.
    ''' </summary>
    Public ckDisplayData As Boolean = False
    ''' <summary>
    ''' SaveIP replaces this with a new instance when the protocol changes, so the next ListenClient
    ''' adds its prefix to a fresh listener.
    ''' </summary>
    Private listener As New HttpListener
    Public CmdPhoto As String = ""
    ''' <summary>
    ''' Latch that makes the 01:05 cleanup run once, even though the timer ticks many times within
    ''' that minute. It is reset on any tick outside 01:05.
    ''' </summary>
    Private ckDateTime As Boolean = False
    ''' <summary>
    ''' False until the first Activated event, which hides the form so the application starts in the
    ''' tray.
    ''' </summary>
    Private ckonLoad As Boolean = False
    ''' <summary>
    ''' Same once-per-minute latch as ckDateTime, but for the 23:30 backup.
    ''' </summary>
    Private ckBkDB As Boolean = False
    ''' <summary>
    ''' URL scheme used in the listener prefix. It is loaded from the registry by getIP and updated
    ''' by SaveIP.
    ''' </summary>
    Private protocal As String = "http"

    ''' <summary>
    ''' Holds the C_DataBase created by the most recent LoadConfigbyDB call. Timer1_Tick reads its
    ''' Ck_Case to decide whether nightly backups run.
    ''' </summary>
    Private ck_DatabaseRegister As C_DataBase

    Delegate Sub CallBackWriteText(ByVal [text] As String, ByVal [obj] As Object)
    Delegate Sub CallBackWriteText_To_Listbox(ByVal [text] As String)
    Delegate Sub CallBackWriteText_To_Text2(ByVal [text] As String)
    ''' <summary>
    ''' Serialises the trim-and-add sequence shared by both list writers.
    ''' </summary>
    Private LockObj As New Object
    ''' <summary>
    ''' Fixed culture, so the "HH:mm" schedule comparisons and the dump file names do not depend on
    ''' the machine's regional settings.
    ''' </summary>
    Public CIEn As New CultureInfo("en-US")
    ''' <summary>
    ''' Timestamp part of the last dump file name. SaveFileToolStripMenuItem_Click rebuilds the same
    ''' path to open it.
    ''' </summary>
    Public ErrorFile As String = ""

    ''' <summary>
    ''' Reads each active database from REG_Machine and builds a connection string from the row. For
    ''' each database it upgrades the schema and loads its configuration. A failing database is
    ''' logged and the loop moves to the next row. If the REG_Machine query itself fails, the
    ''' default registry connection is used instead.
    ''' </summary>
    Sub LoadDBOnServer()
        Try
            Dim con1 As New connExecute(xConMicrosoftDataBase)
            con1.Open()
            Dim sdr As IDataReader = con1.ExecuteReader("select distinct TDBName, ServerName, UserID, PWD from REG_Machine Where Status=1 ", Nothing, CommandBehavior.Default)
            Dim ck As Integer = 0
            While sdr.Read
                ' Appending "" turns a DBNull column into an empty string, so a missing value
                ' yields an empty key rather than an exception.
                Dim Con As String = "server=" & sdr("ServerName") & "" & ";database=" & sdr("TDBName") & "" & ";uid=" & sdr("UserID") & "" & ";pwd=" & sdr("PWD") & "" & ";application name=TigerWebServer_app"
                Try
                    CreateTable(Con)
                    LoadConfigbyDB(sdr("TDBName") & "", Con)
                    ck = ck + 1
                Catch ex As Exception
                    WriteError_To_Listbox("LoadDBOnServer:" & sdr("TDBName") & ":" & ex.Message & "|" & ex.StackTrace)
                End Try
            End While
            ' ck counts databases that loaded without error. With 0 or 1 successes the default
            ' xConRegisty database is also upgraded and loaded; with 2 or more it is skipped.
            If ck = 0 Or ck = 1 Then
                CreateTable(xConRegisty)
                LoadConfigbyDB(TDBName, xConRegisty)
            End If
            sdr.Close()
            con1.Close()
        Catch ex As Exception
            CreateTable(xConRegisty)
            LoadConfigbyDB(TDBName, xConRegisty)
        End Try
    End Sub

    ''' <summary>
    ''' Each call creates a new C_DataBase, so after several databases load, ck_DatabaseRegister
    ''' refers to the last one.
    ''' </summary>
    Sub LoadConfigbyDB(ByVal xDB_Name As String, ByVal Con As String)
        ck_DatabaseRegister = New C_DataBase(Me)
        ck_DatabaseRegister.CheckDataBase(xDB_Name, Con)
    End Sub

    Private Sub Mainserver_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If ckonLoad = False Then
            Me.Hide()
            ckonLoad = True
        End If
    End Sub

    ''' <summary>
    ''' Hides the tray icon first so it is removed before End terminates the process without further
    ''' cleanup.
    ''' </summary>
    Private Sub Mainserver_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        NotifyIcon1.Visible = False
        Try
        Catch ex As Exception
        End Try
        End
    End Sub

    ''' <summary>
    ''' Loads IP, port and protocol from HKLM\Software\Tiger\ZKPlus. CreateSubKey opens the key for
    ''' writing and creates it if absent. Any failure is swallowed and leaves the fields unchanged.
    ''' </summary>
    Public Sub getIP()
        Try
            Dim objRegistry As RegistryKey
            objRegistry = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZKPlus")
            txtIP.Text = objRegistry.GetValue("IP")
            txtPort.Text = objRegistry.GetValue("Port")
            Try
                ' An empty or "http" value selects index 0. Any other value is treated as https
                ' and selects index 1.
                If objRegistry.GetValue("Protocal") & "" = "" OrElse objRegistry.GetValue("Protocal") & "" = "http" Then
                    cmbProtocal.SelectedIndex = 0
                    protocal = "http"
                Else
                    cmbProtocal.SelectedIndex = 1
                    protocal = "https"
                End If
            Catch ex As Exception
                cmbProtocal.SelectedIndex = 0
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Brings an older schema up to date. Each change sits in its own Try, so a column or table
    ''' that already exists makes that step fail silently and the next one still runs. Every update
    ''' paired with an alter runs only when the alter succeeded. New columns therefore get their
    ''' initial values only once, and later values are never overwritten.
    ''' </summary>
    Public Sub CreateTable(ByVal C_ConStr As String)
        Dim con As New connExecute(C_ConStr)
        con.Open()
        con.cmdConnection()
        Try
            con.sqlStr = "alter table ZFM_ConfigServer add chkLinePerson bit,chkLineCmb bit,chkLineMach bit"
            con.cmdTxt()
            con.ExecuteNonQuery()
            con.sqlStr = "update ZFM_ConfigServer set chkLinePerson=0,chkLineCmb=0,chkLineMach=0"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFP_TimeInOut add Temperature nvarchar(250) NULL"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFP_TimeInOut add maskflag nvarchar(250) NULL"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFM_ConfigServer add chkUnRegisPerson bit "
            con.cmdTxt()
            con.ExecuteNonQuery()
            con.sqlStr = "update ZFM_ConfigServer set chkUnRegisPerson=0 "
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFM_ConfigServer add TempOver nvarchar(10) NULL "
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            ' Table and default constraint are created in one batch. If the table exists the batch
            ' fails and the constraint is not added again.
            con.sqlStr = "CREATE TABLE [ZFP_Temperature]([PersonCardID] [numeric](18, 0) NOT NULL,[MachID] [numeric](18, 0) NOT NULL,[TimeInout] [datetime] NOT NULL,[InOutMode] [nvarchar](10) NULL,[ID_TimeInout] [numeric](18, 0) IDENTITY(1,1) NOT NULL,[VerifyMode] [numeric](18, 0) NULL,[WorkCode] [nvarchar](50) NULL,[CommitTime] [datetime] NULL,[Temperature] [nvarchar](250) NULL,[maskflag] [nvarchar](250) NULL, CONSTRAINT [PK_ZFP_Temperature] PRIMARY KEY CLUSTERED ([PersonCardID] ASC,[MachID] ASC,[TimeInout] ASC) ON [PRIMARY]) ON [PRIMARY] ALTER TABLE [ZFP_Temperature] ADD  CONSTRAINT [DF_PK_ZFP_Temperature_CommitTime]  DEFAULT (getdate()) FOR [CommitTime] "
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFM_Machine add LockCount nvarchar(2) NULL ,ReaderCount nvarchar(2) NULL "
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFP_Door add DoorName nvarchar(255) NULL"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "CREATE TABLE [ZFP_Reader]([ReaderID] [numeric](18, 0) IDENTITY(1,1) NOT NULL,[MachID] [numeric](18, 0) NULL,[DoorNo] [numeric](18, 0) NULL,[ReaderName] [nvarchar](250) NULL,[ReaderNo] [int] NULL,[ComType] [int] NULL,[InOutMode] [nvarchar](50) NULL, CONSTRAINT [PK_ZFP_Reader] PRIMARY KEY CLUSTERED ([ReaderID] ASC) ON [PRIMARY] ) ON [PRIMARY]"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFM_Cmb1 add UID nvarchar(200) NULL"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            ' Only when this column is first added, it is set to 0 and a GET OPTIONS command is
            ' queued for every machine with isNotFaceRegconize=0. That asks the devices to report
            ' their options. The insert uses its own SqlConnection and the unqualified sqlStr, not
            ' con.sqlStr.
            con.sqlStr = "alter table ZFM_Machine add IRTempDetectionFunOn [bit] NULL DEFAULT ((0))"
            con.cmdTxt()
            con.ExecuteNonQuery()

            con.sqlStr = "update ZFM_Machine set IRTempDetectionFunOn=0 "
            con.cmdTxt()
            con.ExecuteNonQuery()
            Using conCim As New SqlConnection(C_ConStr)
                conCim.Open()
                Dim cmd As String = "GET OPTIONS ~SerialNumber,ComPwd,PhotoFunOn,AutoServerFunOn,MaskDetectionFunOn,IRTempDetectionFunOn,EnalbeIRTempDetection,EnableNormalIRTempPass,EnalbeMaskDetection,EnableWearMaskPass,IRTempThreshold,IRTempUnit,EnableUnregisterPass,EnableTriggerAlarm,IRTempCorrection"
                sqlStr = "INSERT INTO ZFP_CommanManchine (MachID,CmdContent) SELECT MachID ,'" & cmd & "' FROM ZFM_Machine where isNotFaceRegconize=0"
                Dim cmdCim As New SqlCommand(sqlStr, conCim)
                cmdCim.ExecuteNonQuery()
            End Using
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "CREATE TABLE [ZFP_ConfigTemp]([MachID] [numeric](18, 0) NOT NULL,[EnalbeMaskDetection] [int] NULL,[EnableUnregisterPass] [int] NULL,[EnableTriggerAlarm] [int] NULL,[EnableWearMaskPass] [int] NULL,[IRTempUnit] [int] NULL,[IRTempCorrection] [float] NULL,[EnableNormalIRTempPass] [int] NULL,[IRTempThreshold] [float] NULL,[EnalbeIRTempDetection] [int] NULL,CONSTRAINT [PK_ZFP_ConfigTemp] PRIMARY KEY CLUSTERED ([MachID] ASC ) ON [PRIMARY] ) ON [PRIMARY]"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFP_TimeInOut add eventaddr nvarchar(10) NULL"
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            ' Runs once: the update that sets timezone to 7 on every machine executes only if the
            ' column was just added.
            con.sqlStr = "alter table ZFM_Machine add timezone int NULL "
            con.cmdTxt()
            con.ExecuteNonQuery()

            con.sqlStr = "update ZFM_Machine set timezone=7 "
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            con.sqlStr = "alter table ZFM_ConfigServer add UseSecound [bit] NULL  "
            con.cmdTxt()
            con.ExecuteNonQuery()

            con.sqlStr = "update ZFM_ConfigServer set UseSecound=0 "
            con.cmdTxt()
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        con.Close()
    End Sub

    ''' <summary>
    ''' Forces en-US culture on the UI thread, which also runs Timer1. When LoadRegisty returns
    ''' True, database loading, the timer and the web server are all skipped.
    ''' </summary>
    Private Sub Mainserver_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim CIEn As New CultureInfo("en-US")
        Threading.Thread.CurrentThread.CurrentCulture = CIEn
        Application.EnableVisualStyles()

        getIP()
        If LoadRegisty() Then Exit Sub
        LoadDBOnServer()

        ' Reset after loading so the first Activated event, which comes after Load, hides the
        ' form.
        ckonLoad = False
        ckDisplayData = True
        ShowListToolStripMenuItem.Text = "Disable List"
        GroupBox4.Visible = True
        txtSN.Text = ""
        ' The timer starts only after LoadDBOnServer, because Timer1_Tick reads
        ' ck_DatabaseRegister.
        Timer1.Start()
        ' At startup listening is False, so this call starts the server rather than stopping it.
        Btstart()
    End Sub

    ''' <summary>
    ''' Persists the current IP, port and protocol. If the protocol differs from the one in use, it
    ''' aborts the listen thread, stops the listener and creates a new one. Otherwise a listener
    ''' with the old scheme would keep running. Errors in that teardown are ignored.
    ''' </summary>
    Public Sub SaveIP()
        Dim objRegistry As RegistryKey
        objRegistry = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZKPlus")
        objRegistry.SetValue("IP", txtIP.Text)
        objRegistry.SetValue("Port", txtPort.Text)
        objRegistry.SetValue("Protocal", cmbProtocal.Text)
        If protocal <> cmbProtocal.Text Then
            Try
                listenThread.Abort()
                listener.Stop()
                listener = New HttpListener
            Catch ex As Exception
            End Try

        End If
        protocal = cmbProtocal.Text
    End Sub
    ''' <summary>
    ''' Toggles the server using listening. Empty IP or port shows a warning and does nothing.
    ''' Otherwise settings are saved first, then the server is stopped if running or a new listen
    ''' thread is started.
    ''' </summary>
    Public Sub Btstart()
        If txtIP.Text = "" Or txtPort.Text = "" Then
            MessageBox.Show("กรูณาตั้งค่า IP/port ก่อนการใช้งาน", "คำเตือน", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        SaveIP()
        Try
            If listening Then
                listening = False
                BtnStart.Text = "Start Web Server"
                ListBox1.Items.Add(Format(Now, "dd-MMM-yyy HH:mm ") & "Stop Web Server")
                txtstatus.Text = "Off line"
                listenThread.Abort()
                listener.Stop()
            Else
                ' The UI text for the running state is set by ListenClient itself, through
                ' WriteText.
                listenThread = New Thread(AddressOf ListenClient)
                listenThread.Start()
            End If
        Catch ex As Exception
            WriteError_To_Listbox("listening:BtnStart_Click : " & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    Private Sub BtnStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnStart.Click
        Btstart()
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread when needed. obj is used late-bound, so any control exposing
    ''' InvokeRequired and Text works. Errors are swallowed.
    ''' </summary>
    Private Sub WriteText(ByVal [text] As String, ByVal [obj] As Object)
        Try
            If CBool(obj.InvokeRequired) Then
                Dim d As New CallBackWriteText(AddressOf WriteText)
                Me.Invoke(d, New Object() {[text], [obj]})
            Else
                obj.Text = [text]
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Always adds the line, regardless of ckDisplayData. When txtSN has text, only lines
    ''' containing it are kept. For example, with filter "123" the line "SN=9123 ok" is added and
    ''' "SN=9000" is dropped. Calls from other threads are run synchronously on the UI thread
    ''' through Invoke.
    ''' </summary>
    Public Sub WriteError_To_Listbox(ByVal [text] As String)
        Try
            If ListBox1.InvokeRequired Then
                Dim d As New CallBackWriteText_To_Listbox(AddressOf WriteError_To_Listbox)
                Me.Invoke(d, New Object() {[text]})
            Else
                SyncLock LockObj
                    If ListBox1.Items.Count > MaxShowList Then
                        SaveTextFile()
                        ListBox1.Items.Clear()
                    End If
                    If Not txtSN.Text.Trim = "" Then
                        If InStr(text, txtSN.Text.Trim) > 0 Then
                            ListBox1.Items.Add([text])
                        End If
                    Else
                        ListBox1.Items.Add([text])
                    End If
                End SyncLock

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same trimming and filtering as WriteError_To_Listbox, but only while ckDisplayData is True.
    ''' When the list is disabled, lines are dropped, not queued.
    ''' </summary>
    Public Sub WriteText_To_Listbox(ByVal [text] As String)
        Try
            If ckDisplayData Then
                If ListBox1.InvokeRequired Then
                    Dim d As New CallBackWriteText_To_Listbox(AddressOf WriteText_To_Listbox)
                    Me.Invoke(d, New Object() {[text]})
                Else
                    SyncLock LockObj
                        If ListBox1.Items.Count > MaxShowList Then
                            SaveTextFile()
                            ListBox1.Items.Clear()
                        End If
                        If Not txtSN.Text.Trim = "" Then
                            If InStr(text, txtSN.Text.Trim) > 0 Then
                                ListBox1.Items.Add([text])
                            End If
                        Else
                            ListBox1.Items.Add([text])
                        End If
                    End SyncLock
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected line into TextBox1 so long entries can be read in full.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim s As String = CStr(ListBox1.SelectedItem)
        Try
            TextBox1.Text = s
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes every list line followed by a separator to ErrorFile\Error&lt;timestamp&gt;.txt under
    ''' the startup folder. The timestamp has one-second resolution on a 12-hour clock with AM/PM.
    ''' If a file with that name already exists, nothing is written. Any failure, such as a missing
    ''' ErrorFile folder, is swallowed.
    ''' </summary>
    Public Sub SaveTextFile()
        Try
            ErrorFile = Now.ToString("yyyy-MM-dd hhmmsstt", CIEn)
            Dim str As New StringBuilder
            For i As Integer = 0 To ListBox1.Items.Count - 1
                str.AppendLine(ListBox1.Items(i))
                str.AppendLine("------------------------------------------------")
            Next
            Dim sourcefile As String = Application.StartupPath & "\ErrorFile\Error" & ErrorFile & ".txt"
            If Not File.Exists(sourcefile) Then
                My.Computer.FileSystem.WriteAllText(sourcefile, str.ToString(), False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button3_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ListBox1.Items.Clear()
        TextBox1.Text = ""
    End Sub

    ''' <summary>
    ''' Packs the current local time into seconds since 2000, counting every month as 31 days and
    ''' every year as 372 days. For example, year offset 1 with month and day offsets 0 at 00:00:01
    ''' gives 372*86400+1 = 32,140,801.
    ''' </summary>
    Public Function SetDateTimeACC() As Integer
        Return ((Now.Year - 2000) * 12 * 31 + (Now.Month - 1) * 31 + (Now.Day - 1)) * 86400 + (Now.Hour * 60 * 60 + Now.Minute * 60 + Now.Second)
    End Function

    ''' <summary>
    ''' Runs the 01:05 maintenance on every tick. The 23:30 backup runs only when the active
    ''' database's case is HUMAN. Exceptions from either are logged instead of stopping the timer.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            chkDeleteCommand()
            Select Case ck_DatabaseRegister.Ck_Case
                Case Type_Case.HUMAN
                    BackupDatabase()
            End Select
        Catch ex As Exception
            WriteError_To_Listbox("ChangICon:" & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Once per day during 01:05 it stops the timer so a long run cannot re-enter. It then deletes
    ''' old dump files and purges and refreshes the command queue of every database in
    ''' C_DataBase.MemDB.
    ''' </summary>
    Sub chkDeleteCommand()
        If "01:05" = Now.ToString("HH:mm", CIEn) Then
            If Not ckDateTime = True Then
                Timer1.Stop()
                Try
                    Dim FolderPath As String = Application.StartupPath & "\ErrorFile"
                    Dim di As New IO.DirectoryInfo(FolderPath)
                    Dim diar1 As IO.FileInfo() = di.GetFiles
                    Dim dra As IO.FileInfo
                    ' Files are ordered oldest-created first, so when the deletion cap is reached
                    ' the oldest files have already gone.
                    Dim xArrFileName() As IO.FileInfo = (From p As IO.FileInfo In diar1 Order By p.CreationTime).ToArray
                    Dim cks As Integer = 1
                    Try
                        For Each dra In xArrFileName
                            If dra.LastWriteTime < Now.AddMonths(-1) Then
                                ' cks starts at 1 and the loop exits once it exceeds 1000, so at
                                ' most 1000 files are deleted per run. Only files last written
                                ' over a month ago count.
                                If cks > 1000 Then
                                    Exit For
                                End If
                                My.Computer.FileSystem.DeleteFile(dra.FullName)
                                cks = cks + 1
                            End If

                        Next
                    Catch ex As Exception
                    End Try
                    If C_DataBase.MemDB IsNot Nothing Then
                        Dim xDb As C_DataBase
                        For Each xDb In C_DataBase.MemDB.Values
                            Del_DatabyDatabase(xDb)
                            Call ChkProface(xDb)
                        Next
                    End If
                    ' Set only after all work completes. If an exception escapes, Finally still
                    ' restarts the timer but the latch stays False, so the work is retried on the
                    ' next tick within 01:05.
                    ckDateTime = True
                Finally
                    Timer1.Start()
                End Try
            End If
        Else
            ckDateTime = False
        End If
    End Sub
    ''' <summary>
    ''' Once per day during 23:30 it backs up every database in C_DataBase.MemDB. The timer is
    ''' stopped during the work and the ckBkDB latch prevents repeats, exactly as in
    ''' chkDeleteCommand.
    ''' </summary>
    Sub BackupDatabase()
        If "23:30" = Now.ToString("HH:mm", CIEn) Then
            If Not ckBkDB = True Then
                Timer1.Stop()
                Try
                    If C_DataBase.MemDB IsNot Nothing Then
                        Dim xDb As C_DataBase
                        For Each xDb In C_DataBase.MemDB.Values
                            BackupDB(xDb)
                        Next
                    End If
                    ckBkDB = True
                Finally
                    Timer1.Start()
                End Try
            End If
        Else
            ckBkDB = False
        End If
    End Sub

    ''' <summary>
    ''' Purges ZFP_CommanManchine in four independent steps, each of which may fail without blocking
    ''' the rest. It removes anything committed over three months ago, untransmitted commands older
    ''' than two days, and commands with no CmdOverTime older than one day. Finally it shortens long
    ''' transmitted commands.
    ''' </summary>
    Sub Del_DatabyDatabase(ByVal xC_database As C_DataBase)
        Dim con As New connExecute(xC_database.C_ConStr)
        con.Open()
        con.cmdConnection()
        con.sqlStr = "Delete FROM ZFP_CommanManchine WHERE CmdCommitTime < DATEADD(Month,-3,Getdate()) "
        con.cmdTxt()
        Try
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        con.sqlStr = "delete FROM ZFP_CommanManchine WHERE CmdTransTime is null and (CmdCommitTime < DATEADD(day,-2,Getdate()))"
        con.cmdTxt()
        Try
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        con.sqlStr = "delete FROM ZFP_CommanManchine WHERE CmdOverTime is null and (CmdCommitTime < DATEADD(day,-1,Getdate()))"
        con.cmdTxt()
        Try
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' Keeps only the text before the first "Valid". For example, with 'abcValid…' CHARINDEX
        ' returns 4 and SUBSTRING from 0 for 4 yields 'abc'. If "Valid" is absent, CHARINDEX is 0
        ' and the content becomes empty.
        con.sqlStr = "update ZFP_CommanManchine set CmdContent = SUBSTRING(CmdContent, 0, CHARINDEX('Valid',CmdContent)) where len(CmdContent) > 1000 and CmdTransTime is not null"
        con.cmdTxt()
        Try
            con.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        con.Close()
    End Sub
    ''' <summary>
    ''' Queues the command 'CONTROL DEVICE 03000000' with User_id 0 for every machine whose
    ''' DeviceType is 'acc'. Each insert uses its own connection while the reader stays open on the
    ''' first. Val turns a null MachID into 0.
    ''' </summary>
    Sub ChkProface(ByVal xC_database As C_DataBase)
        Try
            Dim con As New connExecute(xC_database.C_ConStr)
            con.Open()
            Dim sdr As IDataReader = con.ExecuteReader("select machid from ZFM_Machine where DeviceType = 'acc'", Nothing, CommandBehavior.Default)
            While sdr.Read
                Dim sql As String = "INSERT INTO [ZFP_CommanManchine]([MachID],[CmdContent],[User_id]) VALUES(" & Val(sdr("MachID") & "") & ",'CONTROL DEVICE 03000000',0)"
                Dim con1 As New connExecute(xC_database.C_ConStr)
                con1.Open()
                con1.cmdConnection()
                con1.sqlStr = sql
                con1.cmdTxt()
                Try
                    con1.ExecuteNonQuery()
                Catch ex As Exception
                End Try
                con1.Close()
            End While
            sdr.Close()
            con.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Backs the database up to D:\BackupDB\yyyyMMdd.bak. BACKUP resolves that path on the SQL
    ''' Server machine. Any ']' in the name is doubled so it stays inside the brackets. All
    ''' databases backed up on the same day target the same file name. Without INIT, SQL Server
    ''' appends each backup set to that file.
    ''' </summary>
    Sub BackupDB(ByVal xC_database As C_DataBase)
        Dim BCKDirFile As String = "D:\BackupDB\" & Now.ToString("yyyyMMdd") & ".bak"
        Dim sqlstr As String = "backup database [" & (xC_database.TDBName & "").Replace("]", "]]") & "] to disk='" & BCKDirFile & "'"
        Dim con1 As New connExecute(xC_database.C_ConStr)
        con1.Open()
        con1.cmdConnection()
        con1.sqlStr = sqlstr
        con1.cmdTxt()
        Try
            con1.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        con1.Close()
    End Sub
    Private Sub ToolStripMenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem3.Click
        Me.Activate()
        Me.Show()
    End Sub

    Private Sub ToolStripMenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem4.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Tray exit: removes the icon, then End terminates the process.
    ''' </summary>
    Private Sub ToolStripMenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem5.Click
        Try
            NotifyIcon1.Visible = False
        Catch ex As Exception
        End Try
        End
    End Sub

    ''' <summary>
    ''' Toggles list display. Enabling it also clears the serial-number filter so every line shows
    ''' again.
    ''' </summary>
    Private Sub ShowListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowListToolStripMenuItem.Click
        If Not ckDisplayData Then
            ckDisplayData = True
            ShowListToolStripMenuItem.Text = "Disable List"
            GroupBox4.Visible = True
            txtSN.Text = ""
        Else
            ckDisplayData = False
            ShowListToolStripMenuItem.Text = "Enable List"
            GroupBox4.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Dumps the list, then opens the file by shell association. If a file with that timestamp
    ''' already existed, that existing file is opened. A failed open is logged.
    ''' </summary>
    Private Sub SaveFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveFileToolStripMenuItem.Click
        SaveTextFile()
        Dim TESTfiles As String = Application.StartupPath & "\ErrorFile\Error" & ErrorFile & ".txt"
        Try
            System.Diagnostics.Process.Start(TESTfiles)
        Catch ex As Exception
            WriteError_To_Listbox("SaveFile:" & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

    Private Sub ClearListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearListToolStripMenuItem.Click
        ListBox1.Items.Clear()
        TextBox1.Text = ""
    End Sub

    Private Sub HideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideToolStripMenuItem.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Stops the listener before End so the prefix is released along with the process.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            NotifyIcon1.Visible = False
            listener.Stop()
        Catch ex As Exception
        End Try
        End
    End Sub

    ''' <summary>
    ''' Fills TextBox2 with two LF-separated sample commands: a timezone setting and a DateTime
    ''' value computed by SetDateTimeACC.
    ''' </summary>
    Private Sub Button2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        TextBox2.Text = "C:CM_ID1:SET OPTIONS MachineTZ=+0700" & vbLf
        TextBox2.Text &= "C:CM_ID2:SET OPTIONS DateTime=" & SetDateTimeACC() & vbLf

    End Sub

    ''' <summary>
    ''' Logs the first address that DNS returns for this machine's host name.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

        Dim strHostName As String
        Dim strIPAddress As String
        strHostName = System.Net.Dns.GetHostName()
        strIPAddress = System.Net.Dns.GetHostByName(strHostName).AddressList(0).ToString()
        WriteError_To_Listbox("IP Address : " & strIPAddress)
    End Sub

    Private Async Function ListenClient() As Task
        listening = False
        Try
            WriteError_To_Listbox(Format(Now, "dd-MMM-yyy HH:mm ") & "Start Web Server")
            WriteText("Stop Web Server", Me.BtnStart)
            WriteText("On line", Me.txtstatus)
        Catch ex As Exception
        End Try
        Dim prefix As String = protocal & "://" & txtIP.Text & ":" & txtPort.Text & "/"

        Try
            listening = True
            ' When HttpListener is unsupported the function returns without starting anything,
            ' leaving listening True.
            If HttpListener.IsSupported Then
                If prefix Is Nothing OrElse prefix.Length = 0 Then
                    Throw New ArgumentException("prefixes")
                End If
                listener.Prefixes.Add(prefix)

                listener.Start()

                While True
                    Dim context = Await listener.GetContextAsync()
                    ' The Task returned by Tcp_Socket is discarded, so the loop goes straight back
                    ' to accepting the next request. The context travels as the work-item state.
                    ThreadPool.QueueUserWorkItem(AddressOf Tcp_Socket, context)
                End While
            End If
        Catch ex As Exception
            If listening Then WriteError_To_Listbox("listening:ListenClient :" & ex.Message & "|" & ex.StackTrace)

        End Try

    End Function
    ''' <summary>
    ''' Flattens the request into the request line plus two CRLFs, followed by the raw body for any
    ''' method other than GET. No headers are included. For example, GET /x?y=1 becomes "GET
    ''' /x?y=1\r\n\r\n". This buffer and the response object go to a new Client_Tcp, which is given
    ''' this form.
    ''' </summary>
    Private Async Function Tcp_Socket(ByVal context As System.Net.HttpListenerContext) As Task
        Dim request = context.Request
        Dim requestLine = request.HttpMethod.ToString()
        requestLine = requestLine & " " & request.RawUrl & vbCrLf & vbCrLf
        Dim rawHeaders As Byte() = Encoding.UTF8.GetBytes(requestLine)
        Dim body As Byte()
        ' Only an exact "GET" skips reading the body. Every other method, HEAD included, has its
        ' input stream copied.
        If request.HttpMethod.ToString = "GET" Then
            body = rawHeaders
        Else
            Dim rawBody As Byte()
            Using ms = New MemoryStream()
                context.Request.InputStream.CopyTo(ms)
                rawBody = ms.ToArray()
            End Using
            body = rawHeaders.Concat(rawBody).ToArray()
            rawBody = Nothing
        End If
        Try
            Dim tcp_Client As New Client_Tcp(Me)
            tcp_Client.response = context.Response
            tcp_Client.Analysis(body)
        Catch ex As Exception
            WriteError_To_Listbox("listening:Tcp_Socket : " & ex.Message & "|" & ex.StackTrace)
        End Try

    End Function

End Class
