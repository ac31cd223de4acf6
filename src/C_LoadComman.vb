Imports System.Data.SqlClient
Imports System.IO
''' <summary>
''' Hands a terminal the commands queued for it in ZFP_CommanManchine, as "C:Cmd_ID:command" lines,
''' and stamps their CmdTransTime. C_Devicecmd later matches the replies to the same Cmd_ID.
''' </summary>
Public Class C_LoadComman
    Public MachID As String = ""
    Public DeviceType As String = ""
    Public isNotFaceRegconize As Boolean = False
    ''' <summary>
    ''' Set when a RELOG, REPHOTO, REUSERINFO, CHECK, RETIMESTAMP or RETIME6H row is sent. ckReStamp
    ''' names it, and cdataProcess then clears the matching stamps.
    ''' </summary>
    Public CkClear_Stamp As Boolean = False
    Public ckReStamp As String = ""
    Private Main As Mainserver
    Private MemDB As C_DataBase

    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Public Function LoadComman() As String
        Dim sb As New System.Text.StringBuilder
        Dim IDs As New List(Of String)
        Dim con As New connExecute(MemDB.C_ConStr)
        Try
            Dim rd As IDataReader = con.ExecuteReader("select Cmd_ID,CmdContent from ZFP_CommanManchine where MachID=@MachID and CmdTransTime is null order by Cmd_ID", {New SqlParameter("@MachID", Val(MachID & ""))}, CommandBehavior.Default)
            While rd.Read
                Dim Cmd As String = (rd("CmdContent") & "").Trim
                Select Case Cmd.ToUpper
                    Case "RELOG", "REPHOTO", "REUSERINFO", "CHECK", "RETIMESTAMP", "RETIME6H"
                        CkClear_Stamp = True
                        ckReStamp = Cmd.ToUpper
                        Cmd = "CHECK"
                End Select
                If Cmd.StartsWith("sendbiophoto=") Then
                    Cmd = PhotoCommand("biophoto", Cmd.Substring(13))
                ElseIf Cmd.StartsWith("senduserpic=") Then
                    Cmd = PhotoCommand("userpic", Cmd.Substring(12))
                End If
                sb.Append("C:" & rd("Cmd_ID") & ":" & Cmd & vbLf)
                IDs.Add(rd("Cmd_ID") & "")
            End While
            rd.Close()
            For Each ID As String In IDs
                con.sqlStr = "update ZFP_CommanManchine set CmdTransTime=getdate() where Cmd_ID=?"
                con.cmdConnection()
                con.sqlParameter_Value("@p1", "NM", ID)
                con.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Main.WriteError_To_Listbox(MachID & "-->LoadComman:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        con.Close()
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The DATA UPDATE line for a stored photo, with the fields the terminal uploads photos with:
    ''' BIOPHOTO/USERPIC for att, biophoto/userpic for acc.
    ''' </summary>
    Private Function PhotoCommand(ByVal Kind As String, ByVal PIN As String) As String
        Dim Content As String = Convert.ToBase64String(File.ReadAllBytes(MemDB.pathPhoto & "\pers\" & Kind & "\" & PIN & ".jpg"))
        Dim Fields As String() = {"PIN=" & PIN, "FileName=" & PIN & ".jpg", "Type=9", "Size=" & Content.Length, "Content=" & Content}
        If Kind = "userpic" Then Fields = {Fields(0), Fields(1), Fields(3), Fields(4)}
        Dim Line As String = Kind.ToUpper & " " & String.Join(vbTab, Fields)
        If DeviceType = "acc" Then Line = Line.ToLower.Substring(0, Line.IndexOf("Content=")) & "content=" & Content
        Return "DATA UPDATE " & Line
    End Function
End Class
