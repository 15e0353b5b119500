''' <summary>
''' FENROTODataHelper through SqlClient, the SQL Server stand-in and MariaDB: text EXEC calls,
''' typed parameters, calls by procedure name, result types and a database error.
''' </summary>
Public Class DataHelperTests
    Inherits DbTest

    <Fact>
    Public Sub SavedTimeRecordReadsBackWithItsColumnTypes()
        Dim helper As New FENROTODataHelper(1)
        Assert.True(helper.SaveTimeRecord(7, 30, 4, #12/1/2026 3:45:00 PM#, #12/1/2026 9:00:00 AM#, #12/1/2026 5:30:15 PM#, 1, 0, 2), helper.ErrorLog)
        Dim records As DataTable = helper.getProcessedRecords(7, #12/1/2026#)

        Assert.False(helper.ErrorFlag, helper.ErrorLog)
        Dim saved As DataRow = records.Rows(0)
        Assert.Equal("4", CStr(saved("Shift_id")))
        Assert.Equal(#12/1/2026#, CDate(saved("Date")))
        Assert.Equal(#12/1/2026 9:00:00 AM#, CDate(saved("InTime")))
        Assert.Equal(#12/1/2026 5:30:15 PM#, CDate(saved("OutTime")))
        Assert.Equal("1", CStr(saved("Defaulter")))
        Assert.Equal("", CStr(saved("Remark")))
        Assert.Equal(0, CInt(saved("ValidEntry")))
    End Sub

    <Fact>
    Public Sub NullStatusAndXmlListThroughACallByName()
        Exec("INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id, Late_Early_Status)
              VALUES (7, '2026-12-01', 1, 2, NULL), (7, '2026-12-02', 5, 2, 3), (8, '2026-12-01', 2, 2, 0), (7, '2026-12-09', 1, 2, 0)")
        Dim helper As New FENROTODataHelper(1)

        Dim register As DataTable = helper.AttendanceRegisterDataEmpXML(#12/1/2026#, #12/2/2026 11:00:00 PM#, "<Emp><id>7</id></Emp>")

        Assert.False(helper.ErrorFlag, helper.ErrorLog)
        Assert.Equal(2, register.Rows.Count)
        Assert.Equal({"P", "L"}, register.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AttStatus"))).ToArray())
        Assert.Equal({"", "3"}, register.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Late_Early_Status"))).ToArray())
        Assert.Equal(#12/2/2026#, CDate(register.Rows(1)("Attendance_Date")))
    End Sub

    <Fact>
    Public Sub DecimalHoursAndDatesComeBackFromAContract()
        Exec("INSERT INTO tblContractedHours (Emp_Id, Hours, FromDate, ToDate) VALUES (7, 37.5, '2026-04-01', '2027-03-31')")
        Dim helper As New FENROTODataHelper(1)

        Dim contract As DataTable = helper.GetConHourByEmpIdPDate(7, #12/1/2026#)

        Assert.Equal(37.5, contract.Rows(0)("ConHour"))
        Assert.Equal(#4/1/2026#, CDate(contract.Rows(0)("FromDate")))
        Assert.Equal(#3/31/2027#, CDate(contract.Rows(0)("ToDate")))
        Assert.Equal(0, helper.GetConHourByEmpIdPDate(7, #5/1/2027#).Rows.Count)
    End Sub

    <Fact>
    Public Sub TypedParametersReachTheirProceduresAndWriteReadsBack()
        Dim branchId As Integer = SeedBranch()
        Dim empId As Integer = SeedEmployee(branchId)
        Exec("UPDATE tblEmployee SET Designation_Id = 12 WHERE Id = @p0", empId)
        Dim helper As New FENROTODataHelper(1)

        Assert.Equal(12, helper.GetEmpDesigId(empId))
        Assert.True(helper.InsertEarnHourEIdADate(empId, #12/1/2026#, 1.25, 1, #12/1/2026 6:00:00 PM#), helper.ErrorLog)
        Dim earned As DataTable = helper.CheckEarnHourByEIdADate(empId, #12/1/2026#)

        Assert.Equal(empId, earned.Rows(0)("EmpId"))
        Assert.Equal(#12/1/2026#, CDate(earned.Rows(0)("AttDate")))
        Assert.Equal(1.25, earned.Rows(0)("EarnedHour"))
    End Sub

    <Fact>
    Public Sub DatabaseErrorSetsErrorFlagAndLog()
        Dim helper As New FENROTODataHelper(1)
        Exec("RENAME TABLE tblTimeRecord TO tblTimeRecord_hidden")
        Try
            Assert.Null(helper.getProcessedRecords(7, #12/1/2026#))
        Finally
            Exec("RENAME TABLE tblTimeRecord_hidden TO tblTimeRecord")
        End Try

        Assert.True(helper.ErrorFlag)
        Assert.StartsWith("getProcessedRecords : ", helper.ErrorLog)
        Assert.Contains("tblTimeRecord", helper.ErrorLog)
        Assert.NotNull(helper.getProcessedRecords(7, #12/1/2026#))
        Assert.False(helper.ErrorFlag)
    End Sub
End Class
