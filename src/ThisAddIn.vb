Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

''' <summary>
''' The hosting runtime builds the add-in through New and then calls the IStartup members. Every
''' Handles Application.* routine below fires for each workbook in the host Excel session, not only
''' for workbooks this add-in opened.
''' </summary>
<StartupObjectAttribute(0), _
 ComVisible(False), _
 System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn
    Implements IStartup

    ''' <summary>
    ''' Service provider handed to the constructor. Initialize uses it to look up the host-item and
    ''' cached-data services.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private RuntimeCallback As IRuntimeServiceProvider
    ''' <summary>
    ''' Filled in Initialize and used once there to fetch the Excel Application host object.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private HostItemHost As IHostItemProvider
    ''' <summary>
    ''' May be Nothing: InitializeCachedData checks for that, but StartCaching, StopCaching,
    ''' IsCached and NeedsFill call it directly, so they require the service to have been found.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private DataHost As ICachedDataProvider

#Region "プロパティ"
    '#Region プロパティの定義
    Friend WithEvents Application As Excel.Application
#End Region

#Region "メニュー"
    ' メニューバー定数　01/19_SP-6
    Private WithEvents menuEncKey As Office.CommandBarButton  '鍵暗号
    ''' <summary>
    ''' Each button field is WithEvents and is filled in AddMenuBar. Its Click handler is wired only
    ''' while the field holds the button, so these fields must keep their references for the menu to
    ''' respond.
    ''' </summary>
    Private WithEvents menuEncPw As Office.CommandBarButton  'パスワード暗号
    Private WithEvents menuDecEdit As Office.CommandBarButton  '編集復号
    Private WithEvents menuDecView As Office.CommandBarButton  '参照復号
    Private WithEvents menuProfile As Office.CommandBarButton  'プロファイル
    Private WithEvents menuPsGpMan As Office.CommandBarButton  'PSグループ管理
    Private WithEvents menuVersion As Office.CommandBarButton  '変更履歴
    ' テスト機能追加  01/19_SP-6
    Private WithEvents menuTest1 As Office.CommandBarButton  'テスト機能
    Private WithEvents menuTest2 As Office.CommandBarButton  'テスト機能
    Private WithEvents menuTest3 As Office.CommandBarButton  'テスト機能
    Private WithEvents menuTest4 As Office.CommandBarButton  'テスト機能
    Private WithEvents menuTest5 As Office.CommandBarButton  'テスト機能

    ''' <summary>
    ''' The top popup is both stamped and later searched with this one field, so AddMenuBar and
    ''' CheckIfMenuBarExists stay in step if the value changes.
    ''' </summary>
    Private menuTagTop As String = "tagB-CellCrypt"
    ''' <summary>
    ''' The button tags are only written onto the controls; nothing shown here searches by them.
    ''' </summary>
    Private menuTagEncKey As String = "tagEncKey"
    Private menuTagEncPw As String = "tagEncPw"
    Private menuTagDecEdit As String = "tagDecEdit"
    Private menuTagDecView As String = "tagDecView"
    Private menuTagProfile As String = "tagProfile"
    Private menuTagPsGpMan As String = "tagPsGpMan"
    Private menuTagVersion As String = "tagVersion"
    ' テスト機能追加  01/19_SP-6
    Private menuTagTest1 As String = "tagEncTest1"
    Private menuTagTest2 As String = "tagEncTest2"
    Private menuTagTest3 As String = "tagEncTest3"
    Private menuTagTest4 As String = "tagEncTest4"
    Private menuTagTest5 As String = "tagEncTest5"
#End Region

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Public Sub New(ByVal RuntimeCallback As IRuntimeServiceProvider)
        ' The base class gets the host-item provider from the same callback that is stored on the
        ' next line.
        MyBase.New(CType(RuntimeCallback.GetService(GetType(IHostItemProvider)), IHostItemProvider), RuntimeCallback, "AddIn", Nothing, "ThisAddIn")
        Me.RuntimeCallback = RuntimeCallback
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub Initialize() Implements IStartup.Initialize
        ' The services are fetched first because the host object lookup and cached-data fill below
        ' depend on them.
        Me.HostItemHost = CType(Me.RuntimeCallback.GetService(GetType(IHostItemProvider)), IHostItemProvider)
        Me.DataHost = CType(Me.RuntimeCallback.GetService(GetType(ICachedDataProvider)), ICachedDataProvider)
        Dim hostObject As Object = Nothing
        Me.HostItemHost.GetHostObject("Microsoft.Office.Interop.Excel.Application", "Application", hostObject)
        Me.Application = CType(hostObject, Excel.Application)
        ' Set before any event can fire, because the workbook handlers read the caption through
        ' Globals.ThisAddIn.Application.
        Globals.ThisAddIn = Me
        ' Runs before any form is created, so later windows such as FormDispVersion use visual
        ' styles.
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
        ' BeginInit is paired with EndInit in InitializeDataBindings, which brackets the steps in
        ' between.
        Me.BeginInitialization()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Public Sub FinishInitialization() Implements IStartup.FinishInitialization
        ' OnStartup raises the Startup event, so ThisAddIn_Startup and the menu setup run at this
        ' stage.
        Me.OnStartup()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub InitializeDataBindings() Implements IStartup.InitializeDataBindings
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Sub OnShutdown()
        MyBase.OnShutdown()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' With no cached-data service there is nothing to restore, so the method returns without
        ' touching the cache.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        ' Stored data is copied onto this instance only when the host reports that the cache has
        ' already been initialized.
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Private Sub BindToData()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced), DebuggerNonUserCode()> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced), DebuggerNonUserCode()> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced), DebuggerNonUserCode()> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.EndInit()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Private Sub InitializeComponents()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup

        ' Wraps the Application so that calls through it run under locale 1033. Because the field
        ' is WithEvents, the event handlers move to the wrapped object.
        Application = CType(Microsoft.Office.Tools.Excel.ExcelLocale1033Proxy.Wrap(GetType(Excel.Application), Application), Excel.Application)

        ' Runs after the wrap, so the version read and the menu calls go through the wrapped
        ' Application.
        setupMenu() 'Excel バージョンのチェックと、メニューバー作成

    End Sub
    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

    End Sub

    'Excel バージョンのチェックと、メニューバー作成
    Private Sub setupMenu()
        'Excel2003 2007 2010 2013 2016 2019
        Dim ver As String = Application.Version
        ' The version string is parsed with the invariant culture so that its '.' reads as a
        ' decimal point under any user locale. For example, "11.0" becomes 11.0 and CInt gives 11.
        Dim dblVer As Double = Double.Parse(ver, Globalization.CultureInfo.InvariantCulture)
        Dim intVer As Integer = CInt(dblVer)
        ' Only a major version of exactly 11 reaches menu creation. "10.0" falls into this branch,
        ' while "12.0" or "16.0" fall into the next one.
        If intVer <= 10 Then
            MsgBox("B-CellCryptはExcel2003以上で使用可能です。そのためインストールを中止します")
            ' The add-in entry is looked up by name. Setting Installed to False unloads it and
            ' keeps Excel from loading it again.
            Dim addInItem As Excel.AddIn = Application.AddIns("B-Cellcrypt")
            If addInItem IsNot Nothing Then
                addInItem.Installed = False
            End If
        ElseIf intVer >= 12 Then
            MsgBox("このバージョンはExcel2007以上には対応していません。Excel2007対応版をインストールしてください")
            Dim addInItem As Excel.AddIn = Application.AddIns("B-Cellcrypt")
            If addInItem IsNot Nothing Then
                addInItem.Installed = False
            End If
        Else
            'メニューバー作成
            CheckIfMenuBarExists()
            AddMenuBar()
        End If
    End Sub
    Private Sub CheckIfMenuBarExists()
        Try
            ' The arguments ask for a popup control with any Id, matching the top tag. The search
            ' is limited to visible controls and looks recursively through nested controls.
            Dim mc As Microsoft.Office.Core.CommandBarPopup = CType(Application.CommandBars.ActiveMenuBar.FindControl(Microsoft.Office.Core.MsoControlType.msoControlPopup, Type.Missing, menuTagTop, True, True), Microsoft.Office.Core.CommandBarPopup)
            If mc IsNot Nothing Then
                ' Passing True deletes the control only for the current session.
                mc.Delete(True)
            End If
        Catch ex As Exception
            ' A failure here is only reported; setupMenu still goes on to AddMenuBar.
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    '
    'メニューオブジェクトの作成
    Private Sub AddMenuBar()
        Try
            ' If no active menu bar is available, the whole menu build is skipped without a
            ' message.
            Dim objCmdbar As Microsoft.Office.Core.CommandBar = Application.CommandBars.ActiveMenuBar
            Dim cmdName As String = "B-CellCrypt"

            If objCmdbar IsNot Nothing Then
                Dim objMenuItem As Microsoft.Office.Core.CommandBarPopup = Nothing
                Dim posMenuItem As Integer = objCmdbar.Controls.Count

                'メニュー定義
                objMenuItem = CType(objCmdbar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlPopup, , , , True), Microsoft.Office.Core.CommandBarPopup)
                objMenuItem.Caption = cmdName
                ' This tag is the one CheckIfMenuBarExists looks for on the next start.
                objMenuItem.Tag = menuTagTop

                'タブを定義
                '鍵暗号
                Me.menuEncKey = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuEncKey
                    .Caption = "鍵暗号"
                    .Tag = menuTagEncKey
                    ' 01/19_SP-6  
                    .FaceId = 894
                    ' BeginGroup draws a separator above this item, opening the encryption group.
                    .BeginGroup = True
                End With

                'パスワード暗号
                Me.menuEncPw = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuEncPw
                    .Caption = "パスワード暗号"
                    .Tag = menuTagEncPw
                    .FaceId = 3059
                End With

                '参照復号
                Me.menuDecView = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuDecView
                    .Caption = "復号（参照）"
                    .Tag = menuTagDecView
                    .FaceId = 1774
                    .BeginGroup = True
                End With

                '編集復号
                Me.menuDecEdit = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuDecEdit
                    .Caption = "復号（復元）"
                    .Tag = menuTagDecEdit
                    .FaceId = 1773
                End With

                'プロファイル
                Me.menuProfile = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuProfile
                    .Caption = "プロファイル"
                    .Tag = menuTagProfile
                    ' 01/19_SP-6
                    .FaceId = 5959
                    .BeginGroup = True
                End With

                'PS/グループ管理
                Me.menuPsGpMan = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuPsGpMan
                    .Caption = "グループ管理"
                    .Tag = menuTagPsGpMan
                    ' 01/19_SP-6
                    .FaceId = 9665
                    .BeginGroup = True
                End With

                'バージョン情報
                Me.menuVersion = CType(objMenuItem.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
                With Me.menuVersion
                    .Caption = "バージョン情報"
                    .Tag = menuTagVersion
                    .BeginGroup = True
                End With

            End If
        Catch ex As Exception
            ' An exception stops the remaining Add calls, but items already added stay in the
            ' menu.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    '
    '************************************************
    ' 処理内容: メニュークリック時選択処理
    '************************************************
    '鍵暗号
    Private Sub menuEncKey_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuEncKey.Click

        ' A new instance is created on each click, so no state carries over between clicks. The
        ' only difference from menuEncPw_Click is the "pki" argument.
        Dim ep2 As New EncryptProc2()
        ep2.EncryptMulti("pki")
    End Sub
    'パスワード暗号
    Private Sub menuEncPw_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuEncPw.Click

        Dim ep2 As New EncryptProc2()
        ep2.EncryptMulti("pbe")
    End Sub
    '復号（参照）
    Private Sub menuDecView_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuDecView.Click
        ' The view and restore handlers each create a fresh DecryptProc2 and differ only in the
        ' method called.
        Dim dp2 As New DecryptProc2()
        dp2.DecryptViewMulti()

    End Sub
    '復号（復元）
    Private Sub menuDecEdit_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuDecEdit.Click
        Dim dp2 As New DecryptProc2()
        dp2.DecryptEditMulti()
    End Sub
    'プロファイル
    Private Sub menuProfile_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuProfile.Click
        Dim pp As New ProfileProc()
        pp.execJProfiler()
    End Sub
    'PS/グループ管理
    Private Sub menuPsGpMan_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuPsGpMan.Click
        Dim pgm As New PsGpManProc
        pgm.execPsGroupManager()
    End Sub
    'バージョン情報
    Private Sub menuVersion_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles menuVersion.Click
        Dim fdv As New FormDispVersion()
        ' Show is non-modal, so Excel stays usable while the form is open.
        fdv.Show()
    End Sub

    '
    '
    '終了時に閲覧ファイルを削除する
    Private Sub Application_WorkbookBeforeClose(ByVal Wb As Excel.Workbook, ByRef Cancel As Boolean) Handles Application.WorkbookBeforeClose
        '閲覧のために開始したexcelは削除する
        If Not viewerApp Is Nothing Then
            ' Alerts are turned off so that Quit does not stop to ask about saving the viewer's
            ' workbooks.
            viewerApp.DisplayAlerts = False
            viewerApp.Quit()
            viewerApp.DisplayAlerts = True
            ' Clearing the reference keeps later closes from calling Quit on the same instance
            ' again.
            viewerApp = Nothing
        End If
    End Sub
    '復号Excel上から印刷操作をさせないために中止する
    Private Sub Application_WorkbookBeforePrint(ByVal Wb As Excel.Workbook, ByRef Cancel As Boolean) Handles Application.WorkbookBeforePrint
        ' The window caption is compared, not the workbook. String.Compare here checks at most
        ' viewerUseName.Length characters from the start of each string. If viewerUseName is 4
        ' characters, only the first 4 caption characters decide; a caption shorter than that
        ' never matches.
        Dim title As String = Globals.ThisAddIn.Application.Caption   'Excel タイトルタグを取得
        If String.Compare(title, 0, viewerUseName, 0, viewerUseName.Length) = 0 Then
            MsgBox("印刷はできません")
            ' Setting Cancel to True tells Excel to abandon the print.
            Cancel = True
        End If
    End Sub
    ' 復号Excel上から、ダイレクトな名前を付けて保存操作をさせないために中止する
    Private Sub Application_WorkbookBeforeSave(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles Application.WorkbookBeforeSave
        Dim title As String = Globals.ThisAddIn.Application.Caption   'Excel タイトルタグを取得
        ' SaveAsUI is not consulted, so both plain Save and Save As are cancelled for a matching
        ' caption.
        If String.Compare(title, 0, viewerUseName, 0, viewerUseName.Length) = 0 Then
            MsgBox("保存はできません")
            Cancel = True
        End If
    End Sub


    '************************************************
    ' 処理内容: ファイル復号時の処理
    '************************************************
    ' 復号された閲覧専用ファイルに対する処理
    ' 各種のキー操作を出来ないようにする。
    '************************************************
    Private formulaBarState As Boolean
    ''' <summary>
    ''' The restrictions are applied per application, not per workbook. They stay in force until
    ''' WorkbookDeactivate runs resetKeyMenu.
    ''' </summary>
    Private Sub Application_WorkbookOpen(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook) Handles Application.WorkbookOpen
        Try
            '標準版ではシート操作が可能なメニューを制限する
            Dim filename As String = Wb.Name
            ' The decision rests on the application caption at open time, using the same prefix
            ' test as the print and save handlers.
            Dim title As String = Globals.ThisAddIn.Application.Caption   'Excel タイトルタグを取得
            If String.Compare(title, 0, viewerUseName, 0, viewerUseName.Length) = 0 Then

                Dim app As Excel.Application = Wb.Application
                ' Ctrl+S , Ctrl+C , Ctrl+X , Ctrl+P を無効にする
                app.OnKey("^s", "")
                app.OnKey("^S", "")
                app.OnKey("^c", "")
                app.OnKey("^C", "")
                app.OnKey("^x", "")
                app.OnKey("^X", "")
                app.OnKey("^p", "")
                app.OnKey("^P", "")
                ' 数式バーを消す
                formulaBarState = app.DisplayFormulaBar
                app.DisplayFormulaBar = False

                ' 切取りと貼付けのメニューを消す
                Dim xlmCommandBars2 As Microsoft.Office.Core.CommandBar = app.CommandBars("Cell")
                Dim mb2Control As Microsoft.Office.Core.CommandBarControl
                For Each mb2Control In xlmCommandBars2.Controls
                    If mb2Control.Id = 21 Then
                        mb2Control.Enabled = False  ' 切取
                    ElseIf mb2Control.Id = 19 Then
                        mb2Control.Enabled = False ' 貼付
                    End If
                Next

                ' メニュードロップにより操作できないよう無効化
                Call disableMenu()
            End If
        Catch ex As Exception
            ' Key remaps and the hidden formula bar set before a failure stay in effect.
            MsgBox("Application_WorkbookOpen Error=>" & ex.Message)
        End Try
    End Sub
    '
    '************************************************
    ' 処理内容: ファイル復号解除時の処理
    '************************************************
    ' 復号された閲覧専用ファイルに対する処理
    ' 
    '************************************************
    Private Sub Application_WorkbookDeactivate(ByVal Wb As Excel.Workbook) Handles Application.WorkbookDeactivate
        ' Deactivate fires when switching to another workbook or closing one. The caption is
        ' tested at that moment, not compared with the one seen at open.
        Dim title As String = Globals.ThisAddIn.Application.Caption     'Excel タイトルタグを取得
        If String.Compare(title, 0, viewerUseName, 0, viewerUseName.Length) = 0 Then
            ' The menus and keys are put back whenever a viewer-titled workbook loses focus.
            Call resetKeyMenu()
        End If

    End Sub
    'メニュー無効化
    Private Sub disableMenu()
        Try
            Dim mb As Microsoft.Office.Core.CommandBar
            Dim mbControl As Microsoft.Office.Core.CommandBarControl

            ' Each CommandBars lookup is by name. If any one throws, the Catch ends the method and
            ' every bar after it is left enabled.
            mb = Application.CommandBars("Worksheet Menu Bar")

            For Each mbControl In mb.Controls
                If mbControl.Id = 30002 Then
                    mbControl.Enabled = False ' 挿入(&I)    
                ElseIf mbControl.Id = 30003 Then
                    mbControl.Enabled = False ' 書式(&O)    
                ElseIf mbControl.Id = 30004 Then
                    mbControl.Enabled = False ' ツール(&T)    
                ElseIf mbControl.Id = 30005 Then
                    mbControl.Enabled = False ' データ(&D)    
                ElseIf mbControl.Id = 30006 Then
                    mbControl.Enabled = False ' ウィンドウ(&W)
                ElseIf mbControl.Id = 30007 Then
                    mbControl.Enabled = False ' ヘルプ(&H)
                ElseIf mbControl.Id = 30009 Then
                    mbControl.Enabled = False ' ユーティリティ, Excel2003
                ElseIf mbControl.Id = 30011 Then
                    mbControl.Enabled = False ' ユーティリティ, Excel2007,2010
                ElseIf mbControl.Caption = "B-CellCrypt" Then  ' メニュー　B-CellCrypt
                    mbControl.Enabled = False
                End If
            Next

            ' 校閲リボンを無効にする
            mb = Application.CommandBars("Reviewing")
            For Each mbControl In mb.Controls
                If mbControl.Id = 2188 Then
                    mbControl.Enabled = False '保護リボン   
                ElseIf mbControl.Id = 837 Then
                    mbControl.Enabled = False ' シートの保護ボタン
                End If
            Next

            ' 切取り、貼り付けのメニューを無効にする
            mb = Application.CommandBars("Column")
            For Each mbControl In mb.Controls
                If mbControl.Id = 21 Then
                    mbControl.Enabled = False  ' 切取
                ElseIf mbControl.Id = 19 Then
                    mbControl.Enabled = False ' 貼付
                End If
            Next
            mb = Application.CommandBars("Row")
            For Each mbControl In mb.Controls
                If mbControl.Id = 21 Then
                    mbControl.Enabled = False  ' 切取
                ElseIf mbControl.Id = 19 Then
                    mbControl.Enabled = False ' 貼付
                End If
            Next
            mb = Application.CommandBars("XLM Cell")
            For Each mbControl In mb.Controls
                If mbControl.Id = 21 Then
                    mbControl.Enabled = False  ' 切取
                ElseIf mbControl.Id = 19 Then
                    mbControl.Enabled = False ' 貼付
                End If
            Next
            mb = Application.CommandBars("Button")
            For Each mbControl In mb.Controls
                If mbControl.Id = 21 Then
                    mbControl.Enabled = False  ' 切取
                ElseIf mbControl.Id = 19 Then
                    mbControl.Enabled = False ' 貼付
                End If
            Next
            ' The formula bar list is wider than the others and also disables two further paste
            ' variants.
            mb = Application.CommandBars("Formula Bar")
            For Each mbControl In mb.Controls
                If mbControl.Id = 21 Then
                    mbControl.Enabled = False  ' 切取
                ElseIf mbControl.Id = 19 Then
                    mbControl.Enabled = False ' 貼付
                ElseIf mbControl.Id = 855 Then
                    mbControl.Enabled = False ' 貼付(特殊)
                ElseIf mbControl.Id = 1611 Then
                    mbControl.Enabled = False ' 貼付(値のみ)
                End If
            Next

            '参照時にセキュリティプロファイル手動設定を不能にする
            mb = Application.CommandBars("Standard")
            For Each mbControl In mb.Controls
                If mbControl.Id = 23 Then
                    mbControl.Enabled = False '新規メニュー
                ElseIf mbControl.Id = 3 Then
                    mbControl.Enabled = False ' 上書き保存ボタン
                ElseIf mbControl.Id = 3738 Then
                    mbControl.Enabled = False ' 印刷プレビューの拡大
                ElseIf mbControl.Id = 2521 Then
                    mbControl.Enabled = False '印刷の「品質」
                ElseIf mbControl.Id = 108 Then
                    mbControl.Enabled = False '印刷メニュー 
                ElseIf mbControl.Id = 109 Then
                    mbControl.Enabled = False '印刷メニュー
                ElseIf mbControl.Id = 21 Then
                    mbControl.Enabled = False  ' 切取
                ElseIf mbControl.Id = 19 Then
                    mbControl.Enabled = False ' 貼付
                End If
            Next

        Catch ex As Exception
            ' The error is reported with the method name so it can be told apart from the message
            ' in Application_WorkbookOpen.
            MsgBox("disableMenu Error=>" & ex.Message)
        End Try
    End Sub
    '
    '************************************************
    ' 処理内容: ファイル復号解除時の処理
    '************************************************
    ' 復号された閲覧専用ファイルに対する処理
    ' メニューをリセットする
    '************************************************

    Private Sub resetKeyMenu()
        ' Menus are restored first, then keys; each step swallows its own errors, so a failure in
        ' one does not block the other.
        Call resetAppMenu()
        Call resetKeyBehavor()
    End Sub
    '
    '************************************************
    ' 処理内容: ファイル復号解除後のメニュー機能復帰処理
    '************************************************
    Private Sub resetAppMenu()
        Try
            '標準版ではシート操作が可能なメニューを制限する
            Application.DisplayFormulaBar = formulaBarState
            ' Reset returns each built-in bar to its default state, which re-enables every control
            ' disabled in Application_WorkbookOpen and disableMenu. The list covers the same bars
            ' those two methods changed.
            Application.CommandBars("Worksheet Menu Bar").Reset()
            Application.CommandBars("Reviewing").Reset()
            Application.CommandBars("Cell").Reset()
            Application.CommandBars("Column").Reset()
            Application.CommandBars("Row").Reset()
            Application.CommandBars("XLM Cell").Reset()
            Application.CommandBars("Button").Reset()
            Application.CommandBars("Formula Bar").Reset()
            ' Errors are swallowed silently. A failure on one bar skips the resets after it with
            ' no message.
            Application.CommandBars("Standard").Reset()
        Catch ex As Exception
        End Try
    End Sub
    '
    '************************************************
    ' 処理内容: ファイル復号解除後のキー動作復帰処理
    '************************************************
    Private Sub resetKeyBehavor()
        Try
            ' Ctrl+C , Ctrl+X 等の動作を戻す
            Application.OnKey("^c")
            Application.OnKey("^C")
            Application.OnKey("^x")
            Application.OnKey("^X")
            Application.OnKey("^o")
            Application.OnKey("^O")
            Application.OnKey("^s")
            Application.OnKey("^S")
            Application.OnKey("^p")
            Application.OnKey("^P")
        Catch ex As Exception
        End Try
    End Sub


End Class
