''' <summary>
''' FENROTODataHelper through SqlClient, the SQL Server stand-in and MariaDB: a database error.
''' </summary>
Public Class DataHelperTests
    Inherits DbTest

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
