Imports System.Security.Cryptography
Imports System.Math

''' <summary>
''' Dispatcher that chooses the processing class for each request from the account id and the
''' branch's visibility status. It does no attendance work itself.
''' </summary>
Public Class FENROTO

    ''' <summary>
    ''' Account id captured by the constructor. Every dispatcher compares it with fixed account
    ''' numbers before picking a processing class, and passes it to the class it builds.
    ''' </summary>
    Private vAccountId As Integer
    Private BranchId As Integer
    ''' <summary>
    ''' Shared error handler. GetErrorMessage receives a failing strategy's ErrorLog together with
    ''' the account id as text. Only Start's 232 path and ReStart's visibility and variable pattern
    ''' paths call it.
    ''' </summary>
    Dim objerr As New ErrorHandler.ErrorHandlerClass
    ''' <summary>
    ''' Set to 1 on entry by ReStart and ShiftChangeReStart. Nothing in this class sets it back to
    ''' 0, so after either runs once it stays 1 for the life of the instance.
    ''' </summary>
    Dim ReProFlag As Integer = 0
    ''' <summary>
    ''' Set to 1 on entry by LeaveStart and, like ReProFlag, never reset within this class.
    ''' </summary>
    Dim LProFlag As Integer = 0
    ''' <summary>
    ''' Backing field for ErrorFlag. Among the dispatchers, only AddStart's Catch sets it.
    ''' ClearErrors or the property setter clear it.
    ''' </summary>
    Private vErrorFlag As Boolean = False
    ''' <summary>
    ''' Stays Nothing on a new instance until AddStart catches an exception, ClearErrors runs, or
    ''' the property setter assigns it.
    ''' </summary>
    Private vErrorLog As String
    ''' <summary>
    ''' Declared without a type, so calls on ObjFENROTO are late bound. They compile only with Option
    ''' Strict Off, and a misspelt member fails at run time.
    ''' </summary>
    Dim ObjFENROTO

    ''' <summary>
    ''' No visibility lookup happens at construction. Each dispatcher queries the helper on every
    ''' call for the branch id it receives, so one instance can serve requests for different
    ''' branches.
    ''' </summary>
    Public Sub New(ByVal AccountId As Integer)
        'Check VisibilityStatus
        vAccountId = AccountId

        ' One data helper per instance. Its ErrorFlag and ErrorLog are what the visibility checks
        ' below inspect.
        ObjFENROTO = New FENROTODataHelper(AccountId)

    End Sub

    'Property to hold the ErrorFlag value
    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal value As Boolean)
            vErrorFlag = value
        End Set
    End Property
    'Property to hold the ErrorLog value
    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal value As String)
            vErrorLog = value
        End Set
    End Property

    'Method to clear the ErrorLog and the ErrorFlag
    Public Sub ClearErrors()
        ' ClearErrors resets only this class's flag and log, not those of ObjFENROTO.
        vErrorFlag = False
        ' After ClearErrors, ErrorLog reads as an empty string rather than the Nothing that a new
        ' instance holds.
        vErrorLog = String.Empty
    End Sub

    ''' 02-NOV-2012
    Public Function Start(ByVal EmployeeID As ULong, ByVal procdate As Date, ByVal vBranchId As Integer) As Boolean

        ' Checked before CheckVisibilityStatus, so this account never reads the branch's
        ' visibility setting.
        If vAccountId = 226 Then

            ' For this account, procdate is passed on unchanged with its time of day. The range
            ' dispatchers below cut their dates to midnight before delegating.
            Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
            Dim Flag24Hrs As Boolean
            Flag24Hrs = Objcls24Hours.Start(EmployeeID, procdate, vBranchId)
            ' The If/Else only passes the strategy's Boolean through, so Start returns exactly
            ' what the chosen class returned.
            If Flag24Hrs = False Then
                Return False
            Else
                Return True
            End If

        Else
            ' Evaluated for the branch passed in, not for the BranchId field. The late-bound
            ' result is converted to Integer when it is assigned.
            Dim CheckValue As Integer = ObjFENROTO.CheckVisibilityStatus(vBranchId)
            ' A status of 0 is a valid result unless the helper's ErrorFlag is set. A 0 with no
            ' error falls through to the variable pattern branch.
            If CheckValue = 0 Then
                If ObjFENROTO.ErrorFlag Then
                    ' Start has no Try, so this exception reaches the caller instead of becoming a
                    ' False result. The helper's ErrorLog is its only message.
                    Throw New Exception(ObjFENROTO.ErrorLog)
                End If
            End If

            ' Only the exact value 1 counts as visible. Every other value, 0 included, takes the
            ' Else branch.
            If CheckValue = 1 Then
                ' Among branches with status 1, only account 251 gets clsVisiblilityProcess. Any
                ' other account, for example 300 with status 1, goes to cls24HoursSimpleProcess.
                If vAccountId = 251 Then
                    Dim Objclsvsblty As New clsVisiblilityProcess(vAccountId)
                    Dim Flagvsblty As Boolean
                    ' The full procdate, time included, is passed here, as it is on the 226 path.
                    Flagvsblty = Objclsvsblty.Start(EmployeeID, procdate, vBranchId)
                    If Flagvsblty = False Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    'Earlier this case was missing & a Defaulter Rec for this account was getting DELETED.
                    Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
                    Dim Flag24Hrs As Boolean
                    Flag24Hrs = Objcls24Hours.Start(EmployeeID, procdate, vBranchId)
                    If Flag24Hrs = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Else
                'Changes for variable pattern
                If vAccountId = 232 Then
                    ' Same class as the Else branch below. Only the method called differs: ReStart
                    ' for account 232, Start for the rest.
                    Dim Objvarpattern As New clsVariablePattern(vAccountId)
                    Dim flagvarpattern As Boolean
                    ' Passes procdate as both FromDate and ToDate, so ReStart covers that single
                    ' day. The time of day is dropped through the "yyyy-MM-dd" round trip.
                    flagvarpattern = Objvarpattern.ReStart(EmployeeID, CDate(procdate.ToString("yyyy-MM-dd")), CDate(procdate.ToString("yyyy-MM-dd")), vBranchId)
                    If flagvarpattern = False Then
                        ' In Start, only this path writes the strategy's ErrorLog to objerr. The
                        ' other paths just return False.
                        objerr.GetErrorMessage(Objvarpattern.ErrorLog, Convert.ToString(vAccountId))
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Dim ObJVar As New clsVariablePattern(vAccountId)
                    Dim Flagvsblty As Boolean
                    ' Every account other than 232 whose status is not 1 reaches this call with
                    ' the full procdate.
                    Flagvsblty = ObJVar.Start(EmployeeID, procdate, vBranchId)
                    If Flagvsblty = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If

        End If

    End Function
    '' 02-NOV-2012
    Public Function ReStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        ' Set before any branch, so it is already 1 even when the visibility check below throws.
        ReProFlag = 1
        ''vBranchId and ReProFlag

        If vAccountId = 226 Then
            ' Account 226 skips the visibility lookup here too. No exception can come from the
            ' helper on this path.
            Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
            Dim FlagVisiblity As Boolean

            ' For account 226, the strategy's ErrorLog is not reported, unlike the visibility and
            ' variable pattern paths below.
            FlagVisiblity = Objcls24Hours.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
            If FlagVisiblity = False Then
                Return False
            Else
                Return True
            End If

        Else
            ' Same status check as in Start. A 0 with the helper's ErrorFlag set escapes ReStart
            ' as an exception, because there is no Try here.
            Dim CheckValue As Integer = ObjFENROTO.CheckVisibilityStatus(vBranchId)
            If CheckValue = 0 Then
                If ObjFENROTO.ErrorFlag Then
                    Throw New Exception(ObjFENROTO.ErrorLog)
                End If
            End If

            If CheckValue = 1 Then
                If vAccountId = 251 Then

                    Dim ObjVisiblity As New clsVisiblilityProcess(vAccountId)
                    Dim FlagVisiblity As Boolean

                    ' The "yyyy-MM-dd" round trip sets both ends to midnight. For example,
                    ' FromDate 3 Mar 18:00 and ToDate 4 Mar 09:15 become 3 Mar 00:00 and 4 Mar
                    ' 00:00.
                    FlagVisiblity = ObjVisiblity.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If FlagVisiblity = False Then
                        ' Records the strategy's ErrorLog under this account id before returning
                        ' False, so the reason survives after the local object goes out of scope.
                        objerr.GetErrorMessage(ObjVisiblity.ErrorLog, Convert.ToString(vAccountId))
                        Return False
                    Else
                        Return True
                    End If

                Else
                    Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
                    Dim FlagReStart As Boolean

                    FlagReStart = Objcls24Hours.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If FlagReStart = False Then
                        ' Same reporting as the 251 path, using the 24-hours class's ErrorLog.
                        objerr.GetErrorMessage(Objcls24Hours.ErrorLog, Convert.ToString(vAccountId))
                        Return False
                    Else
                        Return True
                    End If
                End If

            Else
                ' Unlike Start, ReStart makes no special case for account 232. Every status other
                ' than 1 uses clsVariablePattern.ReStart over the given range.
                Dim Objcls24Hours As New clsVariablePattern(vAccountId)
                Dim FlagVisiblity As Boolean
                ''For Varable Patter
                FlagVisiblity = Objcls24Hours.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)

                If FlagVisiblity = False Then
                    ' On this path the failure is always recorded through objerr, whichever
                    ' account is involved.
                    objerr.GetErrorMessage(Objcls24Hours.ErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    Return True
                End If
            End If

        End If
    End Function


#Region "REGION FOR Transfer Transaction"
    '' 02-NOV-2012
    Public Function LeaveStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        ' Set on entry, before the account check, so any LeaveStart call marks this instance even
        ' if it later throws.
        LProFlag = 1

        If vAccountId = 226 Then

            Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
            Dim FlagVissTran As Boolean

            ' The leave range is cut to whole days in the same way as in ReStart before it is
            ' handed over.
            FlagVissTran = Objcls24Hours.LeaveStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
            If FlagVissTran = False Then
                Return False
            Else
                Return True
            End If

        Else
            ' Same visibility check and exception behaviour as the other dispatchers without a
            ' Try.
            Dim CheckValue As Integer = ObjFENROTO.CheckVisibilityStatus(vBranchId)
            If CheckValue = 0 Then
                If ObjFENROTO.ErrorFlag Then
                    Throw New Exception(ObjFENROTO.ErrorLog)
                End If
            End If

            If CheckValue = 1 Then

                If vAccountId = 251 Then

                    Dim ObjVisiblity As New clsVisiblilityProcess(vAccountId)
                    Dim FlagVisiblity As Boolean

                    ' LeaveStart reports no strategy ErrorLog through objerr on any path, so a
                    ' caller sees only False.
                    FlagVisiblity = ObjVisiblity.LeaveStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If FlagVisiblity = False Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Dim ObJ24Hrs As New cls24HoursSimpleProcess(vAccountId)
                    Dim Flag24Hrs As Boolean

                    Flag24Hrs = ObJ24Hrs.LeaveStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If Flag24Hrs = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If

            Else
                ' Every status other than 1, 0 included when no helper error is flagged, sends
                ' leave processing to clsVariablePattern.
                Dim ObjVisiblity As New clsVariablePattern(vAccountId)
                Dim FlagVisiblity As Boolean

                FlagVisiblity = ObjVisiblity.LeaveStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                If FlagVisiblity = False Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
    End Function
    '' 02-NOV-2012
    Public Function TransferStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean

        ' TransferStart sets neither ReProFlag nor LProFlag, unlike ReStart, LeaveStart and
        ' ShiftChangeReStart.
        If vAccountId = 226 Then

            Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
            Dim Flag24Hours As Boolean

            Flag24Hours = Objcls24Hours.TransferStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
            If Flag24Hours = False Then
                Return False
            Else
                Return True
            End If

        Else
            ' A flagged status-0 result throws from here, with nothing to catch it inside
            ' TransferStart.
            Dim CheckValue As Integer = ObjFENROTO.CheckVisibilityStatus(vBranchId)
            If CheckValue = 0 Then
                If ObjFENROTO.ErrorFlag Then
                    Throw New Exception(ObjFENROTO.ErrorLog)
                End If
            End If

            If CheckValue = 1 Then

                If vAccountId = 251 Then

                    Dim ObjVisiblity As New clsVisiblilityProcess(vAccountId)
                    Dim FlagVisiblity As Boolean

                    ' The visibility class receives the transfer range cut to midnight on both
                    ' ends.
                    FlagVisiblity = ObjVisiblity.TransferStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If FlagVisiblity = False Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Dim Objcls24Hours As New cls24HoursSimpleProcess(vAccountId)
                    Dim Flag24Hours As Boolean

                    Flag24Hours = Objcls24Hours.TransferStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If Flag24Hours = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If

            Else
                Dim ObjVisiblity As New clsVariablePattern(vAccountId)
                Dim FlagVisiblity As Boolean

                ' A failed transfer on any path returns False without its ErrorLog being forwarded
                ' or copied to this object.
                FlagVisiblity = ObjVisiblity.TransferStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                If FlagVisiblity = False Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
    End Function
#End Region

    ''' <summary>
    ''' AddStart is the only dispatcher wrapped in Try. An exception becomes False, with ErrorFlag
    ''' and ErrorLog set on this object. When a strategy returns False without raising its own
    ''' ErrorFlag, execution reaches End Function and the Boolean default of False is returned.
    ''' </summary>
    Public Function AddStart(ByVal vEmpId As Integer, ByVal vStartDate As Date, ByVal vEndDate As Date, ByVal vBranchId As Integer) As Boolean
        ' The employee id here is Integer, while the other dispatchers take ULong. Callers pass it
        ' as it is to each strategy's AddStart.
        Try

            If vAccountId = 226 Then
                Dim objClsFirst3Hours As New cls24HoursSimpleProcess(vAccountId)
                Dim Flagvsblty As Boolean
                ' .Date cuts the time directly, without the string round trip the other methods
                ' use, and gives the same midnight value. For example, 7 Jun 22:40 becomes 7 Jun
                ' 00:00.
                Flagvsblty = objClsFirst3Hours.AddStart(vEmpId, vStartDate.Date, vEndDate.Date, vBranchId)
                If Flagvsblty = False Then
                    ' Rethrows only when the strategy flagged an error. The Catch below turns that
                    ' into False with this object's ErrorLog set.
                    If objClsFirst3Hours.ErrorFlag = True Then
                        Throw New Exception(objClsFirst3Hours.ErrorLog)
                    End If
                Else
                    ' Success is the only way this branch returns True. A False without ErrorFlag
                    ' falls through to the implicit False.
                    Return True
                End If
                '' =======================================================

            Else
                ' Because this call is inside the Try, a flagged status-0 error becomes a False
                ' result with ErrorLog set. In the other dispatchers the same error escapes as an
                ' exception.
                Dim CheckValue As Integer = ObjFENROTO.CheckVisibilityStatus(vBranchId)

                If CheckValue = 0 Then
                    If ObjFENROTO.ErrorFlag Then
                        Throw New Exception(ObjFENROTO.ErrorLog)
                    End If
                End If

                If CheckValue = 1 Then
                    If vAccountId = 251 Then

                        Dim ObjVisibility As New clsVisiblilityProcess(vAccountId)
                        Dim FlagVisibility As Boolean
                        ' The 251 path returns the strategy's result directly and never reads its
                        ' ErrorFlag, so its error text is not copied into this object.
                        FlagVisibility = ObjVisibility.AddStart(vEmpId, vStartDate.Date, vEndDate.Date, vBranchId)
                        If FlagVisibility = False Then
                            Return False
                        Else
                            Return True
                        End If

                    Else
                        Dim ObjNormal3Hours As New cls24HoursSimpleProcess(vAccountId)
                        Dim Flag3Hours As Boolean
                        Flag3Hours = ObjNormal3Hours.AddStart(vEmpId, vStartDate.Date, vEndDate.Date, vBranchId)
                        If Flag3Hours = False Then
                            ' As on the 226 path, the exception carries the strategy's ErrorLog
                            ' into the Catch below.
                            If ObjNormal3Hours.ErrorFlag = True Then
                                Throw New Exception(ObjNormal3Hours.ErrorLog)
                            End If
                        Else
                            Return True
                        End If
                    End If

                Else
                    Dim Objvarpattern24Hours As New clsVariablePattern(vAccountId)
                    Dim Flagvarpattern24Hours As Boolean
                    ' The variable pattern AddStart gets the same midnight-cut dates as the other
                    ' two classes.
                    Flagvarpattern24Hours = Objvarpattern24Hours.AddStart(vEmpId, vStartDate.Date, vEndDate.Date, vBranchId)
                    If Flagvarpattern24Hours = False Then
                        If Objvarpattern24Hours.ErrorFlag = True Then
                            ' Raised only when the strategy flagged an error. Otherwise a False
                            ' result leaves this object's ErrorFlag untouched.
                            Throw New Exception(Objvarpattern24Hours.ErrorLog)
                        End If
                    Else
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the exception's Message is kept. Its type and stack are not stored on this
            ' object.
            vErrorFlag = True
            vErrorLog = ex.Message
            ' After this Return, ErrorFlag stays True until ClearErrors or the setter resets it.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only clsVariablePattern has a dedicated ShiftChangeReStart. The 226 path and the visibility
    ''' 1 paths call the ordinary ReStart.
    ''' </summary>
    Public Function ShiftChangeReStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        ' Shares ReProFlag with ReStart, so the field does not show which of the two methods ran.
        ReProFlag = 1
        If vAccountId = 226 Then

            ' Account 226 reruns through the ordinary 24-hours ReStart over the day-truncated
            ' range.
            Dim ObjVisiblity As New cls24HoursSimpleProcess(vAccountId)
            Dim FlagVisiblity As Boolean

            ' Unlike the 226 branch of ReStart, a failure here is not reported through objerr.
            FlagVisiblity = ObjVisiblity.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
            If FlagVisiblity = False Then
                Return False
            Else
                Return True
            End If

        Else
            ' Same visibility lookup. The exception thrown on a flagged 0 propagates out of
            ' ShiftChangeReStart.
            Dim CheckValue As Integer = ObjFENROTO.CheckVisibilityStatus(vBranchId)

            If CheckValue = 0 Then
                If ObjFENROTO.ErrorFlag Then
                    Throw New Exception(ObjFENROTO.ErrorLog)
                End If
            End If

            If CheckValue = 1 Then

                If vAccountId = 251 Then
                    Dim ObjVisiblity As New clsVisiblilityProcess(vAccountId)
                    Dim FlagVisiblity As Boolean

                    ' For account 251 with a visible branch, a shift change is treated as an
                    ' ordinary visibility reprocess of the range.
                    FlagVisiblity = ObjVisiblity.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If FlagVisiblity = False Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Dim ObjVisiblity As New cls24HoursSimpleProcess(vAccountId)
                    Dim FlagVisiblity As Boolean

                    ' Every other account with status 1 likewise takes the ordinary 24-hours
                    ' ReStart.
                    FlagVisiblity = ObjVisiblity.ReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                    If FlagVisiblity = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Else
                Dim ObjVisiblity As New clsVariablePattern(vAccountId)
                Dim FlagVisiblity As Boolean

                ' Only this branch reaches a shift-specific method. It gets the same midnight-cut
                ' FromDate and ToDate as the other branches.
                FlagVisiblity = ObjVisiblity.ShiftChangeReStart(EmployeeID, CDate(FromDate.ToString("yyyy-MM-dd")), CDate(ToDate.ToString("yyyy-MM-dd")), vBranchId)
                If FlagVisiblity = False Then
                    ' No error text is forwarded on any ShiftChangeReStart path, so callers get
                    ' only the Boolean.
                    Return False
                Else
                    Return True
                End If
            End If
        End If
    End Function

End Class
