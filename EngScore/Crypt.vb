''' <summary>
''' Decrypts the exam papers (.lib) through EncryptDecrypt.EnDecrypt, as KeyinWindow does; shared by
''' EngToScore and NumToScore.
''' </summary>
Public Class Crypt
    Public Function Decrypt(ByVal text As String) As String
        Return EncryptDecrypt.EnDecrypt.Decrypt(text)
    End Function
End Class
