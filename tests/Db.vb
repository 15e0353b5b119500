Imports MySqlConnector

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

    Private Shared Function RepoDir() As String
        Dim dir As String = AppContext.BaseDirectory
        Do Until IO.Directory.Exists(IO.Path.Combine(dir, "src", "Database"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return dir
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
End Class
