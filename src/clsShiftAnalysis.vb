' Turns one employee's punch records for one process date into shift time records, break records
' and hour totals. ShiftAnalysisTM drives the run: it loads the slot parameters, the employee's
' shift assignments, the punch rows (into the shared tblTM field) and the already stored shift
' time records. It then hands the matching shifts to AnalysisData, which consumes tblTM as it
' assigns punches, narrowing them through ValidateShiftTR and writing them through SaveShiftTM.
' Punches no shift claimed get a second pass against fallback shifts. Steps report failure by
' returning False or Nothing with ErrorFlag and ErrorLog set, and the query wrappers and
' SaveShiftTM reset those through ClearErrors when they start.
Imports System.Data.DataTableExtensions

Imports System.IO.StringReader

Public Class clsShiftAnalysis
    '*************************Global Declaration*****************************'        
    Private objFenrotoDataHalper As FENROTODataHelper
    ''' <summary>
    ''' Receives formatted error messages together with the account id; several failure paths write
    ''' here in addition to setting ErrorLog.
    ''' </summary>
    Private objerr As ErrorHandler.ErrorHandlerClass = New ErrorHandler.ErrorHandlerClass()
    '*************************Local Declaration******************************'
    Private EmployeeId, BranchId As Integer
    ''' <summary>
    ''' Shift windows are built by adding shift clock times to ProcessDate, so any time part it
    ''' carries shifts every window by the same amount.
    ''' </summary>
    Private ProcessDate As Date
    ''' <summary>
    ''' An AuxLog of 1 skips the hour deduction and hour processing at the end of ShiftAnalysisTM.
    ''' AttRegId goes into every shift time record that is stored or looked up.
    ''' </summary>
    Private AttRegId As Integer, AuxLog As Integer = 0
    ''' <summary>
    ''' A value of "Reprocess" changes which punch query is used for late dates and adds an hour
    ''' deduction before hours are reprocessed.
    ''' </summary>
    Private vProcMode As String
    ''' <summary>
    ''' Holds the punch rows for the process date. ShiftAnalysisTM loads it and AnalysisData removes
    ''' each row once a shift has used it, so later shifts and the second pass see only what is
    ''' left.
    ''' </summary>
    Private tblTM As DataTable
    ''' <summary>
    ''' Selects the data helper's account and is attached to every logged error; the values 232 and
    ''' 251 switch on separate branches of shift and punch selection.
    ''' </summary>
    Private vAccountId As Integer
    Private vErrorLog As String
    Private vErrorFlag As Boolean
    ''' <summary>
    ''' A fixed cutoff compared with ProcessDate. Dates after it load punches through the branch or
    ''' registration queries, and dates on or before it through getProcessedRecords.
    ''' </summary>
    Private vCurDate As Date = #07/30/2013#
    ''' <summary>
    ''' Nothing is read here; every query waits for ShiftAnalysisTM, so one instance covers one
    ''' employee, branch and date.
    ''' </summary>
    Sub New(ByVal AccountId As Integer, ByVal vEmpId As Integer, ByVal vProDate As Date, ByVal vBranchId As Integer, ByVal VattRegId As Integer, ByVal PMode As String, ByVal vAuxLog As Integer)
        vAccountId = AccountId
        objFenrotoDataHalper = New FENROTODataHelper(vAccountId)
        EmployeeId = vEmpId
        ProcessDate = vProDate
        BranchId = vBranchId
        AttRegId = VattRegId
        vProcMode = PMode
        AuxLog = vAuxLog
    End Sub
    ''' <summary>
    ''' Holds the text of the latest failure. ClearErrors replaces it at the start of each query
    ''' wrapper and SaveShiftTM, so read it right after the call that returned False.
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
    ''' True after a failure. A False or Nothing result with ErrorFlag still False means the helper
    ''' returned no data without reporting an error.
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
    ''' Called at the start of ShiftAnalysisTM, each query wrapper and SaveShiftTM, so an error from
    ''' an earlier call does not carry into the next one.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
    ''' <summary>
    ''' Returns the employee's shift assignments for the date, or Nothing. Formatting the date and
    ''' parsing it back drops any time part before the query runs.
    ''' </summary>
    Private Function GetEmployeeShift(vEmpId As Integer, vShiftDate As Date) As DataTable
        Try
            ClearErrors()
            Dim dtEShift As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate(vEmpId, CType(vShiftDate.ToString("yyyy-MM-dd"), Date))
            If dtEShift Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    ' Only failures the helper reported are logged; a plain Nothing returns
                    ' silently.
                    objerr.GetErrorMessage("clsShiftAnalysis Class : Function : GetEmployeeShift:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return dtEShift
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftAnalysis GetEmployeeShift: " & ex.Message
            objerr.GetErrorMessage("clsShiftAnalysis Class : Function : GetEmployeeShift:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads punch rows when the process date is on or before vCurDate. It follows the same null
    ''' and error contract as GetEmployeeShift, but its exception path stores the message without a
    ''' prefix.
    ''' </summary>
    Private Function getProcessedRecords(ByVal vEmpId As Integer, ByVal LastProTS As Date) As DataTable
        Try
            ClearErrors()
            Dim tbllogs As DataTable = objFenrotoDataHalper.getProcessedRecords(vEmpId, LastProTS)
            If tbllogs Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsShiftAnalysis Class : Function : getProcessedRecords :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tbllogs
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsShiftAnalysis Class : Function : getProcessedRecords ex:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the parameter rows that hold InSlot and OutSlot. Unlike most wrappers, it sets
    ''' ErrorLog without writing to the error handler.
    ''' </summary>
    Private Function GetSysParams() As DataTable
        Try
            ClearErrors()
            Dim tblSysParams As DataTable = objFenrotoDataHalper.GetSysParams()
            If tblSysParams Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return tblSysParams
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the shift time records already stored for this employee, date and registration id;
    ''' SaveShiftTM searches these rows to choose between an update and an insert.
    ''' </summary>
    Private Function GetShiftTimeRecord(vEmpId As Integer, vShiftDate As Date, vAttRegId As Integer) As DataTable
        Try
            ClearErrors()
            Dim dtShiftTM As DataTable = objFenrotoDataHalper.GetShiftTimeRecord(vEmpId, CType(vShiftDate.ToString("yyyy-MM-dd"), Date), vAttRegId)
            If dtShiftTM Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsShiftAnalysis Class : Function : GetShiftTimeRecord :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return dtShiftTM
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShiftTimeRecord : " & ex.Message
            objerr.GetErrorMessage("clsShiftAnalysis Class : Function : GetShiftTimeRecord :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every variable shift row for the constructor's BranchId as an array, through Select
    ''' with no filter; these rows are fallback shifts.
    ''' </summary>
    Private Function GetVariableByBranch() As DataRow()
        Try
            ClearErrors()
            Dim tblvBranch As DataTable = objFenrotoDataHalper.GetVariableShiftBranchId(BranchId)
            If tblvBranch Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return tblvBranch.Select
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftAnalysis -> GetVariableByBranch: " & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Passes the weekday name of vProcDate, formatted with "dddd" under the current culture, so
    ''' the helper receives a name such as Monday rather than a date.
    ''' </summary>
    Private Function GetBranchDayShift(vBranchId As Integer, vProcDate As Date) As DataRow()
        Try
            ClearErrors()
            Dim tblBDay As DataTable = objFenrotoDataHalper.GetBranchDayShift(vBranchId, vProcDate.ToString("dddd"))
            If tblBDay Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return tblBDay.Select
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftAnalysis -> GetBranchDayShift: " & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Used when reprocessing late dates for accounts other than 232; it filters punches by the
    ''' branch passed in.
    ''' </summary>
    Private Function getProcessedRecordsWithBranch(ByVal vEmpId As Integer, ByVal LastProTS As Date, ByVal vABranchId As Integer) As DataTable
        Try
            ClearErrors()
            Dim tbllogs As DataTable = objFenrotoDataHalper.GetProcessedRecordsByABranch(vEmpId, LastProTS, vABranchId)
            If tbllogs Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsShiftAnalysis Class : Function : getProcessedRecordsWithBranch :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tbllogs
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftAnalysis --> getProcessedRecordsWithBranch " & ex.Message
            objerr.GetErrorMessage("clsShiftAnalysis Class : Function : getProcessedRecordsWithBranch ex:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Passes the registration id to the helper's GetProcessedRecordsByBranch. Late dates use it
    ''' for account 232 in reprocess mode and for every account outside reprocess mode.
    ''' </summary>
    Private Function getProcessedRecordsWithAttRegId(ByVal vEmpId As Integer, ByVal LastProTS As Date, ByVal vAttRegId As Integer) As DataTable
        Try
            ClearErrors()
            Dim tbllogs As DataTable = objFenrotoDataHalper.GetProcessedRecordsByBranch(vEmpId, LastProTS, vAttRegId)
            If tbllogs Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsShiftAnalysis Class : Function : getProcessedRecordsWithAttRegId :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tbllogs
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftAnalysis --> getProcessedRecordsWithAttRegId " & ex.Message
            objerr.GetErrorMessage("clsShiftAnalysis Class : Function : getProcessedRecordsWithAttRegId ex:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the full analysis for the constructor's employee and date, returning False as soon as a
    ''' step fails. The order matters because each step feeds the next: parameters and branch flags,
    ''' then shifts, punches and stored records, then a pass over matching shifts, a second pass
    ''' over leftover punches, and finally hours. Exceptions, including those thrown on purpose for
    ''' helper errors, land in the Catch and become ErrorLog text.
    ''' </summary>
    Public Function ShiftAnalysisTM() As Boolean
        Try
            ClearErrors()
            Dim tblSysParams As DataTable = GetSysParams()
            If tblSysParams Is Nothing Then
                Return False
            End If
            ' BrId is used only to read the branch flag below. A result of 0 stops the run and is
            ' logged, either with the helper's error or as an invalid branch, but ErrorFlag is not
            ' set.
            Dim BrId As Integer = objFenrotoDataHalper.GetBranchIdByEmpId(EmployeeId)
            If BrId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    objerr.GetErrorMessage("clsShiftAnalysis : Function :ShiftAnalysisTM  :-EmployeeId='" & EmployeeId & "' Error :" & objFenrotoDataHalper.ErrorLog & "", vAccountId)
                    Return False
                Else
                    objerr.GetErrorMessage("clsShiftAnalysis : Function :ShiftAnalysisTM  :-EmployeeId='" & EmployeeId & "' Error : Invalid Branch", vAccountId)
                    Return False
                End If
            End If
            ' A value of 0 is accepted unless the helper also set its error flag. This value
            ' decides the second pass over leftover punches: 0 always runs it, 2 runs it only when
            ' CheckValidShift returns False, and any other value skips it.
            Dim PWOS As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(BrId)
            If PWOS = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' Read for the constructor's BranchId. For account 232, a value of 0 makes the
            ' fallback come from the employee's assigned shifts or the branch's weekday shifts
            ' instead of variable branch shifts.
            Dim Visibility As Integer = objFenrotoDataHalper.CheckVisibilityStatus(BranchId)
            If Visibility = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            'Fetching Shift defined for employee for the date
            Dim tblEShift As DataTable = GetEmployeeShift(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date))
            ' Nothing means the shift query failed or returned no table. An empty table is allowed
            ' and leads to the fallback shifts further down.
            If tblEShift Is Nothing Then
                Return False
            End If
            'Fetching Unprocessed TM records from system
            If ProcessDate.Date > vCurDate.Date Then
                ' Reached only when ProcessDate is after vCurDate. In reprocess mode, account 232
                ' filters punches by registration id and other accounts filter by branch; outside
                ' reprocess mode, every account filters by registration id.
                If vProcMode = "Reprocess" Then
                    If vAccountId = 232 Then
                        tblTM = getProcessedRecordsWithAttRegId(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), AttRegId)
                    Else
                        tblTM = getProcessedRecordsWithBranch(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), BranchId)
                    End If

                Else
                    tblTM = getProcessedRecordsWithAttRegId(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), AttRegId)
                End If
            Else
                ' Dates on or before vCurDate use the query keyed only by employee and date.
                tblTM = getProcessedRecords(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date))
            End If
            If tblTM Is Nothing Then
                Return False
            End If
            'Fetching Record from ShiftTimeRecord
            Dim dtShiftTM As DataTable = GetShiftTimeRecord(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), AttRegId)
            ' Without the stored records the run stops, because SaveShiftTM needs them to tell
            ' updates from inserts.
            If dtShiftTM Is Nothing Then
                Return False
            End If
            'Fetching Slot variable
            Dim InSlot As Integer = 0, OutSlot As Integer = 0
            ' If the parameter table has several rows, the last row's slots win. With no rows both
            ' slots stay 0, so windows open exactly at the shift start and out-times get no late
            ' tolerance.
            For Each rowSysParams As DataRow In tblSysParams.Rows
                InSlot = Convert.ToInt32(rowSysParams("InSlot"))
                OutSlot = Convert.ToInt32(rowSysParams("OutSlot"))
            Next
            'Validating Shift---- Start here...
            Dim ShRows As DataRow()
            ' Taken together, the four OR branches keep assignments whose StartDate to EndDate
            ' range contains the process date, or that start or end on it. Rows are sorted by
            ' SInTime, so shifts are analysed earliest first.
            ShRows = tblEShift.Select("((EndDate <= '" & ProcessDate.ToString("yyyy-MM-dd") & "' AND EndDate >='" & ProcessDate.ToString("yyyy-MM-dd") & "') or (EndDate >= '" & ProcessDate.ToString("yyyy-MM-dd") & "' AND StartDate <='" & ProcessDate.ToString("yyyy-MM-dd") & "') or (StartDate <= '" & ProcessDate.ToString("yyyy-MM-dd") & "'  AND EndDate >='" & ProcessDate.ToString("yyyy-MM-dd") & "' ) or (StartDate >= '" & ProcessDate.ToString("yyyy-MM-dd") & "'  AND StartDate <='" & ProcessDate.ToString("yyyy-MM-dd") & "'))", "SInTime")
            ' False means ShRows are the employee's own assignments, read through SInTime and
            ' SOutTime. True means fallback rows, read through InTime and OutTime, where each
            ' punch is saved as its own record.
            Dim DeBrShift As Boolean = False
            ' No assignment covers the date, so fallback shifts are used. For account 232 with
            ' Visibility 0, the rows from GetEmployeeShiftByDate232 come first, then the branch's
            ' weekday shifts if that query returns no rows.
            If ShRows.Length = 0 Then
                If vAccountId = 232 Then
                    If Visibility = 0 Then
                        Dim tblAssignedShift As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date))
                        If tblAssignedShift Is Nothing Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Else
                            If tblAssignedShift.Rows.Count > 0 Then
                                ShRows = tblAssignedShift.Select()
                            Else
                                ShRows = GetBranchDayShift(BranchId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date))
                            End If
                        End If
                    Else
                        ShRows = GetVariableByBranch()
                    End If
                Else
                    ShRows = GetVariableByBranch()
                End If
                ' Set even when ShRows came from the assigned-shift query, so those rows are also
                ' read through InTime and OutTime.
                DeBrShift = True
                If ShRows Is Nothing Then
                    Return False
                End If
            End If
            ' First pass. It removes the punches it assigns from tblTM, so the row count checked
            ' next counts only punches no shift claimed.
            Dim StatusAnalysisData As Boolean = AnalysisData(ShRows, DeBrShift, InSlot, OutSlot, tblEShift, dtShiftTM, BranchId)
            If StatusAnalysisData = False Then
                Return False
            End If
            ' Leftover punches are matched against fallback shifts, built exactly as in the
            ' fallback above, whether or not the first pass already used fallback rows.
            If tblTM.Rows.Count > 0 Then
                ShRows = Nothing
                If vAccountId = 232 Then
                    If Visibility = 0 Then
                        Dim tblAssignedShift As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date))
                        If tblAssignedShift Is Nothing Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Else
                            If tblAssignedShift.Rows.Count > 0 Then
                                ShRows = tblAssignedShift.Select()
                            Else
                                ShRows = GetBranchDayShift(BranchId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date))
                            End If
                        End If
                    Else
                        ShRows = GetVariableByBranch()
                    End If
                Else
                    ShRows = GetVariableByBranch()
                End If
                DeBrShift = True
                If ShRows Is Nothing Then
                    Return False
                End If
                ' In this pass DeBrShift is True, so each leftover punch inside a fallback window
                ' becomes its own record with its own shift id and defaulter value.
                If PWOS = 0 Then
                    StatusAnalysisData = AnalysisData(ShRows, DeBrShift, InSlot, OutSlot, tblEShift, dtShiftTM, BranchId)
                    If StatusAnalysisData = False Then
                        Return False
                    End If
                ElseIf PWOS = 2 Then
                    ' Under flag 2 the second pass runs only when this check returns False without
                    ' a helper error; a True result leaves the leftover punches unsaved here.
                    Dim pRes As Boolean = objFenrotoDataHalper.CheckValidShift(CType(ProcessDate.ToString("yyyy-MM-dd"), Date), EmployeeId)
                    If pRes = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Else
                            StatusAnalysisData = AnalysisData(ShRows, DeBrShift, InSlot, OutSlot, tblEShift, dtShiftTM, BranchId)
                            If StatusAnalysisData = False Then
                                Return False
                            End If
                        End If
                    End If
                End If
            End If

            'Deduct Total Hours and Earn Hours
            If AuxLog <> 1 Then

                ' In reprocess mode, booked hours are deducted before ProcessEmployeeHours
                ' recomputes them, and a failed deduction stops the run before the recompute.
                If vProcMode = "Reprocess" Then
                    Dim clsDT As New clsDeductTHourEHour(vAccountId)
                    Dim pRes As Boolean = clsDT.DeductTotalHoursEarnHour(EmployeeId, AttRegId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), "")
                    If pRes = False Then
                        If clsDT.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = clsDT.ErrorLog
                            objerr.GetErrorMessage("clsShiftAnalysis Class : Function :DeductTotalHoursEarnHour  :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If

                ' A False result fails the run; the error is copied here and logged only when the
                ' hours object set its own ErrorFlag.
                Dim pClsSTHP As New clsShiftTotalHoursProcess(vAccountId)
                Dim pPRes As Boolean = pClsSTHP.ProcessEmployeeHours(EmployeeId, AttRegId, BranchId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), vProcMode, 0)
                If pPRes = False Then
                    If pClsSTHP.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = pClsSTHP.ErrorLog
                        objerr.GetErrorMessage("clsShiftAnalysis Class : Function :ProcessEmployeeHours --> ProcessTotalHours  :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If

            End If
            ' When AuxLog is 1, the run comes here straight after the analysis passes and leaves
            ' hours untouched.
            Return True
        Catch ex As Exception
            ' These exceptions are stored in ErrorLog but not passed to the error handler.
            vErrorFlag = True
            vErrorLog = "ShiftAnalysisTM :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For each shift row, builds the shift window on ProcessDate and picks the tblTM punches
    ''' inside it. It stores shift time records and, for the employee's own shifts, break records
    ''' between consecutive punches. Used punches are removed from the shared tblTM, so a later
    ''' shift in ShRows, or the second pass, cannot claim them again.
    ''' </summary>
    Public Function AnalysisData(ByVal ShRows As DataRow(), ByVal vDeBrShift As Boolean, ByVal InSlot As Integer, ByVal OutSlot As Integer, ByVal tblEShift As DataTable, ByVal tblShiftTM As DataTable, ByVal vBranchId As Integer) As Boolean
        Try
            For Each rowShift As DataRow In ShRows
                Dim vShift_ShiftId As Integer = Convert.ToInt32(rowShift("ShiftId"))
                Dim csInTime As Date
                If vDeBrShift = True Then
                    ' The clock time is formatted and assigned back into a Date. Only its Hour and
                    ' Minute are read below, so seconds in the shift definition are ignored.
                    csInTime = Convert.ToDateTime(rowShift("InTime")).ToString("HH:mm:ss")
                Else
                    csInTime = Convert.ToDateTime(rowShift("SInTime")).ToString("HH:mm:ss")
                End If
                Dim csOutTime As Date
                If vDeBrShift = True Then
                    csOutTime = Convert.ToDateTime(rowShift("OutTime")).ToString("HH:mm:ss")
                Else
                    csOutTime = Convert.ToDateTime(rowShift("SOutTime")).ToString("HH:mm:ss")
                End If
                ' A PlusDay of 1 marks a shift that ends on the next calendar day.
                Dim csPlusDay As Integer = Convert.ToInt32(rowShift("PlusDay"))
                Dim dtShIn As Date = ProcessDate
                dtShIn = dtShIn.AddHours(csInTime.Hour)
                dtShIn = dtShIn.AddMinutes(csInTime.Minute)
                ' The window opens InSlot minutes before the shift start: with a 09:00 start and
                ' InSlot 30, punches from 08:30 on the process day qualify. The end is not widened
                ' here; OutSlot only tests the final out-time.
                Dim aShiftInTime1 As Date = dtShIn.AddMinutes(-InSlot)
                Dim dtShOut As Date = ProcessDate
                ' For example, a 22:00 to 06:00 shift with PlusDay 1 gives dtShIn at 22:00 on the
                ' process day and dtShOut at 06:00 the next day.
                If csPlusDay = 1 Then
                    dtShOut = dtShOut.AddDays(1)
                End If
                dtShOut = dtShOut.AddHours(csOutTime.Hour)
                dtShOut = dtShOut.AddMinutes(csOutTime.Minute)
                Dim aShiftOutTime1 As Date = dtShOut
                Dim tblInTimeRow As DataRow()
                ' Account 251 takes every remaining punch, whatever the window.
                If vAccountId = 251 Then
                    tblInTimeRow = tblTM.Select
                Else
                    ' A punch matches if its InTime falls in the widened window, or if it overlaps
                    ' the plain shift span. For shift 09:00 to 18:00 with InSlot 30, a punch from
                    ' 07:00 to 10:00 fails the first test but passes the second, because it ends
                    ' after 09:00 and starts before 18:00.
                    tblInTimeRow = tblTM.Select("(InTime>='" & aShiftInTime1.ToString("yyyy-MM-dd HH:mm:ss") & "' And InTime<='" & aShiftOutTime1.ToString("yyyy-MM-dd HH:mm:ss") & "') Or (OutTime>='" & dtShIn.ToString("yyyy-MM-dd HH:mm:ss") & "' And InTime<='" & dtShOut.ToString("yyyy-MM-dd HH:mm:ss") & "')")

                End If
                Dim dtMinInTime As Date
                Dim dtMaxOutTime As Date
                Dim tblShiftRows As DataRow() = Nothing

                If tblInTimeRow.Length > 0 Then
                    Dim DStatus As Integer = 0
                    Dim RecordCount As Integer = 0
                    ' For fallback rows, each punch is stored with the shift id, times, defaulter
                    ' value and branch from the punch row itself, not from the fallback shift.
                    If vDeBrShift = True Then 'Add Record to ShiftTR

                        For Each rowShTM As DataRow In tblInTimeRow
                            Dim vTM_ShiftId As Integer = Convert.ToInt32(rowShTM("Shift_id"))
                            Dim vDate As Date = Convert.ToDateTime(rowShTM("Date"))
                            Dim vInTime As Date = Convert.ToDateTime(rowShTM("InTime"))
                            Dim vOutTime As Date = Convert.ToDateTime(rowShTM("OutTime"))
                            Dim vDefaulter As Integer = Convert.ToInt32(rowShTM("Defaulter"))
                            Dim vApprovedSts As Integer = Convert.ToInt32(rowShTM("Approved"))
                            Dim vValidEntry As Integer = Convert.ToInt32(rowShTM("ValidEntry"))
                            Dim vChangeStatusId As Integer = Convert.ToInt32(rowShTM("ChangeStatusId"))
                            Dim vABranchId As Integer = Convert.ToInt32(rowShTM("BranchId"))
                            Dim StatusSaveShTr As Boolean = SaveShiftTM(vTM_ShiftId, vInTime, vOutTime, vDefaulter, tblShiftTM, vABranchId)
                            If StatusSaveShTr = False Then
                                Return False
                            End If
                        Next
                        ' A save failure returns before any punch of this shift is removed from
                        ' tblTM.
                        For Each rowRemove As DataRow In tblInTimeRow
                            tblTM.Rows.Remove(rowRemove)
                        Next

                    Else
                        ' Drops punches that belong to an earlier shift, such as an overnight
                        ' shift from the previous day, and returns the rest as rows of a copied
                        ' table.
                        tblShiftRows = ValidateShiftTR(tblInTimeRow, dtShIn, dtShOut, tblEShift)
                        If tblShiftRows Is Nothing Then
                            Return False
                        End If
                        ' Every punch in the window leaves tblTM, including those ValidateShiftTR
                        ' dropped. tblShiftRows stays usable because it belongs to the copy.
                        For Each rowRemove As DataRow In tblInTimeRow
                            tblTM.Rows.Remove(rowRemove)
                        Next
                        ' The record runs from the first remaining row's InTime to the last row's
                        ' OutTime, in the order the rows were selected from tblTM.
                        RecordCount = tblShiftRows.Count
                        dtMinInTime = Convert.ToDateTime(tblShiftRows(0)("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        dtMaxOutTime = Convert.ToDateTime(tblShiftRows(RecordCount - 1)("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        Dim vTM_BranchId As Integer = Convert.ToInt32(tblShiftRows(0)("BranchId"))
                        ' An in-time equal to the sentinel compared here is treated as a missing
                        ' punch-in.
                        If dtMinInTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                            DStatus = 8
                        End If
                        ' The strings run from year down to second, so comparing them compares
                        ' times. Status 9 is chosen when the out-time is the sentinel, later than
                        ' the shift end plus OutSlot, or earlier than the shift end; otherwise the
                        ' status is 0. With an 18:00 end and OutSlot 60, an out-time of 18:45
                        ' gives 0, while 19:15 or 17:50 gives 9.
                        If dtMaxOutTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Or dtMaxOutTime.ToString("yyyy-MM-dd HH:mm:ss") > aShiftOutTime1.AddMinutes(OutSlot).ToString("yyyy-MM-dd HH:mm:ss") Or dtMaxOutTime.ToString("yyyy-MM-dd HH:mm:ss") < aShiftOutTime1.ToString("yyyy-MM-dd HH:mm:ss") Then
                            DStatus = 9
                        Else
                            DStatus = 0
                        End If
                        ' An employee shift produces a single record, with the shift's own id and
                        ' the branch of the first remaining punch.
                        Dim StatusSaveShTr As Boolean = SaveShiftTM(vShift_ShiftId, dtMinInTime, dtMaxOutTime, DStatus, tblShiftTM, vTM_BranchId)
                        If StatusSaveShTr = False Then
                            Return False
                        End If
                    End If
                    If vDeBrShift = False Then
                        ' The record just saved is looked up by employee, registration, shift,
                        ' date, span and branch, so break rows can be attached to its id.
                        Dim ShiftTmId As Integer = objFenrotoDataHalper.GetShiftTimeRecordId(EmployeeId, AttRegId, vShift_ShiftId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), CType(dtMinInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(dtMaxOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), Convert.ToInt32(tblShiftRows(0)("BranchId")))
                        ' An id of 0 without a helper error does not stop the method; the id is
                        ' passed on to the delete and break calls.
                        If ShiftTmId = 0 Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsShiftAnalysis Class : Function : GetShiftTimeRecordId :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If
                        ' Existing breaks for this record are deleted before new ones are written,
                        ' so a repeated run replaces them instead of adding to them.
                        Dim StatusDelete As Boolean = objFenrotoDataHalper.DeleteBreakTimeRecord(ShiftTmId)
                        If StatusDelete = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsShiftAnalysis Class : Function : DeleteBreakTimeRecord :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If
                        ' Each gap between one row's OutTime and the next row's InTime becomes a
                        ' break. Rows from 09:00 to 12:00 and 13:00 to 18:00 give one break from
                        ' 12:00 to 13:00; a single row gives none.
                        If tblShiftRows.Length > 1 Then
                            Dim iCount As Integer = 0
                            For Each dtRow As DataRow In tblShiftRows
                                ' Stops at the last row, which has no following row to pair with.
                                If iCount >= (RecordCount - 1) Then
                                    Exit For
                                End If
                                Dim btOut As Date = Convert.ToDateTime(dtRow("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                                Dim btIn As Date = Convert.ToDateTime(tblShiftRows(iCount + 1)("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                                iCount = iCount + 1
                                ' As with the other helper calls, only a False with the helper's
                                ' error flag set stops the method.
                                Dim StatusSaveBreakTime As Boolean = objFenrotoDataHalper.SaveBreakTM(ShiftTmId, 1, CType(btOut.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(btIn.ToString("yyyy-MM-dd HH:mm:ss"), Date), 0)
                                If StatusSaveBreakTime = False Then
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("clsShiftAnalysis Class : Function : DeleteBreakTimeRecord :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                                        Return False
                                    End If
                                End If
                            Next
                        End If
                    End If

                Else
                    ' Reached when no punch fell in this shift's window. Once tblTM is empty, the
                    ' remaining shifts have nothing to claim, so the loop ends.
                    If tblTM.Rows.Count = 0 Then
                        Exit For
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "AnalysisData :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores or updates one shift time record for ProcessDate by matching against the rows in
    ''' tblshiftTM. It tries in-time and out-time together first, then in-time alone, then out-time
    ''' alone. Every row the first successful lookup finds is updated by id; a new record is
    ''' inserted only when all three lookups find nothing.
    ''' </summary>
    Private Function SaveShiftTM(vShiftId As Integer, AInTime As Date, AOutTime As Date, DSatatus As Integer, tblshiftTM As DataTable, vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            ' For example, a stored 09:00 to 17:00 record and a new 09:00 to 18:00 span fail this
            ' exact match. They meet the in-time match below, so the stored row is updated to end
            ' at 18:00.
            Dim Rows As DataRow() = tblshiftTM.Select("Date='" & ProcessDate.ToString("yyyy-MM-dd") & "' And InTime='" & AInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & AOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
            If Rows.Length = 0 Then
                Dim Rows1 As DataRow() = tblshiftTM.Select("Date='" & ProcessDate.ToString("yyyy-MM-dd") & "' And InTime='" & AInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                If Rows1.Length = 0 Then
                    Dim Rows2 As DataRow() = tblshiftTM.Select("Date='" & ProcessDate.ToString("yyyy-MM-dd") & "' And OutTime='" & AOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                    If Rows2.Length = 0 Then
                        Dim Res As Boolean = objFenrotoDataHalper.StoreShiftTimeRecord(EmployeeId, AttRegId, vShiftId, CType(ProcessDate.ToString("yyyy-MM-dd"), Date), CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), DSatatus, 1, vBranchId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date))
                        If Res = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsShiftAnalysis Class : Function : StoreShiftTimeRecord :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If
                    Else
                        For Each row As DataRow In Rows2
                            Dim id As Integer = row("id")
                            Dim Res As Boolean = objFenrotoDataHalper.UpdateShiftTimeRecord(id, vShiftId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), DSatatus, 1, vBranchId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date))
                            If Res = False Then
                                If objFenrotoDataHalper.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("clsShiftAnalysis Class : Function : UpdateShiftTimeRecord :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                                    Return False
                                End If
                            End If
                        Next
                    End If

                Else
                    For Each row As DataRow In Rows1
                        Dim id As Integer = row("id")
                        Dim Res As Boolean = objFenrotoDataHalper.UpdateShiftTimeRecord(id, vShiftId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), DSatatus, 1, vBranchId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date))
                        If Res = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsShiftAnalysis Class : Function : UpdateShiftTimeRecord :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If
                    Next
                End If

            Else
                For Each row As DataRow In Rows
                    Dim id As Integer = row("id")
                    Dim Res As Boolean = objFenrotoDataHalper.UpdateShiftTimeRecord(id, vShiftId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), DSatatus, 1, vBranchId, CType(AInTime.ToString("yyyy-MM-dd HH:mm:ss"), Date), CType(AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), Date))
                    If Res = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsShiftAnalysis Class : Function : UpdateShiftTimeRecord :-EmployeeId='" & EmployeeId & "' Error :" & vErrorLog, vAccountId)
                            Return False
                        End If
                    End If
                Next
            End If
            ' True also covers helper calls that returned False without setting their error flag.
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "SaveShiftTM : " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes the punches in a shift window and removes those that start before this shift and fall
    ''' inside another shift. That other shift is either an overnight shift assigned for the
    ''' previous day or a shift assigned for today that ends before this one starts. csInTime
    ''' arrives as the full start date-time from AnalysisData.
    ''' </summary>
    Private Function ValidateShiftTR(ByVal IRows As DataRow(), ByVal csInTime As Date, ByVal csOutTime As Date, ByVal tblShift As DataTable) As DataRow()
        Try
            ' Selects assignments covering the previous day with PlusDay 1, that is, overnight
            ' shifts that started yesterday and end today.
            Dim DRY1 As DataRow() = tblShift.Select("((EndDate <= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "' AND EndDate >='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "')  or (EndDate >= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "' AND StartDate <='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "')  or (StartDate <= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "'  AND EndDate >='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "' )  or (StartDate >= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "'  AND StartDate <='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "'))  And PlusDay=1")
            ' Selects assignments covering today whose SOutTime is earlier than this shift's clock
            ' start, that is, shifts finished before this one begins.
            Dim DRY1s As DataRow() = tblShift.Select("((EndDate <= '" & ProcessDate.ToString("yyyy-MM-dd") & "' AND EndDate >='" & ProcessDate.ToString("yyyy-MM-dd") & "')  or (EndDate >= '" & ProcessDate.ToString("yyyy-MM-dd") & "' AND StartDate <='" & ProcessDate.ToString("yyyy-MM-dd") & "')  or (StartDate <= '" & ProcessDate.ToString("yyyy-MM-dd") & "'  AND EndDate >='" & ProcessDate.ToString("yyyy-MM-dd") & "' )  or (StartDate >= '" & ProcessDate.ToString("yyyy-MM-dd") & "'  AND StartDate <='" & ProcessDate.ToString("yyyy-MM-dd") & "'))  And SOutTime<'" & csInTime.ToString("HH:mm:ss") & "'")
            ' The upper bound is the combined length minus one, so the array holds both sets
            ' exactly; with both sets empty it is an empty array.
            Dim RowsArr As DataRow() = New DataRow(DRY1.Length + DRY1s.Length - 1) {}
            DRY1.CopyTo(RowsArr, 0)
            DRY1s.CopyTo(RowsArr, DRY1.Length)
            Dim tblTM As DataTable
            ' The punches are copied into a new local table that hides the tblTM field, so
            ' removals here leave the field's rows for AnalysisData to remove.
            tblTM = IRows.CopyToDataTable
            ' Iterating a Select snapshot allows rows to be removed from the copy inside the loop.
            For Each rowTr As DataRow In tblTM.Select
                ' Only punches that start before this shift's start can be removed.
                If Convert.ToDateTime(rowTr("InTime")).CompareTo(csInTime) < 0 Then
                    For Each rowSh As DataRow In RowsArr
                        Dim nShiftInTime As Date
                        ' An overnight shift's start goes on the previous day; its end, like every
                        ' shift's end here, goes on ProcessDate.
                        If rowSh("PlusDay") = 1 Then
                            nShiftInTime = ProcessDate.AddDays(-1)
                        Else
                            nShiftInTime = ProcessDate
                        End If
                        nShiftInTime = nShiftInTime.AddHours(Convert.ToDateTime(rowSh("SInTime")).Hour)
                        nShiftInTime = nShiftInTime.AddMinutes(Convert.ToDateTime(rowSh("SInTime")).Minute)
                        Dim nShiftOutTime As Date
                        nShiftOutTime = ProcessDate
                        nShiftOutTime = nShiftOutTime.AddHours(Convert.ToDateTime(rowSh("SOutTime")).Hour)
                        nShiftOutTime = nShiftOutTime.AddMinutes(Convert.ToDateTime(rowSh("SOutTime")).Minute)
                        ' Take yesterday's 22:00 to 06:00 shift: it spans from 22:00 on the
                        ' previous day to 06:00 today. A 05:30 punch checked for today's 09:00
                        ' shift lies inside it and is dropped, while a punch at 08:40 is not
                        ' dropped by that shift.
                        If nShiftInTime.CompareTo(Convert.ToDateTime(rowTr("InTime"))) <= 0 And nShiftOutTime.CompareTo(Convert.ToDateTime(rowTr("InTime"))) > 0 Then
                            tblTM.Rows.Remove(rowTr)
                            Exit For
                        End If
                    Next
                End If
            Next
            ' The array may be empty when every punch was dropped.
            Dim tblShTR As DataRow() = tblTM.Select
            Return tblShTR
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ValidateShiftTR : " & ex.Message
            Return Nothing
        End Try
    End Function
End Class
