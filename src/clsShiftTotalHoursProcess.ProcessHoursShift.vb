' Turns an employee's shift time records for one day into per-branch hour totals and stores them,
' along with a weekly total. ProcessEmployeeHoursShift loads the records, choosing the query by
' mode, and hands them to ProcessHoursShift. ProcessHoursShift walks the records in order and
' collects consecutive same-branch records into running totals. Each time the branch changes, and
' at the last row, it merges those totals into the class-level tblEmployeeHour. It then works out
' the week window around the process date, saves tblEmployeeHour, and stores the weekly total.
' Failures set vErrorFlag and vErrorLog and return False rather than throwing to the caller.
Imports System.Data.SqlClient
Imports TimeManager.EmployeeManagement
Imports TimeManager.DeviceLog
Imports TimeManager.Branch
Imports System.Math

Partial Public Class clsShiftTotalHoursProcess

#Region "Variables"
#End Region

#Region "Funtions"
    ''' <summary>
    ''' Entry point for one employee, registration and date. It returns False when the records
    ''' cannot be loaded, when ProcessHoursShift fails, or when an exception is caught; in each case
    ''' the error state is left in vErrorFlag and vErrorLog.
    ''' </summary>
    Public Function ProcessEmployeeHoursShift(ByVal EmpId As Integer, ByVal AttRegId As Integer, ByVal BranchId As Integer,
                                      ByVal vProcessDate As Date, ByVal vMode As String) As Boolean
        'This function can be used to process a shift total hours of an employee
        Try
            ClearErrors()
            Dim tblTimeRecords As DataTable
            Dim success As Boolean



            ' Any mode other than the exact string "Reprocess" uses the first query; the
            ' comparison is case-sensitive.
            If vMode <> "Reprocess" Then
                Dim vDefDate As New Date(1900, 1, 1, 0, 0, 0)
                ' The 1900-01-01 00:00:00 value is passed as the second date argument, and dates
                ' go to the helper as formatted strings rather than Date values.
                tblTimeRecords = objFenrotoDataHalper.GetShTRByAttIdEmpId(AttRegId, EmpId, vProcessDate.ToString("yyyy-MM-dd"), vDefDate.ToString("yyyy-MM-dd HH:mm:ss"))
                ' A Nothing table means the query failed. The helper's error is copied only when
                ' its ErrorFlag is set; otherwise False comes back with no error text.
                If tblTimeRecords Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Else
                tblTimeRecords = objFenrotoDataHalper.GetShTRByAIDEIdPDate(AttRegId, EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                If tblTimeRecords Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If

            ' The date is passed as a yyyy-MM-dd string into a Date parameter, so VB converts it
            ' back, and any time of day on vProcessDate is lost.
            success = ProcessHoursShift(EmpId, AttRegId, tblTimeRecords, vProcessDate.ToString("yyyy-MM-dd"), vMode, BranchId)
            If success = False Then
                Return False
            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ProcessEmployeeHoursShift :" & ex.Message
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Core pass over the time records. It keeps a run of totals for the current branch, and the
    ''' rows must arrive in an order in which records of one branch sit next to each other to share
    ''' a run. It writes into tblEmployeeHour, which lives outside this method, and then saves it.
    ''' Reprocess mode skips the contract-hour weekly sums.
    ''' </summary>
    Public Function ProcessHoursShift(ByVal EmpId As Integer, ByVal AttRegId As Integer, ByVal tblTimeRecords As DataTable,
                                 ByVal vProcessDate As Date, ByVal vMode As String, ByVal BranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vMaxOutTime As New Date(1900, 1, 1, 0, 0, 0)
            Dim vPreBrId As Integer = 0
            Dim vPreOutTime As New Date(1900, 1, 1, 0, 0, 0)
            ' count is the index of the last row, and vLastBrId is the index of the current row;
            ' the two are compared to detect the final record.
            Dim count As Integer = tblTimeRecords.Rows.Count - 1
            Dim vLastBrId As Integer = 0
            ' The v* accumulators below hold the totals of the current branch run until it is
            ' flushed into tblEmployeeHour.
            Dim vWorkedHour As Integer = 0 ''To store each branc hours
            Dim vNetHour As Integer = 0 ''To store each branc hours
            Dim vLateDeMin As Integer = 0
            Dim vEalyDeMin As Integer = 0
            Dim vDedHour As Integer = 0
            Dim vBreakMin As Integer = 0
            Dim vIsDefault As Integer = 0
            Dim vJobRoleId As Integer = 0
            Dim vIgnorBreak As Integer = 0


            For Each row As DataRow In tblTimeRecords.Rows
                Dim vShTrId As Integer = Convert.ToInt32(row("ShTrId"))
                Dim vBranchId As Integer = Convert.ToInt32(row("BranchId"))
                Dim vShiftId As Integer = Convert.ToInt32(row("ShiftId"))
                ' Formatting and then assigning back to Date rounds the value through a string,
                ' which drops fractional seconds.
                Dim vInTime As Date = Convert.ToDateTime(row("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                Dim vOutTime As Date = Convert.ToDateTime(row("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                Dim vAttDate As Date = Convert.ToDateTime(row("AttDate")).ToString("yyyy-MM-dd")
                ' Job roles are fetched for every row, including rows with no clock-out. If
                ' several rows come back, the last one's JobRoleId and IgnorBreak win.
                Dim tblJoRoles As DataTable = objFenrotoDataHalper.GetJobRoleEmpIdShId(EmpId, vShiftId, vProcessDate)

                If tblJoRoles Is Nothing Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
                ' Reset per row so a shift with no job role does not inherit the previous row's
                ' values.
                vJobRoleId = 0
                vIgnorBreak = 0

                If tblJoRoles.Rows.Count > 0 Then
                    For Each jobrow As DataRow In tblJoRoles.Rows
                        vJobRoleId = Convert.ToInt32(jobrow("JobRoleId"))
                        vIgnorBreak = Convert.ToInt32(jobrow("IgnorBreak"))
                    Next
                End If

                ' An out time of 1900-01-01 00:00:00 means the record has no clock-out. It adds
                ' nothing to the totals and leaves vPreBrId alone, but it still moves the row
                ' counter.
                If vOutTime.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                    ' The first real clock-out seeds vMaxOutTime; after that it only moves later.
                    If vMaxOutTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                        vMaxOutTime = vOutTime ''Get the latest out time to compare
                    Else
                        If vMaxOutTime < vOutTime Then
                            vMaxOutTime = vOutTime
                        End If
                    End If

                    Dim vShiftNme As String = GetShiftName(vShiftId)

                    ' An empty shift name aborts the whole run. No error text is set at this
                    ' point.
                    If vShiftNme = "" Then
                        Return False
                    End If

                    Dim tblShiftTime As DataTable = objFenrotoDataHalper.getShiftTime(vShiftId)

                    If tblShiftTime Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If


                    Dim tblBranchTR As DataTable = objFenrotoDataHalper.GetBrTRByShTr(vShTrId)

                    If tblBranchTR Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    Dim vMinIn As New Date(1900, 1, 1, 0, 0, 0)
                    Dim vMaxOut As New Date(1900, 1, 1, 0, 0, 0)
                    Dim vPredPlus As Integer = 0

                    ' Only the time of day is kept, and the last shift-time row wins. PlusDay
                    ' decides whether the shift ends on the following day.
                    For Each scRow As DataRow In tblShiftTime.Rows
                        vMinIn = Convert.ToDateTime(scRow("InTime")).ToString("HH:mm")
                        vMaxOut = Convert.ToDateTime(scRow("OutTime")).ToString("HH:mm")
                        vPredPlus = Convert.ToInt32(scRow("PlusDay"))
                    Next

                    ' The shift start is rebuilt on the attendance date. For a 22:00 to 06:00
                    ' shift with PlusDay 1, the start lands at 22:00 on the attendance day and the
                    ' end at 06:00 the next day.
                    vMinIn = New Date(vAttDate.Year, vAttDate.Month, vAttDate.Day, vMinIn.Hour, vMinIn.Minute, 0)

                    If vPredPlus = 1 Then
                        Dim temDate As Date = vAttDate.AddDays(1).Date
                        vMaxOut = New Date(temDate.Year, temDate.Month, temDate.Day, vMaxOut.Hour, vMaxOut.Minute, 0)
                    Else
                        vMaxOut = New Date(vAttDate.Year, vAttDate.Month, vAttDate.Day, vMaxOut.Hour, vMaxOut.Minute, 0)
                    End If


                    Dim tblDeductionRule As DataTable = GetDeductionRuleDetails(vShiftId)

                    If tblDeductionRule Is Nothing Then
                        Return False
                    End If

                    ''add value to the table

                    If vPreBrId = 0 Then
                        'First record with a clock-out added to table
                        vWorkedHour = CalulateHours(vInTime, vOutTime)
                        ' For a shift named "Variable", no deduction hours or breaks are counted
                        ' and the run is flagged IsDefault = 1. Otherwise deduction hours start
                        ' equal to the worked hours.
                        If vShiftNme <> "Variable" Then
                            vDedHour = CalulateHours(vInTime, vOutTime)
                            ' Break time is summed from each branch record's BOutTime to BInTime.
                            ' Both values are cut to whole minutes first, so seconds never count.
                            For Each bRow As DataRow In tblBranchTR.Rows
                                Dim vBOutTime As Date = Convert.ToDateTime(bRow("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                Dim vBInTime As Date = Convert.ToDateTime(bRow("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                vBreakMin = vBreakMin + CalulateHours(vBOutTime, vBInTime)
                            Next
                        Else
                            vIsDefault = 1
                        End If


                    Else
                        'check whether last record Branch id is equal to current branch id
                        If vPreBrId = vBranchId Then
                            'Same branch record calculate variarbles
                            vWorkedHour = vWorkedHour + CalulateHours(vInTime, vOutTime)
                            ' Same branch as the previous clocked-out record: the current record
                            ' is added onto the running totals instead of starting a new run.
                            If vShiftNme <> "Variable" Then
                                vDedHour = vDedHour + CalulateHours(vInTime, vOutTime)
                                For Each bRow As DataRow In tblBranchTR.Rows
                                    Dim vBOutTime As Date = Convert.ToDateTime(bRow("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                    Dim vBInTime As Date = Convert.ToDateTime(bRow("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                    vBreakMin = vBreakMin + CalulateHours(vBOutTime, vBInTime)
                                Next
                            Else
                                vIsDefault = 1
                            End If
                        Else
                            'Different branch record calculate variarbles
                            'Check the same branch record is already there
                            Dim dtEmployee() As DataRow = tblEmployeeHour.Select("AttRegId='" & AttRegId & "' And BranchId='" & vPreBrId & "'")
                            ' The previous branch's run is being closed. If tblEmployeeHour
                            ' already holds a row for this registration and branch, its values are
                            ' read, that row is removed, and a summed row is added back, so each
                            ' branch keeps one row.
                            If dtEmployee.Count > 0 Then
                                Dim vTTHour As Integer = 0
                                Dim vTTLateDeMin As Integer = 0
                                Dim vTTEarDeMin As Integer = 0
                                Dim vTTDedHour As Integer = 0
                                Dim vTTBreak As Integer = 0
                                Dim vTTISdef As Integer = 0
                                ' If several rows match, all of them are removed, but only the
                                ' last one's values survive into the sum.
                                For Each DRow As DataRow In dtEmployee

                                    'Get Data from Datatabel 
                                    vTTHour = Convert.ToInt32(DRow("TotalHours"))
                                    vTTLateDeMin = Convert.ToInt32(DRow("LateDeMin"))
                                    vTTEarDeMin = Convert.ToInt32(DRow("EarlyDeMin"))
                                    vTTDedHour = Convert.ToInt32(DRow("DeductionHour"))
                                    vTTBreak = Convert.ToInt32(DRow("BreakHours"))
                                    ' IsDefault comes from the stored row, not from the run just
                                    ' closed, so a merge keeps the earlier flag.
                                    vTTISdef = Convert.ToInt32(DRow("IsDefault"))
                                    'Remvove earlier same branch row
                                    tblEmployeeHour.Rows.Remove(DRow)
                                Next
                                'Adding amount to the calculated one 
                                Dim vTotalHours As Integer = vWorkedHour + vTTHour
                                Dim vTotalLateDedMin As Integer = vLateDeMin + vTTLateDeMin
                                Dim vTotalEaDedMin As Integer = vEalyDeMin + vTTEarDeMin
                                Dim vTotalDedHour As Integer = vDedHour + vTTDedHour
                                Dim vTotalBreaks As Integer = vBreakMin + vTTBreak

                                ' Values are added by position and must follow the column order of
                                ' tblEmployeeHour: AttRegId, BranchId, TotalHours, LateDeMin,
                                ' EarlyDeMin, DeductionHour, BreakHours, IsDefault, JobRoleId,
                                ' IgnorBreak, MBFlag, MBreakmin (no manual-break rule here: 0, 0).
                                tblEmployeeHour.Rows.Add(AttRegId, vPreBrId, vTotalHours, vTotalLateDedMin, vTotalEaDedMin, vTotalDedHour, vTotalBreaks, vTTISdef, vJobRoleId, vIgnorBreak, 0, 0)
                            Else
                                ' First row for this branch: the run's totals are written as they
                                ' stand.
                                tblEmployeeHour.Rows.Add(AttRegId, vPreBrId, vWorkedHour, vLateDeMin, vEalyDeMin, vDedHour, vBreakMin, vIsDefault, vJobRoleId, vIgnorBreak, 0, 0)

                            End If
                            'Reinitialize variable 
                            vWorkedHour = 0
                            ' The accumulators are cleared so that the new branch starts from
                            ' zero. The current record then seeds the new run below.
                            vLateDeMin = 0
                            vEalyDeMin = 0
                            vDedHour = 0
                            vBreakMin = 0
                            vIsDefault = 0
                            ' The current record opens the new branch run, using the same rules as
                            ' the first record.
                            vWorkedHour = CalulateHours(vInTime, vOutTime)
                            If vShiftNme <> "Variable" Then
                                vDedHour = CalulateHours(vInTime, vOutTime)
                                For Each bRow As DataRow In tblBranchTR.Rows
                                    Dim vBOutTime As Date = Convert.ToDateTime(bRow("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                    Dim vBInTime As Date = Convert.ToDateTime(bRow("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                    vBreakMin = vBreakMin + CalulateHours(vBOutTime, vBInTime)
                                Next
                            Else
                                vIsDefault = 1
                            End If
                        End If
                    End If

                    ' The final row flushes the current run into tblEmployeeHour. The check sits
                    ' inside the clocked-out branch, so if the last row has no clock-out, the run
                    ' still open is never written here.
                    If count = vLastBrId Then

                        ' Same read, remove and re-add merge as for a branch change, but keyed to
                        ' the current branch.
                        Dim dtEmployee() As DataRow = tblEmployeeHour.Select("AttRegId='" & AttRegId & "' And BranchId='" & vBranchId & "'")

                        If dtEmployee.Count > 0 Then
                            Dim vTTHour As Integer = 0
                            Dim vTTLateDeMin As Integer = 0
                            Dim vTTEarDeMin As Integer = 0
                            Dim vTTDedHour As Integer = 0
                            Dim vTTBreak As Integer = 0
                            Dim vTTISdef As Integer = 0
                            For Each DRow As DataRow In dtEmployee

                                'Get Data from Datatabel 
                                vTTHour = Convert.ToInt32(DRow("TotalHours"))
                                vTTLateDeMin = Convert.ToInt32(DRow("LateDeMin"))
                                vTTEarDeMin = Convert.ToInt32(DRow("EarlyDeMin"))
                                vTTDedHour = Convert.ToInt32(DRow("DeductionHour"))
                                vTTBreak = Convert.ToInt32(DRow("BreakHours"))
                                vTTISdef = Convert.ToInt32(DRow("IsDefault"))
                                'Remvove earlier same branch row
                                tblEmployeeHour.Rows.Remove(DRow)
                            Next
                            'Adding amount to the calculated one 
                            Dim vTotalHours As Integer = vWorkedHour + vTTHour
                            Dim vTotalLateDedMin As Integer = vLateDeMin + vTTLateDeMin
                            Dim vTotalEaDedMin As Integer = vEalyDeMin + vTTEarDeMin
                            Dim vTotalDedHour As Integer = vDedHour + vTTDedHour
                            Dim vTotalBreaks As Integer = vBreakMin + vTTBreak

                            ' The argument order must match tblEmployeeHour's columns, as in the
                            ' merge above.
                            tblEmployeeHour.Rows.Add(AttRegId, vBranchId, vTotalHours, vTotalLateDedMin, vTotalEaDedMin, vTotalDedHour, vTotalBreaks, vTTISdef, vJobRoleId, vIgnorBreak, 0, 0)
                        Else
                            tblEmployeeHour.Rows.Add(AttRegId, vBranchId, vWorkedHour, vLateDeMin, vEalyDeMin, vDedHour, vBreakMin, vIsDefault, vJobRoleId, vIgnorBreak, 0, 0)
                        End If
                    End If
                    ' Only clocked-out rows move vPreBrId, so a row with no clock-out between two
                    ' rows of one branch does not split the run.
                    vPreBrId = vBranchId

                End If
                vPreOutTime = vOutTime
                ' Advanced for every row, with or without a clock-out, so it stays equal to the
                ' row index.
                vLastBrId = vLastBrId + 1

            Next
            ' Storing and the weekly total happen only when tblEmployeeHour has rows. Otherwise
            ' the method returns True having saved nothing.
            If tblEmployeeHour.Rows.Count > 0 Then
                Dim vBasicHour As Integer = 0
                Dim vConfigheour As Integer = 0
                Dim vEarningHour As Double = 0.0
                Dim vConHourMin As Integer = 0
                Dim vEarningRate As Double = 0.0
                Dim vWStrDate As New Date(1900, 1, 1, 0, 0, 0)
                Dim vGetShiftHours As DataTable = Nothing

                ' The day name returned by the helper marks where a week starts. An empty result
                ' means failure.
                Dim vDayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek()
                ''get the weekEndDate
                If vDayOfWeek = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                Dim vWEndDate As New Date(1900, 1, 1, 0, 0, 0)
                ' Day names are compared as text using the current culture's "dddd" format, so the
                ' helper must return names in the same language.
                Dim vCDAYName As String = vProcessDate.ToString("dddd")

                ' If the process date falls on the week's start day, the window runs from that
                ' date to six days later. Otherwise GetEndDateOfWeek supplies the start and the
                ' end is six days after it.
                If vCDAYName = vDayOfWeek Then
                    vWStrDate = vProcessDate.Date
                    vWEndDate = vProcessDate.Date
                    vWEndDate = vWEndDate.AddDays(6)
                Else
                    Dim DayIndex As Integer = GetDayIndex(vDayOfWeek)
                    vWStrDate = GetEndDateOfWeek(DayIndex, vProcessDate.Date)
                    vWEndDate = vWStrDate.AddDays(6)

                End If
                ' A 1900-01-01 year start throws only when the helper has flagged an error.
                ' Without the flag, processing carries on using that value.
                vYearSDate = objFenrotoDataHalper.GetYearStartDate()
                If vYearSDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If

                ' The day before the leave year starts. The week containing it is found the same
                ' way, so the week that straddles the year boundary can be split in two.
                Dim vLastWStDate As Date = vYearSDate.AddDays(-1).Date

                Dim vLWeekStrDate As New Date(1900, 1, 1, 0, 0, 0)
                Dim vLWeekEndDate As New Date(1900, 1, 1, 0, 0, 0)
                Dim vLDayName As String = vLastWStDate.ToString("dddd")
                If vLDayName = vDayOfWeek Then
                    vLWeekStrDate = vLastWStDate.Date
                    vLWeekEndDate = vLastWStDate.Date
                    vLWeekEndDate = vLWeekEndDate.AddDays(6)
                Else
                    Dim vLDayIndex As Integer = GetDayIndex(vDayOfWeek)
                    vLWeekStrDate = GetEndDateOfWeek(vLDayIndex, vLastWStDate.Date)
                    vLWeekEndDate = vLWeekStrDate.AddDays(6)
                End If

                Dim vLWStr As Date = vLWeekStrDate.Date
                Dim vLStr As Date = vLastWStDate.Date
                Dim vYearStr As Date = vYearSDate.Date
                Dim vYEEnd As Date = vLWeekEndDate.Date
                'Using ProcessDate as the leave process date, Check the earning leave week
                If vProcessDate.ToString("yyyy-MM-dd") >= vLWStr.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= vLStr.ToString("yyyy-MM-dd") Then
                    ' The yyyy-MM-dd strings compare in the same order as the dates. A process
                    ' date from the straddling week's start through the day before the year start
                    ' gets a window cut off at that day.
                    vWStrDate = vLWStr.ToString("yyyy-MM-dd")
                    vWEndDate = vLStr.ToString("yyyy-MM-dd")
                End If

                'Using ProcessDate as the leave process date, Check the leave year start date
                If vProcessDate.ToString("yyyy-MM-dd") >= vYearStr.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= vYEEnd.ToString("yyyy-MM-dd") Then
                    ' The other half of the split week. For example, with a Monday-to-Sunday
                    ' straddling week and a year starting on Thursday, a Tuesday process date gets
                    ' Monday to Wednesday and a Friday gets Thursday to Sunday.
                    vWStrDate = vYearStr.ToString("yyyy-MM-dd")
                    vWEndDate = vYEEnd.ToString("yyyy-MM-dd")
                End If

                'Using ProcessDate as the leave process date, Check the leave year
                Dim tblEarnLeaveSys As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(BranchId, vProcessDate.ToString("yyyy-MM-dd"))
                If tblEarnLeaveSys Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
                ' The last row's EarnLeavePersentage wins. With no rows, the rate stays 0.0.
                For Each eaRow As DataRow In tblEarnLeaveSys.Rows
                    vEarningRate = Convert.ToDouble(eaRow("EarnLeavePersentage"))
                Next

                Dim vProcWeekEndDate As New Date(1900, 1, 1)

                ' Reprocess mode skips the contract-hour lookup and the weekly sums below, but
                ' still stores the hours.
                If vMode <> "Reprocess" Then
                    Dim tblHourConfig As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                    If tblHourConfig Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                    Dim vConHour As Double = 0.0
                    If tblHourConfig.Rows.Count > 0 Then
                        ' The contract hours are read from the first column of the first row,
                        ' going through a string.
                        vConHour = Convert.ToDouble(tblHourConfig.Rows(0)(0).ToString)
                    Else
                        vConHour = 0.0
                    End If

                    Dim vBConHour As Integer = 0
                    ' The branch contract hours are looked up only when the employee has none. A
                    ' branch value of 0 with no error flag is not an error, and processing
                    ' continues with no contract hours.
                    If vConHour = 0.0 Then

                        vBConHour = objFenrotoDataHalper.GetBranchContractHour(BranchId)
                        If vBConHour = 0 Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                Return False
                            End If
                        End If
                    End If

                    If vConHour > 0.0 Then
                        ' Hours become minutes; assigning to an Integer rounds, so 37.5 hours
                        ' gives 2250.
                        vConfigheour = vConHour * 60
                        vEarningHour = CalcEarnHour(vConfigheour, vEarningRate)
                    End If
                    ' vBConHour is nonzero only when vConHour was zero, so at most one of the two
                    ' weekly sums below runs.
                    If vBConHour > 0 Then
                        vConHourMin = vBConHour * 60
                    End If


                    If vConfigheour > 0 Then
                        ' The shift totals for the week window are summed. Rows with IsDefault 0
                        ' contribute their deducted hours, and Variable-shift rows, with IsDefault
                        ' 1, contribute their actual hours.
                        vGetShiftHours = GetShiftTotalHours(vWStrDate.Date.ToString("yyyy-MM-dd"), vWEndDate.Date.ToString("yyyy-MM-dd"), EmpId)

                        If vGetShiftHours Is Nothing Then
                            Return False
                        End If

                        For Each shRow As DataRow In vGetShiftHours.Rows
                            Dim vActulaHours As Integer = Convert.ToInt32(shRow("ActulaHours"))
                            Dim vEarlyDedHours As Integer = Convert.ToInt32(shRow("EarlyDeHours"))
                            Dim vLateDedHours As Integer = Convert.ToInt32(shRow("LateDeHours"))
                            Dim vDedHours As Integer = Convert.ToInt32(shRow("DeductedHour"))
                            Dim vBreakHours As Integer = Convert.ToInt32(shRow("BreakHour"))
                            Dim vShIsDefault As Integer = Convert.ToInt32(shRow("IsDefault"))
                            If vShIsDefault = 0 Then
                                vBasicHour = vBasicHour + vDedHours
                            Else
                                vBasicHour = vBasicHour + vActulaHours
                            End If

                        Next

                    End If
                    If vConHourMin > 0 Then
                        ' Same summing rule as above, reached through the branch contract hours
                        ' instead.
                        vGetShiftHours = GetShiftTotalHours(vWStrDate.Date.ToString("yyyy-MM-dd"), vWEndDate.Date.ToString("yyyy-MM-dd"), EmpId)

                        If vGetShiftHours Is Nothing Then
                            Return False
                        End If

                        For Each shRow As DataRow In vGetShiftHours.Rows
                            Dim vActulaHours As Integer = Convert.ToInt32(shRow("ActulaHours"))
                            Dim vEarlyDedHours As Integer = Convert.ToInt32(shRow("EarlyDeHours"))
                            Dim vLateDedHours As Integer = Convert.ToInt32(shRow("LateDeHours"))
                            Dim vDedHours As Integer = Convert.ToInt32(shRow("DeductedHour"))
                            Dim vBreakHours As Integer = Convert.ToInt32(shRow("BreakHour"))
                            Dim vShIsDefault As Integer = Convert.ToInt32(shRow("IsDefault"))
                            If vShIsDefault = 0 Then
                                vBasicHour = vBasicHour + vDedHours
                            Else
                                vBasicHour = vBasicHour + vActulaHours
                            End If

                        Next

                    End If
                End If

                'Store the hours to database
                Dim success As Boolean = StoreEmpTotalHours(tblEmployeeHour, EmpId)
                ' The per-branch rows are saved first. If that fails, the weekly total is not
                ' written.
                If success = False Then
                    Return False
                End If

                'Store the weekly hours  to database

                Dim vStoreWstatus As Boolean = StoreTotalWeeklyHours(EmpId, vWEndDate.Date.ToString("yyyy-MM-dd"), CInt(TotalBasicHours))
                ' The weekly total is keyed to the window's end date and takes the class-level
                ' TotalBasicHours, converted with CInt.
                If vStoreWstatus = False Then
                    Return False
                End If
            Else
                ''Employee don't worked this date
            End If
            ' Reached both after storing and when there were no rows to store.
            Return True
        Catch ex As Exception
            vErrorFlag = True
            ' Any exception, including the ones thrown for helper failures, ends here with the
            ' message prefixed.
            vErrorLog = "clsShiftTotalHoursProcess --> ProcessHours :" & ex.Message
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Rounds a time to a multiple of vRoundOff minutes within the hour, going by the minute field
    ''' only; seconds are left as they are. A vRoundOff of 0, or a minute already on a multiple,
    ''' returns the time unchanged.
    ''' </summary>
    Private Function RoundingTime(ByVal baseTime As Date, ByVal vRoundOff As Integer, ByVal vROStatus As String) As Date
        If vRoundOff <> 0 Then
            ' For example, with vRoundOff 15 and 08:07, the remainder is 7.
            Dim vSubHour As Integer = (baseTime.Minute Mod vRoundOff)
            If vSubHour = 0 Then

            Else
                ' "CustomIn", "CustomIn2" and "Upper" round up, so 08:07 becomes 08:15. Rounding
                ' up can carry into the next hour, so 08:59 becomes 09:00.
                If vROStatus = "CustomIn" Then
                    baseTime = baseTime.AddMinutes(vRoundOff - vSubHour)
                ElseIf vROStatus = "CustomIn2" Then
                    baseTime = baseTime.AddMinutes(vRoundOff - vSubHour)
                ElseIf vROStatus = "Custom" Or vROStatus = "CustomOut2" Then
                    ' "Custom", "CustomOut2" and "Lower" round down, so 08:07 becomes 08:00.
                    baseTime = baseTime.AddMinutes(-vSubHour)
                Else
                    If vROStatus = "Upper" Then
                        baseTime = baseTime.AddMinutes(vRoundOff - vSubHour)
                    ElseIf vROStatus = "Lower" Then
                        baseTime = baseTime.AddMinutes(-vSubHour)
                    Else
                        ' Any other status rounds to the nearest multiple, and a remainder of
                        ' exactly half rounds up. With vRoundOff 15, 08:07 goes to 08:00 because
                        ' 7.5 > 7, while 08:08 goes to 08:15.
                        If (vRoundOff / 2) > vSubHour Then
                            baseTime = baseTime.AddMinutes(-vSubHour)
                        Else
                            baseTime = baseTime.AddMinutes(vRoundOff - vSubHour)
                        End If
                    End If

                End If

            End If
        End If
        Return baseTime

    End Function


#End Region


End Class
