Partial Public Class clsShiftTotalHoursProcess


    ''' <summary>
    ''' Processes one attendance register's time records for EmpId in table order. Each record's
    ''' clock times are adjusted by the branch's rounding or deduction rules. Totals are kept per
    ''' run of consecutive records at one branch and collected in tblEmployeeHour. Late, early and
    ''' no-shift flags are raised with approver notices, and daily and weekly totals are stored.
    ''' Returns True only when the end is reached. Any exception becomes False with vErrorLog set,
    ''' and several lookups return False early without throwing.
    ''' </summary>
    Public Function ProcessHours(ByVal EmpId As Integer, ByVal AttRegId As Integer, ByVal tblTimeRecords As DataTable, ByVal vProcessDate As Date, ByVal vMode As String, ByVal BranchId As Integer, ByVal FlagUpdateStatus As Integer) As Boolean


        ' Everything below runs inside this Try, so an exception from a helper, a cast or a
        ' DataTable filter ends the run with False. Database calls made before the failure are not
        ' undone here.
        Try
            ClearErrors()

            ' Latest clock-out across records. The 1900 midnight value means none has been seen
            ' yet.
            Dim vYetToClockOut As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vLastBranchId As Integer = 0


            ' Clock-out of the previous record, after its adjustments. It is read only on later
            ' records. If that record had no clock-out, it holds the 1900 marker.
            Dim LastOutTime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
            ' Index of the last record, matched against Count for the final flush. An empty table
            ' gives -1 and the loop body never runs, so nothing is added to tblEmployeeHour.
            Dim RowCount As Integer = tblTimeRecords.Rows.Count - 1
            ' Zero-based position of the current record. It is incremented at the end of every
            ' pass, including passes for records without a clock-out.
            Dim Count As Integer = 0
            'AttRegId,BranchId, Total Work Hours,TotBreakHour,LatCount,EarCount
            '3,1,790,120,0,0

            Dim latHours, EarlyHours, WorkedHours, BreakHours, ShiftHours, TotalBreakedHour, ShIsDefault As Integer
            ' Running totals for the current branch run, flushed on a branch change or after the
            ' last record. WorkedHours measures raw clock-in to clock-out. ShiftHours measures the
            ' adjusted times and goes into the DeductionHour position. latHours and EarlyHours
            ' also feed the deduction applied to each clock time.
            latHours = 0 : EarlyHours = 0 : WorkedHours = 0
            BreakHours = 0 : ShiftHours = 0 : TotalBreakedHour = 0 : ShIsDefault = 0
            ' Rounding steps and statuses from the branch rounding row. They stay 0 and empty
            ' unless round mode is on.
            Dim InRoundOff, OutRoundOff, OTRoundOff As Integer
            InRoundOff = 0 : OutRoundOff = 0 : OTRoundOff = 0
            Dim InTimeROStatus, OutTimeROStatus, OTROStatus As String
            InTimeROStatus = String.Empty
            OutTimeROStatus = String.Empty
            OTROStatus = String.Empty

            ' Grace minutes from the branch rounding row, also loaded only in round mode.
            ' vEarlyLateGrace applies to clock-ins before shift start and clock-outs after shift
            ' end.
            Dim vInGraceTime, vOutGraceTime, vEarlyLateGrace As Integer
            vInGraceTime = 0
            vOutGraceTime = 0
            vEarlyLateGrace = 0

            ' InSlot is how many minutes before a scheduled start a clock-in may still belong to
            ' that schedule. InSlotRound and OutSlotRound cap how far the grace path may move a
            ' time to its rounded value.
            Dim InSlot As Integer = 0
            Dim OutSlot As Integer = 0
            Dim InSlotRound As Integer = 0
            Dim OutSlotRound As Integer = 0

            Dim FlagFixed As Integer = objFenrotoDataHalper.GetMBreakFlag()
            ' Comparing an Integer with Nothing compares it with 0. A 0 counts as failure only
            ' when the helper also set ErrorFlag; otherwise 0 is a valid result. VisibleStatus,
            ' MBreakmin and BrContract are checked the same way.
            If FlagFixed = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' A null table is a failure. An empty one leaves all slot values at 0.
            Dim dsSysParams As DataTable = objFenrotoDataHalper.GetSysParams()
            If dsSysParams Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            ' Only the last parameter row's values are kept.
            For Each drS As DataRow In dsSysParams.Rows

                InSlot = Convert.ToInt32(drS("InSlot"))

                OutSlot = Convert.ToInt32(drS("OutSlot"))

                ' With InSlotRound at 0, the grace path applies only roundings that move clock-in
                ' by 0 minutes or earlier.
                InSlotRound = Convert.ToInt32(drS("InSlotMinsRounding"))

                OutSlotRound = Convert.ToInt32(drS("OutSlotMinsRounding"))

            Next

            Dim dsrounddeduct As DataTable = objFenrotoDataHalper.CheckRoundDeductStatus()
            If dsrounddeduct Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            ' When no settings row sets either flag, records are still walked and a zero-hour row
            ' is written for the register.
            Dim AbsentRoundstatus As Integer = 0
            Dim AbsentDeductStatus As Integer = 0

            ' The two modes exclude each other. Each settings row that sets one flag clears the
            ' other, and the last such row decides. A row with both flags set ends in deduct mode
            ' because DeductStatus is checked second.
            For Each drr As DataRow In dsrounddeduct.Rows
                If Convert.ToInt32(drr("RoundStatus")) = 1 Then
                    AbsentRoundstatus = 1
                    AbsentDeductStatus = 0
                End If
                If Convert.ToInt32(drr("DeductStatus")) = 1 Then
                    AbsentRoundstatus = 0
                    AbsentDeductStatus = 1
                End If
            Next
            ' Rounding steps, statuses and grace minutes are loaded only in round mode. In deduct
            ' mode InTimeROStatus and OutTimeROStatus stay empty, so only the deduction-rule
            ' branches match, and the grace values stay 0.
            If AbsentRoundstatus = 1 Then

                ' Uses the BranchId argument, not each record's branch, so all records use one
                ' branch's rounding and grace settings.
                Dim dtTRounding As DataTable = objFenrotoDataHalper.GetBranchRounding(BranchId)
                If dtTRounding Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                If dtTRounding.Rows.Count > 0 Then

                    ' Only the last rounding row is kept. No rows leaves the values at 0 and
                    ' empty.
                    For Each drR As Object In dtTRounding.Rows
                        InRoundOff = Convert.ToInt32(drR("InTimeRoundOff"))
                        OutRoundOff = Convert.ToInt32(drR("OutTimeRoundOff"))
                        OTRoundOff = Convert.ToInt32(drR("OTRoundOff"))
                        InTimeROStatus = Convert.ToString(drR("InTimeROStatus"))
                        OutTimeROStatus = Convert.ToString(drR("OutTimeROStatus"))
                        OTROStatus = Convert.ToString(drR("OTROStatus"))

                        vInGraceTime = Convert.ToInt32(drR("InGraceTime"))
                        vOutGraceTime = Convert.ToInt32(drR("OutGraceTime"))
                        vEarlyLateGrace = Convert.ToInt32(drR("EarlyLateGrace"))
                    Next
                End If
            End If

            ' Read for the call's BranchId. Only account 232 uses it, to decide whether a Variable
            ' shift is rounded like a fixed one.
            Dim VisibleStatus As Integer = objFenrotoDataHalper.CheckVisibilityStatus(BranchId)
            If VisibleStatus = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' Flags and times are gathered across all records and acted on once after the loop. A
            ' flag stays True once set, and each time keeps the value from the last record that
            ' set it.
            Dim LateRound As Boolean = False
            Dim LateRTime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
            Dim EarlyRound As Boolean = False
            Dim EarlyRTime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)


            ' LateClock and LateCTime are set when a clock-in is earlier than the early-arrival
            ' grace before shift start. LateCTime holds the raw time.
            Dim LateClock As Boolean = False
            Dim LateCTime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)

            ' EarlyClock and EalyCTime are set when a clock-out is later than the grace after
            ' shift end. EalyCTime holds the raw time.
            Dim EarlyClock As Boolean = False
            Dim EalyCTime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
            ' Set when no schedule covers the clock-in. It leads to flag 11 after the loop.
            Dim IsNoShift As Boolean = False



            ' Records are handled in table order. The branch grouping assumes that records of one
            ' branch run are adjacent.
            For Each drTr As DataRow In tblTimeRecords.Rows


                Dim ShTrId As Integer = Convert.ToInt32(drTr("ShTrId"))

                ' The record's own branch, used for grouping totals. Rounding settings come from
                ' the BranchId argument instead.
                Dim BranchId_TR As Integer = Convert.ToInt32(drTr("BranchId"))
                Dim ShiftId As Integer = Convert.ToInt32(drTr("ShiftId"))


                ' Formatting and then converting back drops fractional seconds. The string is
                ' parsed again with the current culture. A NULL InTime or OutTime throws here, so
                ' a missing clock-out must arrive as the 1900-01-01 midnight marker.
                Dim InTime As Date = Convert.ToDateTime(drTr("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                Dim OutTime As Date = Convert.ToDateTime(drTr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                ' The time of day is dropped. AttDate anchors the shift window.
                Dim AttDate As Date = Convert.ToDateTime(drTr("AttDate")).ToString("yyyy-MM-dd")
                Dim dtEJRole As DataTable
                ' For account 232 the job role and ignore-break flag come from the employee alone,
                ' not from the shift and process date.
                If vAccountId = 232 Then
                    dtEJRole = objFenrotoDataHalper.GetEmpIgnoreBreak(EmpId)
                    If dtEJRole Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                Else
                    ' A null result is a failure. An empty one leaves JobRoleId and ShIgnorBreak
                    ' at 0.
                    dtEJRole = objFenrotoDataHalper.GetJobRoleEmpIdShId(EmpId, ShiftId, vProcessDate)
                    If dtEJRole Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If

                Dim JobRoleId As Integer = 0
                Dim ShIgnorBreak As Integer = 0

                If dtEJRole.Rows.Count > 0 Then

                    ' Only the last row's values are kept.
                    For Each row As DataRow In dtEJRole.Rows
                        JobRoleId = Convert.ToInt32(row("JobRoleId"))
                        ShIgnorBreak = Convert.ToInt32(row("IgnorBreak"))
                    Next

                End If
                ' These three times are built on the clock-in date, not AttDate, and are only
                ' passed to RoundInTime_268_CustomIn2.
                Dim InTimeDefault As DateTime = New DateTime(InTime.Year, InTime.Month, InTime.Day, 6, 0, 0)
                Dim OutTimeDefault As DateTime = New DateTime(InTime.Year, InTime.Month, InTime.Day, 6, 24, 0)
                Dim ND As DateTime = New DateTime(InTime.Year, InTime.Month, InTime.Day, 7, 0, 0)

                Dim dsShTime As DataTable = objFenrotoDataHalper.getShiftTime(ShiftId)
                ' Returns False part-way through. UpdateRoundSTR calls already made for earlier
                ' records stay in effect.
                If dsShTime Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
                Dim shIntime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
                Dim shOuttime As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vPlusDay As Integer = 0
                ' Only the last shift row is used. With no rows both times become midnight of
                ' AttDate and PlusDay is 0.
                For Each dr As DataRow In dsShTime.Rows
                    ' The HH:mm string is converted back to a Date, so only hour and minute
                    ' survive and any seconds in the shift definition are dropped. The date part
                    ' is rebuilt from AttDate just below.
                    shIntime = Convert.ToDateTime(dr("InTime")).ToString("HH:mm")
                    shOuttime = Convert.ToDateTime(dr("OutTime")).ToString("HH:mm")
                    vPlusDay = Convert.ToInt32(dr("PlusDay"))
                Next

                ' Rebuilds the shift start on AttDate, so the record's attendance date decides the
                ' day, not the clock-in date.
                shIntime = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, shIntime.Hour, shIntime.Minute, 0)
                ' PlusDay 1 puts the shift end on the next calendar day. Example: a 22:00–06:00
                ' shift on day D gives shIntime D 22:00 and shOuttime D+1 06:00. PlusDay must be 1
                ' whenever the end time is earlier than the start time, or the end lands before
                ' the start.
                If vPlusDay = 1 Then
                    Dim tmpAttDate As Date = AttDate.AddDays(1).Date
                    shOuttime = New DateTime(tmpAttDate.Year, tmpAttDate.Month, tmpAttDate.Day, shOuttime.Hour, shOuttime.Minute, 0)
                Else
                    shOuttime = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, shOuttime.Hour, shOuttime.Minute, 0)
                End If

                ' An empty name ends the run with False here without setting vErrorFlag.
                Dim ShiftName As String = GetShiftName(ShiftId)

                If ShiftName = "" Then
                    Return False
                End If

                ' A null rule table ends the run. An empty one is allowed, and then no deduction
                ' rule ever matches.
                Dim dsDedutionRules As DataTable = GetDeductionRuleDetails(ShiftId)
                If dsDedutionRules Is Nothing Then
                    Return False
                End If


                ' For account 272 a Variable shift is renamed, so it is rounded and deducted like
                ' a fixed shift.
                If vAccountId = 272 Then
                    If ShiftName = "Variable" Then ShiftName = "Shift"
                End If

                ' The 1900-01-01 midnight value marks "not clocked out". Only records with a
                ' clock-out get hours, breaks and branch flushes. Records without one go to the
                ' clock-in-only branch further down.
                If OutTime.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                    ' The marker comparison is on the formatted text, so any value printing as
                    ' 1900-01-01 00:00:00 counts as none.
                    If vYetToClockOut.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                        vYetToClockOut = OutTime
                    Else
                        If vYetToClockOut < OutTime Then
                            vYetToClockOut = OutTime
                        End If
                    End If

                    ' Break rows for this record are fetched before any mode check, so a null
                    ' result fails the run even for Variable shifts.
                    Dim ShTrBr As DataTable = objFenrotoDataHalper.GetBrTRByShTr(ShTrId)
                    If ShTrBr Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    Dim MBreakmin As Integer = 0
                    ' Manual break minutes are looked up only when the fixed-break flag is 1.
                    ' Otherwise 0 is added.
                    If FlagFixed = 1 Then

                        ' 0 without ErrorFlag is a valid answer.
                        MBreakmin = objFenrotoDataHalper.GetMBreakmin(EmpId, ShiftId, vProcessDate)
                        If MBreakmin = Nothing Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    ' Added once for every clocked-out record, so a shift split over several
                    ' records adds its manual break each time.
                    TotalBreakedHour = TotalBreakedHour + MBreakmin

                    ' The first record with a clock-out assigns the totals. Later records add to them.
                    If vLastBranchId = 0 Then

                        ' Deduct mode: late and early minutes come from the shift's deduction
                        ' rules. Adjusted times are not written back to the record.
                        If AbsentDeductStatus = 1 Then

                            ' WorkedHours uses the raw times, taken before any adjustment below.
                            WorkedHours = CalulateHours(InTime, OutTime)

                            ' A Variable shift gets no adjustment, no ShiftHours and no breaks. It
                            ' is only marked as default.
                            If ShiftName <> "Variable" Then
                                ' In deduct mode the statuses are empty, as they load only in
                                ' round mode, so the rule-based Else path is the one that matches.
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        ' CustomIn allows 4 minutes past shift start. Example:
                                        ' shift 09:00, clock-in 09:03 becomes 09:00.
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            ' LateRound is raised for any clock-in past the
                                            ' 4-minute window, whether or not the rounding below
                                            ' is applied.
                                            LateRound = True
                                            LateRTime = InTime
                                            ' The 4 grace minutes are taken off before rounding.
                                            ' Example: clock-in 09:11 is rounded from 09:07.
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            ' The rounding is applied only if it does not move the
                                            ' time earlier than the adjusted value. shIntime <
                                            ' InTime always holds in this branch.
                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        ' A clock-in at or before shift start snaps to shift
                                        ' start, so time before the shift is not counted.
                                        InTime = shIntime
                                    End If
                                ElseIf InTimeROStatus = "CustomIn2" Then

                                    If vAccountId = 268 Then
                                        ' For account 268, CustomIn2 replaces the shift window
                                        ' with 07:00–15:00 on AttDate. The new shIntime and
                                        ' shOuttime stay in force for the rest of this record,
                                        ' including out-time handling and ShiftHours. For any
                                        ' other account the clock-in is left as recorded.
                                        Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        shIntime = CINStartTime
                                        shOuttime = CINEndTime
                                        InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                    End If

                                Else
                                    ' Rule path: a clock-in after shift start is pushed later by
                                    ' the matching Late deduction.
                                    If InTime > shIntime Then

                                        ' Overrun as reported by CalulateHours between shift start
                                        ' and clock-in. LateRound needs a positive value.
                                        Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                        If OverTime > 0 Then
                                            LateRound = True

                                            ' Picks the Late rule whose bounds strictly enclose
                                            ' the overrun, UpFrom < OverTime < UpTo. A value equal
                                            ' to either bound matches no rule, and when several
                                            ' match the last one returned wins. When none matches,
                                            ' latHours keeps its earlier value (0 on a fresh
                                            ' branch) and that value is still added below.
                                            ' Example: a rule with UpFrom 5, UpTo 30 and
                                            ' DeductionMins 15 and an overrun of 12 moves clock-in
                                            ' 15 minutes later.
                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                latHours = CInt(drrule("DeductionMins"))
                                            Next
                                            ' Applied even when no rule matched, using latHours as
                                            ' it stands.
                                            InTime = InTime.AddMinutes(latHours)

                                        End If

                                    Else

                                        Dim vInDefault As DateTime = shIntime
                                        If vInDefault < InTime And shIntime > InTime Then
                                            InTime = shIntime
                                        End If

                                    End If
                                End If

                                ' Custom out allows 4 minutes before shift end. Example: shift end
                                ' 17:00, clock-out 16:57 becomes 17:00.
                                If OutTimeROStatus = "Custom" Then
                                    If OutTime < shOuttime Then

                                        ' The start of the 4-minute window before shift end.
                                        Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                        If OutTime >= DitActualTime1 Then
                                            OutTime = shOuttime
                                        Else
                                            ' EarlyRound is raised for any clock-out before the
                                            ' 4-minute window, whether or not the rounding below
                                            ' is applied.
                                            EarlyRound = True
                                            EarlyRTime = OutTime

                                            ' Unlike CustomIn, the raw clock-out is rounded
                                            ' without first adding back the grace minutes.
                                            Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                            ' The rounding is applied only if it moves the
                                            ' clock-out earlier. shOuttime > OutTime always holds
                                            ' here.
                                            If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                OutTime = RoundOutTime
                                            End If

                                        End If
                                    Else
                                        ' A clock-out at or after shift end snaps to shift end, so
                                        ' overtime is not counted.
                                        OutTime = shOuttime
                                    End If
                                ElseIf OutTimeROStatus = "CustomOut2" Then

                                    If vAccountId = 268 Then
                                        Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        shOuttime = CINEndTime
                                        ' For account 268, CustomOut2 fixes shift end at 15:00 on
                                        ' AttDate. Other accounts keep the raw clock-out.
                                        OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                    End If

                                Else
                                    ' Rule path: a clock-out before shift end is pulled earlier by
                                    ' the matching Early deduction.
                                    If OutTime < shOuttime Then
                                        Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                        If overTime > 0 Then
                                            EarlyRound = True
                                            ' Same exclusive-bounds filter as the Late rules. With
                                            ' no match, EarlyHours keeps its previous value and is
                                            ' still subtracted below.
                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                EarlyHours = CInt(drrule("DeductionMins"))
                                            Next
                                            ' Example: clock-out 16:40 with a 15-minute Early rule
                                            ' becomes 16:25.
                                            OutTime = OutTime.AddMinutes(-EarlyHours)
                                        End If

                                    Else
                                        Dim shDEOutTime As DateTime = shOuttime
                                        If shDEOutTime > OutTime And shOuttime < OutTime Then
                                            OutTime = shOuttime
                                        End If

                                    End If
                                End If
                                ' ShiftHours measures the adjusted times, so grace, rounding and
                                ' deductions all show up here.
                                ShiftHours = CalulateHours(InTime, OutTime)

                                ' Break times are cut to the minute before their spans are summed.
                                ' Breaks add up across records of the branch.
                                For Each drTrBr As DataRow In ShTrBr.Rows
                                    Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                    Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                    BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                Next

                            Else
                                ' Marks the branch total as default, so the weekly sum uses actual
                                ' hours instead of the deducted figure.
                                ShIsDefault = 1
                            End If
                        End If
                        ' Round mode. Adjusted times are written back to the record with
                        ' UpdateRoundSTR.
                        If AbsentRoundstatus = 1 Then

                            ' WorkedHours uses the raw times, taken before any rounding below.
                            WorkedHours = CalulateHours(InTime, OutTime)
                            If ShiftName <> "Variable" Then
                                Dim update As Boolean

                                ' Account 232: CustomIn, Round to shift, or the grace-and-slot
                                ' path.
                                If vAccountId = 232 Then
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    Else
                                        ' Round to shift deducts the matching Late rule minutes,
                                        ' and an early clock-in snaps to shift start.
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                ' A clock-in at shift start stays as it is.
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If

                                            End If
                                        Else
                                            ' Grace path: within vInGraceTime after shift start
                                            ' the clock-in snaps to start. Beyond it the rounding
                                            ' is capped by InSlotRound.
                                            If InTime > shIntime Then
                                                ' With vInGraceTime 0 only an exact on-time clock-in
                                                ' snaps.
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    ' LateRound is raised once the grace is exceeded,
                                                    ' even if the slot cap below leaves the raw time.
                                                    LateRound = True
                                                    LateRTime = InTime

                                                    Dim RoundInTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                    ' The rounded value is taken only when it lies at
                                                    ' most InSlotRound minutes after the raw clock-in. A
                                                    ' rounding that moves the time earlier gives a
                                                    ' negative difference and is always taken.
                                                    ' Convert.ToInt32 rounds half to even, so 7.5
                                                    ' minutes counts as 8. Example: clock-in 09:07,
                                                    ' rounded 09:15, InSlotRound 10 gives 8 ≤ 10, so
                                                    ' 09:15 is used. When the cap is exceeded the raw
                                                    ' time stays, though LateRound is already set.
                                                    Dim tsSIn As TimeSpan = RoundInTime.Subtract(InTime)
                                                    Dim tsSHIn As Integer = Convert.ToInt32(tsSIn.TotalMinutes)
                                                    If tsSHIn <= InSlotRound Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                ' An early clock-in snaps to shift start, and no
                                                ' early-arrival flag is raised for this account.
                                                InTime = shIntime

                                            End If
                                        End If
                                    End If

                                    ' Custom out, with the same 4-minute window as the other
                                    ' accounts.
                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If
                                    Else
                                        ' Round to shift deducts the matching Early rule minutes,
                                        ' and a late clock-out snaps to shift end.
                                        If OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        Else

                                            ' Grace path for clock-out: within vOutGraceTime
                                            ' before shift end it snaps to end. Otherwise the
                                            ' rounding is capped by OutSlotRound.
                                            If OutTime < shOuttime Then
                                                ' The start of the grace window before shift end.
                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-vOutGraceTime)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else

                                                    ' EarlyRound is raised once the clock-out falls
                                                    ' before the grace window, even if the slot cap
                                                    ' keeps the raw time.
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    ' Rounds the raw clock-out. Its distance is checked
                                                    ' just below.
                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    ' The distance is how far the rounding moved the
                                                    ' clock-out earlier. A rounding that moved it later
                                                    ' always passes.
                                                    Dim tsSOut As TimeSpan = OutTime.Subtract(RoundOutTime)
                                                    Dim tsSHOut As Integer = Convert.ToInt32(tsSOut.TotalMinutes)
                                                    If tsSHOut <= OutSlotRound Then
                                                        OutTime = RoundOutTime
                                                    End If
                                                End If
                                            Else
                                                ' A clock-out at or after shift end snaps to shift
                                                ' end for this account.
                                                OutTime = shOuttime
                                            End If
                                        End If
                                    End If
                                ElseIf vAccountId = 265 Then

                                    ' Account 265 uses fixed windows on the default path and
                                    ' raises no late or early flags there.
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    Else
                                        ' Round to shift for account 265 matches the shared
                                        ' rule-based handling.
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If
                                            End If
                                        Else
                                            ' Up to 15 minutes late snaps to shift start. Later
                                            ' clock-ins keep the raw time with no deduction.
                                            If InTime > shIntime Then
                                                ' The 15-minute late window.
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(15)
                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                End If
                                            Else
                                                ' Up to 25 minutes early also snaps to shift start.
                                                ' An earlier clock-in keeps the raw time.
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(-25)
                                                If InTime >= DitActualTime1 Then
                                                    InTime = shIntime
                                                End If
                                            End If

                                        End If
                                    End If

                                    ' Custom out for account 265, with the same 4-minute window.
                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If

                                    Else
                                        ' Round to shift for account 265 clock-out.
                                        If OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        Else

                                            ' Up to 5 minutes before shift end snaps to end. An
                                            ' earlier clock-out keeps the raw time with no
                                            ' deduction.
                                            If OutTime < shOuttime Then
                                                ' The 5-minute early window.
                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-5)
                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                End If
                                            Else
                                                ' A clock-out less than 15 minutes after shift end
                                                ' snaps to end. Exactly 15 minutes or more keeps the
                                                ' raw time.
                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(15)
                                                If OutTime < DitActualTime1 Then
                                                    OutTime = shOuttime
                                                End If
                                            End If

                                        End If

                                    End If

                                Else

                                    ' All other accounts: CustomIn, CustomIn2 (account 268 only),
                                    ' Round to shift, or the grace path with early-arrival
                                    ' handling.
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then

                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)
                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    ElseIf InTimeROStatus = "CustomIn2" Then

                                        If vAccountId = 268 Then
                                            Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shIntime = CINStartTime
                                            shOuttime = CINEndTime
                                            ' The helper may set LateRound and LateRTime as well
                                            ' as returning the new clock-in.
                                            InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                        End If
                                    Else
                                        ' Round to shift deducts the matching Late rule minutes,
                                        ' and an early clock-in snaps to shift start.
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If
                                            End If

                                        Else
                                            ' Grace path: past vInGraceTime the clock-in is always
                                            ' rounded, with no slot cap for these accounts.
                                            If InTime > shIntime Then

                                                ' With vInGraceTime 0 only an exact on-time clock-in
                                                ' snaps.
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    ' Raised whenever the grace is exceeded, and
                                                    ' LateRTime keeps the raw time for the notice.
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    ' The rounding is applied without a distance check.
                                                    InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)
                                                End If
                                            Else

                                                ' For these accounts an early clock-in always snaps
                                                ' to shift start.
                                                If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 261 Or vAccountId = 262 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then

                                                    ' No time before the shift is counted for these
                                                    ' accounts.
                                                    InTime = shIntime

                                                    ' For 153 and 253 an early clock-in still raises
                                                    ' LateClock, even inside the grace.
                                                    If vAccountId = 153 Or vAccountId = 253 Then
                                                        LateClock = True
                                                    End If
                                                Else
                                                    ' Other accounts tolerate vEarlyLateGrace minutes
                                                    ' before shift start.
                                                    Dim DitActualTime As DateTime = shIntime.AddMinutes(-vEarlyLateGrace)

                                                    ' Earlier than the tolerance: the clock-in is
                                                    ' rounded, not snapped, so pre-shift time can count,
                                                    ' and LateClock is raised.
                                                    If DitActualTime > InTime Then
                                                        ' The raw time goes into the flag-7 notice.
                                                        LateCTime = InTime
                                                        InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)
                                                        LateClock = True
                                                    Else
                                                        InTime = shIntime
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If

                                    ' Custom out, with the same 4-minute window.
                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If
                                    Else
                                        ' Round to shift deducts the matching Early rule minutes,
                                        ' and a late clock-out snaps to shift end.
                                        If OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If

                                        ElseIf OutTimeROStatus = "CustomOut2" Then
                                            ' For account 268, CustomOut2 fixes shift end at 15:00
                                            ' on AttDate. Other accounts keep the raw clock-out.
                                            If vAccountId = 268 Then
                                                Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                shOuttime = CINEndTime
                                                OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                            End If

                                        Else
                                            ' Grace path for clock-out. Past the window it is
                                            ' always rounded, with no slot cap.
                                            If OutTime < shOuttime Then

                                                ' With vOutGraceTime 0 only an exact on-time
                                                ' clock-out snaps.
                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-vOutGraceTime)
                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    ' EarlyRound is raised whenever the clock-out falls
                                                    ' before the grace window.
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime
                                                    ' The rounding is applied without a distance check.
                                                    OutTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)
                                                End If
                                            Else

                                                ' This list leaves out 261 and 262, which the
                                                ' clock-in list includes. For those two accounts a
                                                ' clock-out at or after shift end goes through the
                                                ' vEarlyLateGrace check below instead of snapping to
                                                ' shift end.
                                                If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then

                                                    ' For these accounts a late clock-out always snaps
                                                    ' to shift end.
                                                    OutTime = shOuttime

                                                    ' For 153 and 253 a late clock-out still raises
                                                    ' EarlyClock.
                                                    If vAccountId = 153 Or vAccountId = 253 Then
                                                        EarlyClock = True
                                                    End If

                                                Else
                                                    ' Other accounts tolerate vEarlyLateGrace minutes
                                                    ' after shift end.
                                                    Dim DitActualTime As DateTime = shOuttime.AddMinutes(vEarlyLateGrace)

                                                    ' Later than the tolerance: the clock-out is
                                                    ' rounded, so overtime can count, and EarlyClock is
                                                    ' raised with the raw time kept.
                                                    If DitActualTime < OutTime Then
                                                        EalyCTime = OutTime
                                                        OutTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)
                                                        EarlyClock = True
                                                    Else
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                                ' Taken after every adjustment above, so it reflects the stored
                                ' times.
                                ShiftHours = CalulateHours(InTime, OutTime)
                                ' Stores the adjusted clock times on the record. A False result is
                                ' always fatal.
                                update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                If update = False Then
                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If

                                ' Break spans are cut to the minute and added to the branch total.
                                For Each drTrBr As DataRow In ShTrBr.Rows
                                    Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                    Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                    BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                Next

                            Else
                                ' Variable shift in round mode. No adjusted times are stored for
                                ' most accounts, and the weekly sum uses actual hours.
                                ShIsDefault = 1

                                ' For these accounts a Variable-shift clock-in with no schedule
                                ' that day sets IsNoShift.
                                If vAccountId = 250 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                    ' Set when the schedule was already queried in the in-time
                                    ' section, so the out-time section does not query again.
                                    Dim CheckClockin As Boolean = False
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then

                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    Else
                                        ' Round to shift still adjusts the local times but does
                                        ' not check the schedule.
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If

                                            End If
                                        Else

                                            ' Only the default status checks the schedule for the
                                            ' process date.
                                            Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                            If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            CheckClockin = True

                                            ' An empty schedule means no shift covers this
                                            ' attendance.
                                            If dsSchCD.Rows.Count = 0 Then
                                                IsNoShift = True
                                            End If

                                        End If
                                    End If

                                    ' Custom out for a Variable shift. The result only reaches
                                    ' LastOutTime.
                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If
                                    Else
                                        ' Round to shift for a Variable-shift clock-out.
                                        If OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        Else

                                            ' Checks the schedule only if the in-time section did
                                            ' not. CustomIn and Round to shift clock-ins still
                                            ' reach this when the out status is default.
                                            If CheckClockin = False Then
                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                If dsSchCD.Rows.Count = 0 Then
                                                    IsNoShift = True
                                                End If
                                            End If

                                        End If

                                    End If
                                End If

                                ' Account 249 also checks whether the clock-in falls before the
                                ' scheduled start's InSlot window.
                                If vAccountId = 249 Then
                                    ' Prevents a second schedule query in the out-time section.
                                    Dim CheckClockin As Boolean = False
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then

                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    Else
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If

                                            End If
                                        Else

                                            ' The schedule for the process date decides whether
                                            ' this attendance is outside any shift.
                                            Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                            If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            CheckClockin = True

                                            ' An empty schedule is outside any shift. With rows,
                                            ' only the last row's start is compared.
                                            If dsSchCD.Rows.Count > 0 Then

                                                ' The 1900 marker stands for "no start read".
                                                Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                                For Each drrr As DataRow In dsSchCD.Rows
                                                    ' Only hour and minute of the scheduled start are
                                                    ' kept.
                                                    SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                                Next

                                                If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                    ' Anchors the scheduled start on AttDate, like the
                                                    ' shift window.
                                                    SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                    ' A clock-in earlier than InSlot minutes before the
                                                    ' scheduled start counts as outside that schedule.
                                                    ' Example: with a 09:00 schedule and InSlot 30, a
                                                    ' clock-in at 08:20 sets IsNoShift and one at 08:35
                                                    ' does not. Only the last schedule row's start is
                                                    ' used.
                                                    Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                    If InTime < SchCDINTStart Then
                                                        IsNoShift = True
                                                    End If

                                                End If

                                            Else
                                                ' No schedule row at all.
                                                IsNoShift = True
                                            End If
                                        End If
                                    End If

                                    ' Custom out for account 249 on a Variable shift.
                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If
                                    Else
                                        If OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        Else
                                            ' Runs the same InSlot check if the in-time section
                                            ' did not.
                                            If CheckClockin = False Then

                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                ' An empty schedule marks IsNoShift.
                                                If dsSchCD.Rows.Count > 0 Then

                                                    Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                                    For Each drrr As DataRow In dsSchCD.Rows
                                                        SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                                    Next

                                                    If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                        SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                        Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                        If InTime < SchCDINTStart Then
                                                            IsNoShift = True
                                                        End If

                                                    End If

                                                Else
                                                    ' No schedule row at all.
                                                    IsNoShift = True
                                                End If
                                            End If
                                        End If

                                    End If

                                End If
                                ' For account 232 with VisibleStatus 0, a Variable shift is
                                ' rounded and stored like a fixed shift.
                                If vAccountId = 232 Then
                                    If VisibleStatus = 0 Then
                                        Dim update As Boolean
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If
                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then
                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)
                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If

                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If
                                                End If
                                            Else
                                                If InTime > shIntime Then
                                                    ' Grace window past shift start. Beyond it the
                                                    ' rounding is capped by InSlotRound.
                                                    Dim InRoundTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                    If InTime <= InRoundTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime

                                                        ' Rounded candidate. It is applied only within the
                                                        ' slot cap.
                                                        Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                        Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                        Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                        ' Forward distance in whole minutes, rounded half to
                                                        ' even. Earlier roundings always pass.
                                                        If tsSOI <= InSlotRound Then
                                                            InTime = DitActualTime
                                                        End If
                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else
                                                If OutTime < shOuttime Then
                                                    ' Grace window before shift end. Beyond it the
                                                    ' rounding is capped by OutSlotRound.
                                                    Dim OutEndTimeDefault As DateTime = shOuttime.AddMinutes(-vOutGraceTime)

                                                    If OutTime >= OutEndTimeDefault Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                        Dim tsSO As TimeSpan = OutTime.Subtract(RoundOutTime)
                                                        Dim tsSOO As Integer = Convert.ToInt32(tsSO.TotalMinutes)
                                                        ' Backward distance in whole minutes. Roundings that
                                                        ' move the clock-out later always pass.
                                                        If tsSOO <= OutSlotRound Then
                                                            OutTime = RoundOutTime
                                                        End If
                                                    End If
                                                Else
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        End If
                                        ' On the first record this replaces ShiftHours. Later
                                        ' records add to it.
                                        ShiftHours = CalulateHours(InTime, OutTime)
                                        ' Stores the adjusted times. A False result is fatal.
                                        update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                        If update = False Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        For Each drTrBr As DataRow In ShTrBr.Rows
                                            Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                            Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                            BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                        Next

                                        ' Undoes the default mark, so the weekly sum uses the
                                        ' deducted figure for this branch.
                                        ShIsDefault = 0
                                    End If
                                End If

                                ' Account 268 on a Variable shift: times are rounded and stored.
                                If vAccountId = 268 Then

                                    ' Never set in this block, so the schedule check below always
                                    ' runs on the default out status.
                                    Dim CheckClockin As Boolean = False
                                    Dim update As Boolean

                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    ElseIf InTimeROStatus = "CustomIn2" Then

                                        ' Fixed 07:00–15:00 window on AttDate. It applies to the
                                        ' out-time handling of this record as well.
                                        Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")

                                        shIntime = CINStartTime
                                        shOuttime = CINEndTime
                                        ' May set LateRound and LateRTime as well as returning the
                                        ' new clock-in.
                                        InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)

                                    Else
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If
                                            End If

                                        Else
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim RoundInTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                    Dim tsSIn As TimeSpan = RoundInTime.Subtract(InTime)
                                                    Dim tsSHIn As Integer = Convert.ToInt32(tsSIn.TotalMinutes)
                                                    If tsSHIn <= InSlotRound Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If
                                        End If
                                    End If

                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If

                                    ElseIf OutTimeROStatus = "Round to shift" Then
                                        If OutTime < shOuttime Then
                                            Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                            If overTime > 0 Then
                                                EarlyRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                    EarlyHours = CInt(drrule("DeductionMins"))
                                                Next
                                                OutTime = OutTime.AddMinutes(-EarlyHours)

                                            End If
                                        Else
                                            If shOuttime < OutTime Then
                                                OutTime = shOuttime
                                            End If
                                        End If
                                    ElseIf OutTimeROStatus = "CustomOut2" Then
                                        If vAccountId = 268 Then
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shOuttime = CINEndTime
                                            OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                        End If

                                    Else
                                        ' Checks the schedule for the process date on the default
                                        ' out status.
                                        If CheckClockin = False Then
                                            Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                            If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                            If dsSchCD.Rows.Count = 0 Then
                                                IsNoShift = True
                                            End If

                                        End If

                                    End If

                                    ' On the first record this stores times without adding
                                    ' ShiftHours or breaks, and ShIsDefault stays 1. Later records
                                    ' in this block add both.
                                    update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                    If update = False Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If

                                End If
                            End If

                        End If

                    Else
                        ' The record is at the same branch as the previous record with a
                        ' clock-out.
                        If vLastBranchId = BranchId_TR Then
                            ' Deduct mode for a later record at the same branch. Totals are added.
                            If AbsentDeductStatus = 1 Then
                                ' Raw span, taken before any adjustment.
                                WorkedHours = WorkedHours + CalulateHours(InTime, OutTime)

                                ' Variable shifts again contribute only WorkedHours and the
                                ' default mark.
                                If ShiftName <> "Variable" Then
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    ElseIf InTimeROStatus = "CustomIn2" Then

                                        ' For account 268 the fixed 07:00–15:00 window replaces
                                        ' the shift window for this record.
                                        If vAccountId = 268 Then
                                            Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shIntime = CINStartTime
                                            shOuttime = CINEndTime
                                            InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                        End If
                                    Else
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If
                                            End If
                                        Else
                                            ' The default late path on later records adds
                                            ' deductions cumulatively, unlike the first record.
                                            If InTime > shIntime Then

                                                ' Overrun as reported by CalulateHours. It must be
                                                ' positive to deduct.
                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        ' Unlike the other late-rule lookups, this one adds
                                                        ' to latHours instead of replacing it. latHours is
                                                        ' not reset between records of one branch, so the
                                                        ' minutes added to this clock-in include earlier
                                                        ' records' deductions. Example: a previous record
                                                        ' deducted 10 and this one matches a 15-minute rule,
                                                        ' so clock-in moves 25 minutes later and the
                                                        ' branch's late total becomes 25.
                                                        latHours = latHours + Convert.ToInt32(drrule("DeductionMins"))
                                                    Next
                                                    ' Moves clock-in by the accumulated latHours, not
                                                    ' only this record's rule.
                                                    InTime = InTime.AddMinutes(latHours)
                                                End If
                                            Else
                                                Dim vInDefault As DateTime = shIntime
                                                If vInDefault < InTime And shIntime > InTime Then
                                                    InTime = shIntime
                                                End If

                                            End If
                                        End If
                                    End If

                                    ' Custom out on a later record, with the 4-minute window.
                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If
                                    ElseIf OutTimeROStatus = "Round to shift" Then
                                        If OutTime < shOuttime Then
                                            Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                            If overTime > 0 Then
                                                EarlyRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                    EarlyHours = CInt(drrule("DeductionMins"))
                                                Next
                                                OutTime = OutTime.AddMinutes(-EarlyHours)

                                            End If
                                        Else
                                            If shOuttime < OutTime Then
                                                OutTime = shOuttime
                                            End If
                                        End If
                                    ElseIf OutTimeROStatus = "CustomOut2" Then

                                        ' For account 268 the clock-out window ends at 15:00 on
                                        ' AttDate.
                                        If vAccountId = 268 Then
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shOuttime = CINEndTime
                                            OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                        End If
                                    Else
                                        ' The default early path on later records also
                                        ' accumulates.
                                        If OutTime < shOuttime Then

                                            Dim overTime As Integer = CalulateHours(OutTime, shOuttime)

                                            If overTime > 0 Then
                                                EarlyRound = True
                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                    ' Adds to EarlyHours, so earlier records' early
                                                    ' minutes are subtracted again from this clock-out.
                                                    EarlyHours = EarlyHours + Convert.ToInt32(drrule("DeductionMins"))
                                                Next
                                                ' Example: 10 minutes from a previous record plus a
                                                ' 5-minute match pulls this clock-out 15 minutes
                                                ' earlier.
                                                OutTime = OutTime.AddMinutes(-EarlyHours)
                                            End If

                                        Else
                                            Dim shDEOutTime As DateTime = shOuttime
                                            If shDEOutTime > OutTime And shOuttime < OutTime Then
                                                OutTime = shOuttime
                                            End If

                                        End If
                                    End If

                                    ' Adds this record's adjusted span to the branch total.
                                    ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)

                                    ' Adds this record's breaks, cut to the minute.
                                    For Each drTrBr As DataRow In ShTrBr.Rows
                                        Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                        Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                        BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                    Next

                                Else
                                    ShIsDefault = 1
                                End If
                            End If
                            ' Round mode for a later record at the same branch. Totals are added
                            ' and adjusted times are stored.
                            If AbsentRoundstatus = 1 Then
                                ' Raw span, taken before rounding.
                                WorkedHours = WorkedHours + CalulateHours(InTime, OutTime)
                                If ShiftName <> "Variable" Then
                                    Dim update As Boolean

                                    ' Account 232 on a later record, with the same rules as its
                                    ' first record.
                                    If vAccountId = 232 Then
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If
                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' Grace path with the InSlotRound cap, as on the
                                                ' first record.
                                                If InTime > shIntime Then
                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)

                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                        Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                        Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                        If tsSOI <= InSlotRound Then
                                                            InTime = DitActualTime
                                                        End If
                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else

                                                ' Grace path for clock-out with the OutSlotRound
                                                ' cap.
                                                If OutTime < shOuttime Then

                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-vOutGraceTime)
                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                        Dim tsSO As TimeSpan = OutTime.Subtract(RoundOutTime)
                                                        Dim tsSOO As Integer = Convert.ToInt32(tsSO.TotalMinutes)
                                                        If tsSOO <= OutSlotRound Then
                                                            OutTime = RoundOutTime
                                                        End If
                                                    End If

                                                Else
                                                    OutTime = shOuttime
                                                End If
                                            End If

                                        End If
                                    ElseIf vAccountId = 265 Then

                                        ' Account 265 on a later record, with fixed windows on the
                                        ' default path.
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If

                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' 15 minutes late or less snaps to start. Later
                                                ' clock-ins keep the raw time.
                                                If InTime > shIntime Then
                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(15)
                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    End If
                                                Else
                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(-25)
                                                    If InTime >= DitActualTime1 Then
                                                        InTime = shIntime
                                                    End If
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else

                                                ' 5 minutes early or less snaps to end. Less than 15
                                                ' minutes after end also snaps.
                                                If OutTime < shOuttime Then
                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-5)
                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    End If

                                                Else
                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(15)
                                                    If OutTime < DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If

                                            End If

                                        End If

                                    Else

                                        ' Other accounts on a later record, with the same handling
                                        ' as their first record.
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)
                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If

                                            Else
                                                InTime = shIntime
                                            End If

                                        ElseIf InTimeROStatus = "CustomIn2" Then
                                            If vAccountId = 268 Then
                                                Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                shIntime = CINStartTime
                                                shOuttime = CINEndTime
                                                InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                            End If
                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If

                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' Past vInGraceTime the clock-in is always rounded,
                                                ' with no slot cap.
                                                If InTime > shIntime Then
                                                    Dim InRoundTime As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                    If InTime <= InRoundTime Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                    End If

                                                Else

                                                    ' Listed accounts snap early clock-ins to start. 153
                                                    ' and 253 also raise LateClock.
                                                    If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 261 Or vAccountId = 262 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then

                                                        InTime = shIntime
                                                        If vAccountId = 153 Or vAccountId = 253 Then
                                                            LateClock = True
                                                        End If

                                                    Else
                                                        Dim DitActualTime As DateTime = shIntime.AddMinutes(-vEarlyLateGrace)

                                                        If DitActualTime > InTime Then
                                                            LateCTime = InTime
                                                            InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)
                                                            LateClock = True
                                                        Else
                                                            InTime = shIntime
                                                        End If

                                                    End If

                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If

                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            ElseIf OutTimeROStatus = "CustomOut2" Then
                                                If vAccountId = 268 Then
                                                    Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                    shOuttime = CINEndTime
                                                    OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                                End If
                                            Else

                                                ' Past vOutGraceTime the clock-out is always
                                                ' rounded, with no slot cap.
                                                If OutTime < shOuttime Then
                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-vOutGraceTime)
                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        OutTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    End If

                                                Else
                                                    ' Listed accounts snap late clock-outs to end. 153
                                                    ' and 253 also raise EarlyClock.
                                                    If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                                        OutTime = shOuttime

                                                        If vAccountId = 153 Or vAccountId = 253 Then
                                                            EarlyClock = True
                                                        End If

                                                    Else
                                                        ' Beyond the tolerance after shift end the raw time
                                                        ' is kept for the flag-9 notice and then rounded.
                                                        Dim DitActualTime As DateTime = shOuttime.AddMinutes(vEarlyLateGrace)

                                                        If DitActualTime < OutTime Then
                                                            EalyCTime = OutTime
                                                            OutTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)
                                                            EarlyClock = True
                                                        Else
                                                            OutTime = shOuttime
                                                        End If

                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Adds the adjusted span to the branch total.
                                    ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                    ' Stores the adjusted times on this record. A False result is
                                    ' fatal.
                                    update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                    If update = False Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                    ' Adds this record's breaks.
                                    For Each drTrBr As DataRow In ShTrBr.Rows
                                        Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                        Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                        BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                    Next

                                Else
                                    ' Variable shift on a later record. Only the listed accounts
                                    ' do anything further.
                                    ShIsDefault = 1

                                    ' For account 236 the time between segments counts as break.
                                    If vAccountId = 236 Then
                                        ' Set once the gap has been added, so it is not added
                                        ' twice.
                                        Dim CheckClockin As Boolean = False
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else
                                            ' Round to shift does not add the segment gap. Only
                                            ' the default in status does.
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' For account 236 on a Variable shift, the gap from
                                                ' the previous record's clock-out to this clock-in
                                                ' counts as break. Example: a previous clock-out at
                                                ' 12:00 and this clock-in at 12:45 add the
                                                ' CalulateHours value for those 45 minutes. If the
                                                ' previous record had no clock-out, LastOutTime is
                                                ' the 1900 marker and the gap is measured from
                                                ' there. CheckClockin stops the out-time section
                                                ' from adding the same gap again.
                                                BreakHours = BreakHours + CalulateHours(LastOutTime, InTime)
                                                CheckClockin = True
                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else
                                                ' Adds the segment gap only if the in-time section
                                                ' did not.
                                                If CheckClockin = False Then
                                                    BreakHours = BreakHours + CalulateHours(LastOutTime, InTime)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Schedule check for these accounts on later Variable records.
                                    If vAccountId = 250 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                        Dim CheckClockin As Boolean = False
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' An empty schedule marks IsNoShift.
                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                CheckClockin = True

                                                If dsSchCD.Rows.Count = 0 Then
                                                    IsNoShift = True
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else

                                                ' Checks the schedule only if the in-time section
                                                ' did not.
                                                If CheckClockin = False Then

                                                    Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                    If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                    If dsSchCD.Rows.Count = 0 Then
                                                        IsNoShift = True
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If


                                    ' Account 249 InSlot check on later Variable records.
                                    If vAccountId = 249 Then
                                        Dim CheckClockin As Boolean = False
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' The schedule query for the process date. An empty
                                                ' result marks IsNoShift.
                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                CheckClockin = True

                                                If dsSchCD.Rows.Count > 0 Then

                                                    Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                                    For Each drrr As DataRow In dsSchCD.Rows
                                                        SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                                    Next

                                                    If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                        SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                        ' Example: scheduled 09:00 with InSlot 15 flags a
                                                        ' clock-in before 08:45.
                                                        Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                        If InTime < SchCDINTStart Then
                                                            IsNoShift = True
                                                        End If

                                                    End If

                                                Else
                                                    IsNoShift = True
                                                End If
                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else
                                                ' Runs the same check if the in-time section did
                                                ' not.
                                                If CheckClockin = False Then

                                                    Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                    If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                    If dsSchCD.Rows.Count > 0 Then

                                                        Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                                        For Each drrr As DataRow In dsSchCD.Rows
                                                            SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                                        Next

                                                        If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                            SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                            Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                            If InTime < SchCDINTStart Then
                                                                IsNoShift = True
                                                            End If

                                                        End If

                                                    Else
                                                        IsNoShift = True
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If

                                    ' Account 232 on a later Variable record, rounded and stored
                                    ' when VisibleStatus is 0.
                                    If vAccountId = 232 Then
                                        ' VisibleStatus is read once per call, for the call's
                                        ' BranchId.
                                        If VisibleStatus = 0 Then
                                            Dim update As Boolean
                                            If InTimeROStatus = "CustomIn" Then
                                                If InTime > shIntime Then

                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                        Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                        If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                            InTime = RoundInTime
                                                        End If
                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            Else
                                                If InTimeROStatus = "Round to shift" Then
                                                    If InTime > shIntime Then

                                                        Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                        If OverTime > 0 Then
                                                            LateRound = True

                                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                                latHours = CInt(drrule("DeductionMins"))
                                                            Next
                                                            InTime = InTime.AddMinutes(latHours)

                                                        End If
                                                    Else
                                                        If shIntime > InTime Then
                                                            InTime = shIntime
                                                        End If

                                                    End If
                                                Else
                                                    ' Grace path with the InSlotRound cap.
                                                    If InTime > shIntime Then
                                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                        If InTime <= DitActualTime1 Then
                                                            InTime = shIntime
                                                        Else
                                                            LateRound = True
                                                            LateRTime = InTime
                                                            Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                            Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                            Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                            If tsSOI <= InSlotRound Then
                                                                InTime = DitActualTime
                                                            End If

                                                        End If
                                                    Else
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            End If

                                            If OutTimeROStatus = "Custom" Then
                                                If OutTime < shOuttime Then

                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                        If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                            OutTime = RoundOutTime
                                                        End If

                                                    End If
                                                Else
                                                    OutTime = shOuttime
                                                End If
                                            Else
                                                If OutTimeROStatus = "Round to shift" Then
                                                    If OutTime < shOuttime Then
                                                        Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                        If overTime > 0 Then
                                                            EarlyRound = True

                                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                                EarlyHours = CInt(drrule("DeductionMins"))
                                                            Next
                                                            OutTime = OutTime.AddMinutes(-EarlyHours)

                                                        End If
                                                    Else
                                                        If shOuttime < OutTime Then
                                                            OutTime = shOuttime
                                                        End If
                                                    End If
                                                Else
                                                    ' Grace path for clock-out with the OutSlotRound
                                                    ' cap.
                                                    If OutTime < shOuttime Then
                                                        Dim OutEndTimeDefault As DateTime = shOuttime.AddMinutes(-vOutGraceTime)

                                                        If OutTime >= OutEndTimeDefault Then
                                                            OutTime = shOuttime
                                                        Else
                                                            EarlyRound = True
                                                            EarlyRTime = OutTime

                                                            Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                            Dim tsSO As TimeSpan = OutTime.Subtract(RoundOutTime)
                                                            Dim tsSOO As Integer = Convert.ToInt32(tsSO.TotalMinutes)
                                                            If tsSOO <= OutSlotRound Then
                                                                OutTime = RoundOutTime
                                                            End If
                                                        End If
                                                    Else
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            End If
                                            ' Adds the adjusted span to the branch total.
                                            ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                            update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                            If update = False Then
                                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            End If
                                            For Each drTrBr As DataRow In ShTrBr.Rows
                                                Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                                Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                                BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                            Next

                                        End If
                                        ' This line sits outside the VisibleStatus check, so for
                                        ' account 232 the branch loses its default mark even when
                                        ' VisibleStatus is not 0. The first-record block resets it
                                        ' only when VisibleStatus is 0.
                                        ShIsDefault = 0

                                    End If

                                    ' Account 268 on a later Variable record: rounded, stored and
                                    ' added to the totals.
                                    If vAccountId = 268 Then

                                        Dim CheckClockin As Boolean = False
                                        Dim update As Boolean

                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        ElseIf InTimeROStatus = "CustomIn2" Then

                                            ' Fixed 07:00–15:00 window on AttDate for the rest of
                                            ' this record.
                                            Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shIntime = CINStartTime
                                            shOuttime = CINEndTime
                                            InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If
                                                End If

                                            Else
                                                ' Grace path with the InSlotRound cap.
                                                If InTime > shIntime Then

                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                        Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                        Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                        If tsSOI <= InSlotRound Then
                                                            InTime = DitActualTime
                                                        End If

                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        ElseIf OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        ElseIf OutTimeROStatus = "CustomOut2" Then
                                            If vAccountId = 268 Then
                                                Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                shOuttime = CINEndTime
                                                OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                            End If
                                        Else
                                            ' Always runs on the default out status here, because
                                            ' nothing in this block sets CheckClockin.
                                            If CheckClockin = False Then

                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                If dsSchCD.Rows.Count = 0 Then
                                                    IsNoShift = True
                                                End If
                                            End If

                                        End If
                                        ' Adds the adjusted span and breaks for the record.
                                        ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                        update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                        If update = False Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        For Each drTrBr As DataRow In ShTrBr.Rows
                                            Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                            Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                            BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                        Next

                                    End If
                                End If
                            End If

                        Else

                            ' The branch changed between records. The totals gathered so far
                            ' belong to vLastBranchId and are written out before the counters
                            ' reset. A row already in tblEmployeeHour for the same AttRegId and
                            ' branch is merged by adding to it, which happens when the records go
                            ' branch A, then B, then A again. The filter quotes the values and the
                            ' DataTable converts them to the column types.
                            Dim tblEH As DataRow() = tblEmployeeHour.Select("AttRegId='" & AttRegId & "' And BranchId='" & vLastBranchId & "'")
                            If tblEH.Count > 0 Then
                                ' The existing row's totals, added to the current ones below.
                                Dim PHWorkHours_EH As Integer = 0
                                Dim PHLateHours_EH As Integer = 0
                                Dim PHEarlyHours_EH As Integer = 0
                                Dim PHDeductedHours_EH As Integer = 0
                                Dim PHBreakhours_EH As Integer = 0
                                Dim PHMBreakhours_EH As Integer = 0
                                Dim ShIsDefault_EH As Integer = 0

                                ' Only the last matching row's values are kept.
                                For Each dr As DataRow In tblEH
                                    PHWorkHours_EH = Convert.ToInt32(dr("TotalHours"))
                                    PHLateHours_EH = Convert.ToInt32(dr("LateDeMin"))
                                    PHEarlyHours_EH = Convert.ToInt32(dr("EarlyDeMin"))
                                    PHDeductedHours_EH = Convert.ToInt32(dr("DeductionHour"))
                                    PHBreakhours_EH = Convert.ToInt32(dr("BreakHours"))
                                    ShIsDefault_EH = Convert.ToInt32(dr("IsDefault"))
                                    PHMBreakhours_EH = Convert.ToInt32(dr("MBreakmin"))

                                    ' Select returns an array, so removing the matched rows from
                                    ' tblEmployeeHour while looping over it is allowed. If several
                                    ' rows matched, only the last one's values reach the merged
                                    ' row.
                                    tblEmployeeHour.Rows.Remove(dr)
                                Next

                                ' Sums of the existing row and the totals of the branch run just
                                ' ended.
                                Dim DWorkHours_EH As Integer = WorkedHours + PHWorkHours_EH
                                Dim DLateHours_EH As Integer = latHours + PHLateHours_EH
                                Dim DEarlyHours_EH As Integer = EarlyHours + PHEarlyHours_EH
                                ' ShiftHours goes into the DeductionHour position.
                                Dim DDeductionHours_EH As Integer = ShiftHours + PHDeductedHours_EH
                                Dim DBreakhours_EH As Integer = BreakHours + PHBreakhours_EH
                                ' TotalBreakedHour is cumulative across branches, so the merged
                                ' value can count earlier branches twice.
                                Dim DMBreakhours_EH As Integer = TotalBreakedHour + PHMBreakhours_EH

                                ' Values are positional and must follow the column order of
                                ' tblEmployeeHour. IsDefault is taken from the existing row, not
                                ' from the run just ended.
                                tblEmployeeHour.Rows.Add(AttRegId, vLastBranchId, DWorkHours_EH, DLateHours_EH, DEarlyHours_EH, DDeductionHours_EH, DBreakhours_EH, ShIsDefault_EH, JobRoleId, ShIgnorBreak, FlagFixed, DMBreakhours_EH)
                            Else
                                ' First row for this register and branch, with positional values
                                ' in column order.
                                tblEmployeeHour.Rows.Add(AttRegId, vLastBranchId, WorkedHours, latHours, EarlyHours, ShiftHours, BreakHours, ShIsDefault, JobRoleId, ShIgnorBreak, FlagFixed, TotalBreakedHour)
                            End If
                            ' Branch totals restart for the new branch. TotalBreakedHour is not
                            ' reset here, so the manual-break minutes written for each branch
                            ' include those of earlier branches. JobRoleId, ShIgnorBreak and
                            ' FlagFixed written with the flushed totals are the current record's
                            ' values.
                            WorkedHours = 0 : latHours = 0 : EarlyHours = 0 : ShiftHours = 0 : BreakHours = 0 : ShIsDefault = 0
                            ' Deduct mode for the first record of the new branch.
                            If AbsentDeductStatus = 1 Then
                                ' Raw span of this record, added to the freshly reset totals.
                                WorkedHours = WorkedHours + CalulateHours(InTime, OutTime)
                                ' Variable shifts contribute only WorkedHours and the default
                                ' mark.
                                If ShiftName <> "Variable" Then
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If

                                    ElseIf InTimeROStatus = "CustomIn2" Then

                                        If vAccountId = 268 Then
                                            Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shIntime = CINStartTime
                                            shOuttime = CINEndTime
                                            InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                        End If
                                    Else

                                        ' The default late path on the first record of a new
                                        ' branch, accumulating on latHours.
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                ' latHours was reset just above, so this sums every
                                                ' matching rule for this record.
                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = latHours + Convert.ToInt32(drrule("DeductionMins"))
                                                Next
                                                ' Moves clock-in by the summed deductions.
                                                InTime = InTime.AddMinutes(latHours)
                                            End If
                                        Else
                                            Dim vInDefault As DateTime = shIntime
                                            If vInDefault < InTime And shIntime > InTime Then
                                                InTime = shIntime
                                            End If

                                        End If
                                    End If

                                    If OutTimeROStatus = "Custom" Then
                                        If OutTime < shOuttime Then

                                            Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                            If OutTime >= DitActualTime1 Then
                                                OutTime = shOuttime
                                            Else
                                                EarlyRound = True
                                                EarlyRTime = OutTime

                                                Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                    OutTime = RoundOutTime
                                                End If

                                            End If
                                        Else
                                            OutTime = shOuttime
                                        End If
                                    ElseIf OutTimeROStatus = "CustomOut2" Then

                                        If vAccountId = 268 Then
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            shOuttime = CINEndTime
                                            OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                        End If
                                    Else
                                        ' The default early path on a new branch, accumulating on
                                        ' the reset EarlyHours.
                                        If OutTime < shOuttime Then

                                            Dim overTime As Integer = CalulateHours(OutTime, shOuttime)

                                            If overTime > 0 Then
                                                EarlyRound = True
                                                ' Sums every matching Early rule for this record.
                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                    EarlyHours = EarlyHours + Convert.ToInt32(drrule("DeductionMins"))
                                                Next
                                                OutTime = OutTime.AddMinutes(-EarlyHours)
                                            End If

                                        Else
                                            Dim shDEOutTime As DateTime = shOuttime
                                            If shDEOutTime > OutTime And shOuttime < OutTime Then
                                                OutTime = shOuttime
                                            End If

                                        End If
                                    End If

                                    ' Adds this record's adjusted span to the new branch's total.
                                    ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)

                                    For Each drTrBr As DataRow In ShTrBr.Rows
                                        Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                        Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                        BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                    Next

                                Else
                                    ShIsDefault = 1
                                End If
                            End If


                            ' Round mode for the first record of a new branch.
                            If AbsentRoundstatus = 1 Then
                                ' Raw span, taken before rounding.
                                WorkedHours = WorkedHours + CalulateHours(InTime, OutTime)

                                If ShiftName <> "Variable" Then
                                    Dim update As Boolean

                                    ' Account 232, with the same rules as on other records.
                                    If vAccountId = 232 Then
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If
                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' Grace path with the InSlotRound cap.
                                                If InTime > shIntime Then
                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)

                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                        Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                        Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                        If tsSOI <= InSlotRound Then
                                                            InTime = DitActualTime
                                                        End If
                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else

                                                ' Grace path for clock-out with the OutSlotRound
                                                ' cap.
                                                If OutTime < shOuttime Then

                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-vOutGraceTime)
                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                        Dim tsSO As TimeSpan = OutTime.Subtract(RoundOutTime)
                                                        Dim tsSOO As Integer = Convert.ToInt32(tsSO.TotalMinutes)
                                                        If tsSOO <= OutSlotRound Then
                                                            OutTime = RoundOutTime
                                                        End If
                                                    End If

                                                Else
                                                    OutTime = shOuttime
                                                End If
                                            End If

                                        End If

                                    ElseIf vAccountId = 265 Then

                                        ' Account 265 on a new branch, with fixed windows on the
                                        ' default path.
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If
                                                End If
                                            Else

                                                ' 15 minutes late or less snaps to start, and 25
                                                ' minutes early or less also snaps.
                                                If InTime > shIntime Then
                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(15)
                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    End If
                                                Else
                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(-25)
                                                    If InTime >= DitActualTime1 Then
                                                        InTime = shIntime
                                                    End If
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else
                                                ' 5 minutes early or less snaps to end. Less than 15
                                                ' minutes after end also snaps.
                                                If OutTime < shOuttime Then
                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-5)
                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    End If
                                                Else
                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(15)
                                                    If OutTime < DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            End If

                                        End If

                                    Else

                                        ' Other accounts on a new branch, with the same handling
                                        ' as their first record.
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)
                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If

                                            Else
                                                InTime = shIntime
                                            End If

                                        ElseIf InTimeROStatus = "CustomIn2" Then
                                            If vAccountId = 268 Then
                                                Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                shIntime = CINStartTime
                                                shOuttime = CINEndTime
                                                InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                            End If
                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If

                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' Past vInGraceTime the clock-in is always rounded,
                                                ' with no slot cap.
                                                If InTime > shIntime Then
                                                    Dim InRoundTime As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                    If InTime <= InRoundTime Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                    End If

                                                Else
                                                    ' Listed accounts snap early clock-ins. 153 and 253
                                                    ' also raise LateClock.
                                                    If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 261 Or vAccountId = 262 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then

                                                        InTime = shIntime
                                                        If vAccountId = 153 Or vAccountId = 253 Then
                                                            LateClock = True
                                                        End If

                                                    Else
                                                        Dim DitActualTime As DateTime = shIntime.AddMinutes(-vEarlyLateGrace)

                                                        If DitActualTime > InTime Then
                                                            LateCTime = InTime
                                                            InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)
                                                            LateClock = True
                                                        Else
                                                            InTime = shIntime
                                                        End If

                                                    End If

                                                End If
                                            End If

                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If

                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            ElseIf OutTimeROStatus = "CustomOut2" Then
                                                If vAccountId = 268 Then
                                                    Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                    shOuttime = CINEndTime
                                                    OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                                End If
                                            Else
                                                ' Past vOutGraceTime the clock-out is always
                                                ' rounded, with no slot cap.
                                                If OutTime < shOuttime Then
                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-vOutGraceTime)
                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        OutTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    End If

                                                Else
                                                    ' Listed accounts snap late clock-outs. 153 and 253
                                                    ' also raise EarlyClock.
                                                    If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                                        OutTime = shOuttime

                                                        If vAccountId = 153 Or vAccountId = 253 Then
                                                            EarlyClock = True
                                                        End If

                                                    Else
                                                        ' Beyond the tolerance after shift end the clock-out
                                                        ' is rounded and raises EarlyClock.
                                                        Dim DitActualTime As DateTime = shOuttime.AddMinutes(vEarlyLateGrace)

                                                        If DitActualTime < OutTime Then
                                                            EalyCTime = OutTime
                                                            OutTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)
                                                            EarlyClock = True
                                                        Else
                                                            OutTime = shOuttime
                                                        End If

                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If

                                    ' Adds the adjusted span to the new branch's total.
                                    ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                    ' Stores the adjusted times. A False result is fatal.
                                    update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                    If update = False Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                    For Each drTrBr As DataRow In ShTrBr.Rows
                                        Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                        Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                        BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                    Next
                                Else
                                    ' Variable shift on the first record of a new branch.
                                    ShIsDefault = 1

                                    ' Schedule check for these accounts.
                                    If vAccountId = 250 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                        Dim CheckClockin As Boolean = False
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else

                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else

                                                ' An empty schedule for the process date marks
                                                ' IsNoShift.
                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                CheckClockin = True

                                                If dsSchCD.Rows.Count = 0 Then
                                                    IsNoShift = True
                                                End If
                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else

                                                ' Checks the schedule only if the in-time section
                                                ' did not.
                                                If CheckClockin = False Then

                                                    Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                    If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                    If dsSchCD.Rows.Count = 0 Then
                                                        IsNoShift = True
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If


                                    ' Account 249 InSlot check.
                                    If vAccountId = 249 Then
                                        Dim CheckClockin As Boolean = False
                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then

                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' The schedule query for the process date.
                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                CheckClockin = True

                                                If dsSchCD.Rows.Count > 0 Then

                                                    Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                                    For Each drrr As DataRow In dsSchCD.Rows
                                                        SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                                    Next

                                                    If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                        SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                        ' A clock-in earlier than InSlot minutes before the
                                                        ' last schedule row's start sets IsNoShift.
                                                        Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                        If InTime < SchCDINTStart Then
                                                            IsNoShift = True
                                                        End If

                                                    End If

                                                Else
                                                    IsNoShift = True
                                                End If
                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        Else
                                            If OutTimeROStatus = "Round to shift" Then
                                                If OutTime < shOuttime Then
                                                    Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                    If overTime > 0 Then
                                                        EarlyRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                            EarlyHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        OutTime = OutTime.AddMinutes(-EarlyHours)

                                                    End If
                                                Else
                                                    If shOuttime < OutTime Then
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            Else
                                                ' Runs the same check if the in-time section did
                                                ' not.
                                                If CheckClockin = False Then

                                                    Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                    If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                    If dsSchCD.Rows.Count > 0 Then

                                                        Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                                        For Each drrr As DataRow In dsSchCD.Rows
                                                            SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                                        Next

                                                        If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                            SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                            Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                            If InTime < SchCDINTStart Then
                                                                IsNoShift = True
                                                            End If

                                                        End If

                                                    Else
                                                        IsNoShift = True
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If

                                    ' Account 232 on a Variable shift, rounded and stored only
                                    ' when VisibleStatus is 0.
                                    If vAccountId = 232 Then
                                        ' VisibleStatus comes from the call's BranchId, not this
                                        ' record's branch.
                                        If VisibleStatus = 0 Then
                                            Dim update As Boolean
                                            If InTimeROStatus = "CustomIn" Then
                                                If InTime > shIntime Then

                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                        Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                        ' This comparison is a strict <, so a rounding that
                                                        ' returns the adjusted time unchanged is not applied
                                                        ' and the raw clock-in stays. The other CustomIn
                                                        ' blocks use <=.
                                                        If DitActualTime < RoundInTime And shIntime < InTime Then
                                                            InTime = RoundInTime
                                                        End If
                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            Else
                                                If InTimeROStatus = "Round to shift" Then
                                                    If InTime > shIntime Then

                                                        Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                        If OverTime > 0 Then
                                                            LateRound = True

                                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                                latHours = CInt(drrule("DeductionMins"))
                                                            Next
                                                            InTime = InTime.AddMinutes(latHours)

                                                        End If
                                                    Else
                                                        If shIntime > InTime Then
                                                            InTime = shIntime
                                                        End If

                                                    End If
                                                Else
                                                    ' Grace path with the InSlotRound cap.
                                                    If InTime > shIntime Then
                                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                        If InTime <= DitActualTime1 Then
                                                            InTime = shIntime
                                                        Else
                                                            LateRound = True
                                                            LateRTime = InTime
                                                            Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                            Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                            Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                            If tsSOI <= InSlotRound Then
                                                                InTime = DitActualTime
                                                            End If

                                                        End If
                                                    Else
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            End If

                                            If OutTimeROStatus = "Custom" Then
                                                If OutTime < shOuttime Then

                                                    Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                    If OutTime >= DitActualTime1 Then
                                                        OutTime = shOuttime
                                                    Else
                                                        EarlyRound = True
                                                        EarlyRTime = OutTime

                                                        Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                        If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                            OutTime = RoundOutTime
                                                        End If

                                                    End If
                                                Else
                                                    OutTime = shOuttime
                                                End If
                                            Else
                                                If OutTimeROStatus = "Round to shift" Then
                                                    If OutTime < shOuttime Then
                                                        Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                        If overTime > 0 Then
                                                            EarlyRound = True

                                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                                EarlyHours = CInt(drrule("DeductionMins"))
                                                            Next
                                                            OutTime = OutTime.AddMinutes(-EarlyHours)

                                                        End If
                                                    Else
                                                        If shOuttime < OutTime Then
                                                            OutTime = shOuttime
                                                        End If
                                                    End If
                                                Else
                                                    ' Grace path for clock-out with the OutSlotRound
                                                    ' cap.
                                                    If OutTime < shOuttime Then
                                                        Dim OutEndTimeDefault As DateTime = shOuttime.AddMinutes(-vOutGraceTime)

                                                        If OutTime >= OutEndTimeDefault Then
                                                            OutTime = shOuttime
                                                        Else
                                                            EarlyRound = True
                                                            EarlyRTime = OutTime

                                                            Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                            Dim tsSO As TimeSpan = OutTime.Subtract(RoundOutTime)
                                                            Dim tsSOO As Integer = Convert.ToInt32(tsSO.TotalMinutes)
                                                            If tsSOO <= OutSlotRound Then
                                                                OutTime = RoundOutTime
                                                            End If
                                                        End If
                                                    Else
                                                        OutTime = shOuttime
                                                    End If
                                                End If
                                            End If
                                            ' Adds the adjusted span to the new branch's total.
                                            ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                            update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                            If update = False Then
                                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            End If
                                            For Each drTrBr As DataRow In ShTrBr.Rows
                                                Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                                Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                                BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                            Next

                                        End If
                                        ' Outside the VisibleStatus check, as in the other
                                        ' later-record block.
                                        ShIsDefault = 0

                                    End If

                                    ' Account 268 on a Variable shift: rounded, stored and added.
                                    If vAccountId = 268 Then

                                        Dim CheckClockin As Boolean = False
                                        Dim update As Boolean

                                        If InTimeROStatus = "CustomIn" Then
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                    Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                    If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                        InTime = RoundInTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If

                                        ElseIf InTimeROStatus = "CustomIn2" Then

                                            ' Fixed 07:00–15:00 window on AttDate for the rest of
                                            ' this record.
                                            Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                            Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")

                                            shIntime = CINStartTime
                                            shOuttime = CINEndTime
                                            InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)

                                        Else
                                            If InTimeROStatus = "Round to shift" Then
                                                If InTime > shIntime Then

                                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                    If OverTime > 0 Then
                                                        LateRound = True

                                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                            latHours = CInt(drrule("DeductionMins"))
                                                        Next
                                                        InTime = InTime.AddMinutes(latHours)

                                                    End If
                                                Else
                                                    If shIntime > InTime Then
                                                        InTime = shIntime
                                                    End If

                                                End If
                                            Else
                                                ' Grace path with the InSlotRound cap.
                                                If InTime > shIntime Then

                                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                    If InTime <= DitActualTime1 Then
                                                        InTime = shIntime
                                                    Else
                                                        LateRound = True
                                                        LateRTime = InTime
                                                        Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                        Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                        Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                        If tsSOI <= InSlotRound Then
                                                            InTime = DitActualTime
                                                        End If

                                                    End If
                                                Else
                                                    InTime = shIntime
                                                End If

                                            End If
                                        End If

                                        If OutTimeROStatus = "Custom" Then
                                            If OutTime < shOuttime Then

                                                Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                                If OutTime >= DitActualTime1 Then
                                                    OutTime = shOuttime
                                                Else
                                                    EarlyRound = True
                                                    EarlyRTime = OutTime

                                                    Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                                    If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                        OutTime = RoundOutTime
                                                    End If

                                                End If
                                            Else
                                                OutTime = shOuttime
                                            End If
                                        ElseIf OutTimeROStatus = "Round to shift" Then
                                            If OutTime < shOuttime Then
                                                Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                                If overTime > 0 Then
                                                    EarlyRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                        EarlyHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    OutTime = OutTime.AddMinutes(-EarlyHours)

                                                End If
                                            Else
                                                If shOuttime < OutTime Then
                                                    OutTime = shOuttime
                                                End If
                                            End If
                                        ElseIf OutTimeROStatus = "CustomOut2" Then
                                            If vAccountId = 268 Then
                                                Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                                shOuttime = CINEndTime
                                                OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                            End If
                                        Else
                                            ' Nothing in this block sets CheckClockin, so the
                                            ' schedule is always checked on the default out
                                            ' status.
                                            If CheckClockin = False Then

                                                Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                                If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                If dsSchCD.Rows.Count = 0 Then
                                                    IsNoShift = True
                                                End If
                                            End If

                                        End If
                                        ' Adds the adjusted span and breaks.
                                        ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                        update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                        If update = False Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        For Each drTrBr As DataRow In ShTrBr.Rows
                                            Dim BOutTime As DateTime = Convert.ToDateTime(drTrBr("BOutTime")).ToString("yyyy-MM-dd HH:mm")
                                            Dim BInTime As DateTime = Convert.ToDateTime(drTrBr("BInTime")).ToString("yyyy-MM-dd HH:mm")
                                            BreakHours = BreakHours + CalulateHours(BOutTime, BInTime)
                                        Next

                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Runs only on the last record, and only when that record has a clock-out,
                    ' because this check sits inside the clock-out branch. If the last record has
                    ' no clock-out, this method does not write the totals of the final branch run
                    ' to tblEmployeeHour.
                    If RowCount = Count Then

                        Dim tblEH As DataRow() = tblEmployeeHour.Select("AttRegId='" & AttRegId & "' And BranchId='" & BranchId_TR & "'")
                        If tblEH.Count > 0 Then
                            Dim PHWorkHours_EH As Integer = 0
                            Dim PHLateHours_EH As Integer = 0
                            Dim PHEarlyHours_EH As Integer = 0
                            Dim PHDeductedHours_EH As Integer = 0
                            Dim PHBreakhours_EH As Integer = 0
                            Dim ShIsDefault_EH As Integer = 0
                            Dim PHMBreakhours_EH As Integer = 0

                            ' Only the last matching row's values are kept. Removing rows is
                            ' allowed because Select returned an array.
                            For Each dr As DataRow In tblEH
                                PHWorkHours_EH = Convert.ToInt32(dr("TotalHours"))
                                PHLateHours_EH = Convert.ToInt32(dr("LateDeMin"))
                                PHEarlyHours_EH = Convert.ToInt32(dr("EarlyDeMin"))
                                PHDeductedHours_EH = Convert.ToInt32(dr("DeductionHour"))
                                PHBreakhours_EH = Convert.ToInt32(dr("BreakHours"))
                                ShIsDefault_EH = Convert.ToInt32(dr("IsDefault"))
                                PHMBreakhours_EH = Convert.ToInt32(dr("MBreakmin"))

                                tblEmployeeHour.Rows.Remove(dr)
                            Next


                            ' Sum of the existing row and the final branch run.
                            Dim DWorkHours_EH As Integer = WorkedHours + PHWorkHours_EH

                            Dim DLateHours_EH As Integer = latHours + PHLateHours_EH
                            Dim DEarlyHours_EH As Integer = EarlyHours + PHEarlyHours_EH
                            ' ShiftHours goes into the DeductionHour position.
                            Dim DDeductionHours_EH As Integer = ShiftHours + PHDeductedHours_EH
                            Dim DBreakhours_EH As Integer = BreakHours + PHBreakhours_EH

                            Dim DMBreakhours_EH As Integer = TotalBreakedHour + PHMBreakhours_EH

                            ' Positional values in column order. IsDefault is kept from the
                            ' existing row.
                            tblEmployeeHour.Rows.Add(AttRegId, BranchId_TR, DWorkHours_EH, DLateHours_EH, DEarlyHours_EH, DDeductionHours_EH, DBreakhours_EH, ShIsDefault_EH, JobRoleId, ShIgnorBreak, FlagFixed, DMBreakhours_EH)
                        Else

                            ' First row for this register and branch. TotalBreakedHour here holds
                            ' every manual break of the call.
                            tblEmployeeHour.Rows.Add(AttRegId, BranchId_TR, WorkedHours, latHours, EarlyHours, ShiftHours, BreakHours, ShIsDefault, JobRoleId, ShIgnorBreak, FlagFixed, TotalBreakedHour)

                        End If
                    End If

                    vLastBranchId = BranchId_TR
                Else

                    ' This record has no clock-out, so only the clock-in is adjusted. No hours or
                    ' breaks are added, no branch flush happens, and the final write never runs
                    ' from here even on the last record. In deduct mode the adjusted clock-in is
                    ' not stored.
                    If AbsentDeductStatus = 1 Then
                        ' Deduct mode adjusts the clock-in locally only. Nothing is stored or
                        ' totalled.
                        If ShiftName <> "Variable" Then
                            If InTimeROStatus = "CustomIn" Then
                                If InTime > shIntime Then
                                    Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                    If InTime <= DitActualTime1 Then
                                        InTime = shIntime
                                    Else
                                        LateRound = True
                                        LateRTime = InTime
                                        Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                        Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                        If DitActualTime <= RoundInTime And shIntime < InTime Then
                                            InTime = RoundInTime
                                        End If
                                    End If
                                Else
                                    InTime = shIntime
                                End If
                            ElseIf InTimeROStatus = "CustomIn2" Then
                                If vAccountId = 268 Then
                                    Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                    Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                    shIntime = CINStartTime
                                    shOuttime = CINEndTime
                                    InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                End If
                            Else
                                ' Default late path without a clock-out. latHours carries over
                                ' from earlier records.
                                If InTime > shIntime Then

                                    Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                    If OverTime > 0 Then
                                        LateRound = True

                                        ' With no match, latHours keeps its earlier value and is
                                        ' still applied below.
                                        For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                            latHours = CInt(drrule("DeductionMins"))
                                        Next
                                        ' The adjusted clock-in here is not written anywhere.
                                        InTime = InTime.AddMinutes(latHours)
                                    End If
                                Else
                                    Dim vInDefault As DateTime = shIntime
                                    If vInDefault < InTime And shIntime > InTime Then
                                        InTime = shIntime
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Round mode without a clock-out: the clock-in is adjusted and stored on
                    ' non-Variable shifts.
                    If AbsentRoundstatus = 1 Then
                        If ShiftName <> "Variable" Then
                            Dim update As Boolean

                            ' Account 232, with the same in-time rules as on clocked-out records.
                            If vAccountId = 232 Then
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            LateRound = True
                                            LateRTime = InTime
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        InTime = shIntime
                                    End If
                                Else
                                    If InTimeROStatus = "Round to shift" Then
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = CInt(drrule("DeductionMins"))
                                                Next
                                                InTime = InTime.AddMinutes(latHours)

                                            End If
                                        Else
                                            If shIntime > InTime Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    Else
                                        ' Grace path with the InSlotRound cap.
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                If tsSOI <= InSlotRound Then
                                                    InTime = DitActualTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If
                                    End If
                                End If
                            ElseIf vAccountId = 265 Then
                                ' Account 265 uses fixed in windows, the same as on clocked-out
                                ' records.
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            LateRound = True
                                            LateRTime = InTime
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        InTime = shIntime
                                    End If
                                Else
                                    If InTimeROStatus = "Round to shift" Then
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = CInt(drrule("DeductionMins"))
                                                Next
                                                InTime = InTime.AddMinutes(latHours)

                                            End If
                                        Else
                                            If shIntime > InTime Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    Else
                                        ' 15 minutes late or less snaps to start, and 25 minutes
                                        ' early or less also snaps.
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(15)
                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            End If
                                        Else
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(-25)
                                            If InTime >= DitActualTime1 Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' Other accounts, with the same in-time rules as on clocked-out
                                ' records.
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            LateRound = True
                                            LateRTime = InTime
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        InTime = shIntime
                                    End If
                                ElseIf InTimeROStatus = "CustomIn2" Then
                                    If vAccountId = 268 Then
                                        Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        shIntime = CINStartTime
                                        shOuttime = CINEndTime
                                        InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                    End If
                                Else
                                    If InTimeROStatus = "Round to shift" Then
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = CInt(drrule("DeductionMins"))
                                                Next
                                                InTime = InTime.AddMinutes(latHours)

                                            End If
                                        Else
                                            If shIntime > InTime Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    Else
                                        ' Past vInGraceTime the clock-in is always rounded.
                                        If InTime > shIntime Then
                                            Dim InRoundTime As DateTime = shIntime.AddMinutes(vInGraceTime)
                                            If InTime <= InRoundTime Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)
                                            End If
                                        Else
                                            ' Listed accounts snap early clock-ins. 153 and 253
                                            ' also raise LateClock.
                                            If vAccountId = 236 Or vAccountId = 250 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 261 Or vAccountId = 262 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                                InTime = shIntime
                                                If vAccountId = 153 Or vAccountId = 253 Then
                                                    LateClock = True
                                                End If
                                            Else
                                                ' Earlier than vEarlyLateGrace before start: the
                                                ' clock-in is rounded and raises LateClock.
                                                Dim DitActualTime As DateTime = shIntime.AddMinutes(-vEarlyLateGrace)

                                                If DitActualTime > InTime Then
                                                    LateCTime = InTime
                                                    InTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)
                                                    LateClock = True
                                                Else
                                                    InTime = shIntime
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Stores the adjusted clock-in. OutTime is still the 1900 marker and
                            ' is stored as it stands.
                            update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                            If update = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        Else
                            ' Variable shift without a clock-out. These accounts check the
                            ' schedule.
                            If vAccountId = 250 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            LateRound = True
                                            LateRTime = InTime
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        InTime = shIntime
                                    End If
                                Else
                                    If InTimeROStatus = "Round to shift" Then
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = CInt(drrule("DeductionMins"))
                                                Next
                                                InTime = InTime.AddMinutes(latHours)

                                            End If
                                        Else
                                            If shIntime > InTime Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    Else
                                        ' The in-time section has the only check here. An empty
                                        ' schedule marks IsNoShift.
                                        Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                        If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        If dsSchCD.Rows.Count = 0 Then
                                            IsNoShift = True
                                        End If
                                    End If
                                End If
                            End If

                            ' Account 249 InSlot check without a clock-out.
                            If vAccountId = 249 Then
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            LateRound = True
                                            LateRTime = InTime
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        InTime = shIntime
                                    End If
                                Else
                                    If InTimeROStatus = "Round to shift" Then
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = CInt(drrule("DeductionMins"))
                                                Next
                                                InTime = InTime.AddMinutes(latHours)

                                            End If
                                        Else
                                            If shIntime > InTime Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    Else
                                        ' The schedule query for the process date.
                                        Dim dsSchCD As DataTable = objFenrotoDataHalper.GetEmployeeShifts(EmpId, vProcessDate.ToString("yyyy-MM-dd"), vProcessDate.ToString("yyyy-MM-dd"))
                                        If dsSchCD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                        If dsSchCD.Rows.Count > 0 Then

                                            Dim SchCDINT As DateTime = New DateTime(1900, 1, 1)
                                            For Each drrr As DataRow In dsSchCD.Rows
                                                SchCDINT = Convert.ToDateTime(drrr("InTime")).ToString("HH:mm")
                                            Next

                                            If SchCDINT.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then

                                                SchCDINT = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, SchCDINT.Hour, SchCDINT.Minute, 0)
                                                ' Example: scheduled 09:00 with InSlot 20 flags a
                                                ' clock-in before 08:40.
                                                Dim SchCDINTStart As DateTime = SchCDINT.AddMinutes(-InSlot)
                                                If InTime < SchCDINTStart Then
                                                    IsNoShift = True
                                                End If

                                            End If

                                        Else
                                            IsNoShift = True
                                        End If
                                    End If
                                End If
                            End If

                            ' Account 232 with VisibleStatus 0 adjusts the clock-in but stores
                            ' nothing here.
                            If vAccountId = 232 Then
                                If VisibleStatus = 0 Then
                                    If InTimeROStatus = "CustomIn" Then
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                                Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                                If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If
                                    Else
                                        If InTimeROStatus = "Round to shift" Then
                                            If InTime > shIntime Then

                                                Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                                If OverTime > 0 Then
                                                    LateRound = True

                                                    For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                        latHours = CInt(drrule("DeductionMins"))
                                                    Next
                                                    InTime = InTime.AddMinutes(latHours)

                                                End If
                                            Else
                                                If shIntime > InTime Then
                                                    InTime = shIntime
                                                End If
                                            End If
                                        Else
                                            ' Grace path with the InSlotRound cap.
                                            If InTime > shIntime Then
                                                Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                                If InTime <= DitActualTime1 Then
                                                    InTime = shIntime
                                                Else
                                                    LateRound = True
                                                    LateRTime = InTime
                                                    Dim DitActualTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                    Dim tsSI As TimeSpan = DitActualTime.Subtract(InTime)
                                                    Dim tsSOI As Integer = Convert.ToInt32(tsSI.TotalMinutes)
                                                    If tsSOI <= InSlotRound Then
                                                        InTime = DitActualTime
                                                    End If
                                                End If
                                            Else
                                                InTime = shIntime
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' Account 268 on a Variable shift without a clock-out adjusts both
                            ' times and stores them.
                            If vAccountId = 268 Then
                                Dim update As Boolean

                                ' The same in-time rules as the other account-268 blocks.
                                If InTimeROStatus = "CustomIn" Then
                                    If InTime > shIntime Then
                                        Dim DitActualTime1 As DateTime = shIntime.AddMinutes(4)

                                        If InTime <= DitActualTime1 Then
                                            InTime = shIntime
                                        Else
                                            LateRound = True
                                            LateRTime = InTime
                                            Dim DitActualTime As DateTime = InTime.AddMinutes(-4)
                                            Dim RoundInTime As DateTime = RoundingTime(DitActualTime, InRoundOff, InTimeROStatus)

                                            If DitActualTime <= RoundInTime And shIntime < InTime Then
                                                InTime = RoundInTime
                                            End If
                                        End If
                                    Else
                                        InTime = shIntime
                                    End If
                                ElseIf InTimeROStatus = "CustomIn2" Then
                                    Dim CINStartTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 7, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                    Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                    shIntime = CINStartTime
                                    shOuttime = CINEndTime
                                    InTime = RoundInTime_268_CustomIn2(InTime, shIntime, InTimeDefault, OutTimeDefault, BranchId, ND, InRoundOff, InTimeROStatus, LateRound, LateRTime)
                                Else
                                    If InTimeROStatus = "Round to shift" Then
                                        If InTime > shIntime Then

                                            Dim OverTime As Integer = CalulateHours(shIntime, InTime)

                                            If OverTime > 0 Then
                                                LateRound = True

                                                For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & OverTime & "' And UpTo >'" & OverTime & "' And RuleType='Late'")
                                                    latHours = CInt(drrule("DeductionMins"))
                                                Next
                                                InTime = InTime.AddMinutes(latHours)

                                            End If
                                        Else
                                            If shIntime > InTime Then
                                                InTime = shIntime
                                            End If
                                        End If
                                    Else
                                        ' Grace path with the InSlotRound cap.
                                        If InTime > shIntime Then
                                            Dim DitActualTime1 As DateTime = shIntime.AddMinutes(vInGraceTime)
                                            If InTime <= DitActualTime1 Then
                                                InTime = shIntime
                                            Else
                                                LateRound = True
                                                LateRTime = InTime
                                                Dim RoundInTime As DateTime = RoundingTime(InTime, InRoundOff, InTimeROStatus)

                                                Dim tsSIn As TimeSpan = RoundInTime.Subtract(InTime)
                                                Dim tsSHIn As Integer = Convert.ToInt32(tsSIn.TotalMinutes)
                                                If tsSHIn <= InSlotRound Then
                                                    InTime = RoundInTime
                                                End If
                                            End If
                                        Else
                                            InTime = shIntime
                                        End If
                                    End If
                                End If

                                ' The clock-out is still the 1900 marker, so it compares as
                                ' earlier than any shift end.
                                If OutTimeROStatus = "Custom" Then
                                    If OutTime < shOuttime Then

                                        Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-4)

                                        If OutTime >= DitActualTime1 Then
                                            OutTime = shOuttime
                                        Else
                                            EarlyRound = True
                                            EarlyRTime = OutTime

                                            Dim RoundOutTime As DateTime = RoundingTime(OutTime, OutRoundOff, OutTimeROStatus)

                                            If OutTime > RoundOutTime And shOuttime > OutTime Then
                                                OutTime = RoundOutTime
                                            End If

                                        End If
                                    Else
                                        OutTime = shOuttime
                                    End If
                                ElseIf OutTimeROStatus = "Round to shift" Then
                                    If OutTime < shOuttime Then
                                        Dim overTime As Integer = CalulateHours(OutTime, shOuttime)
                                        If overTime > 0 Then
                                            EarlyRound = True

                                            For Each drrule As DataRow In dsDedutionRules.Select("UpFrom < '" & overTime & "' And UpTo >'" & overTime & "' And RuleType='Early'")
                                                EarlyHours = CInt(drrule("DeductionMins"))
                                            Next
                                            OutTime = OutTime.AddMinutes(-EarlyHours)

                                        End If
                                    Else
                                        If shOuttime < OutTime Then
                                            OutTime = shOuttime
                                        End If
                                    End If
                                ElseIf OutTimeROStatus = "CustomOut2" Then
                                    If vAccountId = 268 Then
                                        Dim CINEndTime As Date = New DateTime(AttDate.Year, AttDate.Month, AttDate.Day, 15, 0, 0).ToString("yyyy-MM-dd HH:mm:ss")
                                        shOuttime = CINEndTime
                                        OutTime = RoundOutTime_268_Customout2(OutTime, shOuttime, BranchId, OutRoundOff, OutTimeROStatus)
                                    End If
                                Else
                                    ' Fixed 5-minute early window. The marker clock-out falls
                                    ' outside it and stays unchanged.
                                    If OutTime < shOuttime Then
                                        Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(-5)
                                        If OutTime >= DitActualTime1 Then
                                            OutTime = shOuttime
                                        End If
                                    Else
                                        ' The 15-minute late window after shift end.
                                        Dim DitActualTime1 As DateTime = shOuttime.AddMinutes(15)
                                        If OutTime < DitActualTime1 Then
                                            OutTime = shOuttime
                                        End If
                                    End If
                                End If
                                ' Adds a span measured against the marker clock-out to ShiftHours.
                                ' No flush follows from a record without a clock-out.
                                ShiftHours = ShiftHours + CalulateHours(InTime, OutTime)
                                ' Stores both times for this record. A False result is fatal.
                                update = objFenrotoDataHalper.UpdateRoundSTR(ShTrId, InTime.ToString("yyyy-MM-dd HH:mm:ss"), OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                If update = False Then
                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If
                            End If
                        End If
                    End If

                End If
                ' This runs for every record, with or without a clock-out, so the next record's
                ' break gap always refers to the record just processed. LastOutTime keeps the
                ' adjusted clock-out, or the 1900 marker when this record had none.
                ' The next record measures its break gap from this value.
                LastOutTime = OutTime
                ' Must stay the last step of the pass, so that the final-flush check sees the
                ' current index.
                Count = Count + 1
            Next


            ' 0 means flags and notifications are processed. Any other value skips them and goes
            ' straight to storing totals.
            If FlagUpdateStatus = 0 Then

                ' Flags and notifications are raised only for these accounts and only when
                ' FlagUpdateStatus is 0. For other accounts the LateRound, EarlyRound, LateClock,
                ' EarlyClock and IsNoShift results from the loop have no effect.
                If vAccountId = 249 Or vAccountId = 153 Or vAccountId = 253 Or vAccountId = 250 Or vAccountId = 232 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then

                    ' Reprocessing first clears earlier late/early actions and notices and resets
                    ' the register, so flags are raised afresh.
                    If vMode = "Reprocess" Then
                        ' A False result without ErrorFlag is not treated as an error.
                        Dim DelActionFlag As Boolean = objFenrotoDataHalper.DeleteLEActionByAttRegId(AttRegId)
                        If DelActionFlag = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        Dim DelNotiFlag As Boolean = objFenrotoDataHalper.DeleteLENotiByAttRegId(AttRegId)
                        If DelNotiFlag = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        ' Resets the register's late/early state before the checks below set it
                        ' again.
                        Dim upFlag As Boolean = objFenrotoDataHalper.UpdateAttRegLENormal(AttRegId)
                        If upFlag = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If


                    End If
                    ' Used only for notice text. With no rows the fields stay empty.
                    Dim dsEDET As DataTable = objFenrotoDataHalper.GetEmpDetails(EmpId)
                    If dsEDET Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                    Dim EmpName As String = String.Empty
                    Dim EmpCode As String = String.Empty
                    Dim BranchName As String = String.Empty
                    Dim BranchCode As String = String.Empty
                    ' Only the last row's values are kept.
                    If dsEDET.Rows.Count > 0 Then

                        For Each drED As DataRow In dsEDET.Rows
                            EmpName = Convert.ToString(drED("EmpName"))
                            EmpCode = Convert.ToString(drED("EmpCode"))
                            BranchName = Convert.ToString(drED("BranchName"))
                            BranchCode = Convert.ToString(drED("BranchCode"))
                        Next
                    End If

                    ' 0 without ErrorFlag continues with 0. Approvers whose DesId is 0 are then
                    ' skipped.
                    Dim EmpDesigId As Integer = objFenrotoDataHalper.GetEmpDesigId(EmpId)
                    If EmpDesigId = 0 Then
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                    ' Handled first, before the LateClock, LateRound, EarlyRound and EarlyClock
                    ' checks.
                    If IsNoShift = True Then

                        ' A False result from an error throws here. A False result with no error
                        ' means a flag is needed.
                        Dim CheckPresent As Boolean = objFenrotoDataHalper.CheckPresentWOShiftorApp(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                        If CheckPresent = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        ' Sets flag 11 and notifies only when the check returns False.
                        If CheckPresent = False Then
                            ' A False result is always fatal.
                            Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 11)

                            If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                            ' Direct approvers come first. The default approval rule is used only
                            ' when there are none.
                            Dim dtNoti As DataTable = objFenrotoDataHalper.GetNotiAprrovalEmpIds(EmpId)
                            If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            ' The fallback runs only on an empty result.
                            If dtNoti.Rows.Count = 0 Then
                                dtNoti = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(EmpId)
                                If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If

                            ' With no approver at all, the flag is set but no notice is sent.
                            If dtNoti.Rows.Count > 0 Then
                                For Each drN As DataRow In dtNoti.Rows
                                    Dim NotiEmpId As Integer = Convert.ToInt32(drN("EmpId"))
                                    Dim NotiDesId As Integer = Convert.ToInt32(drN("DesId"))
                                    Dim Email As String = Convert.ToString(drN("Email"))
                                    ' The employee never notifies themself.
                                    If EmpId <> NotiEmpId Then
                                        ' Approvers with the employee's own designation are
                                        ' skipped.
                                        If EmpDesigId <> NotiDesId Then
                                            Dim ModuleName As String = "ALEFlagReq"
                                            ' LateCTime is the 1900 marker unless a clock-in also
                                            ' raised LateClock.
                                            Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 11, BranchId, Email, LateCTime)
                                            ' A False result is fatal only when getNotify set
                                            ' vErrorFlag.
                                            If CheckFlag = False Then
                                                If vErrorFlag = True Then
                                                    Throw New Exception(vErrorLog)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' Early-arrival beyond grace, or any early arrival for 153 and 253.
                    If LateClock = True Then

                        ' Checks whether an approval or an earlier flag already covers the early
                        ' clock-in.
                        Dim CheckEarlyApp As Boolean = objFenrotoDataHalper.CheckEmpClockInEarlyOrApp(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                        If CheckEarlyApp = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        ' Sets flag 7 and notifies only when the check returns False.
                        If CheckEarlyApp = False Then
                            ' A False result is always fatal.
                            Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 7)
                            If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                            Dim dtNoti As DataTable = objFenrotoDataHalper.GetNotiAprrovalEmpIds(EmpId)
                            If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            If dtNoti.Rows.Count = 0 Then
                                dtNoti = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(EmpId)
                                If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If

                            If dtNoti.Rows.Count > 0 Then
                                For Each drN As DataRow In dtNoti.Rows
                                    Dim NotiEmpId As Integer = Convert.ToInt32(drN("EmpId"))
                                    Dim NotiDesId As Integer = Convert.ToInt32(drN("DesId"))
                                    Dim Email As String = Convert.ToString(drN("Email"))
                                    If EmpId <> NotiEmpId Then
                                        If EmpDesigId <> NotiDesId Then
                                            Dim ModuleName As String = "ALEFlagReq"
                                            ' Sends LateCTime, the raw clock-in.
                                            Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 7, BranchId, Email, LateCTime)
                                            If CheckFlag = False Then
                                                If vErrorFlag = True Then
                                                    Throw New Exception(vErrorLog)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    End If

                    ' Late clock-in beyond grace or rule threshold.
                    If LateRound = True Then
                        ' Checks whether a late approval or an earlier flag already covers the
                        ' day.
                        Dim CheckEmpLate As Boolean = objFenrotoDataHalper.CheckEmpLateORApp(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                        If CheckEmpLate = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        If CheckEmpLate = False Then
                            ' Checks whether flag 5 already exists for this register, which
                            ' decides between a fresh notice and rechecking approvals.
                            Dim CheckEmpFlag As DataTable = objFenrotoDataHalper.CheckEmployeeAttFlag(AttRegId, 5)
                            If CheckEmpFlag Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                            ' No flag-5 entry: flag 1 is set and every approver is notified.
                            If CheckEmpFlag.Rows.Count = 0 Then
                                ' A False result is always fatal.
                                Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 1)
                                If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                Dim dtNoti As DataTable = objFenrotoDataHalper.GetNotiAprrovalEmpIds(EmpId)
                                If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                If dtNoti.Rows.Count = 0 Then
                                    dtNoti = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(EmpId)
                                    If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If

                                If dtNoti.Rows.Count > 0 Then
                                    For Each drN As DataRow In dtNoti.Rows
                                        Dim NotiEmpId As Integer = Convert.ToInt32(drN("EmpId"))
                                        Dim NotiDesId As Integer = Convert.ToInt32(drN("DesId"))
                                        Dim Email As String = Convert.ToString(drN("Email"))
                                        If EmpId <> NotiEmpId Then
                                            If EmpDesigId <> NotiDesId Then
                                                Dim ModuleName As String = "ALEFlagReq"
                                                ' Sends LateRTime, the raw time of the last late
                                                ' clock-in.
                                                Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 1, BranchId, Email, LateRTime)
                                                If CheckFlag = False Then
                                                    If vErrorFlag = True Then
                                                        Throw New Exception(vErrorLog)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                            Else
                                ' A flag-5 entry already exists for this register, so each
                                ' approver's approval rows are checked. A pending row
                                ' (ApproveStatus 0) has its action and notification deleted before
                                ' the flag is set again and a new notice is sent. Any other status
                                ' keeps its rows, and a new notice is still sent. No status row
                                ' means a plain notice. UpdateLateEarlyFlag runs once per status
                                ' row, not once per register.
                                Dim dtNoti As DataTable = objFenrotoDataHalper.GetNotiAprrovalEmpIds(EmpId)
                                If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                If dtNoti.Rows.Count = 0 Then
                                    dtNoti = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(EmpId)
                                    If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If

                                If dtNoti.Rows.Count > 0 Then
                                    For Each drN As DataRow In dtNoti.Rows
                                        Dim NotiEmpId As Integer = Convert.ToInt32(drN("EmpId"))
                                        Dim NotiDesId As Integer = Convert.ToInt32(drN("DesId"))
                                        Dim Email As String = Convert.ToString(drN("Email"))
                                        If EmpId <> NotiEmpId Then
                                            If EmpDesigId <> NotiDesId Then
                                                ' Approval rows for this approver with flag 5.
                                                Dim dsALEStatus As DataTable = objFenrotoDataHalper.GetLEApproveStatus(AttRegId, NotiEmpId, 5)
                                                If dsALEStatus Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                If dsALEStatus.Rows.Count > 0 Then
                                                    For Each drALE As DataRow In dsALEStatus.Rows
                                                        Dim LEId As Integer = Convert.ToInt32(drALE("LEId"))
                                                        Dim NotiId As Integer = Convert.ToInt32(drALE("NotiId"))
                                                        Dim ApproveStatus As Integer = Convert.ToInt32(drALE("ApproveStatus"))
                                                        ' Pending approval: the old action and notice are
                                                        ' removed before re-flagging, so the approver sees
                                                        ' one request.
                                                        If ApproveStatus = 0 Then
                                                            ' A False result on either delete is fatal.
                                                            Dim DelLEA As Boolean = objFenrotoDataHalper.DeleteLEAction(AttRegId, NotiEmpId, LEId)
                                                            If DelLEA = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                            Dim DelLEN As Boolean = objFenrotoDataHalper.DeleteLeNotifi(AttRegId, NotiId)
                                                            If DelLEN = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                            ' A False result is always fatal.
                                                            Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 1)
                                                            If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                            Dim ModuleName As String = "ALEFlagReq"
                                                            Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 1, BranchId, Email, LateRTime)
                                                            If CheckFlag = False Then
                                                                If vErrorFlag = True Then
                                                                    Throw New Exception(vErrorLog)
                                                                End If
                                                            End If
                                                        Else
                                                            ' A decided approval keeps its rows. The flag and a
                                                            ' new notice are still issued.
                                                            Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 1)
                                                            If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                                            Dim ModuleName As String = "ALEFlagReq"
                                                            Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 1, BranchId, Email, LateRTime)
                                                            If CheckFlag = False Then
                                                                If vErrorFlag = True Then
                                                                    Throw New Exception(vErrorLog)
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                Else
                                                    ' No approval row for this approver: a new notice
                                                    ' only, with the flag unchanged here.
                                                    Dim ModuleName As String = "ALEFlagReq"
                                                    Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 1, BranchId, Email, LateRTime)
                                                    If CheckFlag = False Then
                                                        If vErrorFlag = True Then
                                                            Throw New Exception(vErrorLog)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If

                    ' Early clock-out before grace or rule threshold.
                    If EarlyRound = True Then

                        Dim CheckEmpEarly As Boolean = objFenrotoDataHalper.CheckEmpEarlyOrApp(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                        If CheckEmpEarly = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        If CheckEmpEarly = False Then

                            ' Flag 3 is set only when no approval or earlier flag covers the early
                            ' clock-out.
                            Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 3)
                            If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                            Dim dtNoti As DataTable = objFenrotoDataHalper.GetNotiAprrovalEmpIds(EmpId)
                            If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            If dtNoti.Rows.Count = 0 Then
                                dtNoti = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(EmpId)
                                If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If

                            If dtNoti.Rows.Count > 0 Then
                                For Each drN As DataRow In dtNoti.Rows
                                    Dim NotiEmpId As Integer = Convert.ToInt32(drN("EmpId"))
                                    Dim NotiDesId As Integer = Convert.ToInt32(drN("DesId"))
                                    Dim Email As String = Convert.ToString(drN("Email"))
                                    If EmpId <> NotiEmpId Then
                                        If EmpDesigId <> NotiDesId Then
                                            Dim ModuleName As String = "ALEFlagReq"
                                            ' Sends EarlyRTime, the raw time of the last early
                                            ' clock-out.
                                            Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 3, BranchId, Email, EarlyRTime)
                                            If CheckFlag = False Then
                                                If vErrorFlag = True Then
                                                    Throw New Exception(vErrorLog)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If


                    ' Late clock-out beyond grace after shift end, or any late clock-out for 153
                    ' and 253.
                    If EarlyClock = True Then

                        Dim CheckEmpClockOutLAP As Boolean = objFenrotoDataHalper.CheckEmpClockOutLateOrAPP(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                        If CheckEmpClockOutLAP = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        If CheckEmpClockOutLAP = False Then

                            ' Flag 9 is set only when the check returns False.
                            Dim upALEFlag As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 9)
                            If upALEFlag = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                            Dim dtNoti As DataTable = objFenrotoDataHalper.GetNotiAprrovalEmpIds(EmpId)
                            If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            If dtNoti.Rows.Count = 0 Then
                                dtNoti = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(EmpId)
                                If dtNoti Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If

                            If dtNoti.Rows.Count > 0 Then
                                For Each drN As DataRow In dtNoti.Rows
                                    Dim NotiEmpId As Integer = Convert.ToInt32(drN("EmpId"))
                                    Dim NotiDesId As Integer = Convert.ToInt32(drN("DesId"))
                                    Dim Email As String = Convert.ToString(drN("Email"))
                                    If EmpId <> NotiEmpId Then
                                        If EmpDesigId <> NotiDesId Then
                                            Dim ModuleName As String = "ALEFlagReq"
                                            ' Sends EalyCTime, the raw clock-out.
                                            Dim CheckFlag As Boolean = getNotify(AttRegId, NotiEmpId, EmpName, EmpCode, BranchName, BranchCode, vProcessDate, ModuleName, EmpId, 9, BranchId, Email, EalyCTime)
                                            If CheckFlag = False Then
                                                If vErrorFlag = True Then
                                                    Throw New Exception(vErrorLog)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    End If


                End If
            End If

            ' Daily and weekly totals are stored only when tblEmployeeHour has rows. An empty
            ' table skips storage and still returns True.
            If tblEmployeeHour.Rows.Count > 0 Then
                ' Weekly values are in minutes. Contract hours are multiplied by 60.
                Dim PHBasicHour As Integer = 0
                Dim PHContratctHours As Integer = 0
                Dim PHContratctEarnHours As Double = 0

                Dim PHWeekContratctHours As Integer = 0

                Dim PHSDate As New DateTime(1900, 1, 1, 0, 0, 0)
                ' The configured week-start day name. Empty means failure only when ErrorFlag is
                ' set, and either way the method returns False.
                Dim Dayweek As String = objFenrotoDataHalper.GetDayOfWeek()
                If Dayweek = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                Dim WeekSDate As New DateTime(1900, 1, 1, 0, 0, 0)
                ' The day name depends on the current culture, so it must match the stored name in
                ' the same culture.
                Dim DayofProcess As String = vProcessDate.ToString("dddd")
                ' The process date falls on the week-start day, so the week runs from it through
                ' six days later.
                If DayofProcess = Dayweek Then

                    WeekSDate = vProcessDate.Date


                    ' PHSDate is the last day of the week.
                    PHSDate = vProcessDate.Date.AddDays(6)
                Else
                    Dim DayNo As Integer = GetDayIndex(Dayweek)
                    ' The result is used as the week's first day, and PHSDate is six days later.
                    WeekSDate = GetEndDateOfWeek(DayNo, vProcessDate.Date)

                    PHSDate = WeekSDate.AddDays(6)
                End If


                ' Year start from settings. The 1900 marker without ErrorFlag continues with 1900
                ' as year start.
                vYearSDate = objFenrotoDataHalper.GetYearStartDate()
                If vYearSDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If

                ' Last day of the previous year.
                Dim vLastYearDate As Date = vYearSDate.AddDays(-1).Date

                Dim LWeekStartDate As New DateTime(1900, 1, 1, 0, 0, 0)

                Dim LWeekEndDate As New DateTime(1900, 1, 1, 0, 0, 0)

                ' Finds the week holding the previous year's last day, in the same way as the
                ' process date's week above.
                Dim LDayofProcess As String = vLastYearDate.ToString("dddd")
                If LDayofProcess = Dayweek Then

                    ' Last year's final day is itself a week-start day.
                    LWeekStartDate = vLastYearDate.Date


                    LWeekEndDate = vLastYearDate.Date.AddDays(6)
                Else
                    Dim DayNo As Integer = GetDayIndex(Dayweek)
                    LWeekStartDate = GetEndDateOfWeek(DayNo, vLastYearDate.Date)

                    LWeekEndDate = LWeekStartDate.AddDays(6)
                End If

                ' That week's start through last year's final day.
                Dim LastYearSdate As Date = LWeekStartDate.Date

                ' The previous year ends the day before the year start.
                Dim LastYearEdate As Date = vLastYearDate.Date

                ' Year start through the end of the week that straddles the boundary.
                Dim YearSdate As Date = vYearSDate.Date
                Dim YearEdate As Date = LWeekEndDate.Date

                ' The week that holds the day before the year start is split at the year boundary.
                ' A process date before the boundary uses LastYearSdate..LastYearEdate, and one
                ' after it uses YearSdate..YearEdate. The yyyy-MM-dd strings compare in date
                ' order. Example: if that week runs Monday to Sunday and the year starts on a
                ' Wednesday, Monday–Tuesday form last year's final week and Wednesday–Sunday the
                ' new year's first week.
                If vProcessDate.ToString("yyyy-MM-dd") >= LastYearSdate.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= LastYearEdate.ToString("yyyy-MM-dd") Then
                    ' String values are converted back to Date through the current culture.
                    WeekSDate = LastYearSdate.ToString("yyyy-MM-dd")
                    PHSDate = LastYearEdate.ToString("yyyy-MM-dd")
                End If
                ' Checked after the last-year clamp. A date can satisfy only one of the two
                ' ranges.
                If vProcessDate.ToString("yyyy-MM-dd") >= YearSdate.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= YearEdate.ToString("yyyy-MM-dd") Then
                    WeekSDate = YearSdate.ToString("yyyy-MM-dd")
                    PHSDate = YearEdate.ToString("yyyy-MM-dd")
                End If

                ' A null result returns False and sets the error only if the helper flagged one.
                Dim dsES As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(BranchId, vProcessDate.ToString("yyyy-MM-dd"))
                If dsES Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                ' Only the last row's percentage is kept.
                Dim EarnLeave As Double = 0
                For Each drES As DataRow In dsES.Rows
                    EarnLeave = Convert.ToDouble(drES("EarnLeavePersentage"))
                Next

                ' Contract-based weekly sums are skipped on reprocess.
                If vMode <> "Reprocess" Then
                    ' Employee contract hours for the process date, read from the first column of
                    ' the first row.
                    Dim dsHC As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                    If dsHC Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                    Dim EmpContract As Double = 0

                    If dsHC.Rows.Count > 0 Then
                        EmpContract = Convert.ToDouble(dsHC.Rows(0)(0).ToString)
                    Else
                        EmpContract = 0
                    End If

                    ' Branch contract hours, used only when the employee has none.
                    Dim BrContract As Integer = 0

                    ' BrContract is fetched only when the employee has no contract hours.
                    ' PHContratctHours and PHBasicHour are therefore never both above zero, and at
                    ' most one of the two weekly loops below runs.
                    If EmpContract = 0 Then
                        BrContract = objFenrotoDataHalper.GetBranchContractHour(BranchId)
                        ' 0 with ErrorFlag set returns False. 0 without it continues with no
                        ' branch contract.
                        If BrContract = Nothing Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                Return False
                            End If
                        End If
                    End If

                    If EmpContract > 0 Then
                        ' Hours to minutes, rounded half to even. Example: 37.5 becomes 2250.
                        PHContratctHours = CInt(EmpContract * 60)
                        PHContratctEarnHours = CalcEarnHour(PHContratctHours, EarnLeave)
                    End If

                    If BrContract > 0 Then
                        ' Hours to minutes. Example: 40 becomes 2400.
                        PHBasicHour = BrContract * 60
                    End If

                    ' Sums the stored weekly hours for WeekSDate through PHSDate.
                    If PHContratctHours > 0 Then

                        ' A null result returns False without setting an error here.
                        Dim dsWH As DataTable = GetShiftTotalHours(WeekSDate.ToString("yyyy-MM-dd"), PHSDate.ToString("yyyy-MM-dd"), EmpId)
                        If dsWH Is Nothing Then
                            Return False
                        End If

                        For Each dr As DataRow In dsWH.Rows
                            Dim ActulaHours As Integer = Convert.ToInt32(dr("ActulaHours"))
                            Dim EarlyDeHours As Integer = Convert.ToInt32(dr("EarlyDeHours"))
                            Dim LateDeHours As Integer = Convert.ToInt32(dr("LateDeHours"))
                            Dim DeductedHours As Integer = Convert.ToInt32(dr("DeductedHour"))
                            Dim BreakHour As Integer = Convert.ToInt32(dr("BreakHour"))
                            Dim IsDefault As Integer = Convert.ToInt32(dr("IsDefault"))
                            ' IsDefault 0 counts the deducted figure (ShiftHours). Otherwise the
                            ' actual figure counts. Example: rows with 480 deducted at IsDefault 0
                            ' and 500 actual at IsDefault 1 add 980.
                            If IsDefault = 0 Then
                                PHWeekContratctHours = PHWeekContratctHours + DeductedHours
                            Else
                                PHWeekContratctHours = PHWeekContratctHours + ActulaHours
                            End If
                        Next

                    End If


                    ' Runs only when the employee has no contract, per the branch-contract rule
                    ' above.
                    If PHBasicHour > 0 Then

                        Dim dsWH As DataTable = GetShiftTotalHours(WeekSDate.ToString("yyyy-MM-dd"), PHSDate.ToString("yyyy-MM-dd"), EmpId)
                        If dsWH Is Nothing Then
                            Return False
                        End If

                        For Each dr As DataRow In dsWH.Rows
                            Dim ActulaHours As Integer = Convert.ToInt32(dr("ActulaHours"))
                            Dim EarlyDeHours As Integer = Convert.ToInt32(dr("EarlyDeHours"))
                            Dim LateDeHours As Integer = Convert.ToInt32(dr("LateDeHours"))
                            Dim DeductedHours As Integer = Convert.ToInt32(dr("DeductedHour"))
                            Dim BreakHour As Integer = Convert.ToInt32(dr("BreakHour"))
                            Dim IsDefault As Integer = Convert.ToInt32(dr("IsDefault"))
                            If IsDefault = 0 Then
                                PHWeekContratctHours = PHWeekContratctHours + DeductedHours
                            Else
                                PHWeekContratctHours = PHWeekContratctHours + ActulaHours
                            End If
                        Next

                    End If

                End If

                ' Writes every row of tblEmployeeHour for this employee. False returns without
                ' setting an error here.
                Dim StoreStatus As Boolean = StoreEmpTotalHours(tblEmployeeHour, EmpId)
                If StoreStatus = False Then
                    Return False
                End If

                ' The week is identified by its last day. CInt rounds TotalBasicHours half to
                ' even.
                Dim StoreWeekHStatus As Boolean = StoreTotalWeeklyHours(EmpId, PHSDate.ToString("yyyy-MM-dd"), CInt(TotalBasicHours))
                If StoreWeekHStatus = False Then
                    Return False
                End If


            End If


            ' Reached only when every step succeeded.
            ProcessHours = True
        Catch ex As Exception
            ' Every exception ends here. The message is prefixed with the class and method name,
            ' and the method returns False.
            vErrorFlag = True
            vErrorLog = "clsShiftTotalHoursProcess --> ProcessHours :" & ex.Message
            ProcessHours = False
        End Try

    End Function

End Class
