Namespace Activation
  ''' <summary>
  ''' Encrypts and decrypts with Triple DES using the key and IV passed to the constructor, either
  ''' on raw bytes or on text. Text is UTF-8 encoded, encrypted and returned as Base64; decryption
  ''' undoes those steps in reverse. Each call creates a new encryptor or decryptor and passes it to
  ''' Transform.
  ''' </summary>
  Friend Class TripleDesCipher
    Private _provider As New System.Security.Cryptography.TripleDESCryptoServiceProvider
    Private _encoding As New System.Text.UTF8Encoding
    Private _key As Byte()
    Private _iv As Byte()

    Public Sub New(ByVal key() As Byte, ByVal iv() As Byte)
      _key = key
      _iv = iv
    End Sub

    Public Function Encrypt(ByVal input() As Byte) As Byte()
      Return Transform(input, _provider.CreateEncryptor(_key, _iv))
    End Function

    Public Function Decrypt(ByVal input() As Byte) As Byte()
      Return Transform(input, _provider.CreateDecryptor(_key, _iv))
    End Function

    Public Function Encrypt(ByVal text As String) As String
      Dim buffer() As Byte = _encoding.GetBytes(text)
      Dim buffer2() As Byte = Transform(buffer, _provider.CreateEncryptor(_key, _iv))
      Return System.Convert.ToBase64String(buffer2)
    End Function

    Public Function Decrypt(ByVal text As String) As String
      Dim buffer() As Byte = System.Convert.FromBase64String(text)
      Dim buffer2() As Byte = Transform(buffer, _provider.CreateDecryptor(_key, _iv))
      Return _encoding.GetString(buffer2)
    End Function

    Private Function Transform(ByVal data() As Byte, ByVal cryptoTransform As System.Security.Cryptography.ICryptoTransform) As Byte()
      Dim memoryStream As New System.IO.MemoryStream
      Dim cs As New System.Security.Cryptography.CryptoStream(memoryStream, cryptoTransform, System.Security.Cryptography.CryptoStreamMode.Write)
      cs.Write(data, 0, data.Length)
      ' Writes the final padded block; without this the output would lack its last block.
      cs.FlushFinalBlock()

      memoryStream.Position = 0
      ' VB array bounds name the upper index, so a 16-byte stream gives buffer(15), which has 16
      ' elements.
      Dim buffer(CInt(memoryStream.Length - 1)) As Byte
      memoryStream.Read(buffer, 0, buffer.Length)

      memoryStream.Close()
      cs.Close()

      Return buffer
    End Function
  End Class
End Namespace
