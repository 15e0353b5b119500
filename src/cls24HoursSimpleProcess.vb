' Loads, per account, the inputs for a 24-hour attendance run and holds them in fields shared by
' the class. These inputs are the employee's punch log, branch shifts, joining date, distinct
' branches and the branch download and process timestamps. Each loader calls ClearErrors, calls
' the FENROTODataHelper built in the account constructor, stores the result in a field such as
' tblTimeLog, tblShifts, tblDisBrID or DOJDate, and returns True or False. On failure the loaders
' set ErrorFlag and ErrorLog, which the next loader call resets, so callers must read them
' straight away. EmpID and PreviousProcessTimeStamp are read from fields rather than passed in, so
' they must be set before the loaders and IsValidTS run.
Imports TimeManager.Shifts
Imports TimeManager.LeaveManagement
Imports TimeManager.Employee
Imports TimeManager.Branch
Imports TimeManager.AttendanceProcess.PE2RuleEngineStruct
Imports TimeManager.AttendanceProcess.FENROTORuleEngineStruct
Imports TimeManager.AttendanceProcess.PEIRuleEngineStruct

Partial Public Class cls24HoursSimpleProcess
    ''' <summary>
    ''' Every loader calls this helper, and only the account-id constructor creates it; after Sub
    ''' New() with no arguments it is Nothing.
    ''' </summary>
    Private objFenrotoDataHalper As FENROTODataHelper
    Private objDeduHour As clsDeductTHourEHour
    Private structCurrentShift As PE2RECurrentShift
    Private strucTimeRecord As PE2RETimeRecord
    ''' <summary>
    ''' Receives a formatted message plus the account id whenever a loader records a database or
    ''' exception error.
    ''' </summary>
    Private objerr As New ErrorHandler.ErrorHandlerClass
    Private vAccountId As Integer
    ''' <summary>
    ''' vErrorLog and vErrorFlag are the only failure channel from the loaders, since the loaders
    ''' return Boolean and never rethrow.
    ''' </summary>
    Private vErrorLog As String
    Private vErrorFlag As Boolean
    Private BranchId As Integer
    Private EmpID As Long
    Private InEnd, OutStart As Date
    ''' <summary>
    ''' 1900-01-01 00:00 is the "not known yet" value; the string is converted implicitly to Date,
    ''' and the timestamp loaders compare against the same instant.
    ''' </summary>
    Private LastProcessTimeStamp As Date = "1900-01-01 00:00"
    ''' <summary>
    ''' Keeps its previous value when GetEmpDOJ gets no table back, so it can still hold the default
    ''' or an earlier employee's date.
    ''' </summary>
    Private DOJDate As Date = New DateTime(1900, 1, 1)
    Private LastDownloadedTimeStamp As Date
    Private TRDate As New Date(1900, 1, 1, 0, 0, 0)
    Private CurrentProcessDate As Date
    Private CurrentProcessTimeStamp As Date
    ''' <summary>
    ''' While this holds the 1900-01-01 00:00 value, IsValidTS accepts every timestamp.
    ''' </summary>
    Private PreviousProcessTimeStamp As Date = "1900-01-01 00:00"
    ''' <summary>
    ''' Minute window used by IsValidTS: a punch within 3 minutes of PreviousProcessTimeStamp is
    ''' rejected.
    ''' </summary>
    Private IGNORE_COUNT As Integer = 3
    ''' <summary>
    ''' Filled by GetVariableByBranch from tblShifts; it stays unchanged when that load fails.
    ''' </summary>
    Private rowAvailableShifts As DataRow()
    Private ActiveTimeStamps As New List(Of Date)
    Private lstInOutTimes As List(Of PE2RETimeRecord)
    Private objCommon As Common.clsComman
    Private objNoty As Notifications.Notification
    Private tblShifts As DataTable
    Private tblTimeSorter As DataTable
    Private tblBreaks As DataTable
    Private tblTimeLog As DataTable
    Private tblDisBrID As DataTable
    Private tblSysParams As DataTable
    Private tblEmpMultiBranch As DataTable
    Private ReProFlag As Integer = 0 'Reprocess
    Private LProFlag As Integer = 0 'Live Process
    Private AuxLog As Integer = 0  'Auxillary Log
    Private AddStartFlag As Integer = 0 'Add Start Flag
    Private tblProcessedRecords As DataTable

    ''' <summary>
    ''' Binds all helpers to the account and gives the tables and list empty instances so they are
    ''' not Nothing before the first load. Loaders replace these tables with whatever the helper
    ''' returns, so the columns here describe only the initial tables.
    ''' </summary>
    Sub New(ByVal AccountId As Integer)
        Me.vAccountId = AccountId
        Me.objFenrotoDataHalper = New FENROTODataHelper(AccountId)
        Me.objDeduHour = New clsDeductTHourEHour(AccountId)
        Me.objCommon = New Common.clsComman(AccountId)
        Me.objNoty = New Notifications.Notification(AccountId)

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

        lstInOutTimes = New List(Of PE2RETimeRecord)
    End Sub

    ''' <summary>
    ''' Leaves the helpers, tables and list unset; only the account constructor prepares the
    ''' instance for the loaders.
    ''' </summary>
    Sub New()

    End Sub


    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal value As String)
            vErrorLog = value
        End Set
    End Property

    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal value As Boolean)
            vErrorFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Called at the start of every loader, so an error from an earlier call is lost once the next
    ''' loader runs.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub

    ''' <summary>
    ''' Replaces tblTimeLog with the employee's mobile log for vLogDate. If the helper returns
    ''' Nothing without its own error flag, the method returns False with ErrorFlag still False,
    ''' meaning there is no data rather than a failure. The Catch only sets the flags and does not
    ''' call objerr.
    ''' </summary>
    Private Function GetMobileLog(ByVal vEmpId As Integer, ByVal vLogDate As Date) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetMobileLog(vEmpId, vLogDate)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetMobileLog DB:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetMobileLog :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps back from ProcDate to the nearest day, on or before it, whose DayOfWeek number equals
    ''' vDayIndex (Sunday = 0). For example, ProcDate on a Wednesday (3) with vDayIndex 5 gives 3
    ''' &lt; 5, then 3 + 7 = 10 and diff = 5, so the result is the previous Friday. A Friday
    ''' ProcDate gives diff 0 and returns ProcDate itself, time of day included.
    ''' </summary>
    Private Function GetEndDateOfWeek(ByVal vDayIndex As Integer, ByVal ProcDate As Date) As Date
        Dim DayIndex, diff As Int32
        Dim EndDate As Date
        DayIndex = ProcDate.DayOfWeek
        ' Adding 7 keeps diff between 0 and 6 when the target weekday number is larger than
        ' today's.
        If DayIndex < vDayIndex Then DayIndex = DayIndex + 7
        diff = DayIndex - vDayIndex
        EndDate = ProcDate.AddDays(-diff)
        Return EndDate
    End Function

    ''' <summary>
    ''' Returns 0 both when the employee has no branch and on failure; only ErrorFlag tells the two
    ''' apart.
    ''' </summary>
    Private Function GetBranchIdByEmpId(ByVal vEmpId As Integer) As Integer
        Dim vReBrId As Integer = 0
        Try
            ClearErrors()
            vReBrId = objFenrotoDataHalper.GetBranchIdByEmpId(vEmpId)
            If vReBrId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchIdByEmpId DB:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return 0
            End If
            Return vReBrId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchIdByEmpId:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Replaces tblShifts with the branch's shift table; on failure tblShifts becomes whatever the
    ''' helper returned, possibly Nothing.
    ''' </summary>
    Private Function GetVariableByBranch(ByVal vReBrId As Integer) As Boolean
        Try
            ClearErrors()
            tblShifts = objFenrotoDataHalper.GetVariableShiftBranchId(vReBrId)
            If tblShifts Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetVariableByBranch DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Select() with no filter returns every row as an array, in the table's current order.
            rowAvailableShifts = tblShifts.Select()
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariableByBranch: " & ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetVariableByBranch:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets DOJDate from the first column of the first row, parsed through its string form, with
    ''' the time part dropped by .Date. A table with no rows makes Rows(0) throw, and the Catch
    ''' returns False. A Nothing result with no helper error still returns True and leaves DOJDate
    ''' as it was.
    ''' </summary>
    Private Function GetEmpDOJ(ByVal vEmpId As Integer) As Boolean
        Try
            ClearErrors()
            Dim tbl As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
            If tbl Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    ' The helper's error is rethrown so the Catch records it with the "GetEmpDOJ
                    ' :" prefix.
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            Else
                DOJDate = Convert.ToDateTime(tbl.Rows(0).Item(0).ToString()).Date
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpDOJ :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Treats ts as a new punch only when it is more than IGNORE_COUNT minutes away from
    ''' PreviousProcessTimeStamp, in either direction. For example, with a previous stamp of 09:00,
    ''' a ts of 09:02 or 08:58 gives 2 minutes and False, exactly 3 minutes also gives False, and
    ''' 09:04 gives True. If the Catch runs, the function reaches its end without a Return and
    ''' yields the Boolean default, False.
    ''' </summary>
    Private Function IsValidTS(ByVal ts As Date) As Boolean
        Try
            If PreviousProcessTimeStamp <> "1900-01-01 00:00" Then
                Dim span As TimeSpan = PreviousProcessTimeStamp.Subtract(ts)
                ' Negating makes the span absolute, so a ts earlier than the previous stamp is
                ' measured the same way as a later one.
                If span.TotalMinutes < 0 Then span = span.Negate()
                If span.TotalMinutes > IGNORE_COUNT Then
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
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : IsValidTS:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

    ''' <summary>
    ''' The helper returns the 1900-01-01 00:00:00 value both for "no download yet" and for a
    ''' failure, so its ErrorFlag decides between True and False. Any other timestamp returns True
    ''' at once.
    ''' </summary>
    Private Function GetBranchLastDownloadTimeStamp(ByVal vBranchID As Integer) As Boolean
        Try
            ClearErrors()
            LastDownloadedTimeStamp = objFenrotoDataHalper.GetBranchLastDownloadTimeStamp(vBranchID)
            ' The comparison uses the formatted string to second precision, so only that exact
            ' midnight instant counts as the empty value.
            If LastDownloadedTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                If objFenrotoDataHalper.ErrorFlag = False Then
                    Return True
                Else
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchLastDownloadTimeStamp DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchLastDownloadTimeStamp:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors GetBranchLastDownloadTimeStamp for LastProcessTimeStamp; after a failure the field
    ''' holds the 1900-01-01 value, which later steps would treat as "never processed".
    ''' </summary>
    Private Function GetBranchLastProcessTimeStamp(ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            LastProcessTimeStamp = objFenrotoDataHalper.GetBranchLastProcessTimeStamp(vBranchId)
            If LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                If objFenrotoDataHalper.ErrorFlag = False Then
                    Return True
                Else
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchLastProcessTimeStamp DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchLastProcessTimeStamp:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads into tblTimeLog the rows for the current EmpID, passing LastProTS with its full date
    ''' and time; EmpID must already be set.
    ''' </summary>
    Private Function GetEmployeeTimeLog(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogBy24Date(Me.EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetEmployeeTimeLog DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetEmployeeTimeLog:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the helper only the date part of LastProTS, as a yyyy-MM-dd string, so any time of day
    ''' in LastProTS has no effect on this query.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPHW(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim TermDate As Date = Now().ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFPHW(Me.EmpID, LastProTS.ToString("yyyy-MM-dd"))
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmployeeTimeLogFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmployeeTimeLogFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the FPHW variant, passes LastProTS as a full Date, so the helper receives the time of
    ''' day as well.
    ''' </summary>
    Private Function GetEmployeeTimeLogFP(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim TermDate As Date = Now().ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogFP(Me.EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmployeeTimeLogFP DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmployeeTimeLogFP:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like GetEmployeeTimeLogFP, passes the full LastProTS for the current EmpID, but uses the
    ''' helper's FPPWD query and stores its result in tblTimeLog.
    ''' </summary>
    Private Function GetEmployeeTimeLogFPPWD(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            Dim TermDate As Date = Now().ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmployeeTimeLogByDateFPPWD(Me.EmpID, LastProTS)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmployeeTimeLogFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmployeeTimeLogFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the constructor's single-column tblDisBrID with the helper's list of branches for
    ''' EmpID from LastProTS. On failure the field can become Nothing, so callers must check the
    ''' return value before they iterate it.
    ''' </summary>
    Private Function GetUniqueBrIDTS(ByVal LastProTS As Date) As Boolean
        Try
            ClearErrors()
            tblDisBrID = objFenrotoDataHalper.GetUniqueBrIDTS(Me.EmpID, LastProTS)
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
    ''' Narrows the log to one branch, passing LastProTS as a yyyy-MM-dd string so only the date
    ''' matters. The result overwrites tblTimeLog, so loading per branch replaces the previous
    ''' branch's rows.
    ''' </summary>
    Private Function GetEmpTimeLogForTra(ByVal LastProTS As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTra(Me.EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetEmpTimeLogForTra DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetEmpTimeLogForTra:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Branch-filtered counterpart of GetEmployeeTimeLogFPHW: it sends the date-only string and
    ''' vBranchId and overwrites tblTimeLog.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFPHW(ByVal LastProTS As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim TermDate As Date = Now().ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFPHW(Me.EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmpTimeLogForTraFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmpTimeLogForTraFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Branch-filtered counterpart of GetEmployeeTimeLogFP, except that the date goes out as a
    ''' yyyy-MM-dd string instead of a full Date.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFP(ByVal LastProTS As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim TermDate As Date = Now().ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFP(Me.EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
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

    ''' <summary>
    ''' Branch-filtered counterpart of GetEmployeeTimeLogFPPWD, with the date likewise sent as a
    ''' yyyy-MM-dd string.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFPPWD(ByVal LastProTS As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim TermDate As Date = Now().ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFPPWD(Me.EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmpTimeLogForTraFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetEmpTimeLogForTraFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The only time-log loader that does not pass EmpID: rows are chosen by the full LastProTS,
    ''' the branch and vDUID. Its error messages still quote the current EmpID field.
    ''' </summary>
    Private Function GetTimeLogForAxBranch(ByVal LastProTS As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranch(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetTimeLogForAxBranch DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetTimeLogForAxBranch:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

End Class
