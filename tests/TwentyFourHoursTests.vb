''' <summary>
''' cls24HoursSimpleProcess: punches of visibility-status-1 branches (and every branch of account 226) paired
''' across midnight. The standard day: a 22:00-06:00 shift from 2 March, punches 2 March 22:05 and 3 March 05:55.
''' </summary>
Public Class TwentyFourHoursTests
    Inherits DbTest

    ''' <summary>
    ''' Account 226 sends every job through FENROTO to the 24-hour process whatever the branch's
    ''' visibility status. The dispatch theory checks this by running the same day with visibility 0
    ''' on this account.
    ''' </summary>
    Private Const Account As Integer = 226

    ''' <summary>Settings (round mode on, so hours are counted), a visibility-1 branch last processed on 2 March, an employee on the night shift.</summary>
    Private Shared Function NightShift(ByRef br As Integer, Optional ByVal lastProcessed As String = "2026-03-02") As Integer
        ' The settings row has to exist before Round_Status can be switched on. With rounding on,
        ' each processed day writes the total-hours row that Minutes reads.
        SeedSettings()
        Exec("UPDATE tblAccountSettings SET Round_Status = 1")
        br = SeedBranch(1)
        ' LastProcessedTimeStamp picks the first day Start works on, 2 March by default.
        ' LastDownloadTimeStamp, 4 March noon, lies beyond every run here. VisibilityHours 12 lets
        ' a next-day out-punch close an open record, as
        ' OpenRecord_IsClosedNextDayWithinVisibilityHours shows. br is ByRef so each caller gets
        ' the new branch id back.
        Exec("UPDATE tblBranch SET VisibilityHours = 12, LastDownloadTimeStamp = '2026-03-04 12:00', LastProcessedTimeStamp = @p1 WHERE Id = @p0", br, lastProcessed)
        Dim emp As Integer = SeedEmployee(br)
        ' The 22:00-06:00 shift crosses midnight, and its allocation covers all of March. Tests on
        ' other dates rewrite this shift and allocation instead of adding their own.
        SeedShift(br, emp, "22:00", "06:00", "2026-03-02", "2026-03-31")
        Return emp
    End Function

    Private Shared Function Standard(ByRef br As Integer) As Integer
        Dim emp As Integer = NightShift(br)
        ' 22:05 on 2 March to 05:55 on 3 March is 115 minutes before midnight plus 355 after, 470
        ' in all.
        SeedPunches(emp, br, "2026-03-02 22:05", "2026-03-03 05:55")
        Return emp
    End Function

    ''' <summary>A leave earning 10% of each worked day, so worked days write a day value.</summary>
    Private Shared Sub SeedDayCalc(ByVal emp As Integer)
        ' Exec returns the new row's id here, and both following rows use it as their leave type.
        ' At 10%, one worked day is worth 0.1, which the week-value test reads back.
        Dim lt As Long = Exec("INSERT INTO tblLeaveType (Name) VALUES ('Annual')")
        Exec("INSERT INTO tblEmployeeLeave (Emp_Id, Leave_Id, Allocated_Days) VALUES (@p0, @p1, 20)", emp, lt)
        Exec("INSERT INTO tblLeaveCalculation (Leave_Id, Calc_Percentage, EffectiveFrom) VALUES (@p0, 10, '2026-01-01')", lt)
    End Sub

    ''' <summary>Live time records: "date in-out" with times as dd HH:mm, ordered by in time.</summary>
    Private Shared Function Pairs(ByVal emp As Integer) As String
        Dim parts As New List(Of String)
        ' Records with change status 3 or 4 are left out, so replaced records do not show. An
        ' entry reads record date, then day and time of in and out, e.g. "03-02 02 22:05-03
        ' 05:55"; an open record's out shows as "01 00:00".
        For Each r As DataRow In Rows("SELECT Date, InTime, OutTime FROM tblTimeRecord WHERE Employee_id = @p0 AND ChangeStatus_Id NOT IN (3, 4) ORDER BY InTime", emp).Rows
            parts.Add(CDate(r(0)).ToString("MM-dd") & " " & CDate(r(1)).ToString("dd HH:mm") & "-" & CDate(r(2)).ToString("dd HH:mm"))
        Next
        Return String.Join("; ", parts)
    End Function

    ''' <summary>Register rows as "MM-dd:status".</summary>
    Private Shared Function Register(ByVal emp As Integer) As String
        Dim parts As New List(Of String)
        ' Rows are sorted by date, then id, so two rows for one date show in insert order and an
        ' exact comparison catches the extra one.
        For Each r As DataRow In Rows("SELECT Attendance_Date, AttStatus FROM tblAttendanceRegister WHERE Employee_ID = @p0 ORDER BY Attendance_Date, id", emp).Rows
            parts.Add(CDate(r(0)).ToString("MM-dd") & ":" & r(1).ToString())
        Next
        Return String.Join(" ", parts)
    End Function

    ''' <summary>Minutes counted for the register row of that date.</summary>
    Private Shared Function Minutes(ByVal emp As Integer, ByVal day As String) As Double
        ' Only the newest total-hours row of that date is read, so a rerun that adds a row is what
        ' gets checked. CDbl fails when there is no row, so reading minutes also proves the row
        ' was written.
        Return CDbl(Scalar("SELECT h.ActualHours FROM tblShAttTotalHours h JOIN tblAttendanceRegister a ON a.id = h.AttReg_Id WHERE a.Employee_ID = @p0 AND a.Attendance_Date = @p1 ORDER BY h.id DESC LIMIT 1", emp, day))
    End Function

    Private Shared Sub AssertStandardDay(ByVal emp As Integer)
        ' Checks one record dated 2 March holding both punches, 2 March present (1) and 470
        ' minutes. StartsWith leaves later register days for each caller to check.
        Assert.Equal("03-02 02 22:05-03 05:55", Pairs(emp))
        Assert.StartsWith("03-02:1", Register(emp))
        Assert.Equal(470.0, Minutes(emp, "2026-03-02"))
    End Sub

    ' ------------------------------------------------------------------ one test a job

    <Fact>
    Public Sub Start_PairsNightShiftAcrossMidnight()
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        ' Start runs from the last processed day, 2 March, to 3 March. The 05:55 punch closes the
        ' 2 March night, so 3 March has no in-punch of its own.
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean = p.Start(CULng(emp), #3/3/2026#, br)
        Assert.True(ok, p.ErrorLog)
        AssertStandardDay(emp)
        ' Hence 3 March is stored absent (2) right after the worked 2 March.
        Assert.Equal("03-02:1 03-03:2", Register(emp))
    End Sub

    ''' <summary>
    ''' The leave covers 3-4 March. 2 March keeps its worked pair and 470 minutes although its
    ''' out-punch falls on 3 March, while 3 and 4 March turn to leave (5).
    ''' </summary>
    <Theory>
    <InlineData("LeaveStart")>
    <InlineData("ReStart")>
    Public Sub LeaveStart_RewritesProcessedDaysAsLeave(ByVal job As String)
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        ' 4 March has no punches and is stored as 2.
        Assert.True(New cls24HoursSimpleProcess(Account).Start(CULng(emp), #3/4/2026#, br))
        Dim lt As Long = Exec("INSERT INTO tblLeaveType (Name) VALUES ('Annual')")
        Exec("INSERT INTO tblLeaveApplication (Employee_id, Leave_id, FromDate, ToDate) VALUES (@p0, @p1, '2026-03-03', '2026-03-04')", emp, lt)
        Dim p As New cls24HoursSimpleProcess(Account)
        ' Both jobs get the same 2-4 March range, so any difference between them lies in the days
        ' each one processes.
        Dim ok As Boolean = If(job = "LeaveStart", p.LeaveStart(CULng(emp), #3/2/2026#, #3/4/2026#, br), p.ReStart(CULng(emp), #3/2/2026#, #3/4/2026#, br))
        Assert.True(ok, p.ErrorLog)
        AssertStandardDay(emp)
        ' ReStart also runs the day after the range.
        Assert.StartsWith("03-02:1 03-03:5 03-04:5", Register(emp))
    End Sub

    ''' <summary>
    ''' The employee moves to a second branch on 11 Nov. Both nights after the transfer must be
    ''' counted under the new branch's 22:00-06:00 shift.
    ''' </summary>
    <Fact>
    Public Sub TransferStart_AfterANightAtTheOldBranch_ProcessesTheNewBranch()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        Dim br2 As Integer = SeedBranch(1)
        ' The old branch's 21:00-07:00 shift runs up to 10 Nov and the new branch's shift from 11
        ' Nov. The register row of 10 Nov at the old branch stands for a night already processed
        ' there.
        SeedShift(br, emp, "21:00", "07:00", "2026-11-01", "2026-11-10")
        SeedShift(br2, emp, "22:00", "06:00", "2026-11-11", "2026-11-30")
        Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, '2026-11-10', 1, @p1)", emp, br)
        ' The employee's home branch becomes br2, and br2 gets the same 12 visibility hours
        ' NightShift gives the first branch.
        Exec("UPDATE tblEmployee SET Branch_Id = @p0", br2)
        Exec("UPDATE tblBranch SET VisibilityHours = 12 WHERE Id = @p0", br2)
        Exec("INSERT INTO tblEmpTransfer (EmpId, Transfer_Date, Old_BranchId, New_BranchId) VALUES (@p0, '2026-11-11', @p1, @p2)", emp, br, br2)
        ' 22:04 to 05:57 is 116+357 = 473 minutes, and 22:01 to 05:50 is 119+350 = 469, the two
        ' values checked below.
        SeedPunches(emp, br2, "2026-11-11 22:04", "2026-11-12 05:57", "2026-11-12 22:01", "2026-11-13 05:50")
        Dim f As New FENROTO(Account)
        Assert.True(f.TransferStart(CULng(emp), #11/11/2026#, #11/13/2026#, br2), f.ErrorLog)
        Assert.Equal(New Double() {473, 469}, New Double() {Minutes(emp, "2026-11-11"), Minutes(emp, "2026-11-12")})
    End Sub

    ''' <summary>
    ''' Two nights on one week must each be added to the week total exactly once.
    ''' </summary>
    <Fact>
    Public Sub AddStart_CountsEachNightOnce()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        ' The seeded night shift is rewritten to 21:00-07:00 and its allocation moved to November,
        ' instead of seeding a second shift.
        Exec("UPDATE tblShift SET InTime = '1900-01-01 21:00', OutTime = '1900-01-01 07:00'")
        Exec("UPDATE tblShiftAllocation SET StartDate = '2026-11-09', EndDate = '2026-11-30'")
        ' 21:02 to 06:58 is 178+418 = 596 minutes; 21:10 to 06:40 is 170+400 = 570. The week
        ' ending Sunday 15 Nov must hold 596+570 = 1166, so neither night is added twice.
        SeedPunches(emp, br, "2026-11-09 21:02", "2026-11-10 06:58", "2026-11-10 21:10", "2026-11-11 06:40")
        Dim f As New FENROTO(Account)
        Assert.True(f.AddStart(emp, #11/9/2026#, #11/10/2026#, br), f.ErrorLog)
        Dim week As Double = CDbl(Scalar("SELECT TotalHour FROM tblEmpWeekTotal WHERE Emp_Id = @p0 AND WeekEnd = '2026-11-15'", emp))
        Assert.Equal(New Double() {596, 570, 1166}, New Double() {Minutes(emp, "2026-11-09"), Minutes(emp, "2026-11-10"), week})
    End Sub

    ''' <summary>
    ''' Punches logged at an auxiliary branch under a device user number must be paired for the
    ''' employee.
    ''' </summary>
    <Fact>
    Public Sub AuxBranchStart_ReadsPunchesByDeviceUserAtAuxBranch()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        Dim aux As Integer = SeedBranch(1)
        ' The aux branch needs its own visibility hours and stamps, since AuxBranchStart works
        ' from that branch's settings.
        Exec("UPDATE tblBranch SET VisibilityHours = 12, LastDownloadTimeStamp = '2026-03-04 12:00', LastProcessedTimeStamp = '2026-03-01' WHERE Id = @p0", aux)
        ' The shift is moved to the aux branch so that the punches there fall under a shift.
        Exec("UPDATE tblShift SET Branch_Id = @p0", aux)
        Exec("INSERT INTO tblEmpMultiBranch (Emp_Id, Branch_Id, DUID, FromDate, ToDate) VALUES (@p0, @p1, 77, '2026-03-01', '2100-01-01')", emp, aux)
        ' Emp_Id is NULL, so these punches reach the employee only through DUID 77 of the
        ' multi-branch row.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, TimeStamp, VerifyMode) VALUES (NULL, 77, @p0, '2026-03-02 22:05', 'FP'), (NULL, 77, @p0, '2026-03-03 05:55', 'FP')", aux)
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean = p.AuxBranchStart(CULng(emp), #3/3/2026#, 77, aux)
        Assert.True(ok, p.ErrorLog)
        Assert.Equal("03-02 02 22:05-03 05:55", Pairs(emp))
        ' Exactly one register row: this job writes no row for 3 March.
        Assert.Equal("03-02:1", Register(emp))
    End Sub

    ''' <summary>
    ''' An in-punch on device 1 and an out-punch on device 2 must still form one night.
    ''' </summary>
    <Fact>
    Public Sub StartMultiDevice_PairsPunchesFromTwoDevices()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        ' The log rows are inserted by hand rather than with SeedPunches so each can carry its own
        ' Device_Id; Emp_Id and DUID are both the employee.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, Device_Id, TimeStamp, VerifyMode) VALUES (@p0, @p0, @p1, 1, '2026-03-02 22:05', 'FP'), (@p0, @p0, @p1, 2, '2026-03-03 05:55', 'FP')", emp, br)
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean = p.StartMultiDevice(CULng(emp), #3/3/2026#, br)
        Assert.True(ok, p.ErrorLog)
        AssertStandardDay(emp)
    End Sub

    ''' <summary>
    ''' Rebuilding 2-3 March across devices from the SeedPunches rows must give the same standard
    ''' day as Start.
    ''' </summary>
    <Fact>
    Public Sub ReStartMultiDevice_RebuildsTheRange()
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean = p.ReStartMultiDevice(CULng(emp), #3/2/2026#, #3/3/2026#, br)
        Assert.True(ok, p.ErrorLog)
        AssertStandardDay(emp)
    End Sub

    ''' <summary>
    ''' Mobile punches carry In and Out modes. MobileProcess takes the employee as Integer and a
    ''' single date.
    ''' </summary>
    <Fact>
    Public Sub MobileProcess_PairsMobilePunches()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        ' Both mobile punches fall on 2 March, so the pair 22:05-23:50 stays within the day.
        Exec("INSERT INTO tblMobileLog (Emp_Id, TimeStamp, Mode) VALUES (@p0, '2026-03-02 22:05', 'In'), (@p0, '2026-03-02 23:50', 'Out')", emp)
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean = p.MobileProcess(emp, #3/2/2026#)
        Assert.True(ok, p.ErrorLog)
        Assert.Equal("03-02 02 22:05-02 23:50", Pairs(emp))
        Assert.Equal("03-02:1", Register(emp))
    End Sub

    ''' <summary>
    ''' ReStart on the home branch should also pick up punches at another branch, but only once a
    ''' multi-branch row exists for the employee.
    ''' </summary>
    <Fact>
    Public Sub GetEmpAuxBranchDetails_LetsReStartProcessTheAuxBranch()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        Dim aux As Integer = SeedBranch(1)
        Exec("UPDATE tblBranch SET VisibilityHours = 12 WHERE Id = @p0", aux)
        Exec("UPDATE tblShift SET Branch_Id = @p0", aux)
        ' The punches and the shift are at aux, while ReStart is asked for br.
        SeedPunches(emp, aux, "2026-03-02 22:05", "2026-03-03 05:55")
        ' ReStart processes a branch other than the requested one only under an allocation that it loads.
        Assert.True(New cls24HoursSimpleProcess(Account).ReStart(CULng(emp), #3/2/2026#, #3/3/2026#, br))
        ' Without a multi-branch row, nothing is paired for the aux punches.
        Assert.Equal("", Pairs(emp))
        Exec("INSERT INTO tblEmpMultiBranch (Emp_Id, Branch_Id, DUID, FromDate, ToDate) VALUES (@p0, @p1, 77, '2026-03-01', '2100-01-01')", emp, aux)
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.ReStart(CULng(emp), #3/2/2026#, #3/3/2026#, br), p.ErrorLog)
        Assert.Equal("03-02 02 22:05-03 05:55", Pairs(emp))
    End Sub

    ''' <summary>
    ''' getNotify writes one notification and one late/early action for a register row, and a
    ''' repeated call adds neither.
    ''' </summary>
    <Fact>
    Public Sub GetNotify_StoresNotificationAndAction()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        ' The new register id becomes the reference for the action row.
        Dim reg As Integer = CInt(Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, '2026-03-02', 1, @p1)", emp, br))
        Dim p As New cls24HoursSimpleProcess(Account)
        ' As the asserts show, 500 is stored as RequestFor and 11 as AttFlag, which gives the
        ' "without Shift" text. emp and br go into the URL, and 2 March is written dd-MM-yyyy in
        ' URL and message.
        Dim ok As Boolean = p.getNotify(reg, 500, "Ann Lee", "E1", "Head Office", "B1", #3/2/2026#, "ALEFlagReq", emp, 11, br)
        Assert.True(ok, p.ErrorLog)
        Dim n As DataTable = Rows("SELECT URL, Message, REmpId, EmpId FROM tblNotification")
        Assert.Single(n.Rows)
        Assert.Equal("Attendance/LateEarlyFlagRequest.aspx&EmpId=" & emp & "&Bid=" & br & "&AttDate=02-03-2026", CStr(n.Rows(0)("URL")))
        Assert.Equal("Ann Lee(E1) From Head Office(B1) has clocked in without Shift 02-03-2026", CStr(n.Rows(0)("Message")))
        Dim a As DataTable = Rows("SELECT AttRegId, AttFlag, RequestFor FROM tblLateEarlyAction")
        Assert.Single(a.Rows)
        Assert.Equal(New Integer() {reg, 11, 500}, New Integer() {CInt(a.Rows(0)(0)), CInt(a.Rows(0)(1)), CInt(a.Rows(0)(2))})
        ' Called again for the same register, recipient and flag: nothing is added.
        Assert.True(p.getNotify(reg, 500, "Ann Lee", "E1", "Head Office", "B1", #3/2/2026#, "ALEFlagReq", emp, 11, br))
        ' The notification count stays 1 after the second call.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblNotification")))
    End Sub

    ' ------------------------------------------------------------------ through FENROTO

    <Theory>
    <InlineData("Start", 226, 0)>
    <InlineData("Start", 300, 1)>
    <InlineData("ReStart", 226, 0)>
    <InlineData("ReStart", 300, 1)>
    <InlineData("LeaveStart", 226, 0)>
    <InlineData("LeaveStart", 300, 1)>
    <InlineData("TransferStart", 226, 0)>
    <InlineData("TransferStart", 300, 1)>
    <InlineData("AddStart", 226, 0)>
    <InlineData("AddStart", 300, 1)>
    <InlineData("ShiftChangeReStart", 226, 0)>
    <InlineData("ShiftChangeReStart", 300, 1)>
    Public Sub Fenroto_DispatchesToTwentyFourHours(ByVal job As String, ByVal accountId As Integer, ByVal visibility As Integer)
        ' Each data row pairs account 226 with visibility 0 and account 300 with visibility 1;
        ' both must give the standard day. This shows that 226 overrides visibility 0, while other
        ' accounts go the 24-hour way through visibility 1.
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        ' The update has no WHERE, so it sets the visibility of every branch.
        Exec("UPDATE tblBranch SET VisibilityStatus = @p0", visibility)
        Dim f As New FENROTO(accountId)
        ' LeaveStart rewrites days already processed, so Start runs first.
        If job = "LeaveStart" Then Assert.True(f.Start(CULng(emp), #3/3/2026#, br))
        Dim ok As Boolean
        Select Case job
            Case "Start" : ok = f.Start(CULng(emp), #3/3/2026#, br)
            Case "ReStart" : ok = f.ReStart(CULng(emp), #3/2/2026#, #3/3/2026#, br)
            Case "LeaveStart" : ok = f.LeaveStart(CULng(emp), #3/2/2026#, #3/3/2026#, br)
            Case "TransferStart" : ok = f.TransferStart(CULng(emp), #3/2/2026#, #3/3/2026#, br)
            ' AddStart takes the employee as Integer and is given only 2 March.
            Case "AddStart" : ok = f.AddStart(emp, #3/2/2026#, #3/2/2026#, br)
            Case "ShiftChangeReStart" : ok = f.ShiftChangeReStart(CULng(emp), #3/2/2026#, #3/3/2026#, br)
        End Select
        Assert.True(ok, f.ErrorLog)
        AssertStandardDay(emp)
    End Sub

    ' ------------------------------------------------------------------ rules

    <Fact>
    Public Sub MissingOutPunch_KeepsOpenRecordAsDefaulter()
        ' A lone in-punch must be kept as an open record with the defaulter mark, and the day
        ' still counted present.
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        SeedPunches(emp, br, "2026-03-02 22:05")
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/3/2026#, br), p.ErrorLog)
        ' The open record's out prints as "01 00:00", the empty out time also seen in Pairs.
        Assert.Equal("03-02 02 22:05-01 00:00", Pairs(emp))
        ' The open record carries Defaulter 9.
        Assert.Equal(9, CInt(Scalar("SELECT Defaulter FROM tblTimeRecord")))
        Assert.StartsWith("03-02:1", Register(emp))
    End Sub

    <Fact>
    Public Sub DayWithoutPunches_IsStoredAsAbsent()
        ' With no punches at all, Start writes no time record and stores both days of its range as
        ' 2.
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/3/2026#, br), p.ErrorLog)
        Assert.Equal("", Pairs(emp))
        Assert.Equal("03-02:2 03-03:2", Register(emp))
    End Sub

    ''' <summary>Days without punches stored by Start stay Absent (2) through a later ReStart or LeaveStart, which add no leave day value for them.</summary>
    <Theory>
    <InlineData("ReStart")>
    <InlineData("LeaveStart")>
    Public Sub DaysWithoutPunches_StartThenRerun_StayAbsentWithoutDayValue(ByVal job As String)
        ' SeedDayCalc runs before Start, so any day wrongly counted as worked would write a
        ' positive DayValue. The final count of 0 proves none was written.
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        SeedDayCalc(emp)
        Assert.True(New cls24HoursSimpleProcess(Account).Start(CULng(emp), #3/3/2026#, br))
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(If(job = "ReStart", p.ReStart(CULng(emp), #3/2/2026#, #3/3/2026#, br), p.LeaveStart(CULng(emp), #3/2/2026#, #3/3/2026#, br)), p.ErrorLog)
        Assert.StartsWith("03-02:2 03-03:2", Register(emp))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblDateWiseDayCalc WHERE DayValue > 0")))
    End Sub
    ''' <summary>
    ''' The night shift exists for the branch but is never allocated to the employee, and PWOSFlag
    ''' is on.
    ''' </summary>
    <Fact>
    Public Sub PunchesWithoutShift_UnderPwos_MarksDayAndNotifiesApprover()
        Dim br As Integer
        SeedSettings()
        br = SeedBranch(1)
        Exec("UPDATE tblBranch SET PWOSFlag = 1, VisibilityHours = 12, LastDownloadTimeStamp = '2026-03-04 12:00', LastProcessedTimeStamp = '2026-03-02' WHERE Id = @p0", br)
        Exec("INSERT INTO tblShift (Name, Branch_Id, InTime, OutTime, PlusDay) VALUES ('Night', @p0, '1900-01-01 22:00', '1900-01-01 06:00', 1)", br)
        Dim emp As Integer = SeedEmployee(br)
        Dim boss As Integer = SeedEmployee(br)
        ' IF gives the employee designation 1 and the other employee 2, matching the approval rule
        ' 1 to 2 inserted next.
        Exec("UPDATE tblEmployee SET Designation_Id = IF(Id = @p0, 1, 2) WHERE Id IN (@p0, @p1)", emp, boss)
        Exec("INSERT INTO tblNotiApprovalRule (Designation_Id, AppDesignation_Id) VALUES (1, 2)")
        SeedPunches(emp, br, "2026-03-02 22:05", "2026-03-03 05:55")
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/2/2026#, br), p.ErrorLog)
        ' Under PWOS the punches make no time record. The register stores 2 with late/early status
        ' 11.
        Assert.Equal("", Pairs(emp))
        Assert.Equal("2|11", String.Join("|", Rows("SELECT AttStatus, Late_Early_Status FROM tblAttendanceRegister WHERE Employee_ID = @p0", emp).Rows(0).ItemArray))
        Dim n As DataTable = Rows("SELECT REmpId, EmpId, Message FROM tblNotification")
        Assert.Single(n.Rows)
        ' REmpId holds the employee and EmpId the approver found through the designation rule.
        Assert.Equal(emp & "|" & boss & "|Ann Lee(E1) From Head Office(B1) has clocked in without Shift 02-03-2026", String.Join("|", n.Rows(0).ItemArray))
    End Sub

    ''' <summary>
    ''' On a holiday, HolidayShowFlag 1 stores the worked day as 6 and 0 stores it as 1; the pair is
    ''' kept either way.
    ''' </summary>
    <Theory>
    <InlineData(1, 6)>
    <InlineData(0, 1)>
    Public Sub PunchesOnHoliday_StatusFollowsHolidayShowFlag(ByVal showFlag As Integer, ByVal status As Integer)
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        Exec("UPDATE tblAccountSettings SET HolidayShowFlag = @p0", showFlag)
        Exec("INSERT INTO tblHoliday (HolidayDate, Name) VALUES ('2026-03-02', 'Bank holiday')")
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/2/2026#, br), p.ErrorLog)
        Assert.Equal("03-02 02 22:05-03 05:55", Pairs(emp))
        Assert.Equal("03-02:" & status, Register(emp))
    End Sub

    <Theory>
    <InlineData(0, 0, "02 22:05-01 00:00")>
    <InlineData(1, 0, "02 22:05-03 05:55")>
    <InlineData(0, 1, "02 22:05-02 23:30")>
    <InlineData(1, 1, "02 22:05-02 23:30; 03-02 03 05:55-01 00:00")>
    Public Sub ApprovalFlags_PickWhichPunchModesCount(ByVal hw As Integer, ByVal pwd As Integer, ByVal pair As String)
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        ' Each of the two approval flags is set to 0 or 1 by the data row, so all four
        ' combinations are tried.
        Exec("UPDATE tblEmployee SET HWApproveStatus = @p0, PWDApproveStatus = @p1", hw, pwd)
        ' One punch per mode: FP at 22:05, PWD at 23:30 and HW at 05:55 the next day. With both
        ' flags on, 23:30 closes the night and 05:55 is left as a second open record, both dated 2
        ' March.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, TimeStamp, VerifyMode) VALUES (@p0, @p0, @p1, '2026-03-02 22:05', 'FP'), (@p0, @p0, @p1, '2026-03-02 23:30', 'PWD'), (@p0, @p0, @p1, '2026-03-03 05:55', 'HW')", emp, br)
        ' FP and FP+PWD loaders leave the HW out-punch aside, FP and FP+HW the PWD one; FP+HW takes the HW
        ' punch on 2 March (its window runs to the next day's end).
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/3/2026#, br), p.ErrorLog)
        Assert.Equal("03-02 " & pair, Pairs(emp))
    End Sub
    ''' <summary>
    ''' 05:55 comes 7 h 50 min after 22:05. With 12 visibility hours it closes the open record; with
    ''' 6 it opens a record of its own; with 0 the second Start returns False and the 22:05 record
    ''' stays open.
    ''' </summary>
    <Theory>
    <InlineData(12, True, "03-02 02 22:05-03 05:55")>
    <InlineData(6, True, "03-02 02 22:05-01 00:00; 03-02 03 05:55-01 00:00")>
    <InlineData(0, False, "03-02 02 22:05-01 00:00")>
    Public Sub OpenRecord_IsClosedNextDayWithinVisibilityHours(ByVal visibilityHours As Integer, ByVal ok As Boolean, ByVal pair As String)
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        ' All punch modes are read one day at a time, so 2 March leaves 22:05 open.
        Exec("UPDATE tblEmployee SET HWApproveStatus = 1, PWDApproveStatus = 1")
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/2/2026#, br), p.ErrorLog)
        ' Both stamps are changed between runs, so the second Start begins at 3 March under the
        ' chosen visibility hours.
        Exec("UPDATE tblBranch SET VisibilityHours = @p0, LastProcessedTimeStamp = '2026-03-03'", visibilityHours)
        ' Beyond the visibility hours the out-punch opens a record of its own; without them the run stops.
        Assert.Equal(ok, New cls24HoursSimpleProcess(Account).Start(CULng(emp), #3/3/2026#, br))
        Assert.Equal(pair, Pairs(emp))
    End Sub
    ''' <summary>Nights 9-10 and 10-11 Nov (shift 21:00-07:00) stored by a first run keep their pairs and minutes through
    ''' the next day's run and a reprocess of either day (of 10 Nov after its in-punch is corrected to 21:25).</summary>
    <Theory>
    <InlineData("Start", "10 21:10", 570)>
    <InlineData("StartMultiDevice", "10 21:10", 570)>
    <InlineData("ReStart10", "10 21:25", 555)>
    <InlineData("ReStartMultiDevice10", "10 21:25", 555)>
    <InlineData("ReStart11", "10 21:10", 570)>
    Public Sub NextDayRun_KeepsBothNightPairs(ByVal job As String, ByVal secondIn As String, ByVal secondMinutes As Double)
        Dim br As Integer
        ' The last processed day is moved to 9 Nov, the start of both nights.
        Dim emp As Integer = NightShift(br, "2026-11-09")
        ' The download stamp of 12 Nov lets every run here reach 11 Nov.
        Exec("UPDATE tblBranch SET LastDownloadTimeStamp = '2026-11-12 12:00'")
        Exec("UPDATE tblShift SET InTime = '1900-01-01 21:00', OutTime = '1900-01-01 07:00'")
        ' The allocation runs to 31 Dec, past every date used in this test.
        Exec("UPDATE tblShiftAllocation SET StartDate = '2026-11-09', EndDate = '2026-12-31'")
        SeedPunches(emp, br, "2026-11-09 21:02", "2026-11-10 06:58", "2026-11-10 21:10", "2026-11-11 06:40")
        Dim f As New FENROTO(Account)
        ' The first run through FENROTO processes 9 and 10 Nov, writing 596 and 570 minutes.
        Assert.True(f.Start(CULng(emp), #11/10/2026#, br), f.ErrorLog)
        ' The processed stamp is moved to the evening of 10 Nov before the second job runs.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = '2026-11-10 23:00'")
        ' For the two reprocesses of 10 Nov, its in-punch is corrected to 21:25: 155+400 = 555
        ' minutes.
        If job.EndsWith("10") Then Exec("UPDATE tblAttendanceLog SET TimeStamp = '2026-11-10 21:25' WHERE TimeStamp = '2026-11-10 21:10'")
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean
        Select Case job
            Case "Start" : ok = f.Start(CULng(emp), #11/11/2026#, br)
            Case "StartMultiDevice" : ok = p.StartMultiDevice(CULng(emp), #11/11/2026#, br)
            Case "ReStart10" : ok = f.ReStart(CULng(emp), #11/10/2026#, #11/10/2026#, br)
            Case "ReStartMultiDevice10" : ok = p.ReStartMultiDevice(CULng(emp), #11/10/2026#, #11/10/2026#, br)
            Case "ReStart11" : ok = f.ReStart(CULng(emp), #11/11/2026#, #11/11/2026#, br)
        End Select
        ' Both error logs are joined, since the job may have run on either object.
        Assert.True(ok, f.ErrorLog & p.ErrorLog)
        Assert.Equal("11-09 09 21:02-10 06:58; 11-10 " & secondIn & "-11 06:40", Pairs(emp))
        Assert.Equal(596.0, Minutes(emp, "2026-11-09"))
        Assert.Equal(secondMinutes, Minutes(emp, "2026-11-10"))
    End Sub

    ''' <summary>ReStart of 3 March leaves a 2 March record lying within 3 March and stale (3) records as they are, and
    ''' reprocesses 3 March though a stale manual record is dated that day.</summary>
    <Fact>
    Public Sub ReStart_LeavesCurrentDayAndStaleRecordsAlone()
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        ' Four records are seeded into an empty table, so they get ids 1-4: a 2 March record lying
        ' within 3 March (status 0), two stale ones, and a stale manual record dated 3 March.
        Exec("INSERT INTO tblTimeRecord (Employee_id, Date, InTime, OutTime, ChangeStatus_Id, Branch_ID, IsManual) VALUES
              (@p0, '2026-03-02', '2026-03-03 01:00', '2026-03-03 14:00', 0, @p1, 0), (@p0, '2026-03-02', '2026-03-02 20:00', '2026-03-03 20:00', 3, @p1, 0),
              (@p0, '2026-03-02', '2026-03-03 02:00', '2026-03-03 03:00', 3, @p1, 0), (@p0, '2026-03-03', '2026-03-03 09:00', '2026-03-03 10:00', 3, @p1, 1)", emp, br)
        SeedPunches(emp, br, "2026-03-03 22:05", "2026-03-04 05:55")
        ' A 2 March register row stands for the day before, already processed.
        Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, '2026-03-02', 1, @p1)", emp, br)
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.ReStart(CULng(emp), #3/3/2026#, #3/3/2026#, br), p.ErrorLog)
        Dim recs As DataTable = Rows("SELECT OutTime, ChangeStatus_Id FROM tblTimeRecord WHERE id <= 4 ORDER BY id")
        ' The four seeded out times and statuses must be unchanged after the ReStart.
        Assert.Equal("14:00/0 20:00/3 03:00/3 10:00/3", String.Join(" ", recs.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)).ToString("HH:mm") & "/" & r(1).ToString())))
        ' Contains is used because the seeded status-0 record shows in Pairs too.
        Assert.Contains("03-03 03 22:05-04 05:55", Pairs(emp))
    End Sub
    ''' <summary>
    ''' Tuesday 3 March falls in the Monday-Sunday week ending 8 March, and one worked day at 10%
    ''' adds 0.1 to it.
    ''' </summary>
    <Theory>
    <InlineData("Start")>
    <InlineData("AddStart")>
    Public Sub WorkedTuesday_AddsLeaveDayValueToMondayToSundayWeek(ByVal job As String)
        Dim br As Integer
        ' Starting from 3 March, with the allocation moved there too, keeps 2 March out of the
        ' run.
        Dim emp As Integer = NightShift(br, "2026-03-03")
        Exec("UPDATE tblShiftAllocation SET StartDate = '2026-03-03'")
        SeedDayCalc(emp)
        SeedPunches(emp, br, "2026-03-03 22:05", "2026-03-04 05:55")
        Dim p As New cls24HoursSimpleProcess(Account)
        Dim ok As Boolean = If(job = "Start", p.Start(CULng(emp), #3/3/2026#, br), p.AddStart(emp, #3/3/2026#, #3/3/2026#, br))
        Assert.True(ok, p.ErrorLog)
        Assert.Equal("03-03 03 22:05-04 05:55", Pairs(emp))
        Dim w As DataRow = Rows("SELECT WeekEnd, WeekValue FROM tblWeekWiseDayCalc WHERE Emp_Id = @p0", emp).Rows(0)
        Assert.Equal(#3/8/2026#, CDate(w("WeekEnd")))
        Assert.Equal(0.1, CDbl(w("WeekValue")))
    End Sub

    ''' <summary>A range starting days after its end runs no day, instead of walking on for ever.</summary>
    <Theory>
    <InlineData("ReStart")>
    <InlineData("ReStartMultiDevice")>
    Public Sub ReStart_OfAReversedRangeReturns(ByVal job As String)
        ' A reversed range, 10 March to 3 March, must return and write nothing.
        Dim br As Integer
        Dim emp As Integer = Standard(br)
        Dim p As New cls24HoursSimpleProcess(Account)
        ' The job runs on a pool thread, so a run that never ends fails the wait instead of
        ' hanging the test.
        Dim run As Task(Of Boolean) = Task.Run(Function() If(job = "ReStart", p.ReStart(CULng(emp), #3/10/2026#, #3/3/2026#, br), p.ReStartMultiDevice(CULng(emp), #3/10/2026#, #3/3/2026#, br)))
        ' Wait gives False when 20 seconds pass first.
        Assert.True(run.Wait(TimeSpan.FromSeconds(20)), job & " did not return")
        Assert.Equal("", Pairs(emp))
    End Sub

    ''' <summary>A night with an in punch and no out is stored unapproved, with the defaulter mark.</summary>
    <Fact>
    Public Sub Start_StoresAnUnpairedInUnapproved()
        ' A lone in-punch is stored with Approved 0 and Defaulter 9.
        Dim br As Integer
        Dim emp As Integer = NightShift(br)
        SeedPunches(emp, br, "2026-03-02 22:05")
        Dim p As New cls24HoursSimpleProcess(Account)
        Assert.True(p.Start(CULng(emp), #3/3/2026#, br), p.ErrorLog)
        Dim r As DataRow = Rows("SELECT InTime, Defaulter, Approved FROM tblTimeRecord WHERE Employee_id = @p0", emp).Rows(0)
        ' Only the time of day is compared, together with the two flags, in one string.
        Assert.Equal("22:05 9 0", CDate(r(0)).ToString("HH:mm") & " " & r(1).ToString() & " " & r(2).ToString())
    End Sub
End Class
