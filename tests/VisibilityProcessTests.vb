''' <summary>
''' clsVisiblilityProcess, the pattern FENROTO picks for account 251 on a branch with visibility status 1:
''' its jobs, the day-status mapping, the visibility-hours rules and the start date.
''' </summary>
Public Class VisibilityProcessTests
    Inherits DbTest

    ''' <summary>
    ''' Account id passed to every clsVisiblilityProcess and FENROTO built here, and matched by
    ''' AccountId when the future-day test reads tblErrorLog.
    ''' </summary>
    Private Const Account As Integer = 251
    ''' <summary>
    ''' Filled by Arrange; every test that uses it must call Arrange first, and tests that add a
    ''' second branch keep their own local id beside it.
    ''' </summary>
    Private B As Integer
    Private E As Integer

    ''' <summary>Branch (visibility 1, created 2026-12-01, punches downloaded to 12-03), employee and a 09:00-17:00 shift.</summary>
    Private Sub Arrange(Optional ByVal holidayShow As Integer = 0, Optional ByVal visHours As Integer = 16)
        ' holidayShow reaches the settings seed; only Start_StatusOfTheDay passes 1, and there a
        ' holiday with punches stores status 6 instead of 1.
        SeedSettings(holidayShow)
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1")
        B = SeedBranch(1, "2026-12-01")
        ' The default 16 visibility hours covers the 8-hour night pairs used below. A last
        ' download of 12-03 23:00 lets Start run up to 12-03 on a branch created 12-01.
        Exec("UPDATE tblBranch SET VisibilityHours = @p0, LastDownloadTimeStamp = '2026-12-03 23:00' WHERE Id = @p1", visHours, B)
        E = SeedEmployee(B)
        ' The shift spans November and December, so every processed day in these tests finds a
        ' 09:00-17:00 shift on the first branch.
        SeedShift(B, E, "09:00", "17:00", "2026-11-01", "2026-12-31")
    End Sub

    ''' <summary>
    ''' Parses only the exact yyyy-MM-dd form with the invariant culture, so test dates read the
    ''' same on any machine locale.
    ''' </summary>
    Private Shared Function D(ByVal s As String) As Date
        Return Date.ParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Current time records (not reset by a reprocess) as "date in-out", e.g. "12-01 09:00-17:00".</summary>
    Private Shared Function Pairs(Optional ByVal branchId As Integer = 0) As String
        ' A branchId of 0 makes the branch filter true for every row, so Pairs() lists all
        ' branches. Rows with ChangeStatus_Id 3 or 4 are left out, so a record replaced by a later
        ' run does not show. Ordering by InTime, then id, keeps the string stable across runs.
        Dim dt As DataTable = Rows("SELECT Date, InTime, OutTime FROM tblTimeRecord WHERE ChangeStatus_Id NOT IN (3, 4) AND (@p0 = 0 OR Branch_ID = @p0) ORDER BY InTime, id", branchId)
        ' An out time in year 1900 is rendered as "open", meaning the in punch found no out punch;
        ' for example "12-01 22:00-open".
        Return String.Join(", ", dt.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)).ToString("MM-dd") & " " & CDate(r(1)).ToString("HH:mm") & "-" & If(CDate(r(2)).Year = 1900, "open", CDate(r(2)).ToString("HH:mm"))))
    End Function

    Private Shared Function Status(ByVal day As String) As Integer
        ' Takes the first register row by id for the date, whatever the employee or branch, which
        ' is enough because each test seeds a single employee.
        Return CInt(Scalar("SELECT AttStatus FROM tblAttendanceRegister WHERE Attendance_Date = @p0 ORDER BY id LIMIT 1", day))
    End Function

    Private Shared Function ChangeStatuses() As String
        ' Unlike Pairs, this lists every time record in insertion order, replaced ones included,
        ' so "3,1,1" reads as one record reset and two rebuilt ones.
        Return String.Join(",", Rows("SELECT ChangeStatus_Id FROM tblTimeRecord ORDER BY id").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Function

    ''' <summary>The shift totals of the day in minutes: actual/break/deducted.</summary>
    Private Shared Function Hours() As String
        ' Reads the newest totals row only. Rows(0) throws if the table is empty, so call this
        ' only after a job that ran shift analysis.
        Dim r As DataRow = Rows("SELECT ActualHours, BreakHours, DeductedHour FROM tblShAttTotalHours ORDER BY id DESC LIMIT 1").Rows(0)
        ' For a 09:00-17:00 day with punches 09:00-13:00 and 14:00-17:00 this gives 480 actual, 60
        ' break (13:00-14:00) and 420 deducted, which is 480 - 60.
        Return CDbl(r(0)) & "/" & CDbl(r(1)) & "/" & CDbl(r(2))
    End Function

    Private Sub SeedLeave(ByVal fromDate As String, ByVal toDate As String)
        ' Each call inserts a new leave type, and the id Exec returns is used as the application's
        ' Leave_id.
        Dim lt As Integer = CInt(Exec("INSERT INTO tblLeaveType (Name, IsEarnLeave) VALUES ('Annual', 0)"))
        Exec("INSERT INTO tblLeaveApplication (Employee_id, Leave_id, FromDate, ToDate) VALUES (@p0, @p1, @p2, @p3)", E, lt, fromDate, toDate)
    End Sub

    ''' <summary>A leave allocation whose day value (12.07 %) each present day adds to its week.</summary>
    Private Sub SeedDayCalc()
        Dim lt As Integer = CInt(Exec("INSERT INTO tblLeaveType (Name) VALUES ('Holiday pay')"))
        ' Allocates 28 days of the type to the seeded employee; E must already be set by Arrange.
        Exec("INSERT INTO tblEmployeeLeave (Emp_Id, Leave_Id, Allocated_Days) VALUES (@p0, @p1, 28)", E, lt)
        ' Effective from 2026-01-01, so every December day falls under it. One present day yields
        ' 12.07 / 100 = 0.1207, stored as 0.12; two days give 0.2414, stored as 0.24.
        Exec("INSERT INTO tblLeaveCalculation (Leave_Id, Calc_Percentage, EffectiveFrom) VALUES (@p0, 12.07, '2026-01-01')", lt)
    End Sub

    ''' <summary>The week row the day calculation wrote. 2026-12-01 is a Tuesday and weeks start on Monday, so it ends on Sunday 12-06.</summary>
    Private Shared Function WeekDayValue() As String
        ' Reads the first week row, which assumes all processed days fall in one week.
        Dim r As DataRow = Rows("SELECT WeekEnd, WeekValue FROM tblWeekWiseDayCalc").Rows(0)
        ' The invariant culture keeps the decimal point a dot, so the expected strings such as
        ' "2026-12-06 0.12" hold on any locale.
        Return CDate(r(0)).ToString("yyyy-MM-dd") & " " & CDbl(r(1)).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function Visibility() As clsVisiblilityProcess
        ' Every job gets a new instance, so the ErrorLog and ErrorFlag a test checks come only
        ' from that call.
        Return New clsVisiblilityProcess(Account)
    End Function

    '---------------------------------------------------------------- the jobs

    <Fact>
    Public Sub Start_PairsTheDaysPunchesAndCountsTheLeaveDayInTheMondayWeek()
        Arrange()
        SeedDayCalc()
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim p As clsVisiblilityProcess = Visibility()

        ' ErrorLog is the assertion message, so a failing run shows what the process logged.
        Assert.True(p.Start(CULng(E), D("2026-12-01"), B), p.ErrorLog)

        Assert.Equal("12-01 09:00-17:00", Pairs())
        ' A first Start writes records with ChangeStatus 0; the reprocessing jobs below write 1.
        Assert.Equal("0", ChangeStatuses())
        Assert.Equal(1, Status("2026-12-01"))
        ' The one present Tuesday adds 0.12 to the week ending Sunday 12-06.
        Assert.Equal("2026-12-06 0.12", WeekDayValue())
    End Sub

    <Fact>
    Public Sub ReStart_RebuildsTheDayWithPunchesDownloadedLate()
        Arrange()
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 13:00")
        ' The first run sees only 09:00-13:00; the 14:00-17:00 punches are added afterwards to
        ' stand for a late download.
        Assert.True(Visibility().Start(CULng(E), D("2026-12-01"), B))
        SeedPunches(E, B, "2026-12-01 14:00", "2026-12-01 17:00")
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.ReStart(CULng(E), D("2026-12-01"), D("2026-12-01"), B), p.ErrorLog)

        ' The first run's record is reset (3); the rebuild reads the whole day again (1, 1).
        Assert.Equal("12-01 09:00-13:00, 12-01 14:00-17:00", Pairs())
        Assert.Equal("3,1,1", ChangeStatuses())
        Assert.Equal(1, Status("2026-12-01"))
        ' Shift analysis joins both pairs into the 09:00-17:00 shift with the hour between them as break.
        Assert.Equal("480/60/420", Hours())
    End Sub

    <Theory>
    <InlineData("LeaveStart")>
    <InlineData("ReStart")>
    Public Sub LeaveStart_TurnsADayProcessedAsAbsentIntoLeave(ByVal job As String)
        Arrange()
        ' With no punches and no leave, Start stores 12-01 as Absent (2); this is the state the
        ' leave job must change.
        Assert.True(Visibility().Start(CULng(E), D("2026-12-01"), B))
        Assert.Equal(2, Status("2026-12-01"))
        ' The leave approved for the day, which has no punches.
        SeedLeave("2026-12-01", "2026-12-01")
        Dim p As clsVisiblilityProcess = Visibility()

        ' Both jobs run on the same one-day range, and the Theory checks that each of them turns
        ' the day into leave.
        Assert.True(If(job = "LeaveStart", p.LeaveStart(CULng(E), D("2026-12-01"), D("2026-12-01"), B), p.ReStart(CULng(E), D("2026-12-01"), D("2026-12-01"), B)), p.ErrorLog)

        ' Status 5 marks a leave day, as in Start_StatusOfTheDay, and no time pairs are created
        ' for it.
        Assert.Equal(5, Status("2026-12-01"))
        Assert.Equal("", Pairs())
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblErrorLog")))
    End Sub

    <Fact>
    Public Sub TransferStart_ProcessesTheNewBranchFromTheTransferDay()
        Arrange()
        Dim b2 As Integer = SeedBranch(1, "2026-12-01")
        Exec("UPDATE tblBranch SET VisibilityHours = 16 WHERE Id = @p0", b2)
        ' The new branch's shift begins on the transfer day, 12-02, with different hours
        ' (08:00-12:30) from the old branch's shift.
        SeedShift(b2, E, "08:00", "12:30", "2026-12-02", "2026-12-31")
        Exec("UPDATE tblEmployee SET Branch_Id = @p0 WHERE Id = @p1", b2, E)
        ' The transfer row moves the employee from B to b2 on 12-02; the employee's Branch_Id is
        ' already updated just above.
        Exec("INSERT INTO tblEmpTransfer (EmpId, Transfer_Date, Old_BranchId, New_BranchId) VALUES (@p0, '2026-12-02', @p1, @p2)", E, B, b2)
        SeedPunches(E, b2, "2026-12-02 08:00", "2026-12-02 12:30")
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.TransferStart(CULng(E), D("2026-12-02"), D("2026-12-02"), b2), p.ErrorLog)

        Assert.Equal("12-02 08:00-12:30", Pairs(b2))
        ' The register row for the transfer day must carry the new branch, not B.
        Assert.Equal(b2, CInt(Scalar("SELECT Branch_Id FROM tblAttendanceRegister WHERE Attendance_Date = '2026-12-02'")))
        Assert.Equal(1, Status("2026-12-02"))
    End Sub

    <Fact>
    Public Sub AuxBranchStart_StoresThePunchesMadeAtTheAuxBranchUnderItsDeviceId()
        Arrange()
        Dim aux As Integer = SeedBranch(1, "2026-12-01")
        ' The aux branch's last download is 12-01 23:00, so a run for 12-01 has its punches
        ' available.
        Exec("UPDATE tblBranch SET VisibilityHours = 16, LastDownloadTimeStamp = '2026-12-01 23:00' WHERE Id = @p0", aux)
        SeedShift(aux, E, "10:00", "14:00", "2026-11-01", "2026-12-31")
        ' Emp_Id is NULL: these punches are tied to the employee only through device user id 77,
        ' which AuxBranchStart receives as a parameter.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, TimeStamp, VerifyMode) VALUES (NULL, 77, @p0, '2026-12-01 10:00', 'FP'), (NULL, 77, @p0, '2026-12-01 14:00', 'FP')", aux)
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.AuxBranchStart(CULng(E), D("2026-12-01"), 77, aux), p.ErrorLog)

        Assert.Equal("12-01 10:00-14:00", Pairs(aux))
        Dim reg As DataRow = Rows("SELECT AttStatus, IsAux FROM tblAttendanceRegister").Rows(0)
        Assert.Equal(1, CInt(reg(0)))
        ' IsAux = 1 marks the register row as a day worked at the aux branch.
        Assert.Equal(1, CInt(reg(1)))
        ' The log is expected to be an empty string, not only free of errors.
        Assert.Equal("", p.ErrorLog)
    End Sub

    <Fact>
    Public Sub AddStart_AddsARangeWithShiftAnalysisAndAnEmptyDay()
        Arrange()
        SeedDayCalc()
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim p As clsVisiblilityProcess = Visibility()

        ' AddStart takes the employee id as an Integer, unlike the other jobs, which take CULng.
        Assert.True(p.AddStart(E, D("2026-12-01"), D("2026-12-02"), B), p.ErrorLog)

        Assert.Equal("12-01 09:00-17:00", Pairs())
        Assert.Equal(1, Status("2026-12-01"))
        ' 12-02 has no punches within the range and becomes Absent (2), while 12-01 keeps its
        ' pair.
        Assert.Equal(2, Status("2026-12-02"))
        ' One shift time record exists for the present day, showing that shift analysis ran as
        ' part of AddStart.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblShiftTimeRecord WHERE Date = '2026-12-01'")))
        Assert.Equal("480/0/480", Hours())
        Assert.Equal("2026-12-06 0.12", WeekDayValue())
    End Sub

    <Fact>
    Public Sub StartMultiDevice_RedoesTheDayWhenASecondDeviceAddsThePunchOut()
        Arrange()
        ' Only an in punch is seeded, so the first Start leaves 12-01 as an open pair.
        SeedPunches(E, B, "2026-12-01 09:00")
        Assert.True(Visibility().Start(CULng(E), D("2026-12-01"), B))
        ' The out punch at 16:30 comes from Device_Id 2; Emp_Id and DUID both hold the employee
        ' id.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, Device_Id, TimeStamp, VerifyMode) VALUES (@p0, @p0, @p1, 2, '2026-12-01 16:30', 'FP')", E, B)
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.StartMultiDevice(CULng(E), D("2026-12-01"), B), p.ErrorLog)

        Assert.Equal("12-01 09:00-16:30", Pairs())
        ' "3,0": the open record from the first Start is reset, and the redone day writes a new
        ' record with ChangeStatus 0, not the 1 that ReStart writes.
        Assert.Equal("3,0", ChangeStatuses())
        Assert.Equal(1, Status("2026-12-01"))
    End Sub

    <Fact>
    Public Sub ReStartMultiDevice_RebuildsEachDayOfTheRange()
        Arrange()
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00", "2026-12-02 07:00", "2026-12-02 11:00")
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.ReStartMultiDevice(CULng(E), D("2026-12-01"), D("2026-12-02"), B), p.ErrorLog)

        Assert.Equal("12-01 09:00-17:00, 12-02 07:00-11:00", Pairs())
        ' One rebuilt record per day of the two-day range, each with ChangeStatus 1.
        Assert.Equal("1,1", ChangeStatuses())
        Assert.Equal(1, Status("2026-12-02"))
    End Sub

    ''' <summary>Each FENROTO job for account 251 on a visibility-1 branch reaches clsVisiblilityProcess.</summary>
    <Theory>
    <InlineData("Start", "0")>
    <InlineData("ReStart", "1")>
    <InlineData("LeaveStart", "2")>
    <InlineData("TransferStart", "0")>
    <InlineData("AddStart", "0")>
    <InlineData("ShiftChangeReStart", "1")>
    Public Sub Fenroto_DispatchesAccount251ToTheVisibilityProcess(ByVal job As String, ByVal changeStatus As String)
        Arrange()
        ' LeaveStart works on days already stored, so for that job an Absent (2) row for 12-01 is
        ' seeded first. The punches then make the day present (1).
        If job = "LeaveStart" Then Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, '2026-12-01', 2, @p1)", E, B)
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim f As New FENROTO(Account)
        Dim d1 As Date = D("2026-12-01")
        Dim ok As Boolean
        Select Case job
            ' Each case goes through FENROTO with account 251 and a visibility-1 branch. The
            ' expected ChangeStatus shows which job handled the day: 0 for a first run, 1 for a
            ' reprocess and 2 for LeaveStart.
            Case "Start" : ok = f.Start(CULng(E), d1, B)
            Case "ReStart" : ok = f.ReStart(CULng(E), d1, d1, B)
            Case "LeaveStart" : ok = f.LeaveStart(CULng(E), d1, d1, B)
            Case "TransferStart" : ok = f.TransferStart(CULng(E), d1, d1, B)
            Case "AddStart" : ok = f.AddStart(E, d1, d1, B)
            Case "ShiftChangeReStart" : ok = f.ShiftChangeReStart(CULng(E), d1, d1, B)
        End Select

        Assert.True(ok, f.ErrorLog)
        Assert.Equal("12-01 09:00-17:00", Pairs())
        Assert.Equal(changeStatus, ChangeStatuses())
        Assert.Equal(1, Status("2026-12-01"))
    End Sub

    '---------------------------------------------------------------- rules the jobs rest on

    ''' <summary>processDate's choice of status for Tuesday 2026-12-01 (weekly off '3' = Tuesday).</summary>
    <Theory>
    <InlineData(True, False, False, False, 0, 1, "12-01 09:00-17:00")>
    <InlineData(False, False, False, False, 0, 2, "")>
    <InlineData(False, True, False, False, 0, 5, "")>
    <InlineData(False, False, False, True, 0, 3, "")>
    <InlineData(False, False, True, False, 0, 4, "")>
    <InlineData(True, False, True, False, 0, 1, "12-01 09:00-17:00")>
    <InlineData(True, False, True, False, 1, 6, "12-01 09:00-17:00")>
    <InlineData(True, False, False, True, 0, 1, "12-01 09:00-17:00")>
    Public Sub Start_StatusOfTheDay(ByVal punches As Boolean, ByVal onLeave As Boolean, ByVal holiday As Boolean, ByVal weekOff As Boolean, ByVal holidayShow As Integer, ByVal expected As Integer, ByVal expectedPairs As String)
        Arrange(holidayShow)
        If punches Then SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00")
        If onLeave Then SeedLeave("2026-12-01", "2026-12-01")
        If holiday Then Exec("INSERT INTO tblHoliday (HolidayDate, Name) VALUES ('2026-12-01', 'Bank holiday')")
        ' '3' in WeekHoliday is the Tuesday off that the summary names, and 12-01 is a Tuesday.
        If weekOff Then Exec("UPDATE tblBranch SET WeekHoliday = '3' WHERE Id = @p0", B)
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.Start(CULng(E), D("2026-12-01"), B), p.ErrorLog)

        Assert.Equal(expected, Status("2026-12-01"))
        Assert.Equal(expectedPairs, Pairs())
    End Sub

    ''' <summary>Working days without punches stored by Start stay Absent (2) through a later ReStart or LeaveStart, which add no day value for them.</summary>
    <Theory>
    <InlineData("ReStart")>
    <InlineData("LeaveStart")>
    Public Sub DaysWithoutPunches_StartThenRerun_StayAbsentWithoutDayValue(ByVal job As String)
        Arrange()
        SeedDayCalc()
        ' Start up to 12-02 stores both 12-01 and 12-02, because the branch was created on 12-01;
        ' neither day has punches.
        Assert.True(Visibility().Start(CULng(E), D("2026-12-02"), B))
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(If(job = "ReStart", p.ReStart(CULng(E), D("2026-12-01"), D("2026-12-02"), B), p.LeaveStart(CULng(E), D("2026-12-01"), D("2026-12-02"), B)), p.ErrorLog)

        Assert.Equal({2, 2}, {Status("2026-12-01"), Status("2026-12-02")})
        ' No date row may carry a positive day value, so absent days add nothing to the week after
        ' the rerun.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblDateWiseDayCalc WHERE DayValue > 0")))
    End Sub

    ''' <summary>Where Start begins: the branch's creation, a transfer in, the (re)joining date or the last process date.</summary>
    <Theory>
    <InlineData("2026-01-01", "", "", "2026-12-01")>
    <InlineData("2026-01-01", "", "2026-12-02", "2026-12-02")>
    <InlineData("2026-12-03", "", "", "2026-12-03")>
    <InlineData("2026-01-01", "2026-12-02 18:00", "", "2026-12-02")>
    <InlineData("2026-01-01", "2026-12-01 18:00", "2026-12-03", "2026-12-03")>
    Public Sub Start_FirstDayProcessed(ByVal doj As String, ByVal lastProcessed As String, ByVal transfer As String, ByVal first As String)
        Arrange()
        Exec("UPDATE tblEmployee SET DOJ = @p0 WHERE Id = @p1", doj, E)
        If lastProcessed <> "" Then Exec("UPDATE tblBranch SET LastProcessedTimeStamp = @p0 WHERE Id = @p1", lastProcessed, B)
        ' The old branch id 99 is a placeholder; only the transfer date and the new branch B
        ' matter here.
        If transfer <> "" Then Exec("INSERT INTO tblEmpTransfer (EmpId, Transfer_Date, Old_BranchId, New_BranchId) VALUES (@p0, @p1, 99, @p2)", E, transfer, B)
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.Start(CULng(E), D("2026-12-03"), B), p.ErrorLog)

        Assert.Equal(D(first), CDate(Scalar("SELECT MIN(Attendance_Date) FROM tblAttendanceRegister")))
        ' Whatever the first day, the run always ends on the processing date, 12-03.
        Assert.Equal(D("2026-12-03"), CDate(Scalar("SELECT MAX(Attendance_Date) FROM tblAttendanceRegister")))
    End Sub

    ''' <summary>A pair left open at night is closed by the next morning's punch only within the branch's visibility hours.</summary>
    <Theory>
    <InlineData(16, "12-01 22:00-06:00")>
    <InlineData(6, "12-01 22:00-open, 12-02 06:00-open")>
    Public Sub Start_NightPairClosesWithinVisibilityHours(ByVal visHours As Integer, ByVal expectedPairs As String)
        Arrange(visHours:=visHours)
        SeedPunches(E, B, "2026-12-01 22:00", "2026-12-02 06:00")
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.Start(CULng(E), D("2026-12-02"), B), p.ErrorLog)

        Assert.Equal(expectedPairs, Pairs())
    End Sub

    ''' <summary>Nights 8-9 and 9-10 Dec stored by a first run keep their pairs through the next day's run and a reprocess of either day.</summary>
    <Theory>
    <InlineData("Start")>
    <InlineData("StartMultiDevice")>
    <InlineData("ReStart9")>
    <InlineData("ReStart10")>
    <InlineData("ReStartMultiDevice")>
    Public Sub NextDayRun_KeepsBothNightPairs(ByVal job As String)
        ' With 10 visibility hours, both nights fit: 22:00-06:00 is 8 hours and 21:30-06:15 is 8 h
        ' 45 min.
        Arrange(visHours:=10)
        Exec("UPDATE tblBranch SET LastDownloadTimeStamp = '2026-12-11 23:00', LastProcessedTimeStamp = '2026-12-08' WHERE Id = @p0", B)
        SeedPunches(E, B, "2026-12-08 22:00", "2026-12-09 06:00", "2026-12-09 21:30", "2026-12-10 06:15")
        Dim f As New FENROTO(Account)
        ' This first run processes 12-09, so 12-09 06:00 closes the 12-08 pair and 21:30 is left
        ' open into 12-10.
        Assert.True(f.Start(CULng(E), D("2026-12-09"), B), f.ErrorLog)
        ' The test moves the last-process stamp to the evening of 12-09 itself before the second
        ' job runs.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = '2026-12-09 23:00' WHERE Id = @p0", B)
        Dim p As clsVisiblilityProcess = Visibility()
        Dim ok As Boolean
        Select Case job
            Case "Start" : ok = f.Start(CULng(E), D("2026-12-10"), B)
            Case "StartMultiDevice" : ok = p.StartMultiDevice(CULng(E), D("2026-12-10"), B)
            Case "ReStart9" : ok = f.ReStart(CULng(E), D("2026-12-09"), D("2026-12-09"), B)
            Case "ReStart10" : ok = f.ReStart(CULng(E), D("2026-12-10"), D("2026-12-10"), B)
            Case "ReStartMultiDevice" : ok = p.ReStartMultiDevice(CULng(E), D("2026-12-09"), D("2026-12-09"), B)
        End Select

        ' Both logs go into the message, because depending on the case the job ran either on f or
        ' on p.
        Assert.True(ok, f.ErrorLog & p.ErrorLog)
        Assert.Equal("12-08 22:00-06:00, 12-09 21:30-06:15", Pairs())
    End Sub

    ''' <summary>Start ends False: a start after the processing date (error), nothing new downloaded, no visibility hours.</summary>
    <Theory>
    <InlineData("2026-12-10", "2026-12-03 23:00", 16, "CurrentProcessDate is Greater then Lastprocdate")>
    <InlineData("2026-12-01", "2026-12-01 18:00", 16, "")>
    <InlineData("2026-12-01", "2026-12-03 23:00", 0, "")>
    Public Sub Start_StopsWithoutProcessing(ByVal created As String, ByVal lastDownload As String, ByVal visHours As Integer, ByVal message As String)
        Arrange(visHours:=visHours)
        Exec("UPDATE tblBranch SET CreatedTS = @p0, LastDownloadTimeStamp = @p1, LastProcessedTimeStamp = '2026-12-01 18:00' WHERE Id = @p2", created, lastDownload, B)
        ' Only the error case clears the process stamp, so its start falls back to CreatedTS
        ' 12-10, after the processing date.
        If message <> "" Then Exec("UPDATE tblBranch SET LastProcessedTimeStamp = NULL WHERE Id = @p0", B)
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.False(p.Start(CULng(E), D("2026-12-01"), B))

        ' For the no-error cases the message is "", which Contains accepts for any log, and a
        ' Nothing log is read as "".
        Assert.Contains(message, If(p.ErrorLog, ""))
        Assert.Equal(message <> "", p.ErrorFlag)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblAttendanceRegister")))
    End Sub

    <Fact>
    Public Sub Fenroto_ReStartOfAFutureDayFailsAndLogsTheError()
        Arrange()
        ' Deriving the date from Date.Today keeps it in the future whenever the test runs.
        Dim tomorrow As Date = Date.Today.AddDays(1)
        SeedPunches(E, B, tomorrow.ToString("yyyy-MM-dd") & " 09:00")
        Dim f As New FENROTO(Account)

        Assert.False(f.ReStart(CULng(E), tomorrow, tomorrow, B))

        ' GROUP_CONCAT joins all messages logged for the account, so both texts can be found in
        ' one string.
        Dim logged As String = CStr(Scalar("SELECT GROUP_CONCAT(Message) FROM tblErrorLog WHERE AccountId = 251"))
        Assert.Contains("Restart Main Process", logged)
        Assert.Contains("Greater then currentdate", logged)
        ' The failed ReStart must write no time records at all.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblTimeRecord")))
    End Sub

    '---------------------------------------------------------------- a stored day redone (week of Monday 12-07)

    ''' <summary>Start stores Monday 12-07 and Tuesday 12-08 as present days: the week to Sunday 12-13 holds 0.24.</summary>
    Private Sub StartTwoPresentDays()
        Arrange()
        SeedDayCalc()
        ' Creation on Monday 12-07 and a download to 12-08 23:00 make Start process exactly 12-07
        ' and 12-08.
        Exec("UPDATE tblBranch SET CreatedTS = '2026-12-07', LastDownloadTimeStamp = '2026-12-08 23:00' WHERE Id = @p0", B)
        SeedPunches(E, B, "2026-12-07 09:00", "2026-12-07 17:00", "2026-12-08 09:00", "2026-12-08 17:00")
        Assert.True(Visibility().Start(CULng(E), D("2026-12-08"), B))
        ' 2 × 0.1207 = 0.2414, stored as 0.24 for the week ending Sunday 12-13.
        Assert.Equal("2026-12-13 0.24", WeekDayValue())
    End Sub

    <Fact>
    Public Sub ReStart_TakesTheDayValueBackToTwoDecimals()
        StartTwoPresentDays()
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.ReStart(CULng(E), D("2026-12-08"), D("2026-12-08"), B), p.ErrorLog)

        ' Redoing 12-08 replaces that day's 0.12 instead of adding a third share, which would give
        ' 0.36; the week stays 0.24.
        Assert.Equal("2026-12-13 0.24", WeekDayValue())
    End Sub

    ''' <summary>A second device's punches on 12-08: the jobs that reset the day count its day value once.</summary>
    <Theory>
    <InlineData("StartMultiDevice")>
    <InlineData("ReStartMultiDevice")>
    Public Sub MultiDevice_CountsARedoneDaysValueOnce(ByVal job As String)
        StartTwoPresentDays()
        ' The process stamp is placed on 12-08 so that StartMultiDevice redoes that day.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = '2026-12-08 18:00' WHERE Id = @p0", B)
        ' Device 2's 12:30 and 16:00 punches merge with device 1's 09:00 and 17:00 into two pairs
        ' on 12-08: 09:00-12:30 and 16:00-17:00.
        Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, Device_Id, TimeStamp) VALUES (@p0, @p0, @p1, 2, '2026-12-08 12:30'), (@p0, @p0, @p1, 2, '2026-12-08 16:00')", E, B)
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(If(job = "StartMultiDevice", p.StartMultiDevice(CULng(E), D("2026-12-08"), B), p.ReStartMultiDevice(CULng(E), D("2026-12-07"), D("2026-12-08"), B)), p.ErrorLog)

        Assert.Equal("12-07 09:00-17:00, 12-08 09:00-12:30, 12-08 16:00-17:00", Pairs())
        Assert.Equal("2026-12-13 0.24", WeekDayValue())
    End Sub

    <Fact>
    Public Sub AuxBranchStart_NextRunRedoesTheLastDayWithoutReusingItsOutPunch()
        Arrange()
        Dim aux As Integer = SeedBranch(1, "2026-12-07")
        Exec("UPDATE tblBranch SET VisibilityHours = 16, LastDownloadTimeStamp = '2026-12-08 23:00' WHERE Id = @p0", aux)
        SeedShift(aux, E, "10:00", "14:00", "2026-11-01", "2026-12-31")
        Exec("INSERT INTO tblAttendanceLog (DUID, Branch_Id, TimeStamp) VALUES (77, @p0, '2026-12-07 10:00'), (77, @p0, '2026-12-07 14:00'), (77, @p0, '2026-12-08 09:00'), (77, @p0, '2026-12-08 13:00')", aux)
        ' The first run stores 12-07 and 12-08 from the device-77 punches at the aux branch.
        Assert.True(Visibility().AuxBranchStart(CULng(E), D("2026-12-08"), 77, aux))
        Assert.Equal("12-07 10:00-14:00, 12-08 09:00-13:00", Pairs(aux))
        ' The next run redoes 12-08 (processed 20:00) and reads the newly downloaded punches up to
        ' 12-09 23:00.
        Exec("UPDATE tblBranch SET LastProcessedTimeStamp = '2026-12-08 20:00', LastDownloadTimeStamp = '2026-12-09 23:00' WHERE Id = @p0", aux)
        Exec("INSERT INTO tblAttendanceLog (DUID, Branch_Id, TimeStamp) VALUES (77, @p0, '2026-12-08 13:30'), (77, @p0, '2026-12-08 15:00'), (77, @p0, '2026-12-09 09:00'), (77, @p0, '2026-12-09 13:00')", aux)
        Dim p As clsVisiblilityProcess = Visibility()

        Assert.True(p.AuxBranchStart(CULng(E), D("2026-12-09"), 77, aux), p.ErrorLog)

        ' The 13:00 out punch stays in the 09:00-13:00 pair, and the late punches form their own
        ' pair, 13:30-15:00, instead of pairing 13:00 with 13:30.
        Assert.Equal("12-07 10:00-14:00, 12-08 09:00-13:00, 12-08 13:30-15:00, 12-09 09:00-13:00", Pairs(aux))
    End Sub

    ''' <summary>A range starting after its end runs no day, instead of walking on for ever.</summary>
    <Fact>
    Public Sub ReStartMultiDevice_OfAReversedRangeReturns()
        Arrange()
        SeedPunches(E, B, "2026-12-01 09:00", "2026-12-01 17:00")
        Dim p As clsVisiblilityProcess = Visibility()
        ' Runs the call on the thread pool so the test can time it out. Here the start, 12-03, is
        ' after the end, 12-01.
        Dim run As Task(Of Boolean) = Task.Run(Function() p.ReStartMultiDevice(CULng(E), D("2026-12-03"), D("2026-12-01"), B))
        ' If the call has not returned within 20 seconds, Wait returns False and the test fails
        ' instead of hanging.
        Assert.True(run.Wait(TimeSpan.FromSeconds(20)), "ReStartMultiDevice did not return")
        ' No day in the reversed range is processed, so the seeded 12-01 punches yield no pairs.
        Assert.Equal("", Pairs())
    End Sub
End Class
