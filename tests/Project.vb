Imports Mono.Data.Sqlite

' Tests change one process-wide setting, DENKIDBM_SETTINGS, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A WIM database and a parts master file (bom/BomMaster.db2) in a new folder, made from the
''' schemas that ship with the library, and the DENKIDBM stand-in's settings pointing at them.
''' </summary>
Friend Class Project
    Friend Shared ReadOnly BomTables As String() = {"denkiowner", "ejsiaowner", "ejsiapurchase", "pin", "acsry"}
    Friend ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Friend ReadOnly Wim As String = IO.Path.Combine(Dir, "wim.mdb")
    Friend ReadOnly Master As String = IO.Path.Combine(Dir, "bom", "BomMaster.db2")

    Friend Sub New()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Master))
        NewDatabase(Wim, "BomTables.sql", "WimDatabase.sql")
        NewDatabase(Master, "BomTables.sql")
        Settings()
    End Sub

    ''' <summary>Without a connection string the settings give only the DataFolder.</summary>
    Friend Sub Settings(Optional acadParts As String = Nothing)
        Dim file As String = IO.Path.Combine(Dir, "settings.ini")
        IO.File.WriteAllText(file, "[Database]" & vbLf & "Provider=Microsoft.ACE.OLEDB.12.0" & vbLf & "DataFolder=" & Dir & vbLf &
                             If(acadParts Is Nothing, "", "[ACAD-Parts]" & vbLf & "ConnectionString=" & acadParts & vbLf))
        Environment.SetEnvironmentVariable("DENKIDBM_SETTINGS", file)
    End Sub

    Friend Shared Sub NewDatabase(path As String, ParamArray schemas As String())
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        For Each schema As String In schemas
            Exec(path, IO.File.ReadAllText(IO.Path.Combine(folder, "Database", schema)))
        Next
    End Sub

    Friend Shared Function Query(path As String, sql As String, ParamArray values As Object()) As List(Of String)
        Dim rows As New List(Of String)
        Using db As New SqliteConnection("Data Source=" & path)
            db.Open()
            Using cmd As New SqliteCommand(sql, db)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Using reader = cmd.ExecuteReader()
                    Do
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            rows.Add(String.Join("|", row))
                        End While
                    Loop While reader.NextResult()
                End Using
            End Using
        End Using
        Return rows
    End Function

    Friend Shared Sub Exec(path As String, sql As String, ParamArray values As Object())
        Query(path, sql, values)
    End Sub

    ''' <summary>Puts a code in all five BOM tables of a parts master file.</summary>
    Friend Shared Sub AddCode(path As String, code As String, Optional accessory As String = Nothing)
        For Each table As String In {"denkiowner", "ejsiaowner", "ejsiapurchase", "pin"}
            Exec(path, "INSERT INTO " & table & " (code) VALUES (@p0)", code)
        Next
        Exec(path, "INSERT INTO acsry VALUES (@p0, @p1, @p2)", code, accessory, If(accessory Is Nothing, Nothing, "G"))
    End Sub

    ''' <summary>The codes of a table, sorted and joined: "A,B".</summary>
    Friend Function Codes(table As String) As String
        Return String.Join(",", Query(Wim, "SELECT code FROM " & table & " ORDER BY code"))
    End Function

    ''' <summary>The codes of the five BOM tables: "A,B|B|B|B|B".</summary>
    Friend Function BomCodes() As String
        Return String.Join("|", BomTables.Select(Function(table) Codes(table)))
    End Function

    ''' <summary>Imports from the configured parts database through the public class.</summary>
    Friend Function Import(ByRef status As String, Optional isUsingWpTerm As Boolean = False) As Boolean
        Return New WimBomManager(Wim).ImportBomMastor(isUsingWpTerm, status)
    End Function

    ''' <summary>The tables and links of the WIM database, as ADOX lists them.</summary>
    Friend Function TableNames() As List(Of String)
        Dim conn As New ADODB.Connection With {.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Wim}
        conn.Open()
        Dim tables As ADOX.Tables = New ADOX.Catalog With {.ActiveConnection = conn}.Tables
        Dim names As New List(Of String)
        For i As Integer = 0 To tables.Count - 1
            names.Add(tables.Item(i).Name)
        Next
        conn.Close()
        Return names
    End Function

    ''' <summary>ExecutingFlag|ResultCode|Parts field of the newest job.</summary>
    Friend Function LastJob() As String
        Return Query(Wim, "SELECT ExecutingFlag, ResultCode, (StatusCode >> 2) & 3 FROM SYS_JOB_LOG ORDER BY UpdateNumber DESC LIMIT 1")(0)
    End Function

    ''' <summary>StatusCode|RecordCount of each BOM table in SYS_TABLE.</summary>
    Friend Function TableStatuses() As String
        Return String.Join(",", Query(Wim, "SELECT StatusCode, RecordCount FROM SYS_TABLE ORDER BY rowid"))
    End Function
End Class
