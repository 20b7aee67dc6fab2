' Runs jpsgpmanager.bat from the registry-configured program directory, passing the quoted program
' and home directories, and blocks until it exits. The same checks as the profiler launcher come
' first: missing registry values or a missing directory show a message and return.
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Public Class PsGpManProc
    Public Sub execPsGroupManager()
        Try
            Dim command, param As String
            
        Dim home, prog, fnoparam As String

        home = getSeagull_home()
        prog = getSeagull_prog()

        If (Len(home) = 0 Or Len(prog) = 0) Then
            MsgBox("暗号化システムがインストールされていません。インストールを行ってください")
            Exit Sub
        End If
        Dim wrkstr As String
        wrkstr = Dir(prog, vbDirectory)
        If (Len(wrkstr) = 0) Then
            MsgBox("暗号化システムディレクトリが存在しません。")
            Exit Sub
        End If
        If (Right(prog, 1) <> "\") Then
            prog = prog + "\"
        End If
        fnoparam = prog
        ' Quoting each path keeps directories with spaces as single arguments.
        param = """" & prog & """ """ & home & """"
        command = """" & prog & "bin\jpsgpmanager.bat"" " + param

        Shell(command, vbMinimizedFocus, True)

        Catch ex As Exception
            MsgBox("パーソナルグループ管理処理でエラーが発生しました==>" & ex.Message)
        End Try
    End Sub
End Class
