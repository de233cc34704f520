' Stand-in for the ADOX COM library (ADO Extensions) with the Jet/ACE engine, which Mono lacks.
' Lists the tables and links of the SQLite file behind an ADODB.Connection. Links are kept in
' the file's MSysLinks table, as Jet keeps them, and made readable by ADODB.Connection.Link.
Namespace ADOX

    Public Class Catalog
        Public Property ActiveConnection As Object

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(CType(ActiveConnection, ADODB.Connection))
            End Get
        End Property
    End Class

    Public Class Tables
        Private ReadOnly m_connection As ADODB.Connection
        Private ReadOnly m_tables As New List(Of Table)

        Friend Sub New(connection As ADODB.Connection)
            m_connection = connection
            For Each row As Object() In connection.Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name <> 'MSysLinks'")
                m_tables.Add(New Table With {.Name = CStr(row(0))})
            Next
            For Each row As Object() In connection.Query("SELECT Name, Datasource, ProviderString, RemoteTable FROM MSysLinks")
                Dim link As New Table With {.Name = CStr(row(0))}
                link.Properties("Jet OLEDB:Create Link").Value = True
                link.Properties("Jet OLEDB:Link Datasource").Value = row(1)
                link.Properties("Jet OLEDB:Link Provider String").Value = row(2)
                link.Properties("Jet OLEDB:Remote Table Name").Value = row(3)
                m_tables.Add(link)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_tables.Count
            End Get
        End Property

        Public ReadOnly Property Item(index As Integer) As Table
            Get
                Return m_tables(index)
            End Get
        End Property

        Public Sub Delete(name As String)
            Dim table As Table = m_tables.Find(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
            If CBool(table.Properties("Jet OLEDB:Create Link").Value) Then
                m_connection.Exec("DELETE FROM MSysLinks WHERE Name = @p0", table.Name)
                If CStr(table.Properties("Jet OLEDB:Link Provider String").Value).StartsWith("ODBC;") Then
                    m_connection.Exec("DROP TABLE IF EXISTS temp.[" & table.Name & "]")
                Else
                    m_connection.Exec("DROP VIEW IF EXISTS temp.[" & table.Name & "]")
                End If
            Else
                m_connection.Exec("DROP TABLE [" & table.Name & "]")
            End If
            m_tables.Remove(table)
        End Sub

        ''' <summary>Appends a link, which fails when its source cannot be read.</summary>
        Public Sub Append(table As Table)
            Dim values As Object() = {table.Name, table.Properties("Jet OLEDB:Link Datasource").Value, table.Properties("Jet OLEDB:Link Provider String").Value, table.Properties("Jet OLEDB:Remote Table Name").Value}
            m_connection.Link(CStr(values(0)), CStr(values(1)), CStr(values(2)), CStr(values(3)))
            m_connection.Exec("INSERT INTO MSysLinks VALUES (@p0, @p1, @p2, @p3)", values)
            m_tables.Add(table)
        End Sub
    End Class

    Public Class Table
        Public Property Name As String
        Public Property ParentCatalog As Catalog
        Public ReadOnly Property Properties As New Properties
    End Class

    Public Class Properties
        Private ReadOnly m_items As New Dictionary(Of String, [Property]) From {
            {"Jet OLEDB:Create Link", New [Property] With {.Value = False}},
            {"Jet OLEDB:Link Datasource", New [Property] With {.Value = ""}},
            {"Jet OLEDB:Link Provider String", New [Property] With {.Value = ""}},
            {"Jet OLEDB:Remote Table Name", New [Property] With {.Value = ""}}
        }

        Default Public ReadOnly Property Item(name As String) As [Property]
            Get
                Return m_items(name)
            End Get
        End Property
    End Class

    Public Class [Property]
        Public Property Value As Object
    End Class
End Namespace
