Namespace Global.TimeManager.Leaves
    ''' <summary>Earned holiday rules of one account.</summary>
    Public Class HolidayHours
        Private objSql As Core.ClsSQLHelper
        ''' <summary>
        ''' Holds only the last GetRegionELPByBranch failure, because each call clears it first.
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

        ''' <summary>EarnLeavePersentage, WorkingHours and FromDate of the branch's region; Nothing on error.</summary>
        Public Function GetRegionELPByBranch(ByVal vBranchId As Integer) As DataTable
            Dim cn As SqlConnection = Nothing
            Try
                vErrorLog = String.Empty
                cn = objSql.OpenDatabaseConnection()
                Dim dt As New DataTable
                ' The rows are read while cn is open and copied into dt, so the table stays usable
                ' after Finally closes the connection.
                dt.Load(objSql.ExecuteReader(cn, CommandType.StoredProcedure, "spGetRegionELPByBranch", New SqlParameter() {New SqlParameter("@BranchId", vBranchId)}))
                Return dt
            Catch ex As Exception
                vErrorLog = "GetRegionELPByBranch : " & ex.Message
                ' Nothing signals failure, while an empty table means the branch produced no row.
                ' Callers must check for both.
                Return Nothing
            Finally
                objSql.CloseDatabaseConncetion(cn)
            End Try
        End Function
    End Class
End Namespace
