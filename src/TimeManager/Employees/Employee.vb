Namespace Global.TimeManager.Employees
    ''' <summary>Employee lists of one account.</summary>
    Public Class Employee
        Private objSql As Core.ClsSQLHelper
        ''' <summary>
        ''' Holds the message from the most recent GetTable call only, because each call clears it
        ''' first.
        ''' </summary>
        Private vErrorLog As String = String.Empty

        Public Sub New(ByVal AccountId As Integer)
            objSql = New Core.ClsSQLHelper(AccountId)
        End Sub

        Public ReadOnly Property ErrorLog() As String
            Get
                Return vErrorLog
            End Get
        End Property

        ''' <summary>
        ''' Both public lookups use this method. It runs one stored procedure with a single
        ''' parameter and copies every returned row into a new DataTable.
        ''' </summary>
        Private Function GetTable(ByVal vProc As String, ByVal vParam As SqlParameter) As DataTable
            Dim cn As SqlConnection = Nothing
            Try
                vErrorLog = String.Empty
                cn = objSql.OpenDatabaseConnection()
                Dim dt As New DataTable
                dt.Load(objSql.ExecuteReader(cn, CommandType.StoredProcedure, vProc, New SqlParameter() {vParam}))
                Return dt
            Catch ex As Exception
                ' The procedure name is prefixed to the message, as in "spGetEmployeeRegionWise :
                ' " followed by the exception text. Nothing is returned, so callers must test for
                ' Nothing before reading rows.
                vErrorLog = vProc & " : " & ex.Message
                Return Nothing
            Finally
                ' Runs on both the success and the failure path. cn is still Nothing if opening
                ' the connection failed.
                objSql.CloseDatabaseConncetion(cn)
            End Try
        End Function

        ''' <summary>EmpId and BranchId of the employees of a region; Nothing on error.</summary>
        Public Function GetEmployeeRegionWise(ByVal vRegionId As Integer) As DataTable
            Return GetTable("spGetEmployeeRegionWise", New SqlParameter("@RegionId", vRegionId))
        End Function

        ''' <summary>The employees (EmpId first) of the branches in a &lt;Branch&gt;&lt;id&gt;..&lt;/id&gt;&lt;/Branch&gt; list; Nothing on error.</summary>
        Public Function EmployeePopulateXML(ByVal vBranchXml As String) As DataTable
            Return GetTable("spEmployeePopulateXML", New SqlParameter("@BranchXml", vBranchXml))
        End Function
    End Class
End Namespace
