' Computes an employee's paid and unpaid working time over a table of shift punch records and
' returns both totals as strings. ProcessHoursRunning first loads system parameters, the
' unpaid-break bands, the employee's date of birth and a status table that picks deduction mode or
' rounding mode, plus branch rounding and grace settings when rounding applies. Each record is
' then matched to its scheduled shift through getShiftTime, GetShiftName and
' GetDeductionRuleDetails. Punches are moved by late and early deduction bands, or snapped to the
' schedule and passed through RoundingTime, before the unpaid break chosen by age and worked time
' is split off. A failure sets vErrorFlag and vErrorLog, and the method returns Nothing.
Partial Public Class clsShiftTotalHoursProcess

    ''' <summary>
    ''' Returns a two-element array: index 0 holds the summed paid time and index 1 the summed
    ''' unpaid break time. Nothing means failure, and the caller must then read vErrorFlag and
    ''' vErrorLog. EmpId feeds only the date-of-birth lookup and vBranchId only the rounding lookup.
    ''' Each row of tblShTimeRecords must carry BranchId, ShiftId, InTime, OutTime and AttDate, or
    ''' Convert raises and the Catch block takes over.
    ''' </summary>
    Public Function ProcessHoursRunning(ByVal tblShTimeRecords As DataTable, ByVal EmpId As Integer, ByVal vAttRegId As Integer, ByVal ProcessDate As Date, ByVal vBranchId As Integer) As String()
        Try
            Call ClearErrors()
            Dim ListHours(1) As String
            ' The 1900-01-01 00:00:00 value marks that no punch-out has been seen yet; the loop
            ' replaces it with the first row's OutTime and afterwards keeps the latest one.
            Dim dateArr As Date = New Date(1900, 1, 1, 0, 0, 0)
            Dim preBranchId As Integer = 0
            Dim preShInOutTime As Date = New Date(1900, 1, 1, 0, 0, 0)
            Dim maxrecCount As Integer = tblShTimeRecords.Rows.Count - 1
            Dim recCount As Integer = 0
            Dim WorkingHours As Integer = 0
            Dim ActualHoursWork As Integer = 0
            Dim TotalHours As Integer = 0
            Dim intCount As Integer = 0
            Dim DedLate As Integer = 0
            Dim DedEarly As Integer = 0
            Dim InSlot As Integer = 0
            Dim OutSlot As Integer = 0
            Dim Plus1day As Integer = 0
            Dim InTimeROKey As String = String.Empty
            Dim OutTimeROKey As String = String.Empty
            Dim OTROKey As String = String.Empty
            Dim InGraceTime As Integer = 0
            Dim OutGraceTime As Integer = 0
            Dim EarlyLateGrace As Integer = 0
            Dim InSlotNo As Integer = 0
            Dim OutSlotNo As Integer = 0

            ' A Nothing table from the helper counts as failure and becomes an exception carrying
            ' the helper's ErrorLog, which the Catch block prefixes with the method name. When
            ' several parameter rows come back, the last row's values are kept.
            Dim getReData As DataTable = objFenrotoDataHalper.GetSysParams()
            If getReData Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Else
                For Each getRow As DataRow In getReData.Rows
                    InSlotNo = Convert.ToInt32(getRow("InSlot"))
                    OutSlotNo = Convert.ToInt32(getRow("OutSlot"))
                Next
            End If

            ' Rows of this table are age and worked-time bands with an UnPaid amount, filtered
            ' with DataTable.Select for every record below.
            Dim UnPaidBreak As DataTable = objFenrotoDataHalper.GetUnPaidBreak
            If UnPaidBreak Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' The helper reports a missing birth date as 1900-01-01. That aborts only when the
            ' helper's ErrorFlag is also set; otherwise processing goes on with that date, and the
            ' age computed below comes out very large.
            Dim EmpDOB As DateTime = objFenrotoDataHalper.GetEmpDOB(EmpId)
            If EmpDOB.ToString("yyyy-MM-dd") = "1900-01-01" Then
                If (objFenrotoDataHalper.ErrorFlag) Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim RoundDeductStatus As DataTable = objFenrotoDataHalper.CheckRoundDeductStatus
            If RoundDeductStatus Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' At most one mode ends up active. A row with RoundStatus 1 selects rounding and a row
            ' with DeductStatus 1 selects deduction. DeductStatus is checked second, so a row with
            ' both flags set, or any later matching row, overrides the earlier choice. With
            ' neither flag set, no record adds anything and both totals stay 0.
            Dim isRoundStatus As Integer = 0
            Dim isDeductStatus As Integer = 0
            For Each getRow As DataRow In RoundDeductStatus.Rows
                If Convert.ToInt32(getRow("RoundStatus")) = 1 Then
                    isRoundStatus = 1
                    isDeductStatus = 0
                End If
                If Convert.ToInt32(getRow("DeductStatus")) = 1 Then
                    isRoundStatus = 0
                    isDeductStatus = 1
                End If
            Next

            ' Branch rounding settings load only in rounding mode. With zero rows, the slots and
            ' grace times stay 0 and the keys stay empty; with several rows the last row wins.
            If isRoundStatus = 1 Then
                Dim getBranchRounding As DataTable = objFenrotoDataHalper.GetBranchRounding(vBranchId)
                If getBranchRounding Is Nothing Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                ElseIf getBranchRounding.Rows.Count > 0 Then
                    For Each getRow As Object In getBranchRounding.Rows
                        InSlot = Convert.ToInt32(getRow("InTimeRoundOff"))
                        OutSlot = Convert.ToInt32(getRow("OutTimeRoundOff"))
                        Plus1day = Convert.ToInt32(getRow("OTRoundOff"))
                        InTimeROKey = Convert.ToString(getRow("InTimeROStatus"))
                        OutTimeROKey = Convert.ToString(getRow("OutTimeROStatus"))
                        OTROKey = Convert.ToString(getRow("OTROStatus"))

                        InGraceTime = Convert.ToInt32(getRow("InGraceTime"))
                        OutGraceTime = Convert.ToInt32(getRow("OutGraceTime"))
                        EarlyLateGrace = Convert.ToInt32(getRow("EarlyLateGrace"))
                    Next
                End If
            End If

            Dim SumAtcHoursAP As Double = 0.0
            Dim SumAtcHoursUP As Double = 0.0

            ' Each record is compared with its scheduled shift, adjusted by the active mode, and
            ' added to SumAtcHoursAP and SumAtcHoursUP.
            For Each getRow As DataRow In tblShTimeRecords.Rows
                'Initializing Variables
                Dim vRowBranchId As Integer = Convert.ToInt32(getRow("BranchId"))
                Dim vShiftId As Integer = Convert.ToInt32(getRow("ShiftId"))
                ' Round-tripping through a yyyy-MM-dd HH:mm:ss string drops fractions of a second,
                ' and CDate parses the text back under the current culture.
                Dim vShInTime As Date = CDate(Convert.ToDateTime(getRow("InTime")).ToString("yyyy-MM-dd HH:mm:ss"))
                Dim vShOutTime As Date = CDate(Convert.ToDateTime(getRow("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))

                ' Only the calendar date of AttDate is kept; it anchors the scheduled start and
                ' end times built below.
                Dim vAttDate As Date = CDate(Convert.ToDateTime(getRow("AttDate")).ToString("yyyy-MM-dd"))

                ' A Nothing shift table ends the whole call at once with Nothing, without passing
                ' through the Catch block. vErrorFlag is set only if the helper flagged an error,
                ' so a caller can receive Nothing with the flag still clear.
                Dim getShift As DataTable = objFenrotoDataHalper.getShiftTime(vShiftId)

                If getShift Is Nothing Then
                    If (objFenrotoDataHalper.ErrorFlag) Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return Nothing
                End If

                Dim shInTime As Date = New Date(1900, 1, 1, 0, 0, 0)
                Dim shOutTime As Date = New Date(1900, 1, 1, 0, 0, 0)
                Dim PlusDay As Integer = 0
                For Each shRow As DataRow In getShift.Rows
                    ' Formatting to HH:mm keeps only the scheduled hour and minute, and the date
                    ' is rebuilt below from the attendance date. With several shift rows the last
                    ' one wins; with none, both times stay at midnight and PlusDay stays 0.
                    shInTime = CDate(Convert.ToDateTime(shRow("InTime")).ToString("HH:mm"))
                    shOutTime = CDate(Convert.ToDateTime(shRow("OutTime")).ToString("HH:mm"))
                    PlusDay = Convert.ToInt32(shRow("PlusDay"))
                Next

                shInTime = New Date(vAttDate.Year, vAttDate.Month, vAttDate.Day, shInTime.Hour, shInTime.Minute, 0)

                ' PlusDay 1 marks a shift that ends after midnight. For a 22:00 to 06:00 shift on
                ' attendance day D, shInTime becomes D 22:00 and shOutTime becomes 06:00 on the
                ' day after D, so the end still falls after the start.
                If PlusDay = 1 Then
                    Dim NextDay As Date = vAttDate.AddDays(1.0).Date
                    shOutTime = New Date(NextDay.Year, NextDay.Month, NextDay.Day, shOutTime.Hour, shOutTime.Minute, 0)
                Else
                    shOutTime = New Date(vAttDate.Year, vAttDate.Month, vAttDate.Day, shOutTime.Hour, shOutTime.Minute, 0)
                End If

                ' An empty shift name ends the call with Nothing. A name of Variable later turns
                ' off every late, early and rounding adjustment for that row.
                Dim GetShiftType As String = GetShiftName(vShiftId)

                If GetShiftType = "" Then
                    Return Nothing
                End If

                ' These rows hold the Late and Early bands searched with Select below; a Nothing
                ' result ends the call with Nothing.
                Dim GetDeductionDet As DataTable = GetDeductionRuleDetails(vShiftId)

                If GetDeductionDet Is Nothing Then
                    Return Nothing
                End If

                ' The sentinel is matched by its formatted text, so the first row always replaces
                ' it and later rows replace it only with a later punch-out.
                If dateArr.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                    dateArr = vShOutTime
                Else
                    If dateArr < vShOutTime Then
                        dateArr = vShOutTime
                    End If
                End If

                ' When intCount is 0, WorkingHours and ActualHoursWork are assigned for this row
                ' alone, whereas the Else path adds to running totals.
                If intCount = 0 Then
                    If isDeductStatus = 1 Then
                        ' WorkingHours is measured on the raw punches before any deduction, and
                        ' it, not the adjusted time, selects the unpaid break band further down.
                        WorkingHours = CalulateHours(vShInTime, vShOutTime)

                        If GetShiftType <> "Variable" Then
                            ' Lateness DL runs from the scheduled start to the punch-in. The Late
                            ' band with UpFrom < DL < UpTo supplies DeductionMins, and the
                            ' punch-in moves that many minutes later, which shortens the counted
                            ' time.
                            If vShInTime > shInTime Then
                                Dim DL As Integer = CalulateHours(shInTime, vShInTime)
                                If DL > 0 Then
                                    ' Both band bounds are strict. Example: a band with UpFrom 10,
                                    ' UpTo 20 and DeductionMins 30 matches a DL of 15 and moves
                                    ' the punch-in 30 minutes later, but a DL of exactly 10 or 20
                                    ' matches nothing and leaves DedLate at 0. When bands overlap,
                                    ' the last matching row decides.
                                    Dim dr() As DataRow = GetDeductionDet.Select("UpFrom < '" & DL & "' And UpTo >'" & DL & "' And RuleType='Late'")
                                    ' DedLate is reset here, so a previous row's deduction is not
                                    ' applied to this one.
                                    DedLate = 0
                                    For Each row As DataRow In dr
                                        DedLate = CInt(row("DeductionMins"))
                                    Next
                                    vShInTime = vShInTime.AddMinutes(DedLate)
                                End If
                            Else
                                If vShInTime > shInTime And shInTime > vShInTime Then
                                    vShInTime = shInTime
                                End If
                            End If

                            ' Early leaving mirrors the late rule. DG runs from the punch-out to
                            ' the scheduled end, the matching Early band gives DedEarly, and the
                            ' punch-out moves that many minutes earlier.
                            If vShOutTime < shOutTime Then
                                Dim DG As Integer = CalulateHours(vShOutTime, shOutTime)
                                If DG > 0 Then
                                    Dim dr() As DataRow = GetDeductionDet.Select("UpFrom < '" & DG & "' And UpTo >'" & DG & "' And RuleType='Early'")
                                    ' DedEarly is reset here for the same reason as DedLate, and
                                    ' an Early band with no match leaves the punch-out unchanged.
                                    DedEarly = 0
                                    For Each row As DataRow In dr
                                        DedEarly = CInt(row("DeductionMins"))
                                    Next
                                    vShOutTime = vShOutTime.AddMinutes(-DedEarly)
                                End If
                            Else
                                If vShOutTime < shOutTime And shOutTime < vShOutTime Then
                                    vShOutTime = shOutTime
                                End If
                            End If

                            ' ActualHoursWork uses the punches after the deductions, while
                            ' WorkingHours still holds the raw span.
                            ActualHoursWork = CalulateHours(vShInTime, vShOutTime)

                            Dim PaidAge As Integer = 0
                            ' Age is the number of days since birth divided by 365.25 and floored.
                            ' On the birthday's day and month, one day is added so the new year
                            ' counts. For example, 7304 days gives 19.997, floored to 19, while
                            ' 7305 days gives exactly 20. The age comes from the current clock,
                            ' not from the attendance date.
                            If Now.ToString("dd-MM") = Convert.ToDateTime(EmpDOB).ToString("dd-MM") Then
                                PaidAge = (Math.Floor(((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays + 1) / 365.25))
                            Else
                                PaidAge = (Math.Floor((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays / 365.25))
                            End If

                            ' The chosen band must contain both the age and WorkingHours,
                            ' inclusive at each end. Example: age 20 with WorkingHours 8 matches a
                            ' band with FromAge 18, ToAge 65, FromEmpHours 6 and ToEmpHours 10. If
                            ' no band matches, UnPaid stays 0; if several match, the last one's
                            ' UnPaid is used.
                            Dim ChkPredi = "FromAge <= " & PaidAge & " and ToAge >=" & PaidAge & " and FromEmpHours <=" & WorkingHours & " and ToEmpHours >=" & WorkingHours
                            Dim SelPaid() = UnPaidBreak.Select(ChkPredi)

                            Dim UnPaid As Integer = 0
                            If SelPaid.Length > 0 Then
                                For Each drow As DataRow In SelPaid
                                    UnPaid = Convert.ToInt32(drow.Item("UnPaid").ToString())
                                Next
                            End If

                            ' The paid part is the adjusted time minus the unpaid break, and the
                            ' break itself goes to the unpaid total. For example, ActualHoursWork
                            ' 480 with UnPaid 30 adds 450 to SumAtcHoursAP and 30 to
                            ' SumAtcHoursUP.
                            SumAtcHoursAP = SumAtcHoursAP + (ActualHoursWork - UnPaid)
                            SumAtcHoursUP = SumAtcHoursUP + (UnPaid)
                        Else
                            ' Variable shifts count the raw punch span as fully paid and add no
                            ' unpaid break.
                            SumAtcHoursAP = SumAtcHoursAP + WorkingHours
                            SumAtcHoursUP = SumAtcHoursUP + 0
                        End If
                    End If

                    ' In rounding mode WorkingHours again comes from the raw punches. The two mode
                    ' flags are never both 1, so the deduction block above has not moved these
                    ' punches.
                    If isRoundStatus = 1 Then
                        WorkingHours = CalulateHours(vShInTime, vShOutTime)

                        If GetShiftType <> "Variable" Then

                            ' A late punch-in within InGraceTime of the start snaps back to the
                            ' start; later punches go to RoundingTime with InSlot and InTimeROKey.
                            ' Example: a start of 09:00 and InGraceTime 10 give a limit of 09:10,
                            ' so 09:07 becomes 09:00 and 09:15 is rounded.
                            If vShInTime > shInTime Then
                                Dim InGraceLimit As Date = shInTime.AddMinutes(InGraceTime)
                                If vShInTime > InGraceLimit Then
                                    vShInTime = RoundingTime(vShInTime, InSlot, InTimeROKey)
                                Else
                                    vShInTime = shInTime
                                End If
                            Else
                                ' An early punch-in within EarlyLateGrace before the start also
                                ' snaps to the start. A start of 09:00 with EarlyLateGrace 15
                                ' gives 08:45, so 08:50 becomes 09:00 and 08:30 is rounded. A
                                ' punch exactly at the start takes this path and stays at 09:00.
                                Dim EarlyInLimit As Date = shInTime.AddMinutes(-EarlyLateGrace)
                                If EarlyInLimit > vShInTime Then
                                    vShInTime = RoundingTime(vShInTime, InSlot, InTimeROKey)
                                Else
                                    vShInTime = shInTime
                                End If
                            End If

                            ' The punch-out mirrors the punch-in, using OutGraceTime before the
                            ' end. An end of 17:00 with OutGraceTime 5 turns 16:57 into 17:00, and
                            ' 16:50 goes to RoundingTime with OutSlot and OutTimeROKey.
                            If vShOutTime < shOutTime Then
                                Dim OutGraceLimit As Date = shOutTime.AddMinutes(-OutGraceTime)
                                If vShOutTime < OutGraceLimit Then
                                    vShOutTime = RoundingTime(vShOutTime, OutSlot, OutTimeROKey)
                                Else
                                    vShOutTime = shOutTime
                                End If
                            Else
                                ' A punch-out later than EarlyLateGrace after the end is rounded;
                                ' anything up to that limit, including a punch exactly at the end,
                                ' snaps to the scheduled end.
                                Dim LateOutLimit As Date = shOutTime.AddMinutes(EarlyLateGrace)
                                If LateOutLimit < vShOutTime Then
                                    vShOutTime = RoundingTime(vShOutTime, OutSlot, OutTimeROKey)
                                Else
                                    vShOutTime = shOutTime
                                End If
                            End If

                            ' Worked time is taken from the snapped or rounded punches. The age,
                            ' band lookup and paid/unpaid split that follow match the deduction
                            ' path.
                            ActualHoursWork = CalulateHours(vShInTime, vShOutTime)

                            Dim PaidAge As Integer = 0
                            If Now.ToString("dd-MM") = Convert.ToDateTime(EmpDOB).ToString("dd-MM") Then
                                PaidAge = (Math.Floor(((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays + 1) / 365.25))
                            Else
                                PaidAge = (Math.Floor((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays / 365.25))
                            End If

                            Dim ChkPredi = "FromAge <= " & PaidAge & " and ToAge >=" & PaidAge & " and FromEmpHours <=" & WorkingHours & " and ToEmpHours >=" & WorkingHours
                            Dim SelPaid() = UnPaidBreak.Select(ChkPredi)

                            Dim UnPaid As Integer = 0
                            If SelPaid.Length > 0 Then
                                For Each drow As DataRow In SelPaid
                                    UnPaid = Convert.ToInt32(drow.Item("UnPaid").ToString())
                                Next
                            End If

                            SumAtcHoursAP = SumAtcHoursAP + (ActualHoursWork - UnPaid)
                            SumAtcHoursUP = SumAtcHoursUP + (UnPaid)
                        Else
                            SumAtcHoursAP = SumAtcHoursAP + WorkingHours
                            SumAtcHoursUP = SumAtcHoursUP + 0
                        End If
                    End If
                Else
                    ' On this path each record adds to WorkingHours and ActualHoursWork instead of
                    ' replacing them, so the break band is looked up with the running
                    ' WorkingHours.
                    If preBranchId = vRowBranchId Then
                        If isDeductStatus = 1 Then
                            ' The raw span of this record is added before its punches are
                            ' adjusted, the same order as in the first-row path.
                            WorkingHours = WorkingHours + CalulateHours(vShInTime, vShOutTime)
                            If GetShiftType <> "Variable" Then
                                If vShInTime > shInTime Then
                                    Dim DL As Integer = CalulateHours(shInTime, vShInTime)
                                    If DL > 0 Then
                                        ' The Late bands are searched as in the first-row path,
                                        ' with the same strict bounds on DL.
                                        Dim dr() As DataRow = GetDeductionDet.Select("UpFrom < '" & DL & "' And UpTo >'" & DL & "' And RuleType='Late'")
                                        For Each row As DataRow In dr
                                            DedLate = DedLate + Convert.ToInt32(row("DeductionMins"))
                                        Next
                                        vShInTime = vShInTime.AddMinutes(DedLate)
                                    End If
                                Else
                                    If vShInTime > shInTime And shInTime > vShInTime Then
                                        vShInTime = shInTime
                                    End If
                                End If
                                If vShOutTime < shOutTime Then
                                    Dim DG As Integer = CalulateHours(vShOutTime, shOutTime)
                                    If DG > 0 Then
                                        ' Early bands are searched the same way, and the summed
                                        ' DedEarly is subtracted from the punch-out.
                                        Dim dr() As DataRow = GetDeductionDet.Select("UpFrom < '" & DG & "' And UpTo >'" & DG & "' And RuleType='Early'")
                                        For Each row As DataRow In dr
                                            DedEarly = DedEarly + Convert.ToInt32(row("DeductionMins"))
                                        Next
                                        vShOutTime = vShOutTime.AddMinutes(-DedEarly)
                                    End If
                                Else
                                    If vShOutTime < shOutTime And shOutTime < vShOutTime Then
                                        vShOutTime = shOutTime
                                    End If
                                End If

                                ' The adjusted span of this record joins the running
                                ' ActualHoursWork.
                                ActualHoursWork = ActualHoursWork + CalulateHours(vShInTime, vShOutTime)

                                Dim PaidAge As Integer = 0
                                If Now.ToString("dd-MM") = Convert.ToDateTime(EmpDOB).ToString("dd-MM") Then
                                    PaidAge = (Math.Floor(((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays + 1) / 365.25))
                                Else
                                    PaidAge = (Math.Floor((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays / 365.25))
                                End If

                                ' The running WorkingHours enters the filter, so a record can fall
                                ' into a higher band than it would on its own.
                                Dim ChkPredi = "FromAge <= " & PaidAge & " and ToAge >=" & PaidAge & " and FromEmpHours <=" & WorkingHours & " and ToEmpHours >=" & WorkingHours
                                Dim SelPaid() = UnPaidBreak.Select(ChkPredi)

                                Dim UnPaid As Integer = 0
                                If SelPaid.Length > 0 Then
                                    For Each drow As DataRow In SelPaid
                                        UnPaid = Convert.ToInt32(drow.Item("UnPaid").ToString())
                                    Next
                                End If

                                SumAtcHoursAP = SumAtcHoursAP + (ActualHoursWork - UnPaid)
                                SumAtcHoursUP = SumAtcHoursUP + (UnPaid)
                            Else
                                SumAtcHoursAP = SumAtcHoursAP + WorkingHours
                                SumAtcHoursUP = SumAtcHoursUP + 0
                            End If
                        End If

                        ' Grace and rounding rules here are the same as in the first-row rounding
                        ' path; only the two hour totals accumulate.
                        If isRoundStatus = 1 Then
                            WorkingHours = WorkingHours + CalulateHours(vShInTime, vShOutTime)
                            If GetShiftType <> "Variable" Then

                                If vShInTime > shInTime Then
                                    Dim InGraceLimit As Date = shInTime.AddMinutes(InGraceTime)
                                    If vShInTime > InGraceLimit Then
                                        ' Beyond InGraceTime the punch-in is rounded by
                                        ' RoundingTime, just as in the first-row path.
                                        vShInTime = RoundingTime(vShInTime, InSlot, InTimeROKey)
                                    Else
                                        vShInTime = shInTime
                                    End If
                                Else
                                    Dim EarlyInLimit As Date = shInTime.AddMinutes(-EarlyLateGrace)
                                    If EarlyInLimit > vShInTime Then
                                        vShInTime = RoundingTime(vShInTime, InSlot, InTimeROKey)
                                    Else
                                        vShInTime = shInTime
                                    End If
                                End If

                                If vShOutTime < shOutTime Then
                                    Dim OutGraceLimit As Date = shOutTime.AddMinutes(-OutGraceTime)
                                    If vShOutTime < OutGraceLimit Then
                                        vShOutTime = RoundingTime(vShOutTime, OutSlot, OutTimeROKey)
                                    Else
                                        vShOutTime = shOutTime
                                    End If
                                Else
                                    Dim LateOutLimit As Date = shOutTime.AddMinutes(EarlyLateGrace)
                                    If LateOutLimit < vShOutTime Then
                                        vShOutTime = RoundingTime(vShOutTime, OutSlot, OutTimeROKey)
                                    Else
                                        vShOutTime = shOutTime
                                    End If
                                End If

                                ' The rounded span joins the running ActualHoursWork before the
                                ' break band is chosen.
                                ActualHoursWork = ActualHoursWork + CalulateHours(vShInTime, vShOutTime)

                                Dim PaidAge As Integer = 0
                                If Now.ToString("dd-MM") = Convert.ToDateTime(EmpDOB).ToString("dd-MM") Then
                                    PaidAge = (Math.Floor(((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays + 1) / 365.25))
                                Else
                                    PaidAge = (Math.Floor((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays / 365.25))
                                End If

                                ' The band filter has the same shape as the others: inclusive
                                ' bounds on the age and the running WorkingHours.
                                Dim ChkPredi = "FromAge <= " & PaidAge & " and ToAge >=" & PaidAge & " and FromEmpHours <=" & WorkingHours & " and ToEmpHours >=" & WorkingHours
                                Dim SelPaid() = UnPaidBreak.Select(ChkPredi)

                                Dim UnPaid As Integer = 0
                                If SelPaid.Length > 0 Then
                                    For Each drow As DataRow In SelPaid
                                        UnPaid = Convert.ToInt32(drow.Item("UnPaid").ToString())
                                    Next
                                End If

                                SumAtcHoursAP = SumAtcHoursAP + (ActualHoursWork - UnPaid)
                                SumAtcHoursUP = SumAtcHoursUP + (UnPaid)
                            Else
                                SumAtcHoursAP = SumAtcHoursAP + WorkingHours
                                SumAtcHoursUP = SumAtcHoursUP + 0
                            End If
                        End If
                    Else
                        ' Records whose BranchId differs from preBranchId go through the same
                        ' deduction and rounding steps as the same-branch path above.
                        If isDeductStatus = 1 Then
                            WorkingHours = WorkingHours + CalulateHours(vShInTime, vShOutTime)
                            If GetShiftType <> "Variable" Then
                                If vShInTime > shInTime Then
                                    Dim DL As Integer = CalulateHours(shInTime, vShInTime)
                                    If DL > 0 Then
                                        ' The Late band lookup and punch-in shift are the same as
                                        ' on the same-branch path.
                                        Dim dr() As DataRow = GetDeductionDet.Select("UpFrom < '" & DL & "' And UpTo >'" & DL & "' And RuleType='Late'")
                                        For Each row As DataRow In dr
                                            DedLate = DedLate + Convert.ToInt32(row("DeductionMins"))
                                        Next
                                        vShInTime = vShInTime.AddMinutes(DedLate)
                                    End If
                                Else
                                    If vShInTime > shInTime And shInTime > vShInTime Then
                                        vShInTime = shInTime
                                    End If
                                End If
                                If vShOutTime < shOutTime Then
                                    Dim DG As Integer = CalulateHours(vShOutTime, shOutTime)
                                    If DG > 0 Then
                                        Dim dr() As DataRow = GetDeductionDet.Select("UpFrom < '" & DG & "' And UpTo >'" & DG & "' And RuleType='Early'")
                                        For Each row As DataRow In dr
                                            DedEarly = DedEarly + Convert.ToInt32(row("DeductionMins"))
                                        Next
                                        vShOutTime = vShOutTime.AddMinutes(-DedEarly)
                                    End If
                                Else
                                    If vShOutTime < shOutTime And shOutTime < vShOutTime Then
                                        vShOutTime = shOutTime
                                    End If
                                End If

                                ' The adjusted span of this record is added to the running
                                ' ActualHoursWork.
                                ActualHoursWork = ActualHoursWork + CalulateHours(vShInTime, vShOutTime)

                                Dim PaidAge As Integer = 0
                                If Now.ToString("dd-MM") = Convert.ToDateTime(EmpDOB).ToString("dd-MM") Then
                                    PaidAge = (Math.Floor(((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays + 1) / 365.25))
                                Else
                                    PaidAge = (Math.Floor((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays / 365.25))
                                End If

                                ' The age and the running WorkingHours select the unpaid band,
                                ' with inclusive bounds.
                                Dim ChkPredi = "FromAge <= " & PaidAge & " and ToAge >=" & PaidAge & " and FromEmpHours <=" & WorkingHours & " and ToEmpHours >=" & WorkingHours
                                Dim SelPaid() = UnPaidBreak.Select(ChkPredi)

                                Dim UnPaid As Integer = 0
                                If SelPaid.Length > 0 Then
                                    For Each drow As DataRow In SelPaid
                                        UnPaid = Convert.ToInt32(drow.Item("UnPaid").ToString())
                                    Next
                                End If

                                ' The paid and unpaid split is the same as on the other paths: the
                                ' running actual time minus UnPaid, with UnPaid itself counted as
                                ' unpaid.
                                SumAtcHoursAP = SumAtcHoursAP + (ActualHoursWork - UnPaid)
                                SumAtcHoursUP = SumAtcHoursUP + (UnPaid)
                            Else
                                SumAtcHoursAP = SumAtcHoursAP + WorkingHours
                                SumAtcHoursUP = SumAtcHoursUP + 0
                            End If
                        End If

                        ' Rounding for records from a different branch uses the same grace limits
                        ' and the single set of branch settings loaded before the loop.
                        If isRoundStatus = 1 Then
                            WorkingHours = WorkingHours + CalulateHours(vShInTime, vShOutTime)
                            If GetShiftType <> "Variable" Then
                                If vShInTime > shInTime Then
                                    Dim InGraceLimit As Date = shInTime.AddMinutes(InGraceTime)
                                    If vShInTime > InGraceLimit Then
                                        vShInTime = RoundingTime(vShInTime, InSlot, InTimeROKey)
                                    Else
                                        vShInTime = shInTime
                                    End If
                                Else
                                    Dim EarlyInLimit As Date = shInTime.AddMinutes(-EarlyLateGrace)
                                    If EarlyInLimit > vShInTime Then
                                        vShInTime = RoundingTime(vShInTime, InSlot, InTimeROKey)
                                    Else
                                        vShInTime = shInTime
                                    End If
                                End If

                                If vShOutTime < shOutTime Then
                                    Dim OutGraceLimit As Date = shOutTime.AddMinutes(-OutGraceTime)
                                    ' Only a punch-out earlier than the OutGraceTime limit is
                                    ' rounded; one inside the limit becomes the scheduled end.
                                    If vShOutTime < OutGraceLimit Then
                                        vShOutTime = RoundingTime(vShOutTime, OutSlot, OutTimeROKey)
                                    Else
                                        vShOutTime = shOutTime
                                    End If
                                Else
                                    Dim LateOutLimit As Date = shOutTime.AddMinutes(EarlyLateGrace)
                                    If LateOutLimit < vShOutTime Then
                                        vShOutTime = RoundingTime(vShOutTime, OutSlot, OutTimeROKey)
                                    Else
                                        vShOutTime = shOutTime
                                    End If
                                End If

                                ' The rounded span of this record joins the running
                                ' ActualHoursWork.
                                ActualHoursWork = ActualHoursWork + CalulateHours(vShInTime, vShOutTime)

                                Dim PaidAge As Integer = 0
                                If Now.ToString("dd-MM") = Convert.ToDateTime(EmpDOB).ToString("dd-MM") Then
                                    PaidAge = (Math.Floor(((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays + 1) / 365.25))
                                Else
                                    PaidAge = (Math.Floor((Now.Subtract(Convert.ToDateTime(EmpDOB))).TotalDays / 365.25))
                                End If

                                ' As elsewhere, the running WorkingHours and the age pick the
                                ' unpaid band.
                                Dim ChkPredi = "FromAge <= " & PaidAge & " and ToAge >=" & PaidAge & " and FromEmpHours <=" & WorkingHours & " and ToEmpHours >=" & WorkingHours
                                Dim SelPaid() = UnPaidBreak.Select(ChkPredi)

                                Dim UnPaid As Integer = 0
                                If SelPaid.Length > 0 Then
                                    For Each drow As DataRow In SelPaid
                                        UnPaid = Convert.ToInt32(drow.Item("UnPaid").ToString())
                                    Next
                                End If

                                SumAtcHoursAP = SumAtcHoursAP + (ActualHoursWork - UnPaid)
                                SumAtcHoursUP = SumAtcHoursUP + (UnPaid)
                            Else
                                ' Variable shifts add only the running raw span and no unpaid
                                ' break.
                                SumAtcHoursAP = SumAtcHoursAP + WorkingHours
                                SumAtcHoursUP = SumAtcHoursUP + 0
                            End If
                        End If
                    End If
                End If
            Next
            ' Convert.ToString formats the Double sums with the current culture, so a caller that
            ' parses them back should use the same culture.
            ListHours(0) = Convert.ToString(SumAtcHoursAP)
            ListHours(1) = Convert.ToString(SumAtcHoursUP)

            Return ListHours
        Catch ex As Exception
            ' Every exception raised above, including those built from the helper's ErrorLog, ends
            ' here. The message gets the method name as a prefix, and Nothing is returned, just as
            ' with the early returns inside the loop.
            vErrorFlag = True
            vErrorLog = "ProcessHoursRunning :" & ex.Message
            Return Nothing
        End Try
    End Function
End Class
