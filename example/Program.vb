''' <summary>
''' Runs one FENROTO job: Example JOB ACCOUNT EMPLOYEE FROMDATE [TODATE] BRANCH, dates as yyyy-MM-dd.
''' JOB is Start (one date), ReStart, LeaveStart, TransferStart, AddStart or ShiftChangeReStart.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns the process exit code: 2 for a usage error or an unknown job, 0 when the job
    ''' succeeds, 1 when it fails.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 5 Then
            Console.WriteLine("usage: Example JOB ACCOUNT EMPLOYEE FROMDATE [TODATE] BRANCH")
            Return 2
        End If
        ' Sets en-GB for this thread and for threads created later, so culture-dependent
        ' formatting follows en-GB.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("en-GB")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Dim job As String = args(0)
        Dim accountId As Integer = CInt(args(1))
        Dim employeeId As Integer = CInt(args(2))
        Dim fromDate As Date = Date.ParseExact(args(3), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' TODATE is present only with six arguments. With five, args(4) is BRANCH, so toDate
        ' equals fromDate.
        Dim toDate As Date = If(args.Length > 5, Date.ParseExact(args(4), "yyyy-MM-dd", CultureInfo.InvariantCulture), fromDate)
        ' BRANCH is always the last argument, whichever form is used.
        Dim branchId As Integer = CInt(args(args.Length - 1))

        Dim dispatcher As New FENROTO(accountId)
        Dim result As Boolean
        Select Case job
            ' Start ignores toDate. CULng throws on a negative EMPLOYEE.
            Case "Start" : result = dispatcher.Start(CULng(employeeId), fromDate, branchId)
            Case "ReStart" : result = dispatcher.ReStart(CULng(employeeId), fromDate, toDate, branchId)
            Case "LeaveStart" : result = dispatcher.LeaveStart(CULng(employeeId), fromDate, toDate, branchId)
            Case "TransferStart" : result = dispatcher.TransferStart(CULng(employeeId), fromDate, toDate, branchId)
            ' AddStart is the only call that takes the Integer id unconverted.
            Case "AddStart" : result = dispatcher.AddStart(employeeId, fromDate, toDate, branchId)
            Case "ShiftChangeReStart" : result = dispatcher.ShiftChangeReStart(CULng(employeeId), fromDate, toDate, branchId)
            Case Else
                Console.WriteLine("unknown job " & job)
                Return 2
        End Select
        Console.WriteLine(job & ": " & result)
        Console.WriteLine("ErrorLog: " & dispatcher.ErrorLog)
        Return If(result, 0, 1)
    End Function
End Module
