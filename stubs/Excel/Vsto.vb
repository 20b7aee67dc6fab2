' Stand-in for the VSTO runtime and its loader: the types an add-in derives from or implements,
' and what Excel and the loader do to load the add-ins registered under
' HKCU\Software\Microsoft\Office\Excel\Addins\<name> (Manifest = the add-in DLL, LoadBehavior 3).

Namespace Global.Microsoft.VisualStudio.Tools.Applications.Runtime
    Public Interface IStartup
        Sub Initialize()
        Sub InitializeDataBindings()
        Sub FinishInitialization()
    End Interface
    Public Interface IRuntimeServiceProvider
        Function GetService(ByVal serviceType As Type) As Object
    End Interface
    Public Interface IHostItemProvider
        Sub GetHostObject(ByVal primaryType As String, ByVal primaryCookie As String, ByRef hostObject As Object)
    End Interface
    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized() As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface
    <AttributeUsage(AttributeTargets.Class)> _
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute
        Public Sub New(ByVal index As Integer)
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.Office.Tools
    Public Class AddIn
        Inherits ExcelObject
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler
        Public Sub New(ByVal hostItemProvider As IHostItemProvider, ByVal runtimeServiceProvider As IRuntimeServiceProvider, _
                       ByVal primaryCookie As String, ByVal container As Object, ByVal identifier As String)
        End Sub
        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub
        Public Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
        Public Sub BeginInit()
        End Sub
        Public Sub EndInit()
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.Office.Tools.Excel
    Public NotInheritable Class ExcelLocale1033Proxy
        Private Sub New()
        End Sub
        ''' <summary>No locale to switch here: the object itself.</summary>
        Public Shared Function Wrap(ByVal type As Type, ByVal instance As Object) As Object
            Return instance
        End Function
    End Class
End Namespace

Namespace Global.Microsoft.Office.Interop.Excel
    ''' <summary>The add-in entries of the registry, and their loading.</summary>
    Friend Module AddInRegistry
        Public Const KeyPath As String = "Software\Microsoft\Office\Excel\Addins"

        Public Function Value(ByVal name As String, ByVal item As String) As Object
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath & "\" & name)
                If k Is Nothing Then Return Nothing
                Return k.GetValue(item)
            End Using
        End Function

        Public Sub SetValue(ByVal name As String, ByVal item As String, ByVal v As Object)
            Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath & "\" & name)
                k.SetValue(item, v)
            End Using
        End Sub

        Public Sub Register(ByVal name As String, ByVal manifest As String)
            SetValue(name, "Manifest", IO.Path.GetFullPath(manifest))
            SetValue(name, "LoadBehavior", 3)
        End Sub

        ''' <summary>Loads each add-in with LoadBehavior 3. The first Application of the process loads
        ''' the DLL itself; every later one (each real Excel is a process of its own) loads a copy of
        ''' its bytes, so that the copy's Shared state (Globals.ThisAddIn is write-once) is its own.
        ''' A copy rather than a new AppDomain: the add-in passes Type.Missing, which Mono can't
        ''' carry across AppDomains.</summary>
        Public Function LoadAll(ByVal app As Application, ByVal first As Boolean) As List(Of Microsoft.Office.Tools.AddIn)
            Dim result As New List(Of Microsoft.Office.Tools.AddIn)
            Dim names() As String
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath)
                If k Is Nothing Then Return result
                names = k.GetSubKeyNames()
            End Using
            For Each name In names
                If Value(name, "LoadBehavior") Is Nothing OrElse CInt(Value(name, "LoadBehavior")) <> 3 Then Continue For
                Dim manifest As String = CStr(Value(name, "Manifest"))
                Dim asm As Assembly = If(first, Assembly.LoadFrom(manifest), Assembly.Load(IO.File.ReadAllBytes(manifest)))
                Dim addin As Microsoft.Office.Tools.AddIn = New AddInLoader().Load(asm, app)
                If addin IsNot Nothing Then result.Add(addin)
            Next
            Return result
        End Function
    End Module

    ''' <summary>Makes and starts an add-in's startup object, as the VSTO loader does.</summary>
    Friend Class AddInLoader
        Implements IRuntimeServiceProvider, IHostItemProvider
        Private app As Application

        Public Function Load(ByVal asm As Assembly, ByVal host As Application) As Microsoft.Office.Tools.AddIn
            app = host
            For Each t In asm.GetTypes()
                If t.GetCustomAttributes(GetType(StartupObjectAttribute), False).Length = 0 OrElse Not GetType(IStartup).IsAssignableFrom(t) Then Continue For
                Dim startup As IStartup = DirectCast(Activator.CreateInstance(t, New Object() {Me}), IStartup)
                startup.Initialize()
                startup.InitializeDataBindings()
                startup.FinishInitialization()
                Return TryCast(startup, Microsoft.Office.Tools.AddIn)
            Next
            Return Nothing
        End Function

        Public Function GetService(ByVal serviceType As Type) As Object Implements IRuntimeServiceProvider.GetService
            If serviceType Is GetType(IHostItemProvider) Then Return Me
            Return Nothing
        End Function

        Public Sub GetHostObject(ByVal primaryType As String, ByVal primaryCookie As String, ByRef hostObject As Object) Implements IHostItemProvider.GetHostObject
            If primaryType = "Microsoft.Office.Interop.Excel.Application" Then hostObject = app
        End Sub
    End Class
End Namespace
