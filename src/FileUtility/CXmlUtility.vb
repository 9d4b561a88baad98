' Saves objects as XML files and reads them back with XmlSerializer, either as plain files or
' through encrypted and decrypted streams that CCryptoControl builds from a byte key. Every save
' and load gets its serializer from GetSerializer, which keeps one instance per type and root
' namespace in the shared SerializerChache table. A failed save returns False and a failed load
' returns Nothing, so a caller cannot tell a missing file from a parse or decryption error. The
' string-key overloads only turn the key into ASCII bytes and pass it to the byte-key overloads.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports DRADEVIO.bt.psa.v2.Library.Crypto
Imports System.Security.Cryptography

Namespace FileUtility

  Public Class CXmlUtility

    ''' <summary>
    ''' Maps "TypeFullName:RootNamespace" to a built XmlSerializer. It is public and shared, so
    ''' every caller in the process sees and can change the same entries.
    ''' </summary>
    Public Shared SerializerChache As New Hashtable()

    ''' <summary>
    ''' XmlファイルへSerializeして書き込む
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <param name="_target">シリアライズするオブジェクト</param>
    Public Shared Function Save(ByVal _FileName As String, ByVal _target As Object) As Boolean
      ' A null or empty name fails before the target is touched. A null _target fails inside the
      ' Try instead: GetType throws there, and the Catch returns False.
      If _FileName Is Nothing OrElse _FileName.Equals("") Then
        Return False
      End If
      Dim sw As StreamWriter
      Dim mSerializer As XmlSerializer
      Try
        mSerializer = GetSerializer(_target.GetType)
        ' The path constructor of StreamWriter creates the file or overwrites an existing one, and
        ' writes UTF-8.
        sw = New StreamWriter(_FileName)
        mSerializer.Serialize(sw, _target)
        sw.Close()
        Return True
      Catch ex As System.Exception
        If sw IsNot Nothing Then
          sw.Close()
        End If
        Return False
      Finally
        sw = Nothing
      End Try
    End Function

    ''' <summary>
    ''' AESで暗号化したストリームにシリアライズして書き込む
    ''' </summary>
    ''' <param name="_FileName">保存先ファイル名(フルパス)</param>
    ''' <param name="_target">シリアライズ対象オブジェクト</param>
    ''' <param name="strKey">AES暗号化用キー(半角文字)</param>
    ''' <returns>Boolean</returns>
    Public Overloads Shared Function SaveWithAES(ByVal _FileName As String, ByVal _target As Object, ByVal strKey As String, Optional ByVal sRootNameSpace As String = "") As Boolean
      Dim rijnKey As Byte()
      ' Each character becomes one byte, and characters outside ASCII become '?'. Two keys that
      ' differ only in such characters therefore give the same bytes.
      rijnKey = System.Text.Encoding.ASCII.GetBytes(strKey)
      Return SaveWithAES(_FileName, _target, rijnKey, sRootNameSpace)
    End Function

    ''' <summary>
    ''' AESで暗号化したストリームにシリアライズして書き込む
    ''' </summary>
    ''' <param name="_FileName">保存先ファイル名(フルパス)</param>
    ''' <param name="_target">シリアライズ対象オブジェクト</param>
    ''' <param name="rijnKey">AES暗号化用キー</param>
    ''' <returns>Boolean</returns>
    Public Overloads Shared Function SaveWithAES(ByVal _FileName As String, ByVal _target As Object, ByVal rijnKey As Byte(), Optional ByVal sRootNameSpace As String = "") As Boolean
      If _FileName Is Nothing OrElse _FileName.Equals("") Then
        Return False
      End If
      Dim xmlTw As System.Xml.XmlTextWriter
      Try
        Dim mSerializer As XmlSerializer = GetSerializer(_target.GetType, sRootNameSpace)
        Dim mWriteStream As Stream = CCryptoControl.GetEncryptedStream(_FileName, rijnKey)
        xmlTw = New System.Xml.XmlTextWriter(mWriteStream, System.Text.Encoding.UTF8)
        mSerializer.Serialize(xmlTw, _target)
        ' Closing the XmlTextWriter also closes the encrypted stream it wraps, which completes the
        ' file; a failure here returns False.
        xmlTw.Close()
        Return True
      Catch ex As Exception
        Return False
      Finally
        Try
          If xmlTw IsNot Nothing Then
            xmlTw.Close()
          End If
        Catch ex As Exception
          '無視
        Finally
          xmlTw = Nothing
        End Try
        GC.Collect()
      End Try
    End Function

    Private Shared Function GetSerializer(ByVal _targetType As Type, Optional ByVal sRootNameSpace As String = "") As XmlSerializer
      ' For type Foo.Bar with no namespace the key is "Foo.Bar:", and with "urn:x" it is
      ' "Foo.Bar:urn:x", so the two get separate serializers.
      Dim keyobj As String = _targetType.FullName & ":" & sRootNameSpace
      ' On a hit the stored instance is returned. On a miss a new serializer is built and stored
      ' under the key, then returned through the function name.
      If SerializerChache.Contains(keyobj) Then
        Return SerializerChache(keyobj)
      Else
        ' An empty namespace uses the plain constructor, so the type's own mapping decides the
        ' root namespace. Otherwise the given value becomes the default namespace for the root and
        ' its elements.
        If sRootNameSpace.Equals("") Then
          GetSerializer = New XmlSerializer(_targetType)
          SerializerChache(keyobj) = GetSerializer
        Else
          GetSerializer = New XmlSerializer(_targetType, sRootNameSpace)
          SerializerChache(keyobj) = GetSerializer
        End If
      End If

    End Function

    ''' <summary>
    ''' Xmlファイルからデシリアライズして読み込む
    ''' </summary>
    ''' <returns>object</returns>
    ''' <param name="_target">デシリアライズ対象オブジェクト</param>
    Public Overloads Shared Function LoadFromFile(ByVal _FileName As String, ByVal _target As Object) As Object
      If _FileName Is Nothing OrElse _FileName.Equals("") Then
        Return Nothing
      End If
      ' A missing file returns Nothing without an exception, which is the same value as a failed
      ' parse.
      Dim fi As New System.IO.FileInfo(_FileName)
      If Not fi.Exists Then
        Return Nothing
      End If

      Dim mSerializer As XmlSerializer
      Dim sr As FileStream
      Try
        ' _target only supplies the type. The caller's instance is not filled, and the method
        ' returns the newly deserialized object instead.
        mSerializer = GetSerializer(_target.GetType)
        sr = New FileStream(_FileName, FileMode.Open, FileAccess.Read)
        _target = mSerializer.Deserialize(sr)
        sr.Close()
        Return _target
      Catch ex As System.Exception
        Return Nothing

      Finally
        Try
          If sr IsNot Nothing Then
            sr.Close()
          End If
        Catch ex As System.Exception
          '無視
        Finally
          sr = Nothing
        End Try
      End Try
    End Function

    ''' <summary>
    ''' AESで複合化したストリームからXMLを読み込みシリアライズする
    ''' </summary>
    ''' <param name="_FileName">読み込み元ファイル名(フルパス)</param>
    ''' <param name="_targetType">シリアライズ対象型</param>
    ''' <param name="strKey">AES複合化用キー(半角文字)</param>
    Public Overloads Shared Function LoadFromFileWithAES(ByVal _FileName As String, ByVal _targetType As System.Type, ByVal strKey As String, Optional ByVal sRootNameSpace As String = "") As Object
      Dim rijnKey As Byte()
      ' The key is converted the same way as in the string overload of SaveWithAES, so a file
      ' saved with a given key string decodes with the same string here.
      rijnKey = System.Text.Encoding.ASCII.GetBytes(strKey)
      Return LoadFromFileWithAES(_FileName, _targetType, rijnKey, sRootNameSpace)
    End Function

    ''' <summary>
    ''' AESで複合化したストリームからXMLを読み込みシリアライズする
    ''' </summary>
    ''' <param name="_FileName">ファイル名(フルパス)</param>
    ''' <param name="_targetType">デシリアライズ対象型</param>
    ''' <param name="rijnKey">AES複合化用キー</param>
    Public Overloads Shared Function LoadFromFileWithAES(ByVal _FileName As String, ByVal _targetType As System.Type, ByVal rijnKey As Byte(), Optional ByVal sRootNameSpace As String = "") As Object
      Dim xmlTr As XmlTextReader
      Dim objResult As Object

      If _FileName Is Nothing OrElse _FileName.Equals("") Then
        Return Nothing
      End If
      Dim fi As New System.IO.FileInfo(_FileName)
      If Not fi.Exists Then
        Return Nothing
      End If

      Dim oSerializer As XmlSerializer
      Dim oDec As CryptoStream

      Try
        oSerializer = GetSerializer(_targetType, sRootNameSpace)
        oDec = CCryptoControl.GetDecryptedStream(_FileName, rijnKey)
        xmlTr = New XmlTextReader(oDec)
        ' With no resolver, the reader fetches no external DTDs or entities that the decrypted XML
        ' refers to.
        xmlTr.XmlResolver = Nothing
        ' If the root element does not match the serializer, objResult stays Nothing and Nothing is
        ' returned. Any exception while decrypting or parsing also yields Nothing.
        If oSerializer.CanDeserialize(xmlTr) = True Then
          objResult = oSerializer.Deserialize(xmlTr)
        End If
      Catch ex As Exception
        objResult = Nothing
      Finally
        Try
          If oDec IsNot Nothing Then
            ' CryptoStream.Clear releases the stream's resources. After a failed decryption it
            ' throws again, and that is ignored like the Close below.
            oDec.Clear()
          End If
          If xmlTr IsNot Nothing Then
            xmlTr.Close()
          End If
        Catch ex As Exception
          '無視
        Finally

          xmlTr = Nothing
        End Try
        ' Setting the ByVal parameter to Nothing drops only this method's reference. The caller's
        ' array still holds the key bytes.
        rijnKey = Nothing
        GC.Collect()
      End Try
      Return objResult
    End Function
  End Class
End Namespace
