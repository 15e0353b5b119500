' Re-runs attendance processing for one employee over a date range, one day at a time, after a
' shift change. ShiftChangeReStart first loads employee and branch settings through
' objFenrotoDataHalper and the class's Get helpers, which fill shared class fields that the daily
' loop then reads. Days without manual attendance go through day-level cleanup and deduction steps
' and then, branch by branch, shift loading, time-log loading, CheckTimeRecord and processDate.
' Days with manual attendance are handed to clsShiftAnalysis instead. Helper failures return
' False, while data-layer errors are thrown and reach the single Catch, which records and logs
' them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.OleDb
Imports Employees
Imports Common
Imports TimeManager.Reports
Imports Notification
Imports TimeManager.Leaves
Imports TimeManager.Shifts
Imports TimeManager.Holidays
Imports ErrorHandler.ErrorHandlerClass
Imports System.Globalization

Partial Public Class clsVariablePattern

    Private Enum ShiftProcessMode
        TimeStamp
        Absent
        Leave
        Holiday
        WorkOff
        PresentOnHoliday
        PresentOnWorkOff
        NoShift
        Defaulter
        HalfLeave
    End Enum

    ''' <summary>
    ''' FromDate and ToDate are inclusive. Returns True when every day in range is handled, and
    ''' False when a helper reports failure or an exception is caught. ReProFlag, BranchId and EmpID
    ''' are written into class fields first, so the helpers called below see this employee and
    ''' branch.
    ''' </summary>
    Public Function ShiftChangeReStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ReProFlag = 1
            BranchId = vBranchId
            Dim TraShiftDate As Date = Date.Parse("1/1/1900", CultureInfo.InvariantCulture)
            EmpID = CLng(EmployeeID)
            Dim vBranchPWOSFlag As Integer
            Dim vPWDapproveStatus As Integer
            Dim vHWapproveStatus As Integer

            ' For account 218 at branch 37, the whole restart is delegated to
            ' cls24HoursSimpleProcess.ReStart and its result is returned as is. None of the
            ' settings or the day loop below run in that case.
            If vAccountId = 218 Then
                If BranchId = 37 Then
                    Dim objsimplepro As New cls24HoursSimpleProcess(vAccountId)
                    Dim vResult As Boolean = objsimplepro.ReStart(EmployeeID, FromDate, ToDate, vBranchId)
                    If vResult = False Then
                        Return False
                    End If
                    Return True
                End If
            End If

            ' The data helper returns 0 both for a real zero and for a failure, so a zero counts
            ' as an error only when its ErrorFlag is set. The PWOS flag and both approval-status
            ' lookups below follow the same check.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            vBranchPWOSFlag = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If vBranchPWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' The range is stored as yyyy-MM-dd text in the shared timestamp fields.
            ' CurrentProcessDate starts at FromDate and serves as the loop's day cursor.
            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")
            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")
            ' Both the transfer and DOJ lookups must succeed before any day is processed. A False
            ' from either ends the restart without an exception.
            If Not GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate) Then
                Return False
            End If
            If Not GetEmpDOJ(EmpID) Then
                Return False
            End If
            vPWDapproveStatus = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If vPWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            vHWapproveStatus = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If vHWapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' A TRDate of 1900-01-01 means no override. Any other value replaces FromDate as the
            ' first day: with FromDate 1 March and TRDate 5 March, processing starts at 5 March.
            If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                CurrentProcessDate = TRDate
            End If

            If Not GetEmpAuxBranchDetails(EmpID) Then
                Return False
            End If

            ' With no multi-branch rows, the main branch is added to tblDisBrID so the per-branch
            ' loop has that branch to process.
            If tblEmpMultiBranch.Rows.Count = 0 Then
                tblDisBrID.Rows.Add(vBranchId)
            End If

            ' vEndDate is an exclusive bound: ToDate 3 March gives 4 March, so a start of 1 March
            ' processes 1, 2 and 3 March. A start equal to vEndDate runs no days and returns True,
            ' and a later start throws.
            Dim vEndDate As Date = ToDate.Date.AddDays(1)
            If CurrentProcessDate.Date <= vEndDate.Date Then
                Do While (Not CurrentProcessDate.Date.Equals(vEndDate.Date))
                    ' A day after today throws, even though earlier days in the range have already
                    ' been processed.
                    If CurrentProcessDate.Date <= Now.Date Then
                        ' Days before DOJDate are skipped without error, and the cursor still
                        ' advances past them.
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            Dim vManual_att As DataTable
                            ' Nothing means the lookup failed. An empty table sends the day down
                            ' the automatic path, and any rows send it to shift analysis in the
                            ' Else branch.
                            vManual_att = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                            If vManual_att Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            If vManual_att.Rows.Count = 0 Then
                                If tblEmpMultiBranch.Rows.Count > 0 Then
                                    ' GetUniqueBrIDTS runs for the day only for employees with
                                    ' multi-branch records, before the branch loop.
                                    If Not GetUniqueBrIDTS(CurrentProcessDate.Date) Then
                                        Return False
                                    End If
                                End If
                                ' These day-level steps run once before the branch loop:
                                ' getProcessedRecords, DeleteTRShTRByAttRegId with mode 3, then
                                ' DeductDayCalculation. A False from either of the last two stops
                                ' the whole restart.
                                getProcessedRecords(CurrentProcessDate.Date)
                                If Not DeleteTRShTRByAttRegId(EmpID, CurrentProcessDate.Date, vBranchId, 3) Then
                                    Return False
                                End If
                                If Not objDed.DeductDayCalculation(EmpID, CurrentProcessDate.Date) Then
                                    Return False
                                End If

                                For Each vRow As DataRow In tblDisBrID.Rows
                                    Dim vMultiBranchId As Integer = Convert.ToInt32(vRow("BranchId"))
                                    ' The main branch is always processed. Another branch is
                                    ' processed when it has an open-ended record (ToDate
                                    ' 2100-01-01). Without one, it is skipped only if some record
                                    ' ended before the current day: a branch that ended 10 March
                                    ' is skipped on 12 March. If neither query matches, the branch
                                    ' is still processed.
                                    If vBranchId <> vMultiBranchId Then
                                        Dim vRecord As DataRow() = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & vMultiBranchId & "' And ToDate='" & "2100-01-01 00:00:00" & "'")
                                        If vRecord.Length = 0 Then
                                            Dim vRecord1 As DataRow() = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & vMultiBranchId & "' And ToDate<'" & CurrentProcessDate.ToString("yyyy-MM-dd") & "'")
                                            If vRecord1.Length > 0 Then
                                                Continue For
                                            End If
                                        End If
                                    End If

                                    ' The BranchId field is overwritten for each branch and not
                                    ' restored, so later steps and later days read the last branch
                                    ' set here.
                                    BranchId = vMultiBranchId
                                    ' Account 232 uses shifts dated for this employee on this day,
                                    ' falling back to GetBranchDayShift when there are none. Other
                                    ' accounts load shifts through GetVariableByBranch.
                                    If vAccountId = 232 Then
                                        Dim vAvailableShifts As DataTable
                                        vAvailableShifts = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                                        If vAvailableShifts Is Nothing Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        If vAvailableShifts.Rows.Count > 0 Then
                                            rowAvailableShifts = vAvailableShifts.Select()
                                        Else
                                            If Not GetBranchDayShift(vMultiBranchId, CurrentProcessDate.ToString("yyyy-MM-dd")) Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If Not GetVariableByBranch(vMultiBranchId) Then
                                            Return False
                                        End If
                                    End If

                                    ' The two approval flags pick one of four time-log loaders:
                                    ' both 1 gives GetEmpTimeLogForTra, HW only gives FPHW, PWD
                                    ' only gives FPPWD, and neither gives FP.
                                    If vHWapproveStatus = 1 Then
                                        If vPWDapproveStatus = 1 Then
                                            If Not GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), vMultiBranchId) Then
                                                Return False
                                            End If
                                        Else
                                            If Not GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), vMultiBranchId) Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If vPWDapproveStatus = 1 Then
                                            If Not GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), vMultiBranchId) Then
                                                Return False
                                            End If
                                        Else
                                            If Not GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), vMultiBranchId) Then
                                                Return False
                                            End If
                                        End If
                                    End If

                                    ' CheckTimeRecord must pass before processDate runs.
                                    ' processDate receives the PWOS flag read for vBranchId even
                                    ' when another branch is being processed.
                                    If Not CheckTimeRecord(EmpID, CurrentProcessDate.Date, vMultiBranchId) Then
                                        Return False
                                    End If

                                    processDate(CurrentProcessDate.Date, vBranchPWOSFlag)
                                Next

                            Else
                                Dim vAttRegId As Integer
                                ' Manual-attendance path: the AttRegId is looked up with a
                                ' slash-formatted date. A 0 is treated as an error only when
                                ' ErrorFlag is set.
                                vAttRegId = objFenrotoDataHalper.GetAttRegIdByEIdDate(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                                If vAttRegId = 0 Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If

                                Dim vResult As Boolean
                                ' Break and STR rows for this AttRegId are deleted before shift
                                ' analysis. On failure the error is recorded and logged only when
                                ' the data helper set ErrorFlag, and False is returned either way.
                                vResult = objFenrotoDataHalper.DeleteBreakTRByAttRegId(vAttRegId)
                                If vResult = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("Variable Class : Function :" & "ShiftChangeReStart " & "DeleteBreakTRByAttRegId :-" & "EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return vResult
                                End If

                                Dim vSTRResult As Boolean
                                vSTRResult = objFenrotoDataHalper.DeleteSTRByAttRegId(vAttRegId)
                                If vSTRResult = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("Variable Class : Function :" & "ShiftChangeReStart " & "DeleteSTRByAttRegId :-" & "EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return vSTRResult
                                End If


                                ' Shift analysis reruns in Reprocess mode for the main vBranchId
                                ' only, with no per-branch loop as on the automatic path. A
                                ' failure is logged only when its ErrorFlag is set.
                                Dim clsshiftanalysisobj As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vBranchId, vAttRegId, "Reprocess", 0)
                                Dim mResult As Boolean
                                mResult = clsshiftanalysisobj.ShiftAnalysisTM()
                                If mResult = False Then
                                    If clsshiftanalysisobj.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = clsshiftanalysisobj.ErrorLog
                                        objerr.GetErrorMessage("Variable Class : Function :" & "ShiftChangeReStart " & "ShiftAnalysisTM  :-" & "EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return mResult
                                End If
                            End If
                        End If
                        ' The cursor advances only after the day has been handled or skipped. Any
                        ' early Return leaves it at the failing day.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("ShiftChangeReStart Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                Loop
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & vEndDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If
            Return True
        Catch ex As Exception
            ' Thrown errors end here, recorded in vErrorFlag and vErrorLog and logged with the
            ' account id. Helper failures that return False earlier do not pass through this
            ' block.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : ShiftChangeReStart " & ":-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function


End Class
