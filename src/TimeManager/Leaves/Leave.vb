Namespace Global.TimeManager.Leaves
    ''' <summary>Leave settings of one account.</summary>
    Public Class Leave
        Private objSql As Core.ClsSQLHelper
        Private vErrorLog As String = String.Empty

        Public Sub New(ByVal AccountId As Integer)
            objSql = New Core.ClsSQLHelper(AccountId)
        End Sub

        Public ReadOnly Property ErrorLog() As String
            Get
                Return vErrorLog
            End Get
        End Property

        ''' <summary>The first day of the current leave year; 1900-01-01 when none is set or on error.</summary>
        Public Function GetYearStartDetails() As DateTime
            Try
                vErrorLog = String.Empty
                ' Passing Nothing for the parameters makes CreateCommand bind none. The procedure
                ' takes no arguments.
                Dim vStart = objSql.ExecuteScalar(objSql.connString(), CommandType.StoredProcedure, "spGetYearStartDetails", Nothing)
                ' A missing row and a NULL value are treated alike. This path also sets ErrorLog,
                ' so a non-empty ErrorLog is the only way to tell the 1900-01-01 default from a
                ' stored date.
                If vStart Is Nothing OrElse IsDBNull(vStart) Then
                    vErrorLog = "GetYearStartDetails : no leave year start is set"
                    Return New DateTime(1900, 1, 1)
                End If
                ' Convert.ToDateTime accepts either a DateTime value or a date string.
                Return Convert.ToDateTime(vStart)
            Catch ex As Exception
                vErrorLog = "GetYearStartDetails : " & ex.Message
                Return New DateTime(1900, 1, 1)
            End Try
        End Function
    End Class
End Namespace
