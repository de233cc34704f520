' Finds a connection string for the BOM database and checks the path of the WIM database file,
' then runs imports, deletions and a running-job check against that WIM file. The constructor
' first asks the native settings DLL for a stored connection string. If that fails, it falls back
' to a default BOM file path with an OLE DB provider chosen by pointer size. Failures are recorded
' in LastError rather than thrown. The data methods build their WIM connection string through
' WimMdbConnectionString, so they depend on the path the constructor stored. IsWimMdbExeCuting
' opens an ADO connection and reads the newest job row through WIMSysJobLog.
Option Strict On
Option Explicit On
Imports ADODB '< ADO component

Friend Class WIMProjectDatabase
    Public ReadOnly Property LastError As String
        Get
            Return m_strLastError
        End Get
    End Property
    ''' <summary>
    ''' Set by the constructor from either the stored settings or the default-file fallback; it
    ''' stays Nothing when neither yields a value.
    ''' </summary>
    Friend m_strBomDbConnection As String

    ''' <summary>
    ''' Native entry points imported by ordinal alias; the constructor closes each settings handle
    ''' it opens.
    ''' </summary>
    Private Declare Function DenkiOpenDatabaseSettings Lib "DENKIDBM.DLL" Alias "#1000" _
    (ByVal pszProdName As String) As IntPtr
    Private Declare Function DenkiCloseDatabaseSettings Lib "DENKIDBM.DLL" Alias "#1001" ( _
            ByVal nHandle As IntPtr) As Boolean
    ''' <summary>
    ''' Writes into a caller-sized StringBuilder; the callers here allocate 1024 characters and pass
    ''' that same size.
    ''' </summary>
    Private Declare Function DenkiGetDatabaseConnectionString Lib "DENKIDBM.DLL" Alias "#1008" ( _
        ByVal nHandle As IntPtr, _
        ByVal pszReturn As System.Text.StringBuilder, _
        ByVal nSize As Integer) As Boolean
    Private Declare Function DenkiGetDefaultMDBFilePath Lib "DENKIDBM.DLL" Alias "#1012" ( _
        ByVal pszSubDir As String, _
        ByVal pszFileName As String, _
        ByVal pszReturn As System.Text.StringBuilder, _
        ByVal nSize As Integer) As Boolean
    Private Declare Function DenkiGetDatabaseProviderNameA Lib "DENKIDBM.DLL" Alias "#1029" ( _
        ByVal pszReturn As System.Text.StringBuilder, _
        ByVal nSize As Integer) As Boolean
    Private m_bProjValid As Boolean = False
    Private m_strProjectPath As String = ""
    Private m_strProjectName As String = ""
    Private m_strWIMDBPath As String = ""
    Private m_enumProjStatus As DatabaseStatus = DatabaseStatus.NonStatus
    Friend Enum DatabaseStatus
        NonStatus = -1
        NotDatabase = 0
        SameVersion = 1
        UnderVersion = 2
        OverVersion = 3
    End Enum
    Private m_strLastError As String
    ''' <summary>
    ''' The BOM connection lookup runs before the WIM path checks, so IsValid reflects only whether
    ''' a BOM connection string was found; an empty or missing WIM path sets LastError and leaves
    ''' DatabasePath empty.
    ''' </summary>
    Friend Sub New(strWimDbPath As String)
        Try
            Dim strConnString As New System.Text.StringBuilder(1024)

            Dim nDatabase As IntPtr = DenkiOpenDatabaseSettings("ACAD-Parts")
            Dim fReadOk As Boolean = False
            ' A zero handle means the settings could not be opened, so fReadOk stays False and the
            ' fallback below runs.
            If nDatabase <> IntPtr.Zero Then
                fReadOk = DenkiGetDatabaseConnectionString(nDatabase, strConnString, 1024)
                If fReadOk AndAlso Not String.IsNullOrWhiteSpace(strConnString.ToString()) Then
                    m_strBomDbConnection = strConnString.ToString()
                    m_bProjValid = True
                End If
                DenkiCloseDatabaseSettings(nDatabase)
            End If

            ' Runs when the settings read failed or returned blank text; the builder is replaced
            ' so leftover text from the first call cannot end up in the file path.
            If Not fReadOk Or String.IsNullOrWhiteSpace(strConnString.ToString()) Then
                strConnString = New System.Text.StringBuilder(1024)
                If DenkiGetDefaultMDBFilePath("bom", "BomMaster.db2", strConnString, 1024) = True AndAlso Not String.IsNullOrWhiteSpace(strConnString.ToString()) Then
                    Dim strProvider As String = ""
                    ' Example: a 32-bit process builds "Provider=Microsoft.Jet.OLEDB.4.0;Data
                    ' Source=<default path>;", while a 64-bit process uses the ACE provider
                    ' instead.
                    If IntPtr.Size = 4 Then
                        strProvider = "Microsoft.Jet.OLEDB.4.0"
                    ElseIf IntPtr.Size = 8 Then
                        strProvider = "Microsoft.ACE.OLEDB.12.0"
                    End If
                    m_strBomDbConnection = "Provider=" & strProvider & ";Data Source=" & strConnString.ToString() & ";"
                    fReadOk = True
                    m_bProjValid = True
                End If
            End If
        Catch ex As Exception
            ' An exception skips the WIM path checks, so DatabasePath stays empty.
            m_strLastError = ex.Message
            Exit Sub
        End Try
        ' A later WIM path error overwrites this message, so LastError holds only the last problem
        ' found.
        If Not m_bProjValid Then
            m_strLastError = My.Resources.CannotGetBomDatabase
        End If

        If String.IsNullOrWhiteSpace(strWimDbPath) Or strWimDbPath = "" Then
            m_strLastError = My.Resources.NoWinDatabaseFilePath
            Exit Sub
        End If
        If IO.File.Exists(strWimDbPath) = False Then
            m_strLastError = String.Format(My.Resources.WinDatabaseFileNoExist, strWimDbPath)
            Exit Sub
        End If
        Me.m_strWIMDBPath = strWimDbPath
    End Sub
    Friend ReadOnly Property IsValid() As Boolean
        Get
            Return Me.m_bProjValid
        End Get
    End Property
    Friend ReadOnly Property DatabasePath() As String
        Get
            Return Me.m_strWIMDBPath
        End Get
    End Property

    ''' <summary>
    ''' Hands the source connection string and this object's WIM connection string to
    ''' mdlBomDB.GetMasterData and returns its result unchanged.
    ''' </summary>
    Friend Function ImportBomMastorConnectionString(strBomDbConn As String, isUsingWpTerm As Boolean, ByRef strStatus As String) As Boolean
        Return mdlBomDB.GetMasterData(strBomDbConn, WimMdbConnectionString(), isUsingWpTerm, strStatus)
    End Function
    ''' <summary>
    ''' Returns False with an empty strStatus for a blank or missing file; otherwise the file is
    ''' opened with the same provider rules as the WIM database, because its connection string comes
    ''' from WimMdbConnectionString.
    ''' </summary>
    Friend Function ImportBomMastorMDBPath(strBomDbPath As String, isUsingWpTerm As Boolean, ByRef strStatus As String) As Boolean
        strStatus = ""
        If String.IsNullOrWhiteSpace(strBomDbPath) Then
            Return False
        End If

        If IO.File.Exists(strBomDbPath) = False Then
            Return False
        End If

        Return ImportBomMastorConnectionString(WimMdbConnectionString(strBomDbPath), isUsingWpTerm, strStatus)
    End Function
    Friend Function DeleteAllBoms(ByRef strStatus As String) As Boolean
        strStatus = ""
        Return mdlBomDB.DeleteAllBoms(WimMdbConnectionString(), strStatus)
    End Function
    ''' <summary>
    ''' Example for a 32-bit process with DatabasePath C:\w\wim.mdb:
    ''' "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=C:\w\wim.mdb".
    ''' A 64-bit process uses the provider name from the DLL. Returns Nothing for other pointer
    ''' sizes. strDbPath, when given, replaces DatabasePath as the Data Source.
    ''' </summary>
    Private Function WimMdbConnectionString(Optional strDbPath As String = Nothing) As String
        Dim strProviderName As New System.Text.StringBuilder(1024)
        DenkiGetDatabaseProviderNameA(strProviderName, 1024)
        Dim strConString As String
        If IntPtr.Size = 4 Then
            strConString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source={0}"
        ElseIf IntPtr.Size = 8 Then
            strConString = "Provider=" & strProviderName.ToString() & ";Persist Security Info=False;Data Source={0}"
        Else
            Return Nothing
        End If
        Return String.Format(strConString, If(strDbPath, Me.m_strWIMDBPath))
    End Function

    ''' <summary>
    ''' Returns 1 when the newest SYS_JOB_LOG row is flagged as executing, and 0 when it is not or
    ''' the table has no rows. Returns -1 when the connection or the read fails, with the reason in
    ''' strStatus.
    ''' </summary>
    Friend Function IsWimMdbExeCuting(ByRef strStatus As String) As Integer
        Dim iRet As Integer = 0
        Dim conn As Connection = Nothing
        Try
            conn = New Connection
            conn.ConnectionString = WimMdbConnectionString()
            conn.Open()
            Dim log As New WIMSysJobLog
            If log.GetLastJob(conn, strStatus) = False Then
                Return -1
            End If
            If log._ExecutingFlag = True Then
                iRet = 1
            End If
            Return iRet
        Catch ex As Exception
            ' Appends rather than replaces, so any text already in strStatus is kept ahead of the
            ' exception message.
            If Not String.IsNullOrEmpty(strStatus) Then
                strStatus = strStatus & vbCrLf
            End If
            strStatus = strStatus & ex.Message
            Return -1
        Finally
            ' The connection is closed only when its state is not closed, and it is then passed to
            ' ReleaseComObject on every path, including the early returns.
            If conn IsNot Nothing Then
                If conn.State <> ObjectStateEnum.adStateClosed Then
                    conn.Close()
                End If
                ReleaseComObject(conn)
                conn = Nothing
            End If
        End Try
    End Function
End Class
