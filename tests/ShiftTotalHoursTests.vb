''' <summary>
''' clsShiftTotalHoursProcess: the total-hours jobs on seeded shift time records, and the late,
''' early, break, midnight and notification rules they rest on.
''' </summary>
Public Class ShiftTotalHoursTests
    Inherits DbTest

    ''' <summary>
    ''' Day is the default date for SeedRegister and SeedShTR. Tests join it with " HH:mm" to build
    ''' clock times that D can parse, so every record falls in the week ending 7 June that WeekTotal
    ''' reads.
    ''' </summary>
    Private Const Day As String = "2026-06-03"   ' a Wednesday; the week runs Monday 1 to Sunday 7 June

    ''' <summary>
    ''' D accepts only a bare date or a date with hours and minutes, read with the invariant
    ''' culture. Any other shape makes ParseExact throw, so a mistyped time in a test fails loudly
    ''' instead of shifting a total.
    ''' </summary>
    Private Shared Function D(ByVal text As String) As Date
        Return Date.ParseExact(text, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
    End Function

    ''' <summary>Settings in deduct mode, a branch, an employee and a 09:00-17:00 shift with Late and Early rules (5-30 min: 15).</summary>
    Private Shared Function Setup(Optional ByVal inTime As String = "09:00", Optional ByVal outTime As String = "17:00") As Integer()
        ' Deduction_Status 1 puts the account in deduct mode. The round-mode test sets it back to
        ' 0, which is how it isolates rounding from late and early deductions.
        SeedSettings()
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1")
        Dim branchId As Integer = SeedBranch()
        Dim empId As Integer = SeedEmployee(branchId)
        ' The shift is allocated for the whole of June, so it covers Day and every date in the
        ' tests' week.
        Dim shiftId As Integer = SeedShift(branchId, empId, inTime, outTime, "2026-06-01", "2026-06-30")
        ' The shift's Deduction_Id links it to the rules seeded next under the same number 7.
        ' Without this link the 5-30 bands would belong to no shift.
        Exec("UPDATE tblShift SET Deduction_Id = 7 WHERE Id = @p0", shiftId)
        ' Each band maps a lateness or earliness in minutes to a fixed deduction. From the tests,
        ' 10, 12 and 20 minutes each take 15, while exactly 5 takes none, so the lower bound is
        ' open.
        SeedRule(7, 5, 30, "Late", 15)
        SeedRule(7, 5, 30, "Early", 15)
        ' The order is fixed: index 0 is the branch, 1 the employee and 2 the shift. SeedShTR
        ' reads the array in this order, so a test can pass {otherBranch, emp, shift} to put a
        ' record at another branch.
        Return {branchId, empId, shiftId}
    End Function

    Private Shared Sub SeedRule(ByVal dedId As Integer, ByVal upFrom As Integer, ByVal upTo As Integer, ByVal type As String, ByVal mins As Integer)
        Exec("INSERT INTO tblDeductionRule (Deduction_Id, UpFrom, UpTo, Rule_Type, Deduction_In_Min) VALUES (@p0, @p1, @p2, @p3, @p4)", dedId, upFrom, upTo, type, mins)
    End Sub

    Private Shared Function SeedRegister(ByVal empId As Integer, ByVal branchId As Integer, Optional ByVal day As String = Day) As Integer
        ' Exec's result is used as the new row's id. The register is seeded with AttStatus 1 at
        ' the given branch.
        Return CInt(Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, @p1, 1, @p2)", empId, day, branchId))
    End Function

    ''' <summary>
    ''' ids supplies employee, shift and branch from the Setup order. Times are full date-time
    ''' strings, so a record can end on the next day, as in the midnight test.
    ''' </summary>
    Private Shared Function SeedShTR(ByVal ids As Integer(), ByVal attRegId As Integer, ByVal inTime As String, ByVal outTime As String, Optional ByVal day As String = Day) As Integer
        Return CInt(Exec("INSERT INTO tblShiftTimeRecord (Employee_id, AttReg_Id, ShiftId, Date, InTime, OutTime, Branch_ID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                         ids(1), attRegId, ids(2), day, inTime, outTime, ids(0)))
    End Function

    ''' <summary>
    ''' The break is tied to one shift time record, not to the register. A break on one record of a
    ''' multi-record day still counts toward the day's total.
    ''' </summary>
    Private Shared Sub SeedBreak(ByVal shTrId As Integer, ByVal outTime As String, ByVal inTime As String)
        Exec("INSERT INTO tblBreakTimeRecord (ShiftTR_Id, BreakOut, BreakIn) VALUES (@p0, @p1, @p2)", shTrId, outTime, inTime)
    End Sub

    ''' <summary>ActualHours, Late_DeHours, Early_DeHours, DeductedHour, BreakHours, IsDefault of the register row.</summary>
    Private Shared Function Totals(ByVal attRegId As Integer) As Double()
        ' Exactly one total row per register is expected here. Tests with several branches query
        ' tblShAttTotalHours themselves instead of calling this.
        Dim dt As DataTable = Rows("SELECT ActualHours, Late_DeHours, Early_DeHours, DeductedHour, BreakHours, IsDefault FROM tblShAttTotalHours WHERE AttReg_Id = @p0", attRegId)
        Assert.Equal(1, dt.Rows.Count)
        ' Every column, IsDefault included, is turned into a Double, so assertions compare one
        ' numeric array in the column order of the SELECT.
        Return dt.Rows(0).ItemArray.Select(Function(v) Convert.ToDouble(v)).ToArray()
    End Function

    Private Shared Function WeekTotal(ByVal empId As Integer, ByVal column As String) As Double
        ' The week end is fixed to Sunday 7 June, so this reads only the week containing Day. A
        ' caller passes the column name to read, such as TotalHour or ConEarnHour.
        Return Convert.ToDouble(Scalar("SELECT " & column & " FROM tblEmpWeekTotal WHERE Emp_Id = @p0 AND WeekEnd = '2026-06-07'", empId))
    End Function

    ''' <summary>An approver (designation 2, who approves designation 1) for the seeded employee; returns the approver's id.</summary>
    Private Shared Function SeedApprover(ByVal empId As Integer, ByVal branchId As Integer) As Integer
        ' The employee gets designation 1 and the rule makes designation 2 its approver. The
        ' approver is then found by designation, not by a direct link to the employee.
        Exec("UPDATE tblEmployee SET Designation_Id = 1 WHERE Id = @p0", empId)
        Exec("INSERT INTO tblNotiApprovalRule (Designation_Id, AppDesignation_Id) VALUES (1, 2)")
        ' The approver is a second employee at the same branch. Its new id is returned so tests
        ' can match it against EmpId in tblNotification and RequestFor in tblLateEarlyAction.
        Return CInt(Exec("INSERT INTO tblEmployee (Emp_Code, FirstName, LastName, Branch_Id, Designation_Id, Email) VALUES ('M1', 'Max', 'Boss', @p0, 2, 'boss@example.test')", branchId))
    End Function

    ' ------------------------------------------------------------------ the jobs

    <Fact>
    Public Sub ProcessEmployeeHours_StoresActualDeductedAndBreakMinutes()
        Dim ids As Integer() = Setup()
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        ' The record runs 09:12 to 16:40, which is 12 minutes late and 20 minutes early against
        ' the 09:00-17:00 shift.
        Dim trId As Integer = SeedShTR(ids, attRegId, Day & " 09:12", Day & " 16:40")
        SeedBreak(trId, Day & " 12:00", Day & " 12:30")

        Dim process As New clsShiftTotalHoursProcess(1)
        ' The last argument is 0 here and in most calls. The round-mode test passes 1.
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)

        ' 09:12-16:40 is 448 raw; late 12 and early 20 each take 15, leaving 09:27-16:25 = 418, less the 30 break.
        Assert.Equal({448.0, 15, 15, 388, 30, 0}, Totals(attRegId))
        ' The week's TotalHour takes the day's DeductedHour of 388, not the 448 actual minutes.
        Assert.Equal(388.0, WeekTotal(ids(1), "TotalHour"))
    End Sub

    <Fact>
    Public Sub ProcessEmployeeHoursShift_AddsRecordsOfOneBranchAndTakesOffBreaks()
        Dim ids As Integer() = Setup()
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        Dim trId As Integer = SeedShTR(ids, attRegId, Day & " 09:00", Day & " 12:00")
        ' The second record at 13:00 is 240 minutes after the shift start, so it sits outside the
        ' 5-30 band either way.
        SeedShTR(ids, attRegId, Day & " 13:00", Day & " 17:00")
        SeedBreak(trId, Day & " 10:00", Day & " 10:15")

        Dim process As New clsShiftTotalHoursProcess(1)
        ' Unlike ProcessEmployeeHours, this entry point takes no trailing number argument.
        Assert.True(process.ProcessEmployeeHoursShift(ids(1), attRegId, ids(0), D(Day), "Process"), process.ErrorLog)

        ' 180 + 240 worked, no late/early deduction on this path, the 15-minute break taken off.
        Assert.Equal({420.0, 0, 0, 405, 15, 0}, Totals(attRegId))
        ' The week again receives the deducted figure: 420 - 15 = 405.
        Assert.Equal(405.0, WeekTotal(ids(1), "TotalHour"))
    End Sub

    <Fact>
    Public Sub ProcessHours_VariableShiftCountsActualHoursAsDefault()
        Dim ids As Integer() = Setup()
        ' Renaming the shift to Variable is enough to switch it to actual-hours handling. No other
        ' column is changed.
        Exec("UPDATE tblShift SET Name = 'Variable' WHERE Id = @p0", ids(2))
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 09:12", Day & " 16:40")

        ' The caller loads the records and hands them to ProcessHours, which works from that table
        ' rather than reading the records itself.
        Dim records As DataTable = New FENROTODataHelper(1).GetShTRByAIDEIdPDate(attRegId, ids(1), D(Day))
        Dim process As New clsShiftTotalHoursProcess(1)
        Assert.True(process.ProcessHours(ids(1), attRegId, records, D(Day), "Reprocess", ids(0), 1), process.ErrorLog)

        ' A Variable shift is neither deducted nor given breaks; the week counts its actual minutes.
        Assert.Equal({448.0, 0, 0, 0, 0, 1}, Totals(attRegId))
        ' With IsDefault 1 the week total equals ActualHours, 448, while DeductedHour stays 0.
        Assert.Equal(448.0, WeekTotal(ids(1), "TotalHour"))
    End Sub

    <Fact>
    Public Sub ProcessHoursShift_WritesOneRowPerBranch()
        Dim ids As Integer() = Setup()
        Dim branch2 As Integer = SeedBranch()
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 08:00", Day & " 12:00")
        ' The second record is inserted by hand because SeedShTR always takes the branch from the
        ' ids array. This one is at branch2.
        Exec("INSERT INTO tblShiftTimeRecord (Employee_id, AttReg_Id, ShiftId, Date, InTime, OutTime, Branch_ID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
             ids(1), attRegId, ids(2), Day, Day & " 13:00", Day & " 15:30", branch2)

        ' The loader is given D(Day) and a 1900-01-01 date. The records it returns span both
        ' branches, since two total rows come out.
        Dim records As DataTable = New FENROTODataHelper(1).GetShTRByAttIdEmpId(attRegId, ids(1), D(Day), New Date(1900, 1, 1))
        Dim process As New clsShiftTotalHoursProcess(1)
        Assert.True(process.ProcessHoursShift(ids(1), attRegId, records, D(Day), "Process", ids(0)), process.ErrorLog)

        Dim dt As DataTable = Rows("SELECT Branch_Id, ActualHours, DeductedHour FROM tblShAttTotalHours WHERE AttReg_Id = @p0 ORDER BY Branch_Id", attRegId)
        Assert.Equal(2, dt.Rows.Count)
        ' Each branch keeps its own minutes: branch 1 has 08:00-12:00 = 240. The 08:00 clock-in,
        ' an hour before the shift, takes no deduction here.
        Assert.Equal({CDbl(ids(0)), 240, 240}, dt.Rows(0).ItemArray.Select(Function(v) Convert.ToDouble(v)).ToArray())
        Assert.Equal({CDbl(branch2), 150, 150}, dt.Rows(1).ItemArray.Select(Function(v) Convert.ToDouble(v)).ToArray())
        ' The week sums both branches: 240 + 150 = 390.
        Assert.Equal(390.0, WeekTotal(ids(1), "TotalHour"))
    End Sub

    ''' <summary>A record without clock-out at another branch, between two records of one branch, takes none of that branch's hours.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ProcessEmployeeHours_AnUnclosedRecordAtAnotherBranchTakesNoHours(ByVal byShift As Boolean)
        Dim ids As Integer() = Setup()
        Dim branch2 As Integer = SeedBranch()
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 09:00", Day & " 12:00")
        ' An OutTime of 1900-01-01 00:00 is how these tests seed a record that has no clock-out.
        SeedShTR({branch2, ids(1), ids(2)}, attRegId, Day & " 12:15", "1900-01-01 00:00")
        SeedShTR(ids, attRegId, Day & " 13:00", Day & " 17:00")

        Dim process As New clsShiftTotalHoursProcess(1)
        ' Both entry points run on the same data, so the unclosed record is shown to be skipped by
        ' each of them.
        Dim ok As Boolean = If(byShift, process.ProcessEmployeeHoursShift(ids(1), attRegId, ids(0), D(Day), "Process"), process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0))
        Assert.True(ok, process.ErrorLog)

        Dim dt As DataTable = Rows("SELECT Branch_Id, ActualHours, DeductedHour FROM tblShAttTotalHours WHERE AttReg_Id = @p0", attRegId)
        ' Flattening every row into one array of exactly three values proves only branch 1 has a
        ' total row. Its 420 is 180 + 240, untouched by the 12:15-to-13:00 gap or the open record.
        Assert.Equal({CDbl(ids(0)), 420, 420}, dt.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray).Select(Function(v) Convert.ToDouble(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ProcessEmployeeHours_KeepsARowForEachBranchOfTheDay()
        Dim ids As Integer() = Setup()
        Dim branch2 As Integer = SeedBranch()
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 08:00", Day & " 12:00")
        ' Two closed records at two branches give two total rows, in contrast to the unclosed case
        ' above.
        SeedShTR({branch2, ids(1), ids(2)}, attRegId, Day & " 13:00", Day & " 17:00")

        Dim process As New clsShiftTotalHoursProcess(1)
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)

        Dim dt As DataTable = Rows("SELECT Branch_Id, ActualHours FROM tblShAttTotalHours WHERE AttReg_Id = @p0 ORDER BY Branch_Id", attRegId)
        ' The ORDER BY pairs each branch id with its minutes: 08:00-12:00 and 13:00-17:00 give 240
        ' each.
        Assert.Equal({CDbl(ids(0)), 240, branch2, 240}, dt.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray).Select(Function(v) Convert.ToDouble(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ProcessHoursRunning_ReturnsPaidAndUnpaidMinutes()
        Dim ids As Integer() = Setup()
        ' The break rule covers 360-600 worked minutes with 0 paid and 30 unpaid break minutes.
        ' The day's 448 falls inside that range.
        Exec("INSERT INTO tblBreakRule (FromEmpHourWork, ToEmpHourWork, Paid, UnPaid) VALUES (360, 600, 0, 30)")
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 09:12", Day & " 16:40")

        Dim records As DataTable = New FENROTODataHelper(1).GetShTRByAttIdEmpId(attRegId, ids(1), D(Day), New Date(1900, 1, 1))
        Dim process As New clsShiftTotalHoursProcess(1)
        ' ProcessHoursRunning returns a two-element string array, paid minutes then unpaid break
        ' minutes, both as whole numbers. The assertion here checks the values; it does not read
        ' tblShAttTotalHours.
        Dim result As String() = process.ProcessHoursRunning(records, ids(1), attRegId, D(Day), ids(0))

        ' 448 raw minutes pick the 30-minute unpaid band; 09:27-16:25 after deductions is 418, 388 paid.
        Assert.Equal({"388", "30"}, result)
    End Sub

    ''' <summary>A later record whose lateness matches no band keeps its clock-in: the earlier record's deduction is not applied again.</summary>
    <Fact>
    Public Sub ProcessHoursRunning_ALaterRecordOutsideTheBandsTakesNoDeduction()
        Dim ids As Integer() = Setup()
        ' A rule from 0 to 600 with no paid or unpaid minutes keeps the break part at 0, so the
        ' result shows only the late handling.
        Exec("INSERT INTO tblBreakRule (FromEmpHourWork, ToEmpHourWork, Paid, UnPaid) VALUES (0, 600, 0, 0)")
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 09:20", Day & " 12:00")
        ' The 13:00 record is 240 minutes after the 09:00 start, far past the 30-minute band.
        SeedShTR(ids, attRegId, Day & " 13:00", Day & " 17:00")

        Dim records As DataTable = New FENROTODataHelper(1).GetShTRByAttIdEmpId(attRegId, ids(1), D(Day), New Date(1900, 1, 1))
        ' If the first record's 15 were applied again, 13:00 would become 13:15 and the total
        ' would drop to 145 + 225 = 370.
        Dim result As String() = New clsShiftTotalHoursProcess(1).ProcessHoursRunning(records, ids(1), attRegId, D(Day), ids(0))

        ' 09:20 is 20 late and takes 15, leaving 09:35-12:00 = 145; 13:00 lies outside every band, so 13:00-17:00 = 240.
        Assert.Equal({"385", "0"}, result)
    End Sub

    <Fact>
    Public Sub StoreEmpEHDateWise_InsertsThenAddsToDayWeekAndBalance()
        SeedSettings()
        Dim empId As Integer = SeedEmployee(SeedBranch())
        Dim process As New clsShiftTotalHoursProcess(1)
        ' The final argument is the week end, Sunday 7 June, which selects the tblEmpWeekTotal row
        ' that gets updated.
        Assert.True(process.StoreEmpEHDateWise(empId, D(Day), 2.5, D(Day & " 17:00"), "Process", D("2026-06-07")), process.ErrorLog)
        ' The second call for the same day adds 1.25 to the existing row instead of replacing it,
        ' which is why the total reaches 3.75.
        Assert.True(process.StoreEmpEHDateWise(empId, D(Day), 1.25, D(Day & " 18:00"), "Process", D("2026-06-07")), process.ErrorLog)

        ' The same 3.75 must show up at day, week and balance level, so every level is added to on
        ' both calls.
        Assert.Equal(3.75, Convert.ToDouble(Scalar("SELECT EarnedHour FROM tblEmpEarnHour WHERE Emp_Id = @p0 AND AttDate = @p1", empId, Day)))
        Assert.Equal(3.75, WeekTotal(empId, "TotalEarnHours"))
        Assert.Equal(3.75, Convert.ToDouble(Scalar("SELECT TotalEarns_Hours FROM tblEmpEarnLeave WHERE Emp_Id = @p0", empId)))
    End Sub

    <Fact>
    Public Sub StoreEmpConEHDateWise_AddsWithoutContractToDayWeekAndBalance()
        SeedSettings()
        Dim empId As Integer = SeedEmployee(SeedBranch())
        ' Each con-earn level starts at 1.5, so the 0.75 below must be added. A plain overwrite
        ' would leave 0.75 instead of 2.25.
        Exec("INSERT INTO tblEmpEarnHour (Emp_Id, AttDate, EarnedHour, ConEarnHours) VALUES (@p0, @p1, 2, 1.5)", empId, Day)
        Exec("INSERT INTO tblEmpWeekTotal (Emp_Id, WeekEnd, ConEarnHour) VALUES (@p0, '2026-06-07', 1.5)", empId)
        Exec("INSERT INTO tblEmpEarnLeave (Emp_Id, TotalEarns_Hours, TotalConEarn_Hours) VALUES (@p0, 2, 1.5)", empId)

        Dim process As New clsShiftTotalHoursProcess(1)
        ' The final argument is 0 here, and the week end is again 7 June.
        Assert.True(process.StoreEmpConEHDateWise(empId, D(Day), 0.75, "Process", D("2026-06-07"), 0), process.ErrorLog)

        ' Only the ConEarnHours columns are checked. The seeded EarnedHour and TotalEarns_Hours of
        ' 2 are not asserted.
        Assert.Equal(2.25, Convert.ToDouble(Scalar("SELECT ConEarnHours FROM tblEmpEarnHour WHERE Emp_Id = @p0", empId)))
        Assert.Equal(2.25, WeekTotal(empId, "ConEarnHour"))
        Assert.Equal(2.25, Convert.ToDouble(Scalar("SELECT TotalConEarn_Hours FROM tblEmpEarnLeave WHERE Emp_Id = @p0", empId)))
    End Sub

    <Fact>
    Public Sub ReporcessAttDate_EarnsOnlyTheMinutesStillShortOfTheBranchContract()
        SeedSettings()
        Dim branchId As Integer = SeedBranch()
        ' 40 contract hours is 2400 minutes for the week.
        Exec("UPDATE tblBranch SET MaxContractHours = 40 WHERE Id = @p0", branchId)
        Dim empId As Integer = SeedEmployee(branchId)
        ' Monday to Thursday 480 each and Friday 180: 2100 before Sunday; Sunday itself 480.
        For Each item In {("2026-06-01", 480), ("2026-06-02", 480), ("2026-06-03", 480), ("2026-06-04", 480), ("2026-06-05", 180), ("2026-06-07", 480)}
            ' Each day gets its own register and a total row whose ActualHours and DeductedHour
            ' are both the day's minutes. No shift or time record is needed for this path.
            Dim regId As Integer = SeedRegister(empId, branchId, item.Item1)
            Exec("INSERT INTO tblShAttTotalHours (AttReg_Id, Branch_Id, ActualHours, DeductedHour) VALUES (@p0, @p1, @p2, @p2)", regId, branchId, item.Item2)
        Next
        ' The earn-hour row for Sunday and the balance row already exist, so ReporcessAttDate
        ' updates them with the con-earn figure checked below.
        Exec("INSERT INTO tblEmpEarnHour (Emp_Id, AttDate) VALUES (@p0, '2026-06-07')", empId)
        Exec("INSERT INTO tblEmpEarnLeave (Emp_Id) VALUES (@p0)", empId)

        Dim process As New clsShiftTotalHoursProcess(1)
        ' The arguments are the employee, the date to reprocess, the mode, a processing time, the
        ' week's Monday and Sunday, and the branch whose MaxContractHours is used.
        Assert.True(process.ReporcessAttDate(empId, D("2026-06-07"), "Process", D("2026-06-07 17:00"), D("2026-06-01"), D("2026-06-07"), branchId), process.ErrorLog)

        ' 2400 - 2100 = 300 minutes earn: 300 * 5.6 / 60 / 52 = 0.538.
        Assert.Equal(0.538, Convert.ToDouble(Scalar("SELECT ConEarnHours FROM tblEmpEarnHour WHERE Emp_Id = @p0", empId)))
        ' Earning all of Sunday's 480 would give 480 * 5.6 / 60 / 52 ≈ 0.862. The 0.538 shows
        ' Sunday is capped at the 300 minutes still short of 2400.
        Assert.Equal(0.538, Convert.ToDouble(Scalar("SELECT TotalConEarn_Hours FROM tblEmpEarnLeave WHERE Emp_Id = @p0", empId)))
    End Sub

    <Fact>
    Public Sub GetNotify_Account232_StoresNotificationAndActionAndMailsTheApprover()
        SeedSettings()
        Dim branchId As Integer = SeedBranch()
        Dim empId As Integer = SeedEmployee(branchId)
        Dim attRegId As Integer = SeedRegister(empId, branchId)
        ' The account number passed to the constructor changes the notification behaviour. Account
        ' 232 writes late messages with a time and is the account whose calls are asserted to
        ' mail.
        Dim process As New clsShiftTotalHoursProcess(232)
        Using sink As New MailSink
            ' The arguments are the register, the recipient (99), the employee's name and code,
            ' the branch name and code, the date, the action-URL key, the employee, flag 1, the
            ' branch, the mail address and the clock time.
            Assert.True(process.getNotify(attRegId, 99, "Ann Lee", "E1", "Head Office", "B1", D(Day), "ALEFlagReq", empId, 1, branchId, "boss@example.test", D(Day & " 09:12")), process.ErrorLog)
            Dim mail As String = sink.Message()
            ' MailSink captures the outgoing message text, so the subject and the recipient
            ' address can be checked as plain strings.
            Assert.Contains("Subject: Clocked in Late", mail)
            Assert.Contains("boss@example.test", mail)
        End Using

        Dim noti As DataRow = Rows("SELECT Id, URL, Message, REmpId, EmpId, Module, RefId FROM tblNotification").Rows(0)
        ' The message puts name(code) From branch(code) first, then the time as HH:mm and the date
        ' as dd-MM-yyyy.
        Assert.Equal("Ann Lee(E1) From Head Office(B1) has clocked in late at 09:12 on 03-06-2026", CStr(noti("Message")))
        ' The URL is the stored action URL for ALEFlagReq with EmpId, Bid and AttDate appended,
        ' the date again as dd-MM-yyyy.
        Assert.Equal("Attendance/LateEarlyFlagRequest.aspx&EmpId=" & empId & "&Bid=" & branchId & "&AttDate=03-06-2026", CStr(noti("URL")))
        ' REmpId holds the employee the notice is about, EmpId the recipient 99, and RefId the
        ' attendance register.
        Assert.Equal({empId, 99, attRegId}, {CInt(noti("REmpId")), CInt(noti("EmpId")), CInt(noti("RefId"))})
        Dim action As DataRow = Rows("SELECT Noti_Id, AttFlag, RequestFor, Status FROM tblLateEarlyAction WHERE AttRegId = @p0", attRegId).Rows(0)
        ' The action row points back to the notification through Noti_Id, carries flag 1 and the
        ' recipient 99, and starts with Status 0.
        Assert.Equal({CInt(noti("Id")), 1, 99, 0}, action.ItemArray.Select(Function(v) Convert.ToInt32(v)).ToArray())
    End Sub

    ' ------------------------------------------------------------------ the rules

    <Theory>
    <InlineData("09:20", "17:00", 15, 0, 445)>
    <InlineData("09:05", "17:00", 0, 0, 475)>
    <InlineData("09:00", "16:50", 0, 15, 455)>
    Public Sub LateAndEarlyDeduction_MoveTheClockTimesByTheMatchingBand(ByVal clockIn As String, ByVal clockOut As String, ByVal late As Integer, ByVal early As Integer, ByVal deducted As Integer)
        Dim ids As Integer() = Setup()
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        ' Only the clock times vary between cases. Each case uses the same 09:00-17:00 shift and
        ' the 5-30 bands.
        SeedShTR(ids, attRegId, Day & " " & clockIn, Day & " " & clockOut)

        Dim process As New clsShiftTotalHoursProcess(1)
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)

        ' A lateness of exactly 5 sits on the band's open bound and takes no deduction.
        Dim t As Double() = Totals(attRegId)
        ' The deduction is taken off the worked minutes. In the third case, 16:50 is 10 early and
        ' takes 15, so 470 - 15 = 455, which is an effective clock-out of 16:35.
        Assert.Equal({CDbl(late), early, deducted}, {t(1), t(2), t(3)})
    End Sub

    <Theory>
    <InlineData(0, 435, 45)>
    <InlineData(1, 480, 0)>
    Public Sub BreakDeduction_FixedMinimumBreakUnlessTheJobRoleIgnoresBreaks(ByVal ignoreBreak As Integer, ByVal deducted As Integer, ByVal breakMinutes As Integer)
        Dim ids As Integer() = Setup()
        ' MBreakFlag turns on the minimum-break rule, and the shift's MBreakMin sets that minimum
        ' to 45.
        Exec("UPDATE tblAccountSettings SET MBreakFlag = 1")
        Exec("UPDATE tblShift SET MBreakMin = 45 WHERE Id = @p0", ids(2))
        Dim roleId As Long = Exec("INSERT INTO tblJobRole (Name, IgnoreBreak) VALUES ('Driver', @p0)", ignoreBreak)
        ' The job role is linked to the employee, so its IgnoreBreak value decides the outcome for
        ' this employee's day.
        Exec("UPDATE tblEmployee SET JobRole_Id = @p0 WHERE Id = @p1", roleId, ids(1))
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        Dim trId As Integer = SeedShTR(ids, attRegId, Day & " 09:00", Day & " 17:00")
        ' A 30-minute recorded break is seeded, below the 45-minute minimum.
        SeedBreak(trId, Day & " 12:00", Day & " 12:30")

        Dim process As New clsShiftTotalHoursProcess(1)
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)

        ' The 30-minute recorded break is raised to the shift's 45-minute minimum.
        Assert.Equal({480.0, 0, 0, deducted, breakMinutes, 0}, Totals(attRegId))
    End Sub

    <Fact>
    Public Sub ShiftCrossingMidnight_EndsOnTheNextDay()
        ' The shift's times are passed without a date, so the 06:00 end has to be placed on the
        ' day after the 22:00 start.
        Dim ids As Integer() = Setup("22:00", "06:00")
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        ' The clock-out is dated 4 June, one day after the register date.
        SeedShTR(ids, attRegId, Day & " 22:10", "2026-06-04 06:00")

        Dim process As New clsShiftTotalHoursProcess(1)
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)

        ' 22:10 to 06:00 next day is 470; 10 minutes late takes 15, and 06:00 is the shift's end, not early.
        Assert.Equal({470.0, 15, 0, 455, 0, 0}, Totals(attRegId))
    End Sub

    <Fact>
    Public Sub LateClockIn_Account232_FlagsTheRegisterAndNotifiesTheApproverByMail()
        Dim ids As Integer() = Setup()
        ' The approver must exist before processing, because the flagged day is routed to it by
        ' designation.
        Dim approverId As Integer = SeedApprover(ids(1), ids(0))
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        SeedShTR(ids, attRegId, Day & " 09:12", Day & " 17:00")

        Dim process As New clsShiftTotalHoursProcess(232)
        Using sink As New MailSink
            Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)
            ' The mail is sent inside ProcessEmployeeHours, so the sink must be open around that
            ' call.
            Assert.Contains("Subject: Clocked in Late", sink.Message())
        End Using

        ' Late_Early_Status 1 matches flag 1, the late clock-in (12 minutes here). 17:00 is not
        ' early, so no other flag is added.
        Assert.Equal(1, Convert.ToInt32(Scalar("SELECT Late_Early_Status FROM tblAttendanceRegister WHERE id = @p0", attRegId)))
        Assert.Equal(approverId, Convert.ToInt32(Scalar("SELECT EmpId FROM tblNotification WHERE RefId = @p0", attRegId)))
        Assert.Equal(approverId, Convert.ToInt32(Scalar("SELECT RequestFor FROM tblLateEarlyAction WHERE AttRegId = @p0 AND AttFlag = 1", attRegId)))
    End Sub

    <Fact>
    Public Sub EarlyClockOut_Account249_FlagsTheRegisterAndNotifiesWithoutMail()
        Dim ids As Integer() = Setup()
        Dim approverId As Integer = SeedApprover(ids(1), ids(0))
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        ' 16:40 is 20 minutes early, and 09:00 is on time.
        SeedShTR(ids, attRegId, Day & " 09:00", Day & " 16:40")

        Dim process As New clsShiftTotalHoursProcess(249)
        ' Account 249 is used without a MailSink.
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 0), process.ErrorLog)

        ' Status 3 is the flag whose message reads "clocked out Early", as asserted next.
        Assert.Equal(3, Convert.ToInt32(Scalar("SELECT Late_Early_Status FROM tblAttendanceRegister WHERE id = @p0", attRegId)))
        ' For account 249 the early message carries only the date, unlike the account 232 late
        ' messages, which carry a time.
        Assert.Equal("Ann Lee(E1) From Head Office(B1) has clocked out Early 03-06-2026", CStr(Scalar("SELECT Message FROM tblNotification WHERE EmpId = @p0", approverId)))
        Assert.Equal(3, Convert.ToInt32(Scalar("SELECT AttFlag FROM tblLateEarlyAction WHERE AttRegId = @p0 AND RequestFor = @p1", attRegId, approverId)))
    End Sub

    <Fact>
    Public Sub RoundMode_CustomInAndCustomOut_StoreTheRoundedTimesOnTheRecord()
        Dim ids As Integer() = Setup()
        ' With deduction off, the late 09:11 takes no 15-minute band. Rounding alone moves the
        ' times.
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 0, Round_Status = 1")
        ' Both ends round to 15 minutes. CustomIn and Custom select the rounding on clock-in and
        ' clock-out.
        Exec("UPDATE tblBranch SET InTimeRoundOff = 15, OutTimeRoundOff = 15, InTimeRoundOffStatus = 'CustomIn', OutTimeRoundOffStatus = 'Custom' WHERE Id = @p0", ids(0))
        Dim attRegId As Integer = SeedRegister(ids(1), ids(0))
        Dim trId As Integer = SeedShTR(ids, attRegId, Day & " 09:11", Day & " 16:50")

        Dim process As New clsShiftTotalHoursProcess(232)
        ' The trailing argument is 1 here, unlike the other ProcessEmployeeHours calls.
        Assert.True(process.ProcessEmployeeHours(ids(1), attRegId, ids(0), D(Day), "Process", 1), process.ErrorLog)

        ' 09:11 less the 4 grace minutes is 09:07, rounded up to 09:15; 16:50 is rounded down to 16:45.
        Dim tr As DataRow = Rows("SELECT RInTime, ROutTime FROM tblShiftTimeRecord WHERE id = @p0", trId).Rows(0)
        ' The rounded times are stored on the record in RInTime and ROutTime, beside the raw
        ' InTime and OutTime.
        Assert.Equal({D(Day & " 09:15"), D(Day & " 16:45")}, {CDate(tr("RInTime")), CDate(tr("ROutTime"))})
        ' ActualHours uses the raw times, 09:11-16:50 = 459. DeductedHour uses the rounded times,
        ' 09:15-16:45 = 450.
        Assert.Equal({459.0, 0, 0, 450, 0, 0}, Totals(attRegId))
    End Sub

    <Fact>
    Public Sub ClockInWithoutShift_Account250_FlagsTheRegisterAndNotifies()
        SeedSettings()
        ' Only rounding is switched on here; the settings are otherwise left as SeedSettings made
        ' them.
        Exec("UPDATE tblAccountSettings SET Round_Status = 1")
        Dim branchId As Integer = SeedBranch()
        Dim empId As Integer = SeedEmployee(branchId)
        ' The Variable shift is allocated only in July, so nothing covers 3 June.
        Dim shiftId As Integer = SeedShift(branchId, empId, "09:00", "17:00", "2026-07-01", "2026-07-31")
        Exec("UPDATE tblShift SET Name = 'Variable' WHERE Id = @p0", shiftId)
        Dim approverId As Integer = SeedApprover(empId, branchId)
        Dim attRegId As Integer = SeedRegister(empId, branchId)
        ' The record names the July shift even though its date is 3 June.
        SeedShTR({branchId, empId, shiftId}, attRegId, Day & " 09:00", Day & " 17:00")

        Dim process As New clsShiftTotalHoursProcess(250)
        Assert.True(process.ProcessEmployeeHours(empId, attRegId, branchId, D(Day), "Process", 0), process.ErrorLog)

        ' Status 11 is the flag whose message reads "clocked in without Shift".
        Assert.Equal(11, Convert.ToInt32(Scalar("SELECT Late_Early_Status FROM tblAttendanceRegister WHERE id = @p0", attRegId)))
        Assert.Equal("Ann Lee(E1) From Head Office(B1) has clocked in without Shift 03-06-2026", CStr(Scalar("SELECT Message FROM tblNotification WHERE EmpId = @p0", approverId)))
        Assert.Equal(11, Convert.ToInt32(Scalar("SELECT AttFlag FROM tblLateEarlyAction WHERE AttRegId = @p0 AND RequestFor = @p1", attRegId, approverId)))
    End Sub

    <Theory>
    <InlineData(1, 7, "has clocked in Early 03-06-2026")>
    <InlineData(232, 9, "has clocked out Late at 17:40 on 03-06-2026")>
    Public Sub GetNotify_MessageAndActionFollowTheFlag(ByVal account As Integer, ByVal flag As Integer, ByVal text As String)
        SeedSettings()
        Dim branchId As Integer = SeedBranch()
        Dim empId As Integer = SeedEmployee(branchId)
        Dim attRegId As Integer = SeedRegister(empId, branchId)
        Dim process As New clsShiftTotalHoursProcess(account)
        ' The mail address is empty in both cases, and 17:40 is the clock time placed in the
        ' account 232 message.
        Assert.True(process.getNotify(attRegId, 99, "Ann Lee", "E1", "Head Office", "B1", D(Day), "ALEFlagReq", empId, flag, branchId, "", D(Day & " 17:40")), process.ErrorLog)

        ' Account 1 with flag 7 gives "clocked in Early" with only the date. Account 232 with flag
        ' 9 gives "clocked out Late" with the time.
        Assert.Equal("Ann Lee(E1) From Head Office(B1) " & text, CStr(Scalar("SELECT Message FROM tblNotification")))
        Assert.Equal(flag, Convert.ToInt32(Scalar("SELECT AttFlag FROM tblLateEarlyAction WHERE AttRegId = @p0", attRegId)))
    End Sub

    <Fact>
    Public Sub GetNotify_IsNotSentTwiceForTheSameRegisterApproverAndFlag()
        SeedSettings()
        Dim branchId As Integer = SeedBranch()
        Dim empId As Integer = SeedEmployee(branchId)
        Dim attRegId As Integer = SeedRegister(empId, branchId)
        Dim process As New clsShiftTotalHoursProcess(1)
        ' Both calls return True, so a repeat for the same register, recipient and flag is treated
        ' as success rather than an error.
        For i As Integer = 1 To 2
            Assert.True(process.getNotify(attRegId, 99, "Ann Lee", "E1", "Head Office", "B1", D(Day), "ALEFlagReq", empId, 3, branchId, "", D(Day & " 16:40")), process.ErrorLog)
        Next

        ' Exactly one notification and one action row remain after two calls, so the second call
        ' stores nothing.
        Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM tblNotification")))
        Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM tblLateEarlyAction")))
    End Sub

    <Fact>
    Public Sub GetNotify_WithoutActionUrl_FailsAndStoresNothing()
        SeedSettings()
        ' Removing every action URL leaves getNotify nothing to look up for the ALEFlagReq key.
        Exec("DELETE FROM tblActionURL")
        Dim process As New clsShiftTotalHoursProcess(1)
        ' Register 5 and employee 1 are not seeded. The call fails at the URL lookup, and no
        ' notification is stored.
        Assert.False(process.getNotify(5, 99, "Ann Lee", "E1", "Head Office", "B1", D(Day), "ALEFlagReq", 1, 1, 1, "", D(Day & " 09:12")))

        Assert.True(process.ErrorFlag)
        ' ErrorLog names the failing step as a method-colon chain, getNotify then GetActionURL,
        ' followed by the missing key.
        Assert.Equal("getNotify :GetActionURL : no URL for ALEFlagReq", process.ErrorLog)
        Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM tblNotification")))
    End Sub
End Class
