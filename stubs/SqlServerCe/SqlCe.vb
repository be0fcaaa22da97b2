' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which has no build for this machine.
' Every statement is handed on to SQLite through Mono.Data.Sqlite; only the members LanlaNix calls
' are here. The SQL CE dialect of the program's own SQL is turned into SQLite's by Translate.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Public Enum ResultSetOptions
        None = 0
        Updatable = 1
        Scrollable = 2
    End Enum

    Public Enum DbSeekOptions
        FirstEqual = 1
    End Enum

    Public Class SqlCeEngine
        Private mFile As String

        Public Sub New(ByVal connectionString As String)
            mFile = SqlCeConnection.FileOf(connectionString)
        End Sub

        Public Sub CreateDatabase()
            If File.Exists(mFile) Then Throw New IOException("The database file already exists: " & mFile)
            SqliteConnection.CreateFile(mFile)
        End Sub
    End Class

    Public Class SqlCeConnection
        Implements IDisposable

        Friend Sqlite As SqliteConnection

        ''' <summary>In SQLite's WAL journal mode, as in SQL CE, a reader left open does not keep other connections from writing.</summary>
        Public Sub New(ByVal connectionString As String)
            Sqlite = New SqliteConnection("Data Source=" & FileOf(connectionString) & ";FailIfMissing=True;Default Timeout=10;Journal Mode=WAL")
        End Sub

        ''' <summary>The file of "Data Source=...", with the device's backslashes as this machine's separator.</summary>
        Friend Shared Function FileOf(ByVal connectionString As String) As String
            Dim m As Match = Regex.Match(connectionString, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            Return m.Groups(1).Value.Trim().Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Public Sub Open()
            Sqlite.Open()
        End Sub

        ''' <summary>SQLite rolls back a transaction that was not committed when its connection closes.</summary>
        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(Nothing, Me)
        End Function

        Public Function BeginTransaction() As SqlCeTransaction
            Return New SqlCeTransaction(Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub

        ''' <summary>A SQLite command whose values bind to @p0, @p1, ... in order.</summary>
        Friend Function Run(ByVal sql As String, ByVal ParamArray values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, Sqlite)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, values(i)))
            Next
            Return cmd
        End Function
    End Class

    Public Class SqlCeTransaction
        Private mConnection As SqlCeConnection

        Friend Sub New(ByVal connection As SqlCeConnection)
            mConnection = connection
            mConnection.Run("BEGIN").ExecuteNonQuery()
        End Sub

        Public Sub Commit()
            mConnection.Run("COMMIT").ExecuteNonQuery()
        End Sub
    End Class

    Public Class SqlCeParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    ''' <summary>Names match without regard to a leading '@' or to case, as in SQL CE.</summary>
    Public Class SqlCeParameterCollection
        Private mList As New List(Of SqlCeParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
            Dim p As New SqlCeParameter With {.ParameterName = parameterName, .Value = value}
            mList.Add(p)
            Return p
        End Function

        Public Function Add(ByVal parameterName As String, ByVal type As SqlDbType) As SqlCeParameter
            Return AddWithValue(parameterName, DBNull.Value)
        End Function

        Default Public ReadOnly Property Item(ByVal parameterName As String) As SqlCeParameter
            Get
                Dim p As SqlCeParameter = Find(parameterName)
                If p Is Nothing Then Throw New IndexOutOfRangeException("No parameter " & parameterName)
                Return p
            End Get
        End Property

        Friend Function Find(ByVal parameterName As String) As SqlCeParameter
            Return mList.Find(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class SqlCeCommand
        Private mConnection As SqlCeConnection

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property IndexName As String
        Public Property Transaction As SqlCeTransaction
        Public ReadOnly Property Parameters As New SqlCeParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            mConnection = connection
        End Sub

        ''' <summary>SQL CE's dialect in the program's SQL, said in SQLite's.</summary>
        Friend Shared Function Translate(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "@@Identity", "last_insert_rowid()", RegexOptions.IgnoreCase)
            ' SQLite keeps no column types to alter: the statement only checks that the column is there.
            sql = Regex.Replace(sql, "^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(\S+)\s.*$", "SELECT $2 FROM $1 LIMIT 0", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return Regex.Replace(sql, "INFORMATION_SCHEMA\.COLUMNS\s+WHERE\s+TABLE_NAME\s*=\s*('[^']*')\s+AND\s+COLUMN_NAME\s*=", "pragma_table_info($1) WHERE name COLLATE NOCASE =", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>A fresh SQLite command each time, so a command runs again while its last reader is open.
        ''' Parameters the statement does not name are left out; an Enum binds as its number.</summary>
        Private Function Prepare() As SqliteCommand
            Dim cmd As SqliteCommand = mConnection.Run(Translate(CommandText))
            Dim bound As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each m As Match In Regex.Matches(cmd.CommandText, "(?<![@\w])@\w+")
                If bound.Add(m.Value) Then
                    Dim value As Object = Parameters(m.Value).Value
                    If TypeOf value Is [Enum] Then value = Convert.ToInt64(value)
                    cmd.Parameters.Add(New SqliteParameter(m.Value, If(value, DBNull.Value)))
                End If
            Next
            Return cmd
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Dim cmd As SqliteCommand = Prepare()
            Return New SqlCeDataReader(cmd, cmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>TableDirect: CommandText names the table, IndexName the index Seek uses.</summary>
        Public Function ExecuteResultSet(ByVal options As ResultSetOptions) As SqlCeResultSet
            Return New SqlCeResultSet(mConnection, CommandText, IndexName)
        End Function
    End Class

    Public Class SqlCeDataReader
        Private mCommand As SqliteCommand
        Private mReader As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand, ByVal reader As SqliteDataReader)
            mCommand = command
            mReader = reader
        End Sub

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return mReader.IsDBNull(ordinal)
        End Function

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return mReader.GetValue(ordinal)
        End Function

        Public Function GetInt32(ByVal ordinal As Integer) As Integer
            Return Convert.ToInt32(GetValue(ordinal))
        End Function

        Public Function GetString(ByVal ordinal As Integer) As String
            Return CStr(GetValue(ordinal))
        End Function

        Public Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(ordinal))
        End Function

        Public Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return Convert.ToDecimal(GetValue(ordinal))
        End Function

        Public Function GetDateTime(ByVal ordinal As Integer) As DateTime
            Return Convert.ToDateTime(GetValue(ordinal))
        End Function

        Public Sub Close()
            mReader.Close()
            mCommand.Dispose()
        End Sub
    End Class

    ''' <summary>A new row's values by ordinal, the table's column order; unset values are NULL.</summary>
    Public Class SqlCeUpdatableRecord
        Friend Values() As Object

        Friend Sub New(ByVal fieldCount As Integer)
            Values = Enumerable.Repeat(Of Object)(DBNull.Value, fieldCount).ToArray()
        End Sub

        Public Sub SetValue(ByVal ordinal As Integer, ByVal value As Object)
            Values(ordinal) = If(value, DBNull.Value)
        End Sub

        Public Sub SetInt32(ByVal ordinal As Integer, ByVal value As Integer)
            SetValue(ordinal, value)
        End Sub

        Public Sub SetString(ByVal ordinal As Integer, ByVal value As String)
            SetValue(ordinal, value)
        End Sub

        Public Sub SetBoolean(ByVal ordinal As Integer, ByVal value As Boolean)
            SetValue(ordinal, value)
        End Sub
    End Class

    ''' <summary>A table opened TableDirect: Seek finds the first row whose index column equals the key,
    ''' Read stands on it, the Set methods change it and Update writes it back.</summary>
    Public Class SqlCeResultSet
        Inherits SqlCeUpdatableRecord

        Private mConnection As SqlCeConnection
        Private mTable As String
        Private mColumns As New List(Of String)
        Private mKeyColumn As String
        Private mRowId As Object

        Friend Sub New(ByVal connection As SqlCeConnection, ByVal table As String, ByVal indexName As String)
            MyBase.New(0)
            mConnection = connection
            mTable = table
            Using r As SqliteDataReader = connection.Run("PRAGMA table_info([" & table & "])").ExecuteReader()
                While r.Read()
                    mColumns.Add(r.GetString(1))
                End While
            End Using
            If Not String.IsNullOrEmpty(indexName) Then
                mKeyColumn = CStr(connection.Run("SELECT name FROM pragma_index_info(@p0)", indexName).ExecuteScalar())
            End If
            Values = CreateRecord().Values
        End Sub

        Private ReadOnly Property ColumnList(ByVal format As String) As String
            Get
                Return String.Join(", ", mColumns.Select(Function(c, i) String.Format(format, c, i)))
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Convert.ToBoolean(mConnection.Run("SELECT EXISTS(SELECT 1 FROM [" & mTable & "])").ExecuteScalar())
            End Get
        End Property

        Public Function Seek(ByVal options As DbSeekOptions, ByVal ParamArray keys() As Object) As Boolean
            mRowId = Nothing
            Using r As SqliteDataReader = mConnection.Run("SELECT rowid, * FROM [" & mTable & "] WHERE [" & mKeyColumn & "] = @p0 ORDER BY rowid LIMIT 1", keys(0)).ExecuteReader()
                If Not r.Read() Then Return False
                mRowId = r.GetValue(0)
                For i As Integer = 0 To mColumns.Count - 1
                    Values(i) = r.GetValue(i + 1)
                Next
            End Using
            Return True
        End Function

        Public Function Read() As Boolean
            Return mRowId IsNot Nothing
        End Function

        Public Sub Update()
            Dim args As New List(Of Object)(Values)
            args.Add(mRowId)
            mConnection.Run("UPDATE [" & mTable & "] SET " & ColumnList("[{0}] = @p{1}") & " WHERE rowid = @p" & mColumns.Count, args.ToArray()).ExecuteNonQuery()
        End Sub

        Public Function CreateRecord() As SqlCeUpdatableRecord
            Return New SqlCeUpdatableRecord(mColumns.Count)
        End Function

        Public Sub Insert(ByVal record As SqlCeUpdatableRecord)
            mConnection.Run("INSERT INTO [" & mTable & "] (" & ColumnList("[{0}]") & ") VALUES (" & ColumnList("@p{1}") & ")", record.Values).ExecuteNonQuery()
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
