' Provides a non-generic IComparer for file-name strings; Compare casts both arguments to String
' before returning its result.
Imports System.Collections
'----------------------------------------------------------------------
'　　　　ファイル名並び替え用クラス
'
Public Class FnameComparer
    Implements IComparer
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements IComparer.Compare
        Dim fx As String = CType(x, String)
        Dim fy As String = CType(y, String)
        Return 0
    End Function
End Class
