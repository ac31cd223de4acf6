Imports System.Data.SqlClient
''' <summary>
''' Fills DataSet tables from the database named by the connection string.
''' </summary>
Public Class Mydata
    Private ConStr As String
    Sub New(ByVal xConStr As String)
        ConStr = xConStr
    End Sub
    Public Sub GetDataset(ByVal ds As DataSet, ByVal sql As String, ByVal TableName As String, ByVal ckClear As Boolean)
        Using da As New SqlDataAdapter(sql, ConStr)
            If ckClear AndAlso ds.Tables.Contains(TableName) Then ds.Tables(TableName).Clear()
            da.Fill(ds, TableName)
        End Using
    End Sub
End Class
