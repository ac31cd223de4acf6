Public Class Line_PersonPlus
    ''' <summary>
    ''' Date.Now is evaluated as each instance is constructed, so LastTime starts at the object's
    ''' creation time until assigned.
    ''' </summary>
    Public LastTime As Date = Date.Now
    Public UID As String = ""
    Public Name_Surname As String = ""
    Public UIDGroup As String = ""
    Public DatabaseName As String = ""
    Public DepartmentName As String = ""

    ''' <summary>
    ''' Each instance gets its own dictionary; it uses the default case-sensitive string key
    ''' comparison, and Add throws on a duplicate key.
    ''' </summary>
    Public TimeTable As New Dictionary(Of String, TimeRow)
End Class
Public Class Line_MachinePlus
    Public LastTime As Date = Date.Now
    Public UID As String = ""
    Public UIDGroup As String = ""
    Public MachName As String = ""
    Public DatabaseName As String = ""
    Public DepartmentName As String = ""

    Public TimeTable As New Dictionary(Of String, TimeRow)
    Public LastTime_Clr As Date = Date.Now
End Class
Public Class TimeRow
    ''' <summary>
    ''' Unlike the string fields elsewhere, Temp and PersonCode have no initializer and stay Nothing
    ''' until assigned.
    ''' </summary>
    Public Temp As String
    Public PersonCode As String
End Class

Public Class Line_Person
    Public Name_Surname As String = ""
    Public Cm1Name As String = ""
    Public Cm2Name As String = ""
    Public PositionName As String = ""
End Class
Public Class NamePerson
    Public Name_Surname As String = ""
    Public PersonCode As String = ""
End Class
