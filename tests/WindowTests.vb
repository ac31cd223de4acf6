Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

''' <summary>Jobs 2-7: the window (settings dialog, web server button, log list, tray menu, manual command, timer work).</summary>
Public Class WindowTests
    ''' <summary>
    ''' These are the settings the dialog edits; all of them are snapshotted first and each is put
    ''' back in Finally.
    ''' </summary>
    Private ReadOnly Names As String() = {"IP", "Port", "Protocal", "ServerName", "DatabaseName", "UserID", "Password", "Auten"}

    <Fact>
    Public Sub WrongDatabaseSettings_ShowErrorThenConfigDialogSavesThemToRegistry()
        Program.Start()
        Dim R As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZKPlus")
        Dim Saved As Dictionary(Of String, Object) = Names.ToDictionary(Function(n) n, Function(n) R.GetValue(n))
        Try
            ' Port 1 on localhost should refuse connections, so loading the settings fails.
            R.SetValue("ServerName", "127.0.0.1,1")
            ' BeginInvoke is used, not Invoke, because LoadRegisty blocks on a modal error box and
            ' then on the dialog, which this thread must close.
            Dim ar As IAsyncResult = Main.BeginInvoke(New Func(Of Boolean)(AddressOf ModulBut.LoadRegisty))
            ' The error box must come up before the dialog.
            Assert.Equal("Error", CloseBox())
            Dim F As frmConfig = CType(WaitForm(Function(x) TypeOf x Is frmConfig), frmConfig)
            ' The dialog is prefilled from the registry.
            Assert.Equal("127.0.0.1,1", OnUI(Function() F.Controls("ServerName").Text))
            UI(Sub()
                   F.Controls("ServerName").Text = Saved("ServerName")
                   F.Controls("UserID").Text = "sa2"
                   F.Controls.OfType(Of Button).Single.PerformClick()
               End Sub)
            ' EndInvoke waits for LoadRegisty, which must finish with True once the dialog has
            ' saved a reachable server.
            Assert.True(CBool(Main.EndInvoke(ar)))
            Assert.Equal(Saved("ServerName"), R.GetValue("ServerName"))
            Assert.Equal("sa2", R.GetValue("UserID"))
            ' Fields the user did not touch are saved unchanged.
            Assert.Equal(Saved("DatabaseName"), R.GetValue("DatabaseName"))
            Assert.False(OnUI(Function() Application.OpenForms.OfType(Of frmConfig).Any))
        Finally
            For Each n As String In Names
                R.SetValue(n, Saved(n))
            Next
            ' This runs through the blocking OnUI, so any box shown here would hang the test; with
            ' the real values back the call must return False.
            Assert.False(OnUI(Function() ModulBut.LoadRegisty()))
        End Try
    End Sub

    <Fact>
    Public Sub StartStopButton_StopsAndRestartsListenerAndSavesAddress()
        Program.Start()
        Dim R As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZKPlus")
        Dim IP As String = OnUI(Function() Main.txtIP.Text)
        ' A wrong port is written first, so the asserts below show that the click itself saves
        ' 8081 and http.
        R.SetValue("Port", "1")
        ClickOn(Main.BtnStart)
        Assert.EndsWith(" Stop Web Server", Log.Last)
        Assert.Equal("8081", R.GetValue("Port"))
        Assert.Equal("http", R.GetValue("Protocal"))
        ' Once the server is stopped, a ping must fail.
        Assert.Throws(Of WebException)(Function() Request("/iclock/ping?SN=" & NewSN()))
        ClickOn(Main.BtnStart)
        Dim SN As String = NewSN()
        ' Ping retries, because the listener may not answer right after the click.
        Assert.Equal("OK", Ping(SN))
        Dim L As String() = Log()
        ' The last Start entry must come after the last Stop entry.
        Assert.True(Array.FindLastIndex(L, Function(x) x.EndsWith(" Start Web Server")) > Array.FindLastIndex(L, Function(x) x.EndsWith(" Stop Web Server")))
        Assert.Equal("Stop Web Server", OnUI(Function() Main.BtnStart.Text))
        ' Without an address the button only warns.
        UI(Sub() Main.txtIP.Text = "")
        Try
            ' Btstart is the button's handler; it is begun asynchronously because with no address
            ' it shows a modal warning that CloseBox closes.
            Dim ar As IAsyncResult = Main.BeginInvoke(New Action(AddressOf Main.Btstart))
            Assert.Equal("คำเตือน", CloseBox())
            Main.EndInvoke(ar)
        Finally
            UI(Sub() Main.txtIP.Text = IP)
        End Try
        Assert.Equal(IP, R.GetValue("IP"))
        ' The warning must leave the server running.
        Assert.Equal("OK", Request("/iclock/ping?SN=" & SN))
    End Sub

    <Fact>
    Public Sub LogList_FiltersBySN_ShowsSelected_Clears_DisablesAndSavesFiles()
        Program.Start()
        Dim SN As String = NewSN()
        Try
            ClickOn(Main.Button3)
            Assert.Equal(0, OnUI(Function() Main.ListBox1.Items.Count))
            UI(Sub() Main.txtSN.Text = SN)
            ' With txtSN set, only lines with that SN are listed, so "other error" is dropped.
            Main.WriteText_To_Listbox(SN & " text")
            Main.WriteError_To_Listbox("other error")
            Main.WriteError_To_Listbox(SN & " error")
            UI(Sub() Main.txtSN.Text = "")
            ' Index 1 is the SN error line; selecting it copies its text into TextBox1.
            UI(Sub() Main.ListBox1.SelectedIndex = 1)
            Assert.Equal(SN & " error", OnUI(Function() Main.TextBox1.Text))
            ' Disabled, the list takes errors only.
            UI(Sub() Main.ShowListToolStripMenuItem.PerformClick())
            Assert.Equal("Enable List", OnUI(Function() Main.ShowListToolStripMenuItem.Text))
            Main.WriteText_To_Listbox("hidden text")
            Main.WriteError_To_Listbox("shown error")
            UI(Sub() Main.ShowListToolStripMenuItem.PerformClick())
            Assert.Equal("Disable List", OnUI(Function() Main.ShowListToolStripMenuItem.Text))
            Main.WriteText_To_Listbox("shown text")
            Dim Lines As String() = {SN & " text", SN & " error", "shown error", "shown text"}
            Assert.Equal(Lines, Log)
            ' Save File writes the file; opening it fails under Mono, which is logged and the program goes on serving.
            UI(Sub() Main.SaveFileToolStripMenuItem.PerformClick())
            ' Each line is saved followed by a newline, 48 dashes and another newline.
            Assert.Equal(String.Concat(Lines.Select(Function(x) x & Environment.NewLine & New String("-"c, 48) & Environment.NewLine)), File.ReadAllText(ErrorFile()))
            Assert.True(LogHas("SaveFile:"))
            Assert.Equal("OK", Request("/iclock/ping?SN=" & SN))
            UI(Sub() Main.ClearListToolStripMenuItem.PerformClick())
            Assert.Equal(0, OnUI(Function() Main.ListBox1.Items.Count))
            Assert.Equal("", OnUI(Function() Main.TextBox1.Text))
            ' Past 2000 lines the list goes to a file and starts again.
            UI(Sub() Main.ListBox1.Items.AddRange(Enumerable.Range(0, 2001).Select(Function(i) CObj("line " & i)).ToArray))
            Thread.Sleep(1000) ' the file stamp has seconds, and a file of the same stamp is kept
            Main.WriteError_To_Listbox("line 2001")
            ' The next write dumps the full list to the error file, clears the list, then adds its
            ' own line.
            Assert.Equal({"line 2001"}, Log)
            Assert.EndsWith("line 2000" & Environment.NewLine & New String("-"c, 48) & Environment.NewLine, File.ReadAllText(ErrorFile()))
        Finally
            UI(Sub() Main.txtSN.Text = "")
            ' Re-enables the list if a failed assertion left it disabled.
            If Not Main.ckDisplayData Then UI(Sub() Main.ShowListToolStripMenuItem.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub TrayPropertiesShowsWindow_HideHides_GetIPLogsAddress()
        Program.Start()
        ' Item 3 shows the window and item 4 hides it; the window is shown again to test the Hide
        ' item.
        UI(Sub() Main.ToolStripMenuItem3.PerformClick())
        Assert.True(OnUI(Function() Main.Visible))
        UI(Sub() Main.ToolStripMenuItem4.PerformClick())
        Assert.False(OnUI(Function() Main.Visible))
        UI(Sub() Main.ToolStripMenuItem3.PerformClick())
        Assert.True(OnUI(Function() Main.Visible))
        UI(Sub() Main.HideToolStripMenuItem.PerformClick())
        Assert.False(OnUI(Function() Main.Visible))
        ClickOn(Main.Button4)
        Assert.StartsWith("IP Address : ", Log.Last)
        ' Skips the 13-character prefix "IP Address : ".
        Assert.True(IPAddress.TryParse(Log.Last.Substring(13), Nothing))
    End Sub

    <Fact>
    Public Sub SetTimeCommandAndCmdPhoto_SentToNextTerminalAskingGetrequest()
        Program.Start()
        ' Button2 queues a time zone command and a set-time command for the next terminal that
        ' polls.
        ClickOn(Main.Button2)
        Dim Cmd As String = OnUI(Function() Main.TextBox2.Text)
        ' Lines end in a bare line feed, and the time zone is fixed at +0700.
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Cmd, "^C:CM_ID1:SET OPTIONS MachineTZ=\+0700\nC:CM_ID2:SET OPTIONS DateTime=(\d+)\n$")
        Assert.True(m.Success, Cmd)
        ' SetDateTimeACC is read after the click, so it may run up to five seconds past the sent
        ' value.
        Assert.InRange(Main.SetDateTimeACC - CInt(m.Groups(1).Value), 0, 5)
        Dim SN As String = NewSN()
        ' A getrequest poll from any SN receives the pending command unchanged.
        Assert.Equal(Cmd, Request("/iclock/getrequest?SN=" & SN))
        ' The box is cleared just after the reply goes out.
        Assert.True(Until(Function() OnUI(Function() Main.TextBox2.Text) = ""))
        Assert.Contains("Send|C:CM_ID1:SET OPTIONS MachineTZ=+0700", Log)
        Assert.NotEqual(Cmd, Request("/iclock/getrequest?SN=" & SN))
        ' CmdPhoto is a one-slot queue: the next poll returns it and empties it.
        Main.CmdPhoto = "C:9:DATA UPDATE userpic PIN=1" & vbTab & "Content=AAAA"
        Assert.Equal("C:9:DATA UPDATE userpic PIN=1" & vbTab & "Content=AAAA", Request("/iclock/getrequest?SN=" & SN))
        Assert.Equal("", Main.CmdPhoto)
        Assert.Contains("Send|C:9:DATA UPDATE userpic PIN=1" & vbTab, Log)
    End Sub

    <Fact>
    Public Sub DailyWork_PurgesOldCommands_QueuesAccControl_BacksUpDatabase()
        Program.Start()
        Dim M As String = NewMachine(NewSN(), "acc")
        ' Clears this machine's commands so that only the five rows inserted below are checked.
        Sql("delete from ZFP_CommanManchine where MachID=@p0", M)
        Dim Photo As String = "DATA UPDATE userpic PIN=1 " & New String("A"c, 1000)
        ' There is one row per purge case: finished four months ago, unsent for three days,
        ' unfinished for two, fresh and unsent, and a photo upload finished today.
        Sql("insert into ZFP_CommanManchine (MachID,CmdContent,CmdCommitTime,CmdTransTime,CmdOverTime) values (@p0,'old',@p1,@p1,@p1),(@p0,'unsent',@p2,null,null),(@p0,'unfinished',@p3,@p3,null),(@p0,'kept',@p4,null,null),(@p0,@p5,@p4,@p4,@p4)",
            M, Now.AddMonths(-4), Now.AddDays(-3), Now.AddDays(-2), Now, Photo & "Valid=1")
        Main.Del_DatabyDatabase(MemDB())
        ' ChkProface must add one CONTROL DEVICE 03000000 command with User_id 0 for the acc
        ' machine.
        Main.ChkProface(MemDB())
        Dim Rows As String() = Sql("select CmdContent, User_id from ZFP_CommanManchine where MachID=@p0 order by Cmd_ID", M).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "|" & r(1).ToString).ToArray
        ' The photo row survives, but without its trailing Valid=1.
        Assert.Equal({"kept|", Photo & "|", "CONTROL DEVICE 03000000|0"}, Rows)
        ' The backup is named by today's date and is reached by a relative path from the test
        ' binaries.
        Dim Bak As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../sqldata/D/BackupDB", Now.ToString("yyyyMMdd") & ".bak")
        File.Delete(Bak)
        Main.BackupDB(MemDB())
        Assert.True(File.Exists(Bak))
    End Sub

    Private Function ErrorFile() As String
        ' Main.ErrorFile is the stamp in the current error file's name, which changes when the
        ' list overflows.
        Return Path.Combine(Application.StartupPath, "ErrorFile", "Error" & Main.ErrorFile & ".txt")
    End Function

    Private Sub UI(ByVal a As Action)
        ' Invoke runs the action on the window's thread and blocks until it is done, as WinForms
        ' controls must be used there.
        Main.Invoke(a)
    End Sub

    ''' <summary>Pings as a terminal does, again while the listener is still starting.</summary>
    Private Function Ping(ByVal SN As String) As String
        ' Up to 50 tries are made 100 ms apart, then a last try whose exception reaches the test.
        For i As Integer = 1 To 50
            Try
                Return Request("/iclock/ping?SN=" & SN)
            Catch ex As WebException
                Thread.Sleep(100)
            End Try
        Next
        Return Request("/iclock/ping?SN=" & SN)
    End Function

    ''' <summary>Clicks a control as a user does (its Click event), visible or not.</summary>
    Private Sub ClickOn(ByVal c As Control)
        ' OnClick is protected, so reflection raises the Click event, on the UI thread.
        OnUI(Function() GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty}))
    End Sub

    ''' <summary>Waits for a window other than the main one matching p.</summary>
    Private Function WaitForm(ByVal p As Func(Of Form, Boolean)) As Form
        For i As Integer = 1 To 100
            ' Only visible forms other than the main window count.
            Dim f As Form = OnUI(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x IsNot Main AndAlso x.Visible AndAlso p(x)))
            If f IsNot Nothing Then Return f
            Thread.Sleep(100)
        Next
        ' Fails after about ten seconds instead of hanging.
        Throw New TimeoutException("no window")
    End Function

    ''' <summary>Closes the message box that is up and returns its caption.</summary>
    Private Function CloseBox() As String
        ' Any visible window that is not the dialog is taken as the box.
        Dim f As Form = WaitForm(Function(x) Not TypeOf x Is frmConfig)
        Return OnUI(Function()
                        f.Close()
                        Return f.Text
                    End Function)
    End Function
End Class
