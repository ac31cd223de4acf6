Imports Microsoft.Win32
''' <summary>
''' Edits the database settings that ModulBut.LoadRegisty reads and saves them under
''' HKLM\Software\Tiger\ZKPlus.
''' </summary>
Public Class frmConfig
    Inherits Form
    Private ReadOnly Names As String() = {"ServerName", "DatabaseName", "UserID", "Password", "Auten"}
    Private ReadOnly Boxes As New List(Of TextBox)
    Private WithEvents BtnSave As New Button With {.Text = "Save"}

    Sub New()
        Text = "Config"
        Dim R As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZKPlus")
        For i As Integer = 0 To Names.Length - 1
            Controls.Add(New Label With {.Text = Names(i), .Left = 10, .Top = 12 + i * 28, .Width = 100})
            ' Each box is named after its registry value, and a value that is missing shows as an
            ' empty box, because the Nothing returned by GetValue is joined to an empty string.
            Dim t As New TextBox With {.Name = Names(i), .Left = 115, .Top = 10 + i * 28, .Width = 200, .Text = R.GetValue(Names(i)) & ""}
            Boxes.Add(t)
            Controls.Add(t)
        Next
        BtnSave.SetBounds(115, 12 + Names.Length * 28, 80, 25)
        Controls.Add(BtnSave)
        ClientSize = New Size(330, 50 + Names.Length * 28)
    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        ' CreateSubKey opens the key or creates it. It needs write access to HKLM, so both opening
        ' the form and saving fail without that access.
        Dim R As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZKPlus")
        For Each t As TextBox In Boxes
            ' The save loop relies on the box names. Each box is written back as a string value
            ' under its own name, including boxes that are unchanged or empty.
            R.SetValue(t.Name, t.Text)
        Next
        Close()
    End Sub
End Class
