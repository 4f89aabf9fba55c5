''' <summary>
''' Stand-in for the program's credential cipher, whose keys and encrypted credentials the source
''' hides (they are placeholders there). It holds no cipher: both calls return the text unchanged,
''' so the credit database's password stays empty, which the engine stand-in has no use for.
''' </summary>
Public Class CCryptWrapper

    Public Sub New(key As String)
    End Sub

    Public Function EncryptData(plaintext As String) As String
        Return plaintext
    End Function

    Public Function DecryptData(encryptedtext As String) As String
        Return encryptedtext
    End Function

End Class
