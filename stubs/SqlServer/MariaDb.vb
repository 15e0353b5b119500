' A stand-in for SQL Server that speaks enough TDS for System.Data.SqlClient and runs statements on MariaDB.
' This file: one client's MariaDB connection - how a SQL batch or an RPC becomes a MariaDB statement
' (EXEC name args -> CALL name(args)), and how MariaDB's result sets, counts and errors become TDS tokens.

Friend Class MariaDbSession
    Implements IDisposable

    Public Const DefaultConnectionString As String =
        "Server=127.0.0.1;Port=3306;User ID=timemanager;Password=timemanager;Database=timemanager"

    Private Shared ReadOnly ExecPattern As New Regex("^\s*EXEC(?:UTE)?\s+(?<name>[^\s;(]+)(?<args>.*?)[\s;]*$",
                                                     RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private ReadOnly conn As MySqlConnection
    Private ReadOnly trace As Boolean = Environment.GetEnvironmentVariable("STANDIN_TRACE") = "1"

    Public ReadOnly Property Database As String
        Get
            Return conn.Database
        End Get
    End Property

    ''' <summary>Opens MariaDB per STANDIN_MARIADB, on the database the client asked for when it named one.</summary>
    Public Sub New(database As String)
        Dim builder As New MySqlConnectionStringBuilder(
            If(Environment.GetEnvironmentVariable("STANDIN_MARIADB"), DefaultConnectionString))
        If Not String.IsNullOrEmpty(database) Then builder.Database = database
        builder.AllowUserVariables = True  ' @names that no parameter fills are MariaDB user variables
        builder.GuidFormat = MySqlGuidFormat.None  ' CHAR(36) stays text
        builder.ConvertZeroDateTime = True
        builder.DefaultCommandTimeout = 0  ' the client keeps its own timeout
        conn = New MySqlConnection(builder.ConnectionString)
        conn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Dispose()
    End Sub

    ''' <summary>A SQL batch: UCS-2 text after ALL_HEADERS.</summary>
    Public Function RunBatch(message As Byte()) As Byte()
        Dim r As New TdsReader(message)
        r.SkipAllHeaders()
        Dim w As New TokenWriter()
        Run(w, Translate(r.Ucs((message.Length - r.Pos) \ 2)), New List(Of MySqlParameter)(), False, True)
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' An RPC: sp_executesql (statement, declarations, then the parameters) or a stored procedure by name,
    ''' which becomes CALL name(@a, @b, ...) with the parameters in the order sent.
    ''' </summary>
    Public Function RunRpc(message As Byte()) As Byte()
        Dim r As New TdsReader(message)
        r.SkipAllHeaders()
        Dim w As New TokenWriter()
        Try
            Do While Not r.AtEnd
                Dim nameLength = r.U16()
                Dim name = If(nameLength = &HFFFF, ProcIdName(r.U16()), r.Ucs(nameLength))
                r.U16() ' option flags
                Dim names As New List(Of String)()
                Dim values As New List(Of Object)()
                Do While Not r.AtEnd AndAlso r.Peek <> &HFF AndAlso r.Peek <> &HFE
                    Dim paramName = r.BVarChar()
                    r.U8() ' status flags (by-reference, default value) are not acted on
                    values.Add(r.TypedValue())
                    names.Add(If(paramName = "", "@__p" & names.Count, If(paramName.StartsWith("@"), paramName, "@" & paramName)))
                Loop
                Dim last = r.AtEnd
                If Not last Then r.U8() ' batch separator between RPCs

                Dim sql As String
                Dim first = 0
                If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    sql = Translate(CStr(values(0)))
                    first = Math.Min(2, values.Count)
                Else
                    sql = "CALL " & ProcName(name) & "(" & String.Join(", ", names) & ")"
                End If
                Dim parameters As New List(Of MySqlParameter)()
                For i = first To values.Count - 1
                    parameters.Add(New MySqlParameter(names(i), values(i)))
                Next
                Run(w, sql, parameters, True, last)
            Loop
        Catch ex As Exception When Not TypeOf ex Is IOException
            Console.Error.WriteLine("RPC not understood: " & ex.Message)
            w = New TokenWriter()
            w.ErrorToken(50000, 1, 16, ex.Message, "standin", "", 1)
            w.Done(TokenDoneProc, DoneError, 0, 0)
        End Try
        Return w.ToArray()
    End Function

    Private Shared Function ProcIdName(id As Integer) As String
        Select Case id
            Case 10 : Return "sp_executesql"
            Case Else : Throw New NotSupportedException("The stand-in does not support RPC ProcID " & id & ".")
        End Select
    End Function

    ''' <summary>A procedure name as MariaDB knows it: no [brackets], no dbo. schema.</summary>
    Private Shared Function ProcName(name As String) As String
        name = name.Replace("[", "").Replace("]", "").Trim()
        If name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(4)
        Return name
    End Function

    ''' <summary>EXEC/EXECUTE name args -> CALL name(args); any other text passes through unchanged.</summary>
    Public Shared Function Translate(sql As String) As String
        Dim m = ExecPattern.Match(sql)
        If Not m.Success Then Return sql
        Return "CALL " & ProcName(m.Groups("name").Value) & "(" & m.Groups("args").Value.Trim() & ")"
    End Function

    ''' <summary>
    ''' Runs one statement and writes its result sets (COLMETADATA, ROWs, DONE) or its row count, or the
    ''' error MariaDB raised. Inside an RPC the per-statement tokens are DONEINPROC and the end is
    ''' RETURNSTATUS + DONEPROC. last says whether this is the end of the reply.
    ''' </summary>
    Private Sub Run(w As TokenWriter, sql As String, parameters As List(Of MySqlParameter), isRpc As Boolean, last As Boolean)
        If trace Then Console.WriteLine("[{0}] {1}{2}", conn.ServerThread, sql,
            String.Concat(parameters.Select(Function(p) String.Format(" {0}={1}", p.ParameterName, Shorten(p.Value)))))
        Dim inner = If(isRpc, TokenDoneInProc, TokenDone)
        Dim pendingRows As Long = -1 ' rows of a result set whose DONE is not yet written
        Dim affected As Integer = -1
        Try
            If conn.State <> ConnectionState.Open Then conn.Close() : conn.Open()
            Using cmd As New MySqlCommand(sql, conn)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using reader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim resultSet As New TokenWriter()
                            Dim rows = WriteResultSet(resultSet, reader)
                            If pendingRows >= 0 Then w.Done(inner, DoneMore Or DoneCount, CurCmdSelect, pendingRows)
                            w.Raw(resultSet.ToArray())
                            pendingRows = rows
                        End If
                    Loop While reader.NextResult()
                    affected = reader.RecordsAffected
                End Using
            End Using
        Catch ex As Exception When Not TypeOf ex Is IOException
            Console.Error.WriteLine("Error {0}: {1}  <- {2}", ErrorNumber(ex), ex.Message, Shorten(sql))
            If pendingRows >= 0 Then w.Done(inner, DoneMore Or DoneCount, CurCmdSelect, pendingRows)
            w.ErrorToken(ErrorNumber(ex), 1, 16, ex.Message, "standin", If(isRpc, Shorten(sql), ""), 1)
            w.Done(If(isRpc, TokenDoneProc, TokenDone), DoneError Or If(last, DoneFinal, DoneMore), 0, 0)
            Return
        End Try
        Dim more = If(last, DoneFinal, DoneMore)
        If isRpc Then
            If pendingRows >= 0 Then
                w.Done(TokenDoneInProc, DoneMore Or DoneCount, CurCmdSelect, pendingRows)
            ElseIf affected >= 0 Then
                w.Done(TokenDoneInProc, DoneMore Or DoneCount, 0, affected)
            End If
            w.ReturnStatus(0)
            w.Done(TokenDoneProc, more, 0, 0)
        ElseIf pendingRows >= 0 Then
            w.Done(TokenDone, more Or DoneCount, CurCmdSelect, pendingRows)
        ElseIf affected >= 0 Then
            w.Done(TokenDone, more Or DoneCount, 0, affected)
        Else
            w.Done(TokenDone, more, 0, 0)
        End If
    End Sub

    Private Shared Function ErrorNumber(ex As Exception) As Integer
        If TypeOf ex Is MySqlException Then Return CType(ex, MySqlException).Number
        Return 50000
    End Function

    Private Shared Function Shorten(value As Object) As String
        Dim s = If(value Is Nothing OrElse IsDBNull(value), "NULL", TdsColumn.TextOf(value))
        Return If(s.Length > 100, s.Substring(0, 100) & "...", s)
    End Function

    ''' <summary>Reads one whole result set and writes COLMETADATA and its ROW tokens; returns the row count.</summary>
    Private Shared Function WriteResultSet(w As TokenWriter, reader As MySqlDataReader) As Long
        Dim schema = reader.GetColumnSchema()
        Dim rows As New List(Of Object())()
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim columns(reader.FieldCount - 1) As TdsColumn
        For i = 0 To columns.Length - 1
            Dim ordinal = i
            columns(i) = ColumnFor(schema(i), reader.GetFieldType(i), rows.Select(Function(row) row(ordinal)))
        Next
        w.U8(&H81)
        w.U16(columns.Length)
        For Each c In columns
            c.WriteMetadata(w)
        Next
        For Each row In rows
            w.U8(&HD1)
            For i = 0 To columns.Length - 1
                columns(i).WriteValue(w, row(i))
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>Chooses the TDS type of a result column from MariaDB's metadata (and, for text, the values).</summary>
    Private Shared Function ColumnFor(info As DbColumn, type As Type, values As IEnumerable(Of Object)) As TdsColumn
        Dim c As New TdsColumn With {.Name = If(info.ColumnName, "")}
        Dim typeName = If(info.DataTypeName, "").ToUpperInvariant()
        Dim declared = If(info.ColumnSize, 0)
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v))
        If type Is GetType(Boolean) OrElse (typeName = "BIT" AndAlso declared = 1) Then
            c.Type = TdsColumn.Kind.Bit
        ElseIf type Is GetType(Long) OrElse type Is GetType(ULong) OrElse type Is GetType(UInteger) Then
            c.Type = TdsColumn.Kind.Int : c.Size = 8
        ElseIf type Is GetType(Short) Then
            c.Type = TdsColumn.Kind.Int : c.Size = 2
        ElseIf type Is GetType(Byte) Then
            c.Type = TdsColumn.Kind.Int : c.Size = 1
        ElseIf type Is GetType(Integer) OrElse type Is GetType(SByte) OrElse type Is GetType(UShort) Then
            c.Type = TdsColumn.Kind.Int : c.Size = 4
        ElseIf type Is GetType(Double) OrElse type Is GetType(Single) Then
            c.Type = TdsColumn.Kind.Float
        ElseIf type Is GetType(Decimal) Then
            c.Type = TdsColumn.Kind.DecimalN
            c.Scale = DecimalScale(Math.Min(If(info.NumericScale, 0), 28), present.Select(Function(v) CDec(v)))
        ElseIf type Is GetType(DateTime) OrElse type Is GetType(DateTimeOffset) Then
            c.Type = TdsColumn.Kind.DateTime
        ElseIf type Is GetType(Byte()) Then
            Dim longest = present.Select(Function(v) CType(v, Byte()).Length).DefaultIfEmpty(0).Max()
            Dim isMax = typeName.Contains("BLOB") OrElse declared > 8000 OrElse longest > 8000
            c.Type = If(isMax, TdsColumn.Kind.VarBinaryMax, TdsColumn.Kind.VarBinary)
            c.Size = Math.Max(1, Math.Max(declared, longest))
        Else ' text, TIME, and anything else as its text
            Dim longest = present.Select(Function(v) TdsColumn.TextOf(v).Length).DefaultIfEmpty(0).Max()
            Dim isMax = typeName.Contains("TEXT") OrElse typeName = "JSON" OrElse declared > 4000 OrElse longest > 4000
            c.Type = If(isMax, TdsColumn.Kind.NVarCharMax, TdsColumn.Kind.NVarChar)
            c.Size = 2 * Math.Max(1, Math.Max(declared, longest))
        End If
        Return c
    End Function

    ''' <summary>
    ''' The scale a DECIMALN column goes out with: MariaDB's, lowered where needed so that every value still
    ''' fits the 96 bits of a .NET Decimal (SqlClient hands DECIMAL values out as Decimal).
    ''' </summary>
    Private Shared Function DecimalScale(scale As Integer, values As IEnumerable(Of Decimal)) As Integer
        Dim largest = values.Select(Function(v) Math.Abs(v)).DefaultIfEmpty(0D).Max()
        While scale > 0 AndAlso largest >= Decimal.MaxValue / CDec(10 ^ scale)
            scale -= 1
        End While
        Return scale
    End Function
End Class
