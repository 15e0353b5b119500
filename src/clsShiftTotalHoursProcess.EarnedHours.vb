' Records an employee's earned hours and contract earned hours for one day, then adds them to a
' weekly row keyed by employee and week end date, and to the employee's available leave balance.
' Each store follows the same chain: read the day row, insert or update it depending on the mode,
' call the weekly store, and have the weekly store call the leave store. ReporcessAttDate compares
' a day's worked time with what is left of the employee's or branch's weekly contract. It either
' stores contract earned hours for the part that still fits, or has clsDeductTHourEHour deduct
' them for the rest of the week, moving forward one day at a time. All methods share the class's
' vErrorFlag and vErrorLog through ClearErrors and report failure by returning False or Nothing
' instead of throwing to the caller.
Imports System.Data.SqlClient
Imports TimeManager.Core
Imports TimeManager.BusinessLogic
Imports TimeManager.Branch
Imports TimeManager.Employee
Imports TimeManager.Leave

Partial Public Class clsShiftTotalHoursProcess

    ''' <summary>
    ''' Adds or sets one day's earned hours, then passes the same amount on to the weekly and leave
    ''' totals. vMode decides how an existing day row is treated. Outside "Reprocess", the stored
    ''' EarnedHour is added to vTotalEH. In "Reprocess", vTotalEH is passed without reading the
    ''' stored value.
    ''' </summary>
    Public Function StoreEmpEHDateWise(ByVal EmpId As Integer, ByVal vProcessDate As Date, ByVal vTotalEH As Double, ByVal vLastOutTime As Date, ByVal vMode As String, ByVal vEndDate As Date) As Boolean
        Try
            'Clear Error
            ClearErrors()
            ' A null table means the lookup failed. Throwing the helper's ErrorLog sends it
            ' through the Catch, so the message gets this method's prefix. Formatting as
            ' yyyy-MM-dd and parsing back with CDate drops the time of day before the call.
            Dim vDtCheckEarnHourData As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
            If vDtCheckEarnHourData Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' The comparison is exact and case-sensitive, so any other text, including
            ' "reprocess", takes the additive path.
            If vMode <> "Reprocess" Then
                If vDtCheckEarnHourData.Rows.Count = 0 Then
                    'New Record
                    Dim vInsertEarnHourData As Boolean = objFenrotoDataHalper.InsertEarnHourEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalEH, 0, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")))
                    If vInsertEarnHourData = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                Else
                    ' Each row gets its own sum of vTotalEH and that row's EarnedHour, and the sum
                    ' is not carried between rows. Example: stored 2.5 plus incoming 1.25 writes
                    ' 3.75 to the day.
                    Dim vCheckTotalEH As Double = vTotalEH
                    For Each vDrEarnRow As DataRow In vDtCheckEarnHourData.Rows
                        Dim vEarnHour As Double = Convert.ToDouble(vDrEarnRow.Item("EarnedHour"))
                        vCheckTotalEH = vTotalEH + vEarnHour
                        Dim vUpdateEarnHourData As Boolean = objFenrotoDataHalper.UpdateEarnHourEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vCheckTotalEH, 0, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")))
                        If vUpdateEarnHourData = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    Next
                End If

            Else
                If vDtCheckEarnHourData.Rows.Count = 0 Then
                    'New Record
                    Dim vLastOutTime1 As Date = New Date(1900, 1, 1, 0, 0, 0)
                    Dim vInsertEarnHourData As Boolean = objFenrotoDataHalper.InsertEarnHourEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalEH, 0, CDate(vLastOutTime1.ToString("yyyy-MM-dd HH:mm:ss")))
                    If vInsertEarnHourData = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                Else
                    ' Only the earned hour value is passed here, so the last out time is not given
                    ' to this call.
                    Dim vUpdateEarnHourData As Boolean = objFenrotoDataHalper.UpdateEHByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalEH)
                    If vUpdateEarnHourData = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If

            ' The weekly and leave totals receive vTotalEH as given in both modes, not the
            ' combined day value written above. vEndDate identifies the week row.
            If StoreTotalWeeklyEarnHours(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalEH) = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including the helper errors rethrown above, ends here, so callers
            ' only ever see False with vErrorFlag set.
            vErrorFlag = True
            vErrorLog = "StoreEmpEHDateWise :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a day's earned hours to the employee's week row for vEndDate, creating that row when
    ''' none exists, and then to the leave balance through StoreEmpEarnHour. Helper failures are not
    ''' thrown. The helper's message is copied only when the helper raised its own flag, so False
    ''' can come back with vErrorLog left empty.
    ''' </summary>
    Private Function StoreTotalWeeklyEarnHours(ByVal EmpId As Integer, ByVal vEndDate As Date, ByVal vTotalEarnHours As Double) As Boolean
        Try
            'Clear Error
            ClearErrors()
            ' The same week lookup feeds the other weekly stores, whose rows carry the
            ' TotalEarnHours, ConEarnHours and TotalHours columns read below.
            Dim vempWeekDt As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If vempWeekDt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            Else
                ''insert when 0rows
                If vempWeekDt.Rows.Count = 0 Then

                    ' A missing week row is created with this day's amount as the whole weekly
                    ' earned total.
                    Dim vInsertData As Boolean = objFenrotoDataHalper.InsertEmpWeekEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalEarnHours)
                    If vInsertData = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    ''update when 1 row
                Else
                    ' vCalTotalHours keeps growing across rows. With several rows, each update
                    ' writes the incoming amount plus every row seen so far. With one row it
                    ' writes incoming plus stored, for example 4 stored and 1.5 incoming gives
                    ' 5.5. A DBNull total counts as 0.
                    Dim vCalTotalHours As Double = vTotalEarnHours
                    For Each vDr As DataRow In vempWeekDt.Rows
                        Dim vTEHour As Double = CDbl((IIf(IsDBNull(vDr.Item("TotalEarnHours")), 0, vDr.Item("TotalEarnHours"))))
                        vCalTotalHours = vCalTotalHours + vTEHour
                        Dim vUpdateEmpWeekHour As Boolean = objFenrotoDataHalper.UpdateEmpWeekEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vCalTotalHours)
                        If vUpdateEmpWeekHour = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    Next
                End If
            End If
            ''update empLeave
            Dim vUpdateLeave As Boolean = StoreEmpEarnHour(EmpId, vTotalEarnHours)
            ' The leave balance is touched only after the week row succeeds, because an earlier
            ' failure has already returned.
            If vUpdateLeave = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreTotalWeeklyEarnHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores contract earned hours on an existing day row and adds them to the week's contract
    ''' total and the leave balance. It never inserts a day row. When the day lookup returns no
    ''' rows, nothing is written in either mode and the method returns True.
    ''' </summary>
    Public Function StoreEmpConEHDateWise(ByVal EmpId As Integer, ByVal vProcessDate As Date, ByVal vTotalConEH As Double, ByVal vMode As String, ByVal vEndDate As Date, ByVal vConMin As Integer) As Boolean
        ' Ends True only when vConMin is positive and the last row's stored EmpConEH equals
        ' vTotalConEH. In that case the weekly total is skipped, so storing the same value for a
        ' day again does not add it to the week twice.
        Dim vProcess As Boolean = False
        Try
            'Clear Error
            ClearErrors()
            Dim vDtCheckEarnHourData As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
            If vDtCheckEarnHourData Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            ' Outside reprocess mode vConMin picks the arithmetic. When it is 0, the stored
            ' EmpConEH is added to the incoming value. When it is positive, the incoming value
            ' replaces the stored one.
            If vMode <> "Reprocess" Then
                Dim vConEHour As Double = vTotalConEH
                If vDtCheckEarnHourData.Rows.Count > 0 Then
                    For Each vDrEarnRow As DataRow In vDtCheckEarnHourData.Rows
                        ' A DBNull stored contract earned hour counts as 0.
                        Dim vPrevConEH As Double = CDbl(IIf(IsDBNull(vDrEarnRow.Item("EmpConEH")), 0, vDrEarnRow.Item("EmpConEH")))
                        If vConMin > 0 Then
                            If vPrevConEH = vTotalConEH Then
                                vProcess = True
                            Else
                                vProcess = False
                            End If
                        Else
                            ' Additive case: vConEHour is recomputed from vTotalConEH for each row
                            ' and not carried between rows. Example: stored 1.2 plus incoming 0.8
                            ' writes 2.
                            vConEHour = vTotalConEH + vPrevConEH
                        End If
                        ' With a positive vConMin, vConEHour is still vTotalConEH here, so the day
                        ' value is overwritten with the incoming amount.
                        Dim vUpdateEarnHourData As Boolean = objFenrotoDataHalper.UpdateConEHEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vConEHour)
                        If vUpdateEarnHourData = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    Next
                    ''Store Total Weekly Con Earn Hours
                    If vProcess = False Then
                        If StoreTotalWeeklyConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then
                            Return False
                        End If
                    End If

                End If
            Else

                ' In reprocess mode the day row is updated only when vConMin is 0. The weekly and
                ' leave totals are added to whenever the day row exists, whatever vConMin is.
                If vDtCheckEarnHourData.Rows.Count > 0 Then
                    If vConMin = 0 Then
                        Dim vUpdateEarnHourData As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalConEH)
                        If vUpdateEarnHourData = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    ''Store Total Weekly Con Earn Hours
                    If StoreTotalWeeklyConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then
                        Return False
                    End If

                End If

            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpConEHDateWise :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds contract earned hours to the week row's ConEarnHours and then to the leave balance
    ''' through StoreEmpConEarnHour. No week row is created when none exists, yet the leave balance
    ''' is still updated in that case.
    ''' </summary>
    Private Function StoreTotalWeeklyConEH(ByVal EmpId As Integer, ByVal vEndDate As Date, ByVal vTotalConEH As Double) As Boolean
        Try
            'Clear Error
            ClearErrors()
            Dim vempWeekDt As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If vempWeekDt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            Else
                If vempWeekDt.Rows.Count > 0 Then
                    Dim vCalTotalHours As Double = vTotalConEH
                    For Each vDr As DataRow In vempWeekDt.Rows
                        ' DBNull counts as 0. vCalTotalHours accumulates over rows as in
                        ' StoreTotalWeeklyEarnHours, so with one row it writes stored plus
                        ' incoming.
                        Dim vTEHour As Double = CDbl((IIf(IsDBNull(vDr.Item("ConEarnHours")), 0, vDr.Item("ConEarnHours"))))
                        vCalTotalHours = vCalTotalHours + vTEHour
                        Dim vUpdateEmpWeekHour As Boolean = objFenrotoDataHalper.UpdateEmpWeekConEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vCalTotalHours)
                        If vUpdateEmpWeekHour = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    Next
                End If
            End If
            ''update empLeave
            Dim vUpdateLeave As Boolean = StoreEmpConEarnHour(EmpId, vTotalConEH)
            If vUpdateLeave = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreTotalWeeklyConEH :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds earned hours to the employee's available leave. With no leave row, a record is stored
    ''' with the amount and 0 as the third argument. Otherwise the first row's second column is
    ''' increased.
    ''' </summary>
    Private Function StoreEmpEarnHour(ByVal vEmpId As Integer, ByVal vEarnHour As Double) As Boolean
        Try
            'Clear Error
            ClearErrors()
            Dim vEmpLeaveDt As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
            If vEmpLeaveDt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If

            If vEmpLeaveDt.Rows.Count = 0 Then
                ' insert record
                Dim vInsertData As Boolean = objFenrotoDataHalper.StoreEmployeeEarnLeave(vEmpId, vEarnHour, 0)
                If vInsertData = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

            Else
                ' update record
                Dim vELeaveType As Double = Convert.ToDouble(vEmpLeaveDt.Rows(0).Item(1).ToString())
                Dim vTotalELeave As Double = Math.Round(vELeaveType + vEarnHour, 3)
                Dim vUpdateEmpLeave As Boolean = objFenrotoDataHalper.UpdateEmployeeEarnLeave(vEmpId, vTotalELeave)
                If vUpdateEmpLeave = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpEarnHour :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds contract earned hours to the third column of the first available-leave row, rounded to
    ''' three decimals. Unlike StoreEmpEarnHour, it creates nothing when the employee has no leave
    ''' row and returns True without writing.
    ''' </summary>
    Private Function StoreEmpConEarnHour(ByVal vEmpId As Integer, ByVal vConEarnHour As Double) As Boolean
        Try
            'Clear Error
            ClearErrors()
            Dim vEmpLeaveDt As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
            If vEmpLeaveDt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If

            If vEmpLeaveDt.Rows.Count > 0 Then
                ' DBNull is treated as 0. Example: stored 3.1 plus incoming 0.25 writes 3.35.
                Dim vPrevConEarnHour As Double = CDbl(IIf(IsDBNull(vEmpLeaveDt.Rows(0).Item(2)), 0, vEmpLeaveDt.Rows(0).Item(2)))
                ' update record
                Dim vTotalConEarnHour As Double = Math.Round(vPrevConEarnHour + vConEarnHour, 3)
                Dim vUpdateConEL As Boolean = objFenrotoDataHalper.UpdateEmpConEL(vEmpId, vTotalConEarnHour)
                If vUpdateConEL = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpConEarnHour :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes contract earned hours for one day of a week and, through recursion, for each
    ''' later day up to WEndDate. The day's worked time is compared with what remains of the weekly
    ''' contract after the earlier days of the week. Earned hours are stored only for the part that
    ''' still fits, and DeductConEarnHours is called for days after the contract is used up.
    ''' vLastOutTime is only forwarded to the recursive call.
    ''' </summary>
    Public Function ReporcessAttDate(ByVal vEmpId As Integer, ByVal vWProcDate As Date, ByVal vMode As String, ByVal vLastOutTime As Date, ByVal WStartDAte As Date, ByVal WEndDate As Date, ByVal BranchId As Integer) As Boolean
        Try
            'Clear Error
            ClearErrors()
            ' When several rows come back, the last row's EarnLeavePersentage wins. With no rows
            ' the rate stays 0.
            Dim vDtEarn As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(BranchId, CDate(vWProcDate.ToString("yyyy-MM-dd")))
            If vDtEarn Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If

            Dim vEarnRate As Double = 0
            For Each vDr As DataRow In vDtEarn.Rows
                vEarnRate = Convert.ToDouble(vDr.Item("EarnLeavePersentage"))
            Next

            Dim vTotHour As Integer = 0
            Dim vEmpTotalConHour As Integer = 0
            ''check employee contract
            Dim vEmpConDt As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")))
            If vEmpConDt Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim vConHour As Integer = 0
            If vEmpConDt.Rows.Count > 0 Then
                ' Only the first row's first column is used, rounded to whole hours. Math.Round
                ' rounds halves to even, so 37.5 becomes 38 and 38.5 also becomes 38.
                vConHour = Math.Round(Convert.ToDouble(vEmpConDt.Rows(0).Item(0).ToString()))
            Else
                vConHour = 0
            End If

            ''check branchId
            Dim vBrconHour As Integer = 0

            If vConHour = 0 Then
                ' The branch contract hour is fetched only when the employee has none. A 0 from
                ' the branch is a failure only when the helper also set its error flag. Otherwise
                ' 0 means the branch has no contract either.
                vBrconHour = objFenrotoDataHalper.GetBranchContractHour(BranchId)
                If vBrconHour = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        Return False
                    End If
                End If
            End If

            ' Contract hours are multiplied by 60 before being compared with the summed shift
            ' values, so a 40 hour branch contract gives 2400. vTotHour is set only when the
            ' employee has a contract, and every store call below runs only when vConHour is 0. So
            ' the vConMin passed to StoreEmpConEHDateWise from here is always 0 and the additive
            ' path is taken.
            If vConHour = 0 Then
                vEmpTotalConHour = vBrconHour * 60
            Else
                vTotHour = vConHour * 60
            End If

            Dim vTotHourLeave As Integer = 0
            ' Sums the week's earlier days, from WStartDAte to the day before vWProcDate. On the
            ' week's first day this stays 0. A shift contributes DeductedHour when IsDefault is 0
            ' and ActulaHours otherwise.
            If WStartDAte.Date <> vWProcDate.Date Then
                Dim vDtWS As DataTable = GetShiftTotalHours(CDate(WStartDAte.ToString("yyyy-MM-dd")), CDate(vWProcDate.AddDays(-1).ToString("yyyy-MM-dd")), vEmpId)
                If vDtWS Is Nothing Then
                    Return False
                End If
                For Each vDr As DataRow In vDtWS.Rows
                    Dim vActTotalHOurs As Integer = Convert.ToInt32(vDr.Item("ActulaHours"))
                    Dim vEarlyDeductHOuts As Integer = Convert.ToInt32(vDr.Item("EarlyDeHours"))
                    Dim vLateDeductHOuts As Integer = Convert.ToInt32(vDr.Item("LateDeHours"))
                    Dim vdEctedHours As Integer = Convert.ToInt32(vDr.Item("DeductedHour"))
                    Dim vBreakHour As Integer = Convert.ToInt32(vDr.Item("BreakHour"))
                    Dim vIsDefault As Integer = Convert.ToInt32(vDr.Item("IsDefault"))
                    If vIsDefault = 0 Then
                        vTotHourLeave = vTotHourLeave + vdEctedHours
                    Else
                        vTotHourLeave = vTotHourLeave + vActTotalHOurs
                    End If
                Next
            End If

            ' The same IsDefault rule is applied to vWProcDate alone to get the day's own time.
            Dim vDtSh As DataTable = GetShiftTotalHours(CDate(vWProcDate.ToString("yyyy-MM-dd")), CDate(vWProcDate.ToString("yyyy-MM-dd")), vEmpId)
            If vDtSh Is Nothing Then
                Return False
            End If
            Dim vCurActTotalHOurs As Integer = 0
            For Each vDr As DataRow In vDtSh.Rows
                Dim vActTotalHOurs As Integer = Convert.ToInt32(vDr.Item("ActulaHours"))
                Dim vEarlyDeductHOuts As Integer = Convert.ToInt32(vDr.Item("EarlyDeHours"))
                Dim vLateDeductHOuts As Integer = Convert.ToInt32(vDr.Item("LateDeHours"))
                Dim vdEctedHours As Integer = Convert.ToInt32(vDr.Item("DeductedHour"))
                Dim vBreakHour As Integer = Convert.ToInt32(vDr.Item("BreakHour"))
                Dim vIsDefault As Integer = Convert.ToInt32(vDr.Item("IsDefault"))
                If vIsDefault = 0 Then
                    vCurActTotalHOurs = vCurActTotalHOurs + vdEctedHours
                Else
                    vCurActTotalHOurs = vCurActTotalHOurs + vActTotalHOurs
                End If
            Next

            ''employee have no contract
            If vConHour = 0 And vBrconHour = 0 Then
                ' With neither an employee nor a branch contract, the whole day's time earns hours
                ' at vEarnRate, and the following days are not visited.
                Dim vEarnHours As Double = CalcEarnHour(vCurActTotalHOurs, vEarnRate)
                If StoreEmpConEHDateWise(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vEarnHours, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vTotHour) = False Then
                    Return False
                End If
                Return True
            End If
            ' Three cases follow, shown here for a contract total of 2400. If earlier days already
            ' reach 2500, every day from vWProcDate through WEndDate is deducted. If earlier days
            ' are 2100 and today is 480, the sum 2580 reaches 2400, so only the remaining 300 earn
            ' hours today and the rest of the week is deducted. If earlier days are 1200 and today
            ' is 480, all 480 earn hours and recursion handles the next day. When the employee has
            ' its own contract, none of these run and the method returns True.
            If vConHour = 0 Then
                If vTotHourLeave >= vEmpTotalConHour Then

                    Dim vWDate As Date = vWProcDate.Date
                    Dim vClsDeductLeave As New clsDeductTHourEHour(vAccountId)
                    ' The loop stops when the date reaches the day after WEndDate, so WEndDate
                    ' itself is deducted too. One DeductConEarnHours call is made per day.
                    Do Until vWDate.Date.Equals(WEndDate.AddDays(1).Date)
                        Dim vDeductConEHTH As Boolean = vClsDeductLeave.DeductConEarnHours(vEmpId, CDate(vWDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                        If vDeductConEHTH = False Then
                            If vClsDeductLeave.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = vClsDeductLeave.ErrorLog
                            End If
                            Return False
                        End If
                        vWDate = vWDate.AddDays(1).Date
                    Loop
                    Return True
                End If
                If (vTotHourLeave + vCurActTotalHOurs) >= vEmpTotalConHour Then
                    ' ReqDeductHour is the part of the contract not yet covered by earlier days.
                    ' Only that part of today's time earns hours, and deduction starts from the
                    ' next day.
                    Dim ReqDeductHour As Integer = vEmpTotalConHour - vTotHourLeave
                    If ReqDeductHour > 0 Then
                        Dim vCalEarnHour As Double = CalcEarnHour(ReqDeductHour, vEarnRate)
                        If StoreEmpConEHDateWise(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vCalEarnHour, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vTotHour) = False Then
                            Return False
                        End If
                        Dim vWDate As Date = vWProcDate.AddDays(1).Date
                        Dim vClsDeductLeave As New clsDeductTHourEHour(vAccountId)
                        Do Until vWDate.Date.Equals(WEndDate.AddDays(1).Date)
                            Dim vDeductConEHTH As Boolean = vClsDeductLeave.DeductConEarnHours(vEmpId, CDate(vWDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                            If vDeductConEHTH = False Then
                                If vClsDeductLeave.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = vClsDeductLeave.ErrorLog
                                End If
                                Return False
                            End If
                            vWDate = vWDate.AddDays(1).Date
                        Loop
                    End If
                    Return True
                End If
                ' Still below the contract after today, so all of today's time earns hours before
                ' moving on to the next day.
                If (vTotHourLeave + vCurActTotalHOurs) < vEmpTotalConHour Then
                    Dim vCalEarnHour As Double = CalcEarnHour(vCurActTotalHOurs, vEarnRate)
                    If StoreEmpConEHDateWise(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vCalEarnHour, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vTotHour) = False Then
                        Return False
                    End If
                End If
                ' Moves to the next day. Once past WEndDate, the week is finished and the method
                ' returns True.
                vWProcDate = vWProcDate.AddDays(1).Date
                If vWProcDate.Date > WEndDate.Date Then
                    Return True
                End If
                Dim vClsWDeductLeave As New clsDeductTHourEHour(vAccountId)
                ' The next day is deducted first, then the recursive call recalculates that day
                ' from the week's shift totals.
                Dim vDeductWConEHTH As Boolean = vClsWDeductLeave.DeductConEarnHours(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                If vDeductWConEHTH = False Then
                    If vClsWDeductLeave.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = vClsWDeductLeave.ErrorLog
                    End If
                    Return False
                End If
                ' This recursion moves one day at a time up to WEndDate. WStartDAte stays
                ' fixed, so each call re-sums the whole week before its own day. The call's
                ' result is returned, so a failure on any later day returns False.
                Return ReporcessAttDate(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vMode, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")), CDate(WStartDAte.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), BranchId)
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ReporcessAttDate :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps GetShTotalHours for StartDate to EndDate, with the time of day stripped. It returns
    ''' Nothing on failure, and each caller treats that as a reason to return False.
    ''' </summary>
    Private Function GetShiftTotalHours(ByVal StartDate As Date, ByVal EndDate As Date, ByVal EmpId As Integer) As DataTable
        Try
            'Clear Error
            ClearErrors()
            Dim vtotalhours As DataTable = objFenrotoDataHalper.GetShTotalHours(CDate(StartDate.ToString("yyyy-MM-dd")), CDate(EndDate.ToString("yyyy-MM-dd")), EmpId)
            If vtotalhours Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            Else
                Return vtotalhours
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShiftTotalHours :" & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same insert-or-add pattern as StoreTotalWeeklyEarnHours, applied to the TotalHours
    ''' column, with no leave update afterwards.
    ''' </summary>
    Private Function StoreTotalWeeklyHours(ByVal EmpId As Integer, ByVal vEndDate As Date, ByVal vTotalHours As Integer) As Boolean
        Try
            'Clear Error
            ClearErrors()
            Dim vempWeekDt As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If vempWeekDt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            Else
                ''insert when 0rows
                If vempWeekDt.Rows.Count = 0 Then

                    Dim vInsertData As Boolean = objFenrotoDataHalper.InsertEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalHours)
                    If vInsertData = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    ''update when 1 row
                Else
                    ' The incoming Integer is widened to Double before the stored value is added,
                    ' and DBNull counts as 0. Example: stored 1800 plus incoming 480 writes 2280.
                    Dim vCalTotalHours As Double = vTotalHours
                    For Each vDr As DataRow In vempWeekDt.Rows
                        Dim vTHour As Double = CDbl((IIf(IsDBNull(vDr.Item("TotalHours")), 0, vDr.Item("TotalHours"))))
                        vCalTotalHours = vCalTotalHours + vTHour
                        Dim vUpdateEmpWeekHour As Boolean = objFenrotoDataHalper.UpdateEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vCalTotalHours)
                        If vUpdateEmpWeekHour = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreTotalWeeklyHours :" & ex.Message
            Return False
        End Try
    End Function

End Class
