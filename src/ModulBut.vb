' Reads the database connection settings from the local machine registry and decrypts a password
' marked with a leading "#". It stores the values, and two connection strings built from them, in
' ModulClass fields for the rest of the program. It then opens and closes a test connection. Any
' failure in the registry read or the test shows an error box and opens the configuration dialog.
' Last, it makes sure an ErrorFile folder exists beside the executable.
Imports Microsoft.Win32

Imports System.IO
Imports System.Data
Imports System.Data.SqlClient

Module ModulBut
    Public Function LoadRegisty() As Boolean
        Dim R As Microsoft.Win32.RegistryKey
        Dim retVal As String = ""
        Dim TSVName As String
        Dim TDBName As String
        Dim TUID As String
        Dim TPW As String
        Dim TIP As String
        ' Returns False when the settings load and the test connection opens. True means the catch
        ' path ran and the configuration dialog was shown.
        LoadRegisty = False
        Try
            R = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Tiger\ZKPlus")


            TSVName = R.GetValue("ServerName")
            TDBName = R.GetValue("DatabaseName") & ""
            TUID = R.GetValue("UserID")
            TPW = R.GetValue("Password") & ""
            ' A leading "#" marks an encrypted password. The marker is stripped before
            ' MyCrypt.Decrypt runs with a fixed key.
            If TPW.StartsWith("#") AndAlso TPW.Length > 0 Then
                Dim mc As New MyCrypt
                TPW = (TPW.Substring(1))
                TPW = mc.Decrypt(TPW, "lanvavia")
            End If


            Try
                ' If reading or converting the database type throws, it falls back to type 2.
                adoConn = Val(R.GetValue("TypeDatabase"))
            Catch ex As Exception
                adoConn = 2
            End Try

            Try
                TIP = R.GetValue("IPAddress")
            Catch ex As Exception
                TIP = ""
            End Try
            Try
                Auten = R.GetValue("Auten") & ""
            Catch ex As Exception
                Auten = ""
            End Try
            R.Close()


            ModulClass.TSVName = TSVName
            ModulClass.TDBName = TDBName
            ModulClass.TUID = TUID
            ModulClass.TPW = TPW
            ModulClass.TIP = TIP
            ModulClass.xConMicrosoftDataBase = "server=" & TSVName & ";database=MicrosoftDataBase;uid=" & TUID & ";pwd=" & TPW
            ' Auten "0" selects Windows integrated security. Any other value, including a missing
            ' one, uses the stored user ID and password.
            If Auten & "" = "0" Then
                ModulClass.xConRegisty = "Data Source=" & TSVName & ";Initial Catalog=" & TDBName & ";Integrated Security=True"

            Else
                ModulClass.xConRegisty = "server=" & TSVName & ";database=" & TDBName & ";uid=" & TUID & ";pwd=" & TPW
            End If
            ' Opening and closing a connection proves the settings work. An exception here jumps
            ' to the catch below, which shows the error and the configuration dialog.
            Dim Conn As New SqlConnection(ModulClass.xConRegisty)
            Conn.Open()
            Conn.Close()
        Catch ex As Exception
            MessageBox.Show("ตรวจสอบการติดต่อฐานข้อมูลก่อน", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LoadRegisty = True
            Dim FConfig As New frmConfig()
            FConfig.ShowDialog()
        End Try
        If Not System.IO.Directory.Exists(Application.StartupPath & "\ErrorFile") Then
            Try
                MkDir(Application.StartupPath & "\ErrorFile")
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Function

    Public Enum Type_Case
        NORMAL = 1
        fenratra = 2
        CALRERA = 3
        HUMAN = 4
        Prodigy = 5
        Fenrevia = 6
        FN = 7
        Jalratro = 8
        mimevo = 9
        bellavik = 10
        Lorlera = 11
    End Enum

End Module
