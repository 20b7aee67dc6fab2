' Stand-in for excel.exe: "/version V" (default 11.0), "/regaddin NAME DLL" (registers the add-in
' and exits), and workbook files to open. Runs until the Application quits.

Module Program
    Sub Main(ByVal args() As String)
        Dim version As String = "11.0"
        Dim files As New List(Of String)
        Dim i As Integer = 0
        Do While i < args.Length
            Select Case args(i).ToLowerInvariant()
                Case "/version"
                    version = args(i + 1) : i += 1
                Case "/regaddin"
                    AddInRegistry.Register(args(i + 1), args(i + 2))
                    Return
                Case Else
                    files.Add(args(i))
            End Select
            i += 1
        Loop
        System.Windows.Forms.Application.EnableVisualStyles()
        Dim app As New Microsoft.Office.Interop.Excel.Application(version)
        AddHandler app.Quitted, Sub() System.Windows.Forms.Application.ExitThread()
        If files.Count = 0 Then app.Workbooks.Add()
        For Each f In files
            app.Workbooks.Open(IO.Path.GetFullPath(f))
        Next
        app.Visible = True
        System.Windows.Forms.Application.Run()
    End Sub
End Module
