''' <summary>
''' FENROTODataHelper through SqlClient, the SQL Server stand-in and MariaDB: a database error.
''' </summary>
Public Class DataHelperTests
    Inherits DbTest

    <Fact>
    Public Sub DatabaseErrorSetsErrorFlagAndLog()
        Dim helper As New FENROTODataHelper(1)
        ' Hiding the table makes the helper's query fail inside MariaDB, and the Finally block
        ' restores it even when the assertion throws, so later tests still find the table.
        Exec("RENAME TABLE tblTimeRecord TO tblTimeRecord_hidden")
        Try
            Assert.Null(helper.getProcessedRecords(7, #12/1/2026#))
        Finally
            Exec("RENAME TABLE tblTimeRecord_hidden TO tblTimeRecord")
        End Try

        Assert.True(helper.ErrorFlag)
        Assert.StartsWith("getProcessedRecords : ", helper.ErrorLog)
        Assert.Contains("tblTimeRecord", helper.ErrorLog)
        ' Once the table is back, the same call succeeds and clears ErrorFlag.
        Assert.NotNull(helper.getProcessedRecords(7, #12/1/2026#))
        Assert.False(helper.ErrorFlag)
    End Sub

    <Fact>
    Public Sub BreakOfAnUnknownShiftRecord_IsNotStored()
        Dim helper As New FENROTODataHelper(1)

        ' Shift record 99 was never seeded, so the save is refused and no break row is stored.
        Assert.False(helper.SaveBreakTM(99, 1, #3/2/2026 11:30:00 AM#, #3/2/2026 12:30:00 PM#, 0))
        Assert.Contains("BreakOut", helper.ErrorLog)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblBreakTimeRecord")))
    End Sub
End Class
