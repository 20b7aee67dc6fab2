''' <summary>
''' Holds an encryption sheet name, its addresses, a target sheet name and a processed flag that
''' starts false.
''' </summary>
Public Class EncAddressInfo
    Public encSheetName As String
    Public addressColl As Collection
    Public targetSheetName As String
    Public isProcessed As Boolean = False

End Class
