'----------------------------------------------------------------------
'　　　　バージョン情報表示ウィンドー
'
Public Class FormDispVersion

    Private Sub btnClose_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles btnClose.Click
        ' The close button only closes this version window.
        Me.Close()
    End Sub
End Class
