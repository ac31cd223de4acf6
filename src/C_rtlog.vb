Imports System.Data.SqlClient
Imports System.Text

Public Class C_rtlog
    Dim TmpNameSQL As String
    Dim dr As DataRow
    Public SN As String
    Public MachID As String
    Dim sb As StringBuilder
    Dim sbTemp As StringBuilder
    Dim CountAtLog As Integer
    Dim CountAtLogTeamp As Integer
    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    Public MachName As String
    Dim temp As String
    Dim iLoop As Integer = 0

    Dim UsInid As String
    Dim stillusin1, usinnum1 As String
    Dim stillusin2, usinnum2 As String
    Dim stillusin3, usinnum3 As String
    Dim stillusin4, usinnum4 As String
    Dim stillusin5, usinnum5 As String
    Dim stillusin6, usinnum6 As String
    Dim stillusin7, usinnum7 As String
    Dim stillusin8, usinnum8 As String
    Dim stillusin9, usinnum9 As String
    Dim stillusin10, usinnum10 As String
    Dim stillusin11, usinnum11 As String
    Dim stillusin12, usinnum12 As String

    Dim checkList As New List(Of String)
    Dim checkListTemp As New List(Of String)

    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Public Function attlog_Process(ByVal sBuffer As String) As Boolean
        Dim ret As Boolean = True
        temp = sBuffer
        Dim endbuff As Integer
        Dim zw As String
        Try
            '=============attlog处理部分======================
            endbuff = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            zw = sBuffer.Substring(endbuff + 4) 'attlog...

        Catch ex As Exception
            ret = False
            Main.WriteError_To_Listbox("attlog:IN:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Return ret
        End Try

        CountAtLog = 1
        CountAtLogTeamp = 1
        sb = New StringBuilder
        sbTemp = New StringBuilder

        attlogprocess(zw)

        If sb.ToString.Length <> 0 Then
            Dim inst As String
            Try
                inst = "insert into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag,eventaddr) " &
                    " select " &
                    " PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag,eventaddr" &
                    " FROM " &
                    " ( select * from (values " & sb.ToString & ") as em " &
                    "(PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag,eventaddr)" &
                    ") as b where not exists" &
                    " (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) order by b.ID_TimeInout"

                Using MyConnection As New SqlConnection(MemDB.C_ConStr)
                    MyConnection.Open()
                    Dim cmdProcess As New SqlCommand(inst, MyConnection)
                    cmdProcess.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ret = False
                Main.WriteError_To_Listbox("rtlog:SQL:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace + vbCrLf + SN + "-->" + inst)
                Exit Try
            End Try
        End If

        If sbTemp.ToString.Length <> 0 Then
            Dim inst As String
            Try
                inst = "insert into ZFP_Temperature(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag) " &
                    " select " &
                    " PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag" &
                    " FROM " &
                    " ( select * from (values " & sbTemp.ToString & ") as em " &
                    "(PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag)" &
                    ") as b where not exists" &
                    " (select * from ZFP_Temperature where ZFP_Temperature.PersonCardID=b.PersonCardID and  ZFP_Temperature.TimeInout=b.TimeInout and  ZFP_Temperature.MachID=b.MachID ) order by b.ID_TimeInout"

                Using MyConnection As New SqlConnection(MemDB.C_ConStr)
                    MyConnection.Open()
                    Dim cmdProcess As New SqlCommand(inst, MyConnection)
                    cmdProcess.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ret = False
                Main.WriteError_To_Listbox("rtlog:SQL:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace + vbCrLf + SN + "-->" + inst)
                Exit Try
            End Try
        End If
        Return ret
    End Function

    Public Sub attlogprocess(ByVal sBuffer As String)
        Dim buffer As String
        Dim samples() As String
        iLoop = 0
        Try
            samples = sBuffer.Split(vbLf)
            For Each buffer In samples
                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN + "-->" + Format(Now, "dd-MMM-yyy HH:mm ") + " Time Log Loop Error ")
                    Dim ErrorfilePath As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "ErrorTimeLogOverLoop" + SN + ".txt"
                    System.IO.File.AppendAllText(ErrorfilePath, (temp + vbCrLf), System.Text.Encoding.UTF8)
                    Exit Sub
                End If
                If buffer.Trim = "" Then Continue For
                saveattlog(buffer)
            Next
        Catch ex As Exception
            Dim ErrorfilePath As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "Errorattlogprocess" + SN + ".txt"
            temp = ex.Message + vbCrLf + ex.StackTrace + vbCrLf + temp
            System.IO.File.AppendAllText(ErrorfilePath, (temp + vbCrLf), System.Text.Encoding.UTF8)
        End Try
    End Sub
    Public Sub saveattlog(ByVal attlog As String)
        Dim TimeIns, TimeOuts As Date
        Try
            Try
                usinnum8 = Nothing
                usinnum9 = Nothing
                usinnum10 = Nothing
                usinnum11 = Nothing
                If attlog.Split(vbTab).Length = 8 Then
                    UsInid = attlog.Substring(0, attlog.IndexOf(vbTab, 0))
                    stillusin1 = attlog.Substring(attlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin6.Substring(0, stillusin6.IndexOf(vbTab, 0))
                    stillusin7 = stillusin6.Substring(stillusin6.IndexOf(vbTab, 0) + 1)
                    usinnum7 = stillusin7.Split(vbCr)(0)
                ElseIf attlog.Split(vbTab).Length = 10 Then
                    UsInid = attlog.Substring(0, attlog.IndexOf(vbTab, 0))
                    stillusin1 = attlog.Substring(attlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin6.Substring(0, stillusin6.IndexOf(vbTab, 0))
                    stillusin7 = stillusin6.Substring(stillusin6.IndexOf(vbTab, 0) + 1)
                    usinnum7 = stillusin7.Substring(0, stillusin7.IndexOf(vbTab, 0))
                    stillusin8 = stillusin7.Substring(stillusin7.IndexOf(vbTab, 0) + 1)
                    usinnum8 = stillusin8.Substring(0, stillusin8.IndexOf(vbTab, 0))
                    stillusin9 = stillusin8.Substring(stillusin8.IndexOf(vbTab, 0) + 1)
                    usinnum9 = stillusin9.Split(vbCr)(0)
                ElseIf attlog.Split(vbTab).Length = 12 Then
                    UsInid = attlog.Substring(0, attlog.IndexOf(vbTab, 0))
                    stillusin1 = attlog.Substring(attlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin6.Substring(0, stillusin6.IndexOf(vbTab, 0))
                    stillusin7 = stillusin6.Substring(stillusin6.IndexOf(vbTab, 0) + 1)
                    usinnum7 = stillusin7.Substring(0, stillusin7.IndexOf(vbTab, 0))
                    stillusin8 = stillusin7.Substring(stillusin7.IndexOf(vbTab, 0) + 1)
                    usinnum8 = stillusin8.Substring(0, stillusin8.IndexOf(vbTab, 0))
                    stillusin9 = stillusin8.Substring(stillusin8.IndexOf(vbTab, 0) + 1)
                    usinnum9 = stillusin9.Substring(0, stillusin9.IndexOf(vbTab, 0))
                    stillusin10 = stillusin9.Substring(stillusin9.IndexOf(vbTab, 0) + 1)
                    usinnum10 = stillusin10.Substring(0, stillusin10.IndexOf(vbTab, 0))
                    stillusin11 = stillusin10.Substring(stillusin10.IndexOf(vbTab, 0) + 1)
                    usinnum11 = stillusin11.Split(vbCr)(0)
                ElseIf attlog.Split(vbTab).Length = 13 Then 'Limite
                    UsInid = attlog.Substring(0, attlog.IndexOf(vbTab, 0))
                    stillusin1 = attlog.Substring(attlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin6.Substring(0, stillusin6.IndexOf(vbTab, 0))
                    stillusin7 = stillusin6.Substring(stillusin6.IndexOf(vbTab, 0) + 1)
                    usinnum7 = stillusin7.Substring(0, stillusin7.IndexOf(vbTab, 0))
                    stillusin8 = stillusin7.Substring(stillusin7.IndexOf(vbTab, 0) + 1)
                    usinnum8 = stillusin8.Substring(0, stillusin8.IndexOf(vbTab, 0))
                    stillusin9 = stillusin8.Substring(stillusin8.IndexOf(vbTab, 0) + 1)
                    usinnum9 = stillusin9.Substring(0, stillusin9.IndexOf(vbTab, 0))
                    stillusin10 = stillusin9.Substring(stillusin9.IndexOf(vbTab, 0) + 1)
                    usinnum10 = stillusin10.Substring(0, stillusin10.IndexOf(vbTab, 0))
                    stillusin11 = stillusin10.Substring(stillusin10.IndexOf(vbTab, 0) + 1)
                    usinnum11 = stillusin11.Substring(0, stillusin11.IndexOf(vbTab, 0))
                    stillusin12 = stillusin11.Substring(stillusin11.IndexOf(vbTab, 0) + 1)
                    usinnum12 = stillusin12.Split(vbCr)(0)
                End If

            Catch ex As Exception
            End Try

            Try
                UsInid = UsInid.Replace("time=", "").Replace("'", "")
                usinnum1 = usinnum1.Replace("pin=", "").Replace("'", "")
                usinnum2 = usinnum2.Replace("cardno=", "").Replace("'", "")
                usinnum3 = usinnum3.Replace("eventaddr=", "").Replace("'", "")
                usinnum4 = usinnum4.Replace("event=", "").Replace("'", "") 'Door Number 
                usinnum5 = usinnum5.Replace("inoutstatus=", "").Replace("'", "")
                usinnum6 = usinnum6.Replace("verifytype=", "").Replace("'", "")
                usinnum7 = usinnum7.Replace("index=", "").Replace("'", "")
                usinnum8 = usinnum8.Replace("sitecode=", "").Replace("'", "")
                usinnum9 = usinnum9.Replace("linkid=", "").Replace("'", "")
                usinnum10 = usinnum10.Replace("maskflag=", "").Replace("'", "")
                usinnum11 = usinnum11.Replace("temperature=", "").Replace("'", "")
            Catch ex As Exception
                usinnum8 = 0
                usinnum9 = 0
                usinnum10 = ""
                usinnum11 = "0"
            End Try

            TimeIns = DateTime.Parse(UsInid, cien)
            TimeOuts = DateTime.Parse(UsInid, cien)

            If Val(usinnum1 & "") > 0 Then
                Dim strdtIn As String
                Dim strdtTemp As String
                Select Case MemDB.Ck_Case
                    Case Type_Case.HUMAN, Type_Case.Prodigy
                        strdtIn = usinnum1 & "-" & TimeIns.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        strdtTemp = TimeIns.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    Case Else
                        If MemDB.UseSecound Then
                            strdtIn = usinnum1 & "-" & TimeIns.ToString("yyyy-MM-dd HH:mm:ss", cien)
                            strdtTemp = TimeIns.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        Else
                            strdtIn = usinnum1 & "-" & TimeIns.ToString("yyyy-MM-dd HH:mm:00", cien)
                            strdtTemp = TimeIns.ToString("yyyy-MM-dd HH:mm:00", cien)
                        End If
                End Select
                If Not checkList.Contains(strdtIn) Then
                    checkList.Add(strdtIn)

                    If sb.Length = 0 Then
                        sb.AppendLine(
                         "(" & SqlInteger(usinnum1) & "," & MachID &
                         ",'" & strdtTemp & "'," & CountAtLog &
                         ",'" & usinnum5 & "'," & SqlInteger(usinnum6) & "," & "'" & usinnum8.Trim & "'" &
                         ",'" & usinnum11.Trim & "'" &
                         ",'" & usinnum10 & "'" &
                         ",'" & usinnum3 & "'" & ")")
                    Else
                        sb.AppendLine(
                         "," & "(" & SqlInteger(usinnum1) & "," & MachID &
                         ",'" & strdtTemp & "'," & CountAtLog &
                         ",'" & usinnum5 & "'," & SqlInteger(usinnum6) & "," & "'" & usinnum8.Trim & "'" &
                         ",'" & usinnum11.Trim & "'" &
                         ",'" & usinnum10 & "'" &
                                     ",'" & usinnum3 & "'" & ")")
                    End If
                End If


                CountAtLog = CountAtLog + 1

                If MemDB.Ck_LineNotifyPlus Then 'LineNotifyPlus
                    MemDB.Service_LineNotifyPlus.MapPerson_LineUID(usinnum1, TimeIns, MemDB, Main, MachName, usinnum11, SN, TimeOuts)
                End If 'LineNotifyPlus

            End If

            If MemDB.chkUnRegisPerson Then
                If Val(usinnum11.Trim & "") > 0 Then
                    Dim CDateStr As Date = DateTime.Parse(UsInid, cien)
                    Dim strdtIn As String = usinnum1 & "-" & CDateStr.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    Dim strdtTemp As String = CDateStr.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    If Not checkListTemp.Contains(strdtIn) Then
                        checkListTemp.Add(strdtIn)
                        If sbTemp.Length = 0 Then
                            sbTemp.AppendLine(
                         "(" & SqlInteger(usinnum1) & "," & MachID &
                         ",'" & strdtTemp & "'," & CountAtLogTeamp &
                         ",'" & usinnum5 & "'," & SqlInteger(usinnum6) & "," & "'" & usinnum8.Trim & "'" &
                         ",'" & usinnum11.Trim & "'" &
                         ",'" & usinnum10 & "'" & ")")
                        Else
                            sbTemp.AppendLine(
                         "," & "(" & SqlInteger(usinnum1) & "," & MachID &
                         ",'" & strdtTemp & "'," & CountAtLogTeamp &
                         ",'" & usinnum5 & "'," & SqlInteger(usinnum6) & "," & "'" & usinnum8.Trim & "'" &
                         ",'" & usinnum11.Trim & "'" &
                         ",'" & usinnum10 & "'" & ")")
                        End If
                    End If
                    CountAtLogTeamp = CountAtLogTeamp + 1
                End If
            End If

            If MemDB.Ck_LineNotifyPlus Then 'LineNotifyPlus
                If usinnum10.Trim & "" = "0" Or Val(usinnum11.Trim & "") >= Val(MemDB.TempOver & "") Then
                    MemDB.Service_LineNotifyPlus.MapMachine_LineUID(SN, TimeIns, MemDB, usinnum11.Trim & "", usinnum1, usinnum10 & "", Main)
                End If
            End If 'LineNotifyPlus

        Catch ex As Exception

            Main.WriteError_To_Listbox(SN + "-->rtlog:Savelog:" + Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Dim ErrorfilePath As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "ErrorAttLog" + SN + ".txt"
            System.IO.File.AppendAllText(ErrorfilePath, (temp + vbCrLf + "---xxxxxxxxxx---:" + CStr(iLoop) + vbCrLf + attlog + vbCrLf + CStr(attlog.Length)), System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try
    End Sub

    Private Shared Function SqlInteger(ByVal value As String) As String
        Dim number As Long = Long.Parse(value.Trim, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture)
        Return number.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
