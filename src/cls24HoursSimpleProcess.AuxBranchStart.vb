' Runs day-by-day attendance processing for one employee in one branch through three entry points.
' All three share the class fields EmpID, BranchId, CurrentProcessDate and IGNORE_COUNT, and the
' error pair vErrorFlag/vErrorLog. Each reads settings through objFenrotoDataHalper and works out
' a starting date. It then walks forward one day at a time to an inclusive end date, loads that
' day's time log with one of four loaders chosen by the employee's HW and PWD approval statuses,
' and passes the day to processDate. AuxBranchStart and StartMultiDevice take the start from the
' branch's last process timestamp and the employee's transfer date, while AddStart takes an
' explicit range.
Imports System.Data.SqlClient

Imports System.Globalization
Imports TimeManager.Shifts
Imports TimeManager.Employees
Imports TimeManager.Leaves
Imports System.Math
Imports TimeManager.Branch
Imports TimeManager.Notification
Imports TimeManager.JobRole

Partial Public Class cls24HoursSimpleProcess


    ''' <summary>
    ''' Processes one employee for branch vBranchId, reading time logs by branch and DUID. If
    ''' nothing new has been downloaded it returns False and does no work. Otherwise it may first
    ''' redo the last processed day, and also the day before it when a plus-day shift exists,
    ''' through ProcessLastProcessDate. It then runs the main loop from CurrentProcessDate through
    ''' ProcDate inclusive. Failures return False: either a helper returns False, or an exception is
    ''' caught, flagged and logged.
    ''' </summary>
    Public Function AuxBranchStart(ByVal EmployeeID As ULong, ByVal ProcDate As DateTime, ByVal DUID As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ' AuxLog is set to 1 here and never reset in this method, so it stays set on the
            ' object after the call returns.
            AuxLog = 1
            BranchId = vBranchId
            Dim DateValue1 As Date
            ' 1900-01-01 is the "no value" sentinel for the timestamps and the transfer date
            ' compared below. Parsing with the invariant culture fixes the month/day order
            ' whatever the machine's locale is.
            DateValue1 = Date.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)

            EmpID = EmployeeID


            ' A zero from the helper is ambiguous. It counts as a failure only when the helper's
            ' ErrorFlag is set; otherwise zero is kept as a real value. The same pattern repeats
            ' for every flag and status read in this file.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' BranchPWOSFlag is passed unchanged to ProcessLastProcessDate and processDate for
            ' every day handled below.
            Dim BranchPWOSFlag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If BranchPWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' These two calls must come before the check below, which reads
            ' LastDownloadedTimeStamp and LastProcessTimeStamp.
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then Return False
            If GetBranchLastProcessTimeStamp(BranchId) = False Then Return False

            ' Returns False without setting vErrorFlag when no download date is recorded or when
            ' the last download equals the last process timestamp. Callers can tell this case from
            ' a failure only through vErrorFlag.
            If LastDownloadedTimeStamp.Date.Equals(DateValue1) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then
                Return False
            End If

            If GetVariableByBranch(BranchId) = False Then Return False
            ' GetEmpDOJ must run before any loop, because every loop skips days earlier than
            ' DOJDate.
            If GetEmpDOJ(EmpID) = False Then Return False

            'Code added on 16/01/2017
            Dim PWDapproveStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'Code added on 18 May 2016
            Dim HWapproveStatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' A 1900 last process timestamp takes this branch and no day is redone. The start
            ' becomes the transfer date when one exists; otherwise CurrentProcessDate is not
            ' assigned in this method.
            If LastProcessTimeStamp.Date.Equals(DateValue1) Then
                GetBranchCreatedTS(BranchId)
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, ProcDate) = False Then Return False
                ' A TRDate that formats as 1900-01-01 means no transfer was found.
                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                    CurrentProcessDate = TRDate
                End If
            Else
                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, ProcDate) = False Then Return False

                ' With no transfer, the last processed day is redone first and the main loop then
                ' continues from the following day.
                If TRDate.Date.Equals(DateValue1.Date) Then
                    'PLUS DAY Handling

                    'if any shift has Plus day then process from the day before
                    Dim dr() As DataRow
                    ' Any shift flagged PlusDay widens the redo window to two days. Example: last
                    ' processed day 10 gives FrmDate day 9 and ToDate day 11, so days 9 and 10 are
                    ' redone; ToDate itself is never processed.
                    dr = tblShifts.Select("PlusDay='1'")
                    If dr.Length > 0 Then
                        Dim FrmDate As DateTime = LastProcessTimeStamp.Date.AddDays(-1)
                        Dim ToDate As DateTime = LastProcessTimeStamp.Date.AddDays(1)
                        While FrmDate.Date.Equals(ToDate.Date) = False
                            ' A date after today aborts the whole run with an exception rather
                            ' than being skipped.
                            If FrmDate.Date > Now.Date Then Throw New Exception("AuxBranch Transfer Date is 1900 and Plus Day Shift :- EmpId :" & CStr(EmpID) & " From Date: " & FrmDate.Date & " ToDate: " & ToDate.Date & " PreLastProcessdate is Greater then currentdate")
                            ' Days before the date of joining are stepped over without loading or
                            ' processing anything.
                            If FrmDate.Date < DOJDate.Date Then
                                FrmDate = FrmDate.Date.AddDays(1)
                                Continue While
                            End If

                            ' Loader choice: both statuses 1 uses GetTimeLogForAxBranch, HW alone
                            ' uses the FPHW variant, PWD alone uses FPPWD, and neither uses FP.
                            ' Any value other than 1 counts as not approved. The same table is
                            ' repeated in every loop in this file.
                            If HWapproveStatus = 1 Then
                                If PWDapproveStatus = 1 Then
                                    If GetTimeLogForAxBranch(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                Else
                                    If GetTimeLogForAxBranchFPHW(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                End If
                            Else
                                If PWDapproveStatus = 1 Then
                                    If GetTimeLogForAxBranchFPPWD(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                Else
                                    If GetTimeLogForAxBranchFP(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                End If
                            End If
                            ' Redone days go through ProcessLastProcessDate rather than
                            ' processDate, and getProcessedRecords is not called for them, unlike
                            ' the main loop.
                            ProcessLastProcessDate(FrmDate.Date, BranchPWOSFlag)
                            FrmDate = FrmDate.Date.AddDays(1)
                        End While
                    Else
                        ' Without plus-day shifts only the last processed day itself is redone,
                        ' and only when it is not before DOJDate.
                        If LastProcessTimeStamp.Date > Now.Date Then Throw New Exception("AuxBranch Transfer Date is 1900 :- EmpId :" & CStr(EmpID) & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                        If LastProcessTimeStamp.Date >= DOJDate.Date Then
                            'Get Time Log Record for every Employee
                            If HWapproveStatus = 1 Then
                                If PWDapproveStatus = 1 Then
                                    If GetTimeLogForAxBranch(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                Else
                                    If GetTimeLogForAxBranchFPHW(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                End If
                            Else
                                If PWDapproveStatus = 1 Then
                                    If GetTimeLogForAxBranchFPPWD(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                Else
                                    If GetTimeLogForAxBranchFP(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                End If
                            End If
                            ProcessLastProcessDate(LastProcessTimeStamp.Date, BranchPWOSFlag)
                        End If
                    End If
                    ' Whichever redo path ran, the main loop resumes on the day after the last
                    ' processed day.
                    CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                Else
                    ' A transfer dated after the last processed day makes the main loop start on
                    ' the transfer date, and nothing is redone.
                    If LastProcessTimeStamp.Date < TRDate.Date Then
                        CurrentProcessDate = TRDate
                    Else


                        'PLUS DAY Handling
                        'if any shift has Plus day then process from the day before
                        Dim dr() As DataRow
                        dr = tblShifts.Select("PlusDay='1'")
                        If dr.Length > 0 Then
                            Dim FrmDate As DateTime = LastProcessTimeStamp.Date.AddDays(-1)
                            Dim ToDate As DateTime = LastProcessTimeStamp.Date.AddDays(1)
                            While FrmDate.Date.Equals(ToDate.Date) = False
                                If FrmDate.Date > Now.Date Then Throw New Exception("AuxBranch Transfer Date is available and Plus Day Shift :- EmpId :" & CStr(EmpID) & " From Date: " & FrmDate.Date & " ToDate: " & ToDate.Date & " PreLastProcessdate is Greater then currentdate")
                                ' A redone day must fall on or after both the transfer date and
                                ' the date of joining. Days failing either test are left
                                ' untouched, but FrmDate still advances for them.
                                If FrmDate.Date >= TRDate.Date Then
                                    If FrmDate.Date >= DOJDate.Date Then

                                        If HWapproveStatus = 1 Then
                                            If PWDapproveStatus = 1 Then
                                                If GetTimeLogForAxBranch(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                            Else
                                                If GetTimeLogForAxBranchFPHW(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                            End If
                                        Else
                                            If PWDapproveStatus = 1 Then
                                                If GetTimeLogForAxBranchFPPWD(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                            Else
                                                If GetTimeLogForAxBranchFP(FrmDate.Date, vBranchId, DUID) = False Then Return False
                                            End If
                                        End If
                                        ProcessLastProcessDate(FrmDate.Date, BranchPWOSFlag)
                                    End If
                                End If
                                FrmDate = FrmDate.Date.AddDays(1)
                            End While
                        Else
                            ' Same future-date guard as the plus-day path. Here the single redone
                            ' day also needs to be on or after TRDate and DOJDate.
                            If LastProcessTimeStamp.Date > Now.Date Then Throw New Exception("AuxBranch Transfer Date is available :- EmpId :" & CStr(EmpID) & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                            If LastProcessTimeStamp.Date >= TRDate.Date Then
                                If LastProcessTimeStamp.Date >= DOJDate.Date Then
                                    'Get Time Log Record for every Employee
                                    If HWapproveStatus = 1 Then
                                        If PWDapproveStatus = 1 Then
                                            If GetTimeLogForAxBranch(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        Else
                                            If GetTimeLogForAxBranchFPHW(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        End If
                                    Else
                                        If PWDapproveStatus = 1 Then
                                            If GetTimeLogForAxBranchFPPWD(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        Else
                                            If GetTimeLogForAxBranchFP(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        End If
                                    End If
                                    ProcessLastProcessDate(LastProcessTimeStamp.Date, BranchPWOSFlag)
                                End If
                            End If
                        End If
                        CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                    End If
                End If
            End If

            'Process Record from CurrentProcessDate Till Procdate
            Dim ToProcessDate As Date = ProcDate.Date.AddDays(1)
            ' The loop stops only when CurrentProcessDate equals ProcDate plus one day, so
            ' ProcDate is included. A start already past that end would step past it and never
            ' meet it, hence this guard. Example: start day 11 and ProcDate day 12 give an end of
            ' day 13, so days 11 and 12 are processed.
            If CurrentProcessDate.Date > ToProcessDate.Date Then Throw New Exception("EmpId :" & CStr(EmpID) & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToProcessDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            While CurrentProcessDate.Date.Equals(ToProcessDate.Date) = False
                If CurrentProcessDate.Date > Now.Date Then Throw New Exception("AuxBranch Main Process :- EmpId :" & CStr(EmpID) & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                If CurrentProcessDate.Date < DOJDate.Date Then
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Continue While
                End If


                If HWapproveStatus = 1 Then
                    If PWDapproveStatus = 1 Then
                        If GetTimeLogForAxBranch(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                    Else
                        If GetTimeLogForAxBranchFPHW(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                    End If
                Else
                    If PWDapproveStatus = 1 Then
                        If GetTimeLogForAxBranchFPPWD(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                    Else
                        If GetTimeLogForAxBranchFP(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                    End If
                End If
                ' Here getProcessedRecords runs after the day's time log is loaded, the reverse of
                ' the order used in AddStart and StartMultiDevice.
                getProcessedRecords(CurrentProcessDate.Date)
                processDate(CurrentProcessDate.Date, BranchPWOSFlag)
                ' CurrentProcessDate is a class field, so after a False return it still holds the
                ' day that failed.
                CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
            End While

            Return True
        Catch exp As Exception
            ' Only the exception message goes into vErrorLog. The message is also sent to objerr
            ' together with EmpID and vAccountId.
            vErrorFlag = True
            vErrorLog = exp.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : AuxBranchStart :-EmployeeId='" & CStr(EmpID) & "' Error :" & exp.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Processes an explicit range from vStartDate through vEndDate inclusive, without checking
    ''' download or process timestamps and without transfer-date handling. Example: start day 3 and
    ''' end day 5 processes days 3, 4 and 5. A start exactly one day after the end processes nothing
    ''' and returns True; any later start throws.
    ''' </summary>
    Public Function AddStart(ByVal vEmpId As Integer, ByVal vStartDate As Date, ByVal vEndDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ' AddStartFlag is set to 1 here and not reset in this method.
            AddStartFlag = 1

            BranchId = vBranchId

            Dim DateValue1 As Date
            DateValue1 = Date.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)

            EmpID = vEmpId

            ' The time part of the start date is dropped, because the loop works on whole days.
            CurrentProcessDate = vStartDate.Date

            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim BranchPWOSFlag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If BranchPWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If


            If GetVariableByBranch(BranchId) = False Then Return False
            If GetEmpDOJ(EmpID) = False Then Return False

            'Code added on 16/01/2017
            Dim PWDapproveStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(vEmpId)
            If PWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'Code added on 18 May 2016
            Dim HWapproveStatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(vEmpId)
            If HWapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'Process Record from CurrentProcessDate Till Procdate

            Dim ToProcessDate As Date = vEndDate.Date.AddDays(1)
            ' Same inclusive-end guard as in AuxBranchStart: the loop can only end by meeting
            ' ToProcessDate exactly.
            If CurrentProcessDate.Date > ToProcessDate.Date Then Throw New Exception("EmpId :" & CStr(EmpID) & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToProcessDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            While CurrentProcessDate.Date.Equals(ToProcessDate.Date) = False
                If CurrentProcessDate.Date > Now.Date Then Throw New Exception("AddStart Main Process :- EmpId :" & CStr(EmpID) & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")

                If CurrentProcessDate.Date < DOJDate.Date Then
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Continue While
                End If


                ' This runs before each day's time log is read, here and in StartMultiDevice.
                getProcessedRecords(CurrentProcessDate.Date)
                ' These loaders take the day as a yyyy-MM-dd string and get no branch or DUID
                ' argument, unlike the GetTimeLogForAxBranch family. The same approval table
                ' decides which one runs.
                If HWapproveStatus = 1 Then
                    If PWDapproveStatus = 1 Then
                        If GetEmployeeTimeLog(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False  ' Changed from GetEmployeeOnlyTimeLog() to GetEmployeeTimeLog() due to the report does not shows the date for AX end date and Add Start End date
                    Else
                        If GetEmployeeTimeLogFPHW(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False
                    End If
                Else
                    If PWDapproveStatus = 1 Then
                        If GetEmployeeTimeLogFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False
                    Else
                        If GetEmployeeTimeLogFP(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False
                    End If

                End If

                ' CheckTimeRecord runs between loading the log and processDate. A False from it
                ' stops the run, and nothing here undoes days already processed.
                If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId) = False Then Return False


                processDate(CurrentProcessDate.Date, BranchPWOSFlag)
                CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
            End While

            Return True
        Catch ex As Exception
            vErrorFlag = True
            ' Unlike the other two methods, vErrorLog here carries a method prefix and the
            ' employee id along with the message.
            vErrorLog = "cls24HoursSimpleProcess - AddStart :" & ex.Message & " EmployeeID :" & vEmpId
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : AddStart :-EmployeeId='" & CStr(EmpID) & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Before any day is processed, this method updates records for the day before procdate and for
    ''' procdate itself through the helper and DeductAllEntry. It then processes from the last
    ''' processed day, not the day after, through procdate. These updates happen before the
    ''' timestamp check below, so they take effect even when the method then returns False with
    ''' nothing to process.
    ''' </summary>
    Public Function StartMultiDevice(ByVal EmployeeID As ULong, ByVal procdate As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            BranchId = vBranchId
            Dim DateValue1 As Date
            DateValue1 = Date.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)

            EmpID = EmployeeID


            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            Dim BranchPWOSFlag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If BranchPWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'Check Multidevice Case
            Dim MultiDeviceLastDate As String = procdate.AddDays(-1).ToString("yyyy-MM-dd")
            Dim dt_MultiDeviceCase As DataTable = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, MultiDeviceLastDate, procdate.ToString("yyyy-MM-dd"), vBranchId)
            ' Nothing from the helper signals failure; an empty table just means there are no rows
            ' to handle.
            If dt_MultiDeviceCase Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            If dt_MultiDeviceCase.Rows.Count > 0 Then
                'Get Time Master T related Record

                For Each r As DataRow In dt_MultiDeviceCase.Rows
                    ' Convert.ToInt32 throws on a DBNull column, which would abort the run through
                    ' the Catch block.
                    Dim TrId As Integer = Convert.ToInt32(r("TRId"))
                    Dim AttregId As Integer = Convert.ToInt32(r("AttRegId"))
                    ' The ToString result is turned back into a DateTime by implicit conversion,
                    ' so AttDate holds only the date part.
                    Dim AttDate As DateTime = Convert.ToDateTime(r("AttDate")).ToString("yyyy-MM-dd")
                    Dim InDayTime As DateTime = Convert.ToDateTime(r("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim OutDayTime As DateTime = Convert.ToDateTime(r("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    ' Each row's out time is updated before any deduction. A False throws, and
                    ' rows handled earlier in this loop stay updated.
                    Dim varTrUpdate As Boolean = objFenrotoDataHalper.UpdateTrOutTime(TrId, AttregId, AttDate.ToString("yyyy-MM-dd"))
                    If varTrUpdate = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                    ' Rows with a zero register id are updated but get no deduction. Deductions
                    ' here are dated the day before procdate and passed an empty tag.
                    If AttregId <> 0 Then
                        If DeductAllEntry(EmpID, AttregId, vBranchId, procdate.AddDays(-1).ToString("yyyy-MM-dd"), "") = False Then Return False
                    End If
                Next
            End If

            'Get AttRegId
            Dim AttregIdNewPair As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, procdate.ToString("yyyy-MM-dd"), vBranchId)
            ' Zero means procdate has no register entry unless ErrorFlag is set. A nonzero id is
            ' passed to DeductAllEntry with the NewPair tag and procdate's own date.
            If AttregIdNewPair = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'Get Time Master T related Record and Attendance Related Record
            If AttregIdNewPair <> 0 Then
                If DeductAllEntry(EmpID, AttregIdNewPair, vBranchId, procdate.ToString("yyyy-MM-dd"), "NewPair") = False Then Return False
            End If

            ' The timestamps are read only after the updates above, so those updates run even when
            ' the early-exit check below then stops the method.
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then Return False
            If GetBranchLastProcessTimeStamp(BranchId) = False Then Return False

            Dim PWDapproveStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If


            Dim HWapproveStatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' Same early exit as AuxBranchStart: False with vErrorFlag not set here, after the
            ' record updates above have already run.
            If LastDownloadedTimeStamp.Date.Equals(DateValue1) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then
                Return False
            End If

            If GetVariableByBranch(BranchId) = False Then Return False
            If GetEmpDOJ(EmpID) = False Then Return False

            ' Same sentinel handling as AuxBranchStart, but with no plus-day logic and no
            ' ProcessLastProcessDate step.
            If LastProcessTimeStamp.Date.Equals(DateValue1) Then

                GetBranchCreatedTS(BranchId)
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, procdate) = False Then Return False
                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                    CurrentProcessDate = TRDate
                End If

            Else
                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, procdate) = False Then Return False

                If LastProcessTimeStamp.Date < TRDate.Date Then
                    CurrentProcessDate = TRDate
                Else
                    ' Starts on the last processed day itself, so the main loop processes it
                    ' again. Example: last processed day 10 and procdate day 12 cover days 10, 11
                    ' and 12. A 1900 TRDate always lands here, because any real timestamp is not
                    ' before it.
                    CurrentProcessDate = LastProcessTimeStamp.Date
                End If
            End If

            ' Inclusive end as elsewhere: procdate plus one day is the stop value, and the guard
            ' rejects starts already past it.
            Dim ToprocDate As Date = procdate.Date.AddDays(1)
            If CurrentProcessDate.Date > ToprocDate.Date Then Throw New Exception("EmpId :" & CStr(EmpID) & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToprocDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            While CurrentProcessDate.Date.Equals(ToprocDate.Date) = False
                If CurrentProcessDate.Date > Now.Date Then Throw New Exception("StartMultiDevice Main Process :- EmpId :" & CStr(EmpID) & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")

                If CurrentProcessDate.Date < DOJDate.Date Then
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Continue While
                End If


                getProcessedRecords(CurrentProcessDate.Date)

                If HWapproveStatus = 1 Then
                    If PWDapproveStatus = 1 Then
                        If GetEmployeeTimeLog(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False  ' Changed from GetEmployeeOnlyTimeLog() to GetEmployeeTimeLog() due to the report does not shows the date for AX end date and Add Start End date
                    Else
                        If GetEmployeeTimeLogFPHW(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False
                    End If
                Else
                    If PWDapproveStatus = 1 Then
                        If GetEmployeeTimeLogFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False
                    Else
                        If GetEmployeeTimeLogFP(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then Return False
                    End If
                End If

                ' A False from CheckTimeRecord ends the run after the day's log is loaded but
                ' before processDate runs for that day.
                If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId) = False Then Return False

                processDate(CurrentProcessDate.Date, BranchPWOSFlag)
                CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
            End While

            Return True
        Catch exp As Exception
            ' Same error handling as AuxBranchStart: only the message is stored, and it is also
            ' logged with EmpID and vAccountId.
            vErrorFlag = True
            vErrorLog = exp.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : StartMultiDevice :-EmployeeId='" & CStr(EmpID) & "' Error :" & exp.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function
End Class
