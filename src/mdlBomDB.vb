' Copies BOM master records from an external BOM database into the WIM database's tables, and can
' also empty those tables. The source kind (Jet/ACE file, SQL Server or Oracle) is chosen from the
' provider named in the BOM connection string. GetMasterData opens the WIM connection, starts a
' job log and removes leftover work tables and link tables. It then creates Jet link tables ending
' in "_LINK" that point at the source and runs two passes: each builds a list of codes missing
' from denkiowner and then copies matching rows through the links. Cleanup (job status, link
' removal, work-table drop) runs after the copy block whether or not it succeeded. Errors travel
' back as text in ByRef strStatus parameters beside a Boolean result, and every ADOX/ADODB object
' is released through ReleaseComObject.
Imports System.Runtime.InteropServices

Module mdlBomDB

    ''' <summary>
    ''' Suffix for every link table name; resetLinksMdb and resetLinksOdbc only delete tables ending
    ''' with it, so setLinksMdb, setLinksOdbc and the insert SQL must use the same text.
    ''' </summary>
    Private Const cstrTableNameLinkPostfix As String = "_LINK"

    ''' <summary>
    ''' Tables that are linked from a Jet/ACE source, each as name + "_LINK", and copied one-to-one;
    ''' the same names are the WIM target tables that DeleteAllBoms empties.
    ''' </summary>
    Friend caryTableNamesMdb As String() = {"denkiowner", "ejsiaowner", "ejsiapurchase", "pin", "acsry"}
    ''' <summary>
    ''' Source tables for SQL Server and Oracle. Index 0 must stay "bom": insertOdbc spreads it over
    ''' three WIM tables with explicit column lists and copies only indexes 1 and up directly.
    ''' </summary>
    Private caryTableNamesOdbc As String() = {"bom", "pin", "acsry"}

    ''' <summary>
    ''' Work0 collects candidate codes and can hold duplicates. Both work tables are created with
    ''' SELECT INTO, which fails if the table already exists, so dropCodeListTable must run before
    ''' each pass.
    ''' </summary>
    Friend cstrTableNamesWork0 As String = "ZZZ_TEMP_CODE_LIST0"
    ''' <summary>
    ''' Work1 is the de-duplicated list of codes still missing from denkiowner; every insert
    ''' statement filters the linked rows with "code IN" this table.
    ''' </summary>
    Friend cstrTableNamesWork1 As String = "ZZZ_TEMP_CODE_LIST1"

    ''' <summary>
    ''' db_nodef marks an unrecognised provider; resetLinks, setLinks and insertBomRecords all
    ''' return False for it.
    ''' </summary>
    Enum db_type
        db_nodef
        db_mdb
        db_sql
        db_oracle
    End Enum

    ''' <summary>
    ''' Selects the query that fills Work0 in insertBomRecords: from_tbl uses the TBL_ symbol
    ''' tables, from_wp uses WP_TERM and from_acsery uses accessory codes.
    ''' </summary>
    Enum code_from
        from_tbl
        from_wp
        from_acsery
    End Enum

    Friend Function GetMasterData(ByVal strBomDbConn As String, ByVal strWIMConn As String, ByVal isUsingWpTerm As Boolean, ByRef strStatus As String) As Boolean
        strStatus = ""

        Dim dbType As db_type = db_type.db_nodef

        Dim strUserID As String = ""
        Dim strPassWord As String = ""
        Dim strDataSource As String = ""
        Dim strInitialCatalog As String = ""

        ' An unrecognised provider returns False before any connection is opened, with strStatus
        ' left empty.
        If Not getDBType(strBomDbConn, dbType, strUserID, strPassWord, strDataSource, strInitialCatalog) Then
            Return False
        End If

        Dim dbW As ADODB.Connection = Nothing

        Try
            dbW = New ADODB.Connection()
            dbW.ConnectionString = strWIMConn
            dbW.Open()

            Dim job As New WIMSysJobLog
            ' If the job cannot be started nothing is touched; the Finally block still closes the
            ' connection.
            If Not job.StartJob(dbW, strStatus, My.Resources.WimBOMTaskNameInsert) Then
                Return False
            End If

            Dim success As Boolean = False
            ' Both Do ... Loop Until True blocks run exactly once and serve as breakable blocks.
            ' An Exit Do at this outer level skips the copy block and its cleanup and goes
            ' straight to EndJob with success False.
            Do

                ' Removes work tables left by an earlier run, because the SELECT INTO statements
                ' below would fail if they still existed.
                If Not dropCodeListTable(dbW, strStatus) Then
                    Exit Do
                End If

                ' Deletes old links to this same source so that appending links with the same
                ' names in setLinks does not collide.
                If Not resetLinks(dbW, dbType, strUserID, strPassWord, strDataSource, strInitialCatalog, strStatus) Then
                    Exit Do
                End If

                ' Any Exit Do in this inner block jumps to the status and cleanup steps below with
                ' success still False.
                Do

                    If Not setLinks(dbW, dbType, strUserID, strPassWord, strDataSource, strInitialCatalog, strStatus) Then
                        Exit Do
                    End If

                    ' Marks every entry as processing under this job's update number before any
                    ' rows are copied.
                    If Not WIMSysTable.SetStatusAll(dbW, WIMSysTable.mst_status.st_processing, job._UpdateNumber, strStatus) Then
                        Exit Do
                    End If

                    ' First pass: missing codes come either from WP_TERM or from the TBL_ symbol
                    ' and pin tables.
                    If isUsingWpTerm Then
                        If Not insertBomRecords(dbW, dbType, code_from.from_wp, strStatus) Then
                            Exit Do
                        End If
                    Else
                        If Not insertBomRecords(dbW, dbType, code_from.from_tbl, strStatus) Then
                            Exit Do
                        End If
                    End If

                    ' The accessory pass recreates both work tables with SELECT INTO, so the first
                    ' pass's tables must be dropped here.
                    If Not dropCodeListTable(dbW, strStatus) Then
                        Exit Do
                    End If

                    ' Runs after the first pass has filled denkiowner and acsry in WIM, so the
                    ' accessory codes of just-copied parts that are still absent become
                    ' candidates. Example: part X copied with an acsry row whose bomacscode is Y,
                    ' and Y is not in denkiowner, so Y is copied now. Only one level of
                    ' accessories is followed.
                    If Not insertBomRecords(dbW, dbType, code_from.from_acsery, strStatus) Then
                        Exit Do
                    End If

                    success = True

                Loop Until True

                ' Cleanup errors go into a separate variable and are appended on a new line, so
                ' the message of the first failure is kept.
                Dim tmpStrStatus As String = Nothing
                Dim mst As WIMSysTable.mst_status = IIf(success, WIMSysTable.mst_status.st_finish, WIMSysTable.mst_status.st_error)
                If Not WIMSysTable.SetStatusAll(dbW, mst, job._UpdateNumber, tmpStrStatus) Then
                    If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
                    strStatus = strStatus & tmpStrStatus
                End If

                ' No reset is needed before this call because resetLinksMdb and resetLinksOdbc
                ' clear their status argument on entry.
                If Not resetLinks(dbW, dbType, strUserID, strPassWord, strDataSource, strInitialCatalog, tmpStrStatus) Then
                    If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
                    strStatus = strStatus & tmpStrStatus
                End If

                ' Cleared because dropCodeListTable appends to its status argument instead of
                ' replacing it.
                tmpStrStatus = Nothing
                If Not dropCodeListTable(dbW, tmpStrStatus) Then
                    If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
                    strStatus = strStatus & tmpStrStatus
                End If

            Loop Until True

            ' EndJob is told whether the copy succeeded; if EndJob itself fails, the function
            ' returns False even after a successful copy.
            If Not job.EndJob(dbW, strStatus, success) Then
                Return False
            End If

            Return success

        Catch tmpEx As Exception
            ' The exception message replaces any text gathered so far and is followed by the WIM
            ' connection string in parentheses.
            strStatus = tmpEx.Message & "(" & strWIMConn & ")"
            Return False
        Finally
            ' Always closes and releases the connection, including on the early Return False
            ' paths.
            If dbW IsNot Nothing Then
                dbW.Close()
                ReleaseComObject(dbW)
                dbW = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Detects the source kind by case-sensitive substring search for the provider, testing Jet/ACE
    ''' first, then SQLOLEDB.1, then the two Oracle providers. Only the keys that type uses are
    ''' read. Example: "Provider=SQLOLEDB.1;Data Source=srv;User ID=u;Password=p;Initial Catalog=db"
    ''' gives db_sql with srv, u, p and db. A key missing from the string comes back as Nothing, not
    ''' "".
    ''' </summary>
    Private Function getDBType(ByVal strConn As String, ByRef dbType As db_type, ByRef strUserID As String, ByRef strPassWord As String, ByRef strDataSource As String, ByRef strInitialCatalog As String) As Boolean
        dbType = db_type.db_nodef
        strUserID = ""
        strPassWord = ""
        strDataSource = ""
        strInitialCatalog = ""
        If 0 <= strConn.IndexOf("Provider=Microsoft.Jet.OLEDB.") OrElse 0 <= strConn.IndexOf("Provider=Microsoft.ACE.OLEDB.") Then
            dbType = db_type.db_mdb
            strDataSource = getKeyValue(strConn, "Data Source")
            Return True
        ElseIf 0 <= strConn.IndexOf("Provider=SQLOLEDB.1") Then
            dbType = db_type.db_sql
            strDataSource = getKeyValue(strConn, "Data Source")
            strUserID = getKeyValue(strConn, "User ID")
            strPassWord = getKeyValue(strConn, "Password")
            strInitialCatalog = getKeyValue(strConn, "Initial Catalog")
            Return True
        ElseIf 0 <= strConn.IndexOf("Provider=OraOLEDB.Oracle.1") OrElse 0 <= strConn.IndexOf("Provider=MSDAORA.1") Then
            dbType = db_type.db_oracle
            strDataSource = getKeyValue(strConn, "Data Source")
            strUserID = getKeyValue(strConn, "User ID")
            strPassWord = getKeyValue(strConn, "Password")
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the text after the first occurrence of "key=" up to the next ";" (or to the end of
    ''' the string), trimmed; Nothing if "key=" does not occur. Matching is case-sensitive and needs
    ''' no space before "=". Example: "A=1;User ID= u1 ;Password=x" with "User ID" gives "u1".
    ''' </summary>
    Private Function getKeyValue(ByVal strLine As String, ByVal szKey As String) As String
        Dim i As Integer
        Dim szWork As String
        szWork = szKey
        szWork = szWork & "="
        i = strLine.IndexOf(szWork)
        If (0 <= i) Then
            szWork = strLine.Substring(i + szWork.Length)
            i = szWork.IndexOf(";")
            If (0 <= i) Then
                szWork = szWork.Substring(0, i)
            End If
            Return szWork.Trim
        End If
        Return Nothing
    End Function

    '═════════════════════════════════
    'WIM DB にあるコードリストテーブルを削除する
    '═════════════════════════════════
    Private Function dropCodeListTable(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean

        ' A failure on one table sets ret to False but does not stop the loop, so the other work
        ' table is still tried.
        Dim ret As Boolean = True

        ' The catalog works on the WIM database through the open ADODB connection.
        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = conn
        Dim tbls As ADOX.Tables = cat.Tables
        ' Walks backwards so that deleting an item does not shift the index of items not yet
        ' visited.
        For i As Integer = (tbls.Count - 1) To 0 Step -1
            Dim tb As ADOX.Table = Nothing
            Try
                tb = tbls.Item(i)
                With tb
                    ' Table names are compared case-insensitively with both work-table names.
                    If (String.Compare(.Name, cstrTableNamesWork0, True) = 0 OrElse String.Compare(.Name, cstrTableNamesWork1, True) = 0) Then
                        tbls.Delete(tb.Name)
                    End If
                End With
            Catch tmpEx As Exception
                ' Appends to whatever the caller passed in, one message per line.
                If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
                strStatus = strStatus & tmpEx.Message
                ret = False
            Finally
                If tb IsNot Nothing Then
                    ReleaseComObject(tb)
                    tb = Nothing
                End If
            End Try
        Next

        ' The connection is detached from the catalog before releasing it so the caller's open
        ' connection stays usable.
        ReleaseComObject(tbls)
        tbls = Nothing
        cat.ActiveConnection = Nothing
        ReleaseComObject(cat)
        cat = Nothing

        Return ret
    End Function

    '═══════════════════════════════════
    'WIM DB にある不要なリンクテーブルを削除する
    '═══════════════════════════════════
    Private Function resetLinks(ByVal conn As ADODB.Connection, ByVal dbType As db_type, ByVal strUserID As String, ByVal strPassWord As String, ByVal strDataSource As String, ByVal strInitialCatalog As String, ByRef strStatus As String) As Boolean
        ' SQL Server and Oracle links are both recognised by the ODBC provider string, so they
        ' share one routine; db_nodef returns False and leaves strStatus unchanged.
        If dbType = db_type.db_mdb Then
            Return resetLinksMdb(conn, strDataSource, strStatus)
        ElseIf dbType = db_type.db_sql Then
            Return resetLinksOdbc(conn, strStatus)
        ElseIf dbType = db_type.db_oracle Then
            Return resetLinksOdbc(conn, strStatus)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Deletes a table only when all three hold: it is a Jet link, its link data source equals the
    ''' current Data Source text exactly, and its name ends with "_LINK". Local tables fail the
    ''' first test and are kept. The status is cleared on entry, and later messages are concatenated
    ''' with no separator.
    ''' </summary>
    Private Function resetLinksMdb(ByVal conn As ADODB.Connection, ByVal strDataSource As String, ByRef strStatus As String) As Boolean
        Dim ret As Boolean = True
        strStatus = ""
        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = conn
        Dim tbls As ADOX.Tables = cat.Tables
        ' Backwards for the same index-shift reason as in dropCodeListTable.
        For i As Integer = (tbls.Count - 1) To 0 Step -1
            Dim tb As ADOX.Table = Nothing
            Try
                Dim prp1 As ADOX.Property = Nothing
                Dim prp2 As ADOX.Property = Nothing
                tb = tbls.Item(i)
                With tb
                    prp1 = .Properties("Jet OLEDB:Create Link")
                    prp2 = .Properties("Jet OLEDB:Link Datasource")
                    ' AndAlso stops at the first false test, so the data source and the name are
                    ' only compared for link tables.
                    If (CBool(prp1.Value) AndAlso (prp2.Value = strDataSource) AndAlso .Name.EndsWith(cstrTableNameLinkPostfix)) Then
                        tbls.Delete(tb.Name)
                    End If
                    ReleaseComObject(prp1)
                    ReleaseComObject(prp2)
                End With
            Catch tmpEx As Exception
                strStatus = strStatus & tmpEx.Message
                ret = False
            Finally
                If tb IsNot Nothing Then
                    ReleaseComObject(tb)
                    tb = Nothing
                End If
            End Try
        Next
        ReleaseComObject(tbls)
        tbls = Nothing
        cat.ActiveConnection = Nothing
        ReleaseComObject(cat)
        cat = Nothing
        Return ret
    End Function
    ''' <summary>
    ''' Filters cheapest first: name suffix, then the link flag, then whether the ODBC provider
    ''' string contains the DSN that setLinksOdbc writes. Links to other DSNs are kept. Continue For
    ''' inside the Try still runs the Finally block, so the properties and the table are released on
    ''' every path.
    ''' </summary>
    Private Function resetLinksOdbc(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean

        Dim ret As Boolean = True
        strStatus = ""
        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = conn
        Dim tbls As ADOX.Tables = cat.Tables
        For i As Integer = (tbls.Count - 1) To 0 Step -1
            Dim tb As ADOX.Table = Nothing
            Dim prp1 As ADOX.Property = Nothing
            Dim prp2 As ADOX.Property = Nothing
            Dim strProviderString As String

            Try
                tb = tbls.Item(i)
                With tb
                    ' Tables without the suffix are skipped before any Jet property is read.
                    If (.Name.EndsWith(cstrTableNameLinkPostfix) = False) Then Continue For
                    prp1 = .Properties("Jet OLEDB:Create Link")
                    If prp1.Value <> True Then Continue For
                    prp2 = .Properties("Jet OLEDB:Link Provider String")

                    strProviderString = prp2.Value.ToString
                    If String.IsNullOrEmpty(strProviderString) Then Continue For
                    ' This DSN text must match the one written in setLinksOdbc, or old links are
                    ' not found and the later Append of the same name fails.
                    If 0 <= strProviderString.IndexOf("DSN=ACAD-Parts_Ixvidex") Then
                        tbls.Delete(tb.Name)
                    End If
                End With
            Catch tmpEx As Exception
                strStatus = strStatus & tmpEx.Message
                ret = False
            Finally
                If prp1 IsNot Nothing Then
                    ReleaseComObject(prp1)
                    prp1 = Nothing
                End If
                If prp2 IsNot Nothing Then
                    ReleaseComObject(prp2)
                    prp2 = Nothing
                End If
                If tb IsNot Nothing Then
                    ReleaseComObject(tb)
                    tb = Nothing
                End If
            End Try
        Next
        ReleaseComObject(tbls)
        tbls = Nothing
        cat.ActiveConnection = Nothing
        ReleaseComObject(cat)
        cat = Nothing

        Return ret
    End Function

    '═══════════════════════════════════
    'WIM DB に保存される BOM DB へのリンクをセットする
    '═══════════════════════════════════
    Private Function setLinks(ByRef conn As ADODB.Connection, ByVal dbType As db_type, ByVal strUserID As String, ByVal strPassWord As String, ByVal strDataSource As String, ByVal strInitialCatalog As String, ByRef strStatus As String) As Boolean

        ' Same dispatch as resetLinks: SQL Server and Oracle both link through ODBC, and db_nodef
        ' returns False.
        If dbType = db_type.db_mdb Then
            Return setLinksMdb(conn, strDataSource, strStatus)
        ElseIf dbType = db_type.db_sql Then
            Return setLinksOdbc(conn, dbType, strUserID, strPassWord, strStatus)
        ElseIf dbType = db_type.db_oracle Then
            Return setLinksOdbc(conn, dbType, strUserID, strPassWord, strStatus)
        End If

        Return False
    End Function
    ''' <summary>
    ''' Creates one Jet link per entry in caryTableNamesMdb to the same-named table in the file at
    ''' strDataSource. Example: "pin" becomes "pin_LINK" with remote name "pin". A failure on one
    ''' table records its message, replacing any earlier one, and the loop continues.
    ''' </summary>
    Private Function setLinksMdb(ByVal conn As ADODB.Connection, ByVal strDataSource As String, ByRef strStatus As String) As Boolean
        Dim ret As Boolean = True
        strStatus = ""
        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = conn
        Dim tbls As ADOX.Tables = cat.Tables
        For i As Integer = 0 To (caryTableNamesMdb.Length - 1)
            Dim tb As ADOX.Table = Nothing
            Try
                Dim prp1 As ADOX.Property = Nothing
                Dim prp2 As ADOX.Property = Nothing
                Dim prp3 As ADOX.Property = Nothing
                tb = New ADOX.Table
                With tb
                    .Name = String.Concat(caryTableNamesMdb(i), cstrTableNameLinkPostfix)
                    ' ParentCatalog must be set before the Jet provider properties can be read or
                    ' written.
                    .ParentCatalog = cat
                    prp1 = .Properties("Jet OLEDB:Create Link")
                    prp2 = .Properties("Jet OLEDB:Link Datasource")
                    prp3 = .Properties("Jet OLEDB:Remote Table Name")
                    prp1.Value = True
                    prp2.Value = strDataSource
                    prp3.Value = caryTableNamesMdb(i)
                    ReleaseComObject(prp1)
                    ReleaseComObject(prp2)
                    ReleaseComObject(prp3)
                End With
                ' Append is the step that actually creates the link in the WIM database.
                tbls.Append(tb)
            Catch tmpEx As Exception
                strStatus = tmpEx.Message
                ret = False
            Finally
                If tb IsNot Nothing Then
                    ReleaseComObject(tb)
                    tb = Nothing
                End If
            End Try
        Next
        ReleaseComObject(tbls)
        tbls = Nothing
        cat.ActiveConnection = Nothing
        ReleaseComObject(cat)
        cat = Nothing
        Return ret
    End Function
    ''' <summary>
    ''' Creates ODBC links for the three source tables through the fixed DSN, so the server comes
    ''' from the DSN setup; strDataSource is not passed here. User and password come from the BOM
    ''' connection string. As in setLinksMdb, each failure overwrites the previous message and the
    ''' loop continues.
    ''' </summary>
    Private Function setLinksOdbc(ByVal conn As ADODB.Connection, ByVal dbType As db_type, ByVal strUserID As String, ByVal strPassWord As String, ByRef strStatus As String) As Boolean

        Dim ret As Boolean = True
        strStatus = ""
        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = conn
        Dim tbls As ADOX.Tables = cat.Tables
        For i As Integer = 0 To (caryTableNamesOdbc.Length - 1)
            Dim tb As ADOX.Table = Nothing
            Try
                Dim prp1 As ADOX.Property = Nothing
                Dim prp2 As ADOX.Property = Nothing
                Dim prp3 As ADOX.Property = Nothing
                tb = New ADOX.Table
                With tb
                    .Name = String.Concat(caryTableNamesOdbc(i), cstrTableNameLinkPostfix)
                    .ParentCatalog = cat
                    prp1 = .Properties("Jet OLEDB:Create Link")
                    prp2 = .Properties("Jet OLEDB:Link Provider String")
                    prp3 = .Properties("Jet OLEDB:Remote Table Name")

                    prp1.Value = True
                    ' Jet ODBC link string of the form
                    ' "ODBC;DSN=<dsn>;UID=<user>;PWD=<password>;".
                    prp2.Value = String.Concat("ODBC;DSN=ACAD-Parts_Ixvidex;UID=", strUserID, ";PWD=", strPassWord, ";")
                    ' Oracle tables are named by owner, so the remote name is prefixed with the
                    ' user: user "u1" gives "u1.bom". SQL Server uses the bare name.
                    If dbType = db_type.db_oracle Then
                        prp3.Value = String.Concat(strUserID, ".", caryTableNamesOdbc(i))
                    Else
                        prp3.Value = caryTableNamesOdbc(i)
                    End If

                    ReleaseComObject(prp1)
                    ReleaseComObject(prp2)
                    ReleaseComObject(prp3)
                End With
                tbls.Append(tb)
            Catch tmpEx As Exception
                strStatus = tmpEx.Message
                ret = False
            Finally
                If tb IsNot Nothing Then
                    ReleaseComObject(tb)
                    tb = Nothing
                End If
            End Try
        Next

        ReleaseComObject(tbls)
        tbls = Nothing
        cat.ActiveConnection = Nothing
        ReleaseComObject(cat)
        cat = Nothing

        Return ret
    End Function

    '═══════════════════════════════════
    'WIM DB に保存される BOM DB からレコードをコピーする
    '═══════════════════════════════════
    Private Function insertBomRecords(ByVal conn As ADODB.Connection, ByVal dbType As db_type, ByVal codeFrom As code_from, ByRef strStatus As String) As Boolean

        ' Three steps: build Work0, reduce it to Work1 and count it, then copy through the links.
        ' A zero count returns True without touching the link tables.
        Dim ret As Boolean

        If codeFrom = code_from.from_wp Then
            ret = mkCodeListTable_WpTerm(conn, strStatus)
        ElseIf codeFrom = code_from.from_acsery Then
            ret = mkCodeListTable_Acsery(conn, strStatus)
        Else
            ret = mkCodeListTable(conn, strStatus)
        End If
        If Not ret Then
            Return False
        End If

        Dim count As Integer = 0
        ret = setDistinctTable(conn, strStatus, count)
        If Not ret Then
            Return False
        End If

        ' Nothing missing, so there is nothing to copy.
        If count = 0 Then
            Return True
        End If

        If dbType = db_type.db_mdb Then
            Return insertMdb(conn, strStatus)
        ElseIf dbType = db_type.db_sql Then
            Return insertOdbc(conn, strStatus)
        ElseIf dbType = db_type.db_oracle Then
            Return insertOdbc(conn, strStatus)
        End If

        Return False
    End Function
    ''' <summary>
    ''' Turns an exception from the statement into False, with the message replacing strStatus.
    ''' </summary>
    Private Function execSql(ByVal conn As ADODB.Connection, ByVal strSql As String, ByRef strStatus As String) As Boolean
        Try
            conn.Execute(strSql)
        Catch tmpEx As Exception
            strStatus = tmpEx.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Collects the non-empty DCODE values of WP_TERM that are not yet in denkiowner into a new
    ''' Work0 with a single CODE column.
    ''' </summary>
    Private Function mkCodeListTable_WpTerm(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean
        Dim strSql As String = "SELECT * INTO {0} FROM (SELECT DISTINCT DCODE as CODE FROM WP_TERM WHERE (NOT EXISTS (SELECT code FROM denkiowner WHERE WP_TERM.DCODE = code)) AND (Len(DCODE) > 0));"
        Dim strExec As String = String.Format(strSql, cstrTableNamesWork0)
        Return execSql(conn, strExec, strStatus)
    End Function
    ''' <summary>
    ''' The first statement creates Work0 and the others append to it, so it must stay first.
    ''' DISTINCT works only within each statement, so a code used by two tables lands in Work0 twice
    ''' until setDistinctTable removes the duplicate. Stops at the first failing statement.
    ''' </summary>
    Private Function mkCodeListTable(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean
        Dim ary() As String = {
            "SELECT * INTO {0} FROM (SELECT DISTINCT TBL_CircuitSymbol.D_CODE as CODE FROM TBL_CircuitSymbol WHERE (NOT EXISTS (SELECT code FROM denkiowner WHERE TBL_CircuitSymbol.D_CODE = code)) AND (Len(D_CODE) > 0));",
            "INSERT INTO {0} SELECT DISTINCT TBL_PIN.D_CODE AS CODE FROM TBL_PIN WHERE (NOT EXISTS (SELECT code FROM denkiowner WHERE TBL_PIN.D_CODE = code)) AND (Len(D_CODE) > 0);",
            "INSERT INTO {0} SELECT DISTINCT TBL_PanelSymbol.B_CODE AS CODE FROM TBL_PanelSymbol WHERE (NOT EXISTS (SELECT code FROM denkiowner WHERE TBL_PanelSymbol.B_CODE = code)) AND (Len(B_CODE) > 0);",
            "INSERT INTO {0} SELECT DISTINCT TBL_Panel3DComponent.CODE AS CODE FROM TBL_Panel3DComponent WHERE (NOT EXISTS (SELECT code FROM denkiowner WHERE TBL_Panel3DComponent.CODE = code)) AND (Len(CODE) > 0);"
        }
        For Each str As String In ary
            Dim strExec As String = String.Format(str, cstrTableNamesWork0)
            If Not execSql(conn, strExec, strStatus) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' The RIGHT JOIN keeps every acsry row, and "denkiowner.code Is Null" keeps only rows whose
    ''' bomacscode has no denkiowner row. Rows also need non-empty code and bomacsgcode values.
    ''' </summary>
    Private Function mkCodeListTable_Acsery(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean

        Dim strSql As String = "SELECT * INTO {0} FROM (SELECT DISTINCT acsry.bomacscode AS code FROM denkiowner RIGHT JOIN acsry ON denkiowner.code = acsry.bomacscode WHERE ((Len(acsry.code) > 0) AND (Len(acsry.bomacsgcode) > 0) AND (denkiowner.code Is Null)));"
        Dim strExec As String = String.Format(strSql, cstrTableNamesWork0)
        Return execSql(conn, strExec, strStatus)
    End Function

    ''' <summary>
    ''' Creates Work1 from Work0 with an anti-join (LEFT JOIN ... Is Null) plus DISTINCT, then
    ''' counts it. Example: Work0 holds A, A, B and B is already in denkiowner, so Work1 holds A and
    ''' count is 1.
    ''' </summary>
    Private Function setDistinctTable(ByVal conn As ADODB.Connection, ByRef strStatus As String, ByRef count As Integer) As Boolean
        Dim strSqlFmt As String = "SELECT * INTO {1} FROM (SELECT DISTINCT {0}.CODE FROM {0} LEFT JOIN denkiowner ON {0}.CODE = denkiowner.code WHERE (denkiowner.code Is Null));"
        Dim strSqlGetRecord As String = "SELECT COUNT(*) FROM {0}"
        Dim strSql As String = String.Format(strSqlFmt, cstrTableNamesWork0, cstrTableNamesWork1)
        If Not execSql(conn, strSql, strStatus) Then
            Return False
        End If

        strSql = String.Format(strSqlGetRecord, cstrTableNamesWork1)
        Dim oRet As Object = getSqlValue(conn, strSql)
        ' getSqlValue returns DBNull on an empty result or on any error, and both cases give count
        ' 0 with True, so insertBomRecords then skips the copy.
        If oRet Is System.DBNull.Value Then
            count = 0
            Return True
        Else
            count = CInt(oRet)
            Return True
        End If

    End Function
    ''' <summary>
    ''' For each table T it runs "INSERT INTO T SELECT * FROM T_LINK WHERE code IN (SELECT
    ''' Work1.CODE FROM Work1)". SELECT * relies on the source and target having the same column
    ''' layout. Stops at the first failure, leaving rows already inserted into earlier tables in
    ''' place.
    ''' </summary>
    Private Function insertMdb(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean

        Dim strSqlFmt As String = "INSERT INTO {0} SELECT * FROM {0}{1} WHERE code IN (SELECT {2}.CODE FROM {2});"

        For nIdx As Integer = 0 To caryTableNamesMdb.Count - 1

            Dim strSql As String = String.Format(strSqlFmt, caryTableNamesMdb(nIdx), cstrTableNameLinkPostfix, cstrTableNamesWork1)
            If Not execSql(conn, strSql, strStatus) Then
                Return False
            End If

        Next

        Return True

    End Function
    Private Function insertOdbc(ByVal conn As ADODB.Connection, ByRef strStatus As String) As Boolean

        Dim ary() As String
        Dim strSqlFmt As String
        Dim strSql As String

        ' The single source table bom_LINK is split into three WIM tables; each statement lists
        ' the columns that target receives.
        ary = New String() {
                "INSERT INTO denkiowner SELECT code,bomdsym,bombsym,type,type1,type2,spec,spec1,spec2,spec3,spec4,bomspec,device,device1,device2,bomdevice,dtype,maker,bomprice1,bomprice2,bomprice3,bomweight,bomwidth,bomheight,bomdepth,bompin,bomacsflg,bomitem1,bomitem2,bomitem3,bomitem4,bomitem5,bomitem6,bomitem7,bomitem8,bomitem9,bomitem10,bomitem11,bomitem12,bomitem13,bomitem14,bomitem15,bomitem16,bomitem17,ordertype,unitcount FROM bom_LINK WHERE code IN (SELECT {0}.CODE FROM {0});",
                "INSERT INTO ejsiaowner SELECT code,makercode,devicecode,mycode,devicespec1,devicespec2,devicespec3,devicespec4,devicespec5,devicespec6,devicespec7,devicespec8,devicespec9,devicespec10,devicespec11,devicespec12,devicespec13,devicespec14,devicespec15,devicespec16,ordermark FROM bom_LINK WHERE code IN (SELECT {0}.CODE FROM {0});",
                "INSERT INTO ejsiapurchase SELECT code,makername,devicename,devicesubname,orderspec,ordersubspec,bsucode,devicemark,arrangemark,checkmark,itemcode,orderlot,purchasetime,controlcode,unit,deliveryday,deliverymark,releaseday,salesstopday,salesendday,price,spec5,spec6,spec7,bomconfirm FROM bom_LINK WHERE code IN (SELECT {0}.CODE FROM {0});"
        }

        ' Same format as in insertMdb, used below for pin and acsry, which keep the same layout.
        strSqlFmt = "INSERT INTO {0} SELECT * FROM {0}{1} WHERE code IN (SELECT {2}.CODE FROM {2});"

        For nIdx As Integer = 0 To ary.Count - 1
            strSql = String.Format(ary(nIdx), cstrTableNamesWork1)
            If Not execSql(conn, strSql, strStatus) Then
                Return False
            End If
        Next

        ' Starts at 1 so that "bom", which has no same-named WIM table, is skipped.
        For nIdx1 As Integer = 1 To caryTableNamesOdbc.Count - 1 '1:pin,2:acsry
            strSql = String.Format(strSqlFmt, caryTableNamesOdbc(nIdx1), cstrTableNameLinkPostfix, cstrTableNamesWork1)
            If Not execSql(conn, strSql, strStatus) Then
                Return False
            End If
        Next

        Return True
    End Function

    '═══════════════════════════════════
    'WIM DB に保存される BOM レコードを全て削除する
    '═══════════════════════════════════
    Friend Function DeleteAllBoms(ByVal strWIMConn As String, ByRef strStatus As String) As Boolean

        ' Empties every WIM BOM table inside a logged job, then resets all entries to st_none.
        ' Returns False if the status update or EndJob fails; their messages are added to
        ' strStatus on separate lines.
        Dim ret As Boolean = True
        strStatus = ""

        Dim dbW As ADODB.Connection = Nothing

        Try
            dbW = New ADODB.Connection()
            dbW.ConnectionString = strWIMConn
            dbW.Open()

            Dim job As New WIMSysJobLog
            If Not job.StartJob(dbW, strStatus, My.Resources.WimBOMTaskNameClear) Then
                Return False
            End If

            ' Runs in reverse array order, using Jet's "DELETE *" syntax. A failing DELETE throws
            ' into the Catch below, so the status reset and EndJob are skipped.
            For i As Integer = (caryTableNamesMdb.Count - 1) To 0 Step -1
                Dim strSql As String = String.Format("DELETE * FROM {0};", caryTableNamesMdb(i))
                dbW.Execute(strSql)
            Next

            Dim tmpStrStatus As String = Nothing
            If Not WIMSysTable.SetStatusAll(dbW, WIMSysTable.mst_status.st_none, job._UpdateNumber, tmpStrStatus) Then
                ret = False
                If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
                strStatus = strStatus & tmpStrStatus
            End If

            ' EndJob receives ret, so a failed status update is logged as an unsuccessful job.
            If Not job.EndJob(dbW, tmpStrStatus, ret) Then
                ret = False
                If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
                strStatus = strStatus & tmpStrStatus
            End If

            Return ret
        Catch tmpEx As Exception
            If Not String.IsNullOrEmpty(strStatus) Then strStatus = strStatus & vbCrLf
            strStatus = strStatus & tmpEx.Message & "(" & strWIMConn & ")"
            Return False
        Finally
            If dbW IsNot Nothing Then
                dbW.Close()
                ReleaseComObject(dbW)
                dbW = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or DBNull when there is no row or when opening
    ''' the recordset throws; the error itself is not passed on.
    ''' </summary>
    Friend Function getSqlValue(ByVal conn As ADODB.Connection, ByVal strSql As String) As Object
        Dim tmpRet As Object = System.DBNull.Value
        Dim rs As ADODB.Recordset = Nothing
        Try
            rs = New ADODB.Recordset
            rs.Open(strSql, conn)
            If rs.EOF = False Then
                tmpRet = rs.Fields(0).Value
            End If
            rs.Close()
        Catch tmpEx As Exception
        Finally
            If rs IsNot Nothing Then
                ReleaseComObject(rs)
                rs = Nothing
            End If
        End Try
        Return tmpRet
    End Function

    ''' <summary>
    ''' Releases the object only when it is a COM object; any other object is left to the garbage
    ''' collector.
    ''' </summary>
    Friend Sub ReleaseComObject(ByVal o As Object)
        ' After this release the .NET wrapper can no longer be used, which is why callers set
        ' their variables to Nothing right after.
        If Marshal.IsComObject(o) Then Marshal.ReleaseComObject(o)
    End Sub

End Module
