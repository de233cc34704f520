' Plays the host's part: opens a WIM project, runs one job of the library on it and prints the
' result and the status text.
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example.exe <WIM database> import | import-wp | import-file <parts file> | delete | executing")
            Return 2
        End If
        Dim manager As New DENKIWBM.DenkiWimBomManager.WimBomManager(args(0))
        Dim status As String = ""
        Dim ok As Boolean
        Select Case args(1)
            Case "import"
                ok = manager.ImportBomMastor(False, status)
            Case "import-wp"
                ok = manager.ImportBomMastor(True, status)
            Case "import-file"
                ok = manager.ImportBomMastorMDBPath(If(args.Length > 2, args(2), ""), False, status)
            Case "delete"
                ok = manager.DeleteAllBoms(status)
            Case "executing"
                Dim executing As Integer = manager.IsWimMdbExeCuting(status)
                Console.WriteLine(executing)
                ok = executing >= 0
            Case Else
                Console.Error.WriteLine("unknown command: " & args(1))
                Return 2
        End Select
        Console.WriteLine(If(ok, "OK", "FAILED") & " " & status)
        Return If(ok, 0, 1)
    End Function
End Module
