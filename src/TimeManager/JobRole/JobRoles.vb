Namespace Global.TimeManager.JobRole
    ''' <summary>Job role rules of one account.</summary>
    Public Class JobRoles
        Private objSql As Core.ClsSQLHelper
        ''' <summary>
        ''' Set only when the last call caught an exception. It tells a failure apart from a real
        ''' "not allowed", because both return 0.
        ''' </summary>
        Private vErrorFlag As Boolean = False
        Private vErrorLog As String = String.Empty

        Public Sub New(ByVal AccountId As Integer)
            objSql = New Core.ClsSQLHelper(AccountId)
        End Sub

        Public ReadOnly Property ErrorFlag() As Boolean
            Get
                Return vErrorFlag
            End Get
        End Property

        Public ReadOnly Property ErrorLog() As String
            Get
                Return vErrorLog
            End Get
        End Property

        ''' <summary>1 when the employee's job role earns holiday hours, 0 when not or on error.</summary>
        Public Function CheckJobroleHHAllowByEmpId(ByVal vEmpId As Integer) As Integer
            Try
                ' Both fields are reset first, so they describe only this call.
                vErrorFlag = False
                vErrorLog = String.Empty
                Dim vAllow = objSql.ExecuteScalar(objSql.connString(), CommandType.StoredProcedure, "spCheckJobroleHHAllowByEmpId", New SqlParameter() {New SqlParameter("@EmpId", vEmpId)})
                ' Nothing means no row came back, and DBNull means a NULL value. Both read as 0
                ' without setting ErrorFlag.
                If vAllow Is Nothing OrElse IsDBNull(vAllow) Then Return 0
                ' The value is not limited to 0 or 1. A stored 2 comes back as 2.
                Return Convert.ToInt32(vAllow)
            Catch ex As Exception
                vErrorFlag = True
                vErrorLog = "CheckJobroleHHAllowByEmpId : " & ex.Message
                Return 0
            End Try
        End Function
    End Class
End Namespace
