' stand-in for SQL Server: a small TDS server on 127.0.0.1 that hands every statement on to
' PostgreSQL through Npgsql (one PostgreSQL connection per client connection), after rewriting
' the T-SQL (TSql.vb). The TDS side is in Tds.vb.
'   SqlServer --pg "<Npgsql connection string>" --load a.sql b.sql ...   runs the files (batches
'       split on lines that are just GO), prints the failing statement and exits 1 on an error.
'   SqlServer --pg "<Npgsql connection string>" --port 14330             serves.
' Both modes first create the functions and the operator the rewrite relies on (SetupSql).
' SQLSERVER_STUB_TRACE=1 in the environment prints every statement as sent to PostgreSQL.
Imports System.Collections
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

Public Module Program
    Public PgConnString As String
    Public Trace As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_STUB_TRACE") = "1"
    ' Column names as the schema wrote them (CREATE TABLE), by lower case.
    Public SchemaNames As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Const SetupSql As String = "
CREATE TABLE IF NOT EXISTS _colcase (lname text PRIMARY KEY, name text NOT NULL);
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS $$ SELECT clock_timestamp()::timestamp(3) $$;
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE OR REPLACE FUNCTION len(numeric) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length($1::text) $$;
CREATE OR REPLACE FUNCTION str(double precision, integer DEFAULT 10, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN length(v) > $2 THEN repeat('*', $2) ELSE lpad(v, $2) END FROM (SELECT round($1::numeric, $3)::text AS v) s $$;
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
EXCEPTION WHEN duplicate_function THEN NULL;
END $$;
"

    Public Function Main(args As String()) As Integer
        Dim port = 0
        Dim files As New List(Of String)
        Dim load = False
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--pg" : i += 1 : PgConnString = args(i)
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--load" : load = True
                Case Else
                    If load Then files.Add(args(i)) Else Console.Error.WriteLine("unknown argument " & args(i)) : Return 2
            End Select
            i += 1
        End While
        If PgConnString Is Nothing OrElse (Not load AndAlso port = 0) Then
            Console.Error.WriteLine("usage: SqlServer --pg ""<Npgsql connection string>"" (--port N | --load file.sql ...)")
            Return 2
        End If
        Try
            Using c As New NpgsqlConnection(PgConnString)
                c.Open()
                Using cmd As New NpgsqlCommand(SetupSql, c) : cmd.ExecuteNonQuery() : End Using
                If load Then Return LoadFiles(c, files)
                Using cmd As New NpgsqlCommand("SELECT name FROM _colcase", c), rd = cmd.ExecuteReader()
                    While rd.Read() : SchemaNames(rd.GetString(0)) = rd.GetString(0) : End While
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer stand-in: " & ex.Message)
            Return 1
        End Try
        Return Serve(port)
    End Function

    Private Function LoadFiles(c As NpgsqlConnection, files As List(Of String)) As Integer
        For Each f In files
            Dim batches = Regex.Split(File.ReadAllText(f), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each b In batches
                For Each st In TSql.SplitStatements(TSql.Tokenize(b))
                    Try
                        RunStatement(c, st)
                    Catch ex As Exception
                        Console.Error.WriteLine(f & ": " & ErrorText(ex))
                        Console.Error.WriteLine("  statement: " & String.Concat(st.Select(Function(t) t.Text)).Trim())
                        Console.Error.WriteLine("  sent as:   " & TSql.ToPg(st))
                        Return 1
                    End Try
                Next
            Next
        Next
        ' Identity columns loaded with explicit values: move their sequences past the largest value.
        Dim fix As New List(Of String)
        Using cmd As New NpgsqlCommand("SELECT table_name, column_name FROM information_schema.columns WHERE is_identity = 'YES' AND table_schema = current_schema()", c), rd = cmd.ExecuteReader()
            While rd.Read()
                Dim tq = """" & rd.GetString(0) & """", cq = """" & rd.GetString(1) & """"
                fix.Add("SELECT setval(pg_get_serial_sequence('" & tq & "', '" & rd.GetString(1) & "'), COALESCE((SELECT max(" & cq & ") FROM " & tq & "), 0) + 1, false)")
            End While
        End Using
        For Each s In fix
            Using cmd As New NpgsqlCommand(s, c) : cmd.ExecuteNonQuery() : End Using
        Next
        Return 0
    End Function

    Private Function Serve(port As Integer) As Integer
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1:" & port)
        Dim spid = 50
        Do
            Dim s = l.AcceptSocket()
            spid += 1
            Dim sess As New TdsSession(s, spid)
            Dim th As New Thread(AddressOf sess.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    Public Function ErrorText(ex As Exception) As String
        Dim pe = TryCast(ex, PostgresException)
        If pe IsNot Nothing Then Return pe.MessageText
        Return ex.Message
    End Function

    ' Runs one statement; a result set comes back whole, its column names spelt as in the statement's
    ' aliases and select lists, else as the schema wrote them (_colcase), else as elsewhere in the statement.
    Public Function RunStatement(c As NpgsqlConnection, st As List(Of Tok)) As StmtResult
        Dim res As New StmtResult
        If TSql.IsIgnoredSet(st) Then Return res
        Dim sql = TSql.ToPg(st)
        If Trace Then Console.Error.WriteLine("[pg] " & sql)
        Dim first = TSql.FirstWord(st)
        Using cmd As New NpgsqlCommand(sql, c)
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim names As Dictionary(Of String, String) = Nothing, others As Dictionary(Of String, String) = Nothing
                    TSql.NameMaps(st, names, others)
                    res.Cols = New List(Of ColInfo)
                    For i = 0 To rd.FieldCount - 1
                        Dim n = rd.GetName(i)
                        If n = "?column?" Then
                            n = ""
                        ElseIf names.ContainsKey(n) Then
                            n = names(n)
                        ElseIf SchemaNames.ContainsKey(n) Then
                            n = SchemaNames(n)
                        ElseIf others.ContainsKey(n) Then
                            n = others(n)
                        End If
                        res.Cols.Add(New ColInfo(n, rd.GetFieldType(i), rd.GetDataTypeName(i)))
                    Next
                    While rd.Read()
                        Dim row(rd.FieldCount - 1) As Object
                        For i = 0 To rd.FieldCount - 1
                            row(i) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                        Next
                        res.Rows.Add(row)
                    End While
                    For i = 0 To res.Cols.Count - 1
                        res.Cols(i).Fit(res.Rows, i)
                    Next
                    res.Count = res.Rows.Count
                    res.CurCmd = &HC1
                Else
                    rd.Close()
                    res.Count = rd.RecordsAffected
                End If
            End Using
            If res.Cols Is Nothing Then
                Select Case first
                    Case "INSERT" : res.CurCmd = &HC3
                    Case "DELETE" : res.CurCmd = &HC4
                    Case "UPDATE" : res.CurCmd = &HC5
                End Select
                If res.CurCmd = 0 Then res.Count = -1 Else res.Count = Math.Max(0, res.Count)
            End If
        End Using
        Dim cols = TSql.CreateTableColumns(st)
        If cols IsNot Nothing Then
            For Each n In cols
                Using cmd As New NpgsqlCommand("INSERT INTO _colcase (lname, name) VALUES (@l, @n) ON CONFLICT (lname) DO UPDATE SET name = excluded.name", c)
                    cmd.Parameters.AddWithValue("l", n.ToLowerInvariant())
                    cmd.Parameters.AddWithValue("n", n)
                    cmd.ExecuteNonQuery()
                End Using
                SchemaNames(n) = n
            Next
        End If
        Return res
    End Function
End Module

Public Class StmtResult
    Public Cols As List(Of ColInfo)      ' Nothing: no result set
    Public Rows As New List(Of Object())
    Public Count As Long = -1            ' -1: no row count
    Public CurCmd As Integer
End Class

' One result column and how it goes out in TDS.
Public Class ColInfo
    Public Name As String
    Public Kind As Char      ' i int, d decimal, f float, b bit, t datetime, s string
    Public Size As Integer   ' bytes of an int or float
    Public Scale As Integer  ' decimal scale
    Public IsMax As Boolean  ' string longer than 4000 characters: NVARCHAR(MAX)
    Private ScaleKnown As Boolean

    Public Sub New(n As String, ft As Type, pgType As String)
        Name = n
        Kind = "s"c
        Select Case Type.GetTypeCode(ft)
            Case TypeCode.Int16 : Kind = "i"c : Size = 2
            Case TypeCode.Int32 : Kind = "i"c : Size = 4
            Case TypeCode.Int64 : Kind = "i"c : Size = 8
            Case TypeCode.Single : Kind = "f"c : Size = 4
            Case TypeCode.Double : Kind = "f"c : Size = 8
            Case TypeCode.Boolean : Kind = "b"c
            Case TypeCode.DateTime : Kind = "t"c
            Case TypeCode.Decimal
                Kind = "d"c
                Dim m = Regex.Match(pgType, "\(\s*\d+\s*,\s*(\d+)\s*\)")
                If m.Success Then Scale = CInt(m.Groups(1).Value) : ScaleKnown = True
        End Select
        If ft Is GetType(DateTimeOffset) OrElse ft Is GetType(DateOnly) Then Kind = "t"c
    End Sub

    ' Settles what depends on the values: an unconstrained numeric's scale, bigint values that fit an
    ' int (count(*) and sum() of ints are int in SQL Server), NVARCHAR(MAX) for long strings.
    Public Sub Fit(rows As List(Of Object()), i As Integer)
        Dim allInt = True
        For Each r In rows
            Dim v = r(i)
            If v Is Nothing Then Continue For
            Select Case Kind
                Case "d"c
                    If Not ScaleKnown Then Scale = Math.Max(Scale, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF)
                Case "i"c
                    If Size = 8 AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then allInt = False
                Case "s"c
                    If ToText(v).Length > 4000 Then IsMax = True
            End Select
        Next
        If Kind = "i"c AndAlso Size = 8 AndAlso allInt Then Size = 4
    End Sub

    Public Shared Function ToText(v As Object) As String
        If TypeOf v Is String Then Return DirectCast(v, String)
        If TypeOf v Is Byte() Then Return "0x" & Convert.ToHexString(DirectCast(v, Byte()))
        If TypeOf v Is TimeOnly Then Return DirectCast(v, TimeOnly).ToString("HH:mm:ss.FFFFFFF", Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
