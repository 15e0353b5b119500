Namespace Global.TimeManager.Notifications
    ''' <summary>The notifications of one account: adds a notification and finds its id again.</summary>
    Public Class Notification
        Private objSql As Core.ClsSQLHelper
        ''' <summary>
        ''' True only when the last call caught an exception.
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

        ''' <summary>
        ''' Builds the eight parameters in one place, so AddNotifications and GetNotiId send the
        ''' same names and values. A new array is made on each call because a parameter cannot be
        ''' attached to two commands.
        ''' </summary>
        Private Function NotiParams(ByVal vURL As String, ByVal vMessage As String, ByVal vREmpId As Integer, ByVal vEmpId As Integer, ByVal vNotiType As Integer,
                                    ByVal vModule As String, ByVal vRefId As String, ByVal vCreatedOn As Date) As SqlParameter()
            ' String arguments left as Nothing are sent as NULL through CreateCommand. The
            ' integers and the date are always sent as values.
            Return New SqlParameter() {New SqlParameter("@URL", vURL), New SqlParameter("@Message", vMessage), New SqlParameter("@REmpId", vREmpId),
                New SqlParameter("@EmpId", vEmpId), New SqlParameter("@NotiType", vNotiType), New SqlParameter("@Module", vModule),
                New SqlParameter("@RefId", vRefId), New SqlParameter("@CreatedOn", vCreatedOn)}
        End Function

        Public Function AddNotifications(ByVal vURL As String, ByVal vMessage As String, ByVal vREmpId As Integer, ByVal vEmpId As Integer, ByVal vNotiType As Integer,
                                         ByVal vModule As String, ByVal vRefId As String, ByVal vCreatedOn As Date) As Boolean
            Try
                vErrorFlag = False
                vErrorLog = String.Empty
                ' The affected row count is discarded. True means only that no exception was
                ' thrown, not that a row was inserted.
                objSql.ExecuteNonQuery(objSql.connString(), CommandType.StoredProcedure, "spAddNotifications", NotiParams(vURL, vMessage, vREmpId, vEmpId, vNotiType, vModule, vRefId, vCreatedOn))
                Return True
            Catch ex As Exception
                vErrorFlag = True
                vErrorLog = "AddNotifications : " & ex.Message
                ' On failure the method returns False with ErrorFlag set and the message prefixed
                ' with the method name.
                Return False
            End Try
        End Function

        ''' <summary>The id of the notification that matches every argument; 0 when none or on error.</summary>
        Public Function GetNotiId(ByVal vURL As String, ByVal vMessage As String, ByVal vREmpId As Integer, ByVal vEmpId As Integer, ByVal vNotiType As Integer,
                                  ByVal vModule As String, ByVal vRefId As String, ByVal vCreatedOn As Date) As Integer
            Try
                vErrorFlag = False
                vErrorLog = String.Empty
                ' Sends exactly the values AddNotifications sends. After an add, passing identical
                ' arguments, including the same vCreatedOn, looks up that notification. The
                ' procedure decides how the values are matched.
                Dim vId = objSql.ExecuteScalar(objSql.connString(), CommandType.StoredProcedure, "spGetNotiId", NotiParams(vURL, vMessage, vREmpId, vEmpId, vNotiType, vModule, vRefId, vCreatedOn))
                ' When no row matches, the result is Nothing, and a NULL id comes back as DBNull.
                ' Both return 0 with ErrorFlag False, so 0 without the flag means not found.
                If vId Is Nothing OrElse IsDBNull(vId) Then Return 0
                Return Convert.ToInt32(vId)
            Catch ex As Exception
                vErrorFlag = True
                vErrorLog = "GetNotiId : " & ex.Message
                ' On an exception the method also returns 0, but with ErrorFlag set.
                Return 0
            End Try
        End Function
    End Class
End Namespace
