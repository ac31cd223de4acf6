' Loads one database's configuration from its SQL tables into a C_DataBase instance and caches
' that instance in a shared dictionary keyed by database name. The constructor makes sure the
' shared cache exists. CheckDataBase returns a cached instance when there is one; otherwise it
' reads the export format, case type and server configuration, each in its own Try block so a
' failed query leaves defaults in place. It then loads Line notification data if that is enabled
' and registers the instance. ClearConfigDataBase drops an entry so the next CheckDataBase call
' reads the tables again.
Imports System.Data.SqlClient
Imports System.IO

Public Class C_DataBase
    Public TDBName As String
    Public formatpersonCode As String
    Public Ck_Case As Integer = Type_Case.NORMAL 
    Public pathPhoto As String = ""
    Public Ck_TigerDB As Boolean = False

    ''' <summary>
    ''' Shared by every instance and created by the first constructor call. Both methods that use it
    ''' are instance methods, so it already exists whenever they run.
    ''' </summary>
    Public Shared MemDB As Dictionary(Of String, C_DataBase)

    Public Ck_LineNotifyPlus As Boolean = True
    Public Service_LineNotifyPlus As New C_LineAPINotifyPlus
    Public Ck_LineNotifyImage As Boolean = True
    Public SendLang As String = "E"
    Public C_ConStr As String = "" 
    Public chkLinePerson As Boolean = False 
    Public chkLineCmb As Boolean = False
    Public chkLineMach As Boolean = False 
    Public useTemp As Boolean = False
    Public chkUnRegisPerson As Boolean = False 
    Public TempOver As String = ""
    Public UseSecound As Boolean = False
    Private Main As Mainserver
    Sub New(ByVal xMain As Mainserver)
        Main = xMain
        If C_DataBase.MemDB Is Nothing Then
            C_DataBase.MemDB = New Dictionary(Of String, C_DataBase)
        End If
        
    End Sub
    Public Sub CreatePathPhoto(ByVal path As String)
        If Not Directory.Exists(path & "\pers") Then
            Directory.CreateDirectory(path & "\pers")
        End If
        If Not Directory.Exists(path & "\pers\biophoto") Then
            Directory.CreateDirectory(path & "\pers\biophoto")
        End If
        If Not Directory.Exists(path & "\pers\userpic") Then
            Directory.CreateDirectory(path & "\pers\userpic")
        End If
    End Sub
    ''' <summary>
    ''' Removing the entry makes the next CheckDataBase for xDB query the tables again; a name that
    ''' is not cached is ignored.
    ''' </summary>
    Public Sub ClearConfigDataBase(ByVal xDB As String, ByVal ConStr As String)
        If C_DataBase.MemDB.ContainsKey(xDB) Then
            C_DataBase.MemDB.Remove(xDB)
        End If
    End Sub
    ''' <summary>
    ''' On a cache hit this returns the stored instance, which may be a different object than Me,
    ''' and leaves Me untouched. On a miss it fills Me and returns it.
    ''' </summary>
    Public Function CheckDataBase(ByVal xDB As String, ByVal ConStr As String) As C_DataBase
        If C_DataBase.MemDB.ContainsKey(xDB) Then
            Return C_DataBase.MemDB.Item(xDB)
        End If
        Dim dr As IDataReader
        Dim connex As connExecute = Nothing
        Dim Path_server As String
        Me.TDBName = xDB
        If ConStr <> "" Then
            Me.C_ConStr = ConStr
        End If
        Try
            connex = New connExecute(ConStr)
            connex.Open()
            dr = connex.ExecuteReader("select * from ZFP_ExportFormat where ExportID=4 ", Nothing, CommandBehavior.Default)
            Me.formatpersonCode = "00000"
            ' When several rows match, the last one read wins; with no rows the value stays
            ' "00000".
            Do While dr.Read
                Me.formatpersonCode = dr.Item("FormatText") & ""
            Loop
            dr.Close()
            connex.Close()
        Catch ex As Exception
            If connex IsNot Nothing Then connex.Close()
        End Try
        ' Also covers a blank or whitespace FormatText and a failed query, so formatpersonCode is
        ' never left empty.
        If (Me.formatpersonCode & "").Trim = "" Then
            Me.formatpersonCode = "00000"
        End If

        Try
            connex = New connExecute(ConStr)
            connex.Open()
            dr = connex.ExecuteReader("select top 1 * from ZFM_Case ", Nothing, CommandBehavior.Default)
            Do While dr.Read
                ' Val turns non-numeric text into 0; if no row comes back, Ck_Case keeps
                ' Type_Case.NORMAL.
                Me.Ck_Case = Val(dr.Item("Tcase") & "")
            Loop
            dr.Close()
            connex.Close()
        Catch ex As Exception
            If connex IsNot Nothing Then connex.Close()
        End Try


        Try
            connex = New connExecute(ConStr)
            connex.Open()
            dr = connex.ExecuteReader("select * from ZFM_ConfigServer Where id=1", Nothing, CommandBehavior.Default)
            Do While dr.Read
                Path_server = dr.Item("Path_server") & ""
                ' Checking IsDBNull first means a null column is never compared with True.
                If Not IsDBNull(dr.Item("Ck_TigerDB")) AndAlso dr.Item("Ck_TigerDB") = True Then
                    Me.Ck_TigerDB = True
                Else
                    Me.Ck_TigerDB = False
                End If
                Try
                    Me.SendLang = dr.Item("SendLang") & ""
                Catch ex As Exception
                    Me.SendLang = "E"
                End Try
                Try
                    If Path_server & "" <> "" Then
                        Me.CreatePathPhoto(Path_server)
                    End If
                Catch ex As Exception
                End Try

                Me.pathPhoto = Path_server & ""
                Try
                    ' Notification is on if any of the three flags is set. If reading any of them
                    ' throws, notification is turned off, and flags not yet assigned keep their
                    ' previous values.
                    If dr.Item("chkLinePerson") = True Or dr.Item("chkLineCmb") = True Or dr.Item("chkLineMach") = True Then
                        Me.Ck_LineNotifyPlus = True
                    Else
                        Me.Ck_LineNotifyPlus = False
                    End If

                    Me.chkLinePerson = dr.Item("chkLinePerson")
                    Me.chkLineCmb = dr.Item("chkLineCmb")
                    Me.chkLineMach = dr.Item("chkLineMach")

                Catch ex As Exception
                    Me.Ck_LineNotifyPlus = False
                End Try
                ' Each optional column has its own Try, so a missing or unconvertible column
                ' resets only that setting.
                Try
                    Me.chkUnRegisPerson = dr.Item("chkUnRegisPerson")
                    Me.TempOver = dr.Item("TempOver") & ""
                Catch ex As Exception
                    Me.chkUnRegisPerson = False
                    Me.TempOver = ""
                End Try
                Try
                    Me.Ck_LineNotifyImage = dr.Item("Ck_LineNotifyImage")
                Catch ex As Exception
                    Me.Ck_LineNotifyImage = False
                End Try
                Try
                    Me.useTemp = dr.Item("UseTemp")
                Catch ex As Exception
                    Me.useTemp = False
                End Try
                Try
                    Me.UseSecound = dr.Item("UseSecound")
                Catch ex As Exception
                    Me.UseSecound = False
                End Try
                

            Loop
            dr.Close()
            connex.Close()
        Catch ex As Exception
            If connex IsNot Nothing Then connex.Close()
        End Try
        ' Ck_LineNotifyPlus starts as True, so the Line data still loads when the config query
        ' fails or returns no row; any failure while loading turns notification off.
        If Me.Ck_LineNotifyPlus = True Then
            Try
                Me.Service_LineNotifyPlus.LoadMemLine(Me, "")
                Me.Service_LineNotifyPlus.LoadMemLineMachine(Me)
                Me.Service_LineNotifyPlus.LoadMemPerson(Me)
            Catch ex As Exception
                Me.Ck_LineNotifyPlus = False
            End Try
            
        End If
        ' An empty name is never cached, so every call with "" reads the tables again.
        If Me.TDBName <> "" Then
            C_DataBase.MemDB.Add(xDB, Me)
        End If
        Return Me
    End Function


End Class
