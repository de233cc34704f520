' Updates the SYS_TABLE row of every table listed in mdlBomDB.caryTableNamesMdb with a status
' code, its looked-up status name, the table's current row count and who updated it. SetStatusAll
' calls SetStatus once per name and keeps going after failures.
Option Strict On
Option Explicit On
Imports ADODB

Module WIMSysTable
    ''' <summary>
    ''' A table name with no SYS_TABLE row is skipped and still returns True. getSqlValue fills the
    ''' status name from MST_STATUS and the row count from a Count(*) on the table itself.
    ''' </summary>
    Private Function SetStatus(ByVal conn As Connection, _
        ByVal tableName As String, _
        ByVal updateNumber As Integer, _
        ByVal statusCode As Integer, _
        ByRef strStatus As String) As Boolean
        Dim rs As Recordset = Nothing
        Try
            ' The Finally block releases it with ReleaseComObject, which touches only a COM
            ' object.
            rs = New Recordset
            rs.Open("SYS_TABLE", conn, CursorTypeEnum.adOpenKeyset, _
                LockTypeEnum.adLockOptimistic, _
                CommandTypeEnum.adCmdTable _
                )
            rs.Find(String.Format("TableName = '{0}'", tableName))
            If rs.EOF = False Then
                rs.Fields("StatusCode").Value = statusCode
                rs.Fields("TableStatus").Value = getSqlValue(conn, "Select StatusName From MST_STATUS Where StatusCode = " & statusCode.ToString)
                rs.Fields("RecordCount").Value = getSqlValue(conn, "Select Count(*) From " & tableName)
                rs.Fields("UpdateDate").Value = Now
                rs.Fields("Updater").Value = System.Environment.UserName
                rs.Fields("UpdateNumber").Value = updateNumber
                rs.Fields("UpdateProduct").Value = System.Diagnostics.Process.GetCurrentProcess().ProcessName
                rs.Update()
            End If
            rs.Close()
        Catch ex As Exception
            strStatus = ex.Message
            Return False
        Finally
            If rs IsNot Nothing Then
                ReleaseComObject(rs)
                rs = Nothing
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' These values are matched against MST_STATUS.StatusCode in SetStatus.
    ''' </summary>
    Public Enum mst_status
        st_none = 0
        st_processing = 3
        st_finish = 5
        st_error = 6
    End Enum


    Friend Function SetStatusAll(ByVal conn As Connection, _
        ByVal st As mst_status, _
        ByVal updateNumber As Integer, _
        ByRef strStatus As String) As Boolean
        Dim bRet As Boolean = True
        Dim tmpStr As String = String.Empty
        ' Each failure appends a line break and that table's message to the caller's strStatus
        ' without clearing it first, and the result is False if any table failed.
        For Each tblName As String In mdlBomDB.caryTableNamesMdb
            If SetStatus(conn, tblName, updateNumber, st, tmpStr) = False Then
                bRet = False
                strStatus = strStatus & vbCrLf & tmpStr
            End If
        Next
        Return bRet
    End Function
End Module
