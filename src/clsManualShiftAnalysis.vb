''' <summary>
''' Turns an employee's punch records for a day into shift time records and breaks, and computes
''' running daily and weekly hour totals from JSON input. ManualShiftAnalysisTM and
''' ManualShiftAnalysisTMShift delete old results and load punches into the shared tblTM field
''' branch by branch. They then place those punches into roster shifts, and then into variable
''' shifts, through AnalysisData and ValidateShiftTR, and finally hand off to the hours process.
''' DailyRunningTotal and WeeklyRunningTotal build pair tables from JSON, and CalculateRunningTotal
''' runs them through AnalysisDataRunning into the shared tblShTimeRecord without writing to the
''' database. Most helpers reset ErrorFlag and ErrorLog on entry, so both describe only the latest
''' failure.
''' </summary>
Public Class clsManualShiftAnalysis
    ''' <summary>
    ''' Data-access object for every read and write in this class; after a failed call, its own
    ''' ErrorFlag and ErrorLog are copied into this class's fields.
    ''' </summary>
    Private objFenrotoDataHalper As FENROTODataHelper
    ''' <summary>
    ''' Receives formatted failure text together with vAccountId through GetErrorMessage; only some
    ''' failure paths call it, and the outer Catch blocks of the public methods do not.
    ''' </summary>
    Private objerr As New ErrorHandler.ErrorHandlerClass
    ''' <summary>
    ''' Parses the JSON date and time strings in the running-total methods, through StoreDate and
    ''' StoreTime.
    ''' </summary>
    Private ObjComm As Common.clsComman
    ''' <summary>
    ''' Supplies the employees of a branch, as XML input, for GetBranchHourDateWiseTable.
    ''' </summary>
    Private objEmp As Employees.Employee
    ''' <summary>
    ''' Punch records for the employee and day under analysis. The two ManualShiftAnalysis methods
    ''' reload it for each branch, and AnalysisData consumes it by removing each row it places into
    ''' a shift, so what remains after one pass is all that the next pass can still place.
    ''' AnalysisData reads this field directly, so it must be loaded before that public method is
    ''' called.
    ''' </summary>
    Private tblTM As DataTable
    ''' <summary>
    ''' Account id passed to every helper object and to the error logger; account 251 also skips the
    ''' time-window filter in AnalysisData and AnalysisDataRunning.
    ''' </summary>
    Private vAccountId As Integer
    Private vErrorLog As String
    Private vErrorFlag As Boolean
    ''' <summary>
    ''' Cut-off compared with the processing date. Days before it are analysed only under the
    ''' caller's branch, with punches fetched without a branch filter. Later days are analysed under
    ''' the employee's auxiliary branches, with punches fetched per branch.
    ''' </summary>
    Private vCurDate As New Date(2013, 7, 30)
    ''' <summary>
    ''' In-memory shift time records written by AnalysisDataRunning; CalculateRunningTotal replaces
    ''' it with a new empty table on each call, so one day's records never carry into the next.
    ''' </summary>
    Private tblShTimeRecord As DataTable = Nothing
    '---------------------------------------------------------------------
    'Initialises the Class with accountid
    '---------------------------------------------------------------------
    Public Sub New(ByVal AccountId As Integer)
        ' All helper objects are built here, so any method can be called right after construction;
        ' only tblTM needs loading before AnalysisData is used directly.
        vAccountId = AccountId
        objFenrotoDataHalper = New FENROTODataHelper(vAccountId)
        ObjComm = New Common.clsComman(vAccountId)
        objEmp = New Employees.Employee(AccountId)
    End Sub
    ''' <summary>
    ''' Holds the text of the latest failure: either the data layer's own log, copied over, or an
    ''' exception message prefixed with the method name.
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
    ''' Called on entry by most helpers and by every public entry point, so a caller must read
    ''' ErrorFlag and ErrorLog straight after a failure, before any further call clears them.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
    '---------------------------------------------------------------------
    'Get Employee Shift
    '---------------------------------------------------------------------
    Private Function GetEmployeeShift(ByVal vEmpId As Integer, ByVal vShiftDate As Date, ByVal vBranchId As Integer) As DataTable
        ' Asks the data layer for the employee's shift rows for a date and branch, sending the
        ' date as yyyy-MM-dd text. Nothing is returned both when the call fails and when it yields
        ' no table; only the data layer's ErrorFlag tells the two apart, and callers stop in
        ' either case.
        Try
            ClearErrors()
            Dim tblShift As DataTable
            tblShift = objFenrotoDataHalper.GetEmpShiftByDateBranch(vEmpId, vShiftDate.ToString("yyyy-MM-dd"), vBranchId)
            If tblShift Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : GetEmployeeShift:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tblShift
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis GetEmployeeShift: " & ex.Message
            objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : GetEmployeeShift:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every row of the branch's variable-shift table as an array, the form that
    ''' AnalysisData and AnalysisDataRunning iterate. These rows are read through their InTime and
    ''' OutTime columns rather than the roster's SInTime and SOutTime, which is why callers pass
    ''' True as the variable flag alongside them.
    ''' </summary>
    Private Function GetVariableByBranch(ByVal BranchId As Integer) As DataRow()
        Try
            ClearErrors()
            Dim tblVariableTime As DataTable
            tblVariableTime = objFenrotoDataHalper.GetVariableShiftBranchId(BranchId)
            If tblVariableTime Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                ' Select with no filter returns all rows; an empty table gives an empty array
                ' rather than Nothing, and callers then simply find no shift to match.
                Return tblVariableTime.Select
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis -> GetVariableByBranch: " & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup and error handling as GetVariableByBranch, but it returns the DataTable itself
    ''' instead of its rows.
    ''' </summary>
    Private Function GetVariableByBranchTable(ByVal BranchId As Integer) As DataTable
        Try
            ClearErrors()
            Dim tblVariableTime As DataTable
            tblVariableTime = objFenrotoDataHalper.GetVariableShiftBranchId(BranchId)
            If tblVariableTime Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return tblVariableTime
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis -> GetVariableByBranchTable: " & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the employee's punch records for the day with no branch filter; used for days before
    ''' vCurDate, when all punches are analysed under the caller's single branch. Callers pass
    ''' yyyy-MM-dd text, which VB converts to the Date parameter.
    ''' </summary>
    Private Function getProcessedRecordsNoBranch(ByVal vEmpId As Integer, ByVal LastProTS As Date) As DataTable
        Try
            ClearErrors()
            Dim tblTM As DataTable
            tblTM = objFenrotoDataHalper.getProcessedRecords(vEmpId, LastProTS)
            If tblTM Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : getProcessedRecordsNoBranch :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tblTM
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : getProcessedRecordsNoBranch ex:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Branch-filtered counterpart used for days on or after vCurDate; it is called once per
    ''' auxiliary branch, so each branch's punches are matched only against that branch's shifts.
    ''' </summary>
    Private Function getProcessedRecords(ByVal vEmpId As Integer, ByVal LastProTS As Date, ByVal vBranchId As Integer) As DataTable
        Try
            ClearErrors()
            Dim tblTM As DataTable
            tblTM = objFenrotoDataHalper.GetProcessedRecordsByABranch(vEmpId, LastProTS, vBranchId)
            If tblTM Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : getProcessedRecords :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tblTM
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis --> getProcessedRecords" & ex.Message
            objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : getProcessedRecords ex:-EmployeeId='" & vEmpId & "' Error :" & ex.Message, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the parameter table that supplies InSlot and OutSlot, the minute tolerances that widen
    ''' a shift's start window (InSlot) and bound an accepted late finish (OutSlot).
    ''' </summary>
    Private Function GetSysParams() As DataTable
        Try
            ClearErrors()
            Dim tblSysParams As DataTable
            tblSysParams = objFenrotoDataHalper.GetSysParams()
            If tblSysParams Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return tblSysParams
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis --> GetSysParams" & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the employee's branch rows for the day; callers read only their BranchId column and
    ''' replace a null BranchId with the primary branch.
    ''' </summary>
    Private Function GetEmpAuxBranch(ByVal vEmpId As Integer, ByVal vTrDate As Date) As DataTable
        Try
            ClearErrors()
            Dim tblEmpAuxBr As DataTable = objFenrotoDataHalper.GetEmpAuxBrByTr(vEmpId, vTrDate.ToString("yyyy-MM-dd"))
            If tblEmpAuxBr Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return tblEmpAuxBr
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis --> GetEmpAuxBranch :" & ex.Message
            Return Nothing
        End Try
    End Function
    '------------------------------------------------------------------------
    'Function is used to get the shift analysis according to day and night shift
    ' and also according to branch change.
    '------------------------------------------------------------------------
    Public Function ManualShiftAnalysisTM(ByVal vEmpId As Integer, ByVal vProDate As Date, ByVal vPBranchId As Integer, ByVal VattRegId As Integer, ByVal vProcMode As String) As Boolean
        ' Re-analyses one attendance register. Earlier break and shift time records for VattRegId
        ' are deleted first; punches are then placed into shifts branch by branch, and the hours
        ' process finally runs over the stored records. A False from any step stops the run at
        ' once and leaves whatever was already deleted or saved in place; True means every step
        ' succeeded.
        Try
            ClearErrors()
            Dim tblSysParams As DataTable
            tblSysParams = GetSysParams()
            If tblSysParams Is Nothing Then
                Return False
            End If
            Dim InSlot As Integer = 0
            Dim OutSlot As Integer = 0
            ' With several parameter rows the last one wins; with none, both tolerances stay 0 and
            ' the windows are the bare shift times.
            For Each dr As DataRow In tblSysParams.Rows
                InSlot = Convert.ToInt32(dr("InSlot"))
                OutSlot = Convert.ToInt32(dr("OutSlot"))
            Next
            ' Deleting first lets a rerun replace earlier results instead of adding to them;
            ' because both deletes run before any analysis, a later failure leaves the register
            ' without its old records.
            Dim Status As Boolean = objFenrotoDataHalper.DeleteBreakTRByAttRegId(VattRegId)
            If Status = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :ManualShiftAnalysisTM DeleteBreakTRByAttRegId :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Dim StatusSR As Boolean = objFenrotoDataHalper.DeleteSTRByAttRegId(VattRegId)
            If StatusSR = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :ManualShiftAnalysisTM DeleteSTRByAttRegId :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Before the cut-off, a one-row table holding the caller's branch is built by hand, so
            ' the loop below reads BranchId in the same way whichever source supplied the rows.
            Dim tblEmpAuxBr As New DataTable
            If vCurDate.Date > vProDate.Date Then
                With tblEmpAuxBr
                    .Columns.Add("EmpId").DataType = GetType(Integer)
                    .Columns.Add("BranchId").DataType = GetType(Integer)
                End With
                tblEmpAuxBr.Rows.Add(vEmpId, vPBranchId)
            Else
                tblEmpAuxBr = GetEmpAuxBranch(vEmpId, vProDate.ToString("yyyy-MM-dd"))
            End If

            ' An empty branch table is not an error: the loop runs zero times and processing goes
            ' straight on to the hours step.
            If tblEmpAuxBr Is Nothing Then Return False
            For Each dr As DataRow In tblEmpAuxBr.Rows
                ' IIf evaluates both arguments and returns Object, which is narrowed to Integer
                ' here; a null BranchId falls back to vPBranchId.
                Dim VBranch As Integer = IIf(IsDBNull(dr("BranchId")), vPBranchId, dr("BranchId"))
                If vCurDate.Date > vProDate.Date Then
                    ' tblTM is replaced for each branch, so punches left over from one branch
                    ' never reach the next; before the cut-off, the single hand-built row takes
                    ' every punch of the day whatever its branch.
                    tblTM = getProcessedRecordsNoBranch(vEmpId, vProDate.ToString("yyyy-MM-dd"))
                Else
                    tblTM = getProcessedRecords(vEmpId, vProDate.ToString("yyyy-MM-dd"), VBranch)
                End If
                If tblTM Is Nothing Then
                    Return False
                End If
                ' With no punches at this branch, nothing is saved for it and the loop moves on to
                ' the next branch.
                If tblTM.Rows.Count > 0 Then
                    Dim AuxEmpShift As DataTable = GetEmployeeShift(vEmpId, vProDate.ToString("yyyy-MM-dd"), VBranch)
                    If AuxEmpShift Is Nothing Then
                        Return False
                    End If
                    Dim VariableFlag As Boolean = False
                    ' The four OR'd clauses keep roster rows whose StartDate to EndDate range
                    ' contains the day, plus any row that starts or ends exactly on it. For day d,
                    ' a row running from d-3 to d+2 matches, while a row running from d+1 to d+5
                    ' fails every clause.
                    Dim FilEmpShift() As DataRow = AuxEmpShift.Select("((EndDate <= '" & vProDate.ToString("yyyy-MM-dd") & "' AND EndDate >='" & vProDate.ToString("yyyy-MM-dd") & "') or (EndDate >= '" & vProDate.ToString("yyyy-MM-dd") & "' AND StartDate <='" & vProDate.ToString("yyyy-MM-dd") & "') or (StartDate <= '" & vProDate.ToString("yyyy-MM-dd") & "'  AND EndDate >='" & vProDate.ToString("yyyy-MM-dd") & "' ) or (StartDate >= '" & vProDate.ToString("yyyy-MM-dd") & "'  AND StartDate <='" & vProDate.ToString("yyyy-MM-dd") & "'))")
                    'Populate Shift Rows
                    If FilEmpShift.Length = 0 Then
                        ' When no roster row covers the day, the branch's variable shifts are used
                        ' instead, and VariableFlag tells AnalysisData to read their InTime and
                        ' OutTime columns.
                        FilEmpShift = GetVariableByBranch(VBranch)
                        VariableFlag = True
                        If FilEmpShift Is Nothing Then
                            Return False
                        End If
                    End If
                    ' AnalysisData removes from tblTM each punch it places, so the count checked
                    ' next is only what the first pass could not match.
                    Dim f As Boolean = AnalysisData(FilEmpShift, VariableFlag, InSlot, OutSlot, AuxEmpShift, VBranch, vEmpId, vProDate.ToString("yyyy-MM-dd"), VattRegId)
                    If f = False Then Return False
                    ' Punches left over get a second pass against the branch's variable shifts,
                    ' each stored as a record of its own; when the first pass already used
                    ' variable shifts, the same windows are tried again.
                    If tblTM.Rows.Count > 0 Then
                        FilEmpShift = Nothing
                        FilEmpShift = GetVariableByBranch(VBranch)
                        VariableFlag = True
                        If FilEmpShift Is Nothing Then
                            Return False
                        End If
                        f = AnalysisData(FilEmpShift, VariableFlag, InSlot, OutSlot, AuxEmpShift, VBranch, vEmpId, vProDate.ToString("yyyy-MM-dd"), VattRegId)
                        If f = False Then Return False
                    End If
                End If
            Next
                ' Only in Reprocess mode are deducted and earned hours recalculated, and this
                ' happens before the hours process runs.
                If vProcMode = "Reprocess" Then
                    Dim objD As New clsDeductTHourEHour(vAccountId)
                    Dim DStatus As Boolean = objD.DeductTotalHoursEarnHour(vEmpId, VattRegId, vProDate.ToString("yyyy-MM-dd"), "")
                    If DStatus = False Then
                        If objD.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objD.ErrorLog
                            objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :DeductTotalHoursEarnHour  :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If
                ' The hours process runs even when no branch had any punches, and it is given the
                ' caller's primary branch vPBranchId rather than any auxiliary branch.
                Dim objSTH As New clsShiftTotalHoursProcess(vAccountId)
                Dim Sstatus As Boolean = objSTH.ProcessEmployeeHours(vEmpId, VattRegId, vPBranchId, vProDate.ToString("yyyy-MM-dd"), vProcMode, 1)
                If Sstatus = False Then
                    If objSTH.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objSTH.ErrorLog
                        objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :ProcessEmployeeHours   :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ManualShiftAnalysisTM :" & ex.Message
            Return False
        End Try
    End Function
    '------------------------------------------------------------------------
    'Function is used to get the shift analysis according to day and night shift
    ' and also according to branch change.
    '------------------------------------------------------------------------
    Public Function ManualShiftAnalysisTMShift(ByVal vEmpId As Integer, ByVal vProDate As Date, ByVal vPBranchId As Integer, ByVal VattRegId As Integer, ByVal vProcMode As String) As Boolean
        ' Follows ManualShiftAnalysisTM step for step: delete, branch loop, two AnalysisData
        ' passes and optional deduction. Because that flow is repeated here rather than shared, a
        ' change to the matching rules must be made in both methods.
        Try
            ClearErrors()
            Dim tblSysParams As DataTable
            tblSysParams = GetSysParams()
            If tblSysParams Is Nothing Then
                Return False
            End If
            Dim InSlot As Integer = 0
            Dim OutSlot As Integer = 0
            For Each dr As DataRow In tblSysParams.Rows
                InSlot = Convert.ToInt32(dr("InSlot"))
                OutSlot = Convert.ToInt32(dr("OutSlot"))
            Next
            Dim Status As Boolean = objFenrotoDataHalper.DeleteBreakTRByAttRegId(VattRegId)
            If Status = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :ManualShiftAnalysisTM DeleteBreakTRByAttRegId :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Dim StatusSR As Boolean = objFenrotoDataHalper.DeleteSTRByAttRegId(VattRegId)
            If StatusSR = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :ManualShiftAnalysisTM DeleteSTRByAttRegId :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Same cut-off switch as in ManualShiftAnalysisTM: before vCurDate only the caller's
            ' branch is analysed, with punches fetched without a branch filter.
            Dim tblEmpAuxBr As New DataTable
            If vCurDate.Date > vProDate.Date Then
                With tblEmpAuxBr
                    .Columns.Add("EmpId").DataType = GetType(Integer)
                    .Columns.Add("BranchId").DataType = GetType(Integer)
                End With
                tblEmpAuxBr.Rows.Add(vEmpId, vPBranchId)
            Else
                tblEmpAuxBr = GetEmpAuxBranch(vEmpId, vProDate.ToString("yyyy-MM-dd"))
            End If

            If tblEmpAuxBr Is Nothing Then Return False
            For Each dr As DataRow In tblEmpAuxBr.Rows
                Dim VBranch As Integer = IIf(IsDBNull(dr("BranchId")), vPBranchId, dr("BranchId"))
                If vCurDate.Date > vProDate.Date Then
                    tblTM = getProcessedRecordsNoBranch(vEmpId, vProDate.ToString("yyyy-MM-dd"))
                Else
                    tblTM = getProcessedRecords(vEmpId, vProDate.ToString("yyyy-MM-dd"), VBranch)
                End If
                If tblTM Is Nothing Then
                    Return False
                End If
                If tblTM.Rows.Count > 0 Then
                    Dim AuxEmpShift As DataTable = GetEmployeeShift(vEmpId, vProDate.ToString("yyyy-MM-dd"), VBranch)
                    If AuxEmpShift Is Nothing Then
                        Return False
                    End If
                    Dim VariableFlag As Boolean = False
                    Dim FilEmpShift() As DataRow = AuxEmpShift.Select("((EndDate <= '" & vProDate.ToString("yyyy-MM-dd") & "' AND EndDate >='" & vProDate.ToString("yyyy-MM-dd") & "') or (EndDate >= '" & vProDate.ToString("yyyy-MM-dd") & "' AND StartDate <='" & vProDate.ToString("yyyy-MM-dd") & "') or (StartDate <= '" & vProDate.ToString("yyyy-MM-dd") & "'  AND EndDate >='" & vProDate.ToString("yyyy-MM-dd") & "' ) or (StartDate >= '" & vProDate.ToString("yyyy-MM-dd") & "'  AND StartDate <='" & vProDate.ToString("yyyy-MM-dd") & "'))")
                    'Populate Shift Rows
                    If FilEmpShift.Length = 0 Then
                        FilEmpShift = GetVariableByBranch(VBranch)
                        VariableFlag = True
                        If FilEmpShift Is Nothing Then
                            Return False
                        End If
                    End If
                    Dim f As Boolean = AnalysisData(FilEmpShift, VariableFlag, InSlot, OutSlot, AuxEmpShift, VBranch, vEmpId, vProDate.ToString("yyyy-MM-dd"), VattRegId)
                    If f = False Then Return False
                    If tblTM.Rows.Count > 0 Then
                        FilEmpShift = Nothing
                        FilEmpShift = GetVariableByBranch(VBranch)
                        VariableFlag = True
                        If FilEmpShift Is Nothing Then
                            Return False
                        End If
                        f = AnalysisData(FilEmpShift, VariableFlag, InSlot, OutSlot, AuxEmpShift, VBranch, vEmpId, vProDate.ToString("yyyy-MM-dd"), VattRegId)
                        If f = False Then Return False
                    End If
                End If
            Next
                If vProcMode = "Reprocess" Then
                    Dim objD As New clsDeductTHourEHour(vAccountId)
                    Dim DStatus As Boolean = objD.DeductTotalHoursEarnHour(vEmpId, VattRegId, vProDate.ToString("yyyy-MM-dd"), "")
                    If DStatus = False Then
                        If objD.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objD.ErrorLog
                            objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :DeductTotalHoursEarnHour  :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If
                Dim objSTH As New clsShiftTotalHoursProcess(vAccountId)
                ' Apart from log text, this call is the only step that differs from
                ' ManualShiftAnalysisTM, which calls ProcessEmployeeHours with an extra argument
                ' of 1.
                Dim Sstatus As Boolean = objSTH.ProcessEmployeeHoursShift(vEmpId, VattRegId, vPBranchId, vProDate.ToString("yyyy-MM-dd"), vProcMode)
                If Sstatus = False Then
                    If objSTH.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objSTH.ErrorLog
                        objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function :ProcessEmployeeHours   :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ManualShiftAnalysisTMShift :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Places the punches in tblTM into the given shifts for one day and writes the results. For
    ''' each shift row it builds a window from the shift times, the date, PlusDay and the slot
    ''' tolerances, then takes the punches inside it. Variable shifts (vDeBrShift True) save each
    ''' matched punch as its own record; roster shifts merge the punches into one first-in to
    ''' last-out record with a status code and save the gaps between them as breaks. Matched punches
    ''' leave tblTM, so each punch is placed at most once.
    ''' </summary>
    Public Function AnalysisData(ByVal ShRows() As DataRow, ByVal vDeBrShift As Boolean, ByVal InSlot As Integer, ByVal OutSlot As Integer, ByVal tblEShift As DataTable, ByVal vBranchId As Integer, ByVal vEmpId As Integer, ByVal ProcessDate As Date, ByVal AttRegId As Integer) As Boolean
        Try
            '--------------------
            'Loop for each time period defined in the shift roaster
            '--------------------
            For Each dr As DataRow In ShRows
                '-------
                'Get the paramters for the time interval
                '-------
                Dim ShiftId As Integer = Convert.ToInt32(dr("ShiftId"))
                Dim sInTime As DateTime
                If vDeBrShift Then
                    ' The time of day is taken by formatting as HH:mm:ss and parsing again, which
                    ' discards whatever date the column holds; seconds are dropped later as well,
                    ' since only Hour and Minute are added.
                    sInTime = CDate(Convert.ToDateTime(dr("InTime")).ToString("HH:mm:ss"))
                Else
                    sInTime = CDate(Convert.ToDateTime(dr("SInTime")).ToString("HH:mm:ss"))
                End If

                Dim sOutTime As DateTime

                If vDeBrShift Then
                    sOutTime = CDate(Convert.ToDateTime(dr("OutTime")).ToString("HH:mm:ss"))
                Else
                    sOutTime = CDate(Convert.ToDateTime(dr("SOutTime")).ToString("HH:mm:ss"))
                End If

                ' PlusDay = 1 marks a shift that ends the next day: for a 22:00-06:00 shift on day
                ' d, ASInTime is d 22:00 and ASOutTime is d+1 06:00.
                Dim PlusDay As Integer = Convert.ToInt32(dr("PlusDay"))
                Dim ASInTime As DateTime = ProcessDate
                ASInTime = ASInTime.AddHours(sInTime.Hour)
                ASInTime = ASInTime.AddMinutes(sInTime.Minute)

                ' Only the start is widened by InSlot; the end stays at the shift's out time, and
                ' OutSlot is used only in the status check. With a 09:00 start and an InSlot of
                ' 30, MinInTime is 08:30.
                Dim MinInTime As DateTime = ASInTime.AddMinutes(-InSlot)

                Dim ASOutTime As DateTime = ProcessDate
                If PlusDay = 1 Then
                    ASOutTime = ASOutTime.AddDays(1)
                End If
                ASOutTime = ASOutTime.AddHours(sOutTime.Hour)
                ASOutTime = ASOutTime.AddMinutes(sOutTime.Minute)
                Dim MaxOutTime As DateTime = ASOutTime
                '----------
                'Filter TM rows according to the current System parameters
                '----------
                Dim FilTMRow() As DataRow
                ' For account 251 no window is applied, so the first shift row takes every
                ' remaining punch.
                If vAccountId = 251 Then
                    FilTMRow = tblTM.Select()
                Else
                    ' A punch is taken if it starts between MinInTime and the shift end, or if it
                    ' overlaps the shift at all. For a 09:00-17:00 shift with an InSlot of 30,
                    ' 08:45-12:00 passes the first test and 07:00-10:00 the second, while
                    ' 17:30-19:00 passes neither.
                    FilTMRow = tblTM.Select("(InTime>='" & MinInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And InTime<='" & MaxOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "') Or (OutTime>='" & ASInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And InTime<='" & ASOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "')")
                End If

                Dim tblShTr() As DataRow = Nothing

                '---------
                'If TM rows count >0 then proceed for the analysis
                '---------
                Dim FInTime As Date
                Dim FOutTime As Date
                If FilTMRow.Length > 0 Then
                    '---------
                    'For Day Out Night In Shifts gereate the InTime and OutTime
                    '---------

                    Dim DSatatus As Integer = 0
                    Dim TrCount As Integer = 0
                    ' Variable shifts keep each punch separate, saving it with the Shift_id,
                    ' Defaulter and BranchId read from the punch row rather than from the current
                    ' shift row.
                    If vDeBrShift Then
                        'Analysis for Day Out and Night In Shift
                        For Each Cdr As DataRow In FilTMRow
                            Dim cShiftId As Integer = Convert.ToInt32(Cdr("Shift_id"))
                            Dim cIDate As Date = Convert.ToDateTime(Cdr("Date"))
                            Dim cIInTime As DateTime = Convert.ToDateTime(Cdr("InTime"))
                            Dim cIOutTime As DateTime = Convert.ToDateTime(Cdr("OutTime"))
                            Dim CDefaulter As Integer = Convert.ToInt32(Cdr("Defaulter"))
                            Dim Approved As Integer = Convert.ToInt32(Cdr("Approved"))
                            Dim ValidEntry As Integer = Convert.ToInt32(Cdr("ValidEntry"))
                            Dim ChangeStatusId As Integer = Convert.ToInt32(Cdr("ChangeStatusId"))
                            Dim VEBranchId As Integer = Convert.ToInt32(Cdr("BranchId"))
                            Dim IsSaved As Boolean = SaveShiftTM(vEmpId, AttRegId, ProcessDate.ToString("yyyy-MM-dd"), cShiftId, cIInTime, cIOutTime, CDefaulter, VEBranchId)
                            If IsSaved = False Then
                                Return False
                            End If
                        Next
                        ' Rows leave tblTM only after every save has succeeded; a failed save
                        ' returns before any row is removed.
                        For Each cdr As DataRow In FilTMRow
                            tblTM.Rows.Remove(cdr)
                        Next
                    Else
                        'Analysis for 2 in 1 out shift i.e. normal shift
                        tblShTr = ValidateShiftTR(FilTMRow, ASInTime, ASOutTime, tblEShift, ProcessDate.ToString("yyyy-MM-dd"))
                        ' Nothing comes back only from ValidateShiftTR's Catch, which has already
                        ' set ErrorFlag and ErrorLog.
                        If tblShTr Is Nothing Then
                            Return False
                        End If
                        ' All of FilTMRow leaves tblTM, including punches that ValidateShiftTR
                        ' dropped as belonging to an earlier shift, so later shift rows never see
                        ' those either. tblShTr holds rows of a separate copy, so these removals
                        ' do not touch it.
                        For Each cdr As DataRow In FilTMRow
                            tblTM.Rows.Remove(cdr)
                        Next
                        '-----------------
                        'Get the traansactions falling in the time interval from the TM Table
                        '-----------------
                        TrCount = tblShTr.Count
                        ' The shift in time is the first row's InTime and the shift out time is
                        ' the last row's OutTime, taken in the order the rows arrive. Rows must
                        ' come in time order for these to be the earliest in and the latest out.
                        ' The list is empty only when every record fell in an earlier shift;
                        ' indexing (0) then throws and the Catch returns False.
                        FInTime = Convert.ToDateTime(tblShTr(0)("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        FOutTime = Convert.ToDateTime(tblShTr(TrCount - 1)("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        ' Status 8 flags a first in-time equal to the literal shown; status 9,
                        ' checked next, overwrites it when both conditions hold.
                        If FInTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                            DSatatus = 8
                        End If
                        ' The checks compare yyyy-MM-dd HH:mm:ss strings, whose text order matches
                        ' time order. With a shift end of 17:00 and an OutSlot of 15, a last out
                        ' of 17:10 passes, while 17:20 or 16:50 sets status 9.
                        If FOutTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Or FOutTime.ToString("yyyy-MM-dd HH:mm:ss") > ASOutTime.AddMinutes(OutSlot).ToString("yyyy-MM-dd HH:mm:ss") Or FOutTime.ToString("yyyy-MM-dd HH:mm:ss") < ASOutTime.ToString("yyyy-MM-dd HH:mm:ss") Then
                            DSatatus = 9
                        End If

                        ' One record spans first in to last out, filed under the current shift
                        ' row's ShiftId and the analysed branch.
                        Dim IsInserted As Boolean = SaveShiftTM(vEmpId, AttRegId, ProcessDate.ToString("yyyy-MM-dd"), ShiftId, FInTime, FOutTime, DSatatus, vBranchId)
                        If IsInserted = False Then
                            Return False
                        End If
                    End If
                    ' Breaks are written only for roster shifts; variable shifts store each punch
                    ' as its own record instead.
                    If vDeBrShift = False Then

                        ' The id of the record just saved is requested using the same values and
                        ' formats that SaveShiftTM sent. A 0 with no data-layer error does not
                        ' stop processing, so the delete and break saves below then run with id 0.
                        Dim TimerecordId As Integer = objFenrotoDataHalper.GetShiftTimeRecordId(vEmpId, AttRegId, ShiftId, ProcessDate.ToString("yyyy-MM-dd"), FInTime.ToString("yyyy-MM-dd HH:mm:ss"), FOutTime.ToString("yyyy-MM-dd HH:mm:ss"), vBranchId)
                        If TimerecordId = 0 Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : GetShiftTimeRecordId :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If

                        ' Existing breaks of the record are cleared first, so reanalysis replaces
                        ' them instead of adding a second set.
                        Dim delstatus As Boolean = objFenrotoDataHalper.DeleteBreakTimeRecord(TimerecordId)
                        If delstatus = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : DeleteBreakTimeRecord :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If
                        ' A single punch has no gap between punches, so breaks need at least two
                        ' rows.
                        If tblShTr.Length > 1 Then
                            Dim dd As Integer = 0
                            ' Each break runs from one punch's OutTime to the next punch's InTime.
                            ' Punches at 09:00-12:00, 12:30-15:00 and 15:15-17:00 give breaks at
                            ' 12:00-12:30 and 15:00-15:15; the loop exits at the last row because
                            ' that row has no successor.
                            For Each Outrow As DataRow In tblShTr
                                If dd >= TrCount - 1 Then
                                    Exit For
                                End If
                                Dim BOuttime As Date = Convert.ToDateTime(Outrow("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                                Dim BInTime As Date = Convert.ToDateTime(tblShTr(dd + 1)("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                                dd = dd + 1
                                Dim BresStatus As Boolean = objFenrotoDataHalper.SaveBreakTM(TimerecordId, 1, BOuttime.ToString("yyyy-MM-dd HH:mm:ss"), BInTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                                If BresStatus = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : DeleteBreakTimeRecord :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                                        Return False
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    ' When this shift matched nothing and no punches remain, no later shift row
                    ' can match either, so the loop stops; if punches remain, it moves on to the
                    ' next shift row.
                    If tblTM.Rows.Count = 0 Then
                        Exit For
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis --> AnalysisData :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one shift time record, with the in and out times as yyyy-MM-dd HH:mm:ss text sent
    ''' twice: once as the recorded times and once in the trailing pair. GetShiftTimeRecordId is
    ''' later given the same format to find the record.
    ''' </summary>
    Private Function SaveShiftTM(ByVal vEmpId As Integer, ByVal AttRegId As Integer, ByVal ProcessDate As Date, ByVal vShiftId As Integer, ByVal AInTime As Date, ByVal AOutTime As Date, ByVal DSatatus As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim status As Boolean = objFenrotoDataHalper.StoreShiftTimeRecord(vEmpId, AttRegId, vShiftId, ProcessDate.ToString("yyyy-MM-dd"), AInTime.ToString("yyyy-MM-dd HH:mm:ss"), AOutTime.ToString("yyyy-MM-dd HH:mm:ss"), DSatatus, 1, vBranchId, AInTime.ToString("yyyy-MM-dd HH:mm:ss"), AOutTime.ToString("yyyy-MM-dd HH:mm:ss"))
            If status = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : StoreShiftTimeRecord :-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis --> SaveShiftTM : " & ex.Message
            Return False
        End Try
    End Function
    '------------------------------------------------------------------------
    'Function check the validity of the IN and the OUT record
    '------------------------------------------------------------------------
    Private Function ValidateShiftTR(ByVal IRows() As DataRow, ByVal csInTime As Date, ByVal csOutTime As Date, ByVal tblShift As DataTable, ByVal ProcessDate As Date) As DataRow()
        ' Removes from a shift's candidate punches any that began inside an earlier shift: an
        ' overnight (PlusDay 1) shift from the day before, or a same-day roster shift whose
        ' SOutTime is earlier than this shift's start time. Only punches with an InTime before
        ' csInTime are checked. The input rows are copied into a new table, so tblTM is not
        ' changed here. IRows must be non-empty, since CopyToDataTable throws on an empty sequence
        ' and the method then returns Nothing.
        Try
            ' arrDr holds the roster rows covering the previous day that have PlusDay=1, that is,
            ' overnight shifts that run into the processing day; the date test is the same
            ' covering filter that callers use on the roster.
            Dim arrDr() As DataRow = tblShift.Select("((EndDate <= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "' AND EndDate >='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "') " & _
                                                     " or (EndDate >= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "' AND StartDate <='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "') " & _
                                                     " or (StartDate <= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "'  AND EndDate >='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "' ) " & _
                                                     " or (StartDate >= '" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "'  AND StartDate <='" & ProcessDate.AddDays(-1).ToString("yyyy-MM-dd") & "'))  And PlusDay=1")

            ' arrDr1 holds the rows covering the processing day whose SOutTime sorts before the
            ' current shift's start time of day.
            Dim arrDr1() As DataRow = tblShift.Select("((EndDate <= '" & ProcessDate.ToString("yyyy-MM-dd") & "' AND EndDate >='" & ProcessDate.ToString("yyyy-MM-dd") & "') " & _
                                                    " or (EndDate >= '" & ProcessDate.ToString("yyyy-MM-dd") & "' AND StartDate <='" & ProcessDate.ToString("yyyy-MM-dd") & "') " & _
                                                    " or (StartDate <= '" & ProcessDate.ToString("yyyy-MM-dd") & "'  AND EndDate >='" & ProcessDate.ToString("yyyy-MM-dd") & "' ) " & _
                                                    " or (StartDate >= '" & ProcessDate.ToString("yyyy-MM-dd") & "'  AND StartDate <='" & ProcessDate.ToString("yyyy-MM-dd") & "'))  And SOutTime<'" & csInTime.ToString("HH:mm:ss") & "'")

            ' ar joins both sets, previous-day rows first; when both are empty its upper bound is
            ' -1, giving an empty array and no removals.
            Dim ar(arrDr.Length + arrDr1.Length - 1) As DataRow
            arrDr.CopyTo(ar, 0)
            arrDr1.CopyTo(ar, arrDr.Length)

            Dim tblValidate As DataTable = IRows.CopyToDataTable()

            ' Iterating a Select snapshot lets rows be removed from tblValidate inside the loop
            ' without breaking the enumeration.
            For Each dr As DataRow In tblValidate.Select

                If Convert.ToDateTime(dr("InTime")).CompareTo(csInTime) < 0 Then
                    For Each cDr As DataRow In ar

                        Dim iDate As DateTime
                        ' PlusDay decides which day the window starts on, while the end is always
                        ' placed on ProcessDate. For the previous day's 22:00-06:00 shift, the
                        ' window runs from d-1 22:00 to d 06:00: a punch starting at d 05:30 is
                        ' dropped, and one at d 08:40 stays.
                        If cDr("PlusDay") = 1 Then
                            iDate = ProcessDate.AddDays(-1)
                        Else
                            iDate = ProcessDate
                        End If
                        Dim PSInTime As DateTime = iDate
                        PSInTime = PSInTime.AddHours(Convert.ToDateTime(cDr("SInTime")).Hour)
                        PSInTime = PSInTime.AddMinutes(Convert.ToDateTime(cDr("SInTime")).Minute)
                        Dim PSOutTime As DateTime = ProcessDate
                        PSOutTime = PSOutTime.AddHours(Convert.ToDateTime(cDr("SOutTime")).Hour)
                        PSOutTime = PSOutTime.AddMinutes(Convert.ToDateTime(cDr("SOutTime")).Minute)
                        ' The window start is inclusive and its end exclusive; once a punch
                        ' matches one window it is removed, so the inner loop exits.
                        If PSInTime.CompareTo(Convert.ToDateTime(dr("InTime"))) <= 0 And PSOutTime.CompareTo(Convert.ToDateTime(dr("InTime"))) > 0 Then
                            tblValidate.Rows.Remove(dr)
                            Exit For
                        End If
                    Next
                End If
            Next
            ' The remaining rows come back in the order of IRows, and AnalysisData relies on that
            ' order to take first in and last out.
            Return tblValidate.Select()
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis --> ValidateShiftTR : " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Input is a JSON array of day objects. Each carries EmpId, AttId, Status, BranchId, Date and
    ''' TimeRecord. Output is one JSON object, for the last day with pairs: EmpId, AttRegId, AttDate,
    ''' TotalHours, TotalBreak and BranchHours as "HH:mm". BranchHours adds this record's fresh total to the hours already
    ''' stored for the rest of the branch that day. Any exception returns an empty string and sets
    ''' ErrorLog.
    ''' </summary>
    Public Function DailyRunningTotal(ByVal vJsonStr As String) As String
        ' Each day object becomes a small table of in/out pairs carrying the branch's shift id.
        ' CalculateRunningTotal turns that table into total and break minutes, and a day with no
        ' usable pair adds nothing. Branch hours are then computed once, using the date, branch
        ' and attendance id of the last array element.
        Try
            ClearErrors()
            Dim statustrhour(1) As String
            ' The whole input must be a JSON array; any other shape fails the cast, and the Catch
            ' returns an empty string.
            Dim tbljWeekTR As Jayrock.Json.JsonArray = CType(Jayrock.Json.Conversion.JsonConvert.Import(vJsonStr), Jayrock.Json.JsonArray)
            Dim vEmpId As Integer = 0
            Dim vAttId As Integer = 0
            Dim vProcDate As Date = New Date(1900, 1, 1)
            Dim vBranchId As Integer = 0
            Dim tblManualTM As New DataTable
            tblManualTM.Columns.Add("EmpId")
            tblManualTM.Columns.Add("AttRegId")
            tblManualTM.Columns.Add("AttDate")
            tblManualTM.Columns.Add("TotalHours")
            tblManualTM.Columns.Add("TotalBreak")
            For i As Integer = 0 To tbljWeekTR.Length - 1 Step 1
                ' A new table for each day keeps each day's pairs separate, because
                ' CalculateRunningTotal removes the rows it places.
                Dim tblBrShiftTR As New DataTable
                With tblBrShiftTR
                    .Columns.Add("Shift_id")
                    .Columns.Add("Date").DataType = GetType(Date)
                    .Columns.Add("InTime").DataType = GetType(Date)
                    .Columns.Add("OutTime").DataType = GetType(Date)
                    .Columns.Add("BranchId").DataType = GetType(Integer)
                End With

                ' Convert the Jason EmpAttData
                Dim tblJsonTM As Jayrock.Json.JsonObject = CType(Jayrock.Json.Conversion.JsonConvert.Import(tbljWeekTR(i).ToString), Jayrock.Json.JsonObject)
                '-------------------------------------------------------
                'Get the EmpId and AttRegId of the json Table
                '--------------------------------------------------------
                Dim vStatus As String = String.Empty
                Dim vRegDate As String = String.Empty
                Dim SInTime As DateTime
                Dim SOutTime As DateTime

                vEmpId = Convert.ToInt32(tblJsonTM.Item("EmpId").ToString)
                vAttId = Convert.ToInt32(tblJsonTM.Item("AttId").ToString)
                vStatus = tblJsonTM.Item("Status").ToString
                vBranchId = Convert.ToInt32(tblJsonTM.Item("BranchId").ToString)
                vRegDate = tblJsonTM.Item("Date").ToString
                vProcDate = ObjComm.StoreDate(vRegDate)
                ' A shift id of 0 stops the run only if the data layer flagged an error; otherwise
                ' 0 is written into every pair for the day.
                Dim vShiftId As Integer = objFenrotoDataHalper.GetBranchShiftId(vBranchId)
                If vShiftId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
                ' TimeRecord is an object keyed by position written as text, starting at "1"; each
                ' value is an array read at indexes 3 to 6 as in time, in-day flag, out time and
                ' out-day flag.
                Dim iTimeRecord As Jayrock.Json.JsonObject = CType(Jayrock.Json.Conversion.JsonConvert.Import(tblJsonTM.Item("TimeRecord").ToString), Jayrock.Json.JsonObject)

                ' a counts from 1, and the loop ends when it reaches Count + 1, so three entries
                ' are read under the keys 1, 2 and 3.
                Dim cnt As Integer = (iTimeRecord.Count + 1)
                Dim a As Integer = 1
                While Not (a.Equals(cnt))
                    Dim tblManualTi1 As Jayrock.Json.JsonArray = CType(Jayrock.Json.Conversion.JsonConvert.Import(iTimeRecord(CType(a, String)).ToString), Jayrock.Json.JsonArray)
                    Dim vISTime As String = String.Empty
                    Dim vIsDayFlag As Integer = 0
                    Dim vOSTime As String = String.Empty
                    Dim vOsDayFlag As Integer = 0
                    vISTime = tblManualTi1(3).ToString()
                    vIsDayFlag = Convert.ToInt32(tblManualTi1(4).ToString())
                    vOSTime = tblManualTi1(5).ToString()
                    vOsDayFlag = Convert.ToInt32(tblManualTi1(6).ToString())
                    Dim ISTime As DateTime = ObjComm.StoreTime(vISTime)
                    Dim OSTime As DateTime = ObjComm.StoreTime(vOSTime)
                    ' Pairs with 99:99 on either side are skipped; StoreTime has already parsed
                    ' both values before this check.
                    If vISTime <> "99:99" AndAlso vOSTime <> "99:99" Then
                        ' An in-day flag of 1 moves both times to the next day: in at 01:00 and
                        ' out at 03:00 on day d become d+1 01:00 and d+1 03:00, and the out-day
                        ' flag is then ignored.
                        If vIsDayFlag = 1 Then
                            SInTime = New DateTime(vProcDate.AddDays(1).Year, vProcDate.AddDays(1).Month, vProcDate.AddDays(1).Day, ISTime.Hour, ISTime.Minute, ISTime.Second)
                            SOutTime = New DateTime(vProcDate.AddDays(1).Year, vProcDate.AddDays(1).Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                        Else
                            Dim vFebDate As DateTime = New DateTime(2015, 12, 31)
                            SInTime = New DateTime(vProcDate.Year, vProcDate.Month, vProcDate.Day, ISTime.Hour, ISTime.Minute, ISTime.Second)
                            ' An out-day flag of 1 moves only the out time forward, so in at 22:00
                            ' and out at 06:00 on day d give d 22:00 to d+1 06:00. The next day is
                            ' assembled from parts: within a month only the day number rises, and
                            ' on a month's last day the month comes from AddMonths(1) and the day
                            ' from AddDays(1), which gives day 1 of the next month.
                            If vOsDayFlag = 1 Then
                                Dim CDayofMonth As Integer = DateTime.DaysInMonth(vProcDate.Year, vProcDate.Month)
                                If CDayofMonth = vProcDate.Day Then
                                    ' When the day's month and day also match those of vFebDate,
                                    ' the year is advanced as well, so the last day of the year
                                    ' rolls into the first day of the next one.
                                    If vFebDate.ToString("MM-dd") = vProcDate.ToString("MM-dd") Then
                                        SOutTime = New DateTime(vProcDate.AddYears(1).Year, vProcDate.AddMonths(1).Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                                    Else
                                        SOutTime = New DateTime(vProcDate.Year, vProcDate.AddMonths(1).Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                                    End If
                                Else
                                    SOutTime = New DateTime(vProcDate.Year, vProcDate.Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                                End If
                            Else
                                SOutTime = New DateTime(vProcDate.Year, vProcDate.Month, vProcDate.Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                            End If
                        End If

                        ' InTime and OutTime are stored to the minute, so any seconds from
                        ' StoreTime are dropped.
                        tblBrShiftTR.Rows.Add(New Object() {vShiftId, Convert.ToDateTime(vProcDate).ToString("yyyy-MM-dd"), SInTime.ToString("yyyy-MM-dd HH:mm"), SOutTime.ToString("yyyy-MM-dd HH:mm"), vBranchId})
                    End If
                    a = a + 1
                End While
                If tblBrShiftTR.Rows.Count > 0 Then
                    ' The two returned strings are treated below as total minutes and break
                    ' minutes. Nothing means CalculateRunningTotal failed, and its ErrorLog is
                    ' rethrown so that the outer Catch can prefix it.
                    statustrhour = CalculateRunningTotal(tblBrShiftTR, vEmpId, vAttId, vProcDate.ToString("yyyy-MM-dd"), vBranchId)
                    If statustrhour Is Nothing Then
                        Throw New Exception(vErrorLog)
                    End If
                    tblManualTM.Rows.Add(vEmpId, vAttId, vProcDate.ToString("yyyy-MM-dd"), statustrhour(0), statustrhour(1))
                End If
            Next
            'tblManualTM has records
            Dim tblBranchHr As DataTable = GetBranchHourDateWiseTable(vProcDate.ToString("yyyy-MM-dd"), vProcDate.ToString("yyyy-MM-dd"), vBranchId, vAttId)
            ' Branch hours are fetched for a one-day range on the last parsed day, excluding
            ' vAttId, so this record's stored hours are not counted next to its fresh total.
            If tblBranchHr Is Nothing Then
                Throw New Exception(vErrorLog)
            End If
            Dim BranchHr As Double = 0
            ' With a one-day range the table has a single row, whose TotalHours is that day's
            ' stored hours for the branch's other records.
            If tblBranchHr.Rows.Count > 0 Then
                BranchHr = Convert.ToDouble(tblBranchHr.Rows(0)("TotalHours"))
            End If
            Dim gDic As New Dictionary(Of [String], Object)()
            ' Keys are assigned through the indexer rather than added, so each row overwrites the
            ' one before and only the final row's values are exported.
            For Each drRow1 As DataRow In tblManualTM.Rows

                gDic("EmpId") = Convert.ToString(drRow1("EmpId"))
                gDic("AttRegId") = Convert.ToString(drRow1("AttRegId"))
                gDic("AttDate") = Convert.ToDateTime(drRow1("AttDate")).ToString("yyyy-MM-dd")
                gDic("TotalHours") = GetHHmmStringFromMin(Convert.ToDouble(drRow1("TotalHours")))
                gDic("TotalBreak") = GetHHmmStringFromMin(Convert.ToDouble(drRow1("TotalBreak")))
                Dim TotalCHr As Double = BranchHr + Convert.ToDouble(drRow1("TotalHours"))
                gDic("BranchHours") = GetHHmmStringFromMin(TotalCHr)
            Next
            Dim vJsonString As String = giveJson(gDic)
            Return vJsonString

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DailyRunningTotal :" & ex.Message
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Parses the same JSON day array as DailyRunningTotal, with an extra ChangeStatus field per
    ''' day, and computes each day's totals the same way. The output always has WeekHours, the sum
    ''' of every day's total minutes as HH:mm. It also carries EmpId, AttRegId, AttDate, TotalHours
    ''' and TotalBreak for the day whose ChangeStatus is 1. If no day is flagged, or the flagged day
    ''' had no usable pair, only WeekHours is returned; errors return an empty string with ErrorLog
    ''' set.
    ''' </summary>
    Public Function WeeklyRunningTotal(ByVal vJsonStr As String) As String
        Try
            ClearErrors()
            Dim statustrhour(1) As String
            Dim tbljWeekTR As Jayrock.Json.JsonArray = CType(Jayrock.Json.Conversion.JsonConvert.Import(vJsonStr), Jayrock.Json.JsonArray)
            Dim vEmpId As Integer = 0
            Dim vAttId As Integer = 0
            Dim vProcDate As Date = New Date(1900, 1, 1)
            Dim vBranchId As Integer = 0
            Dim vSSEmp As Integer = 0
            Dim vSSAtt As Integer = 0
            Dim vSSDate As Date = New Date(1900, 1, 1)
            Dim vSSBranch As Integer = 0

            Dim tblManualTM As New DataTable
            tblManualTM.Columns.Add("EmpId")
            tblManualTM.Columns.Add("AttRegId")
            tblManualTM.Columns.Add("AttDate")
            tblManualTM.Columns.Add("TotalHours")
            tblManualTM.Columns.Add("TotalBreak")
            For i As Integer = 0 To tbljWeekTR.Length - 1 Step 1
                Dim tblBrShiftTR As New DataTable
                With tblBrShiftTR
                    .Columns.Add("Shift_id")
                    .Columns.Add("Date").DataType = GetType(Date)
                    .Columns.Add("InTime").DataType = GetType(Date)
                    .Columns.Add("OutTime").DataType = GetType(Date)
                    .Columns.Add("BranchId").DataType = GetType(Integer)
                End With

                ' Convert the Jason EmpAttData
                Dim tblJsonTM As Jayrock.Json.JsonObject = CType(Jayrock.Json.Conversion.JsonConvert.Import(tbljWeekTR(i).ToString), Jayrock.Json.JsonObject)
                '-------------------------------------------------------
                'Get the EmpId and AttRegId of the json Table
                '--------------------------------------------------------
                Dim vStatus As String = String.Empty
                Dim vRegDate As String = String.Empty
                Dim SInTime As DateTime
                Dim SOutTime As DateTime

                vEmpId = Convert.ToInt32(tblJsonTM.Item("EmpId").ToString)
                vAttId = Convert.ToInt32(tblJsonTM.Item("AttId").ToString)
                vStatus = tblJsonTM.Item("Status").ToString
                vBranchId = Convert.ToInt32(tblJsonTM.Item("BranchId").ToString)
                vRegDate = tblJsonTM.Item("Date").ToString
                vProcDate = ObjComm.StoreDate(vRegDate)
                Dim vChangeStatusId As Integer = Convert.ToInt32(tblJsonTM.Item("ChangeStatus").ToString)
                ' vSSDate records the date of the day flagged with ChangeStatus 1; a later flagged
                ' day replaces an earlier one.
                If vChangeStatusId = 1 Then
                    vSSEmp = vEmpId
                    vSSAtt = vAttId
                    vSSDate = vProcDate
                    vSSBranch = vBranchId
                End If
                Dim vShiftId As Integer = objFenrotoDataHalper.GetBranchShiftId(vBranchId)
                If vShiftId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
                Dim iTimeRecord As Jayrock.Json.JsonObject = CType(Jayrock.Json.Conversion.JsonConvert.Import(tblJsonTM.Item("TimeRecord").ToString), Jayrock.Json.JsonObject)

                Dim cnt As Integer = (iTimeRecord.Count + 1)
                Dim a As Integer = 1
                While Not (a.Equals(cnt))
                    Dim tblManualTi1 As Jayrock.Json.JsonArray = CType(Jayrock.Json.Conversion.JsonConvert.Import(iTimeRecord(CType(a, String)).ToString), Jayrock.Json.JsonArray)
                    Dim vISTime As String = String.Empty
                    Dim vIsDayFlag As Integer = 0
                    Dim vOSTime As String = String.Empty
                    Dim vOsDayFlag As Integer = 0
                    vISTime = tblManualTi1(3).ToString()
                    vIsDayFlag = Convert.ToInt32(tblManualTi1(4).ToString())
                    vOSTime = tblManualTi1(5).ToString()
                    vOsDayFlag = Convert.ToInt32(tblManualTi1(6).ToString())
                    Dim ISTime As DateTime = ObjComm.StoreTime(vISTime)
                    Dim OSTime As DateTime = ObjComm.StoreTime(vOSTime)
                    ' Pairs are built exactly as in DailyRunningTotal, so any change to the
                    ' day-rollover rules must be made in both methods.
                    If vISTime <> "99:99" AndAlso vOSTime <> "99:99" Then
                        If vIsDayFlag = 1 Then
                            SInTime = New DateTime(vProcDate.AddDays(1).Year, vProcDate.AddDays(1).Month, vProcDate.AddDays(1).Day, ISTime.Hour, ISTime.Minute, ISTime.Second)
                            SOutTime = New DateTime(vProcDate.AddDays(1).Year, vProcDate.AddDays(1).Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                        Else
                            Dim vFebDate As DateTime = New DateTime(2015, 12, 31)
                            SInTime = New DateTime(vProcDate.Year, vProcDate.Month, vProcDate.Day, ISTime.Hour, ISTime.Minute, ISTime.Second)
                            If vOsDayFlag = 1 Then
                                Dim CDayofMonth As Integer = DateTime.DaysInMonth(vProcDate.Year, vProcDate.Month)
                                If CDayofMonth = vProcDate.Day Then
                                    If vFebDate.ToString("MM-dd") = vProcDate.ToString("MM-dd") Then
                                        SOutTime = New DateTime(vProcDate.AddYears(1).Year, vProcDate.AddMonths(1).Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                                    Else
                                        SOutTime = New DateTime(vProcDate.Year, vProcDate.AddMonths(1).Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                                    End If
                                Else
                                    SOutTime = New DateTime(vProcDate.Year, vProcDate.Month, vProcDate.AddDays(1).Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                                End If
                            Else
                                SOutTime = New DateTime(vProcDate.Year, vProcDate.Month, vProcDate.Day, OSTime.Hour, OSTime.Minute, OSTime.Second)
                            End If
                        End If

                        tblBrShiftTR.Rows.Add(New Object() {vShiftId, Convert.ToDateTime(vProcDate).ToString("yyyy-MM-dd"), SInTime.ToString("yyyy-MM-dd HH:mm"), SOutTime.ToString("yyyy-MM-dd HH:mm"), vBranchId})
                    End If
                    a = a + 1
                End While
                If tblBrShiftTR.Rows.Count > 0 Then
                    statustrhour = CalculateRunningTotal(tblBrShiftTR, vEmpId, vAttId, vProcDate.ToString("yyyy-MM-dd"), vBranchId)
                    If statustrhour Is Nothing Then
                        Throw New Exception(vErrorLog)
                    End If
                    tblManualTM.Rows.Add(vEmpId, vAttId, vProcDate.ToString("yyyy-MM-dd"), statustrhour(0), statustrhour(1))
                End If
            Next
            'tblManualTM has records
            Dim gDic As New Dictionary(Of [String], Object)()
            ' WeekHr sums the total minutes of every day that produced a row, not only the flagged
            ' day: days of 480 and 450 minutes give 930, exported as 15:30.
            Dim WeekHr As Double = 0
            For Each drRow1 As DataRow In tblManualTM.Rows
                Dim cEmp As Integer = Convert.ToInt32(drRow1("EmpId"))
                Dim cAtt As Integer = Convert.ToInt32(drRow1("AttRegId"))
                Dim [cDate] As Date = Convert.ToDateTime(drRow1("AttDate"))
                Dim ccTotal As Double = Convert.ToDouble(drRow1("TotalHours"))
                Dim cTotalBrk As Double = Convert.ToDouble(drRow1("TotalBreak"))
                WeekHr = WeekHr + ccTotal
                ' Add, unlike the indexer, throws on a repeated key, so two rows with the flagged
                ' date make the call fail and return an empty string.
                If Date.Equals([cDate].Date, vSSDate.Date) Then
                    gDic.Add("EmpId", Convert.ToString(cEmp))
                    gDic.Add("AttRegId", Convert.ToString(cAtt))
                    gDic.Add("AttDate", Convert.ToDateTime([cDate]).ToString("yyyy-MM-dd"))
                    gDic.Add("TotalHours", GetHHmmStringFromMin(Convert.ToDouble(ccTotal)))
                    gDic.Add("TotalBreak", GetHHmmStringFromMin(Convert.ToDouble(cTotalBrk)))
                End If
            Next
            gDic.Add("WeekHours", GetHHmmStringFromMin(Convert.ToDouble(WeekHr)))
            Dim vJsonString As String = giveJson(gDic)
            Return vJsonString

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "WeeklyRunningTotal :" & ex.Message
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Works out one day's total and break minutes from in-memory pairs without writing any shift
    ''' records. It loads the slot tolerances and the employee's roster, falling back to the
    ''' branch's variable shifts when no roster row covers the day. AnalysisDataRunning runs once on
    ''' that set and once more on variable shifts for any pairs left over, and the resulting
    ''' tblShTimeRecord goes to ProcessHoursRunning. Helper failures are rethrown only when
    ''' ErrorFlag is set; the Catch then returns Nothing with a prefixed ErrorLog.
    ''' </summary>
    Private Function CalculateRunningTotal(ByVal tblManualTM As DataTable, ByVal vREmpId As Integer, ByVal vRAttRegId As Integer, ByVal vRProcDate As Date, ByVal vRBranchId As Integer) As String()
        Dim statustr(1) As String
        Try
            ClearErrors()
            ' AnalysisDataRunning appends to tblShTimeRecord, so the table is rebuilt empty here
            ' before the first pass.
            tblShTimeRecord = New DataTable
            With tblShTimeRecord
                .Columns.Add("EmployeeId").DataType = GetType(Integer)
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("ShiftId").DataType = GetType(Integer)
                .Columns.Add("AttDate").DataType = GetType(Date)
                .Columns.Add("InTime").DataType = GetType(Date)
                .Columns.Add("OutTime").DataType = GetType(Date)
            End With
            Dim tblSysParams As DataTable
            tblSysParams = GetSysParams()
            ' A missing parameter table without a flagged error is not rethrown here; the loop
            ' over tblSysParams below then throws, and the Catch returns Nothing.
            If tblSysParams Is Nothing Then
                If vErrorFlag = True Then
                    Throw New Exception(vErrorLog)
                End If
            End If
            Dim tblEMPShift As DataTable
            ' The overload without a branch is used here, so the roster comes from
            ' GetEmployeeShiftByDate rather than from the branch-specific lookup.
            tblEMPShift = GetEmployeeShift(vREmpId, vRProcDate.ToString("yyyy-MM-dd"))
            If tblEMPShift Is Nothing Then
                If vErrorFlag = True Then
                    Throw New Exception(vErrorLog)
                End If
            End If

            Dim InSlot As Integer = 0
            Dim OutSlot As Integer = 0
            For Each dr As DataRow In tblSysParams.Rows
                InSlot = Convert.ToInt32(dr("InSlot"))
                OutSlot = Convert.ToInt32(dr("OutSlot"))
            Next
            Dim rDay As String = vRProcDate.ToString("dddd")
            ' Same covering-date filter that ManualShiftAnalysisTM applies to the roster.
            Dim vEmpShift() As DataRow = tblEMPShift.Select("((EndDate <= '" & vRProcDate.ToString("yyyy-MM-dd") & "' AND EndDate >='" & vRProcDate.ToString("yyyy-MM-dd") & "') or (EndDate >= '" & vRProcDate.ToString("yyyy-MM-dd") & "' AND StartDate <='" & vRProcDate.ToString("yyyy-MM-dd") & "') or (StartDate <= '" & vRProcDate.ToString("yyyy-MM-dd") & "'  AND EndDate >='" & vRProcDate.ToString("yyyy-MM-dd") & "' ) or (StartDate >= '" & vRProcDate.ToString("yyyy-MM-dd") & "'  AND StartDate <='" & vRProcDate.ToString("yyyy-MM-dd") & "'))")
            Dim vVariableFlag As Boolean = False
            If vEmpShift.Length = 0 Then
                vEmpShift = GetVariableByBranch(vRBranchId)
                vVariableFlag = True
                If vEmpShift Is Nothing Then
                    If vErrorFlag = True Then
                        Throw New Exception(vErrorLog)
                    End If
                End If
            End If

            ' AnalysisDataRunning removes placed pairs from tblManualTM, so the count checked next
            ' is what no shift in the first set took.
            Dim f As Boolean = AnalysisDataRunning(tblManualTM, vEmpShift, vVariableFlag, InSlot, OutSlot, tblEMPShift, vRBranchId, vRProcDate, vREmpId, vRAttRegId)
            If f = False Then
                If vErrorFlag = True Then
                    Throw New Exception(vErrorLog)
                End If
            End If
            ' Pairs left over get a second pass against the branch's variable shifts, each stored
            ' as its own record.
            If tblManualTM.Rows.Count > 0 Then
                vEmpShift = Nothing
                vEmpShift = GetVariableByBranch(vRBranchId)
                vVariableFlag = True
                If vEmpShift Is Nothing Then
                    If vErrorFlag = True Then
                        Throw New Exception(vErrorLog)
                    End If
                End If
                f = AnalysisDataRunning(tblManualTM, vEmpShift, vVariableFlag, InSlot, OutSlot, tblEMPShift, vRBranchId, vRProcDate, vREmpId, vRAttRegId)
                If f = False Then
                    If vErrorFlag = True Then
                        Throw New Exception(vErrorLog)
                    End If
                End If
            End If
            ' If no records were built, ProcessHoursRunning is not called and the two-element
            ' array goes back with both entries unset.
            If tblShTimeRecord.Rows.Count > 0 Then
                Dim objSHTM As New clsShiftTotalHoursProcess(vAccountId)
                statustr = objSHTM.ProcessHoursRunning(tblShTimeRecord, vREmpId, vRAttRegId, vRProcDate.ToString("yyyy-MM-dd"), vRBranchId)
                If statustr Is Nothing Then
                    If objSHTM.ErrorFlag Then
                        Throw New Exception(objSHTM.ErrorLog)
                    End If
                End If
            End If
            Return statustr
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "CalculateRunningTotal :" & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Mirrors AnalysisData but works on the given table and records results in tblShTimeRecord
    ''' instead of the database: no records are saved, no ids are fetched and no breaks are written.
    ''' Windows, the account 251 case, the per-pair rows for variable shifts and the first-in to
    ''' last-out merge for roster shifts follow the same rules, so a change to one method's matching
    ''' usually needs the same change in the other.
    ''' </summary>
    Private Function AnalysisDataRunning(ByVal tblManualTM As DataTable, ByVal ShRows() As DataRow, ByVal vDeBrShift As Boolean, ByVal InSlot As Integer, ByVal OutSlot As Integer, ByVal tblEShift As DataTable, ByVal vBranchId As Integer, ByVal vRProcDate As Date, ByVal vREmpId As Integer, ByVal vRAttRegId As Integer) As Boolean
        Try
            '--------------------
            'Loop for each time period defined in the shift roaster
            '--------------------
            For Each dr As DataRow In ShRows
                '-------
                'Get the paramters for the time interval
                '-------
                Dim ShiftId As Integer = Convert.ToInt32(dr("ShiftId"))
                Dim sInTime As DateTime
                If vDeBrShift Then
                    sInTime = CDate(Convert.ToDateTime(dr("InTime")).ToString("HH:mm:ss"))
                Else
                    sInTime = CDate(Convert.ToDateTime(dr("SInTime")).ToString("HH:mm:ss"))
                End If

                Dim sOutTime As DateTime

                If vDeBrShift Then
                    sOutTime = CDate(Convert.ToDateTime(dr("OutTime")).ToString("HH:mm:ss"))
                Else
                    sOutTime = CDate(Convert.ToDateTime(dr("SOutTime")).ToString("HH:mm:ss"))
                End If

                Dim PlusDay As Integer = Convert.ToInt32(dr("PlusDay"))
                Dim ASInTime As DateTime = vRProcDate
                ASInTime = ASInTime.AddHours(sInTime.Hour)
                ASInTime = ASInTime.AddMinutes(sInTime.Minute)

                Dim MinInTime As DateTime = ASInTime.AddMinutes(-InSlot)

                Dim ASOutTime As DateTime = vRProcDate
                If PlusDay = 1 Then
                    ASOutTime = ASOutTime.AddDays(1)
                End If
                ASOutTime = ASOutTime.AddHours(sOutTime.Hour)
                ASOutTime = ASOutTime.AddMinutes(sOutTime.Minute)
                Dim MaxOutTime As DateTime = ASOutTime
                '----------
                'Filter TM rows according to the current System parameters
                '----------
                Dim FilTMRow() As DataRow
                If vAccountId = 251 Then
                    FilTMRow = tblManualTM.Select()
                Else
                    ' Same window as in AnalysisData. For a 22:00-06:00 PlusDay shift with an
                    ' InSlot of 15 on day d, a pair from d 21:50 to d+1 06:05 is taken, because
                    ' its InTime lies between d 21:45 and d+1 06:00.
                    FilTMRow = tblManualTM.Select("(InTime>='" & MinInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And InTime<='" & MaxOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "') Or (OutTime>='" & ASInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And InTime<='" & ASOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "')")
                End If

                Dim tblShTr() As DataRow = Nothing

                '---------
                'If TM rows count >0 then proceed for the analysis
                '---------
                If FilTMRow.Length > 0 Then
                    '---------
                    'For Day Out Night In Shifts gereate the InTime and OutTime
                    '---------
                    Dim FInTime As Date
                    Dim FOutTime As Date
                    Dim DSatatus As Integer = 0
                    Dim TrCount As Integer = 0
                    If vDeBrShift Then
                        'Analysis for Day Out and Night In Shift
                        For Each Cdr As DataRow In FilTMRow
                            Dim cShiftId As Integer = Convert.ToInt32(Cdr("Shift_id"))
                            Dim cIDate As Date = Convert.ToDateTime(Cdr("Date"))
                            Dim cIInTime As DateTime = Convert.ToDateTime(Cdr("InTime"))
                            Dim cIOutTime As DateTime = Convert.ToDateTime(Cdr("OutTime"))
                            Dim VEBranchId As Integer = Convert.ToInt32(Cdr("BranchId"))
                            ' Each pair keeps the shift id and branch written into its row by the
                            ' JSON parser, which are the branch's shift id and the day's branch.
                            tblShTimeRecord.Rows.Add(vREmpId, vRAttRegId, VEBranchId, cShiftId, vRProcDate.ToString("yyyy-MM-dd"), cIInTime, cIOutTime)
                        Next
                        For Each cdr As DataRow In FilTMRow
                            tblManualTM.Rows.Remove(cdr)
                        Next
                    Else
                        'Analysis for 2 in 1 out shift i.e. normal shift
                        tblShTr = ValidateShiftTR(FilTMRow, ASInTime, ASOutTime, tblEShift, vRProcDate.ToString("yyyy-MM-dd"))
                        ' ValidateShiftTR checks these pairs against the employee roster passed in
                        ' as tblEShift; Nothing means it caught an exception.
                        If tblShTr Is Nothing Then
                            Return False
                        End If
                        For Each cdr As DataRow In FilTMRow
                            tblManualTM.Rows.Remove(cdr)
                        Next
                        '-----------------
                        'Get the traansactions falling in the time interval from the TM Table
                        '-----------------
                        TrCount = tblShTr.Count
                        ' First in comes from the first remaining pair and last out from the last,
                        ' in the order the pairs were added from the TimeRecord keys; if
                        ' ValidateShiftTR dropped every pair, indexing throws and the method
                        ' returns False.
                        FInTime = Convert.ToDateTime(tblShTr(0)("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        FOutTime = Convert.ToDateTime(tblShTr(TrCount - 1)("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        If FInTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                            DSatatus = 8
                        End If
                        If FOutTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Or FOutTime.ToString("yyyy-MM-dd HH:mm:ss") > ASOutTime.AddMinutes(OutSlot).ToString("yyyy-MM-dd HH:mm:ss") Or FOutTime.ToString("yyyy-MM-dd HH:mm:ss") < ASOutTime.ToString("yyyy-MM-dd HH:mm:ss") Then
                            DSatatus = 9
                        End If
                        ' The merged span is recorded under the current shift row's ShiftId and
                        ' the day's branch, not under the pairs' own values.
                        tblShTimeRecord.Rows.Add(vREmpId, vRAttRegId, vBranchId, ShiftId, vRProcDate.ToString("yyyy-MM-dd"), FInTime, FOutTime)
                    End If
                Else
                    ' As in AnalysisData, a shift that matched nothing ends the loop only once
                    ' every pair has been placed.
                    If tblManualTM.Rows.Count = 0 Then
                        Exit For
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "AnalysisDataRunning :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Date-only overload used by CalculateRunningTotal; it differs from the branch overload only
    ''' in the data-layer call, and it logs failures under the same function name.
    ''' </summary>
    Private Function GetEmployeeShift(ByVal vEmpId As Integer, ByVal vShiftDate As Date) As DataTable
        Try
            ClearErrors()
            Dim tblShift As DataTable
            tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate(vEmpId, vShiftDate.ToString("yyyy-MM-dd"))
            If tblShift Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : GetEmployeeShift:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
                End If
                Return Nothing
            Else
                Return tblShift
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsManualShiftAnalysis GetEmployeeShift: " & ex.Message
            objerr.GetErrorMessage("clsManualShiftAnalysis Class : Function : GetEmployeeShift:-EmployeeId='" & vEmpId & "' Error :" & vErrorLog, vAccountId)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Serialises through Jayrock: a Dictionary becomes a JSON object with one member per key, and
    ''' since every value set here is a string, times appear as quoted HH:mm text.
    ''' </summary>
    Private Function giveJson(ByVal convertme As Object) As String
        Dim vOBJserializer As String = Jayrock.Json.Conversion.JsonConvert.ExportToString(convertme)
        Return vOBJserializer
    End Function
    ''' <summary>
    ''' For each day of the range, sums the stored hours of every attendance record of the branch's
    ''' employees except vAttId. It chains the lookups: branch XML to employee list, employee XML to
    ''' attendance rows, then attendance XML to total-hours rows and to shift-total-hours rows. Each
    ''' output row has BranchId, the day as dd-MM-yyyy, that day's hours, and the range total
    ''' repeated on every row. Any failed lookup throws, and the method returns Nothing with
    ''' ErrorLog set.
    ''' </summary>
    Private Function GetBranchHourDateWiseTable(ByVal vFromDate As Date, ByVal vToDate As Date, ByVal vBranchId As Integer, ByVal vAttId As Integer) As DataTable
        Dim tblBreviHD As New DataTable
        Try
            ClearErrors()

            ' Inclusive day count: the same date at both ends gives 1, and three consecutive days
            ' give 3.
            Dim Reportdays As Integer = (vToDate.Date.Subtract(vFromDate.Date)).Days + 1
            With tblBreviHD
                .Columns.Add("BranchId")
                .Columns.Add("DayDate")
                .Columns.Add("DayHr")
                .Columns.Add("TotalHours")
            End With

            'Create Branch Xml
            Dim strBrXml As String = Generate_BranchXml(vBranchId)

            'Get the employees who fall under the current branch
            Dim tblBrEmp As DataTable = objEmp.EmployeePopulateXML(strBrXml)
            If tblBrEmp Is Nothing Then
                Throw New Exception(objEmp.ErrorLog)
            End If

            'Get the employees' attendance data for the date range
            Dim tblEmpAttData As DataTable = objFenrotoDataHalper.AttendanceRegisterDataEmpXML(vFromDate, vToDate, GenerateEMP_Xml(tblBrEmp))
            If tblEmpAttData Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            'Get Total Hours of the employees
            Dim tblEmpTHD As DataTable = objFenrotoDataHalper.GetEmpTotalHoursData(GenerateAttReg_Xml(tblEmpAttData))
            If tblEmpTHD Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            Dim EmpShTHD As DataTable = objFenrotoDataHalper.GetEmpShiftTotalHoursData(GenerateAttReg_Xml(tblEmpAttData))
            If EmpShTHD Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim TotalHr As Double = 0
            Dim vDateArr(Reportdays - 1) As Date
            Dim vHrArr(Reportdays - 1) As Double
            Dim [cDate] As Date = vFromDate
            Dim nc As Integer = 0
            ' Walks from vFromDate to vToDate inclusive, stopping on the day after vToDate; nc
            ' indexes the two arrays in step with the walk.
            While [cDate].Date.Equals(vToDate.AddDays(1).Date) = False
                Dim DayWiseHr As Double = 0
                ' Attendance rows are matched on date text in yyyy/MM/dd form.
                Dim ccDr() As DataRow = tblEmpAttData.Select("Attendance_Date='" & [cDate].ToString("yyyy/MM/dd") & "'")
                For Each Ndr As DataRow In ccDr
                    Dim cAttId As Integer = Convert.ToInt32(Ndr("AttRegId"))
                    ' The record being recalculated is skipped, so its old stored hours are not
                    ' added to the fresh total that the caller supplies.
                    If Not cAttId = vAttId Then
                        Dim filTHRow() As DataRow = tblEmpTHD.Select("AttRegId = '" & cAttId & "'")
                        Dim filSHTHRow() As DataRow = EmpShTHD.Select("AttRegId = '" & cAttId & "'")

                        For Each dr3 As DataRow In filTHRow
                            DayWiseHr = DayWiseHr + Convert.ToDouble(dr3("TotalHour"))
                        Next
                        For Each srDr As DataRow In filSHTHRow
                            ' For shift-total rows, a Default of "0" adds DeductedHour and any
                            ' other value adds ActualHour. A record with TotalHour 120 and shift
                            ' rows (Default 0, DeductedHour 240) and (Default 1, ActualHour 60)
                            ' adds 420 to the day.
                            If srDr("Default").ToString() = "0" Then
                                DayWiseHr = DayWiseHr + Convert.ToDouble(srDr("DeductedHour"))
                            Else
                                DayWiseHr = DayWiseHr + Convert.ToDouble(srDr("ActualHour"))
                            End If
                        Next
                    End If
                Next
                vDateArr(nc) = [cDate]
                vHrArr(nc) = DayWiseHr
                TotalHr = TotalHr + DayWiseHr
                nc = nc + 1

                [cDate] = [cDate].AddDays(1)
            End While
            Dim nDc As Integer = 0
            While Not (nDc.Equals(Reportdays))
                ' TotalHr is complete only after the first loop finishes, which is why the rows
                ' are added in this second pass.
                tblBreviHD.Rows.Add(vBranchId, vDateArr(nDc).ToString("dd-MM-yyyy"), vHrArr(nDc), TotalHr)
                nDc = nDc + 1
            End While
            Return tblBreviHD
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetBranchHourDateWiseTable :" & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For branch 5 this yields &lt;Branch&gt;&lt;id&gt;5&lt;/id&gt;&lt;/Branch&gt;.
    ''' </summary>
    Private Function Generate_BranchXml(ByVal vBranchId As Integer) As String
        Dim vBrXml As String = "<Branch>"
        vBrXml = vBrXml + "<id>" + CStr(vBranchId) + "</id>"
        vBrXml = vBrXml + "</Branch>"
        Return vBrXml
    End Function
    ''' <summary>
    ''' The first column of each row is taken as the employee id, so EmployeePopulateXML must return
    ''' the id first; an empty table gives &lt;Emp&gt;&lt;/Emp&gt;.
    ''' </summary>
    Private Function GenerateEMP_Xml(ByVal vEmpIdTbl As DataTable) As String
        Dim vEmpXml As String = "<Emp>"
        For Each dr As DataRow In vEmpIdTbl.Rows
            vEmpXml = vEmpXml + "<id>" + Convert.ToString(dr(0)) + "</id>"
        Next
        vEmpXml = vEmpXml + "</Emp>"
        Return vEmpXml
    End Function
    ''' <summary>
    ''' One id element per attendance row, in row order; the caller builds this same string twice,
    ''' once for each of the two hour lookups.
    ''' </summary>
    Private Function GenerateAttReg_Xml(ByVal vtblAttData As DataTable) As String
        Dim strEmpXml As String = "<AttReg>"
        For Each dr As DataRow In vtblAttData.Rows
            strEmpXml = strEmpXml + "<id>" + dr("AttRegId").ToString + "</id>"
        Next
        strEmpXml = strEmpXml + "</AttReg>"
        Return strEmpXml
    End Function
    ''' <summary>
    ''' Formats a minute count as HH:mm. The hour part is the integer text before the decimal point
    ''' of vMin/60, and the minutes are vMin Mod 60, each padded to two digits when below 10. So 135
    ''' gives 2.25, hour 2 and minute 15, "02:15"; 605 gives "10:05". Zero, negative values and any
    ''' exception give "00:00", and hours above 99 keep all their digits.
    ''' </summary>
    Private Function GetHHmmStringFromMin(ByVal vMin As Double) As String
        Try
            If vMin <= 0 Then
                Return "00:00"
            End If
            Dim vFinHrStr As String = ""
            Dim vdouble As Double = vMin / 60
            Dim vHr As String = vdouble.ToString().Split("."c)(0)
            Dim vHH As Integer = Convert.ToInt32(vHr)
            Dim vMM As Double = vMin Mod 60
            If vHH < 10 Then
                vFinHrStr = vFinHrStr + Convert.ToString("0")
            End If
            vFinHrStr = vFinHrStr + vHH.ToString() + ":"
            If vMM < 10 Then
                vFinHrStr = vFinHrStr + Convert.ToString("0")

            End If
            vFinHrStr = vFinHrStr + vMM.ToString()
            Return vFinHrStr
        Catch ex As Exception
            Return "00:00"
        End Try
    End Function
End Class
