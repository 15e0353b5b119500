Namespace Global.TimeManager
    ''' <summary>Attendance register status ids, as the database stores them.</summary>
    Public Enum enumAttendaceStatusCodes
        Present = 1
        Absent = 2
        OnWorkOff = 3
        OnHoliday = 4
        OnLeave = 5
        PresentOnHoliday = 6
    End Enum

    Public Enum AttendanceStatus
        Present = 1
        Absent = 2
        OnWorkOff = 3
        OnHoliday = 4
        OnLeave = 5
        PresentHoliday = 6
    End Enum

    Public Enum AttnStatus
        Present = 1
        Absent = 2
    End Enum

    Public Enum TimeManagerStatus
        TimeManagerProcessed = 1
    End Enum

    ''' <summary>Change status given to a register's existing time records before they are stored again.</summary>
    Public Enum TimeRecordStatus
        NotRescheduled = 3
    End Enum

    ''' <summary>ValidEntry of a time record: 0 as the process found it, 1 when confirmed.</summary>
    Public Enum ValidAttnStatus
        OIT = 0
        Valid = 1
    End Enum

    Public Enum ChangeAttnStatus
        DeleteTimeRecord = 8
    End Enum

    Namespace FENROTOEnums.PEEnumerations
        Public Enum TimeRecordStatus
            ManualRecordFalse = 1
            FromNotDefault = 3
        End Enum
    End Namespace
End Namespace
