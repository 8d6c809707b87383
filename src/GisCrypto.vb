Namespace Global.GisCrypto

  ''' <summary>
  ''' Rijndael (AES) in CBC mode, as the ini files store their passwords: Base64 text, a key of
  ''' keySize bits derived from the pass phrase and salt, the init vector's bytes as the IV.
  ''' </summary>
  Public Class RijndaelSimple

    Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String,
                                   ByVal hashAlgorithm As String, ByVal passwordIterations As Integer,
                                   ByVal initVector As String, ByVal keySize As Integer) As String

      Dim v_Key As Byte() = New Security.Cryptography.PasswordDeriveBytes(passPhrase, Text.Encoding.ASCII.GetBytes(saltValue),
                                                                          hashAlgorithm, passwordIterations).GetBytes(keySize \ 8)
      Dim v_Cipher As Byte() = Convert.FromBase64String(cipherText)

      Using v_Rijndael As New Security.Cryptography.RijndaelManaged With {.Mode = Security.Cryptography.CipherMode.CBC}
        Using v_Decryptor As Security.Cryptography.ICryptoTransform = v_Rijndael.CreateDecryptor(v_Key, Text.Encoding.ASCII.GetBytes(initVector))
          Return Text.Encoding.UTF8.GetString(v_Decryptor.TransformFinalBlock(v_Cipher, 0, v_Cipher.Length))
        End Using
      End Using
    End Function

  End Class

End Namespace
