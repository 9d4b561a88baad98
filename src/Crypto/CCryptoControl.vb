Imports System.IO
Imports System.Security.Cryptography

Namespace Crypto

  ''' <summary>
  ''' AES streams over a file for CXmlUtility. The key is used as given (16, 24 or 32 bytes); the
  ''' random IV is written in front of the cipher text and read back from there.
  ''' </summary>
  Public Class CCryptoControl

    ''' <summary>
    ''' 暗号化して書き込むストリームを返す。Close でファイルが完成する
    ''' </summary>
    ''' <param name="_FileName">保存先ファイル名(フルパス)</param>
    ''' <param name="rijnKey">AES暗号化用キー</param>
    Public Shared Function GetEncryptedStream(ByVal _FileName As String, ByVal rijnKey As Byte()) As Stream
      Dim oAes As Aes = Aes.Create()
      ' A key of a wrong length throws here, before the file is created.
      oAes.Key = rijnKey
      oAes.GenerateIV()
      Dim fs As New FileStream(_FileName, FileMode.Create, FileAccess.Write)
      fs.Write(oAes.IV, 0, oAes.IV.Length)
      Return New CryptoStream(fs, oAes.CreateEncryptor(), CryptoStreamMode.Write)
    End Function

    ''' <summary>
    ''' 複合化して読み込むストリームを返す
    ''' </summary>
    ''' <param name="_FileName">読み込み元ファイル名(フルパス)</param>
    ''' <param name="rijnKey">AES複合化用キー</param>
    Public Shared Function GetDecryptedStream(ByVal _FileName As String, ByVal rijnKey As Byte()) As CryptoStream
      Dim oAes As Aes = Aes.Create()
      oAes.Key = rijnKey
      Dim fs As New FileStream(_FileName, FileMode.Open, FileAccess.Read)
      Dim iv(oAes.IV.Length - 1) As Byte
      fs.Read(iv, 0, iv.Length)
      oAes.IV = iv
      Return New CryptoStream(fs, oAes.CreateDecryptor(), CryptoStreamMode.Read)
    End Function

  End Class
End Namespace
