' Records the start and end of a job in the SYS_JOB_LOG table and reads the newest job's running
' flag and status code. StartJob calls GetLastJob first and refuses to start while that row is
' flagged. It then inserts a new row and remembers its UpdateNumber. EndJob must then be called on
' the same instance to clear the flag on that row. The status code packs several two-bit state
' fields, and only the field chosen by _Mask is rewritten, so fields set by earlier jobs carry
' over.
Option Explicit On
Imports ADODB

Public Class WIMSysJobLog
    ''' <summary>
    ''' Loaded by GetLastJob. StartJob and EndJob also change _StatusCode and _UpdateNumber, which
    ''' EndJob uses to find and rewrite the row that StartJob added.
    ''' </summary>
    Friend _ExecutingFlag As Boolean = False
    Friend _StatusCode As Integer = 0
    Friend _UpdateNumber As Integer = 0

    ''' <summary>
    ''' Each member selects a two-bit field: Circuit is bits 0-1, Parts bits 2-3, Haichi bits 4-5
    ''' and WP bits 6-7.
    ''' </summary>
    <Flags()> _
    Friend Enum StateMasks
        None = &H0
        Circuit = &H3
        Parts = &HC
        Haichi = &H30
        WP = &HC0
    End Enum

    ''' <summary>
    ''' Values 0 to 3 fit in one two-bit field of StateMasks.
    ''' </summary>
    Friend Enum States
        None = 0
        Processing = 1
        Finished = 2
        Invalid = 3
    End Enum

    ''' <summary>
    ''' The field rewritten by StartJob and EndJob; it defaults to Parts.
    ''' </summary>
    Friend _Mask As StateMasks = StateMasks.Parts

    ''' <summary>
    ''' Clears the masked bits, then ORs the shifted state into each selected field. Example with
    ''' _StatusCode &amp;H3 and mask Parts: clearing leaves &amp;H3, and Processing adds 1&lt;&lt;2
    ''' for &amp;H7. A later Finished call clears back to &amp;H3 and adds 2&lt;&lt;2 for &amp;HB. A
    ''' mask spanning several fields writes the same state into each of them.
    ''' </summary>
    Private Sub SetSysJobLogStatus(mask As StateMasks, state As States)
        _StatusCode = _StatusCode And (Not mask)
        If (mask And StateMasks.Circuit) <> 0 Then
            _StatusCode = _StatusCode Or state
        End If
        If (mask And StateMasks.Parts) <> 0 Then
            _StatusCode = _StatusCode Or (state << 2)
        End If
        If (mask And StateMasks.Haichi) <> 0 Then
            _StatusCode = _StatusCode Or (state << 4)
        End If
        If (mask And StateMasks.WP) <> 0 Then
            _StatusCode = _StatusCode Or (state << 6)
        End If
    End Sub

    ''' <summary>
    ''' Returns True with _ExecutingFlag False and _StatusCode 0 when the table has no rows, and
    ''' False with the exception message when the query fails. Any nonzero ExecutingFlag counts as
    ''' executing, and a null StatusCode reads as 0.
    ''' </summary>
    Friend Function GetLastJob(ByVal conn As Connection, ByRef strStatus As String) As Boolean
        strStatus = ""
        _StatusCode = 0
        _ExecutingFlag = False
        Dim rs As Recordset = Nothing
        Dim ExecutingFlagField As ADODB.Field = Nothing
        Dim StatusCodeField As ADODB.Field = Nothing
        Try
            rs = New Recordset
            ' The subquery picks the row with the highest UpdateNumber, which StartJob treats as
            ' the newest job.
            rs.Open("SELECT ExecutingFlag, StatusCode FROM SYS_JOB_LOG WHERE UpdateNumber=(SELECT Max(UpdateNumber) FROM SYS_JOB_LOG)", conn, CursorTypeEnum.adOpenForwardOnly, _
                LockTypeEnum.adLockReadOnly, _
                CommandTypeEnum.adCmdText _
                )
            If rs.EOF = False Then
                ExecutingFlagField = rs.Fields("ExecutingFlag")
                If ExecutingFlagField.Value = 0 Then
                    _ExecutingFlag = False
                Else
                    _ExecutingFlag = True
                End If
                StatusCodeField = rs.Fields("StatusCode")
                If TypeOf StatusCodeField.Value Is DBNull Then
                    _StatusCode = 0
                Else
                    _StatusCode = CType(StatusCodeField.Value, Integer)
                End If
            End If
        Catch ex As Exception
            strStatus = ex.Message
            Return False
        Finally
            If rs IsNot Nothing Then
                ReleaseComObject(rs)
                rs = Nothing
            End If
            If ExecutingFlagField IsNot Nothing Then
                ReleaseComObject(ExecutingFlagField)
                ExecutingFlagField = Nothing
            End If
            If StatusCodeField IsNot Nothing Then
                ReleaseComObject(StatusCodeField)
                StatusCodeField = Nothing
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Refuses to start while the newest job is still flagged as executing, or when it cannot be
    ''' read; strStatus then holds GetLastJob's message.
    ''' </summary>
    Friend Function StartJob(ByVal conn As Connection, ByRef strStatus As String, ByVal strTaskName As String) As Boolean
        If GetLastJob(conn, strStatus) Then
            If _ExecutingFlag Then
                strStatus = My.Resources.WimExecutingFlagIsOn
                Return False
            End If
            Dim rs As Recordset = Nothing
            Try
                rs = New Recordset
                rs.Open("SYS_JOB_LOG", conn, CursorTypeEnum.adOpenKeyset, _
                    LockTypeEnum.adLockOptimistic, _
                    CommandTypeEnum.adCmdTable _
                    )
                rs.AddNew()
                rs.Fields("UpdateDate").Value = Now
                rs.Fields("Updater").Value = System.Environment.UserName
                ' Any nonzero value reads back as executing in GetLastJob, which blocks later
                ' StartJob calls until EndJob writes 0.
                rs.Fields("ExecutingFlag").Value = &HFFFFFFFF
                ' _StatusCode still holds the newest row's code from GetLastJob, so only the _Mask
                ' field changes and the other fields are copied forward.
                SetSysJobLogStatus(_Mask, States.Processing)
                rs.Fields("StatusCode").Value = _StatusCode
                rs.Fields("StatusDesc").Value = My.Resources.WimProcessingBOM
                rs.Fields("TaskName").Value = strTaskName
                rs.Fields("JobName").Value = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                rs.Update()
                ' Read after Update so that the value stored for the new row is kept for EndJob's
                ' Find.
                _UpdateNumber = CType(rs.Fields("UpdateNumber").Value, Integer)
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
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Relies on a successful StartJob on this instance; without one, _UpdateNumber is 0. When Find
    ''' matches no row, nothing is written and True is still returned.
    ''' </summary>
    Friend Function EndJob(ByVal conn As Connection, ByRef strStatus As String, ByVal finished As Boolean) As Boolean
        Dim rs As Recordset = Nothing
        Try
            rs = New Recordset
            rs.Open("SYS_JOB_LOG", conn, CursorTypeEnum.adOpenKeyset, _
                LockTypeEnum.adLockOptimistic, _
                CommandTypeEnum.adCmdTable _
                )
            rs.Find(String.Format("UpdateNumber = {0}", _UpdateNumber))
            If rs.EOF = False Then
                rs.Fields("ExecutingFlag").Value = 0
                ' Finished sets ResultCode 0 and Invalid sets 1; both rewrite only the _Mask field
                ' of the code that StartJob built.
                If finished Then
                    SetSysJobLogStatus(_Mask, States.Finished)
                    rs.Fields("StatusDesc").Value = My.Resources.WimFinishedBOM
                    rs.Fields("ResultCode").Value = 0
                Else
                    SetSysJobLogStatus(_Mask, States.Invalid)
                    rs.Fields("StatusDesc").Value = My.Resources.WimErrorBOM
                    rs.Fields("ResultCode").Value = 1
                End If
                rs.Fields("StatusCode").Value = _StatusCode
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

End Class
