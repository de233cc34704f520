Imports System.Data.Odbc
Imports Xunit

''' <summary>
''' Imports from a SQL Server or Oracle parts database through the DSN ACAD-Parts_Ixvidex, which
''' ODBCINI points at the PostgreSQL stand-in that stubs/postgres/start.sh sets up.
''' </summary>
Public Class OdbcTests
    Private Const Login As String = "User ID=bomusr;Password=bompass;"

    ''' <summary>Empties the server's parts tables, then puts each code in those of a schema.</summary>
    Private Shared Sub ServerCodes(schema As String, ParamArray codes As String())
        Using db As New OdbcConnection("DSN=ACAD-Parts_Ixvidex;UID=bomusr;PWD=bompass;")
            db.Open()
            For Each table As String In {"bom", "pin", "acsry"}
                Using clear As New OdbcCommand("DELETE FROM public." & table & "; DELETE FROM bomusr." & table, db)
                    clear.ExecuteNonQuery()
                End Using
                For Each code As String In codes
                    Using insert As New OdbcCommand("INSERT INTO " & schema & "." & table & " (code) VALUES (?)", db)
                        insert.Parameters.AddWithValue("code", code)
                        insert.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ImportFromSqlServerCopiesFromTheServerTables()
        Dim p As New Project()
        p.Settings("Provider=SQLOLEDB.1;Data Source=localhost;Initial Catalog=bomparts;" & Login)
        ServerCodes("public", "S", "T")
        Project.Exec(p.Wim, "INSERT INTO TBL_PIN VALUES (@p0)", "S")

        Dim status As String = Nothing
        Assert.True(p.Import(status), status)
        Assert.Equal("S|S|S|S|S", p.BomCodes())
        Assert.DoesNotContain(p.TableNames(), Function(n) n.EndsWith("_LINK"))
    End Sub

    <Fact>
    Public Sub ImportFromOracleReadsTheUsersSchema()
        Dim p As New Project()
        p.Settings("Provider=OraOLEDB.Oracle.1;Data Source=parts;" & Login)
        ServerCodes("bomusr", "O")
        Project.Exec(p.Wim, "INSERT INTO TBL_PIN VALUES (@p0)", "O")

        Dim status As String = Nothing
        Assert.True(p.Import(status), status)
        Assert.Equal("O|O|O|O|O", p.BomCodes())
    End Sub

    <Fact>
    Public Sub AWrongPasswordFailsTheImportWithTheServersMessage()
        Dim p As New Project()
        p.Settings("Provider=SQLOLEDB.1;Data Source=localhost;Initial Catalog=bomparts;User ID=bomusr;Password=wrong;")
        Project.Exec(p.Wim, "INSERT INTO TBL_PIN VALUES (@p0)", "S")

        Dim status As String = Nothing
        Assert.False(p.Import(status))
        Assert.Contains("password authentication failed", status)
        Assert.Equal("0|1|3", p.LastJob())
    End Sub
End Class
