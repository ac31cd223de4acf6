''' <summary>Jobs 1-3: start, missing settings, Start/Stop Web Server.</summary>
Public Class StartTests
    <Fact>
    Public Sub Start_LoadsDatabaseUpgradesSchemaAndServes()
        Program.Start()
        Assert.True(LogHas("Start Web Server"))
        Assert.True(C_DataBase.MemDB.ContainsKey(ModulClass.TDBName))
        Assert.Equal(0, Sql("select count(*) from ZFP_Temperature").Rows(0)(0))
        Dim SN As String = NewSN()
        Assert.StartsWith("GET OPTION FROM: " & SN & vbCrLf & "ATTLOGStamp=", Request("/iclock/cdata?SN=" & SN & "&options=all"))
    End Sub
End Class
