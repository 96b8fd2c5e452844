' Stand-in for the host's data access (PROCNASA) and for its SQL Server; not the real thing.
' The data lives in SQLite files through Mono.Data.Sqlite. Before a statement runs, the few
' SQL Server forms that the project's statements use are turned into SQLite's.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace LORVAVEX.PROCNASA.[GLOBAL]
    ''' <summary>The host's connection strings; here SQLite's ("Data Source=file").</summary>
    Public Class CONFIG
        Public Shared Property SystemConnectionString As String
        Public Shared Property EstuderConnectionString As String
    End Class

    Public Class CLS_Usuario
        Public Property Login As String
    End Class

    Public Module ModGlobal
        ''' <summary>The signed-in user.</summary>
        Public gUsuario As New CLS_Usuario
    End Module
End Namespace

Namespace LORVAVEX.PROCNASA
    Public Module Funciones
        ''' <summary>Doubles single quotes for a SQL text literal.</summary>
        Public Function sqlEscape(ByVal Text As String) As String
            Return If(Text, "").Replace("'", "''")
        End Function
    End Module
End Namespace

Namespace LORVAVEX.PROCNASA.Clases
    ''' <summary>
    ''' One open connection and transaction for the system and for the Estuder database. The
    ''' properties stay Nothing until started, and again after the commit or roll back.
    ''' </summary>
    Public Class CLS_CHKConnections
        Private mSystemString, mEstuderString As String
        Public Property SystemConnection As SqliteConnection
        Public Property SystemTransaction As SqliteTransaction
        Public Property EstuderConnection As SqliteConnection
        Public Property EstuderTransaction As SqliteTransaction

        Public Sub StartConnectionsAndTransactions()
            mSystemString = CONFIG.SystemConnectionString
            mEstuderString = CONFIG.EstuderConnectionString
            If Not String.IsNullOrEmpty(mSystemString) Then
                SystemConnection = DataAccess.SqlHelper.OpenConnection(mSystemString)
                SystemTransaction = SystemConnection.BeginTransaction()
            End If
            If Not String.IsNullOrEmpty(mEstuderString) AndAlso mEstuderString <> mSystemString Then
                EstuderConnection = DataAccess.SqlHelper.OpenConnection(mEstuderString)
                EstuderTransaction = EstuderConnection.BeginTransaction()
            End If
        End Sub

        ''' <summary>The open transaction for this connection string, or Nothing.</summary>
        Friend Function TransactionFor(ByVal ConnectionString As String) As SqliteTransaction
            If SystemTransaction IsNot Nothing AndAlso ConnectionString = mSystemString Then Return SystemTransaction
            If EstuderTransaction IsNot Nothing AndAlso ConnectionString = mEstuderString Then Return EstuderTransaction
            Return Nothing
        End Function

        Public Sub CloseWithCommit()
            Close(True)
        End Sub

        Public Sub CloseWithRollBack()
            Close(False)
        End Sub

        Private Sub Close(ByVal Commit As Boolean)
            For Each pair In {Tuple.Create(SystemConnection, SystemTransaction), Tuple.Create(EstuderConnection, EstuderTransaction)}
                If pair.Item2 IsNot Nothing Then
                    If Commit Then pair.Item2.Commit() Else pair.Item2.Rollback()
                End If
                If pair.Item1 IsNot Nothing Then pair.Item1.Close()
            Next
            SystemConnection = Nothing : SystemTransaction = Nothing
            EstuderConnection = Nothing : EstuderTransaction = Nothing
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.DataAccess
    Public NotInheritable Class SqlHelper
        ''' <summary>While it holds open transactions, statements for their connection strings run inside them.</summary>
        Public Shared Property CHKConnections As Clases.CLS_CHKConnections

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(SqlServerLen))
            SqliteFunction.RegisterFunction(GetType(SqlServerLike))
        End Sub

        Public Shared Function ExecuteNonQuery(ByVal Sql As String, ByVal ConnectionString As String) As Integer
            Return CInt(Run(Sql, ConnectionString, Nothing, Nothing, False))
        End Function

        Public Shared Function ExecuteDatatable(ByVal Sql As String, ByVal ConnectionString As String) As DataTable
            Return CType(Run(Sql, ConnectionString, Nothing, Nothing, True), DataTable)
        End Function

        ''' <summary>Whether a function or procedure of that name is defined in the system database.</summary>
        Public Shared Function StoreProcedureExists(ByVal Name As String) As Boolean
            Return Query("select Name from StandIn_Functions where Name = @Name", CONFIG.SystemConnectionString, {"@Name"}, {Name}).Rows.Count > 0
        End Function

        Friend Shared Function Query(ByVal Sql As String, ByVal ConnectionString As String, ByVal Fields As String(), ByVal Values As Object()) As DataTable
            Return CType(Run(Sql, ConnectionString, Fields, Values, True), DataTable)
        End Function

        Friend Shared Function OpenConnection(ByVal ConnectionString As String) As SqliteConnection
            Dim cn As New SqliteConnection(ConnectionString)
            cn.Open()
            Dim tables As New List(Of String) From {"StandIn_Functions (Name TEXT COLLATE NOCASE PRIMARY KEY, Parameters TEXT, Body TEXT)"}
            If ConnectionString = CONFIG.EstuderConnectionString Then
                tables.Add("dbDBFILE01 (ID01 INTEGER PRIMARY KEY AUTOINCREMENT, PADRE01 INTEGER, DESCRIP01 TEXT COLLATE NOCASE, TIPO01 INTEGER, OPCION01 TEXT COLLATE NOCASE, ARCHIVO01 TEXT COLLATE NOCASE, PARAM01 TEXT COLLATE NOCASE, IDREF01 INTEGER, IMAGEN01 BLOB, ProgramCode TEXT COLLATE NOCASE)")
                tables.Add("dbCONFIG99 (EMPRESA99 TEXT COLLATE NOCASE)")
                tables.Add("RibbonConfiguration (Id INTEGER PRIMARY KEY AUTOINCREMENT, Description TEXT COLLATE NOCASE, ParentId INTEGER, Orden INTEGER, ItemType INTEGER, ProgramCode TEXT COLLATE NOCASE, MenuOptionId INTEGER)")
            End If
            If ConnectionString <> CONFIG.EstuderConnectionString OrElse ConnectionString = CONFIG.SystemConnectionString Then
                tables.Add("StandIn_Books (Name TEXT COLLATE NOCASE PRIMARY KEY, HeaderTable TEXT COLLATE NOCASE, Folio INTEGER)")
                tables.Add("StandIn_Procedures (Id INTEGER PRIMARY KEY AUTOINCREMENT, Code TEXT COLLATE NOCASE, Description TEXT, Name TEXT COLLATE NOCASE, StoredProcedure TEXT)")
                tables.Add("StandIn_ProgramParameters (Id INTEGER PRIMARY KEY AUTOINCREMENT, ProcedureId INTEGER, Name TEXT COLLATE NOCASE, Description TEXT, FieldType TEXT, Comparator TEXT, DefaultValue TEXT, Type TEXT, EnvironmentVariable INTEGER, Mandatory INTEGER, Read_Only INTEGER)")
                tables.Add("StandIn_FileAttach (ID INTEGER PRIMARY KEY AUTOINCREMENT, IdSec INTEGER, ProgramSec TEXT COLLATE NOCASE, FileName TEXT, FileData BLOB, ContentType TEXT, AttachDate TEXT)")
            End If
            For Each table In tables
                Using cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS " & table, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Return cn
        End Function

        ''' <summary>
        ''' Runs a batch on the open transaction for this connection string, or on a connection of
        ''' its own. Fill gives the DataTable of the last query, else the count of rows changed.
        ''' </summary>
        Friend Shared Function Run(ByVal Sql As String, ByVal ConnectionString As String, ByVal Fields As String(), ByVal Values As Object(), ByVal Fill As Boolean) As Object
            Dim tx As SqliteTransaction = If(CHKConnections Is Nothing, Nothing, CHKConnections.TransactionFor(ConnectionString))
            Dim cn As SqliteConnection = If(tx Is Nothing, OpenConnection(ConnectionString), tx.Connection)
            Try
                Return RunBatch(cn, tx, Sql, Fields, Values, Fill)
            Finally
                If tx Is Nothing Then cn.Close()
            End Try
        End Function

        Private Shared ReadOnly IfExistsForm As New Regex("\G\s*IF\s*\(?\s*(NOT\s+)?EXISTS\s*\(", RegexOptions.IgnoreCase)
        Private Shared ReadOnly BeginForm As New Regex("\G[\s)]*BEGIN\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly EndForm As New Regex("\bEND\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly FunctionForm As New Regex("\G\s*(CREATE|ALTER)\s+FUNCTION\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*\((.*?)\)\s*RETURNS\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ''' <summary>Statements stand on separate lines or end in ';'; IF [NOT] EXISTS (query) BEGIN ... END runs its body when the test holds.</summary>
        Private Shared Function RunBatch(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal Sql As String, ByVal Fields As String(), ByVal Values As Object(), ByVal Fill As Boolean) As Object
            Dim result As Object = If(Fill, CObj(New DataTable), 0)
            Dim pos As Integer = 0
            Do While pos < Sql.Length
                Dim ifMatch = IfExistsForm.Match(Sql, pos)
                Dim fnMatch = FunctionForm.Match(Sql, pos)
                If ifMatch.Success Then
                    Dim open As Integer = ifMatch.Index + ifMatch.Length - 1
                    Dim close As Integer = MatchParen(Sql, open)
                    Dim beginMatch = BeginForm.Match(Sql, close + 1)
                    ' The block ends at the first END found after BEGIN. A CASE ... END or a
                    ' nested BEGIN ... END inside the body therefore closes it early here, while
                    ' SQL Server pairs each END with its own BEGIN or CASE.
                    Dim endMatch = EndForm.Match(Sql, beginMatch.Index + beginMatch.Length)
                    ' Only the IF [NOT] EXISTS (...) BEGIN ... END form is understood. An IF whose
                    ' body is a single statement without BEGIN throws here, though SQL Server
                    ' accepts it. A following ELSE is not treated as part of the IF; it is read as
                    ' the start of the next statement.
                    If Not beginMatch.Success OrElse Not endMatch.Success Then Throw New Exception("Incorrect syntax near 'IF'.")
                    Dim query = Translate(cn, tx, Sql.Substring(open + 1, close - open - 1))
                    Dim found As Boolean
                    Using cmd As New SqliteCommand("select exists(" & query & ")", cn, tx)
                        found = Convert.ToInt64(cmd.ExecuteScalar()) <> 0
                    End Using
                    If found Xor ifMatch.Groups(1).Success Then
                        Dim body = Sql.Substring(beginMatch.Index + beginMatch.Length, endMatch.Index - beginMatch.Index - beginMatch.Length)
                        result = Combine(result, RunBatch(cn, tx, body, Fields, Values, Fill))
                    End If
                    pos = endMatch.Index + endMatch.Length
                ElseIf fnMatch.Success Then
                    DefineFunction(cn, tx, Sql, fnMatch)
                    pos = Sql.Length
                Else
                    ' Each line break ends a statement here, so a statement written across several
                    ' lines runs as separate pieces. SQL Server reads such a statement whole.
                    Dim stop_ As Integer = StatementEnd(Sql, pos)
                    Dim statement = Sql.Substring(pos, stop_ - pos).Trim()
                    If statement <> "" Then result = Combine(result, Execute(cn, tx, Translate(cn, tx, statement), Fields, Values, Fill))
                    pos = stop_ + 1
                End If
            Loop
            Return result
        End Function

        Private Shared Function Combine(ByVal Before As Object, ByVal After As Object) As Object
            If TypeOf Before Is Integer Then Return CInt(Before) + CInt(After)
            Return After
        End Function

        Private Shared Function Execute(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal Sql As String, ByVal Fields As String(), ByVal Values As Object(), ByVal Fill As Boolean) As Object
            Using cmd As New SqliteCommand(Sql, cn, tx)
                If Fields IsNot Nothing Then
                    For i As Integer = 0 To Fields.Length - 1
                        If Sql.IndexOf(Fields(i), StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.AddWithValue(Fields(i), If(Values(i), DBNull.Value))
                    Next
                End If
                If Not Fill Then Return cmd.ExecuteNonQuery()
                ' SQLite types each value, not each column: a column takes the type its values share.
                Dim dt As New DataTable
                Dim rows As New List(Of Object())
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim column = i
                        Dim types = rows.Where(Function(r) Not IsDBNull(r(column))).Select(Function(r) r(column).GetType()).Distinct().ToList()
                        ' A column that holds only NULLs, has no rows, or holds values of more
                        ' than one type becomes Object. A table filled from SQL Server instead
                        ' takes each column's type from its declared type.
                        dt.Columns.Add(reader.GetName(i), If(types.Count = 1, types(0), GetType(Object)))
                    Next
                End Using
                For Each row In rows
                    dt.Rows.Add(row)
                Next
                Return dt
            End Using
        End Function

        ''' <summary>Index of the ')' that closes the '(' at Open, skipping quoted text.</summary>
        Private Shared Function MatchParen(ByVal Sql As String, ByVal Open As Integer) As Integer
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            For i As Integer = Open To Sql.Length - 1
                Dim c = Sql(i)
                If c = "'"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso c = "("c Then
                    depth += 1
                ElseIf Not quoted AndAlso c = ")"c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Throw New Exception("Incorrect syntax: unclosed parenthesis.")
        End Function

        ''' <summary>End of the statement at Start: the next line break or ';' outside quotes.</summary>
        Private Shared Function StatementEnd(ByVal Sql As String, ByVal Start As Integer) As Integer
            Dim quoted As Boolean = False
            For i As Integer = Start To Sql.Length - 1
                Dim c = Sql(i)
                If c = "'"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso (c = ";"c OrElse c = vbLf OrElse c = vbCr) Then
                    Return i
                End If
            Next
            Return Sql.Length
        End Function

        ''' <summary>The arguments of a call, split at its top-level commas.</summary>
        Private Shared Function SplitArguments(ByVal Text As String) As List(Of String)
            Dim args As New List(Of String)
            Dim depth As Integer = 0, quoted As Boolean = False, start As Integer = 0
            For i As Integer = 0 To Text.Length - 1
                Dim c = Text(i)
                If c = "'"c Then quoted = Not quoted
                If quoted Then Continue For
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If c = ","c AndAlso depth = 0 Then
                    args.Add(Text.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            args.Add(Text.Substring(start))
            Return args
        End Function

        ''' <summary>Keeps a CREATE/ALTER FUNCTION whose body is one RETURN (expression).</summary>
        Private Shared Sub DefineFunction(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal Sql As String, ByVal Header As Match)
            Dim name = Header.Groups(2).Value
            Dim parameters = String.Join(",", Regex.Matches(Header.Groups(3).Value, "@\w+").Cast(Of Match)().Select(Function(m) m.Value))
            Dim returnMatch = New Regex("\bRETURN\s*\(", RegexOptions.IgnoreCase).Match(Sql, Header.Index + Header.Length)
            ' Only a body of one RETURN (expression) is kept. SQL Server also accepts
            ' multi-statement bodies with BEGIN ... END, which throw here.
            If Not returnMatch.Success Then Throw New Exception($"The function {name} must be one RETURN (expression).")
            Dim open = returnMatch.Index + returnMatch.Length - 1
            Dim body = Sql.Substring(open, MatchParen(Sql, open) - open + 1)
            Dim exists As Boolean
            Using cmd As New SqliteCommand("select count(*) from StandIn_Functions where Name = @Name", cn, tx)
                cmd.Parameters.AddWithValue("@Name", name)
                exists = Convert.ToInt64(cmd.ExecuteScalar()) > 0
            End Using
            Dim create = Header.Groups(1).Value.Equals("CREATE", StringComparison.OrdinalIgnoreCase)
            If create AndAlso exists Then Throw New Exception($"There is already an object named '{name}' in the database.")
            If Not create AndAlso Not exists Then Throw New Exception($"Cannot alter '{name}' because it does not exist.")
            Using cmd As New SqliteCommand("insert or replace into StandIn_Functions (Name, Parameters, Body) values (@Name, @Parameters, @Body)", cn, tx)
                cmd.Parameters.AddWithValue("@Name", name)
                cmd.Parameters.AddWithValue("@Parameters", parameters)
                cmd.Parameters.AddWithValue("@Body", body)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Turns the SQL Server forms that the project uses into SQLite's.</summary>
        Private Shared Function Translate(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal Sql As String) As String
            ' A call of a kept function is replaced by its body, with each parameter replaced by its argument.
            Using cmd As New SqliteCommand("select Name, Parameters, Body from StandIn_Functions", cn, tx)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' A call matches with or without the dbo. prefix and is inlined as text.
                        ' SQL Server requires the schema prefix when calling a scalar user
                        ' function.
                        Dim call_ As New Regex("(?:\[?dbo\]?\.)?\[?\b" & Regex.Escape(reader.GetString(0)) & "\]?\s*\(", RegexOptions.IgnoreCase)
                        Dim m = call_.Match(Sql)
                        While m.Success
                            Dim open = m.Index + m.Length - 1
                            Dim close = MatchParen(Sql, open)
                            Dim args = SplitArguments(Sql.Substring(open + 1, close - open - 1))
                            Dim body = reader.GetString(2)
                            Dim names = reader.GetString(1).Split(","c)
                            For i As Integer = 0 To Math.Min(names.Length, args.Count) - 1
                                Dim argument = args(i)
                                body = Regex.Replace(body, Regex.Escape(names(i)) & "\b", Function(x) "(" & argument & ")", RegexOptions.IgnoreCase)
                            Next
                            Sql = Sql.Substring(0, m.Index) & body & Sql.Substring(close + 1)
                            m = call_.Match(Sql)
                        End While
                    End While
                End Using
            End Using
            ' Column checks of sys.columns and INFORMATION_SCHEMA.COLUMNS
            Sql = Regex.Replace(Sql, "FROM\s+sys\.columns\s+WHERE\s+Name\s*=\s*N?'([^']*)'\s+AND\s+Object_ID\s*=\s*Object_ID\s*\(\s*N?'([^']*)'\s*\)", "FROM pragma_table_info('$2') WHERE name = '$1'", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\bdata_type\s+from\s+INFORMATION_SCHEMA\.COLUMNS\s+where\s*\(?\s*table_name\s*=\s*'([^']*)'\s*\)?\s*and\s*\(?\s*column_name\s*=\s*'([^']*)'\s*\)?", "type from pragma_table_info('$1') where name = '$2'", RegexOptions.IgnoreCase)
            ' TOP n
            Dim top = Regex.Match(Sql, "^\s*SELECT\s+TOP\s+(\d+)\b", RegexOptions.IgnoreCase)
            ' TOP is removed wherever it appears, but LIMIT is added only for a statement that
            ' starts with SELECT TOP. A TOP inside a subquery therefore returns all of its rows
            ' here, unlike in SQL Server.
            Sql = Regex.Replace(Sql, "\bTOP\s+\d+\s+", "", RegexOptions.IgnoreCase)
            If top.Success Then Sql = Sql.TrimEnd(" "c, ";"c) & " LIMIT " & top.Groups(1).Value
            ' N'text', isnull(a,b), the dbo. prefix
            Sql = Regex.Replace(Sql, "(?<![\w'])N'", "'")
            Sql = Regex.Replace(Sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\[?\bdbo\]?\.", "", RegexOptions.IgnoreCase)
            ' convert(numeric(p,s), x)
            Dim convertForm As New Regex("\bconvert\s*\(\s*numeric\s*\(\s*\d+\s*,\s*\d+\s*\)\s*,", RegexOptions.IgnoreCase)
            Dim c = convertForm.Match(Sql)
            While c.Success
                Dim open = Sql.IndexOf("("c, c.Index)
                Dim close = MatchParen(Sql, open)
                ' The precision and scale are dropped, so the value is not rounded. For example,
                ' convert(numeric(10,2), 1.234) gives 1.23 in SQL Server but 1.234 here.
                Sql = Sql.Substring(0, c.Index) & "CAST(" & Sql.Substring(c.Index + c.Length, close - c.Index - c.Length) & " AS NUMERIC)" & Sql.Substring(close + 1)
                c = convertForm.Match(Sql)
            End While
            Return Sql
        End Function
    End Class

    ''' <summary>SQL Server's LEN: the length without trailing spaces.</summary>
    <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class SqlServerLen
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args As Object()) As Object
            If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
            Return Convert.ToString(args(0)).TrimEnd(" "c).Length
        End Function
    End Class

    ''' <summary>SQL Server's LIKE: % _ [set] [^set], without regard to case.</summary>
    <SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class SqlServerLike
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args As Object()) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim pattern = Convert.ToString(args(0))
            Dim expression As New Text.StringBuilder("^")
            Dim i As Integer = 0
            While i < pattern.Length
                Dim c = pattern(i)
                Dim close = If(c = "["c, pattern.IndexOf("]"c, i + 1), -1)
                If c = "%"c Then
                    expression.Append(".*")
                ElseIf c = "_"c Then
                    expression.Append(".")
                ElseIf close > i Then
                    expression.Append(pattern.Substring(i, close - i + 1).Replace("\", "\\"))
                    i = close
                Else
                    expression.Append(Regex.Escape(c))
                End If
                i += 1
            End While
            ' Matching always ignores case, while SQL Server follows the collation of the compared
            ' text.
            Return If(Regex.IsMatch(Convert.ToString(args(1)), expression.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline), 1, 0)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation
    ''' <summary>Base of the data-layer classes: runs SQL with named parameters.</summary>
    Public Class CLS_BaseDataObject
        Private mConnectionString As String

        ''' <summary>The system connection unless set.</summary>
        Public Property ConnectionString As String
            Get
                Return If(mConnectionString, CONFIG.SystemConnectionString)
            End Get
            Set(value As String)
                mConnectionString = value
            End Set
        End Property

        Public Function ExecuteNonQuery(ByVal Sql As String, ByVal Fields As String(), ByVal Values As Object()) As Integer
            Return CInt(PROCNASA.DataAccess.SqlHelper.Run(Sql, ConnectionString, Fields, Values, False))
        End Function

        Public Function ExecuteDatatable(ByVal Sql As String, ByVal Fields As String(), ByVal Values As Object()) As DataTable
            Return PROCNASA.DataAccess.SqlHelper.Query(Sql, ConnectionString, Fields, Values)
        End Function
    End Class
End Namespace
