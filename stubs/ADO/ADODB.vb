' Stand-in for the ADO (ADODB) COM library with the Jet/ACE OLE DB provider, which Mono lacks.
' The "Access database" is a SQLite file opened through Mono.Data.Sqlite; only the members the
' project calls are here. Jet SQL that SQLite lacks is translated in ToSqlite.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockOptimistic = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
        adCmdTable = 2
    End Enum

    Public Class Connection
        Public Property ConnectionString As String
        Friend Db As SqliteConnection
        ' Data Source of each attached link file, and the schema name it is attached under.
        Private ReadOnly m_attached As New Dictionary(Of String, String)

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(Db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public Sub Open()
            Dim parts As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim provider As Object = "", file As Object = ""
            parts.TryGetValue("Provider", provider)
            parts.TryGetValue("Data Source", file)
            If Not (CStr(provider).StartsWith("Microsoft.Jet.OLEDB.") OrElse CStr(provider).StartsWith("Microsoft.ACE.OLEDB.")) Then
                Throw New InvalidOperationException("Provider cannot be found. It may not be properly installed: " & CStr(provider))
            End If
            If Not IO.File.Exists(CStr(file)) Then
                Throw New IO.FileNotFoundException("Could not find file '" & CStr(file) & "'.")
            End If
            Db = New SqliteConnection("Data Source=" & CStr(file))
            Db.Open()
            ' Links kept in the file are readable again on this connection; one that cannot be
            ' read stays listed and fails when a query names it, as under Jet.
            Exec("CREATE TABLE IF NOT EXISTS MSysLinks (Name TEXT, Datasource TEXT, ProviderString TEXT, RemoteTable TEXT)")
            For Each row As Object() In Query("SELECT Name, Datasource, ProviderString, RemoteTable FROM MSysLinks")
                Try
                    Link(CStr(row(0)), CStr(row(1)), CStr(row(2)), CStr(row(3)))
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
            m_attached.Clear()
        End Sub

        Public Sub Execute(sql As String)
            Exec(ToSqlite(sql))
        End Sub

        Friend Shared Function ToSqlite(sql As String) As String
            sql = Regex.Replace(sql, "^\s*SELECT\s+(.*?)\s+INTO\s+(\w+)\s+FROM\s", "CREATE TABLE $2 AS SELECT $1 FROM ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s+FROM\s", "DELETE FROM ", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "\bLen\s*\(", "length(", RegexOptions.IgnoreCase)
        End Function

        Friend Sub Exec(sql As String, ParamArray values As Object())
            Using cmd As New SqliteCommand(sql, Db)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The parameter names that Exec binds: "@p0,@p1" for two values.</summary>
        Friend Shared Function Marks(count As Integer) As String
            Return String.Join(",", Enumerable.Range(0, count).Select(Function(i) "@p" & i))
        End Function

        ''' <summary>Runs a query and returns its column names and its rows.</summary>
        Friend Function Query(sql As String, Optional ByRef columns As List(Of String) = Nothing) As List(Of Object())
            Dim rows As New List(Of Object())
            Using cmd As New SqliteCommand(sql, Db)
                Using reader = cmd.ExecuteReader()
                    columns = New List(Of String)
                    For i As Integer = 0 To reader.FieldCount - 1
                        columns.Add(reader.GetName(i))
                    Next
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
            Return rows
        End Function

        ''' <summary>
        ''' Makes a link readable under its name on this connection: a file link is a view of the
        ''' table in the attached file, an ODBC link a table filled from the remote table.
        ''' </summary>
        Friend Sub Link(name As String, datasource As String, providerString As String, remoteTable As String)
            If providerString.StartsWith("ODBC;") Then
                Using odbc As New OdbcConnection(providerString.Substring(5))
                    odbc.Open()
                    Using read As New OdbcCommand("SELECT * FROM " & remoteTable, odbc), reader = read.ExecuteReader()
                        Dim columns As New List(Of String)
                        For i As Integer = 0 To reader.FieldCount - 1
                            columns.Add("[" & reader.GetName(i) & "]")
                        Next
                        Exec("CREATE TEMP TABLE [" & name & "] (" & String.Join(",", columns) & ")")
                        Dim row(reader.FieldCount - 1) As Object
                        While reader.Read()
                            reader.GetValues(row)
                            Exec("INSERT INTO temp.[" & name & "] VALUES (" & Marks(columns.Count) & ")", row)
                        End While
                    End Using
                End Using
                Return
            End If
            If Not IO.File.Exists(datasource) Then
                Throw New IO.FileNotFoundException("Could not find file '" & datasource & "'.")
            End If
            If Not m_attached.ContainsKey(datasource) Then
                m_attached(datasource) = "link" & m_attached.Count
                Exec("ATTACH DATABASE @p0 AS " & m_attached(datasource), datasource)
            End If
            Exec("SELECT * FROM " & m_attached(datasource) & ".[" & remoteTable & "] LIMIT 0")
            Exec("CREATE TEMP VIEW [" & name & "] AS SELECT * FROM " & m_attached(datasource) & ".[" & remoteTable & "]")
        End Sub
    End Class

    Public Class Field
        Private ReadOnly m_recordset As Recordset
        Private ReadOnly m_index As Integer

        Friend Sub New(recordset As Recordset, index As Integer)
            m_recordset = recordset
            m_index = index
        End Sub

        Public Property Value As Object
            Get
                Return m_recordset.Row(m_index)
            End Get
            Set(value As Object)
                m_recordset.Row(m_index) = value
                m_recordset.Changed.Add(m_index)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds every row of the query in memory. Opened on a whole table (adCmdTable) it keeps each
    ''' row's rowid last, so Update can write a new or changed row back.
    ''' </summary>
    Public Class Recordset
        Private m_connection As Connection
        Private m_table As String
        Private m_columns As List(Of String)
        Private m_rows As List(Of Object())
        Private m_position As Integer
        Private m_isNew As Boolean
        Friend ReadOnly Changed As New HashSet(Of Integer)

        Public Sub Open(source As Object, activeConnection As Object, Optional cursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly, Optional lockType As LockTypeEnum = LockTypeEnum.adLockReadOnly, Optional options As CommandTypeEnum = CommandTypeEnum.adCmdText)
            m_connection = CType(activeConnection, Connection)
            If options = CommandTypeEnum.adCmdTable Then
                m_table = CStr(source)
                m_rows = m_connection.Query("SELECT *, rowid FROM [" & m_table & "]", m_columns)
            Else
                m_rows = m_connection.Query(Connection.ToSqlite(CStr(source)), m_columns)
            End If
            m_position = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return m_position >= m_rows.Count
            End Get
        End Property

        Friend ReadOnly Property Row As Object()
            Get
                Return m_rows(m_position)
            End Get
        End Property

        Public ReadOnly Property Fields(index As Object) As Field
            Get
                If TypeOf index Is String Then
                    Dim found As Integer = m_columns.FindIndex(Function(c) String.Equals(c, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found < 0 Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(index))
                    Return New Field(Me, found)
                End If
                Return New Field(Me, CInt(index))
            End Get
        End Property

        Public Sub AddNew()
            Dim row(m_columns.Count - 1) As Object
            For i As Integer = 0 To row.Length - 1
                row(i) = DBNull.Value
            Next
            m_rows.Add(row)
            m_position = m_rows.Count - 1
            m_isNew = True
            Changed.Clear()
        End Sub

        Public Sub Update()
            Dim names As New List(Of String), values As New List(Of Object)
            For Each i As Integer In Changed
                names.Add("[" & m_columns(i) & "]")
                values.Add(Row(i))
            Next
            Dim rowid As Integer = m_columns.Count - 1
            If m_isNew Then
                m_connection.Exec("INSERT INTO [" & m_table & "] (" & String.Join(",", names) & ") VALUES (" & Connection.Marks(names.Count) & ")", values.ToArray())
                ' Reads the row back, so its autonumber is seen.
                m_rows(m_position) = m_connection.Query("SELECT *, rowid FROM [" & m_table & "] WHERE rowid = last_insert_rowid()")(0)
            Else
                For i As Integer = 0 To names.Count - 1
                    names(i) = names(i) & " = @p" & i
                Next
                values.Add(Row(rowid))
                m_connection.Exec("UPDATE [" & m_table & "] SET " & String.Join(",", names) & " WHERE rowid = @p" & names.Count, values.ToArray())
            End If
            m_isNew = False
            Changed.Clear()
        End Sub

        ''' <summary>
        ''' Takes a "Column = value" criterion (the value a number or a quoted string) and moves
        ''' forward from the current row to the first match, or to EOF.
        ''' </summary>
        Public Sub Find(criteria As String)
            Dim parts As Match = Regex.Match(criteria, "^\s*\[?(\w+)\]?\s*=\s*(?:'(.*)'|(\S+))\s*$")
            Dim column As Field = Fields(parts.Groups(1).Value)
            Dim wanted As String = If(parts.Groups(2).Success, parts.Groups(2).Value.Replace("''", "'"), parts.Groups(3).Value)
            While Not EOF AndAlso Not String.Equals(Convert.ToString(column.Value, Globalization.CultureInfo.InvariantCulture), wanted, StringComparison.OrdinalIgnoreCase)
                m_position += 1
            End While
        End Sub

        Public Sub Close()
            m_rows = Nothing
        End Sub
    End Class
End Namespace
