' Holds the program-wide connection settings that ModulBut.LoadRegisty fills. It also has helpers
' that read a machine's device type from the ZFM_Machine table and build tab-separated "DATA ..."
' command lines for that type. Every builder that takes a device type branches on "att" or "acc"
' and returns an empty string for any other type, so the caller then has nothing to send. Several
' builders pass the person id through Val, which drops leading zeros and turns non-numeric text
' into 0. Date fields are converted from day/month/year text by ConvertDateFromString.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32
Module ModulClass
    Public TSVName As String
    Public TDBName As String
    Public TUID As String
    Public TPW As String
    Public TIP As String
    Public Auten As String
    Public cmdsqlStr As String
    ''' <summary>
    ''' Database type code. LoadRegisty overwrites it from the registry, falling back to 2 when that
    ''' read fails.
    ''' </summary>
    Public adoConn As Byte = 1
    Public CkDigi As String = "#.00"
    Public ds_MENU As New DataSet
    Public cExecute As connExecute
    Public sqlStr As String
    Public Com_name As String = System.Environment.MachineName
    Public Lang As String
    Public Ck_HasKey As String
    Private TmpFormat As String
    Public Ck_HasP As String = ""
    Public xConMicrosoftDataBase As String
    Public xConRegisty As String
    ''' <summary>
    ''' Fixed en-US culture object, independent of the machine's regional settings.
    ''' </summary>
    Public cien As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")

    Public ckMiniteSetTime As Integer = 0
    Public Fname As String = ""
    Public Lname As String = ""

    ''' <summary>
    ''' Reads the ZFM_Machine row for the given machine id and hands its fields back through the
    ''' ByRef parameters. Machid goes through Val, so non-numeric text queries id 0. If several rows
    ''' match, the last one read wins. If none match, the ByRef arguments keep the caller's values.
    ''' </summary>
    Public Function GetDeviceTypeNew(ConStr As String, Machid As String, ByRef devicetype As String, ByRef FPVersion As String, ByRef isNotFaceRegconize As Boolean, ByRef inbio As Boolean) As String
        Dim rd As System.Data.IDataReader
        Dim cnExecuteTiger As connExecute
        Try
            cnExecuteTiger = New connExecute(ConStr)
            cnExecuteTiger.Open()
            rd = cnExecuteTiger.ExecuteReader("select DeviceType,FPVersion,isNotFaceRegconize,inbio from ZFM_Machine with(nolock) where machid = " & Val(Machid & "") & " ", Nothing, CommandBehavior.Default)
            While rd.Read
                devicetype = rd("DeviceType") & ""
                FPVersion = rd("FPVersion") & ""
                ' The two flag columns are converted together. If either conversion fails, for
                ' example on a NULL value, both fall back to False.
                Try
                    isNotFaceRegconize = rd("isNotFaceRegconize")
                    inbio = rd("inbio")
                Catch ex As Exception
                    isNotFaceRegconize = False
                    inbio = False
                End Try
            End While
            rd.Close()
            cnExecuteTiger.Close()
        Catch ex As Exception
            If cnExecuteTiger IsNot Nothing Then cnExecuteTiger.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a user update line whose keyword and field names depend on the device type. Fields
    ''' are separated by tabs, and the person id is used as given, without Val.
    ''' </summary>
    Public Function SendUserInfo(deviceType As String, inbio As Boolean, personcardid As String, Cardno As String, name As String, pri As String, pass As String, d1 As String, d2 As String, isNotFaceRegconize As Boolean) As String
        Dim ReStr As String = ""
        Select Case deviceType
            Case "att"
                ReStr = "DATA UPDATE USERINFO PIN=" & personcardid & vbTab &
                    "Name=" & name & vbTab &
                    "Pri=" & pri & vbTab &
                    "Passwd=" & pass & vbTab
                ' When isNotFaceRegconize is set, att devices also get group 1 and a fixed
                ' time-zone field after the card. Otherwise the line ends with the card number.
                If isNotFaceRegconize Then
                    ReStr = ReStr & "Card=" & Cardno & vbTab &
                   "Grp=1" & vbTab &
                   "TZ=0001000000000000"
                Else
                    ReStr = ReStr & "Card=" & Cardno
                End If
            Case "acc"
                If inbio Then
                    ' For inbio devices, privilege 14 maps to SuperAuthorize 15 and every other
                    ' value maps to 0. pri is compared as a number, so on this path it must hold
                    ' numeric text or the comparison throws.
                    If pri = 14 Then
                        pri = 15
                    Else
                        pri = 0
                    End If
                    ReStr = "DATA UPDATE user CardNo=" & Cardno & vbTab &
                    "Pin=" & personcardid & vbTab &
                    "Password=" & pass & vbTab &
                    "Group=1" & vbTab
                    ' Start and end dates are converted from day/month/year text to yyyyMMdd. A
                    ' date that cannot be parsed becomes "0".
                    ReStr = ReStr & "StartTime=" & ConvertDateFromString(d1) & vbTab &
                "EndTime=" & ConvertDateFromString(d2) & vbTab &
                                    "Name=" & name & vbTab &
                    "SuperAuthorize=" & pri & vbTab &
                                             "Disable=0"

                Else
                    ' Non-inbio acc devices get the raw pri as Privilege and no Disable field.
                    ReStr = "DATA UPDATE user CardNo=" & Cardno & vbTab &
                    "Pin=" & personcardid & vbTab &
                    "Password=" & pass & vbTab &
                    "Group=1" & vbTab
                    ReStr = ReStr & "StartTime=" & ConvertDateFromString(d1) & vbTab &
                "EndTime=" & ConvertDateFromString(d2) & vbTab &
                   "Name=" & name & vbTab &
                    "Privilege=" & pri
                End If

        End Select
        Return ReStr
    End Function
    Public Function DelUserInfo(deviceType As String, personcardid As String) As String
        Dim ReStr As String = ""
        Select Case deviceType
            Case "att"
                ' att and acc use different delete keywords and casing for the same person id.
                ReStr = "DATA DEL_USER PIN=" & Val(personcardid & "")
            Case "acc"
                ReStr = "DATA DELETE user Pin=" & Val(personcardid & "")
        End Select
        Return ReStr
    End Function

    ''' <summary>
    ''' Without FID, every fingerprint template for the person is deleted; with FID, only that
    ''' finger. The att form puts a tab before FID, while the acc form puts a space before FingerID.
    ''' </summary>
    Public Function DelTemplatev10(deviceType As String, personcardid As String, Optional FID As String = "") As String
        Dim ReStr As String = ""
        Select Case deviceType
            Case "att"


                If FID = "" Then
                    ReStr = "DATA DELETE FINGERTMP PIN=" & Val(personcardid & "")
                Else
                    ReStr = "DATA DELETE FINGERTMP PIN=" & Val(personcardid & "") & vbTab &
                                    "FID=" & FID
                End If

            Case "acc"

                If FID = "" Then
                    ReStr = "DATA DELETE templatev10 Pin=" & Val(personcardid & "")
                Else
                    ReStr = "DATA DELETE templatev10 Pin=" & Val(personcardid & "") & " FingerID=" & FID
                End If
        End Select
        Return ReStr
    End Function
    Public Function ConvertDateFromString(dd As String) As String
        Try
            ' Splits on "/" as day, month and year, then formats the built Date as yyyyMMdd.
            ' Missing parts or an invalid date are caught, and the function returns "0".
            Dim ad() As String = dd.Trim.Split("/")
            Return ConvertDateFromString(ad(2), ad(1), ad(0)).ToString("yyyyMMdd")
        Catch ex As Exception
            Return 0
        End Try

    End Function
    Public Function ConvertDateFromString(yyyy As String, MM As String, dd As String) As Date
        ' Years above 2400 are reduced by 543 before the Date is built, so a year part of 2566
        ' becomes 2023. The text parts are converted implicitly, so non-numeric parts throw.
        If yyyy > 2400 Then
            yyyy = yyyy - 543
        End If
        Return New Date(yyyy, MM, dd)
    End Function

    Public Function SendUserExtuser(deviceType As String, personcardid As String, FunSwitch As String, FirstName As String, LastName As String) As String
        Dim ReStr = ""
        Select Case deviceType
            Case "att"
                ReStr = ""
            Case "acc"
                ' Only acc devices get an extuser line. att returns an empty string, like unknown
                ' types.
                ReStr = "DATA UPDATE extuser Pin=" & personcardid & vbTab &
                "FunSwitch=" & FunSwitch & vbTab &
                "FirstName=" & FirstName & vbTab &
                "LastName=" & LastName
        End Select

        Return ReStr

    End Function
    ''' <summary>
    ''' Type 1 with major version 10 is sent in the dedicated fingerprint-template form, FINGERTMP
    ''' for att or templatev10 for acc, with Valid forced to 1. Any other combination uses the
    ''' generic biodata form carrying every field. The att Size field is the character length of
    ''' Tmp.
    ''' </summary>
    Public Function SendBioData(deviceType As String, personcardid As String, No As String, Index As String, Valid As String, Duress As String, Type As String, MajorVer As String, MinorVer As String, Format As String, Tmp As String, isNotFaceRegconize As Boolean) As String

        Dim ReStr = ""
        Select Case deviceType
            Case "att"
                If Type = "1" And MajorVer = "10" Then
                    ReStr = "DATA UPDATE FINGERTMP PIN=" & Val(personcardid & "") & vbTab &
                    "FID=" & Val(No & "") & vbTab &
                    "Size=" & Len(Tmp) & vbTab &
                    "Valid=1" & vbTab &
                    "TMP=" & Tmp
                Else
                ReStr = "DATA UPDATE BIODATA Pin=" & Val(personcardid & "") & vbTab &
                "No=" & Val(No & "") & vbTab &
                "Index=" & Index & vbTab &
                "Valid=" & Valid & vbTab &
                "Duress=" & Duress & vbTab &
                 "Type=" & Type & vbTab &
                 "MajorVer=" & MajorVer & vbTab &
                 "MinorVer=" & MinorVer & vbTab &
                "Format=" & Format & vbTab &
                "Tmp=" & Tmp
                End If
            Case "acc"
                ' Type is compared with the number 1 here, so on acc devices Type must be numeric
                ' text. The att branch compares it as a string.
                If Type = 1 And MajorVer = "10" Then
                    ReStr = "DATA UPDATE templatev10 Pin=" & Val(personcardid & "") & vbTab &
                    "FingerID=" & Val(No & "") & vbTab &
                    "Valid=1" & vbTab &
                    "Template=" & Tmp
                Else
                    ReStr = "DATA UPDATE biodata Pin=" & Val(personcardid & "") & vbTab &
           "No=" & Val(No & "") & vbTab &
           "Type=" & Type & vbTab &
           "Index=" & Index & vbTab &
           "Valid=" & Valid & vbTab &
           "Duress=" & Duress & vbTab &
           "MajorVer=" & MajorVer & vbTab &
           "MinorVer=" & MinorVer & vbTab &
           "Format=" & Format & vbTab &
           "Tmp=" & Tmp
                End If


        End Select

        Return ReStr
    End Function

    ''' <summary>
    ''' Always builds the generic biodata line, whatever Type and version are. att and acc differ
    ''' only in the keyword case and where Type appears in the field order.
    ''' </summary>
    Public Function SendBioAlg10(deviceType As String, personcardid As String, No As String, Index As String, Valid As String, Duress As String, Type As String, MajorVer As String, MinorVer As String, Format As String, Tmp As String) As String

        Dim ReStr = ""
        Select Case deviceType
            Case "att"

                ReStr = "DATA UPDATE BIODATA Pin=" & Val(personcardid & "") & vbTab &
                "No=" & Val(No & "") & vbTab &
                "Index=" & Index & vbTab &
                "Valid=" & Valid & vbTab &
                "Duress=" & Duress & vbTab &
                 "Type=" & Type & vbTab &
                 "MajorVer=" & MajorVer & vbTab &
                 "MinorVer=" & MinorVer & vbTab &
                "Format=" & Format & vbTab &
                "Tmp=" & Tmp

            Case "acc"

                ReStr = "DATA UPDATE biodata Pin=" & Val(personcardid & "") & vbTab &
           "No=" & Val(No & "") & vbTab &
           "Type=" & Type & vbTab &
           "Index=" & Index & vbTab &
           "Valid=" & Valid & vbTab &
           "Duress=" & Duress & vbTab &
           "MajorVer=" & MajorVer & vbTab &
           "MinorVer=" & MinorVer & vbTab &
           "Format=" & Format & vbTab &
           "Tmp=" & Tmp

        End Select

        Return ReStr
    End Function

    ''' <summary>
    ''' Returns a bare key=value request carrying the numeric id, with no device-type branch.
    ''' SendUserPic2 below follows the same pattern.
    ''' </summary>
    Public Function SendBioPhoto2(personcardid As String) As String

        Dim ReStr = "sendbiophoto=" & Val(personcardid & "")

        Return ReStr
    End Function

    Public Function SendUserPic2(personcardid As String) As String

        Dim ReStr = "senduserpic=" & Val(personcardid & "")

        Return ReStr
    End Function

    ''' <summary>
    ''' Only acc devices get an authorization line. att and other types return an empty string. The
    ''' id is used as given.
    ''' </summary>
    Public Function SendUserauthorize(deviceType As String, personcardid As String, AuthorizeTimezoneId As Integer, AuthorizeDoorId As Integer) As String

        Dim ReStr = ""
        Select Case deviceType
            Case "att"

            Case "acc"
                ReStr = "DATA UPDATE userauthorize Pin=" & personcardid & vbTab &
                                "AuthorizeTimezoneId=" & AuthorizeTimezoneId & vbTab &
                                "AuthorizeDoorId=" & AuthorizeDoorId
            Case Else

        End Select

        Return ReStr
    End Function

    ''' <summary>
    ''' Maps a comma list of door numbers to a bitmask in which door n sets bit n-1. For example,
    ''' "1,3" gives 1 + 4 = 5 and "1,2,3,4" gives 15. The match is on exact text, so spaces, another
    ''' order such as "3,1", an empty string or an unknown door all fall back to 1.
    ''' </summary>
    Public Function FindAuthorizeDoorId(door As String) As Integer
        Dim ret As Integer = 1
        If door = "1" Then
            ret = 1
        End If

        If door = "2" Then
            ret = 2
        End If

        If door = "1,2" Then
            ret = 3
        End If

        If door = "3" Then
            ret = 4
        End If

        If door = "1,3" Then
            ret = 5
        End If

        If door = "2,3" Then
            ret = 6
        End If

        If door = "1,2,3" Then
            ret = 7
        End If

        If door = "4" Then
            ret = 8
        End If

        If door = "1,4" Then
            ret = 9
        End If

        If door = "2,4" Then
            ret = 10
        End If

        If door = "1,2,4" Then
            ret = 11
        End If

        If door = "3,4" Then
            ret = 12
        End If

        If door = "1,3,4" Then
            ret = 13
        End If

        If door = "2,3,4" Then
            ret = 14
        End If

        If door = "1,2,3,4" Then
            ret = 15
        End If


        Return ret
    End Function

    ''' <summary>
    ''' Builds the acc delete line covering every authorization of the given id, taking the id text
    ''' as is.
    ''' </summary>
    Public Function Deluserauthorize(p As String) As String
        Return "DATA DELETE userauthorize Pin=" & p
    End Function

    ''' <summary>
    ''' Overload without a device type that always builds the acc-style update line. The id is not
    ''' passed through Val.
    ''' </summary>
    Public Function SendUserauthorize(p As String, AuthorizeTimezoneId As Integer, AuthorizeDoorId As Integer) As String
        Return "DATA UPDATE userauthorize Pin=" & p & vbTab &
            "AuthorizeTimezoneId=" & AuthorizeTimezoneId & vbTab &
            "AuthorizeDoorId=" & AuthorizeDoorId
    End Function
End Module
