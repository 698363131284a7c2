''' <summary>
''' Loads an encrypted file, then returns its decrypted rows by index.
''' </summary>
Public Interface ASDecrypt
    Function LoadFile(ByVal sPath As String) As Integer
    Function getRow(ByVal rowid As Integer) As String
End Interface
