Imports System.Data.SqlClient
''' <summary>
''' Finds which database a terminal belongs to, from its row of REG_Machine in MicrosoftDataBase.
''' TDBName stays "" when the SN is not registered.
''' </summary>
Public Class C_Server
    Public TDBName As String = ""
    Public C_ConStr As String = ""

    Public Function CheckMachineREG(ByVal SN As String) As C_Server
        Dim xServer As New C_Server
        Try
            Dim con As New connExecute(xConMicrosoftDataBase)
            Dim sdr As IDataReader = con.ExecuteReader("select TDBName, ServerName, UserID, PWD from REG_Machine where SN=@SN", {New SqlParameter("@SN", SN)}, CommandBehavior.Default)
            If sdr.Read Then
                xServer.TDBName = sdr("TDBName") & ""
                xServer.C_ConStr = "server=" & sdr("ServerName") & "" & ";database=" & sdr("TDBName") & "" & ";uid=" & sdr("UserID") & "" & ";pwd=" & sdr("PWD") & "" & ";application name=TigerWebServer_app"
            End If
            sdr.Close()
            con.Close()
        Catch ex As Exception
        End Try
        Return xServer
    End Function
End Class
