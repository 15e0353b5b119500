' Loads the data that the variable-shift processing works from: an employee's branch, the branch's
' shift definitions, the branch's last download and process timestamps, and the employee's punch
' logs. Each loader clears the error state, asks FENROTODataHelper for the data and caches the
' result in a private field, such as tblShifts, rowAvailableShifts, tblTimeLog, tblDisBrID or
' tblEmpMultiBranch, so later steps read the field rather than a return value. When the helper
' returns Nothing, a loader copies the helper's ErrorFlag and ErrorLog only if the helper flagged
' an error, reports it, and returns False or 0. Exceptions set ErrorFlag and ErrorLog and return a
' failure value. Most time-log loaders read the EmpID field rather than a parameter, so EmpID must
' hold the current employee before they run.
Imports System.Data.SqlClient
Imports AuditLog
Imports ErrorHandler
Imports TimeManager.Employee.EmployeeClass
Imports System.Object
Imports AuditLog.AuditLogClass
Imports TimeManager.Shift.ShiftClass
Imports TimeManager.Branch.BranchClass
Imports TimeManager.Break
Imports TimeManager.Holiday
Imports TimeManager.Department
Imports TimeManager.LeaveManagement.LeaveMgtClass
Imports TimeManager.LeaveManagement
Imports System.Math
Imports TimeManager.BusineesLogic
Imports Microsoft.VisualBasic
Imports Common
Imports Notifications
Imports TimeManager.Core


Partial Public Class clsVariablePattern
    ''' <summary>
    ''' Shared by every loader; after a Nothing or sentinel result its ErrorFlag and ErrorLog tell a
    ''' real failure apart from "no data".
    ''' </summary>
    Private objFenrotoDataHalper As FENROTODataHelper
    Private structCurrentShift As PE2RECurrentShift
    Private strucTimeRecord As PE2RETimeRecord
    Private objDed As clsDeductTHourEHour
    ''' <summary>
    ''' Every failure is reported here with the account id and a message that names the method and
    ''' the employee.
    ''' </summary>
    Private objerr As New ErrorHandler.ErrorHandlerClass
    ''' <summary>
    ''' Set once by the constructor; passed to every helper it creates and to every error report.
    ''' </summary>
    Private vAccountId As Integer
    ''' <summary>
    ''' ErrorLog and ErrorFlag describe only the latest loader call, because most loaders call
    ''' ClearErrors first.
    ''' </summary>
    Private vErrorLog As String
    Private vErrorFlag As Boolean
    Private BranchId As Integer
    ''' <summary>
    ''' Int64, unlike the Integer employee-id parameters that some methods take; used by the
    ''' time-log loaders and in error messages.
    ''' </summary>
    Private EmpID As Int64
    Private InEnd As DateTime
    Private OutStart As DateTime
    ''' <summary>
    ''' The string literal is converted to DateTime implicitly; 1900-01-01 00:00 is the "no value"
    ''' sentinel that GetBranchLastProcessTimeStamp compares against.
    ''' </summary>
    Private LastProcessTimeStamp As DateTime = "1900-01-01 00:00"
    Private LastDownloadedTimeStamp As DateTime
    ''' <summary>
    ''' TRDate and DOJDate start at the same 1900-01-01 sentinel date used throughout this class for
    ''' "not set".
    ''' </summary>
    Private TRDate As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
    Private DOJDate As DateTime = New DateTime(1900, 1, 1)
    Private CurrentProcessDate As DateTime
    Private CurrentProcessTimeStamp As DateTime
    ''' <summary>
    ''' While this keeps its 1900-01-01 sentinel, IsValidTS accepts every timestamp.
    ''' </summary>
    Private PreviousProcessTimeStamp As DateTime = "1900-01-01 00:00"
    ''' <summary>
    ''' Minutes threshold for IsValidTS: a punch 3 minutes or less from the previous processed one
    ''' is rejected.
    ''' </summary>
    Private IGNORE_COUNT As Integer = 3
    ''' <summary>
    ''' Snapshot of all rows of tblShifts; refreshed only when a shift loader succeeds, so after a
    ''' failed load it still holds the earlier rows.
    ''' </summary>
    Private rowAvailableShifts As DataRow()
    ''' <summary>
    ''' The constructor gives this an empty schema, but both shift loaders replace it with the
    ''' helper's table, so later columns come from the helper, or it becomes Nothing on failure.
    ''' </summary>
    Private tblShifts As DataTable
    Private tblTimeSorter As DataTable
    Private tblBreaks As DataTable
    ''' <summary>
    ''' Replaced by whichever time-log loader ran last; each variant overwrites the previous result.
    ''' </summary>
    Private tblTimeLog As DataTable
    Private tblSysParams As DataTable
    Private ActiveTimeStamps As New List(Of Date)
    ''' <summary>
    ''' Filled by GetUniqueBrIDTS; starts as an empty table with a single BranchId column.
    ''' </summary>
    Private tblDisBrID As DataTable

    'Aux 
    Private tblEmpMultiBranch As DataTable
    Private ReProFlag As Integer = 0
    Private LProFlag As Integer = 0
    Private AuxLog As Integer = 0
    Private AddStartFlag As Integer = 0
    Private lstInOutTimes As List(Of PE2RETimeRecord)
    Private tblProcessedRecords As DataTable
    Private objCommon As Common.clsComman
    Private objNoty As Notifications.Notification


    ''' <summary>
    ''' Builds every helper with the same account id so that all database work and error reports
    ''' stay within one account.
    ''' </summary>
    Public Sub New(ByVal AccountId As Integer)
        MyBase.New()
        vAccountId = AccountId
        objFenrotoDataHalper = New FENROTODataHelper(AccountId)
        objDed = New clsDeductTHourEHour(AccountId)
        objCommon = New Common.clsComman(AccountId)
        objNoty = New Notifications.Notification(AccountId)
        ' These columns exist only until the first shift load replaces the table.
        tblShifts = New DataTable
        With tblShifts
            .Columns.Add("id")
            .Columns.Add("StartDate")
            .Columns.Add("EndDate")
            .Columns.Add("InTime")
            .Columns.Add("OutTime")
            .Columns.Add("InGraceTime")
            .Columns.Add("OutGraceTime")
            .Columns.Add("PlusDay")
        End With
        tblTimeLog = New DataTable
        With tblTimeLog
            .Columns.Add("TimeStamp")
            .TableName = "tblTimeLog"
        End With
        tblDisBrID = New DataTable
        With tblDisBrID
            .Columns.Add("BranchId")
        End With
        ' Starts empty so that records can be added without a null check.
        lstInOutTimes = New List(Of PE2RETimeRecord)
    End Sub
    ''' <summary>
    ''' Holds the message of the last failure; it is set by the loaders and by GetEndDateOfWeek.
    ''' </summary>
    Public Property ErrorLog() As String
        Get
            ErrorLog = vErrorLog
        End Get
        Set(ByVal Value As String)
            vErrorLog = Value
        End Set
    End Property
    Public Property ErrorFlag() As Boolean
        Get
            ErrorFlag = vErrorFlag
        End Get
        Set(ByVal Value As Boolean)
            vErrorFlag = Value
        End Set
    End Property
    ''' <summary>
    ''' Called at the start of most loaders, so an earlier failure is lost once another loader runs.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
    ''' <summary>
    ''' Returns the latest date on or before ProcDate whose DayOfWeek equals vDayIndex (0 is Sunday,
    ''' 6 is Saturday). For example, with ProcDate on a Tuesday (2) and vDayIndex 5 (Friday), 2 &lt;
    ''' 5 gives 9, the difference is 4, and the result is the Friday four days earlier. It does not
    ''' call ClearErrors, and on an exception it returns 1900-01-01.
    ''' </summary>
    Private Function GetEndDateOfWeek(ByVal vDayIndex As Integer, ByVal ProcDate As DateTime) As DateTime
        Dim vEndDate As New DateTime(1900, 1, 1)
        Try
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Dim vCurrdayOfWeek As Integer = ProcDate.DayOfWeek
            ' Wraps into the previous week so that the difference is never negative; without this
            ' the date would move forward instead of back.
            If vCurrdayOfWeek < vDayIndex Then
                vCurrdayOfWeek += 7
            End If
            ' Always in the range 0 to 6, so the result lies within the last seven days, ProcDate
            ' included.
            Dim vDiffDays As Integer = vCurrdayOfWeek - vDayIndex
            vEndDate = ProcDate.AddDays(-1 * vDiffDays)
            ' .Date drops the time of day, so a ProcDate with a time still yields midnight.
            Return vEndDate.Date
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEndDateOfWeek :" & ex.Message
            Return vEndDate.Date
        End Try
    End Function
#Region " Branch Variable "
    ''' <summary>
    ''' Returns 0 both when the employee has no branch and on failure; callers tell these apart by
    ''' checking ErrorFlag.
    ''' </summary>
    Private Function GetBranchIdByEmpId(ByVal vEmpId As Integer) As Integer
        Dim EmpRBrID As Integer = 0
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            EmpRBrID = objFenrotoDataHalper.GetBranchIdByEmpId(vEmpId)
            If EmpRBrID = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetBranchIdByEmpId DB:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return 0
            End If
            Return EmpRBrID
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetBranchIdByEmpId:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return 0
        End Try
    End Function
#Region " Shift Variable "
    ''' <summary>
    ''' Replaces the cached shifts with the branch's variable shift set; True means tblShifts and
    ''' rowAvailableShifts are ready to read.
    ''' </summary>
    Private Function GetVariableByBranch(ByVal vReBrId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' On a Nothing result tblShifts itself becomes Nothing, while rowAvailableShifts keeps
            ' its earlier rows.
            tblShifts = objFenrotoDataHalper.GetVariableShiftBranchId(vReBrId)
            If tblShifts Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetVariableByBranch DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Select with no filter returns every row as an array.
            rowAvailableShifts = tblShifts.Select()
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariableByBranch: " & ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetVariableByBranch:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Like GetVariableByBranch, but it asks for the shifts of the weekday on which vShiftDate
    ''' falls and overwrites the same cached fields.
    ''' </summary>
    Private Function GetBranchDayShift(ByVal vRebrId As Integer, ByVal vShiftDate As DateTime) As Boolean
        Try
            ClearErrors()
            ' "dddd" gives the full weekday name in the current culture, such as "Monday" under an
            ' English culture, so the helper receives a culture-dependent name.
            Dim strDay As String = vShiftDate.ToString("dddd")
            tblShifts = objFenrotoDataHalper.GetBranchDayShift(vRebrId, strDay)
            If tblShifts Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetBranchDayShift DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            rowAvailableShifts = tblShifts.Select()
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetBranchDayShift: " & ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetBranchDayShift:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
#End Region

    ' Time stamp is valid if it is 3 minutes past from the previous time stamp
    ' Then it will return true other wise false
    Private Function IsValidTS(ByVal ts As DateTime) As Boolean
        Try
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' PreviousProcessTimeStamp is compared with a string literal through implicit
            ' conversion; any other value turns the distance check on.
            If PreviousProcessTimeStamp <> "1900-01-01 00:00" Then
                Dim span As TimeSpan = PreviousProcessTimeStamp.Subtract(ts)
                ' Negating makes the check independent of order, so a punch before or after the
                ' previous one is measured the same way.
                If span.TotalMinutes < 0 Then span = span.Negate
                ' For example, with a previous punch at 08:00, a punch at 08:02 (2 minutes) or at
                ' 08:03 (exactly 3) returns False, while 08:04 returns True.
                If (span.TotalMinutes > IGNORE_COUNT) Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : IsValidTS:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            ' An exception counts the timestamp as invalid.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores the branch's last download time in LastDownloadedTimeStamp. It returns True when the
    ''' value is the 1900 sentinel and the helper flagged no error, so a True result alone does not
    ''' mean a real timestamp was found.
    ''' </summary>
    Private Function GetBranchLastDownloadTimeStamp(ByVal vBranchID As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            LastDownloadedTimeStamp = objFenrotoDataHalper.GetBranchLastDownloadTimeStamp(vBranchID)
            ' Comparing the text formatted to whole seconds means only a value exactly equal to
            ' the sentinel counts as "no value".
            If LastDownloadedTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                If objFenrotoDataHalper.ErrorFlag = False Then
                    Return True
                Else
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetBranchLastDownloadTimeStamp DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetBranchLastDownloadTimeStamp:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetBranchLastDownloadTimeStamp, but it fills LastProcessTimeStamp; the
    ''' sentinel with no helper error still returns True.
    ''' </summary>
    Private Function GetBranchLastProcessTimeStamp(ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            LastProcessTimeStamp = objFenrotoDataHalper.GetBranchLastProcessTimeStamp(vBranchId)
            If LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                If objFenrotoDataHalper.ErrorFlag = False Then
                    Return True
                Else
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetBranchLastProcessTimeStamp DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetBranchLastProcessTimeStamp:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
#End Region
#Region " FingerPrint Variable "
    ''' <summary>
    ''' Passes the full timestamp to the helper, unlike the FP and FPHW variants, which send only
    ''' the date part as text.
    ''' </summary>
    Private Function GetEmployeeTimeLog(ByVal LastProTS As DateTime) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogByDate(EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLog DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLog:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetEmployeeTimeLog, using the helper's FPPWD query; it also passes the full
    ''' timestamp and overwrites tblTimeLog.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPPWD(ByVal LastProTS As DateTime) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogByDateFPPWD(EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLogFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLogFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends LastProTS as a "yyyy-MM-dd" string, so the time of day is dropped: 14:30 on a given
    ''' day is sent as that day's date alone.
    ''' </summary>
    Private Function GetEmployeeTimeLogFP(ByVal LastProTS As DateTime) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFP(EmpID, LastProTS.ToString("yyyy-MM-dd"))
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLogFP DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLogFP:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same as GetEmployeeTimeLogFP, but it uses the helper's FPHW query; the date-only argument
    ''' and the overwrite of tblTimeLog are the same.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPHW(ByVal LastProTS As DateTime) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFPHW(EmpID, LastProTS.ToString("yyyy-MM-dd"))
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLogFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmployeeTimeLogFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills tblDisBrID with the helper's result for EmpID from LastProTS onward; on Nothing the
    ''' field becomes Nothing and the earlier table is lost.
    ''' </summary>
    Private Function GetUniqueBrIDTS(ByVal LastProTS As DateTime) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblDisBrID = objFenrotoDataHalper.GetUniqueBrIDTS(EmpID, LastProTS)
            If tblDisBrID Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetUniqueBrIDTS DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetUniqueBrIDTS:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The only public loader; it takes the employee id as a parameter instead of reading EmpID and
    ''' caches the result in tblEmpMultiBranch.
    ''' </summary>
    Public Function GetEmpAuxBranchDetails(ByVal vEmpId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblEmpMultiBranch = objFenrotoDataHalper.GetEmpAuxBranchDetails(vEmpId)
            If tblEmpMultiBranch Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmpAuxBranchDetails DB:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmpAuxBranchDetails:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Adds a branch filter to the date-only query; the date is sent as "yyyy-MM-dd", so the time
    ''' of LastProTS is ignored.
    ''' </summary>
    Private Function GetEmpTimeLogForTra(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTra(EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTra DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTra:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Branch-filtered FPPWD variant; like GetEmpTimeLogForTra, it sends only the date part and
    ''' overwrites tblTimeLog.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFPPWD(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFPPWD(EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTraFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTraFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Branch-filtered FP variant with the same date-only argument; a Nothing result leaves
    ''' tblTimeLog as Nothing for later readers.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFP(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vNow As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFP(EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTraFP DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTraFP:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
End Class
