Option Strict On
Option Explicit On

''' <summary>
''' The class the host calls. It opens the WIM project and runs the jobs on it, each returning what
''' the job returns with its status text. A project that could not be opened runs no job and
''' reports InitializeError with the reason.
''' </summary>
Public Class WimBomManager
    Private ReadOnly m_project As WIMProjectDatabase

    Public Sub New(strWimDbPath As String)
        m_project = New WIMProjectDatabase(strWimDbPath)
    End Sub

    Private Function CanRun(ByRef strStatus As String) As Boolean
        strStatus = ""
        If m_project.IsValid AndAlso String.IsNullOrEmpty(m_project.LastError) Then
            Return True
        End If
        strStatus = My.Resources.InitializeError & vbCrLf & m_project.LastError
        Return False
    End Function

    ''' <summary>Imports from the parts database of the ACAD-Parts settings.</summary>
    Public Function ImportBomMastor(isUsingWpTerm As Boolean, ByRef strStatus As String) As Boolean
        Return CanRun(strStatus) AndAlso m_project.ImportBomMastorConnectionString(m_project.m_strBomDbConnection, isUsingWpTerm, strStatus)
    End Function

    Public Function ImportBomMastorMDBPath(strBomDbPath As String, isUsingWpTerm As Boolean, ByRef strStatus As String) As Boolean
        Return CanRun(strStatus) AndAlso m_project.ImportBomMastorMDBPath(strBomDbPath, isUsingWpTerm, strStatus)
    End Function

    Public Function DeleteAllBoms(ByRef strStatus As String) As Boolean
        Return CanRun(strStatus) AndAlso m_project.DeleteAllBoms(strStatus)
    End Function

    ''' <summary>1 while a job is executing, 0 when none is, -1 on error.</summary>
    Public Function IsWimMdbExeCuting(ByRef strStatus As String) As Integer
        If Not CanRun(strStatus) Then
            Return -1
        End If
        Return m_project.IsWimMdbExeCuting(strStatus)
    End Function
End Class
