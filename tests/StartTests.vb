''' <summary>Jobs 1-3: start, missing settings, Start/Stop Web Server.</summary>
Public Class StartTests
    <Fact>
    Public Sub Start_LoadsDatabaseUpgradesSchemaAndServes()
        Program.Start()
        Assert.True(LogHas("Start Web Server"))
        ' Start must have loaded the named database into MemDB, and the temperature table must
        ' exist and be empty.
        Assert.True(C_DataBase.MemDB.ContainsKey(ModulClass.TDBName))
        Assert.Equal(0, Sql("select count(*) from ZFP_Temperature").Rows(0)(0))
        Dim SN As String = NewSN()
        Assert.StartsWith("GET OPTION FROM: " & SN & vbCrLf & "ATTLOGStamp=", Request("/iclock/cdata?SN=" & SN & "&options=all"))
    End Sub

    <Fact>
    Public Sub DatabaseSettings_UnreachableDatabaseKeepsTheDefaults()
        Program.Start()
        ' Nothing is expected to answer on port 1, so CheckDataBase cannot read settings and keeps
        ' its default person code format.
        Dim db As C_DataBase = New C_DataBase(Program.Main).CheckDataBase("Gone", "server=127.0.0.1,1;database=Gone;uid=sa;pwd=x")
        C_DataBase.MemDB.Remove("Gone")
        Assert.Equal("00000", db.formatpersonCode)
    End Sub
End Class
