' Loads one employee's attendance inputs into instance fields that the rest of the partial class
' reads: punch logs, the branch's shift rows, date of joining, and the branch's last download and
' last process timestamps. Each loader follows the same pattern. It clears the error state, calls
' the shared data helper, and stores the result in a field such as tblTimeLog, tblShifts or
' tblDisBrID. On a Nothing result it copies the helper's error flag and log, reports them through
' objerr, and returns False. Most loaders read the EmpID field rather than taking an employee
' parameter, so EmpID must be set first. The time-log loaders all overwrite tblTimeLog, so
' whichever one ran last decides which punches are processed.
Imports TimeManager.BusinessLogic
Imports TimeManager.DateCalculations
Imports TimeManager.ShiftCalulations
Imports TimeManager.TimeCalulations
Imports TimeManager.BreakCalculations
Imports ErrorHandler_Net
Imports TimeManager.LeaveFlags
Imports System.Data.OleDb
Imports TimeManager.AttendanceReconsiliation
Imports TimeManager.AttendanceFlags
Imports TimeManager.NotificationFlags
Imports TimeManager.CalculationWithMiliSeconds
Partial Public Class clsVisiblilityProcess
    ''' <summary>
    ''' Data access object scoped to the account id. Every loader goes through it, and its ErrorFlag
    ''' and ErrorLog are copied into this class when a call returns nothing.
    ''' </summary>
    Private objFenrotoDataHalper As FENROTODataHelper
    Private objDeduHour As clsDeductTHourEHour
    Private structCurrentShift As PE2RECurrentShift
    Private strucTimeRecord As PE2RETimeRecord
    ''' <summary>
    ''' Error reporter that receives the account id with each message. Most catch blocks and helper
    ''' failures are sent here as well as being kept in vErrorLog.
    ''' </summary>
    Dim objerr As New ErrorHandler.ErrorHandlerClass
    ''' <summary>
    ''' Account id passed to both helpers and to every objerr report. Only the parameterised
    ''' constructor sets it.
    ''' </summary>
    Private vAccountId As Integer
    Private vErrorLog As String
    Private vErrorFlag As Boolean

    ''' <summary>
    ''' Builds both helpers for the given account and creates placeholder tables.
    ''' GetVariableByBranch replaces tblShifts outright, so the columns added here only describe the
    ''' table until that call succeeds.
    ''' </summary>
    Public Sub New(ByVal AccountId As Integer)
        vAccountId = AccountId
        objFenrotoDataHalper = New FENROTODataHelper(AccountId)
        objDeduHour = New clsDeductTHourEHour(AccountId)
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
        ' tblTimeLog starts as an empty one-column table. Code that reads it before any loader
        ' runs therefore finds zero rows rather than Nothing.
        tblTimeLog = New DataTable
        With tblTimeLog
            .Columns.Add("TimeStamp")
            .TableName = "tblTimeLog"

        End With
        ' Starts the collection of in/out time records empty for each new instance.
        lstInOutTimes = New List(Of PE2RETimeRecord)
    End Sub
    ''' <summary>
    ''' Leaves objFenrotoDataHalper, objDeduHour and the tables as Nothing. Any loader called on
    ''' such an instance fails inside its Try, sets ErrorFlag and returns False (or 0 for the branch
    ''' lookup).
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Holds the message from the most recent failing call. Loaders fill it either with the
    ''' helper's own log or with the caught exception's message.
    ''' </summary>
    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal value As String)
            vErrorLog = value
        End Set
    End Property
    ''' <summary>
    ''' True only if the most recent loader call failed, because each loader starts by calling
    ''' ClearErrors.
    ''' </summary>
    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal value As Boolean)
            vErrorFlag = value
        End Set
    End Property
    ''' <summary>
    ''' Called at the top of every data loader, so the flag and log describe only the latest call
    ''' and never an earlier one.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub


#Region "Functions/Procedures"

    Private BranchId As Integer
    Private EmpID As Long
    Private InEnd, OutStart As DateTime
    ''' <summary>
    ''' 1900-01-01 00:00 acts as the "no timestamp" marker. GetBranchLastProcessTimeStamp compares
    ''' against the same moment after the helper call replaces this value.
    ''' </summary>
    Private LastProcessTimeStamp As DateTime = "1900-01-01 00:00"
    ''' <summary>
    ''' DOJDate keeps this 1900-01-01 default whenever GetEmpDOJ gets Nothing back without a helper
    ''' error.
    ''' </summary>
    Private DOJDate As DateTime = New DateTime(1900, 1, 1)
    Private LastDownloadedTimeStamp As DateTime
    Private TRDate As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
    Dim CurrentProcessDate As Date
    Private CurrentProcessTimeStamp As DateTime
    ''' <summary>
    ''' While this equals the 1900-01-01 marker, IsValidTS accepts every timestamp. Once it is set,
    ''' nearby punches start being rejected.
    ''' </summary>
    Dim PreviousProcessTimeStamp As DateTime = "1900-01-01 00:00"
    ''' <summary>
    ''' Width in minutes of the window used by IsValidTS. Punches within this many minutes of
    ''' PreviousProcessTimeStamp, in either direction, are rejected.
    ''' </summary>
    Dim IGNORE_COUNT As Integer = 3 'If Punches are same then no need to Ignore
    ''' <summary>
    ''' Filled by GetVariableByBranch with every row of tblShifts, in table order.
    ''' </summary>
    Private rowAvailableShifts() As DataRow
    Dim ActiveTimeStamps As New List(Of DateTime)
    Dim lstInOutTimes As List(Of PE2RETimeRecord)
    Dim tblShifts, tblTimeSorter, tblBreaks As DataTable
    Dim tblTimeLog As DataTable
    ''' <summary>
    ''' Per-branch rows returned by GetUniqueBrIDTS. It is the only loader here that writes this
    ''' table instead of tblTimeLog.
    ''' </summary>
    Dim tblDisBrID As DataTable
    Dim tblSysParams As DataTable
    Dim ReProFlag As Integer = 0
    Dim LProFlag As Integer = 0
    Dim AuxLog As Integer = 0
    Dim AddStartFlag As Integer = 0
    Dim tblProcessedRecords As DataTable


    ''' <summary>
    ''' Fills tblTimeLog with the punches recorded on the mobile device for the given employee and
    ''' date. An empty table still counts as success. Unlike most loaders, it takes the employee id
    ''' as a parameter instead of reading EmpID.
    ''' </summary>
    Private Function GetMobileLog(ByVal vEmpId As Integer, ByVal vLogDate As Date) As Boolean
#Region "Comment"
        'Arguments:
        '   vEmpId
        '   vLogDate - Shorttime
        'Return Values:
        '   True - If call to FenrotoDataHalper - GetMobileLog succeeds
        '   False - Any exception occures
        'Description:
        '   Will return all the punches from Mobile Machine for given date.
        'Calls:
        '   GetMobileLog (FENROTODataHelper)
#End Region
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetMobileLog(vEmpId, vLogDate)
            ' Nothing with the helper's error flag clear still returns False, but ErrorFlag stays
            ' False. The caller can tell "no data" from a failure by checking the flag.
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetMobileLog DB:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetMobileLog :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps back from ProcDate to the nearest date on or before it whose DayOfWeek value equals
    ''' vDayIndex (Sunday = 0 through Saturday = 6); the time of day is kept. Example: ProcDate is a
    ''' Wednesday (3) and vDayIndex is 5, so 3 &lt; 5 becomes 10, then 10 - 5 = 5, giving the Friday
    ''' five days earlier.
    ''' </summary>
    Private Function GetEndDateOfWeek(ByVal vDayIndex As Integer, ByVal ProcDate As Date) As Date
        Dim AddDayForEndDate As Integer
        AddDayForEndDate = ProcDate.DayOfWeek
        ' Adding 7 keeps the step back non-negative when the target weekday comes later in the
        ' week than ProcDate. If vDayIndex equals ProcDate's weekday, the step is 0 and ProcDate
        ' itself is returned.
        If AddDayForEndDate < vDayIndex Then
            AddDayForEndDate = AddDayForEndDate + 7
        End If
        AddDayForEndDate -= vDayIndex
        GetEndDateOfWeek = ProcDate.AddDays(-AddDayForEndDate) 'End Date of Shift Starts from Given Date Here
    End Function

#End Region
    ''' <summary>
    ''' Returns the employee's branch id, or 0. A 0 result means either no branch was found or the
    ''' lookup failed; ErrorFlag tells the two apart.
    ''' </summary>
    Private Function GetBranchIdByEmpId(ByVal vEmpId As Integer) As Integer
        Dim BRId As Integer = 0
        Try
            ClearErrors()
            BRId = objFenrotoDataHalper.GetBranchIdByEmpId(vEmpId)
            If BRId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchIdByEmpId DB:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return 0
            Else
                Return BRId

            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchIdByEmpId:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Replaces tblShifts with the shift rows defined for the given branch and copies all of them
    ''' into rowAvailableShifts. The error text logs the EmpID field, so EmpID should be set before
    ''' calling.
    ''' </summary>
    Private Function GetVariableByBranch(ByVal vReBrId As Integer) As Boolean
        Try
            ClearErrors()
            tblShifts = objFenrotoDataHalper.GetVariableShiftBranchId(vReBrId)
            If tblShifts Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetVariableByBranch DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Select with no filter returns every row, so rowAvailableShifts mirrors tblShifts
            ' exactly, including the case where it is empty.
            rowAvailableShifts = tblShifts.Select()
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariableByBranch: " & ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetVariableByBranch:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads the employee's date of joining into DOJDate, dropping any time part.
    ''' </summary>
    Private Function GetEmpDOJ(ByVal vEmpId As Integer) As Boolean
        Try
            ClearErrors()
            Dim tblEmpDOJ As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)

            ' Nothing without a helper error still returns True and leaves DOJDate unchanged. The
            ' value is then either the 1900-01-01 default or whatever an earlier employee left in
            ' it.
            If tblEmpDOJ Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    ' Throwing here sends a helper failure into the catch block below, so it is
                    ' handled the same way as any other exception.
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            Else
                ' Uses only the first column of the first row. An empty table throws, and the
                ' catch turns that into a False result. The string conversion follows the current
                ' culture's date parsing.
                DOJDate = Convert.ToDateTime(tblEmpDOJ.Rows(0).Item(0).ToString).Date
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpDOJ :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Decides whether a punch lies far enough from PreviousProcessTimeStamp to count. Example:
    ''' with the previous punch at 09:00, a punch at 09:02 or 08:58 gives 2 minutes and returns
    ''' False. A punch at 09:04 gives 4 minutes, which is more than IGNORE_COUNT of 3, and returns
    ''' True. Exactly 3 minutes returns False.
    ''' </summary>
    Private Function IsValidTS(ByVal ts As DateTime) As Boolean
        Try
            If PreviousProcessTimeStamp <> CDate("1900-01-01 00:00") Then
                Dim tp As New TimeSpan

                ' The subtraction goes previous minus current, so a later punch gives a negative
                ' span. Negating it makes the comparison use the absolute gap in either direction.
                tp = PreviousProcessTimeStamp.Subtract(ts)
                If tp.TotalMinutes < 0 Then
                    tp = tp.Negate()
                End If
                If tp.TotalMinutes > IGNORE_COUNT Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : IsValidTS:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Stores the branch's last download moment in LastDownloadedTimeStamp. The helper answers with
    ''' the 1900-01-01 midnight marker both when there is no record and on error, so the error flag
    ''' decides between the two.
    ''' </summary>
    Private Function GetBranchLastDownloadTimeStamp(ByVal vBranchID As Integer) As Boolean
        Try
            ClearErrors()
            LastDownloadedTimeStamp = objFenrotoDataHalper.GetBranchLastDownloadTimeStamp(vBranchID)
            ' Comparing the formatted text to the second matches only exactly 1900-01-01 00:00:00.
            ' Any other value is accepted as a real timestamp without checking the helper's flag.
            If LastDownloadedTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetBranchLastDownloadTimeStamp DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetBranchLastDownloadTimeStamp:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the download lookup, but for LastProcessTimeStamp. A successful call always
    ''' overwrites that field, even when the helper answers with the 1900-01-01 marker.
    ''' </summary>
    Private Function GetBranchLastProcessTimeStamp(ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            LastProcessTimeStamp = objFenrotoDataHalper.GetBranchLastProcessTimeStamp(vBranchId)
            If LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetBranchLastProcessTimeStamp DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetBranchLastProcessTimeStamp:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the EmpID field's punches for the full date and time given in LastProTS into
    ''' tblTimeLog.
    ''' </summary>
    Private Function GetEmployeeTimeLog(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogBy24Date(EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetEmployeeTimeLog DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetEmployeeTimeLog:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike GetEmployeeTimeLog, this passes LastProTS to the helper as a yyyy-MM-dd string, so
    ''' any time of day in LastProTS plays no part in the query.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPHW(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim ProcessedDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFPHW(EmpID, LastProTS.ToString("yyyy-MM-dd"))

            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess Class : Function : GetEmployeeTimeLogFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function : GetEmployeeTimeLogFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes the full date and time to the helper, unlike the FPHW variant above. The result
    ''' replaces tblTimeLog.
    ''' </summary>
    Private Function GetEmployeeTimeLogFP(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim ProcessedDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFP(EmpID, LastProTS)

            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess Class : Function : GetEmployeeTimeLogFP DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function : GetEmployeeTimeLogFP:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Another tblTimeLog source for EmpID. It passes the full LastProTS value and follows the same
    ''' Nothing and error handling as the other loaders.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPPWD(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim ProcessedDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogByDateFPPWD(EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess Class : Function : GetEmployeeTimeLogFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function : GetEmployeeTimeLogFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads EmpID's punches through the helper's LastTR query into tblTimeLog, passing LastProTS
    ''' unchanged.
    ''' </summary>
    Private Function GetEmployeeTimeLogLastTR(ByVal LastProTS As Date) As Boolean
        Try

            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogLastTR(EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' LastTR counterpart of GetEmployeeTimeLogFPPWD. Its result also replaces tblTimeLog, so it
    ''' and the other loaders overwrite each other.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPPWDLastTR(ByVal LastProTS As Date) As Boolean
        Try

            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogFPPWDLastTR(EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogFPPWDLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogFPPWDLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' LastTR counterpart of GetEmployeeTimeLogFP. It passes the full date and time, and a Nothing
    ''' result without a helper error returns False with ErrorFlag left clear.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPLastTR(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim ProcessedDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFPLastTr(EmpID, LastProTS)

            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogFPLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogFPLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' LastTR counterpart of GetEmployeeTimeLogFPHW. Here LastProTS is passed as a full date and
    ''' time rather than as a date string.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPHWLastTR(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim ProcessedDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFPHWLastTr(EmpID, LastProTS)

            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogFPHWLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmployeeTimeLogFPHWLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills tblDisBrID for EmpID from LastProTS onward, as the helper defines it, leaving
    ''' tblTimeLog untouched. An empty table is still success.
    ''' </summary>
    Private Function GetUniqueBrIDTS(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()

            tblDisBrID = objFenrotoDataHalper.GetUniqueBrIDTS(EmpID, LastProTS)
            If tblDisBrID Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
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
    ''' Narrows the loaded punches to one branch. It passes the date as a yyyy-MM-dd string together
    ''' with vBranchId, so the time of day in LastProTS plays no part.
    ''' </summary>
    Private Function GetEmpTimeLogForTra(ByVal LastProTS As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTra(EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetEmpTimeLogForTra DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetEmpTimeLogForTra:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Branch-restricted counterpart of the FP loader. It uses the same date-string conversion as
    ''' GetEmpTimeLogForTra and replaces tblTimeLog with the result.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFP(ByVal LastProTS As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim ProcessedDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFP(EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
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
