' Stand-in for the Office 2003 command bars of Excel: the built-in bars and controls the add-in
' looks for by Id, and the members it calls.

Namespace Global.Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Class CommandBars
        Inherits ExcelObject
        Private ReadOnly bars As New List(Of CommandBar)

        ''' <summary>Built-in controls of each bar: Id and caption.</summary>
        Private Shared ReadOnly builtIns As New Dictionary(Of String, String()) From {
            {"Worksheet Menu Bar", {"30002 挿入(&I)", "30003 書式(&O)", "30004 ツール(&T)", "30005 データ(&D)", "30006 ウィンドウ(&W)", "30007 ヘルプ(&H)", "30009 ユーティリティ"}},
            {"Reviewing", {"2188 保護", "837 シートの保護"}},
            {"Cell", {"21 切り取り", "19 貼り付け"}},
            {"Column", {"21 切り取り", "19 貼り付け"}},
            {"Row", {"21 切り取り", "19 貼り付け"}},
            {"XLM Cell", {"21 切り取り", "19 貼り付け"}},
            {"Button", {"21 切り取り", "19 貼り付け"}},
            {"Formula Bar", {"21 切り取り", "19 貼り付け", "855 形式を選択して貼り付け", "1611 値の貼り付け"}},
            {"Standard", {"23 新規作成", "3 上書き保存", "3738 印刷プレビューの拡大", "2521 印刷の品質", "108 印刷", "109 印刷プレビュー", "21 切り取り", "19 貼り付け"}}}

        Friend Sub New()
            For Each b In builtIns
                bars.Add(New CommandBar(b.Key, b.Value))
            Next
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                ' An unknown bar name gives Nothing here; Office raises an error.
                If TypeOf Index Is String Then Return bars.Find(Function(b) b.Name = CStr(Index))
                Return bars(CInt(Index) - 1)
            End Get
        End Property
        Public ReadOnly Property ActiveMenuBar() As CommandBar
            Get
                ' Always the worksheet menu bar here, whatever sheet or chart is active.
                Return Item("Worksheet Menu Bar")
            End Get
        End Property
    End Class

    Public Class CommandBar
        Inherits ExcelObject
        Private ReadOnly builtIn() As String
        Private ReadOnly controlsObj As CommandBarControls
        Friend Sub New(ByVal barName As String, ByVal controls() As String)
            Name = barName
            builtIn = controls
            controlsObj = New CommandBarControls()
            Reset()
        End Sub
        Public Property Name() As String
        Public ReadOnly Property Controls() As CommandBarControls
            Get
                Return controlsObj
            End Get
        End Property
        ''' <summary>Built-in controls back, all enabled; added controls gone.</summary>
        Public Sub Reset()
            ' Every built-in control is rebuilt as a popup with an empty submenu, even those that
            ' are buttons in Office, so a search by button Type never finds them and their Execute
            ' does nothing.
            controlsObj.List.Clear()
            For Each c In builtIn
                Dim parts() As String = c.Split(New Char() {" "c}, 2)
                Dim ctl As New CommandBarPopup(controlsObj, CInt(parts(0)))
                ctl.Caption = parts(1)
                controlsObj.List.Add(ctl)
            Next
        End Sub
        Public Function FindControl(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, _
                                    Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing, _
                                    Optional ByVal Recursive As Object = Nothing) As CommandBarControl
            ' Visible is ignored here, though Office can limit the search to visible controls.
            Return controlsObj.Find(Type, Id, Tag, Given(Recursive) AndAlso CBool(Recursive))
        End Function
    End Class

    Public Class CommandBarControls
        Inherits ExcelObject
        Implements IEnumerable
        Friend ReadOnly List As New List(Of CommandBarControl)
        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, _
                            Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, _
                            Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim ctl As CommandBarControl
            ' Parameter and Temporary are ignored, any Type but popup gives a button, and the Id
            ' of a built-in control yields a blank control instead of a copy of that command as in
            ' Office.
            If Given(Type) AndAlso CInt(Type) = MsoControlType.msoControlPopup Then
                ctl = New CommandBarPopup(Me, If(Given(Id), CInt(Id), 1))
            Else
                ctl = New CommandBarButton(Me, If(Given(Id), CInt(Id), 1))
            End If
            If Given(Before) Then List.Insert(CInt(Before) - 1, ctl) Else List.Add(ctl)
            Return ctl
        End Function
        Friend Function Find(ByVal type As Object, ByVal id As Object, ByVal tag As Object, ByVal recursive As Boolean) As CommandBarControl
            For Each c In List
                If (Not Given(type) OrElse c.Type = CInt(type)) AndAlso (Not Given(id) OrElse c.Id = CInt(id)) _
                    AndAlso (Not Given(tag) OrElse c.Tag = CStr(tag)) Then Return c
                If recursive AndAlso TypeOf c Is CommandBarPopup Then
                    Dim inner As CommandBarControl = DirectCast(c, CommandBarPopup).Controls.Find(type, id, tag, True)
                    If inner IsNot Nothing Then Return inner
                End If
            Next
            Return Nothing
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToArray().GetEnumerator()
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Inherits ExcelObject
        Private ReadOnly parentControls As CommandBarControls
        Friend Sub New(ByVal owner As CommandBarControls, ByVal controlId As Integer)
            parentControls = owner
            Id = controlId
        End Sub
        Public ReadOnly Property Id() As Integer
        Public Property Caption() As String = ""
        Public Property Tag() As String = ""
        Public Property Enabled() As Boolean = True
        Public Property BeginGroup() As Boolean
        Public MustOverride ReadOnly Property Type() As MsoControlType
        Public Sub Delete(Optional ByVal Temporary As Object = Nothing)
            parentControls.List.Remove(Me)
        End Sub
        Public Overridable Sub Execute()
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Private ReadOnly controlsObj As New CommandBarControls()
        Friend Sub New(ByVal owner As CommandBarControls, ByVal controlId As Integer)
            MyBase.New(owner, controlId)
        End Sub
        Public ReadOnly Property Controls() As CommandBarControls
            Get
                Return controlsObj
            End Get
        End Property
        Public Overrides ReadOnly Property Type() As MsoControlType
            Get
                Return MsoControlType.msoControlPopup
            End Get
        End Property
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        Friend Sub New(ByVal owner As CommandBarControls, ByVal controlId As Integer)
            MyBase.New(owner, controlId)
        End Sub
        Public Property FaceId() As Integer
        Public Overrides ReadOnly Property Type() As MsoControlType
            Get
                Return MsoControlType.msoControlButton
            End Get
        End Property
        ''' <summary>Raises Click, as a click on the button does.</summary>
        Public Overrides Sub Execute()
            Dim cancel As Boolean = False
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class
End Namespace
