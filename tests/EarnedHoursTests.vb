''' <summary>
''' clsDeductTHourEHour on seeded rows: earned, contracted earned and day values written back to
''' tblEmpEarnHour, tblEmpWeekTotal, tblEmpEarnLeave and the day-calculation tables. Weeks start on
''' Monday (SeedSettings) unless a test says otherwise; dates that the code compares with today are
''' seeded relative to today.
''' </summary>
Public Class EarnedHoursTests
    Inherits DbTest

    ' CalcEarnHour: minutes * 5.6 / 60 / 52, each step rounded to 3 decimals; a 40-hour contract
    ' (2400 minutes) earns 4.308 a week, 0.615 a day.
    Private Const Day40h As Double = 0.615

    ''' <summary>
    ''' Employee id that every seed and read helper below filters on; set by SeedPerson, or directly
    ''' where a test skips the settings.
    ''' </summary>
    Private emp As Integer
    ''' <summary>
    ''' Branch that the employee, the attendance rows, the contract cap and the earn-leave rates
    ''' hang off; also passed to the jobs that take a branch.
    ''' </summary>
    Private branch As Integer

    ''' <summary>Monday of the week before this one.</summary>
    Private Shared Function LastMonday() As Date
        ' (DayOfWeek + 6) Mod 7 counts days since Monday (Monday 0, Sunday 6). Today minus that is
        ' this week's Monday, and 7 more days back is last week's; on a Wednesday that is 2 + 7 =
        ' 9 days back. Last week's Sunday is therefore yesterday at the latest, so a seeded last
        ' week lies wholly in the past.
        Return Date.Today.AddDays(-((CInt(Date.Today.DayOfWeek) + 6) Mod 7) - 7)
    End Function

    ''' <summary>
    ''' Dates go to the database as yyyy-MM-dd text with no time part, so seeded rows and lookups
    ''' match on the calendar day.
    ''' </summary>
    Private Shared Function Sql(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>Settings (leave year started 100 days ago), a branch and an employee whose job
    ''' role earns holiday hours (or not).</summary>
    Private Sub SeedPerson(Optional ByVal doj As String = "2026-01-01", Optional ByVal hhAllowed As Integer = 1, Optional ByVal maxContract As Integer = 0)
        SeedSettings()
        ' A start 100 days back keeps both last week and this week well inside the current leave
        ' year.
        Exec("UPDATE tblLeaveYearStart SET StartDate = @p0", Sql(Date.Today.AddDays(-100)))
        branch = SeedBranch()
        emp = SeedEmployee(branch, doj)
        ' The value Exec returns for the insert is used as the role id; hhAllowed 0 gives a role
        ' that earns no holiday hours.
        Dim role As Long = Exec("INSERT INTO tblJobRole (Name, HHAllowed) VALUES ('Staff', @p0)", hhAllowed)
        Exec("UPDATE tblEmployee SET JobRole_Id = @p0 WHERE Id = @p1", role, emp)
        ' DOO 5 is the number of days the branch contract is spread over; MaxContractHours 0 means
        ' no branch cap unless a test passes one.
        Exec("UPDATE tblBranch SET MaxContractHours = @p0, DOO = 5 WHERE Id = @p1", maxContract, branch)
        ' Branch earn-leave row dated far enough back to apply on every seeded date.
        Exec("INSERT INTO tblEarnLeaveSystem (Branch_Id, EarnLeave_Percentage, Working_Hour, FromDate) VALUES (@p0, 12.07, 7.5, '2000-01-01')", branch)
    End Sub

    Private Function SeedContract(ByVal hours As Double) As Integer
        ' The contract's range covers any date the tests use; the returned id is what the
        ' reprocess jobs take as conId.
        Return CInt(Exec("INSERT INTO tblContractedHours (Emp_Id, Hours, FromDate, ToDate) VALUES (@p0, @p1, '2000-01-01', '2099-12-31')", emp, hours))
    End Function

    Private Sub SeedDay(ByVal d As Date, ByVal earned As Double, ByVal conEarned As Double)
        ' Seeds a day that has already been earned, so the jobs have values to reverse, overwrite
        ' or add to.
        Exec("INSERT INTO tblEmpEarnHour (Emp_Id, AttDate, EarnedHour, ConEarnHours) VALUES (@p0, @p1, @p2, @p3)", emp, Sql(d), earned, conEarned)
    End Sub

    Private Sub SeedWeek(ByVal weekEnd As Date, ByVal total As Double, ByVal earned As Double, ByVal conEarned As Double)
        ' Week totals are keyed by the week-end date and hold minutes, earned hours and contracted
        ' earned hours, in that order.
        Exec("INSERT INTO tblEmpWeekTotal (Emp_Id, WeekEnd, TotalHour, TotalEarnHours, ConEarnHour) VALUES (@p0, @p1, @p2, @p3, @p4)", emp, Sql(weekEnd), total, earned, conEarned)
    End Sub

    Private Sub SeedBalance(ByVal earned As Double, ByVal conEarned As Double)
        ' One balance row per employee; a missing row is how the tests see that nothing was
        ' credited.
        Exec("INSERT INTO tblEmpEarnLeave (Emp_Id, TotalEarns_Hours, TotalConEarn_Hours) VALUES (@p0, @p1, @p2)", emp, earned, conEarned)
    End Sub

    ''' <summary>A register row with its shift (IsDefault, actual and deducted minutes) or variable totals.</summary>
    Private Function SeedAttendance(ByVal d As Date, ByVal status As Integer, Optional ByVal shiftActual As Integer = -1, Optional ByVal deducted As Integer = 0, Optional ByVal isDefault As Integer = 1, Optional ByVal variTotal As Integer = -1) As Integer
        ' The -1 defaults mean no shift row or no variable-hours row; 0 still inserts a row with
        ' zero minutes. The register id is returned for the deduct jobs.
        Dim attId As Integer = CInt(Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, @p1, @p2, @p3)", emp, Sql(d), status, branch))
        If shiftActual >= 0 Then Exec("INSERT INTO tblShAttTotalHours (AttReg_Id, Branch_Id, ActualHours, DeductedHour, IsDefault) VALUES (@p0, @p1, @p2, @p3, @p4)", attId, branch, shiftActual, deducted, isDefault)
        If variTotal >= 0 Then Exec("INSERT INTO tblAttTotalHours (AttReg_Id, Branch_Id, TotalHours) VALUES (@p0, @p1, @p2)", attId, branch, variTotal)
        Return attId
    End Function

    ''' <summary>EarnedHour and ConEarnHours of the day (Nothing when there is no row).</summary>
    Private Function Day(ByVal d As Date) As Double()
        Dim t As DataTable = Rows("SELECT EarnedHour, ConEarnHours FROM tblEmpEarnHour WHERE Emp_Id = @p0 AND AttDate = @p1", emp, Sql(d))
        If t.Rows.Count = 0 Then Return Nothing
        Return {CDbl(t.Rows(0)(0)), CDbl(t.Rows(0)(1))}
    End Function

    ''' <summary>TotalHour, TotalEarnHours and ConEarnHour of the week (Nothing when there is no row).</summary>
    Private Function Week(ByVal weekEnd As Date) As Double()
        Dim t As DataTable = Rows("SELECT TotalHour, TotalEarnHours, ConEarnHour FROM tblEmpWeekTotal WHERE Emp_Id = @p0 AND WeekEnd = @p1", emp, Sql(weekEnd))
        If t.Rows.Count = 0 Then Return Nothing
        Return {CDbl(t.Rows(0)(0)), CDbl(t.Rows(0)(1)), CDbl(t.Rows(0)(2))}
    End Function

    ''' <summary>TotalEarns_Hours and TotalConEarn_Hours of the employee.</summary>
    Private Function Balance() As Double()
        Dim t As DataTable = Rows("SELECT TotalEarns_Hours, TotalConEarn_Hours FROM tblEmpEarnLeave WHERE Emp_Id = @p0", emp)
        If t.Rows.Count = 0 Then Return Nothing
        ' Only the balance is rounded here; Near rounds every value to 3 decimals anyway.
        Return {Math.Round(CDbl(t.Rows(0)(0)), 3), Math.Round(CDbl(t.Rows(0)(1)), 3)}
    End Function

    Private Shared Sub Near(ByVal expected As Double(), ByVal actual As Double())
        ' A missing row (Nothing) fails here instead of comparing as zero.
        Assert.NotNull(actual)
        Assert.Equal(expected.Length, actual.Length)
        For i As Integer = 0 To expected.Length - 1
            ' The precision overload rounds both values to 3 decimal places before comparing.
            Assert.Equal(expected(i), actual(i), 3)
        Next
    End Sub

    ' ------------------------------------------------------------------ one test a job

    <Fact>
    Public Sub DeductTotalHoursEarnHour_TakesTheDaysDeductedMinutesOffTheWeek()
        SeedPerson()
        Dim thu As Date = LastMonday().AddDays(3)
        ' Non-default shift with 480 actual but 450 deducted minutes.
        Dim attId As Integer = SeedAttendance(thu, 1, shiftActual:=480, deducted:=450, isDefault:=0)
        SeedWeek(LastMonday().AddDays(6), 2000, 3, 2)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.DeductTotalHoursEarnHour(emp, attId, thu, ""), job.ErrorLog)

        ' 2000 - 450 = 1550, so the deducted figure comes off, not the actual 480; the earned
        ' values 3 and 2 stay.
        Near({1550, 3, 2}, Week(LastMonday().AddDays(6)))
        ' The shift-hours row of the register entry is deleted as well.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblShAttTotalHours WHERE AttReg_Id = @p0", attId)))
    End Sub

    <Fact>
    Public Sub DeductVariTotalHoursEarnHour_ReversesHoursEarnedAndContractedOfTheDay()
        SeedPerson()
        Dim wed As Date = LastMonday().AddDays(2)
        ' 480 variable minutes earn 480 * 5.6 / 60 / 52 = 0.862, the earned value seeded for the
        ' day.
        Dim attId As Integer = SeedAttendance(wed, 1, variTotal:=480)
        SeedDay(wed, 0.862, 0.615)
        SeedWeek(LastMonday().AddDays(6), 2000, 3, 2)
        SeedBalance(10, 5)
        Dim job As New clsDeductTHourEHour(1)

        ' In the YeRePro mode the week row is removed rather than reduced.
        Assert.True(job.DeductVariTotalHoursEarnHour(emp, attId, wed, "YeRePro"), job.ErrorLog)

        Near({0, 0}, Day(wed))
        Assert.Null(Week(LastMonday().AddDays(6)))
        ' The balance drops by the day's values: 10 - 0.862 = 9.138 and 5 - 0.615 = 4.385.
        Near({9.138, 4.385}, Balance())
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblAttTotalHours WHERE AttReg_Id = @p0", attId)))
    End Sub

    <Fact>
    Public Sub DeductEarnHours_ReversesEarnedAndContractedWhenNoContract()
        SeedPerson()
        Dim d As Date = LastMonday().AddDays(1)
        SeedDay(d, 0.862, 0.615)
        SeedWeek(LastMonday().AddDays(6), 900, 3, 2)
        SeedBalance(10, 5)
        Dim job As New clsDeductTHourEHour(1)

        ' With no contract seeded, both the earned and the contracted value of the day are
        ' reversed.
        Assert.True(job.DeductEarnHours(emp, d, LastMonday().AddDays(6), ""), job.ErrorLog)

        Near({0, 0}, Day(d))
        ' 3 - 0.862 = 2.138 and 2 - 0.615 = 1.385; the week's 900 minutes are left as they were.
        Near({900, 2.138, 1.385}, Week(LastMonday().AddDays(6)))
        Near({9.138, 4.385}, Balance())
    End Sub

    <Fact>
    Public Sub DeductConEarnHours_ReversesOnlyTheContractedEarnedHours()
        SeedPerson()
        Dim d As Date = LastMonday().AddDays(1)
        SeedDay(d, 0.862, 0.615)
        SeedWeek(LastMonday().AddDays(6), 900, 3, 2)
        SeedBalance(10, 5)
        Dim job As New clsDeductTHourEHour(1)

        ' Only the contracted 0.615 comes off the day, the week and the balance; the earned 0.862
        ' and its totals stay.
        Assert.True(job.DeductConEarnHours(emp, d, LastMonday().AddDays(6), ""), job.ErrorLog)

        Near({0.862, 0}, Day(d))
        Near({900, 3, 1.385}, Week(LastMonday().AddDays(6)))
        Near({10, 4.385}, Balance())
    End Sub

    <Fact>
    Public Sub ReprocessEarnHoliday_RebuildsEachDayFromTheContractUpToToday()
        SeedPerson()
        Dim conId As Integer = SeedContract(40)
        Dim mon As Date = LastMonday()
        ' The old day, week and balance carry a contracted 1.0 that the rebuild must not keep.
        SeedDay(mon, 0.5, 1.0)
        SeedWeek(mon.AddDays(6), 0, 0.5, 1.0)
        SeedBalance(0.5, 1.0)
        Dim job As New clsDeductTHourEHour(1)

        ' The job can return True and still set ErrorFlag, so both are checked.
        Assert.True(job.ReprocessEarnHoliday(emp, conId, mon, branch), job.ErrorLog)
        Assert.False(job.ErrorFlag, job.ErrorLog)

        ' Monday keeps its earned 0.5, but its contracted value is replaced by the 40-hour day
        ' rate.
        Near({0.5, Day40h}, Day(mon))
        Near({0, Day40h}, Day(mon.AddDays(6)))
        ' Last week holds 7 x 0.615 = 4.305 contracted; the seeded 1.0 is gone, not added on.
        Near({0, 0.5, 7 * Day40h}, Week(mon.AddDays(6)))
        ' Days from this Monday through today inclusive: 3 when today is Wednesday, giving this
        ' week 1.845.
        Dim thisWeekDays As Integer = CInt((Date.Today - mon.AddDays(7)).TotalDays) + 1
        Near({0, 0, thisWeekDays * Day40h}, Week(mon.AddDays(13)))
        ' Nothing is written for dates after today.
        Assert.Null(Day(Date.Today.AddDays(1)))
        Near({0.5, (7 + thisWeekDays) * Day40h}, Balance())
    End Sub

    <Fact>
    Public Sub ReprocessEarnHolidayWithDOJ_StoresUpToTheCutoffWhileWithin52WeeksOfJoining()
        ' The cutoff is 2015-03-15; the week from Monday 2015-03-09 is the last one stored. Joined
        ' 2014-03-12: the 364th day after joining is 2015-03-10, so later days earn nothing.
        SeedPerson("2014-03-12")
        Dim conId As Integer = SeedContract(40)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.ReprocessEarnHolidayWithDOJ(emp, conId, #3/9/2015#, branch, #3/12/2014#), job.ErrorLog)
        Assert.False(job.ErrorFlag, job.ErrorLog)

        Near({0, Day40h}, Day(#3/9/2015#))
        Near({0, Day40h}, Day(#3/10/2015#))
        Assert.Null(Day(#3/11/2015#))
        Near({0, 0, 2 * Day40h}, Week(#3/15/2015#))
        ' Two rows in all, so the week holds 2 x 0.615 = 1.23.
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM tblEmpEarnHour WHERE Emp_Id = @p0", emp)))
    End Sub

    <Fact>
    Public Sub StoreEmpConEHDateWise_InsertsTheDayAndAddsToWeekAndBalance()
        SeedPerson()
        Dim d As Date = LastMonday().AddDays(2)
        SeedWeek(LastMonday().AddDays(6), 600, 1, 1.2)
        SeedBalance(1, 1.2)
        Dim job As New clsDeductTHourEHour(1)

        ' The day did not exist: 0.615 is inserted and added to the week (1.2 + 0.615 = 1.815) and
        ' to the balance; the minutes and earned totals stay.
        Assert.True(job.StoreEmpConEHDateWise(emp, d, Day40h, LastMonday().AddDays(6), 40), job.ErrorLog)

        Near({0, Day40h}, Day(d))
        Near({600, 1, 1.815}, Week(LastMonday().AddDays(6)))
        Near({1, 1.815}, Balance())
    End Sub

    <Fact>
    Public Sub StoreContractedEarnHours_StoresASeventhOfTheWeeksEarnedContract()
        SeedPerson()
        SeedContract(40)
        Dim d As Date = LastMonday().AddDays(3)
        Dim job As New clsDeductTHourEHour(1)

        ' With no rows seeded, the job creates the day, the week and the balance row, each holding
        ' 4.308 / 7 = 0.615.
        Assert.True(job.StoreContractedEarnHours(emp, d, branch, ""), job.ErrorLog)

        Near({0, Day40h}, Day(d))
        Near({0, 0, Day40h}, Week(LastMonday().AddDays(6)))
        Near({0, Day40h}, Balance())
    End Sub

    <Fact>
    Public Sub StoreEarnHoursOnLeave_HolidayLeaveEarnsWorkingHoursAndTheContract()
        SeedPerson()
        SeedContract(40)
        ' Leave type id 5 named Holiday; Check47Week below uses id 2 to take the non-holiday path.
        Exec("INSERT INTO tblLeaveType (Id, Name) VALUES (5, 'Holiday')")
        Dim d As Date = LastMonday().AddDays(1)
        ' One-day application (FromDate equals ToDate) on last Tuesday.
        Exec("INSERT INTO tblLeaveApplication (Employee_id, Leave_id, FromDate, ToDate) VALUES (@p0, 5, @p1, @p1)", emp, Sql(d))
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.StoreEarnHoursOnLeave(emp, d, branch), job.ErrorLog)

        ' 7.5 working hours = 450 minutes earn 0.808.
        Near({0.808, Day40h}, Day(d))
        ' Week minutes stay 0: the leave day earns hours without adding worked time.
        Near({0, 0.808, Day40h}, Week(LastMonday().AddDays(6)))
        Near({0.808, Day40h}, Balance())
    End Sub

    <Fact>
    Public Sub ReporcessManualShiftAttDate_CapsTheWeeksContractedHoursAtTheBranchContract()
        ' No employee contract; the branch contract is 37 hours (2220 minutes). Monday and Tuesday
        ' already hold 1800 minutes, so Wednesday's 600 minutes leave 420 under the cap (0.754).
        SeedPerson(maxContract:=37)
        Dim mon As Date = LastMonday()
        ' Monday's default shift counts its 900 actual minutes.
        SeedAttendance(mon, 1, shiftActual:=900)
        ' Tuesday's non-default shift counts its 900 deducted minutes; counting the 999 actual
        ' instead would leave only 321 under the cap.
        SeedAttendance(mon.AddDays(1), 1, shiftActual:=999, deducted:=900, isDefault:=0)
        SeedAttendance(mon.AddDays(2), 1, shiftActual:=600)
        SeedDay(mon, 0.5, 0.5)
        SeedDay(mon.AddDays(1), 0.5, 0.5)
        ' Thursday comes after the reprocessed date in the same week; once Wednesday fills the
        ' cap, its contracted 0.5 must go to 0.
        SeedDay(mon.AddDays(3), 0.862, 0.5)
        SeedWeek(mon.AddDays(6), 0, 1.862, 1.5)
        SeedBalance(1.862, 1.5)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.ReporcessManualShiftAttDate(emp, mon.AddDays(2), "", Date.Today, mon, mon.AddDays(6), branch), job.ErrorLog)

        ' 600 minutes earn 600 * 5.6 / 60 / 52 = 1.077; only 420 of them fit under the cap,
        ' earning 0.754 contracted.
        Near({1.077, 0.754}, Day(mon.AddDays(2)))
        Near({0.862, 0}, Day(mon.AddDays(3)))
        ' Earned is 1.862 + 1.077 = 2.939. Contracted is 0.5 + 0.5 + 0.754 = 1.754, with
        ' Thursday's 0.5 dropped.
        Near({0, 2.939, 1.754}, Week(mon.AddDays(6)))
        Near({2.939, 1.754}, Balance())
    End Sub

    <Fact>
    Public Sub ReporcessManualVariAttDate_BelowTheCapWalksToTheWeekEnd()
        SeedPerson(maxContract:=37)
        Dim mon As Date = LastMonday()
        ' 1200 minutes over two days stay under the 2220-minute cap, so each day's contracted
        ' value equals its earned 1.077.
        SeedAttendance(mon, 1, variTotal:=600)
        SeedAttendance(mon.AddDays(1), 1, variTotal:=600)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.ReporcessManualVariAttDate(emp, mon, "", Date.Today, mon, mon.AddDays(6), branch), job.ErrorLog)
        Assert.False(job.ErrorFlag, job.ErrorLog)

        Near({1.077, 1.077}, Day(mon))
        Near({1.077, 1.077}, Day(mon.AddDays(1)))
        ' The walk reaches the week end: Sunday, with no attendance, gets a row of zeros.
        Near({0, 0}, Day(mon.AddDays(6)))
        ' 2 x 1.077 = 2.154 for both earned and contracted.
        Near({0, 2.154, 2.154}, Week(mon.AddDays(6)))
        Near({2.154, 2.154}, Balance())
    End Sub

    ''' <summary>Outside Reprocess, no contract adds to the day and the totals, and a contract's
    ''' unchanged day value leaves the totals alone; Reprocess overwrites the day and adds.</summary>
    <Theory>
    <InlineData("", 0, 0.8, 0.8)>
    <InlineData("", 2400, 0.5, 0.3)>
    <InlineData("Reprocess", 0, 0.5, 0.8)>
    Public Sub StoreEmpConEHDateWiseManual_AddsOrOverwritesTheDay(ByVal mode As String, ByVal conMinutes As Integer, ByVal dayCon As Double, ByVal totalCon As Double)
        SeedPerson()
        Dim d As Date = LastMonday().AddDays(4)
        ' With a contract the day already holds 0.5, equal to the value about to be stored;
        ' without one it holds 0.3, matching the totals.
        SeedDay(d, 0.8, If(conMinutes > 0, 0.5, 0.3))
        SeedWeek(LastMonday().AddDays(6), 0, 0.8, 0.3)
        SeedBalance(0.8, 0.3)
        Dim job As New clsDeductTHourEHour(1)

        ' Empty mode with no contract adds: 0.3 + 0.5 = 0.8 on the day and on the totals. Empty
        ' mode with 2400 minutes finds 0.5 unchanged and leaves the totals at 0.3. Reprocess sets
        ' the day to 0.5 but still adds 0.5 to the totals, giving 0.8.
        Assert.True(job.StoreEmpConEHDateWiseManual(emp, d, 0.5, mode, LastMonday().AddDays(6), conMinutes), job.ErrorLog)

        Near({0.8, dayCon}, Day(d))
        Near({0, 0.8, totalCon}, Week(LastMonday().AddDays(6)))
        Near({0.8, totalCon}, Balance())
    End Sub

    <Fact>
    Public Sub StoreEmpEHDateWiseManual_ReprocessOverwritesTheDayAndAddsToTheTotals()
        SeedPerson()
        Dim d As Date = LastMonday().AddDays(4)
        SeedDay(d, 0.4, 0)
        SeedWeek(LastMonday().AddDays(6), 0, 1, 0)
        SeedBalance(1, 0)
        Dim job As New clsDeductTHourEHour(1)

        ' Reprocess writes 0.862 over the day's 0.4, yet adds the full 0.862 to the week and the
        ' balance (1 + 0.862), not the 0.462 difference.
        Assert.True(job.StoreEmpEHDateWiseManual(emp, d, 0.862, Date.Today, "Reprocess", LastMonday().AddDays(6)), job.ErrorLog)

        Near({0.862, 0}, Day(d))
        Near({0, 1.862, 0}, Week(LastMonday().AddDays(6)))
        Near({1.862, 0}, Balance())
    End Sub

    ' ------------------------------------------------------------------ day values of leave

    Private Sub SeedLeaveDays(ByVal leaveId As Integer, ByVal percent As Double, ByVal allocated As Double)
        ' Allocated_Days is the running total that the day calculations credit or debit.
        Exec("INSERT INTO tblEmployeeLeave (Emp_Id, Leave_Id, Allocated_Days) VALUES (@p0, @p1, @p2)", emp, leaveId, allocated)
        ' 12 percent gives a day value of 0.12.
        Exec("INSERT INTO tblLeaveCalculation (Leave_Id, Calc_Percentage, EffectiveFrom) VALUES (@p0, @p1, '2026-01-01')", leaveId, percent)
    End Sub

    Private Function DayValue(ByVal leaveId As Integer, ByVal d As Date) As Object
        Return Scalar("SELECT DayValue FROM tblDateWiseDayCalc WHERE Emp_Id = @p0 AND Leave_Id = @p1 AND AttDate = @p2", emp, leaveId, Sql(d))
    End Function

    Private Function WeekValue(ByVal leaveId As Integer, ByVal weekEnd As Date) As Object
        Return Scalar("SELECT WeekValue FROM tblWeekWiseDayCalc WHERE Emp_Id = @p0 AND Leave_Id = @p1 AND WeekEnd = @p2", emp, leaveId, Sql(weekEnd))
    End Function

    Private Function LeaveDays(ByVal leaveId As Integer) As Double
        Return CDbl(Scalar("SELECT Allocated_Days FROM tblEmployeeLeave WHERE Emp_Id = @p0 AND Leave_Id = @p1", emp, leaveId))
    End Function

    <Fact>
    Public Sub DayCalculation_CreditsTheLeavesPercentageToDateWeekAndTotal()
        SeedPerson()
        SeedLeaveDays(3, 12, 10)
        Dim d As Date = LastMonday().AddDays(2)
        Dim job As New clsDeductTHourEHour(1)

        ' One day at 12 percent credits 0.12 to the date, to the week and to the allocated 10
        ' days.
        Assert.True(job.DayCalculation(emp, d, LastMonday().AddDays(6)), job.ErrorLog)

        Assert.Equal(0.12, CDbl(DayValue(3, d)), 3)
        Assert.Equal(0.12, CDbl(WeekValue(3, LastMonday().AddDays(6))), 3)
        Assert.Equal(10.12, LeaveDays(3), 3)
    End Sub

    <Theory>
    <InlineData(1, 0.12, 0.48, 10.48)>
    <InlineData(2, 0.0, 0.24, 10.24)>
    Public Sub ReprocessDayCalculation_PresentAddsAndAbsentTakesBackADay(ByVal status As Integer, ByVal dayExpected As Double, ByVal weekExpected As Double, ByVal totalExpected As Double)
        SeedPerson()
        ' 10.36 already includes the stored 0.12 day, and the week's 0.36 is seeded below.
        SeedLeaveDays(3, 12, 10.36)
        Dim d As Date = LastMonday().AddDays(2)
        Exec("INSERT INTO tblDateWiseDayCalc (Emp_Id, Leave_Id, AttDate, DayValue) VALUES (@p0, 3, @p1, 0.12)", emp, Sql(d))
        Exec("INSERT INTO tblWeekWiseDayCalc (Emp_Id, Leave_Id, WeekEnd, WeekValue) VALUES (@p0, 3, @p1, 0.36)", emp, Sql(LastMonday().AddDays(6)))
        Dim job As New clsDeductTHourEHour(1)

        ' Status 1 adds another 0.12 to the week and the total while the date stays 0.12. Status 2
        ' zeroes the date and takes 0.12 off both: 0.36 to 0.24 and 10.36 to 10.24.
        Assert.True(job.ReprocessDayCalculation(emp, d, LastMonday().AddDays(6), status), job.ErrorLog)

        Assert.Equal(dayExpected, CDbl(DayValue(3, d)), 3)
        Assert.Equal(weekExpected, CDbl(WeekValue(3, LastMonday().AddDays(6))), 3)
        Assert.Equal(totalExpected, LeaveDays(3), 3)
    End Sub

    <Fact>
    Public Sub ReprocessDayCalculation_AbsentOnADateNeverCreditedLeavesWeekAndTotal()
        SeedPerson()
        SeedLeaveDays(3, 12, 10.36)
        Exec("INSERT INTO tblWeekWiseDayCalc (Emp_Id, Leave_Id, WeekEnd, WeekValue) VALUES (@p0, 3, @p1, 0.36)", emp, Sql(LastMonday().AddDays(6)))
        Dim job As New clsDeductTHourEHour(1)

        ' Absent (status 2) with no date row, so there is nothing to take back.
        Assert.True(job.ReprocessDayCalculation(emp, LastMonday().AddDays(2), LastMonday().AddDays(6), 2), job.ErrorLog)

        Assert.Equal(0.36, CDbl(WeekValue(3, LastMonday().AddDays(6))), 3)
        Assert.Equal(10.36, LeaveDays(3), 3)
    End Sub

    <Fact>
    Public Sub DeductDayCalculation_TakesTheStoredDayValueOffTheWeekItFallsIn()
        SeedPerson()
        SeedLeaveDays(3, 12, 1.36)
        Dim d As Date = LastMonday().AddDays(2)
        Exec("INSERT INTO tblDateWiseDayCalc (Emp_Id, Leave_Id, AttDate, DayValue) VALUES (@p0, 3, @p1, 0.12)", emp, Sql(d))
        Exec("INSERT INTO tblWeekWiseDayCalc (Emp_Id, Leave_Id, WeekEnd, WeekValue) VALUES (@p0, 3, @p1, 0.36)", emp, Sql(LastMonday().AddDays(6)))
        Dim job As New clsDeductTHourEHour(1)

        ' The stored 0.12 comes off: the week goes from 0.36 to 0.24 and the allocation from 1.36
        ' to 1.24.
        Assert.True(job.DeductDayCalculation(emp, d), job.ErrorLog)

        Assert.Equal(0.0, CDbl(DayValue(3, d)), 3)
        Assert.Equal(0.24, CDbl(WeekValue(3, LastMonday().AddDays(6))), 3)
        Assert.Equal(1.24, LeaveDays(3), 3)
    End Sub

    ''' <summary>A failing read after the date was zeroed: the zero stays (no transaction), the
    ''' week and total are untouched and the failure is logged with the account.</summary>
    <Fact>
    Public Sub DeductDayCalculation_FailureIsLoggedAndKeepsEarlierWrites()
        SeedPerson()
        SeedLeaveDays(3, 12, 1.36)
        Dim d As Date = LastMonday().AddDays(2)
        Exec("INSERT INTO tblDateWiseDayCalc (Emp_Id, Leave_Id, AttDate, DayValue) VALUES (@p0, 3, @p1, 0.12)", emp, Sql(d))
        ' Account 7 is passed so that the logged row can be matched to the constructor argument.
        Dim job As New clsDeductTHourEHour(7)
        ' Renaming the week table makes the job's week read fail after the date row has already
        ' been zeroed.
        Exec("RENAME TABLE tblWeekWiseDayCalc TO tblWeekWiseDayCalc_off")
        Try
            Assert.False(job.DeductDayCalculation(emp, d))
        Finally
            ' Restored in Finally, so the table is back even when the assertion fails.
            Exec("RENAME TABLE tblWeekWiseDayCalc_off TO tblWeekWiseDayCalc")
        End Try

        Assert.StartsWith("DeductDayCalculation DB_GetWeekWiseDayCalc :", job.ErrorLog)
        Assert.Equal(0.0, CDbl(DayValue(3, d)), 3)
        Assert.Equal(1.36, LeaveDays(3), 3)
        ' Besides ErrorLog, the job writes a row to tblErrorLog with the account and a message
        ' naming the method and the employee.
        Dim logged As DataRow = Rows("SELECT AccountId, Message FROM tblErrorLog").Rows(0)
        Assert.Equal(7, CInt(logged(0)))
        Assert.StartsWith("Variable Class : Function : DeductDayCalculation :-EmployeeId='" & emp & "' Error :DB_GetWeekWiseDayCalc", CStr(logged(1)))
    End Sub

    ''' <summary>A log row covering the date with status 1 credits its old percentage; other statuses
    ''' credit nothing; a log that does not cover the date leaves the current percentage.</summary>
    <Theory>
    <InlineData(1, 0, 0.08)>
    <InlineData(0, 0, Nothing)>
    <InlineData(1, 30, 0.12)>
    Public Sub ReCalculateLeaveDay_UsesThePercentageInForceOnTheDate(ByVal calcStatus As Integer, ByVal logStartsDaysAfter As Integer, ByVal expected As Object)
        SeedPerson()
        SeedLeaveDays(3, 12, 10)
        Dim d As Date = LastMonday().AddDays(2)
        ' The log runs from 5 days before the offset day to the offset day. Offset 0 covers the
        ' date; offset 30 starts 25 days after it. It records a change from 8 to 12 percent.
        Exec("INSERT INTO tblLeaveCalcLog (Leave_Id, Calc_Status, Old_Value, New_Value, FromDate, ToDate) VALUES (3, @p0, 8, 12, @p1, @p2)", calcStatus, Sql(d.AddDays(logStartsDaysAfter - 5)), Sql(d.AddDays(logStartsDaysAfter)))
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.ReCalculateLeaveDay(emp, d, LastMonday().AddDays(6)), job.ErrorLog)

        If expected Is Nothing Then
            Assert.Null(DayValue(3, d))
            Assert.Equal(10.0, LeaveDays(3), 3)
        Else
            Assert.Equal(CDbl(expected), CDbl(DayValue(3, d)), 3)
            ' The credited day value is added to the 10 allocated days, e.g. 10 + 0.08 = 10.08.
            Assert.Equal(10 + CDbl(expected), LeaveDays(3), 3)
        End If
    End Sub

    ' ------------------------------------------------------------------ rules the jobs rest on

    ''' <summary>With an employee contract, an empty mode keeps the day's contracted earned hours;
    ''' ReCalc reverses them as well.</summary>
    <Theory>
    <InlineData("", 0.615, 2.0, 5.0)>
    <InlineData("ReCalc", 0.0, 1.385, 4.385)>
    Public Sub DeductEarnHours_ContractedHoursStayUnlessRecalculating(ByVal mode As String, ByVal dayCon As Double, ByVal weekCon As Double, ByVal balanceCon As Double)
        SeedPerson()
        SeedContract(40)
        Dim d As Date = LastMonday().AddDays(1)
        ' Empty mode reverses only the earned 0.862: week 3 to 2.138, balance 10 to 9.138. ReCalc
        ' takes the 0.615 off too: 2 to 1.385 and 5 to 4.385.
        SeedDay(d, 0.862, 0.615)
        SeedWeek(LastMonday().AddDays(6), 900, 3, 2)
        SeedBalance(10, 5)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.DeductEarnHours(emp, d, LastMonday().AddDays(6), mode), job.ErrorLog)

        Near({0, dayCon}, Day(d))
        Near({900, 2.138, weekCon}, Week(LastMonday().AddDays(6)))
        Near({9.138, balanceCon}, Balance())
    End Sub

    ''' <summary>Check47Week (through a leave day that is not holiday leave): counted from the later of
    ''' the leave-year start and the joining date, at most 364 days up to today, and only for a job
    ''' role that earns holiday hours.</summary>
    <Theory>
    <InlineData(200, 1000, 1, True)>
    <InlineData(400, 1000, 1, False)>
    <InlineData(400, 363, 1, True)>
    <InlineData(400, 364, 1, False)>
    <InlineData(200, 1000, 0, False)>
    Public Sub Check47Week_FromYearStartOrJoiningDate(ByVal yearStartDaysAgo As Integer, ByVal joinedDaysAgo As Integer, ByVal hhAllowed As Integer, ByVal stored As Boolean)
        ' The start is the later of the year start and the joining date. 200 days ago passes and
        ' 400 fails; joining 363 days ago passes and 364 fails. A role with HHAllowed 0 fails
        ' whatever the dates.
        SeedPerson(Sql(Date.Today.AddDays(-joinedDaysAgo)), hhAllowed)
        Exec("UPDATE tblLeaveYearStart SET StartDate = @p0", Sql(Date.Today.AddDays(-yearStartDaysAgo)))
        SeedContract(40)
        ' Sick is not holiday leave, so a stored day earns only the contracted 0.615 and no
        ' working hours.
        Exec("INSERT INTO tblLeaveType (Id, Name) VALUES (2, 'Sick')")
        Dim d As Date = LastMonday().AddDays(1)
        Exec("INSERT INTO tblLeaveApplication (Employee_id, Leave_id, FromDate, ToDate) VALUES (@p0, 2, @p1, @p1)", emp, Sql(d))
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.StoreEarnHoursOnLeave(emp, d, branch), job.ErrorLog)

        If stored Then
            Near({0, Day40h}, Day(d))
            Near({0, Day40h}, Balance())
        Else
            Assert.Null(Day(d))
            ' No balance row is created when the day is refused.
            Assert.Null(Balance())
        End If
    End Sub

    ''' <summary>Check47WeekWithDate (through ReprocessEarnHoliday) checks each date: with a year start
    ''' 361 days before last Monday only Monday to Wednesday are within 364 days, unless the employee
    ''' joined after the year start (mid-year), who earns every day up to today.</summary>
    <Theory>
    <InlineData(False, 3)>
    <InlineData(True, -1)>
    Public Sub Check47WeekWithDate_EachDayFromYearStartOrMidYearJoining(ByVal joinedMidYear As Boolean, ByVal daysStored As Integer)
        Dim mon As Date = LastMonday()
        ' The mid-year joiner joined 5 days before last Monday, after the year start; the other
        ' joined long before it.
        SeedPerson(If(joinedMidYear, Sql(mon.AddDays(-5)), "2020-01-01"))
        ' Year start 361 days before Monday: Monday to Wednesday are 361 to 363 days in, and
        ' Thursday, at 364, drops out.
        Exec("UPDATE tblLeaveYearStart SET StartDate = @p0", Sql(mon.AddDays(-361)))
        Dim conId As Integer = SeedContract(40)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.ReprocessEarnHoliday(emp, conId, mon, branch), job.ErrorLog)

        ' -1 stands for every day from last Monday through today, which is only known at run time.
        If daysStored < 0 Then daysStored = CInt((Date.Today - mon).TotalDays) + 1
        Assert.Equal(CLng(daysStored), CLng(Scalar("SELECT COUNT(*) FROM tblEmpEarnHour WHERE Emp_Id = @p0 AND ConEarnHours = @p1", emp, Day40h)))
        ' The week takes at most 7 days of 0.615, while the balance takes all of them; 3 days give
        ' 1.845 to both.
        Near({Math.Min(daysStored, 7) * Day40h, daysStored * Day40h}, {Week(mon.AddDays(6))(2), Balance()(1)})
        If Not joinedMidYear Then Assert.Null(Day(mon.AddDays(3)))
    End Sub

    ''' <summary>Without an employee contract, ReprocessEarnHoliday caps the days' earned hours at the
    ''' branch contract spread over its days of operation: 37 hours over 5 days is 0.797 a day, so
    ''' from Wednesday the week may hold 5 x 0.797 = 3.985.</summary>
    <Fact>
    Public Sub ReprocessEarnHoliday_BranchContractCapsTheRestOfTheWeek()
        SeedPerson(maxContract:=37)
        Dim wed As Date = LastMonday().AddDays(2)
        SeedDay(wed, 2.0, 0)
        SeedDay(wed.AddDays(1), 1.5, 0)
        SeedDay(wed.AddDays(2), 1.0, 0)
        SeedDay(wed.AddDays(3), 1.0, 0.9)
        SeedWeek(LastMonday().AddDays(6), 0, 5.5, 0.9)
        SeedBalance(5.5, 0.9)
        Dim job As New clsDeductTHourEHour(1)

        ' conId 0 with no employee contract brings in the branch cap: 37 x 60 / 5 = 444 minutes a
        ' day, which earns 0.797.
        Assert.True(job.ReprocessEarnHoliday(emp, 0, wed, branch), job.ErrorLog)

        Near({2.0, 2.0}, Day(wed))
        Near({1.5, 1.5}, Day(wed.AddDays(1)))
        ' Contracted values follow earned ones until the cap. Wednesday gets 2.0 and Thursday 1.5,
        ' making 3.5 so far. Friday gets only 3.985 - 3.5 = 0.485. Saturday gets 0, and its old
        ' 0.9 is dropped.
        Near({1.0, 0.485}, Day(wed.AddDays(2)))
        Near({1.0, 0}, Day(wed.AddDays(3)))
        Near({0, 5.5, 3.985}, Week(LastMonday().AddDays(6)))
        Near({5.5, 3.985}, Balance())
    End Sub

    ''' <summary>The week a date falls in starts on the account's first day of the week; a date on that
    ''' day starts its own week. The date is last week's Thursday.</summary>
    <Theory>
    <InlineData("Thursday", 6)>
    <InlineData("Friday", 0)>
    Public Sub WeekEnd_FollowsTheFirstDayOfTheWeek(ByVal firstDay As String, ByVal weekEndDaysAfter As Integer)
        SeedPerson()
        ' With Thursday as first day, last Thursday starts its own week, ending 6 days on. With
        ' Friday, Thursday is the last day, so it is its own week end.
        Exec("UPDATE tblAccountSettings SET FirstDayOfWeek = @p0", firstDay)
        SeedContract(40)
        Dim thu As Date = LastMonday().AddDays(3)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.StoreContractedEarnHours(emp, thu, branch, ""), job.ErrorLog)

        Assert.Equal(thu.AddDays(weekEndDaysAfter), CDate(Scalar("SELECT WeekEnd FROM tblEmpWeekTotal WHERE Emp_Id = @p0", emp)))
        Near({0, 0, Day40h}, Week(thu.AddDays(weekEndDaysAfter)))
    End Sub

    ''' <summary>The week holding the leave-year start (here last Wednesday) is split: Monday and
    ''' Tuesday are keyed by Tuesday and stay out of the new year's balance.</summary>
    <Theory>
    <InlineData(1, 1, False)>
    <InlineData(3, 6, True)>
    Public Sub StoreContractedEarnHours_SplitsTheWeekAtTheYearStart(ByVal dayOffset As Integer, ByVal weekEndOffset As Integer, ByVal inBalance As Boolean)
        SeedPerson()
        Dim mon As Date = LastMonday()
        ' Year start on last Wednesday. Tuesday (offset 1) falls in the old-year part keyed by
        ' Tuesday, and Thursday (offset 3) in the part keyed by Sunday.
        Exec("UPDATE tblLeaveYearStart SET StartDate = @p0", Sql(mon.AddDays(2)))
        SeedContract(40)
        Dim job As New clsDeductTHourEHour(1)

        Assert.True(job.StoreContractedEarnHours(emp, mon.AddDays(dayOffset), branch, ""), job.ErrorLog)

        Near({0, 0, Day40h}, Week(mon.AddDays(weekEndOffset)))
        If inBalance Then Near({0, Day40h}, Balance()) Else Assert.Null(Balance())
    End Sub

    <Fact>
    Public Sub DeductTotalHoursEarnHour_WithoutAFirstDayOfWeekChangesNothing()
        ' No SeedSettings, so there are no account settings and hence no first day of the week.
        branch = SeedBranch()
        emp = SeedEmployee(branch)
        Dim thu As Date = LastMonday().AddDays(3)
        Dim attId As Integer = SeedAttendance(thu, 1, shiftActual:=480)
        SeedWeek(LastMonday().AddDays(6), 2000, 0, 0)
        Dim job As New clsDeductTHourEHour(1)

        ' The job returns False without flagging an error, and the week minutes and the shift row
        ' are untouched.
        Assert.False(job.DeductTotalHoursEarnHour(emp, attId, thu, ""))

        Assert.False(job.ErrorFlag)
        Near({2000, 0, 0}, Week(LastMonday().AddDays(6)))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblShAttTotalHours WHERE AttReg_Id = @p0", attId)))
    End Sub

    <Fact>
    Public Sub DeductVariTotalHoursEarnHour_WithoutALeaveYearFailsBeforeTouchingEarnedHours()
        SeedPerson()
        ' Without a leave year the job fails before any change, and the day keeps 0.862 and 0.615.
        Exec("DELETE FROM tblLeaveYearStart")
        Dim wed As Date = LastMonday().AddDays(2)
        Dim attId As Integer = SeedAttendance(wed, 1, variTotal:=480)
        SeedDay(wed, 0.862, 0.615)
        Dim job As New clsDeductTHourEHour(1)

        Assert.False(job.DeductVariTotalHoursEarnHour(emp, attId, wed, ""))

        Assert.True(job.ErrorFlag)
        Assert.StartsWith("DeductVariTotalHoursEarnHour :GetYearStartDate :GetYearStartDetails : no leave year start", job.ErrorLog)
        Near({0.862, 0.615}, Day(wed))
    End Sub
End Class

''' <summary>clsReCalculateEL.ReCalculate for a region, through Employee.GetEmployeeRegionWise and
''' HolidayHours.GetRegionELPByBranch.</summary>
Public Class RecalculateEarnedHoursTests
    Inherits DbTest

    <Fact>
    Public Sub ReCalculate_StoresContractedEarnedHoursForTheRegionsLeaveAndOffDays()
        SeedSettings()
        ' Year start 100 days back, as in SeedPerson.
        Exec("UPDATE tblLeaveYearStart SET StartDate = @p0", Date.Today.AddDays(-100).ToString("yyyy-MM-dd"))
        Dim region As Integer = 4
        Dim branch As Integer = SeedBranch()
        Exec("UPDATE tblBranch SET Region_Id = @p0 WHERE Id = @p1", region, branch)
        Dim emp As Integer = SeedEmployee(branch)
        ' Second employee in a fresh branch that is not tied to the region; it must get nothing.
        Dim other As Integer = SeedEmployee(SeedBranch())
        Dim role As Long = Exec("INSERT INTO tblJobRole (Name, HHAllowed) VALUES ('Staff', 1)")
        ' No WHERE clause: every employee gets the role, so only the region decides who is
        ' processed.
        Exec("UPDATE tblEmployee SET JobRole_Id = @p0", role)
        Exec("INSERT INTO tblContractedHours (Emp_Id, Hours, FromDate, ToDate) VALUES (@p0, 40, '2000-01-01', '2099-12-31'), (@p1, 40, '2000-01-01', '2099-12-31')", emp, other)
        ' Same last-Monday arithmetic as EarnedHoursTests.LastMonday, which is private to that
        ' class.
        Dim mon As Date = Date.Today.AddDays(-((CInt(Date.Today.DayOfWeek) + 6) Mod 7) - 7)
        ' The region's earn-leave rates apply from last Monday, covering the seeded days.
        Exec("INSERT INTO tblRegionEarnLeave (Region_Id, EarnLeavePersentage, WorkingHours, FromDate) VALUES (@p0, 12.07, 7.5, @p1)", region, mon.ToString("yyyy-MM-dd"))
        Exec("INSERT INTO tblEarnLeaveSystem (Branch_Id, EarnLeave_Percentage, Working_Hour, FromDate) VALUES (@p0, 12.07, 7.5, '2000-01-01')", branch)
        ' Each entry is the employee, the day offset from last Monday and the attendance status;
        ' only the first two belong to the region's employee.
        For Each d As Object() In {New Object() {emp, 1, 5}, New Object() {emp, 2, 3}, New Object() {other, 1, 5}}
            Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, @p1, @p2, @p3)", d(0), mon.AddDays(CInt(d(1))).ToString("yyyy-MM-dd"), d(2), branch)
        Next
        ' Both days hold an old 0.5, already counted in the week and the balance.
        Exec("INSERT INTO tblEmpEarnHour (Emp_Id, AttDate, EarnedHour, ConEarnHours) VALUES (@p0, @p1, 0, 0.5), (@p0, @p2, 0, 0.5)", emp, mon.AddDays(1).ToString("yyyy-MM-dd"), mon.AddDays(2).ToString("yyyy-MM-dd"))
        Exec("INSERT INTO tblEmpWeekTotal (Emp_Id, WeekEnd, TotalHour, TotalEarnHours, ConEarnHour) VALUES (@p0, @p1, 0, 0, 1)", emp, mon.AddDays(6).ToString("yyyy-MM-dd"))
        Exec("INSERT INTO tblEmpEarnLeave (Emp_Id, TotalEarns_Hours, TotalConEarn_Hours) VALUES (@p0, 0, 1)", emp)
        Dim job As New clsReCalculateEL(1)

        Assert.True(job.ReCalculate(region), job.ErrorLog)
        ' A second run must give the same result: the days are rewritten, not added again.
        Assert.True(job.ReCalculate(region), job.ErrorLog)

        Dim days As DataTable = Rows("SELECT AttDate, ConEarnHours FROM tblEmpEarnHour WHERE Emp_Id = @p0 ORDER BY AttDate", emp)
        Assert.Equal({mon.AddDays(1), mon.AddDays(2)}, days.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))).ToArray())
        Assert.All(days.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(0.615, CDbl(r(1)), 3))
        ' Week and balance hold 2 x 0.615 = 1.23. The old 1.0 from the two 0.5 days is replaced,
        ' and the second run does not double it.
        Assert.Equal(1.23, CDbl(Scalar("SELECT ConEarnHour FROM tblEmpWeekTotal WHERE Emp_Id = @p0", emp)), 3)
        Assert.Equal(1.23, CDbl(Scalar("SELECT TotalConEarn_Hours FROM tblEmpEarnLeave WHERE Emp_Id = @p0", emp)), 3)
        ' The employee outside the region gets no rows, even with a contract and an attendance
        ' day.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblEmpEarnHour WHERE Emp_Id = @p0", other)))
    End Sub
End Class
