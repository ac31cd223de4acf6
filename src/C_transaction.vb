Imports System.Text
''' <summary>
''' Turns text batches from an attendance device into rows for two SQL Server tables, and separately
''' stores a device's transaction count. attlog_Process drops the header block, hands the body to
''' attlogprocess, which passes each line to saveattlog, and then runs at most two bulk inserts
''' built from the value lists that saveattlog filled. The StringBuilders, the row counters, the
''' duplicate lists and the parsed-field variables are instance fields, so the steps must run in
''' that order on one instance and must not overlap. CountTransaction follows the same header, split
''' and loop pattern but sends each line to saveCount, which updates ZFM_Machine directly. SN and
''' MachID are public and are read while parsing, so callers set them before passing in a batch.
''' </summary>
Public Class C_transaction
    Dim TmpNameSQL As String
    Dim dr As DataRow
    ''' <summary>
    ''' Used only in error messages and error-file names to tell devices apart.
    ''' </summary>
    Public SN As String
    ''' <summary>
    ''' Inserted unquoted into the VALUES rows and the UPDATE statement, so it has to hold a numeric
    ''' text.
    ''' </summary>
    Public MachID As String
    Dim sb As StringBuilder
    ''' <summary>
    ''' Running sequence number that becomes ID_TimeInout for each attendance row, so the insert
    ''' keeps the order of the lines in the batch.
    ''' </summary>
    Dim CountAtLog As Integer
    ''' <summary>
    ''' Collects the VALUES rows for ZFP_Temperature, kept apart from sb, which holds the
    ''' ZFP_TimeInOut rows.
    ''' </summary>
    Dim sbTemp As StringBuilder
    Dim CountAtLogTeamp As Integer
    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    ''' <summary>
    ''' Holds the raw buffer of the current call, and the error paths write it to the dump files.
    ''' </summary>
    Dim temp As String
    ''' <summary>
    ''' Line counter shared by both processing loops; saveattlog also writes it into its error dump
    ''' to mark which line failed.
    ''' </summary>
    Dim iLoop As Integer = 0
    Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
    Public Function attlog_Process(ByVal sBuffer As String) As Boolean
        Dim Success As Boolean = True
        temp = sBuffer
        Dim ix As Integer
        Dim tempLog As String
        Try
            ' The body starts after the first blank line (CRLF CRLF), and ix + 4 skips those four
            ' characters; the search begins at index 1. If none is found, IndexOf gives -1 and the
            ' text from offset 3 is used, so only a buffer shorter than 3 characters reaches the
            ' catch.
            ix = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            tempLog = sBuffer.Substring(ix + 4)
        Catch ex As Exception
            Success = False
            Main.WriteError_To_Listbox("attlog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            GoTo label1
        End Try

        ' Counters and builders are reset here on every call, but checkList and checkListTemp are
        ' not, so a pin-and-time key seen in an earlier batch on this instance is skipped again.
        CountAtLog = 1
        CountAtLogTeamp = 1
        sb = New StringBuilder
        sbTemp = New StringBuilder
        ' Fills sb and sbTemp as a side effect; when parsing stops early, the rows gathered so far
        ' are still inserted below.
        attlogprocess(tempLog)

        ' A nonzero Integer converts to True, so the insert runs only when at least one row was
        ' collected.
        If sb.ToString.Length Then
            Dim cmdTxt As String
            Try
                ' The VALUES list becomes derived table em with nine columns. NOT EXISTS skips
                ' rows whose PersonCardID, TimeInout and MachID already exist in the table, and
                ' the ORDER BY uses ID_TimeInout, which is not itself inserted. Duplicates inside
                ' one batch were already removed by checkList.
                cmdTxt = "insert into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag)  select  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag from  ( select * from (values " & sb.ToString & ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag)) as b where not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) order by b.ID_TimeInout"

                ' Each insert opens its own connection, and Using closes it even when
                ' ExecuteNonQuery throws. A failure here makes the result False but still lets the
                ' temperature insert run.
                Using ConNect As New SqlClient.SqlConnection(MemDB.C_ConStr)
                    ConNect.Open()

                    Dim sCmd As New SqlClient.SqlCommand(cmdTxt, ConNect)
                    sCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Success = False
                Main.WriteError_To_Listbox("attlog:SQL:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & cmdTxt)
            End Try
        End If
        If sbTemp.ToString.Length Then
            Dim cmdTxt As String
            Try
                ' Same de-duplicating insert as above, aimed at ZFP_Temperature and fed from
                ' sbTemp.
                cmdTxt = "insert into ZFP_Temperature(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag)  select  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag from  ( select * from (values " & sbTemp.ToString & ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature,maskflag)) as b where not exists (select * from ZFP_Temperature where ZFP_Temperature.PersonCardID=b.PersonCardID and  ZFP_Temperature.TimeInout=b.TimeInout and  ZFP_Temperature.MachID=b.MachID ) order by b.ID_TimeInout"

                Using ConNect As New SqlClient.SqlConnection(MemDB.C_ConStr)
                    ConNect.Open()

                    Dim sCmd As New SqlClient.SqlCommand(cmdTxt, ConNect)
                    sCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Success = False
                Main.WriteError_To_Listbox("rtlog:SQL:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & cmdTxt)
            End Try
        End If
' Both the header failure and the normal path end here; the result is False if the header split or
' either insert failed.
label1:
        Return Success
    End Function

    Public Sub attlogprocess(ByVal sBuffer As String)
        ' Resetting the shared counter here lets the 500-line limit apply to each batch.
        iLoop = 0
        Try
            ' Splitting only on LF leaves a trailing CR on each line, which is why saveattlog cuts
            ' the last field at vbCr.
            Dim arr As String() = sBuffer.Split(vbLf)
            For Each line As String In arr
                iLoop += 1

                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Time Log Loop Error ")
                    Dim logfile As String = Application.StartupPath & "\ErrorFile\" & Format(DateAndTime.Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorTimeLogOverLoop" & SN & ".txt"
                    IO.File.AppendAllText(logfile, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If

                ' Blank lines, including the empty piece after a final LF, are skipped but still
                ' counted.
                If line.Trim = "" Then Continue For

                ' saveattlog logs its own errors and then throws, which ends this loop and reaches
                ' the catch below.
                saveattlog(line)
            Next
        Catch ex As Exception
            ' The exception text is put in front of temp, so a later failure in the same call
            ' would dump this message again with the buffer.
            Dim logfile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorattlogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            IO.File.AppendAllText(logfile, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub
    ''' <summary>
    ''' These fields hold one tab-separated line: UsInid is the first field, each stillusinN is the
    ''' text after the Nth tab, and each usinnumN is the field at index N. Because they are fields,
    ''' a branch that doesn't set one leaves the value from an earlier line in place.
    ''' </summary>
    Dim UsInid As String
    Dim stillusin1 As String
    Dim usinnum1 As String
    Dim stillusin2 As String
    Dim usinnum2 As String
    Dim stillusin3 As String
    Dim usinnum3 As String
    Dim stillusin4 As String
    Dim usinnum4 As String
    Dim stillusin5 As String
    Dim usinnum5 As String
    Dim stillusin6 As String
    Dim usinnum6 As String
    Dim stillusin7 As String
    Dim usinnum7 As String
    Dim stillusin8 As String
    Dim usinnum8 As String
    Dim stillusin9 As String
    Dim usinnum9 As String
    Dim stillusin10 As String
    Dim usinnum10 As String
    ''' <summary>
    ''' Keys already queued for ZFP_TimeInOut, in the form pin-time. Nothing shown clears it, so it
    ''' grows for the life of the instance.
    ''' </summary>
    Dim checkList As New List(Of String)
    ''' <summary>
    ''' Same idea for ZFP_Temperature rows, keyed on the time with full seconds.
    ''' </summary>
    Dim checkListTemp As New List(Of String)
    Dim EnBioid As String
    Dim stillBio1 As String
    ''' <summary>
    ''' Parses one key=value line of a device transaction and, if it passes the filters, adds one
    ''' VALUES row to sb and/or sbTemp. For example, an 8-field line "transaction cardno=0, pin=7,
    ''' verified=1, doorid=1, eventtype=0, inoutstate=0, time_second=90061, index=5" (tab-separated)
    ''' gives pin 7 at 2000-01-02 01:01:01.
    ''' </summary>
    Public Sub saveattlog(ByVal attlog As String)
        Try
            Dim pin As String
            Dim cardno As String
            Dim doorid As String
            Dim eventtype As String
            Dim time_second As String
            Dim inoutstate As String
            Dim index As String
            Dim verified As String
            Dim maskflag As String
            Dim temper As String
            Dim convtemper As String
            ' The number of tab-separated fields picks both how far to walk the line and, further
            ' down, which field layout to assume.
            If attlog.Split(vbTab).Length = 8 Then
                ' Cleared so the later read of usinnum8 in the 8-field layout fails inside its Try
                ' and leaves maskflag and temperature blank, instead of using values from an
                ' earlier line.
                usinnum8 = Nothing
                usinnum9 = Nothing
                Try
                    ' Each step takes the text up to the next tab as a field and keeps the rest as
                    ' the next stillusin value, walking the line one field at a time.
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
                    ' The last field has no tab after it, so it is cut at the CR left over from
                    ' the LF split.
                    usinnum7 = stillusin7.Split(vbCr)(0)
                Catch ex As Exception
                    ' On a parse failure the last field takes whatever remainder was reached, and
                    ' the mapping below still runs.
                    usinnum7 = stillusin7
                End Try
            ElseIf attlog.Split(vbTab).Length = 9 Then
                ' Nine fields: the walk goes one field further and ends at usinnum8.
                Try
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
                    usinnum8 = stillusin8.Split(vbCr)(0)
                Catch ex As Exception
                    usinnum8 = stillusin8
                End Try
            ElseIf attlog.Split(vbTab).Length = 10 Then
                ' Ten fields end at usinnum9.
                Try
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
                Catch ex As Exception
                    usinnum8 = stillusin8
                End Try
            ElseIf attlog.Split(vbTab).Length = 11 Then
                ' Eleven fields end at usinnum10.
                Try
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
                    usinnum10 = stillusin10.Split(vbCr)(0)
                Catch ex As Exception
                    usinnum10 = stillusin10
                End Try
            Else
                ' Any other field count is walked as if it had ten fields. Missing tabs make
                ' Substring throw, and the catch keeps going with partial data.
                Try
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
                Catch ex As Exception
                    usinnum9 = stillusin9
                End Try
            End If

            ' Locals start empty so any value the layout doesn't supply goes into the row as an
            ' empty string.
            pin = ""
            cardno = ""
            doorid = ""
            eventtype = ""
            time_second = ""
            inoutstate = ""
            verified = ""
            index = ""
            temper = ""
            maskflag = ""
            convtemper = ""
            ' Eleven-field layout starts with the index: index, cardno, pin, verified, doorid,
            ' eventtype, inoutstate, time_second, maskflag, temperature, convtemperature. Each
            ' Replace removes the key prefix and any single quote, so a value can't end the quoted
            ' SQL literal it is put into later.
            If attlog.Split(vbTab).Length = 11 Then
                index = UsInid.Replace("transaction index=", "").Replace("'", "")
                cardno = usinnum1.Replace("cardno=", "").Replace("'", "")
                pin = usinnum2.Replace("pin=", "").Replace("'", "")
                verified = usinnum3.Replace("verified=", "").Replace("'", "")
                doorid = usinnum4.Replace("doorid=", "").Replace("'", "")
                eventtype = usinnum5.Replace("eventtype=", "").Replace("'", "")
                inoutstate = usinnum6.Replace("inoutstate=", "").Replace("'", "")
                time_second = usinnum7.Replace("time_second=", "").Replace("'", "")
                ' If any optional field is Nothing, all three optional values are reset together.
                Try
                    maskflag = usinnum8.Replace("maskflag=", "").Replace("'", "")
                    temper = usinnum9.Replace("temperature=", "").Replace("'", "")
                    convtemper = usinnum10.Replace("convtemperature=", "").Replace("'", "")
                Catch ex As Exception
                    maskflag = ""
                    temper = ""
                    convtemper = ""
                End Try

            ElseIf attlog.Split(vbTab).Length = 10 Then
                ' A first field such as "transaction cardno=..." has "cardno" at a positive index,
                ' which selects the layout that starts with cardno and has index at position 7,
                ' followed by maskflag and temperature.
                If UsInid.IndexOf("cardno") > 0 Then
                    cardno = UsInid.Replace("transaction cardno=", "").Replace("'", "")
                    pin = usinnum1.Replace("pin=", "").Replace("'", "")
                    verified = usinnum2.Replace("verified=", "").Replace("'", "")
                    doorid = usinnum3.Replace("doorid=", "").Replace("'", "")
                    eventtype = usinnum4.Replace("eventtype=", "").Replace("'", "")
                    inoutstate = usinnum5.Replace("inoutstate=", "").Replace("'", "")
                    time_second = usinnum6.Replace("time_second=", "").Replace("'", "")
                    index = usinnum7.Replace("index=", "").Replace("'", "")

                    Try
                        maskflag = usinnum8.Replace("maskflag=", "").Replace("'", "")
                        temper = usinnum9.Replace("temperature=", "").Replace("'", "")
                    Catch ex As Exception
                        maskflag = ""
                        temper = ""
                    End Try
                Else
                    ' Ten fields starting with the index end with maskflag and convtemperature,
                    ' and no temperature, so this line is never queued for ZFP_Temperature.
                    index = UsInid.Replace("transaction index=", "").Replace("'", "")
                    cardno = usinnum1.Replace("cardno=", "").Replace("'", "")
                    pin = usinnum2.Replace("pin=", "").Replace("'", "")
                    verified = usinnum3.Replace("verified=", "").Replace("'", "")
                    doorid = usinnum4.Replace("doorid=", "").Replace("'", "")
                    eventtype = usinnum5.Replace("eventtype=", "").Replace("'", "")
                    inoutstate = usinnum6.Replace("inoutstate=", "").Replace("'", "")
                    time_second = usinnum7.Replace("time_second=", "").Replace("'", "")

                    Try
                        maskflag = usinnum8.Replace("maskflag=", "").Replace("'", "")
                    Catch ex As Exception
                        maskflag = ""
                    End Try
                    Try
                        convtemper = usinnum9.Replace("convtemperature=", "").Replace("'", "")
                    Catch ex As Exception
                        convtemper = ""
                    End Try
                End If

            ElseIf attlog.Split(vbTab).Length = 9 Then
                ' Nine fields use the index-first layout, and the only optional field is
                ' convtemperature at position 8.
                index = UsInid.Replace("transaction index=", "").Replace("'", "")
                cardno = usinnum1.Replace("cardno=", "").Replace("'", "")
                pin = usinnum2.Replace("pin=", "").Replace("'", "")
                verified = usinnum3.Replace("verified=", "").Replace("'", "")
                doorid = usinnum4.Replace("doorid=", "").Replace("'", "")
                eventtype = usinnum5.Replace("eventtype=", "").Replace("'", "")
                inoutstate = usinnum6.Replace("inoutstate=", "").Replace("'", "")
                time_second = usinnum7.Replace("time_second=", "").Replace("'", "")

                Try
                    convtemper = usinnum8.Replace("convtemperature=", "").Replace("'", "")
                Catch ex As Exception
                    convtemper = ""
                End Try
            Else
                ' Eight fields, and any count the branches above don't handle, use the
                ' cardno-first layout with index at position 7.
                cardno = UsInid.Replace("transaction cardno=", "").Replace("'", "")
                pin = usinnum1.Replace("pin=", "").Replace("'", "")
                verified = usinnum2.Replace("verified=", "").Replace("'", "")
                doorid = usinnum3.Replace("doorid=", "").Replace("'", "")
                eventtype = usinnum4.Replace("eventtype=", "").Replace("'", "")
                inoutstate = usinnum5.Replace("inoutstate=", "").Replace("'", "")
                time_second = usinnum6.Replace("time_second=", "").Replace("'", "")
                index = usinnum7.Replace("index=", "").Replace("'", "")

                ' With exactly 8 fields usinnum8 and usinnum9 are Nothing, so this throws and both
                ' values stay blank.
                Try
                    maskflag = usinnum8.Replace("maskflag=", "").Replace("'", "")
                    temper = usinnum9.Replace("temperature=", "").Replace("'", "")
                Catch ex As Exception
                    maskflag = ""
                    temper = ""
                End Try
            End If
            ' Val gives 0 for an empty or non-numeric pin, so only lines with a positive numeric
            ' pin go to ZFP_TimeInOut.
            If Val(pin) > 0 Then
                ' A non-numeric time_second throws here, which ends the whole batch through the
                ' outer catch.
                Dim dtTemp = convertTimeStamp(time_second)
                Dim checkstr As String
                Dim TimeinTemper As String = ""
                ' Setups of type HUMAN or Prodigy always keep full seconds and skip the UseSecound
                ' setting.
                Select Case MemDB.Ck_Case
                    Case Type_Case.HUMAN, Type_Case.Prodigy
                        checkstr = pin & "-" & dtTemp.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        TimeinTemper = dtTemp.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        GoTo SkipChkSec
                End Select
                If MemDB.UseSecound = True Then
                    checkstr = pin & "-" & dtTemp.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    TimeinTemper = dtTemp.ToString("yyyy-MM-dd HH:mm:ss", cien)
                Else
                    ' With seconds set to 00, the key for pin 7 at 08:15:42 is "7-...08:15:00", so
                    ' a second punch by the same pin in that minute is dropped as a duplicate.
                    checkstr = pin & "-" & dtTemp.ToString("yyyy-MM-dd HH:mm:00", cien)
                    TimeinTemper = dtTemp.ToString("yyyy-MM-dd HH:mm:00", cien)
                End If

SkipChkSec:

                ' The key is added before the row so that a repeated line in the same batch, or
                ' from a later batch, is skipped.
                If checkList.Contains(checkstr) = False Then
                    checkList.Add(checkstr)
                    ' The first row has no leading comma, so the VALUES list stays valid SQL when
                    ' it is joined.
                    If sb.Length = 0 Then
                        ' Column order matches the em alias: PersonCardID, MachID, TimeInout,
                        ' ID_TimeInout, InOutMode, VerifyMode, WorkCode (always '0'), Temperature,
                        ' maskflag.
                        sb.AppendLine("(" & Val(pin) & "," & MachID & ",'" & TimeinTemper & "'," & CountAtLog & ",'" & inoutstate & "'," & Val(verified) & ",'" & 0 & "','" & temper & "','" & maskflag & "')")
                    Else
                        sb.AppendLine(",(" & Val(pin) & "," & MachID & ",'" & TimeinTemper & "'," & CountAtLog & ",'" & inoutstate & "'," & Val(verified) & ",'" & 0 & "','" & temper & "','" & maskflag & "')")
                    End If
                End If
                ' Goes up even when the row was a duplicate, so ID_TimeInout values follow line
                ' order but can have gaps.
                CountAtLog += 1
            End If

            ' The temperature path doesn't check pin, so an empty pin gives PersonCardID 0 here.
            If MemDB.chkUnRegisPerson = True Then
                If temper.Trim <> "" Then
                    Dim dtTemp = convertTimeStamp(time_second)
                    Dim checkstr As String
                    Dim TimeinTemper As String = ""
                    ' This key always keeps seconds, whatever UseSecound says.
                    checkstr = pin & "-" & dtTemp.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    TimeinTemper = dtTemp.ToString("yyyy-MM-dd HH:mm:ss", cien)
                    If checkListTemp.Contains(checkstr) = False Then
                        checkListTemp.Add(checkstr)
                        If sbTemp.Length = 0 Then
                            sbTemp.AppendLine("(" & Val(pin) & "," & MachID & ",'" & TimeinTemper & "'," & CountAtLogTeamp & ",'" & inoutstate & "'," & Val(verified) & ",'" & 0 & "','" & temper & "','" & maskflag & "')")
                        Else
                            sbTemp.AppendLine(",(" & Val(pin) & "," & MachID & ",'" & TimeinTemper & "'," & CountAtLogTeamp & ",'" & inoutstate & "'," & Val(verified) & ",'" & 0 & "','" & temper & "','" & maskflag & "')")
                        End If
                    End If
                    ' Separate sequence for the temperature rows, increased only when a
                    ' temperature value is present.
                    CountAtLogTeamp += 1
                End If
            End If

        Catch ex As Exception
            ' On any parse or format failure the line is written to the listbox and a file
            ' together with the whole buffer, the loop count and the line length.
            Main.WriteError_To_Listbox(SN & "-->transaction:Savelog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim logfile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & SN & ".txt"
            IO.File.AppendAllText(logfile, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & attlog & vbCrLf & attlog.Length, System.Text.Encoding.UTF8)
            ' Rethrowing stops attlogprocess from reading further lines after the first bad one.
            Throw New Exception("exit loop")
        End Try
    End Sub
    ''' <summary>
    ''' Reads a count of seconds as a date from 2000-01-01, taking every month as 31 days (2678400
    ''' s) and every year as 12 such months (32140800 s). Example: 90061 gives sec 1, min 1, hour 1,
    ''' day 2, month 1, year 2000, which is 2000-01-02 01:01:01. The String t is converted to Double
    ''' for the arithmetic, so a non-numeric value throws.
    ''' </summary>
    Function convertTimeStamp(ByVal t As String) As DateTime
        Dim UniversaTime As DateTime
        Dim sec As Integer
        Dim min As Integer
        Dim hour As Integer
        Dim day As Integer
        Dim month As Integer
        Dim year As Integer
        sec = Int(t Mod 60)
        min = Int((t / 60) Mod 60)
        hour = Int((t / 3600) Mod 24)
        ' With 31-day months, a day value of 29 to 31 in a short month makes the DateTime
        ' constructor throw.
        day = Int(((t / 86400) Mod 31) + 1)
        month = Int(((t / 2678400) Mod 12) + 1)
        year = Int((t / 32140800) + 2000)
        UniversaTime = New DateTime(year, month, day, hour, min, sec)
        Return UniversaTime
    End Function
    ''' <summary>
    ''' Removes the header the same way attlog_Process does, then saves the transaction count from
    ''' the body; the result is False only when the header split fails.
    ''' </summary>
    Public Function CountTransaction(ByVal sBuffer As String) As Boolean
        Dim Success As Boolean = True
        temp = sBuffer
        Dim ix As Integer
        Dim tempLog As String
        Try
            ix = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            tempLog = sBuffer.Substring(ix + 4)
        Catch ex As Exception
            Success = False
            Main.WriteError_To_Listbox("attlog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            GoTo label1
        End Try

        ' Errors in Countprocess are handled there and don't change the returned value.
        Countprocess(tempLog)

label1:
        Return Success
    End Function
    ''' <summary>
    ''' Same line loop and 500-line limit as attlogprocess, but each line is sent to saveCount.
    ''' </summary>
    Public Sub Countprocess(ByVal sBuffer As String)
        iLoop = 0
        Try
            Dim arr As String() = sBuffer.Split(vbLf)
            For Each line As String In arr
                iLoop += 1

                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Time Log Loop Error ")
                    Dim logfile As String = Application.StartupPath & "\ErrorFile\" & Format(DateAndTime.Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorTimeLogOverLoop" & SN & ".txt"
                    IO.File.AppendAllText(logfile, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If

                If line.Trim = "" Then Continue For

                ' Every non-blank line runs its own UPDATE, so the last line of the batch sets the
                ' stored value.
                saveCount(line)
            Next
        Catch ex As Exception
            Dim logfile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorattlogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            IO.File.AppendAllText(logfile, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the count from one "transaction=N" line into ZFM_Machine.TransactionCount for this
    ''' MachID. Any error, including a non-numeric value or a database failure, is dropped without a
    ''' message.
    ''' </summary>
    Sub saveCount(ByVal Biolog As String)
        Try
            Dim CountTransaction As Integer
            ' Assigning the stripped text to an Integer converts it implicitly, so text that isn't
            ' a number throws here.
            CountTransaction = Biolog.Replace("transaction=", "").Replace("'", "")
            Dim sql = "update ZFM_Machine set TransactionCount=" & Val(CountTransaction) & " where MachID = " & MachID & " "

            Dim ConNect As New SqlClient.SqlConnection(MemDB.C_ConStr)
            ConNect.Open()

            Dim sCmd As New SqlClient.SqlCommand(sql, ConNect)
            sCmd.ExecuteNonQuery()
            ConNect.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class
