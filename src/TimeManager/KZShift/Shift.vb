Namespace Global.TimeManager.KZShift
    ''' <summary>Shift details of one account.</summary>
    Public Class Shift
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

        ''' <summary>The shift's row (id, Name, InTime, OutTime, PlusDay); Nothing on error.</summary>
        Public Function GetShiftInfo(ByVal vShiftId As Integer) As DataTable
            Try
                vErrorLog = String.Empty
                Return objSql.ExecuteDataTable(CommandType.StoredProcedure, "spGetShiftInfo", New SqlParameter() {New SqlParameter("@ShiftId", vShiftId)})
            Catch ex As Exception
                vErrorLog = "GetShiftInfo : " & ex.Message
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
