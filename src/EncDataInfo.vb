''' <summary>
''' All four settings are plain strings, and every getter simply returns the last value set.
''' </summary>
Public Class EncDataInfo
    'Class to store information related to encryption and decryption

    'Variables to store information on concrete query values in settings
    Private decryptMode, selectMode, targetCell, keyDevice As String

    ''' <summary>
    ''' Returns Nothing until setDecryptMode is called, since no default value is assigned.
    ''' </summary>
    Public Function getDecryptMode() As String
        Return decryptMode
    End Function

    ''' <summary>
    ''' Stores the value as given, without any check, so Nothing or any text is accepted.
    ''' </summary>
    Public Sub setDecryptMode(ByVal pDecryptMode As String)
        decryptMode = pDecryptMode
    End Sub

    Public Function getSelectMode() As String
        Return selectMode
    End Function

    Public Sub setSelectMode(ByVal pSelectMode As String)
        selectMode = pSelectMode
    End Sub

    Public Function getTargetCell() As String
        Return targetCell
    End Function

    Public Sub setTargetCell(ByVal pTargetCell As String)
        targetCell = pTargetCell
    End Sub

    Public Function getKeyDevice() As String
        Return keyDevice
    End Function

    Public Sub setKeyDevice(ByVal pKeyDevice As String)
        keyDevice = pKeyDevice
    End Sub
End Class
