' Plain data holders for attendance processing: a time record for one shift day, the current
' shift, and a break out/in pair, plus the Defaulter codes. A Date field cannot be Nothing, so the
' paired Is...Set flags record whether a time was actually assigned.
Imports TimeManager.AttendanceProcess
Namespace Global.TimeManager
Friend Structure PE2RETimeRecord

#Region " Declarations "

    Dim Shift_id As ULong
    Dim InTime As Date
    Dim IsInTimeSet As Boolean
    Dim OutTime As Date
    Dim IsOutTimeSet As Boolean
    Dim EarlyTime As Integer
    Dim LateTime As Integer
    Dim OverTime As Integer
    Dim Defaulter As Integer
    Dim RecDate As DateTime
    Dim Approved As Integer

#End Region

End Structure

Friend Structure PE2RECurrentShift

#Region " Declarations "

    Dim id As ULong
    Dim InTime As Date
    Dim OutTime As Date
    Dim PlusDay As Integer
    Dim IsProcessed As Boolean

#End Region

End Structure

Friend Structure BreakTime

#Region " Declarations "

    Dim id As Integer
    Dim BreakOut As Date
    Dim isBreakOutSet As Boolean
    Dim isBreakInSet As Boolean
    Dim BreakIn As Date
    ''' <summary>
    ''' This field is a String, not the Defaulter enum below.
    ''' </summary>
    Dim Defaulter As String

#End Region

End Structure

''' <summary>
''' NORMAL is 0, so an unassigned Defaulter variable reads as NORMAL.
''' </summary>
Public Enum Defaulter
    NoInTime = 1
    NoOutTime = 2
    Absent = 3
    OnLeave = 4
    PresentWithoutShift = 5
    PresentWhenOnLeave = 6
    BreakDefault = 7
    InTimeDefault = 8
    OutTimeDefault = 9
    NORMAL = 0
    OverTime = 10
    WorkOff = 11
    AbsentHoliday = 12
    PresentOnHoliday = 13
    PresentOnWorkOff = 14
End Enum
End Namespace
