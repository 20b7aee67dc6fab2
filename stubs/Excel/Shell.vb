' Stand-in for Windows' Shell as the add-in calls it: the command line is split as Windows hands
' it to a .bat (quotes group and are dropped, an unclosed quote runs to the end, backslashes are
' plain characters). As a module of the global namespace it is found before Interaction.Shell.
Namespace Global
    Public Module ShellStandIn
        Public Function Shell(ByVal PathName As String, Optional ByVal Style As AppWinStyle = AppWinStyle.MinimizedFocus, _
                              Optional ByVal Wait As Boolean = False, Optional ByVal Timeout As Integer = -1) As Integer
            Dim args As List(Of String) = SplitCommandLine(PathName)
            If args.Count = 0 Then Throw New ArgumentException("PathName")
            Dim program As String = Microsoft.Office.Interop.Excel.XmlSpreadsheet.NativePath(args(0))
            If Not IO.File.Exists(program) Then Throw New IO.FileNotFoundException("File not found: " & args(0))
            Dim info As New ProcessStartInfo(program, String.Join(" ", args.Skip(1).Select(Function(a) "'" & a.Replace("'", "'\''") & "'")))
            info.UseShellExecute = False
            Dim p As Process = Process.Start(info)
            If Wait Then
                If Timeout < 0 Then p.WaitForExit() Else p.WaitForExit(Timeout)
            End If
            Return p.Id
        End Function

        Friend Function SplitCommandLine(ByVal line As String) As List(Of String)
            Dim result As New List(Of String)
            Dim current As New Text.StringBuilder()
            Dim inQuote As Boolean = False, hasToken As Boolean = False
            For Each ch As Char In line
                If ch = """"c Then
                    inQuote = Not inQuote : hasToken = True
                ElseIf ch = " "c AndAlso Not inQuote Then
                    If hasToken Then result.Add(current.ToString())
                    current.Clear() : hasToken = False
                Else
                    current.Append(ch) : hasToken = True
                End If
            Next
            If hasToken Then result.Add(current.ToString())
            Return result
        End Function
    End Module
End Namespace
