Namespace Global.Common
    ''' <summary>
    ''' Shared helpers of one account: action URLs, date and time text from the screens, and the
    ''' attendance notification mail. Mail goes through the SMTP server named by the settings
    ''' TIMEMANAGER_SMTP_HOST, TIMEMANAGER_SMTP_PORT and TIMEMANAGER_MAIL_FROM.
    ''' </summary>
    Public Class clsComman
        Private vAccountId As Integer
        Private objSql As TimeManager.Core.ClsSQLHelper
        Private vErrorFlag As Boolean = False
        Private vErrorLog As String = String.Empty

        Public Sub New(ByVal AccountId As Integer)
            vAccountId = AccountId
            objSql = New TimeManager.Core.ClsSQLHelper(AccountId)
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

        ''' <summary>The page address of a notification type; an empty string when none or on error.</summary>
        Public Function GetActionURL(ByVal URLType As String) As String
            Try
                vErrorFlag = False
                vErrorLog = String.Empty
                Dim vUrl = objSql.ExecuteScalar(objSql.connString(), CommandType.StoredProcedure, "spGetActionURL", New SqlParameter() {New SqlParameter("@URLType", URLType)})
                If vUrl Is Nothing OrElse IsDBNull(vUrl) Then
                    vErrorLog = "GetActionURL : no URL for " & URLType
                    Return String.Empty
                End If
                Return CStr(vUrl)
            Catch ex As Exception
                vErrorFlag = True
                vErrorLog = "GetActionURL : " & ex.Message
                Return String.Empty
            End Try
        End Function

        ''' <summary>A screen date (dd-MM-yyyy, dd/MM/yyyy or yyyy-MM-dd) as the date to store.</summary>
        Public Function StoreDate(ByVal vDate As String) As Date
            Return Date.ParseExact(vDate.Trim(), {"dd-MM-yyyy", "dd/MM/yyyy", "yyyy-MM-dd", "yyyy/MM/dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
        End Function

        ''' <summary>A screen time (HH:mm or HH:mm:ss) on 1900-01-01; text that is no time gives 1900-01-01 00:00.</summary>
        Public Function StoreTime(ByVal vTime As String) As DateTime
            Dim vResult As DateTime
            If DateTime.TryParseExact("1900-01-01 " & vTime.Trim(), {"yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, vResult) Then
                Return vResult
            End If
            Return New DateTime(1900, 1, 1)
        End Function

        Public Function GenerateAttNotiHTML(ByVal vMessage As String) As String
            Return "<html><body><p>" & System.Net.WebUtility.HtmlEncode(vMessage) & "</p></body></html>"
        End Function

        Public Function MailNotification(ByVal vSubject As String, ByVal vToAddress As String, ByVal vHTML As String) As Boolean
            Try
                vErrorFlag = False
                vErrorLog = String.Empty
                Dim vPort As Integer = 25
                Integer.TryParse(Environment.GetEnvironmentVariable("TIMEMANAGER_SMTP_PORT"), vPort)
                Using vMail As New MailMessage(Environment.GetEnvironmentVariable("TIMEMANAGER_MAIL_FROM"), vToAddress, vSubject, vHTML)
                    vMail.IsBodyHtml = True
                    Using vClient As New SmtpClient(Environment.GetEnvironmentVariable("TIMEMANAGER_SMTP_HOST"), vPort)
                        vClient.Send(vMail)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                vErrorFlag = True
                vErrorLog = "MailNotification : " & ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace
