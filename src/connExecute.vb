Imports System.Data.SqlClient
''' <summary>
''' Runs SQL on one SqlConnection made from the connection string it is given. Statements written
''' with ? markers are bound, in order, to the parameters added with sqlParameter_Value.
''' </summary>
Public Class connExecute
    Public sqlStr As String = ""
    Private Conn As SqlConnection
    Private Cmd As SqlCommand

    Sub New(ByVal ConStr As String)
        Conn = New SqlConnection(ConStr)
    End Sub
    Public Sub Open()
        If Conn.State <> ConnectionState.Open Then Conn.Open()
    End Sub
    Public Sub Close()
        Conn.Close()
    End Sub
    Public Sub cmdConnection()
        Cmd = Conn.CreateCommand()
    End Sub
    Public Sub cmdTxt()
        If Cmd Is Nothing Then cmdConnection()
        Cmd.CommandText = sqlStr
    End Sub
    ''' <summary>
    ''' Type codes: "NM" numeric, "NV" nvarchar, "D" datetime.
    ''' </summary>
    Public Sub sqlParameter_Value(ByVal Name As String, ByVal xType As String, ByVal Value As Object)
        If Cmd Is Nothing Then cmdConnection()
        Dim t As SqlDbType = SqlDbType.NVarChar
        Select Case xType
            Case "NM" : t = SqlDbType.Decimal
            Case "D" : t = SqlDbType.DateTime
        End Select
        Cmd.Parameters.Add(Name, t).Value = If(Value Is Nothing, DBNull.Value, Value)
    End Sub
    Public Function ExecuteNonQuery() As Integer
        cmdTxt()
        ' Each ? outside a quoted literal becomes the next parameter's name.
        Dim sb As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim n As Integer = 0
        For Each c As Char In sqlStr
            If c = "'"c Then inQuote = Not inQuote
            If c = "?"c AndAlso Not inQuote AndAlso n < Cmd.Parameters.Count Then
                sb.Append(Cmd.Parameters(n).ParameterName)
                n += 1
            Else
                sb.Append(c)
            End If
        Next
        Cmd.CommandText = sb.ToString
        Open()
        Return Cmd.ExecuteNonQuery()
    End Function
    Public Function ExecuteReader(ByVal sql As String, ByVal Params() As SqlParameter, ByVal Behavior As CommandBehavior) As IDataReader
        Dim rdCmd As New SqlCommand(sql, Conn)
        If Params IsNot Nothing Then rdCmd.Parameters.AddRange(Params)
        Open()
        Return rdCmd.ExecuteReader(Behavior)
    End Function
End Class
