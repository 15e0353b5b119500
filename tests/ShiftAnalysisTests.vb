''' <summary>Seeding shared by the shift-analysis tests: register rows and stored time records.</summary>
Public MustInherit Class ShiftAnalysisBase
    Inherits DbTest

    ''' <summary>
    ''' The register date of every test here; SeedTimeRecord always writes it as the record date,
    ''' and Stamp prefixes it to bare HH:mm times.
    ''' </summary>
    Protected Const Day As String = "2026-03-02"

    ''' <summary>
    ''' Exec's result is taken as the new register id; every row is seeded with AttStatus 1.
    ''' </summary>
    Protected Shared Function SeedRegister(ByVal empId As Integer, ByVal branchId As Integer, Optional ByVal attDate As String = Day) As Integer
        Return CInt(Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id) VALUES (@p0, @p1, 1, @p2)", empId, attDate, branchId))
    End Function

    ''' <summary>A time record of the day; times as HH:mm, or yyyy-MM-dd HH:mm for another day.</summary>
    Protected Shared Sub SeedTimeRecord(ByVal empId As Integer, ByVal attRegId As Integer, ByVal branchId As Integer, ByVal inTime As String, ByVal outTime As String, Optional ByVal shiftId As Integer = 0, Optional ByVal defaulter As Integer = 0)
        ' The Date column is always Day, whatever date the register row has, so a test on another
        ' date inserts its time record by hand.
        Exec("INSERT INTO tblTimeRecord (Employee_id, AttReg_Id, Shift_id, Date, InTime, OutTime, Defaulter, Branch_ID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
             empId, attRegId, shiftId, Day, Stamp(inTime), Stamp(outTime), defaulter, branchId)
    End Sub

    Private Shared Function Stamp(ByVal t As String) As String
        ' A five-character value is HH:mm and gets Day in front, so 08:55 becomes 2026-03-02
        ' 08:55; a full 16-character stamp such as 2026-03-03 02:00 passes through unchanged.
        Return If(t.Length = 5, Day & " " & t, t)
    End Function

    ''' <summary>A branch variable shift that no one is allocated to.</summary>
    Protected Shared Function SeedBranchShift(ByVal branchId As Integer, ByVal inTime As String, ByVal outTime As String) As Integer
        ' Shift times sit on the 1900-01-01 base date, the same form the hand-built shift tables
        ' in the AnalysisData tests use.
        Return CInt(Exec("INSERT INTO tblShift (Name, Branch_Id, InTime, OutTime, PlusDay) VALUES ('Branch', @p0, CONCAT('1900-01-01 ', @p1), CONCAT('1900-01-01 ', @p2), 0)", branchId, inTime, outTime))
    End Function

    ''' <summary>Shift time records of the register row: ShiftId, TIn, TOut (yyyy-MM-dd HH:mm), Defaulter, id.</summary>
    Protected Shared Function ShiftRecords(ByVal attRegId As Integer) As DataTable
        ' Formatting to minutes makes the times comparable as text; ordering by InTime makes
        ' Rows(0) the earliest shift record and Rows(1) the next.
        Return Rows("SELECT ShiftId, DATE_FORMAT(InTime, '%Y-%m-%d %H:%i') AS TIn, DATE_FORMAT(OutTime, '%Y-%m-%d %H:%i') AS TOut, Defaulter, id FROM tblShiftTimeRecord WHERE AttReg_Id = @p0 ORDER BY InTime", attRegId)
    End Function

    Protected Shared Function Hours(ByVal attRegId As Integer) As DataTable
        ' Column order matters: the aux-branch test compares the whole ItemArray as ActualHours,
        ' BreakHours, DeductedHour.
        Return Rows("SELECT ActualHours, BreakHours, DeductedHour FROM tblShAttTotalHours WHERE AttReg_Id = @p0", attRegId)
    End Function
End Class

''' <summary>
''' clsShiftAnalysis: the time records of one attendance register row matched to the employee's
''' shifts, stored as shift time records with their breaks, then the hours.
''' </summary>
Public Class ShiftAnalysisTests
    Inherits ShiftAnalysisBase

    <Fact>
    Public Sub ShiftAnalysisTM_MergesRecordsIntoShiftWithBreakAndHours()
        SeedSettings()
        ' With Deduction_Status 1 the expected DeductedHour is ActualHours less BreakHours.
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1")
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        Dim s As Integer = SeedShift(b, e, "09:00", "17:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        ' The 30-minute gap between these two records is expected to become a break inside one
        ' shift record, not a second record.
        SeedTimeRecord(e, a, b, "08:55", "12:00")
        SeedTimeRecord(e, a, b, "12:30", "17:10")

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 0)
        ' ErrorLog is the assertion message, so a failed run shows what the class logged.
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(s, CInt(st.Rows(0)("ShiftId")))
        Assert.Equal(Day & " 08:55", CStr(st.Rows(0)("TIn")))
        Assert.Equal(Day & " 17:10", CStr(st.Rows(0)("TOut")))
        Assert.Equal(0, CInt(st.Rows(0)("Defaulter")))
        Dim br As DataTable = Rows("SELECT DATE_FORMAT(BreakOut, '%H:%i') AS BO, DATE_FORMAT(BreakIn, '%H:%i') AS BI FROM tblBreakTimeRecord WHERE ShiftTR_Id = @p0", st.Rows(0)("id"))
        Assert.Equal(1, br.Rows.Count)
        Assert.Equal("12:00", CStr(br.Rows(0)("BO")))
        Assert.Equal("12:30", CStr(br.Rows(0)("BI")))
        Dim h As DataTable = Hours(a)
        ' 08:55 to 17:10 is 495 minutes; the 12:00-12:30 break is 30, leaving 465 deducted.
        Assert.Equal(495.0, CDbl(h.Rows(0)("ActualHours")))
        Assert.Equal(30.0, CDbl(h.Rows(0)("BreakHours")))
        Assert.Equal(465.0, CDbl(h.Rows(0)("DeductedHour")))
    End Sub

    <Fact>
    Public Sub AnalysisData_StoresLeftoverRecordAgainstGivenShift()
        SeedSettings()
        Dim b As Integer = SeedBranch()
        ' PWOSFlag 1 leaves the evening records out of ShiftAnalysisTM, so only the day record
        ' exists when AnalysisData is called.
        Exec("UPDATE tblBranch SET PWOSFlag = 1")
        Dim e As Integer = SeedEmployee(b)
        SeedShift(b, e, "09:00", "17:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "17:00")
        SeedTimeRecord(e, a, b, "18:00", "19:00")
        SeedTimeRecord(e, a, b, "19:30", "21:00")
        ' AnalysisData is later called on this same instance because it works on the records
        ' ShiftAnalysisTM loaded; a fresh instance fails, as a later test shows.
        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)
        Assert.Equal(1, ShiftRecords(a).Rows.Count)

        ' The evening records are left over (PWOS 1); hand them an evening shift as the allocation reader gives it.
        Dim sh As New DataTable
        For Each c As String In {"ShiftId", "PlusDay"}
            sh.Columns.Add(c, GetType(Integer))
        Next
        For Each c As String In {"StartDate", "EndDate", "SInTime", "SOutTime"}
            sh.Columns.Add(c, GetType(Date))
        Next
        ' Shift 77 is not seeded in tblShift; its id is expected to be stored exactly as handed
        ' in, with the 18:00-21:00 window covering both evening records.
        sh.Rows.Add(77, 0, CDate("2026-03-01"), CDate("2026-03-31"), CDate("1900-01-01 18:00"), CDate("1900-01-01 21:00"))
        Dim stored As New DataTable
        ' The table of stored records is passed with its columns but no rows.
        stored.Columns.Add("id") : stored.Columns.Add("Date", GetType(Date)) : stored.Columns.Add("InTime", GetType(Date)) : stored.Columns.Add("OutTime", GetType(Date))
        Assert.True(sa.AnalysisData(sh.Select(), False, 60, 60, sh, stored, b), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(2, st.Rows.Count)
        Assert.Equal(77, CInt(st.Rows(1)("ShiftId")))
        Assert.Equal(Day & " 18:00", CStr(st.Rows(1)("TIn")))
        Assert.Equal(Day & " 21:00", CStr(st.Rows(1)("TOut")))
        ' The gap between the 19:00 out and the 19:30 in becomes the break of the new evening
        ' record.
        Assert.Equal("19:00-19:30", CStr(Scalar("SELECT CONCAT(DATE_FORMAT(BreakOut, '%H:%i'), '-', DATE_FORMAT(BreakIn, '%H:%i')) FROM tblBreakTimeRecord WHERE ShiftTR_Id = @p0", st.Rows(1)("id"))))
    End Sub

    <Fact>
    Public Sub AnalysisData_BeforeShiftAnalysisTM_FailsWithNoRecordsLoaded()
        ' Nothing is seeded: the point is the call order, not the data.
        Dim sa As New clsShiftAnalysis(1, 1, CDate(Day), 1, 1, "Process", 0)
        Dim sh As New DataTable
        sh.Columns.Add("ShiftId", GetType(Integer)) : sh.Columns.Add("InTime", GetType(Date)) : sh.Columns.Add("OutTime", GetType(Date)) : sh.Columns.Add("PlusDay", GetType(Integer))
        sh.Rows.Add(1, CDate("1900-01-01 09:00"), CDate("1900-01-01 17:00"), 0)

        ' Without a prior ShiftAnalysisTM no records are loaded, so the call returns False, sets
        ' ErrorFlag and logs under its own name.
        Assert.False(sa.AnalysisData(sh.Select(), True, 60, 60, sh, New DataTable, 1))
        Assert.True(sa.ErrorFlag)
        Assert.StartsWith("AnalysisData :", sa.ErrorLog)
    End Sub

    ''' <summary>The out time must fall from the shift end to OutSlot (60) minutes after it, else the record is a defaulter (9).</summary>
    <Theory>
    <InlineData("17:30", 0)>
    <InlineData("16:30", 9)>
    <InlineData("18:30", 9)>
    Public Sub ShiftAnalysisTM_OutTimeOutsideShiftEndAndOutSlotIsDefaulter(ByVal outTime As String, ByVal defaulter As Integer)
        SeedSettings()
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        SeedShift(b, e, "09:00", "17:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        ' The 08:10 in, 50 minutes before the start, is stored as punched in every case, so only
        ' the out decides Defaulter: 17:30 lies in 17:00-18:00 and gives 0, while 16:30 and 18:30
        ' fall outside and give 9.
        SeedTimeRecord(e, a, b, "08:10", outTime)

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(Day & " 08:10", CStr(st.Rows(0)("TIn")))
        Assert.Equal(defaulter, CInt(st.Rows(0)("Defaulter")))
    End Sub

    ''' <summary>
    ''' With rounding on, in and out times are moved to the shift: inside the grace minutes to the shift
    ''' time, later ins up to the next 15 minutes, earlier outs down to the last 15 minutes.
    ''' </summary>
    <Theory>
    <InlineData("08:45", "17:20", 480)>
    <InlineData("09:04", "16:57", 480)>
    <InlineData("09:10", "16:50", 450)>
    Public Sub ShiftAnalysisTM_RoundsInAndOutTimesToShift(ByVal inTime As String, ByVal outTime As String, ByVal deducted As Double)
        SeedSettings()
        ' Round_Status 1 turns rounding on; the branch settings give 15-minute steps, ins rounded
        ' up, outs rounded down, and five grace minutes on each side.
        Exec("UPDATE tblAccountSettings SET Round_Status = 1")
        Dim b As Integer = SeedBranch()
        Exec("UPDATE tblBranch SET InTimeRoundOff = 15, OutTimeRoundOff = 15, InTimeRoundOffStatus = 'Upper', OutTimeRoundOffStatus = 'Lower', InGraceTime = 5, OutGraceTime = 5, EarlyLateGrace = 30")
        Dim e As Integer = SeedEmployee(b)
        SeedShift(b, e, "09:00", "17:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        ' Each case is one record with no break: 08:45-17:20 and 09:04-16:57 both land on
        ' 09:00-17:00 for 480 minutes, while 09:10 goes up to 09:15 and 16:50 down to 16:45,
        ' giving 450.
        SeedTimeRecord(e, a, b, inTime, outTime)

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 0)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Assert.Equal(deducted, CDbl(Hours(a).Rows(0)("DeductedHour")))
    End Sub

    <Fact>
    Public Sub ShiftAnalysisTM_NightShiftRunsIntoNextDay()
        SeedSettings()
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        Dim s As Integer = SeedShift(b, e, "22:00", "06:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        ' The record runs past midnight into 2026-03-03, written as a full stamp because Stamp
        ' only prefixes Day to bare times.
        SeedTimeRecord(e, a, b, "21:50", "2026-03-03 02:00")
        ' This record lies wholly on the next day yet belongs to Day's register; it is expected to
        ' join the same 22:00-06:00 shift record.
        SeedTimeRecord(e, a, b, "2026-03-03 02:30", "2026-03-03 06:05")

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(s, CInt(st.Rows(0)("ShiftId")))
        Assert.Equal(Day & " 21:50", CStr(st.Rows(0)("TIn")))
        ' The stored out keeps the next day's date: 06:05, five minutes past the shift end.
        Assert.Equal("2026-03-03 06:05", CStr(st.Rows(0)("TOut")))
        Assert.Equal(0, CInt(st.Rows(0)("Defaulter")))
        ' The break keeps full dates too, since both its ends fall on 2026-03-03.
        Assert.Equal("2026-03-03 02:00 2026-03-03 02:30", CStr(Scalar("SELECT CONCAT(DATE_FORMAT(BreakOut, '%Y-%m-%d %H:%i'), ' ', DATE_FORMAT(BreakIn, '%Y-%m-%d %H:%i')) FROM tblBreakTimeRecord WHERE ShiftTR_Id = @p0", st.Rows(0)("id"))))
        ' No hours row is expected from this run.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblShAttTotalHours")))
    End Sub

    <Fact>
    Public Sub ShiftAnalysisTM_NoAllocatedShift_StoresEachRecordUnderBranchShift()
        SeedSettings()
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        Dim bs As Integer = SeedBranchShift(b, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b)
        ' Both records carry the branch shift in Shift_id; the first also has Defaulter 8, which
        ' is expected to be copied to its shift record.
        SeedTimeRecord(e, a, b, "09:05", "12:00", bs, 8)
        SeedTimeRecord(e, a, b, "12:30", "17:00", bs, 0)

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        ' Without an allocation the records are not merged: each becomes its own shift record
        ' under bs.
        Assert.Equal(2, st.Rows.Count)
        Assert.Equal(bs, CInt(st.Rows(0)("ShiftId")))
        Assert.Equal(Day & " 09:05", CStr(st.Rows(0)("TIn")))
        Assert.Equal(8, CInt(st.Rows(0)("Defaulter")))
        Assert.Equal(Day & " 17:00", CStr(st.Rows(1)("TOut")))
        ' With two separate shift records there is no gap inside a record, so no break row is
        ' written.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblBreakTimeRecord")))
    End Sub

    ''' <summary>Records left after the allocated shift go to the branch shifts: always with PWOS 0, only without an allocation with PWOS 2, never with PWOS 1.</summary>
    <Theory>
    <InlineData(0, 2)>
    <InlineData(1, 1)>
    <InlineData(2, 1)>
    Public Sub ShiftAnalysisTM_LeftoverRecordsFollowBranchPWOSFlag(ByVal pwos As Integer, ByVal count As Integer)
        SeedSettings()
        Dim b As Integer = SeedBranch()
        ' PWOS 0 also stores the evening record under its branch shift, giving two shift records;
        ' PWOS 1 and 2 leave it out because an allocated shift exists.
        Exec("UPDATE tblBranch SET PWOSFlag = @p0", pwos)
        Dim e As Integer = SeedEmployee(b)
        SeedShift(b, e, "09:00", "17:00", "2026-03-01", "2026-03-31")
        Dim evening As Integer = SeedBranchShift(b, "18:00", "22:00")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "17:00")
        ' The evening record names its branch shift directly and does not overlap the 09:00-17:00
        ' allocation.
        SeedTimeRecord(e, a, b, "18:00", "21:00", evening)

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(count, st.Rows.Count)
        ' Only when it is stored is the evening record the second row by InTime.
        If count = 2 Then Assert.Equal(evening, CInt(st.Rows(1)("ShiftId")))
    End Sub

    <Fact>
    Public Sub ShiftAnalysisTM_ReprocessUpdatesStoredShiftRecordAndHours()
        SeedSettings()
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1")
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        SeedShift(b, e, "09:00", "17:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "17:00")
        Dim first As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Process", 0)
        Assert.True(first.ShiftAnalysisTM(), first.ErrorLog)
        ' The out time is changed after the first run, so the second run must pick up the new
        ' value.
        Exec("UPDATE tblTimeRecord SET OutTime = @p0", Day & " 17:30")

        ' Reprocess is expected to update the existing shift record and hours row in place: one
        ' row each, and 09:00-17:30 gives 510 minutes.
        Dim again As New clsShiftAnalysis(1, e, CDate(Day), b, a, "Reprocess", 0)
        Assert.True(again.ShiftAnalysisTM(), again.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(Day & " 17:30", CStr(st.Rows(0)("TOut")))
        Dim h As DataTable = Hours(a)
        Assert.Equal(1, h.Rows.Count)
        Assert.Equal(510.0, CDbl(h.Rows(0)("ActualHours")))
    End Sub

    ''' <summary>Account 232 without an allocated shift takes the branch's shift for the weekday (2026-03-02 is a Monday).</summary>
    <Theory>
    <InlineData("Monday", 1)>
    <InlineData("Tuesday", 0)>
    Public Sub ShiftAnalysisTM_Account232_UsesBranchShiftOfTheWeekday(ByVal dayName As String, ByVal count As Integer)
        SeedSettings()
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        Dim bs As Integer = SeedBranchShift(b, "09:00", "17:00")
        ' IsWPShift is set to 0 on every row of tblShift.
        Exec("UPDATE tblShift SET IsWPShift = 0")
        ' tblBranchDayShift links a weekday name to the branch shift; only the Monday row matches
        ' Day, so the Tuesday case stores no shift record.
        Exec("INSERT INTO tblBranchDayShift (Branch_Id, DayName, Shift_Id) VALUES (@p0, @p1, @p2)", b, dayName, bs)
        Dim a As Integer = SeedRegister(e, b)
        ' The 09:10-16:50 record sits inside the branch shift's 09:00-17:00 window.
        SeedTimeRecord(e, a, b, "09:10", "16:50", bs)

        Dim sa As New clsShiftAnalysis(232, e, CDate(Day), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Assert.Equal(count, ShiftRecords(a).Rows.Count)
    End Sub

    <Fact>
    Public Sub ShiftAnalysisTM_DateBeforeCutOff_ReadsRecordsWithoutBranchFilter()
        SeedSettings()
        Dim b As Integer = SeedBranch(0, "2013-01-01")
        Dim e As Integer = SeedEmployee(b, "2013-01-01")
        Dim s As Integer = SeedShift(b, e, "09:00", "17:00", "2013-07-01", "2013-07-31")
        Dim a As Integer = SeedRegister(e, b, "2013-07-01")
        ' Inserted by hand because SeedTimeRecord always uses Day; AttReg_Id is 0, so the record
        ' is not tied to register a, yet it is expected to be picked up for it.
        Exec("INSERT INTO tblTimeRecord (Employee_id, AttReg_Id, Date, InTime, OutTime, Branch_ID) VALUES (@p0, 0, '2013-07-01', '2013-07-01 09:00', '2013-07-01 17:00', @p1)", e, b)

        ' The run date is the 2013 date, not Day.
        Dim sa As New clsShiftAnalysis(1, e, CDate("2013-07-01"), b, a, "Process", 1)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(s, CInt(st.Rows(0)("ShiftId")))
        ' The stored out time keeps the record's own 2013 date.
        Assert.Equal("2013-07-01 17:00", CStr(st.Rows(0)("TOut")))
    End Sub

    ''' <summary>Run for an aux branch, the shift record keeps the first punch's branch; its break is found and taken off.</summary>
    <Fact>
    Public Sub ShiftAnalysisTM_AuxBranchRun_StoresBreakOnTheShiftRecord()
        SeedSettings()
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1")
        Dim b As Integer = SeedBranch()
        Dim aux As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        SeedShift(b, e, "08:00", "16:00", "2026-03-01", "2026-03-31")
        Dim a As Integer = SeedRegister(e, b)
        ' The first record is at the home branch b and the second at aux, while the run below is
        ' made for aux.
        SeedTimeRecord(e, a, b, "07:45", "11:30")
        SeedTimeRecord(e, a, aux, "12:30", "16:20")

        Dim sa As New clsShiftAnalysis(1, e, CDate(Day), aux, a, "Process", 0)
        Assert.True(sa.ShiftAnalysisTM(), sa.ErrorLog)

        ' The break is expected on the single shift record even though its two ends come from
        ' records of different branches.
        Assert.Equal(Day & " 11:30-12:30", CStr(Scalar("SELECT CONCAT(DATE_FORMAT(BreakOut, '%Y-%m-%d %H:%i'), '-', DATE_FORMAT(BreakIn, '%H:%i')) FROM tblBreakTimeRecord WHERE ShiftTR_Id = @p0", ShiftRecords(a).Rows(0)("id"))))
        ' 07:45 to 16:20 is 515 minutes; the 11:30-12:30 break is 60, leaving 455 deducted.
        Assert.Equal({515.0, 60, 455}, Hours(a).Rows(0).ItemArray.Select(Function(v) Convert.ToDouble(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ShiftAnalysisTM_UnknownEmployee_FailsAndLogsInvalidBranch()
        SeedSettings()
        ' Only settings are seeded, so employee 999 has no branch; account 7 is passed so the log
        ' row can be matched to this run.
        Dim sa As New clsShiftAnalysis(7, 999, CDate(Day), 1, 1, "Process", 0)

        Assert.False(sa.ShiftAnalysisTM())
        Dim log As DataTable = Rows("SELECT AccountId, Message FROM tblErrorLog")
        Assert.Equal(7, CInt(log.Rows(0)("AccountId")))
        ' The message names the employee id inside quotes.
        Assert.Contains("EmployeeId='999' Error : Invalid Branch", CStr(log.Rows(0)("Message")))
    End Sub
End Class

''' <summary>
''' clsManualShiftAnalysis: a day's time records (stored ones, or hand-entered ones sent as JSON)
''' matched to shifts; stored as shift time records with hours, or totalled and returned as JSON.
''' </summary>
Public Class ManualShiftAnalysisTests
    Inherits ShiftAnalysisBase

    ''' <summary>One day as the screen sends it: TimeRecord entries hold in, in-next-day, out, out-next-day at positions 3-6.</summary>
    Private Shared Function DayJson(ByVal empId As Integer, ByVal attId As Integer, ByVal branchId As Integer, ByVal dmy As String, ByVal changeStatus As Integer, ParamArray pairs As String()) As String
        ' Each pair is in, in-next-day, out, out-next-day joined by commas; it becomes an entry
        ' keyed from 1 with three leading zeros, so 09:00,0,12:00,0 turns into
        ' "1":[0,0,0,"09:00",0,"12:00",0].
        Dim tr As New List(Of String)
        For i As Integer = 0 To pairs.Length - 1
            Dim p As String() = pairs(i).Split(","c)
            tr.Add("""" & (i + 1) & """:[0,0,0,""" & p(0) & """," & p(1) & ",""" & p(2) & """," & p(3) & "]")
        Next
        ' Status is always P and the date goes as dd-MM-yyyy; in the weekly test the day with
        ' ChangeStatus 1 is the one reported.
        Return "{""EmpId"":" & empId & ",""AttId"":" & attId & ",""Status"":""P"",""BranchId"":" & branchId & ",""Date"":""" & dmy & """,""ChangeStatus"":" & changeStatus & ",""TimeRecord"":{" & String.Join(",", tr) & "}}"
    End Function

    Private Shared Function Setup(ByRef b As Integer, ByRef e As Integer, ByVal inTime As String, ByVal outTime As String) As Integer
        SeedSettings()
        Exec("UPDATE tblAccountSettings SET Deduction_Status = 1")
        b = SeedBranch()
        e = SeedEmployee(b)
        ' The allocation runs from 2026-01-01 to 2027-01-31, wide enough for the year-end night
        ' case whose out falls on 2027-01-01.
        Return SeedShift(b, e, inTime, outTime, "2026-01-01", "2027-01-31")
    End Function

    <Fact>
    Public Sub ManualShiftAnalysisTM_RebuildsShiftRecordAndHours()
        Dim b, e As Integer
        Dim s As Integer = Setup(b, e, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "13:00")
        SeedTimeRecord(e, a, b, "13:45", "17:00")
        ' A leftover shift record under ShiftId 5 is planted first; Reprocess is expected to
        ' replace it, leaving one record under s.
        Exec("INSERT INTO tblShiftTimeRecord (Employee_id, AttReg_Id, ShiftId, Date) VALUES (@p0, @p1, 5, @p2)", e, a, Day)

        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(m.ManualShiftAnalysisTM(e, CDate(Day), b, a, "Reprocess"), m.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(s, CInt(st.Rows(0)("ShiftId")))
        Assert.Equal(Day & " 09:00", CStr(st.Rows(0)("TIn")))
        Assert.Equal(Day & " 17:00", CStr(st.Rows(0)("TOut")))
        Assert.Equal("13:00-13:45", CStr(Scalar("SELECT CONCAT(DATE_FORMAT(BreakOut, '%H:%i'), '-', DATE_FORMAT(BreakIn, '%H:%i')) FROM tblBreakTimeRecord WHERE ShiftTR_Id = @p0", st.Rows(0)("id"))))
        Dim h As DataTable = Hours(a)
        Assert.Equal(480.0, CDbl(h.Rows(0)("ActualHours")))
        Assert.Equal(45.0, CDbl(h.Rows(0)("BreakHours")))
        ' 09:00 to 17:00 is 480 minutes; the 13:00-13:45 break is 45, leaving 435.
        Assert.Equal(435.0, CDbl(h.Rows(0)("DeductedHour")))
    End Sub

    ''' <summary>A night shift's last record, punched in the next shift's early window, is no part of that shift.</summary>
    <Fact>
    Public Sub ManualShiftAnalysisTM_LeavesOutARecordOfTheNightBefore()
        Dim b, e As Integer
        Setup(b, e, "22:00", "06:00")
        ' A second allocation, only for Day, starts at 06:30, right after the night shift's 06:00
        ' end.
        Dim s As Integer = SeedShift(b, e, "06:30", "14:30", Day, Day)
        Dim a As Integer = SeedRegister(e, b)
        ' 05:40-06:00 closes the night before and is expected to be left out, so the only record
        ' stored is the 06:30 one under s.
        SeedTimeRecord(e, a, b, "05:40", "06:00")
        SeedTimeRecord(e, a, b, "06:30", "14:30")

        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(m.ManualShiftAnalysisTM(e, CDate(Day), b, a, "Reprocess"), m.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(s, CInt(st.Rows(0)("ShiftId")))
        Assert.Equal(Day & " 06:30", CStr(st.Rows(0)("TIn")))
    End Sub

    <Fact>
    Public Sub ManualShiftAnalysisTMShift_StoresShiftRecordAndShiftHours()
        Dim b, e As Integer
        Setup(b, e, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "08:50", "17:05")

        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(m.ManualShiftAnalysisTMShift(e, CDate(Day), b, a, "Reprocess"), m.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(1, st.Rows.Count)
        ' The in time is stored as punched; 08:50 to 17:05 is 495 minutes.
        Assert.Equal(Day & " 08:50", CStr(st.Rows(0)("TIn")))
        Assert.Equal(495.0, CDbl(Hours(a).Rows(0)("ActualHours")))
    End Sub

    ''' <summary>A day at two branches in Process mode stores each branch's own hours once.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ManualShiftAnalysis_ProcessTwoBranchDay_StoresEachBranchOnce(ByVal byShift As Boolean)
        Dim b, e As Integer
        Setup(b, e, "09:00", "13:00")
        Dim b2 As Integer = SeedBranch()
        ' The second branch has its own afternoon allocation, so each record matches a shift at
        ' its own branch.
        SeedShift(b2, e, "13:30", "16:30", "2026-01-01", "2027-01-31")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "13:00")
        SeedTimeRecord(e, a, b2, "13:30", "16:30")

        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(If(byShift, m.ManualShiftAnalysisTMShift(e, CDate(Day), b, a, "Process"), m.ManualShiftAnalysisTM(e, CDate(Day), b, a, "Process")), m.ErrorLog)

        Dim h As DataTable = Rows("SELECT Branch_Id, ActualHours FROM tblShAttTotalHours WHERE AttReg_Id = @p0 ORDER BY Branch_Id", a)
        ' Rows flatten to branch, hours, branch, hours: 09:00-13:00 gives 240 at b and 13:30-16:30
        ' gives 180 at b2, each stored once.
        Assert.Equal({CDbl(b), 240, b2, 180}, h.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray).Select(Function(v) Convert.ToDouble(v)).ToArray())
    End Sub

    <Fact>
    Public Sub AnalysisData_StoresRecordsLeftAfterManualAnalysis()
        Dim b, e As Integer
        Setup(b, e, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "17:00")
        ' Shift id 0 and Defaulter 8; this record matches no allocated shift and is left over
        ' after the first call.
        SeedTimeRecord(e, a, b, "19:00", "20:00", 0, 8)
        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(m.ManualShiftAnalysisTM(e, CDate(Day), b, a, "Process"), m.ErrorLog)
        Assert.Equal(1, ShiftRecords(a).Rows.Count)

        ' 19:00-20:00 matched no shift; hand it a branch shift as the variable-shift reader gives it.
        Dim sh As New DataTable
        sh.Columns.Add("ShiftId", GetType(Integer)) : sh.Columns.Add("InTime", GetType(Date)) : sh.Columns.Add("OutTime", GetType(Date)) : sh.Columns.Add("PlusDay", GetType(Integer))
        sh.Rows.Add(66, CDate("1900-01-01 18:30"), CDate("1900-01-01 22:00"), 0)
        ' The manual AnalysisData takes the branch, employee, date and register itself; the record
        ' is expected to be stored with ShiftId 0, not 66, keeping its Defaulter 8.
        Assert.True(m.AnalysisData(sh.Select(), True, 60, 60, sh, b, e, CDate(Day), a), m.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(2, st.Rows.Count)
        Assert.Equal(0, CInt(st.Rows(1)("ShiftId")))
        Assert.Equal(Day & " 19:00", CStr(st.Rows(1)("TIn")))
        Assert.Equal(8, CInt(st.Rows(1)("Defaulter")))
    End Sub

    <Fact>
    Public Sub ManualShiftAnalysisTM_NoAllocatedShift_StoresEachRecordUnderBranchShift()
        SeedSettings()
        Dim b As Integer = SeedBranch()
        Dim e As Integer = SeedEmployee(b)
        Dim bs As Integer = SeedBranchShift(b, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b)
        SeedTimeRecord(e, a, b, "09:00", "12:00", bs)
        ' The 17:20 out is stored as punched, and each record stays separate with no break.
        SeedTimeRecord(e, a, b, "12:30", "17:20", bs)

        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(m.ManualShiftAnalysisTM(e, CDate(Day), b, a, "Process"), m.ErrorLog)

        Dim st As DataTable = ShiftRecords(a)
        Assert.Equal(2, st.Rows.Count)
        Assert.Equal(bs, CInt(st.Rows(1)("ShiftId")))
        Assert.Equal(Day & " 17:20", CStr(st.Rows(1)("TOut")))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblBreakTimeRecord")))
    End Sub

    <Fact>
    Public Sub ManualShiftAnalysisTM_DateBeforeCutOff_UsesPassedBranchAndBranchShift()
        SeedSettings()
        Dim b As Integer = SeedBranch(0, "2013-01-01")
        Dim e As Integer = SeedEmployee(b, "2013-01-01")
        Dim bs As Integer = SeedBranchShift(b, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b, "2013-07-01")
        ' The 2013 record names bs as its shift.
        Exec("INSERT INTO tblTimeRecord (Employee_id, AttReg_Id, Shift_id, Date, InTime, OutTime, Branch_ID) VALUES (@p0, @p1, @p2, '2013-07-01', '2013-07-01 09:00', '2013-07-01 17:00', @p3)", e, a, bs, b)

        Dim m As New clsManualShiftAnalysis(1)
        Assert.True(m.ManualShiftAnalysisTM(e, CDate("2013-07-01"), b, a, "Process"), m.ErrorLog)

        ' Branch_ID is read too, since the stored branch is expected to be the one passed in.
        Dim st As DataTable = Rows("SELECT ShiftId, Branch_ID FROM tblShiftTimeRecord WHERE AttReg_Id = @p0", a)
        Assert.Equal(1, st.Rows.Count)
        Assert.Equal(bs, CInt(st.Rows(0)("ShiftId")))
        Assert.Equal(b, CInt(st.Rows(0)("Branch_ID")))
    End Sub

    <Fact>
    Public Sub DailyRunningTotal_ReturnsDayTotalAndBranchHours()
        Dim b, e As Integer
        Setup(b, e, "09:00", "17:00")
        Dim a As Integer = SeedRegister(e, b)
        Dim other As Integer = SeedEmployee(b)
        Dim oa As Integer = SeedRegister(other, b)
        ' Another employee's hours at the same branch; the expected BranchHours 12:00 equals this
        ' day's 08:00 plus its 240 DeductedHour minutes, not its 300 ActualHours.
        Exec("INSERT INTO tblShAttTotalHours (AttReg_Id, Branch_Id, ActualHours, DeductedHour, IsDefault) VALUES (@p0, @p1, 300, 240, 0)", oa, b)

        Dim m As New clsManualShiftAnalysis(1)
        ' The expected TotalHours 08:00 spans 09:00 to 17:00, and TotalBreak stays 00:00 despite
        ' the 12:00-12:30 gap.
        Dim json As String = m.DailyRunningTotal("[" & DayJson(e, a, b, "02-03-2026", 0, "09:00,0,12:00,0", "12:30,0,17:00,0") & "]")

        Assert.Equal("{""EmpId"":""" & e & """,""AttRegId"":""" & a & """,""AttDate"":""2026-03-02"",""TotalHours"":""08:00"",""TotalBreak"":""00:00"",""BranchHours"":""12:00""}", json)
    End Sub

    <Fact>
    Public Sub DailyRunningTotal_OfTwoDays_ReturnsTheLastDay()
        Dim b, e As Integer
        Setup(b, e, "09:00", "17:00")
        Dim a1 As Integer = SeedRegister(e, b, "2026-03-02")
        Dim a2 As Integer = SeedRegister(e, b, "2026-03-03")

        Dim m As New clsManualShiftAnalysis(1)
        ' With two days the JSON describes only the last one: 09:00-13:00 gives 04:00, and
        ' BranchHours is 04:00 too, so the first day's eight hours are not added.
        Dim json As String = m.DailyRunningTotal("[" & DayJson(e, a1, b, "02-03-2026", 0, "09:00,0,17:00,0") & "," & DayJson(e, a2, b, "03-03-2026", 0, "09:00,0,13:00,0") & "]")

        Assert.Equal("{""EmpId"":""" & e & """,""AttRegId"":""" & a2 & """,""AttDate"":""2026-03-03"",""TotalHours"":""04:00"",""TotalBreak"":""00:00"",""BranchHours"":""04:00""}", json)
    End Sub

    <Fact>
    Public Sub WeeklyRunningTotal_ReturnsChangedDayAndWeekHours()
        Dim b, e As Integer
        Setup(b, e, "09:00", "17:00")
        Dim a1 As Integer = SeedRegister(e, b, "2026-03-02")
        Dim a2 As Integer = SeedRegister(e, b, "2026-03-03")

        Dim m As New clsManualShiftAnalysis(1)
        ' The first day's second pair has an in of 99:99; the second day has ChangeStatus 1 and is
        ' the one reported. It runs 09:00 to 16:00 for 07:00, and WeekHours 15:00 adds the first
        ' day's 08:00, so the 99:99 pair adds nothing.
        Dim json As String = m.WeeklyRunningTotal("[" & DayJson(e, a1, b, "02-03-2026", 0, "09:00,0,17:00,0", "99:99,0,18:00,0") & "," & DayJson(e, a2, b, "03-03-2026", 1, "09:00,0,13:00,0", "13:30,0,16:00,0") & "]")

        Assert.Equal("{""EmpId"":""" & e & """,""AttRegId"":""" & a2 & """,""AttDate"":""2026-03-03"",""TotalHours"":""07:00"",""TotalBreak"":""00:00"",""WeekHours"":""15:00""}", json)
    End Sub

    ''' <summary>A night pair's out time moves to the next day, across a month end and a year end too.</summary>
    <Theory>
    <InlineData("02-03-2026", "22:00,0,06:00,1", "08:00")>
    <InlineData("31-03-2026", "22:00,0,06:00,1", "08:00")>
    <InlineData("31-12-2026", "22:00,0,06:00,1", "08:00")>
    <InlineData("02-03-2026", "01:00,1,05:30,1", "04:30")>
    Public Sub DailyRunningTotal_NightShiftOutOnNextDay(ByVal dmy As String, ByVal pair As String, ByVal total As String)
        Dim b, e As Integer
        Setup(b, e, "22:00", "06:00")

        Dim m As New clsManualShiftAnalysis(1)
        ' Register id 1 is passed without seeding and only the total is checked: 22:00 with the
        ' out flagged next day gives 08:00 even from 31-03 and 31-12, and with both flagged next
        ' day 01:00-05:30 gives 04:30.
        Dim json As String = m.DailyRunningTotal("[" & DayJson(e, 1, b, dmy, 0, pair) & "]")

        Assert.Contains("""TotalHours"":""" & total & """", json)
    End Sub

    <Fact>
    Public Sub DailyRunningTotal_BadJson_ReturnsEmptyWithError()
        Dim m As New clsManualShiftAnalysis(1)

        ' Truncated JSON gives an empty string, sets ErrorFlag and logs under the method's name.
        Assert.Equal(String.Empty, m.DailyRunningTotal("[{""EmpId"":"))
        Assert.True(m.ErrorFlag)
        Assert.StartsWith("DailyRunningTotal :", m.ErrorLog)
    End Sub
End Class
