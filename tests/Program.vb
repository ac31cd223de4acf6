Imports System.Data.SqlClient
Imports System.Net
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once, as it starts itself: its main window runs on a thread of its own,
''' reads the settings that stubs/up.sh installs and serves terminals on their port.
''' </summary>
Public Module Program
    Public Main As Mainserver
    Private Started As Boolean = False
    Private Counter As Integer = 0

    Public Sub Start()
        SyncLock GetType(Program)
            If Started Then Exit Sub
            Dim t As New Thread(Sub()
                                    Main = New Mainserver
                                    Application.Run(Main)
                                End Sub)
            t.SetApartmentState(ApartmentState.STA)
            t.IsBackground = True
            t.Start()
            For i As Integer = 1 To 300
                If Main IsNot Nothing AndAlso Main.IsHandleCreated AndAlso LogHas("Start Web Server") Then Exit For
                Thread.Sleep(100)
            Next
            Started = True
        End SyncLock
    End Sub

    ''' <summary>Runs f on the window's thread.</summary>
    Public Function OnUI(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Main.Invoke(f), T)
    End Function

    Public Function Log() As String()
        Return OnUI(Function() String.Join(vbLf, Main.ListBox1.Items.Cast(Of Object)).Split(vbLf))
    End Function

    Public Function LogHas(ByVal text As String) As Boolean
        Return Log.Any(Function(l) l.Contains(text))
    End Function

    ''' <summary>A serial number of 13 characters no earlier run has used.</summary>
    Public Function NewSN() As String
        Counter += 1
        Return "T" & (DateTime.Now.Ticks \ 100000 Mod 10000000000L).ToString("D10") & Counter.ToString("D2")
    End Function

    ''' <summary>Sends a request as a terminal does and returns the reply text.</summary>
    Public Function Request(ByVal PathAndQuery As String, Optional ByVal Body As String = Nothing) As String
        Start()
        Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Dim url As String = "http://127.0.0.1:" & Main.txtPort.Text & PathAndQuery
            If Body Is Nothing Then Return wc.DownloadString(url)
            Return wc.UploadString(url, Body)
        End Using
    End Function

    Public Function Sql(ByVal Text As String, ParamArray Values() As Object) As DataTable
        Start()
        Using da As New SqlDataAdapter(Text, ModulClass.xConRegisty)
            For i As Integer = 0 To Values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>Waits up to 5 s for what the program does after it has replied.</summary>
    Public Function Until(ByVal f As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 50
            If f() Then Return True
            Thread.Sleep(100)
        Next
        Return f()
    End Function

    ''' <summary>The buffer Mainserver.Tcp_Socket hands Client_Tcp for a POST.</summary>
    Public Function Buf(ByVal RawUrl As String, ByVal Body As String) As String
        Return "POST " & RawUrl & vbCrLf & vbCrLf & Body
    End Function

    ''' <summary>A small JPEG photo as terminals send them.</summary>
    Public Function Jpeg(ByVal Width As Integer, ByVal Height As Integer) As Byte()
        Using bmp As New Drawing.Bitmap(Width, Height), ms As New IO.MemoryStream
            Using g = Drawing.Graphics.FromImage(bmp)
                g.Clear(Drawing.Color.SteelBlue)
            End Using
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
            Return ms.ToArray
        End Using
    End Function

    Public Function MemDB() As C_DataBase
        Return C_DataBase.MemDB(ModulClass.TDBName)
    End Function

    ''' <summary>
    ''' A terminal the program has met once (its ZFM_Machine row made by the program), of the
    ''' given type; returns its MachID. The licensed handlers are then called as Client_Tcp calls
    ''' them, behind the licence check.
    ''' </summary>
    Public Function NewMachine(ByVal SN As String, Optional ByVal DeviceType As String = "att") As String
        Request("/iclock/cdata?SN=" & SN & "&options=all")
        Sql("update ZFM_Machine set DeviceType=@p0 where SN=@p1", DeviceType, SN)
        Return Sql("select MachID from ZFM_Machine where SN=@p0", SN).Rows(0)(0).ToString
    End Function
End Module
