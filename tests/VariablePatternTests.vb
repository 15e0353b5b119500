''' <summary>
''' clsVariablePattern's jobs (branches whose visibility status is not 1), directly and through
''' FENROTO, on seeded rows; each reads back the time records, register and hours the job wrote.
''' </summary>
Public Class VariablePatternTests
    Inherits DbTest

    ''' <summary>
    ''' 232 is the account used for most jobs. Some tests use 100 (Start from branch creation) and
    ''' 249 (process mark) because the outcome depends on the account.
    ''' </summary>
    Private Const Acc As Integer = 232
    ''' <summary>
    ''' Seed sets these. xUnit builds a new instance for each test, so nothing carries over between
    ''' tests; ShiftId stays 0 when no shift is allocated.
    ''' </summary>
    Private BranchId, EmpId, ShiftId As Integer

    Private Shared Function D(ByVal s As String) As Date
        ' Dates are parsed with the invariant culture, so the ja-JP culture set in one test cannot
        ' change them.
        Return Date.ParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Branch (visibility 0, downloaded to 10 Dec), employee, 09:00-17:00 shift; deduction mode on, punches within 3 minutes ignored.</summary>
    Private Sub Seed(Optional ByVal allocateShift As Boolean = True)
        SeedSettings()
        ' Deduction_Status on fills the deducted minutes that Hours reads. IgnoreCount 3 drops a
        ' punch within 3 minutes of the one before, as 09:02 after 09:00 in MissingOutPunch shows.
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1, IgnoreCount = 3")
        ' Visibility 0 puts the branch on the variable pattern. Start for account 100 runs from
        ' the 1 Dec date given here.
        BranchId = SeedBranch(0, "2026-12-01")
        ' The download stamp of 10 Dec lies beyond every processed date in this file.
        Exec("UPDATE tblBranch SET LastDownloadTimeStamp = '2026-12-10 00:00' WHERE Id = @p0", BranchId)
        EmpId = SeedEmployee(BranchId)
        ' The 09:00-17:00 allocation covers November and December.
        If allocateShift Then ShiftId = SeedShift(BranchId, EmpId, "09:00", "17:00", "2026-11-01", "2026-12-31")
    End Sub

    Private Function SeedBranch2() As Integer
        ' The second branch gets the same dates, so any job can be run at either branch.
        Dim br As Integer = SeedBranch(0, "2026-12-01")
        Exec("UPDATE tblBranch SET LastDownloadTimeStamp = '2026-12-10 00:00' WHERE Id = @p0", br)
        Return br
    End Function

    ''' <summary>An approver (designation 2) for the employee (designation 1).</summary>
    Private Sub SeedApprover()
        Exec("UPDATE tblEmployee SET Designation_Id = 1 WHERE Id = @p0", EmpId)
        ' The approver's email is what the late-clock-in test expects as the mail recipient.
        Exec("INSERT INTO tblEmployee (Emp_Code, FirstName, LastName, Branch_Id, DOJ, Email, Designation_Id) VALUES ('M1', 'Max', 'Boss', @p0, '2026-01-01', 'max@example.test', 2)", BranchId)
        Exec("INSERT INTO tblNotiApprovalRule (Designation_Id, AppDesignation_Id) VALUES (1, 2)")
    End Sub

    ''' <summary>A leave earning 10% of each worked day, so worked days write a day value.</summary>
    Private Sub SeedDayCalc()
        ' At 10%, a worked day adds 0.1, the week value checked in
        ' WorkedDay_AddsLeaveDayValueToItsWeek.
        Dim lt As Long = Exec("INSERT INTO tblLeaveType (Name) VALUES ('Annual')")
        Exec("INSERT INTO tblEmployeeLeave (Emp_Id, Leave_Id, Allocated_Days) VALUES (@p0, @p1, 20)", EmpId, lt)
        Exec("INSERT INTO tblLeaveCalculation (Leave_Id, Calc_Percentage, EffectiveFrom) VALUES (@p0, 10, '2026-01-01')", lt)
    End Sub

    Private Sub SeedLeave(ByVal day As String)
        Dim lt As Long = Exec("INSERT INTO tblLeaveType (Name) VALUES ('Sick')")
        ' Each call adds its own leave type and a one-day application, FromDate and ToDate both
        ' @p2.
        Exec("INSERT INTO tblLeaveApplication (Employee_id, Leave_id, FromDate, ToDate) VALUES (@p0, @p1, @p2, @p2)", EmpId, lt, day)
    End Sub

    ''' <summary>Current time records: "in-out@branch" (ChangeStatus_Id 3 marks a stale one).</summary>
    Private Function Records(ByVal day As String) As String()
        ' The out time is text "yyyy-MM-dd HH:mm", and Substring(11) keeps its time. An out dated
        ' 1900 marks an open record, giving e.g. "13:00-00:00(none)@" plus the branch. Only status
        ' 3 is excluded, so status 11 rows still show.
        Return Rows("SELECT DATE_FORMAT(InTime, '%H:%i') AS i, DATE_FORMAT(OutTime, '%Y-%m-%d %H:%i') AS o, Branch_ID FROM tblTimeRecord WHERE Employee_id = @p0 AND Date = @p1 AND ChangeStatus_Id <> 3 ORDER BY InTime", EmpId, day) _
            .Rows.Cast(Of DataRow).Select(Function(r) CStr(r("i") & "-" & r("o").ToString().Substring(11) & If(r("o").ToString().StartsWith("1900"), "(none)", "") & "@" & r("Branch_ID"))).ToArray()
    End Function

    Private Function Status(ByVal day As String) As Integer
        ' Reads the single register row of the day; the day before a transfer is expected to read
        ' 0.
        Return CInt(Scalar("SELECT AttStatus FROM tblAttendanceRegister WHERE Employee_ID = @p0 AND Attendance_Date = @p1", EmpId, day))
    End Function

    ''' <summary>Actual and deducted minutes of the day's shift total hours.</summary>
    Private Function Hours(ByVal day As String) As String
        ' Gives e.g. "490/490", actual then deducted minutes.
        Return CStr(Scalar("SELECT CONCAT(h.ActualHours, '/', h.DeductedHour) FROM tblShAttTotalHours h JOIN tblAttendanceRegister a ON a.id = h.AttReg_Id WHERE a.Employee_ID = @p0 AND a.Attendance_Date = @p1", EmpId, day))
    End Function

    Private Shared Function Errors() As String
        ' All logged messages joined; an empty result means no job wrote to the error log.
        Return String.Join(vbLf, Rows("SELECT Message FROM tblErrorLog").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Function

    ' ------------------------------------------------------------------ one test a job

    <Fact>
    Public Sub Start_OtherAccount_ProcessesFromBranchCreationToProcDate()
        ' Account 100 processes from the branch's 1 Dec date to procDate 2 Dec, so both days get a
        ' record and status 1.
        Seed()
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00", "2026-12-02 09:10", "2026-12-02 16:00")
        Dim vp As New clsVariablePattern(100)
        Assert.True(vp.Start(CULng(EmpId), D("2026-12-02"), BranchId), vp.ErrorLog & Errors())
        Assert.Equal({"09:00-17:00@" & BranchId}, Records("2026-12-01"))
        Assert.Equal({"09:10-16:00@" & BranchId}, Records("2026-12-02"))
        Assert.Equal(1, Status("2026-12-01"))
        Assert.Equal(1, Status("2026-12-02"))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub Start_AfterLastProcessDate_ReprocessesThatDayAndGoesOn()
        ' With the last process date on 1 Dec, Start redoes 1 Dec and goes on to 2 Dec.
        Seed()
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = '2026-12-01 00:00' WHERE Id = @p0", BranchId)
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00", "2026-12-02 09:00")
        Dim vp As New clsVariablePattern(100)
        Assert.True(vp.Start(CULng(EmpId), D("2026-12-02"), BranchId), vp.ErrorLog & Errors())
        Assert.Equal({"09:00-17:00@" & BranchId}, Records("2026-12-01"))
        ' The lone 09:00 punch of 2 Dec stays an open record.
        Assert.Equal({"09:00-00:00(none)@" & BranchId}, Records("2026-12-02"))
        Assert.Equal("", Errors())
    End Sub

    ''' <summary>A branch with an early and a late variable shift: a day worked on either is found.</summary>
    <Fact>
    Public Sub Start_TwoVariableShifts_FindsPunchesOfTheEarlierShiftToo()
        Seed(allocateShift:=False)
        ' CreatedTS of 8 Dec makes the run start on 8 Dec.
        Exec("UPDATE tblBranch SET CreatedTS = '2026-12-08'")
        SeedShift(BranchId, EmpId, "07:00", "15:00", "2026-11-01", "2026-12-31")
        SeedShift(BranchId, EmpId, "15:00", "23:00", "2026-11-01", "2026-12-31")
        ' 8 Dec is worked on the 07:00-15:00 shift and 9 Dec on the 15:00-23:00 shift; both must
        ' be found.
        SeedPunches(EmpId, BranchId, "2026-12-08 07:05", "2026-12-08 14:55", "2026-12-09 15:10", "2026-12-09 22:50")
        Assert.True(New FENROTO(100).Start(CULng(EmpId), D("2026-12-09"), BranchId), Errors())
        Assert.Equal({"07:05-14:55@" & BranchId}, Records("2026-12-08"))
        Assert.Equal({"15:10-22:50@" & BranchId}, Records("2026-12-09"))
        Assert.Equal(1, Status("2026-12-08"))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub ReStart_RebuildsDay_ShiftRecordAndTotalHours()
        Seed()
        ' 08:55 to 17:05 is 490 minutes; no deduction applies, so actual and deducted are equal.
        SeedPunches(EmpId, BranchId, "2026-12-01 08:55", "2026-12-01 17:05")
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(vp.ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), vp.ErrorLog & Errors())
        Assert.Equal({"08:55-17:05@" & BranchId}, Records("2026-12-01"))
        Assert.Equal(1, Status("2026-12-01"))
        Assert.Equal("490/490", Hours("2026-12-01"))
        ' The week ending Sunday 6 Dec holds only Tuesday 1 Dec, so its total is also 490.
        Assert.Equal(490.0, CDbl(Scalar("SELECT TotalHour FROM tblEmpWeekTotal WHERE Emp_Id = @p0 AND WeekEnd = '2026-12-06'", EmpId)))
        ' Run again: the earlier record is marked stale (3) and the pair kept once.
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId))
        ' After the rerun, only one current record remains.
        Assert.Equal({"08:55-17:05@" & BranchId}, Records("2026-12-01"))
        Assert.Equal("490/490", Hours("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub LeaveStart_TurnsAbsentDayIntoLeave_KeepsWorkedDay()
        Seed()
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00")
        ' ReStart over 1-2 Dec stores the unpunched 2 Dec as 2, which LeaveStart then rewrites.
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-02"), BranchId))
        Assert.Equal(2, Status("2026-12-02"))
        SeedLeave("2026-12-02")
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(vp.LeaveStart(CULng(EmpId), D("2026-12-01"), D("2026-12-02"), BranchId), vp.ErrorLog & Errors())
        Assert.Equal(5, Status("2026-12-02"))
        Assert.Equal(1, Status("2026-12-01"))
        Assert.Equal({"09:00-17:00@" & BranchId}, Records("2026-12-01"))
        ' The kept 1 Dec record is marked with change status 11.
        Assert.Equal(11, CInt(Scalar("SELECT ChangeStatus_Id FROM tblTimeRecord WHERE Employee_id = @p0 AND Date = '2026-12-01'", EmpId)))
        ' 09:00 to 17:00 is 480 minutes.
        Assert.Equal("480/480", Hours("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    ''' <summary>From the day before the transfer or from the transfer day itself: the transfer day is processed at the new branch, its punches paired in the shift window widened by the slots (60/60), the day before is not.</summary>
    <Theory>
    <InlineData("2026-12-01")>
    <InlineData("2026-12-02")>
    Public Sub TransferStart_ProcessesPunchesAtTheNewBranchFromTransferDate(ByVal fromDate As String)
        Seed()
        Dim br2 As Integer = SeedBranch2()
        Exec("UPDATE tblEmployee SET Branch_Id = @p0", br2)
        Exec("INSERT INTO tblEmpTransfer (EmpId, Transfer_Date, Old_BranchId, New_BranchId) VALUES (@p0, '2026-12-02', @p1, @p2)", EmpId, BranchId, br2)
        ' The 07:00-08:00 punches at the old branch on transfer day must be ignored.
        SeedPunches(EmpId, BranchId, "2026-12-02 07:00", "2026-12-02 08:00")
        ' 08:40 and 17:20 fall inside 09:00-17:00 widened by 60 minutes each side (08:00-18:00),
        ' so they pair at br2.
        SeedPunches(EmpId, br2, "2026-12-02 08:40", "2026-12-02 17:20")
        Dim f As New FENROTO(Acc)
        Assert.True(f.TransferStart(CULng(EmpId), D(fromDate), D("2026-12-02"), br2), f.ErrorLog & Errors())
        ' 1 Dec is not processed, even when the range starts there.
        Assert.Equal(0, Status("2026-12-01"))
        Assert.Equal({"08:40-17:20@" & br2}, Records("2026-12-02"))
        Assert.Equal(1, Status("2026-12-02"))
        ' The transfer day's register row is stored under the new branch.
        Assert.Equal(br2, CInt(Scalar("SELECT Branch_Id FROM tblAttendanceRegister WHERE Attendance_Date = '2026-12-02'")))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub AuxBranchStart_StoresAuxPunchesByDeviceUser()
        Seed()
        Dim br2 As Integer = SeedBranch2()
        Exec("INSERT INTO tblEmpMultiBranch (Emp_Id, Branch_Id, DUID, FromDate, ToDate) VALUES (@p0, @p1, 77, '2026-11-01', '2100-01-01')", EmpId, br2)
        ' Only DUID 77 counts: 09:00 and 13:00 pair, while the 14:00 punch under DUID 5 is left
        ' out although Emp_Id matches.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, TimeStamp) VALUES (@p0, 77, @p1, '2026-12-01 09:00'), (@p0, 77, @p1, '2026-12-01 13:00'), (@p0, 5, @p1, '2026-12-01 14:00')", EmpId, br2)
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(vp.AuxBranchStart(CULng(EmpId), D("2026-12-01"), 77, br2), vp.ErrorLog & Errors())
        Assert.Equal({"09:00-13:00@" & br2}, Records("2026-12-01"))
        Dim reg As DataRow = Rows("SELECT AttStatus, IsAux FROM tblAttendanceRegister WHERE Employee_ID = @p0", EmpId).Rows(0)
        ' The register row is present (1) and marked IsAux 1.
        Assert.Equal({1, 1}, {CInt(reg("AttStatus")), CInt(reg("IsAux"))})
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub AddStart_AddsDayWithShiftHours()
        Seed()
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 12:00", "2026-12-01 13:00", "2026-12-01 17:00")
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(vp.AddStart(EmpId, D("2026-12-01"), D("2026-12-01"), BranchId), vp.ErrorLog & Errors())
        Assert.Equal({"09:00-12:00@" & BranchId, "13:00-17:00@" & BranchId}, Records("2026-12-01"))
        Assert.Equal(1, Status("2026-12-01"))
        ' The actual 480 matches the 09:00-17:00 span. The deducted 420 is the two pairs, 180+240,
        ' without the hour between them.
        Assert.Equal("480/420", Hours("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    ''' <summary>A second shift allocated beside the day shift: each shift's save keeps the other's pairs.</summary>
    <Fact>
    Public Sub AddStart_TwoShiftsOnADay_KeepsThePairsOfBoth()
        Seed()
        ' Slots of 5 minutes keep the 08:00-16:00 and 17:00-21:00 windows from overlapping, so
        ' 16:02 and 17:01 fall to different shifts.
        Exec("UPDATE tblSystemParams SET InSlot = 5, OutSlot = 5")
        Exec("UPDATE tblShift SET InTime = '1900-01-01 08:00', OutTime = '1900-01-01 16:00'")
        ' The second shift is allocated for 11 Dec only.
        SeedShift(BranchId, EmpId, "17:00", "21:00", "2026-12-11", "2026-12-11")
        SeedPunches(EmpId, BranchId, "2026-12-11 07:58", "2026-12-11 16:02", "2026-12-11 17:01", "2026-12-11 20:59")
        Assert.True(New FENROTO(Acc).AddStart(EmpId, D("2026-12-11"), D("2026-12-11"), BranchId), Errors())
        Assert.Equal({"07:58-16:02@" & BranchId, "17:01-20:59@" & BranchId}, Records("2026-12-11"))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub ShiftChangeReStart_UsesTheNewlyAllocatedShift()
        Seed()
        SeedPunches(EmpId, BranchId, "2026-12-01 13:00", "2026-12-01 21:00")
        ' The day shift's allocation ends 30 Nov, so only the 13:00-21:00 shift covers 1 Dec.
        Exec("UPDATE tblShiftAllocation SET EndDate = '2026-11-30'")
        Dim late As Integer = SeedShift(BranchId, EmpId, "13:00", "21:00", "2026-12-01", "2026-12-31")
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(vp.ShiftChangeReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), vp.ErrorLog & Errors())
        Assert.Equal({"13:00-21:00@" & BranchId}, Records("2026-12-01"))
        ' The shift time record must point to the new shift's id.
        Assert.Equal(late, CInt(Scalar("SELECT ShiftId FROM tblShiftTimeRecord WHERE Employee_id = @p0", EmpId)))
        Assert.Equal("480/480", Hours("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub GetEmpAuxBranchDetails_AuxBranchIsRebuiltByReStart()
        Seed()
        Dim br2 As Integer = SeedBranch2()
        ' The multi-branch row uses the employee id as DUID, matching the DUID SeedPunches gives
        ' its punches.
        Exec("INSERT INTO tblEmpMultiBranch (Emp_Id, Branch_Id, DUID, FromDate, ToDate) VALUES (@p0, @p1, @p0, '2026-11-01', '2100-01-01')", EmpId, br2)
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 12:00")
        SeedPunches(EmpId, br2, "2026-12-01 13:00", "2026-12-01 17:00")
        Dim vp As New clsVariablePattern(Acc)
        ' Loads the aux allocation into the object that then runs ReStart.
        Assert.True(vp.GetEmpAuxBranchDetails(EmpId))
        Assert.False(vp.ErrorFlag)
        Assert.True(vp.ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), vp.ErrorLog & Errors())
        ' ReStart on the home branch returns the morning pair at BranchId and the afternoon pair
        ' at br2.
        Assert.Equal({"09:00-12:00@" & BranchId, "13:00-17:00@" & br2}, Records("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    <Fact>
    Public Sub GetNotify_StoresNotificationAndAction_OnceOnly()
        Seed()
        Dim ar As Long = Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, '2026-12-01', 1, @p1)", EmpId, BranchId)
        Dim vp As New clsVariablePattern(Acc)
        ' Flag 1 gives the "clocked in late" text. 99 is stored as the notification's EmpId and
        ' the action's RequestFor, and EmpId as REmpId.
        Assert.True(vp.getNotify(CInt(ar), 99, "Ann Lee", "E1", "Head Office", "B1", D("2026-12-01"), "ALEFlagReq", EmpId, 1, BranchId), vp.ErrorLog)
        Assert.True(vp.getNotify(CInt(ar), 99, "Ann Lee", "E1", "Head Office", "B1", D("2026-12-01"), "ALEFlagReq", EmpId, 1, BranchId), vp.ErrorLog)
        Dim n As DataRow = Rows("SELECT * FROM tblNotification").Rows(0)
        ' The second identical call adds no row.
        Assert.Equal(1, Rows("SELECT * FROM tblNotification").Rows.Count)
        Assert.Equal("Ann Lee(E1) From Head Office(B1) has clocked in late 01-12-2026", CStr(n("Message")))
        Assert.Equal("Attendance/LateEarlyFlagRequest.aspx&EmpId=" & EmpId & "&Bid=" & BranchId & "&AttDate=01-12-2026", CStr(n("URL")))
        Assert.Equal({EmpId, 99, CInt(ar)}, {CInt(n("REmpId")), CInt(n("EmpId")), CInt(n("RefId"))})
        Dim a As DataRow = Rows("SELECT * FROM tblLateEarlyAction").Rows(0)
        ' The action row points to the register row and the notification's Id.
        Assert.Equal({CInt(ar), CInt(n("Id")), 1, 99}, {CInt(a("AttRegId")), CInt(a("Noti_Id")), CInt(a("AttFlag")), CInt(a("RequestFor"))})
    End Sub

    <Fact>
    Public Sub GetNotify_UnknownUrlType_Fails()
        Seed()
        Dim vp As New clsVariablePattern(Acc)
        ' An unknown URL type makes getNotify fail before anything is written.
        Assert.False(vp.getNotify(1, 99, "Ann Lee", "E1", "Head Office", "B1", D("2026-12-01"), "NoSuchType", EmpId, 1, BranchId))
        Assert.True(vp.ErrorFlag)
        Assert.StartsWith("getNotify :", vp.ErrorLog)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblNotification")))
    End Sub

    <Fact>
    Public Sub LateClockIn_232_NotifiesApproverAndMails()
        Seed()
        SeedApprover()
        ' 09:30 is late for the 09:00 shift; 09:30 to 17:00 is 450 minutes.
        SeedPunches(EmpId, BranchId, "2026-12-01 09:30", "2026-12-01 17:00")
        Dim mail As String
        ' MailSink captures the mail sent while the job runs; the message is read before the sink
        ' is disposed.
        Using sink As New MailSink
            Assert.True(New FENROTO(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), Errors())
            mail = sink.Message()
        End Using
        ' Late_Early_Status 1 marks the late arrival.
        Assert.Equal(1, CInt(Scalar("SELECT Late_Early_Status FROM tblAttendanceRegister WHERE Employee_ID = @p0", EmpId)))
        Assert.Contains("has clocked in late", CStr(Scalar("SELECT Message FROM tblNotification")))
        Assert.Contains("To: max@example.test", mail)
        Assert.Contains("Subject: Clocked in Late", mail)
        Assert.Equal("450/450", Hours("2026-12-01"))
    End Sub

    ' ------------------------------------------------------------------ through FENROTO

    <Theory>
    <InlineData("Start")>
    <InlineData("ReStart")>
    <InlineData("LeaveStart")>
    <InlineData("TransferStart")>
    <InlineData("AddStart")>
    <InlineData("ShiftChangeReStart")>
    Public Sub Fenroto_232_DispatchesToVariablePattern(ByVal job As String)
        Seed()
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim f As New FENROTO(Acc)
        Dim e As ULong = CULng(EmpId), d1 As Date = D("2026-12-01")
        ' LeaveStart rewrites days already processed, so ReStart runs first.
        If job = "LeaveStart" Then Assert.True(f.ReStart(e, d1, d1, BranchId))
        Dim ok As Boolean
        Select Case job
            Case "Start" : ok = f.Start(e, d1, BranchId)
            Case "ReStart" : ok = f.ReStart(e, d1, d1, BranchId)
            Case "LeaveStart" : ok = f.LeaveStart(e, d1, d1, BranchId)
            Case "TransferStart" : ok = f.TransferStart(e, d1, d1, BranchId)
            Case "AddStart" : ok = f.AddStart(EmpId, d1, d1, BranchId)
            Case "ShiftChangeReStart" : ok = f.ShiftChangeReStart(e, d1, d1, BranchId)
        End Select
        Assert.True(ok, f.ErrorLog & Errors())
        Assert.Equal({"09:00-17:00@" & BranchId}, Records("2026-12-01"))
        Assert.Equal(1, Status("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    ' ------------------------------------------------------------------ rules the jobs rest on

    <Fact>
    Public Sub MissingOutPunch_StoresOpenRecordAsDefaulter()
        Seed()
        ' 09:02 lies within 3 minutes of 09:00 and is dropped. 12:00 closes the first pair and
        ' 13:00 stays open.
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 09:02", "2026-12-01 12:00", "2026-12-01 13:00")
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), Errors())
        Assert.Equal({"09:00-12:00@" & BranchId, "13:00-00:00(none)@" & BranchId}, Records("2026-12-01"))
        ' Only the open record carries Defaulter 9.
        Assert.Equal({0, 9}, Rows("SELECT Defaulter FROM tblTimeRecord ORDER BY InTime").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.Equal(1, Status("2026-12-01"))
    End Sub

    <Theory>
    <InlineData("", 2)>
    <InlineData("holiday", 4)>
    <InlineData("leave", 5)>
    <InlineData("weekoff", 3)>
    Public Sub DayWithoutPunches_StatusByLeaveHolidayOrAbsent(ByVal kind As String, ByVal expected As Integer)
        Seed()
        If kind = "holiday" Then Exec("INSERT INTO tblHoliday (HolidayDate, Name) VALUES ('2026-12-01', 'Feast')")
        If kind = "leave" Then SeedLeave("2026-12-01")
        ' WeekHoliday '3' makes Tuesday 1 Dec the weekly off.
        If kind = "weekoff" Then Exec("UPDATE tblBranch SET WeekHoliday = '3'")
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), Errors())
        Assert.Equal(expected, Status("2026-12-01"))
        Assert.Empty(Records("2026-12-01"))
        Assert.Equal("", Errors())
    End Sub

    ''' <summary>Working days without punches stay Absent (2) through Start (1 Dec redone from the last process date, 2 Dec new) and a later ReStart or LeaveStart, which add no leave day value for them.</summary>
    <Theory>
    <InlineData("ReStart")>
    <InlineData("LeaveStart")>
    Public Sub DaysWithoutPunches_StartThenRerun_StayAbsentWithoutDayValue(ByVal job As String)
        Seed()
        ' Start under account 100 redoes 1 Dec from the last process date and adds 2 Dec.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = '2026-12-01 00:00' WHERE Id = @p0", BranchId)
        SeedDayCalc()
        Assert.True(New clsVariablePattern(100).Start(CULng(EmpId), D("2026-12-02"), BranchId), Errors())
        ' Both unpunched working days are absent after Start.
        Assert.Equal({2, 2}, {Status("2026-12-01"), Status("2026-12-02")})
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(If(job = "ReStart", vp.ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-02"), BranchId), vp.LeaveStart(CULng(EmpId), D("2026-12-01"), D("2026-12-02"), BranchId)), Errors())
        Assert.Equal({2, 2}, {Status("2026-12-01"), Status("2026-12-02")})
        ' No positive day value is written, although SeedDayCalc would give a worked day 0.1.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblDateWiseDayCalc WHERE DayValue > 0")))
    End Sub

    <Theory>
    <InlineData(0, 1)>
    <InlineData(1, 6)>
    Public Sub PunchesOnHoliday_PresentOrPresentOnHolidayByShowFlag(ByVal showFlag As Integer, ByVal expected As Integer)
        Seed()
        ' HolidayShowFlag 0 stores the punched holiday as 1 and 1 stores it as 6; the pair is kept
        ' either way.
        Exec("UPDATE tblAccountSettings SET HolidayShowFlag = @p0", showFlag)
        Exec("INSERT INTO tblHoliday (HolidayDate, Name) VALUES ('2026-12-01', 'Feast')")
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00")
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), Errors())
        Assert.Equal(expected, Status("2026-12-01"))
        Assert.Equal({"09:00-17:00@" & BranchId}, Records("2026-12-01"))
    End Sub

    <Fact>
    Public Sub PunchesWithoutShift_PWOS1_AbsentAndNotifiesApprover()
        Seed(allocateShift:=False)
        SeedApprover()
        ' No shift is allocated; the branch only has a Tuesday day shift, and PWOSFlag is on.
        Exec("UPDATE tblBranch SET PWOSFlag = 1")
        Dim sh As Long = Exec("INSERT INTO tblShift (Name, Branch_Id, InTime, OutTime) VALUES ('Day', @p0, '1900-01-01 09:00', '1900-01-01 17:00')", BranchId)
        Exec("INSERT INTO tblBranchDayShift (Branch_Id, DayName, Shift_Id) VALUES (@p0, 'Tuesday', @p1)", BranchId, sh)
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00")
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), Errors())
        ' The punched day is stored 2 with late/early status 11. The approver is told, and the
        ' action row carries flag 11.
        Assert.Equal(2, Status("2026-12-01"))
        Assert.Equal(11, CInt(Scalar("SELECT Late_Early_Status FROM tblAttendanceRegister")))
        Assert.Contains("has clocked in without Shift 01-12-2026", CStr(Scalar("SELECT Message FROM tblNotification")))
        Assert.Equal(11, CInt(Scalar("SELECT AttFlag FROM tblLateEarlyAction")))
    End Sub

    ''' <summary>Worked days add their leave day value to the week of the account's first day (Monday): Tuesday 1 Dec lies in the week ending Sunday 6 Dec.</summary>
    <Theory>
    <InlineData("Start")>
    <InlineData("ReStart")>
    <InlineData("AddStart")>
    Public Sub WorkedDay_AddsLeaveDayValueToItsWeek(ByVal job As String)
        Seed()
        SeedDayCalc()
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim ok As Boolean
        Select Case job
            Case "Start" : ok = New clsVariablePattern(100).Start(CULng(EmpId), D("2026-12-01"), BranchId)
            Case "ReStart" : ok = New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId)
            Case "AddStart" : ok = New clsVariablePattern(Acc).AddStart(EmpId, D("2026-12-01"), D("2026-12-01"), BranchId)
        End Select
        Assert.True(ok, Errors())
        ' Tuesday 1 Dec lies in the week ending Sunday 6 Dec; one worked day at 10% gives 0.1.
        Dim w As DataRow = Rows("SELECT WeekEnd, WeekValue FROM tblWeekWiseDayCalc WHERE Emp_Id = @p0", EmpId).Rows(0)
        Assert.Equal(D("2026-12-06"), CDate(w("WeekEnd")))
        Assert.Equal(0.1, CDbl(w("WeekValue")))
    End Sub

    <Fact>
    Public Sub Start_NothingDownloadedSinceLastProcess_ReturnsFalseWithoutError()
        Seed()
        ' With nothing downloaded since the last process, Start returns False without raising
        ' ErrorFlag or writing a record.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = LastDownloadTimeStamp")
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim vp As New clsVariablePattern(100)
        Assert.False(vp.Start(CULng(EmpId), D("2026-12-01"), BranchId))
        Assert.False(vp.ErrorFlag)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblTimeRecord")))
    End Sub

    <Fact>
    Public Sub ReStart_FutureDate_FailsAndLogs()
        Seed()
        Dim vp As New clsVariablePattern(Acc)
        ' Two days ahead of today is always in the future.
        Dim future As Date = Date.Today.AddDays(2)
        Assert.False(vp.ReStart(CULng(EmpId), future, future, BranchId))
        Assert.True(vp.ErrorFlag)
        Assert.Contains("Greater then currentdate", vp.ErrorLog)
        ' The failure is also written to tblErrorLog under the job's name.
        Assert.Contains("ReStart", Errors())
    End Sub

    ''' <summary>Account 249 marks the employee while it runs; a run that stops early leaves no mark behind.</summary>
    <Fact>
    Public Sub Start_249_StoppingEarlyLeavesNoProcessMark()
        Seed()
        ' Start returns False at once, since nothing was downloaded since the last process.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = LastDownloadTimeStamp")
        Assert.False(New clsVariablePattern(249).Start(CULng(EmpId), D("2026-12-01"), BranchId))
        ' No row is left in tblProcessEmployee after the early stop.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblProcessEmployee")))
    End Sub

    ''' <summary>Under a culture with other day names, only the branch's weekly off (Tuesday) takes punches as a work-off day; leave on Wednesday still counts.</summary>
    <Fact>
    Public Sub PunchedLeaveDays_UnderAJapaneseCulture_WeeklyOffIsTuesdayOnly()
        Seed()
        ' '3' sets Tuesday as the weekly off; the leave covers Tuesday and Wednesday, both
        ' punched.
        Exec("UPDATE tblBranch SET WeekHoliday = '3'")
        Dim lt As Long = Exec("INSERT INTO tblLeaveType (Name) VALUES ('Sick')")
        Exec("INSERT INTO tblLeaveApplication (Employee_id, Leave_id, FromDate, ToDate) VALUES (@p0, @p1, '2026-12-01', '2026-12-02')", EmpId, lt)
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 17:00", "2026-12-02 09:00", "2026-12-02 17:00")
        ' The culture changes only after all seeding, so only the job runs under ja-JP day names.
        CultureInfo.CurrentCulture = New CultureInfo("ja-JP")
        Assert.True(New clsVariablePattern(Acc).ReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-02"), BranchId), Errors())
        ' Tuesday, the weekly off, counts as present (1) despite the leave; Wednesday stays leave
        ' (5).
        Assert.Equal({1, 5}, {Status("2026-12-01"), Status("2026-12-02")})
    End Sub

    ''' <summary>ShiftChangeReStart leaves out an aux branch whose assignment ended before the day.</summary>
    <Fact>
    Public Sub ShiftChangeReStart_SkipsAnAuxBranchThatEndedBefore()
        Seed()
        Dim br2 As Integer = SeedBranch2()
        ' The aux assignment ended 30 Nov, the day before the day being rerun.
        Exec("INSERT INTO tblEmpMultiBranch (Emp_Id, Branch_Id, DUID, FromDate, ToDate) VALUES (@p0, @p1, @p0, '2026-11-01', '2026-11-30')", EmpId, br2)
        SeedPunches(EmpId, BranchId, "2026-12-01 09:00", "2026-12-01 12:00")
        SeedPunches(EmpId, br2, "2026-12-01 13:00", "2026-12-01 17:00")
        Dim vp As New clsVariablePattern(Acc)
        Assert.True(vp.ShiftChangeReStart(CULng(EmpId), D("2026-12-01"), D("2026-12-01"), BranchId), vp.ErrorLog & Errors())
        ' Only the home branch's pair remains; the 13:00-17:00 punches at br2 are left out.
        Assert.Equal({"09:00-12:00@" & BranchId}, Records("2026-12-01"))
    End Sub
End Class
