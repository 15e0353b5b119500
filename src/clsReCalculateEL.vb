' Recalculates earned-leave hours for every employee of a region by replaying their attendance day
' by day, from a start date up to today. ReCalculate gets the region's employees and takes each
' employee's start date from the branch's earned-leave percentage rows. It then makes two passes
' over the same days. The first sends each attendance register row through
' DeductTotalHoursEarnHour. The second rebuilds hours by attendance status. The helpers built in
' the constructor are shared across the whole run, while per-row workers are created fresh. Any
' failure becomes an exception that sets ErrorFlag and ErrorLog and makes ReCalculate return
' False.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports ErrorHandler.ErrorHandlerClass
Imports Leaves.HolidayHours
Imports Employees.Employee


''' <summary>
''' Callers should read ErrorLog and ErrorFlag after ReCalculate returns False, because each call
''' resets both before it starts.
''' </summary>
Public Class clsReCalculateEL

#Region "Global Variable Decleration "

    Dim objErr As ErrorHandler.ErrorHandlerClass
    ''' <summary>
    ''' Data helper for attendance lookups, date-of-joining lookups and Check47Week. Its ErrorFlag
    ''' tells a failed lookup apart from one that found nothing.
    ''' </summary>
    Dim objPE As FENROTODataHelper
    Dim objEL As Leaves.HolidayHours
    Dim objEmp As Employees.Employee
    ''' <summary>
    ''' Passed to every worker object, and compared against 218 to choose how leave days are
    ''' handled.
    ''' </summary>
    Dim vAccountId As Integer
    Dim vErrorLog As String
    Dim vErrorFlag As Boolean

#End Region

#Region "Properties"

    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal Value As String)
            vErrorLog = Value
        End Set
    End Property

    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal Value As Boolean)
            vErrorFlag = Value
        End Set
    End Property

#End Region

#Region "Constructor and destructor"

    ''' <summary>
    ''' All four helpers get the same account id, so one instance works for a single account only.
    ''' </summary>
    Public Sub New(ByVal AccountId As Integer)

        vAccountId = AccountId

        objEmp = New Employees.Employee(AccountId)
        objEL = New Leaves.HolidayHours(AccountId)
        objErr = New ErrorHandler.ErrorHandlerClass()
        objPE = New FENROTODataHelper(AccountId)
    End Sub

#End Region

#Region "Protected Functions"

    ''' <summary>
    ''' Called at the start of ReCalculate so that an error from an earlier run does not carry into
    ''' the next result.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Returns True only when every employee and day was processed without an error. The first
    ''' failure stops all remaining employees and days.
    ''' </summary>
    Public Function ReCalculate(ByVal vRegionId As Integer) As Boolean

        Try
            ClearErrors()
            ' An empty table means no iterations and a True result. Nothing is treated as a
            ' failure, and the employee helper's ErrorLog becomes the message.
            Dim dtEmp As DataTable = objEmp.GetEmployeeRegionWise(Convert.ToInt32(vRegionId))
            If dtEmp Is Nothing Then
                Throw New Exception(objEmp.ErrorLog)
            Else
                For Each drEmp As DataRow In dtEmp.Rows

                    Dim lEmpId As Integer = Convert.ToInt32(drEmp("EmpId"))
                    Dim lBranchId As Integer = Convert.ToInt32(drEmp("BranchId"))


                    ' Looked up by the employee's branch. If there are no rows, EmpLeftDate stays
                    ' 1900-01-01, and both passes below walk every day from then until today.
                    Dim dtEmpPer As DataTable = objEL.GetRegionELPByBranch(lBranchId)
                    If dtEmpPer Is Nothing Then Throw New Exception(objEL.ErrorLog)


                    Dim ELPercentage As Double = 0.0
                    Dim WorkingHours As Integer = 0

                    Dim EmpLeftDate As New Date(1900, 1, 1)


                    ' Each row overwrites the values from the one before, so the last row in the
                    ' returned order decides the start date.
                    For Each dr As DataRow In dtEmpPer.Rows

                        ELPercentage = Convert.ToDouble(dr("EarnLeavePersentage"))
                        WorkingHours = Convert.ToInt32(dr("WorkingHours"))

                        Dim ChangedDate As Date = Convert.ToDateTime(dr("FromDate"))
                        ' Going through a "yyyy-MM-dd" string and back to Date removes the time of
                        ' day, so the start date sits at midnight.
                        EmpLeftDate = ChangedDate.ToString("yyyy-MM-dd")

                    Next

                    Dim FromDate As Date = EmpLeftDate.ToString("yyyy-MM-dd")
                    ' ToDate is today at midnight. For example, a start date three days ago gives
                    ' four days, the last one being today.
                    Dim ToDate As Date = Now.ToString("yyyy-MM-dd")
                    ' The range includes today, because the loop stops once FromDate reaches
                    ' the day after today. A start date later than today processes no days.
                    While FromDate.Date < ToDate.AddDays(1).Date

                        ' First pass: each attendance register row for that day is sent to
                        ' DeductTotalHoursEarnHour in "ReCalc" mode, whatever its status.
                        Dim dtALLAttendance As DataTable = objPE.GetAttendanceRegisterId(lEmpId, FromDate.ToString("yyyy-MM-dd"))
                        If dtALLAttendance Is Nothing Then Throw New Exception(objPE.ErrorLog)
                        For Each dr As DataRow In dtALLAttendance.Rows
                            Dim AttRegId As Integer = Convert.ToInt32(dr("AttRegId"))
                            Dim AttDate As Date = Convert.ToDateTime(dr("AttDate")).ToString("yyyy-MM-dd")
                            Dim AttStatus As Integer = Convert.ToInt32(dr("AttStatus"))
                            Dim BranchId As Integer = Convert.ToInt32(dr("BranchId"))

                            ' A new worker is made for each row. A False result counts as a
                            ' failure without checking the worker's ErrorFlag.
                            Dim objDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                            Dim bRes As Boolean = objDeductTHourEHour.DeductTotalHoursEarnHour(lEmpId, AttRegId, FromDate.ToString("yyyy-MM-dd"), "ReCalc")
                            If bRes = False Then Throw New Exception(objDeductTHourEHour.ErrorLog)
                        Next
                        ' Moves forward one day. Using .Date keeps the loop comparison at
                        ' midnight.
                        FromDate = FromDate.AddDays(1).Date()
                    End While


                    ' Rewinds to the same start date for the second pass, which runs only after
                    ' the first pass has covered every day for this employee.
                    FromDate = EmpLeftDate.ToString("yyyy-MM-dd")


                    While FromDate.Date < ToDate.AddDays(1).Date

                        Dim dtALLAttendance As DataTable = objPE.GetAttendanceRegisterId(lEmpId, FromDate.ToString("yyyy-MM-dd"))
                        If dtALLAttendance Is Nothing Then Throw New Exception(objPE.ErrorLog)
                        For Each dr As DataRow In dtALLAttendance.Rows
                            Dim AttRegId As Integer = Convert.ToInt32(dr("AttRegId"))
                            Dim AttDate As Date = Convert.ToDateTime(dr("AttDate")).ToString("yyyy-MM-dd")
                            Dim AttStatus As Integer = Convert.ToInt32(dr("AttStatus"))
                            Dim BranchId As Integer = Convert.ToInt32(dr("BranchId"))

                            ' Status 1 goes through shift total-hours processing. It uses
                            ' lBranchId from the employee table, not the row's BranchId.
                            If AttStatus = 1 Then

                                Dim objShift As New clsShiftTotalHoursProcess(vAccountId)
                                Dim bRes As Boolean = objShift.ProcessEmployeeHours(lEmpId, AttRegId, lBranchId, FromDate.ToString("yyyy-MM-dd"), "", 0)
                                ' A False from ProcessEmployeeHours stops the run only if the
                                ' shift object also set ErrorFlag. Otherwise the row is skipped
                                ' and the loop goes on.
                                If bRes = False Then
                                    If objShift.ErrorFlag Then
                                        Throw New Exception(objShift.ErrorLog)
                                    End If
                                End If


                            ElseIf AttStatus = 5 Then
                                'Leave
                                'So check continuos working and store


                                If vAccountId = 218 Then

                                    ' For account 218, leave days are stored through
                                    ' StoreEarnHoursOnLeave. All other accounts use the
                                    ' date-of-joining path below.
                                    Dim objEarnLeavePercentage As New clsDeductTHourEHour(vAccountId)
                                    Dim bRes As Boolean = objEarnLeavePercentage.StoreEarnHoursOnLeave(lEmpId, FromDate.ToString("yyyy-MM-dd"), lBranchId)
                                    If bRes = False Then Throw New Exception(objEarnLeavePercentage.ErrorLog)

                                Else

                                    ' This value stays in place when the lookup returns nothing
                                    ' without raising ErrorFlag, so 1900-01-01 is what Check47Week
                                    ' receives.
                                    Dim EmpJoinDate As New Date(1900, 1, 1)

                                    Dim dtDOJ As DataTable = objPE.GetEmpDOJ(lEmpId)

                                    If dtDOJ Is Nothing Then
                                        If objPE.ErrorFlag = True Then
                                            Throw New Exception(objPE.ErrorLog)
                                        End If
                                    Else
                                        ' Takes the first column of the first row, read as a date
                                        ' with the time removed. This expects at least one row.
                                        Dim DateOJ As Date = Convert.ToDateTime(dtDOJ.Rows(0).Item(0).ToString())
                                        EmpJoinDate = DateOJ.Date
                                    End If


                                    ' Contracted earn hours are stored only when Check47Week
                                    ' returns True. A False with ErrorFlag clear just skips
                                    ' storing for this row.
                                    Dim bRes As Boolean = objPE.Check47Week(EmpJoinDate.ToString("yyyy-MM-dd"), lEmpId)
                                    If bRes Then
                                        Dim objThours As New clsDeductTHourEHour(vAccountId)
                                        Dim bResTHour As Boolean = objThours.StoreContractedEarnHours(lEmpId, FromDate.ToString("yyyy-MM-dd"), lBranchId, "ReCalc")
                                        If bResTHour = False Then Throw New Exception(objThours.ErrorLog)

                                    Else
                                        If objPE.ErrorFlag = True Then
                                            Throw New Exception(objPE.ErrorLog)
                                        End If
                                    End If

                                End If
                            Else

                                ' Any status other than 1 or 5 follows the same join-date and
                                ' Check47Week path used for leave days outside account 218.
                                Dim EmpJoinDate As New Date(1900, 1, 1)

                                Dim dtDOJ As DataTable = objPE.GetEmpDOJ(lEmpId)

                                If dtDOJ Is Nothing Then
                                    If objPE.ErrorFlag = True Then
                                        Throw New Exception(objPE.ErrorLog)
                                    End If
                                Else
                                    Dim DateOJ As Date = Convert.ToDateTime(dtDOJ.Rows(0).Item(0).ToString())
                                    EmpJoinDate = DateOJ.Date
                                End If


                                Dim bRes As Boolean = objPE.Check47Week(EmpJoinDate.ToString("yyyy-MM-dd"), lEmpId)
                                If bRes Then
                                    Dim objThours As New clsDeductTHourEHour(vAccountId)
                                    Dim bResTHour As Boolean = objThours.StoreContractedEarnHours(lEmpId, FromDate.ToString("yyyy-MM-dd"), lBranchId, "ReCalc")
                                    If bResTHour = False Then Throw New Exception(objThours.ErrorLog)

                                Else
                                    If objPE.ErrorFlag = True Then
                                        Throw New Exception(objPE.ErrorLog)
                                    End If
                                End If

                            End If

                        Next
                        ' Second-pass step to the next day, matching the first pass so both cover
                        ' the same range.
                        FromDate = FromDate.AddDays(1).Date()
                    End While


                Next

            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            ' Adds the method name in front of the message. Messages from helpers are already
            ' their own ErrorLog text.
            vErrorLog = "ReCalculate :" + ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
