Namespace Global.TimeManager.KZShift
    ''' <summary>Shift details of one account.</summary>
    Public Class Shift
        Private objSql As Core.ClsSQLHelper
        ''' <summary>
        ''' Holds only the last GetShiftInfo failure, because each call clears it first.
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

        ''' <summary>The shift's row (id, Name, InTime, OutTime, PlusDay); Nothing on error.</summary>
        Public Function GetShiftInfo(ByVal vShiftId As Integer) As DataTable
            Dim cn As SqlConnection = Nothing
            Try
                vErrorLog = String.Empty
                cn = objSql.OpenDatabaseConnection()
                Dim dt As New DataTable
                ' The reader needs cn to stay open. The DataTable copies all rows before Finally
                ' closes the connection.
                dt.Load(objSql.ExecuteReader(cn, CommandType.StoredProcedure, "spGetShiftInfo", New SqlParameter() {New SqlParameter("@ShiftId", vShiftId)}))
                Return dt
            Catch ex As Exception
                vErrorLog = "GetShiftInfo : " & ex.Message
                ' On error the method returns Nothing, not an empty table. An empty table means
                ' the shift id matched no row, and Nothing means the call failed.
                Return Nothing
            Finally
                objSql.CloseDatabaseConncetion(cn)
            End Try
        End Function
    End Class
End Namespace
