' Test helpers: the stand-in Excel loading the add-in from the registry as the start command does,
' a SEAGULL_HOME of the tests' own, menu clicks, and a recorder that reads and closes MsgBox dialogs.

''' <summary>One Excel for all tests (the add-in's Globals.ThisAddIn is write-once).</summary>
Public Class ExcelFixture
    Implements IDisposable
    Public ReadOnly App As Excel.Application
    Public ReadOnly Home As String

    Public Sub New()
        Home = IO.Path.Combine(IO.Path.GetTempPath(), "valvora-tests-" & Guid.NewGuid().ToString("N"))
        Host.Seagull("install", Home)
        Host.RegisterAddIn()
        App = New Excel.Application()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Quit()
        IO.Directory.Delete(Home, True)
    End Sub
End Class

<CollectionDefinition("Excel")>
Public Class ExcelCollection
    Implements ICollectionFixture(Of ExcelFixture)
End Class

Public Module Host
    Public ReadOnly Property RepoRoot() As String
        Get
            Dim d As String = IO.Path.GetDirectoryName(GetType(Host).Assembly.Location)
            Do Until IO.File.Exists(IO.Path.Combine(d, "ValvoRa.slnx"))
                d = IO.Path.GetDirectoryName(d.TrimEnd("/"c))
            Loop
            Return d
        End Get
    End Property

    ''' <summary>Runs the encryption system's stand-in, as its install step or a tool does.</summary>
    Public Sub Seagull(ByVal ParamArray args() As String)
        Dim exe As String = IO.Path.Combine(RepoRoot, "stubs/Seagull/prog/bin/seagull.exe")
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    Public Const AddInKey As String = "Software\Microsoft\Office\Excel\Addins\B-Cellcrypt"

    Public Sub RegisterAddIn()
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(AddInKey)
            k.SetValue("Manifest", GetType(ValvoRa.ThisAddIn).Assembly.Location)
            k.SetValue("LoadBehavior", 3)
        End Using
    End Sub

    Public Function MenuPopup(ByVal app As Excel.Application) As Microsoft.Office.Core.CommandBarPopup
        For Each c As Microsoft.Office.Core.CommandBarControl In app.CommandBars.ActiveMenuBar.Controls
            If c.Caption = "B-CellCrypt" Then Return DirectCast(c, Microsoft.Office.Core.CommandBarPopup)
        Next
        Return Nothing
    End Function

    ''' <summary>Clicks a button of the B-CellCrypt menu and returns the messages it showed.</summary>
    Public Function Click(ByVal app As Excel.Application, ByVal caption As String) As List(Of String)
        Using rec As New MsgRecorder()
            For Each c As Microsoft.Office.Core.CommandBarControl In MenuPopup(app).Controls
                If c.Caption = caption Then c.Execute()
            Next
            Return rec.Messages
        End Using
    End Function

    ''' <summary>A new workbook, active, and its first sheet.</summary>
    Public Function NewSheet(ByVal app As Excel.Application) As Excel.Worksheet
        Return DirectCast(app.Workbooks.Add().Worksheets(1), Excel.Worksheet)
    End Function
End Module

''' <summary>While alive, records the text of each MsgBox shown on this thread and closes it.</summary>
Public Class MsgRecorder
    Implements IDisposable
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly timer As New Timer With {.Interval = 50}

    Public Sub New()
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text Is Nothing OrElse Not f.Visible Then Continue For
            Messages.Add(CStr(text.GetValue(f)))
            f.DialogResult = DialogResult.OK
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

Public Module Answers
    ''' <summary>What the encryption system's dialogs would be answered (Nothing: cancelled).</summary>
    Public Sub SetAnswers(Optional ByVal user As String = Nothing, Optional ByVal password As String = Nothing, _
                          Optional ByVal group As String = Nothing, Optional ByVal mode As String = Nothing)
        Environment.SetEnvironmentVariable("SEAGULL_USER", user)
        Environment.SetEnvironmentVariable("SEAGULL_PASSWORD", password)
        Environment.SetEnvironmentVariable("SEAGULL_GROUP", group)
        Environment.SetEnvironmentVariable("SEAGULL_MODE", mode)
    End Sub
End Module

Public Module Settings
    ''' <summary>Runs action with one of the encryption system's registry values changed (Nothing: removed).</summary>
    Public Sub WithSeagullSetting(ByVal name As String, ByVal value As String, ByVal action As Action)
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\B-Priberex")
            Dim old As Object = k.GetValue(name)
            If value Is Nothing Then k.DeleteValue(name, False) Else k.SetValue(name, value)
            Try
                action()
            Finally
                k.SetValue(name, old)
            End Try
        End Using
    End Sub
End Module

Public Module Sheets
    ''' <summary>A new sheet with numbers, text, C3 =A1*2 (naming a cell outside) and B6 =B2+C3
    ''' outside; B2:C3 and E5 selected.</summary>
    Public Function J2Sheet(ByVal app As Excel.Application) As Excel.Worksheet
        Dim ws As Excel.Worksheet = NewSheet(app)
        ws.Range("B2").Value = "10"
        ws.Range("C2").Value = "text"
        ws.Range("B3").Value = 5
        ws.Range("C3").Value = "=A1*2"
        ws.Range("E5").Value = 7
        ws.Range("B6").Value = "=B2+C3"
        ws.Range("B2:C3,E5").Select()
        Return ws
    End Function
End Module

''' <summary>A test class on the shared Excel and its SEAGULL_HOME.</summary>
Public MustInherit Class ExcelTest
    Protected ReadOnly app As Excel.Application
    Protected ReadOnly home As String

    Protected Sub New(ByVal fx As ExcelFixture)
        app = fx.App
        home = fx.Home
    End Sub
End Class
