<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests that reach the database: runs under the culture the library assumes (en-GB) and
''' starts from empty tables plus the fixed rows of src/Database/02_fixed_rows.sql. Rows are seeded and
''' read back straight in MariaDB (STANDIN_MARIADB); the library reaches the same database through the
''' SQL Server stand-in (TIMEMANAGER_CONNECTION), as start.sh sets them.
''' </summary>
Public MustInherit Class DbTest
    Protected Sub New()
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("en-GB")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Dim tables As DataTable = Rows("SELECT table_name FROM information_schema.tables WHERE table_schema = DATABASE() AND table_type = 'BASE TABLE'")
        Dim sql As New System.Text.StringBuilder("SET FOREIGN_KEY_CHECKS = 0;")
        For Each r As DataRow In tables.Rows
            sql.Append("TRUNCATE TABLE `" & r(0).ToString() & "`;")
        Next
        Exec(sql.ToString())
        Exec(IO.File.ReadAllText(IO.Path.Combine(RepoDir(), "src", "Database", "02_fixed_rows.sql")))
    End Sub

    Private Shared Function RepoDir(<Runtime.CompilerServices.CallerFilePath> Optional ByVal sourceFile As String = "") As String
        Return IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(sourceFile))
    End Function

    Private Shared Function Command(ByVal cn As MySqlConnection, ByVal sql As String, ByVal args As Object()) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, cn)
        For i As Integer = 0 To args.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return cmd
    End Function

    Private Shared Function Open() As MySqlConnection
        Dim cn As New MySqlConnection(Environment.GetEnvironmentVariable("STANDIN_MARIADB") & ";AllowUserVariables=True")
        cn.Open()
        Return cn
    End Function

    ''' <summary>Runs SQL with @p0, @p1, ... bound to args; returns the last inserted id.</summary>
    Protected Shared Function Exec(ByVal sql As String, ParamArray args As Object()) As Long
        Using cn As MySqlConnection = Open()
            Dim cmd As MySqlCommand = Command(cn, sql, args)
            cmd.ExecuteNonQuery()
            Return cmd.LastInsertedId
        End Using
    End Function

    Protected Shared Function Rows(ByVal sql As String, ParamArray args As Object()) As DataTable
        Using cn As MySqlConnection = Open()
            Dim dt As New DataTable
            dt.Load(Command(cn, sql, args).ExecuteReader())
            Return dt
        End Using
    End Function

    Protected Shared Function Scalar(ByVal sql As String, ParamArray args As Object()) As Object
        Using cn As MySqlConnection = Open()
            Return Command(cn, sql, args).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The account-wide rows every job reads: settings (week starts Monday), system params, leave year start.</summary>
    Protected Shared Sub SeedSettings(Optional ByVal holidayShowFlag As Integer = 0)
        Exec("INSERT INTO tblAccountSettings (FirstDayOfWeek, HolidayShowFlag) VALUES ('Monday', @p0)", holidayShowFlag)
        Exec("INSERT INTO tblSystemParams (InSlot, OutSlot, InSlotMins_Rounding, OutSlotMins_Rounding) VALUES (60, 60, 0, 0)")
        Exec("INSERT INTO tblLeaveYearStart (StartDate) VALUES ('2026-04-01')")
    End Sub

    Protected Shared Function SeedBranch(Optional ByVal visibilityStatus As Integer = 0, Optional ByVal createdTS As String = "2026-01-01") As Integer
        Return CInt(Exec("INSERT INTO tblBranch (Branch_Code, Branch_Name, VisibilityStatus, CreatedTS) VALUES ('B1', 'Head Office', @p0, @p1)", visibilityStatus, createdTS))
    End Function

    Protected Shared Function SeedEmployee(ByVal branchId As Integer, Optional ByVal doj As String = "2026-01-01") As Integer
        Return CInt(Exec("INSERT INTO tblEmployee (Emp_Code, FirstName, LastName, Branch_Id, DOJ, Email) VALUES ('E1', 'Ann', 'Lee', @p0, @p1, 'ann@example.test')", branchId, doj))
    End Function

    ''' <summary>A shift (times as HH:mm) allocated to the employee over the given dates.</summary>
    Protected Shared Function SeedShift(ByVal branchId As Integer, ByVal empId As Integer, ByVal inTime As String, ByVal outTime As String, ByVal fromDate As String, ByVal toDate As String) As Integer
        Dim plusDay As Integer = If(String.CompareOrdinal(outTime, inTime) < 0, 1, 0)
        Dim shiftId As Integer = CInt(Exec("INSERT INTO tblShift (Name, Branch_Id, InTime, OutTime, PlusDay) VALUES ('Day', @p0, CONCAT('1900-01-01 ', @p1), CONCAT('1900-01-01 ', @p2), @p3)", branchId, inTime, outTime, plusDay))
        Exec("INSERT INTO tblShiftAllocation (Emp_Id, Shift_Id, Branch_Id, StartDate, EndDate) VALUES (@p0, @p1, @p2, @p3, @p4)", empId, shiftId, branchId, fromDate, toDate)
        Return shiftId
    End Function

    ''' <summary>Punches (yyyy-MM-dd HH:mm) of the employee at the branch.</summary>
    Protected Shared Sub SeedPunches(ByVal empId As Integer, ByVal branchId As Integer, ParamArray stamps As String())
        For Each stamp As String In stamps
            Exec("INSERT INTO tblAttendanceLog (Emp_Id, DUID, Branch_Id, TimeStamp, VerifyMode) VALUES (@p0, @p0, @p1, @p2, 'FP')", empId, branchId, stamp)
        Next
    End Sub
End Class
