<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CXmlUtilityTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit creates a fresh instance for each test, so every test gets its own GUID-named temp file,
  ''' and Dispose deletes it afterwards.
  ''' </summary>
  Private ReadOnly fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")

  Public Sub Dispose() Implements IDisposable.Dispose
    File.Delete(fileName)
  End Sub

  ''' <summary>
  ''' The second definition is hidden so that a False Display value, along with the right alignment
  ''' and Integer compare mode, must survive the round trip.
  ''' </summary>
  Private Shared Function MakeDefines() As CListViewColumnDefineCollection
    Dim defines As New CListViewColumnDefineCollection
    defines.Add(New CListViewColumnDefine("Name", "Name title", 120))
    defines.Add(New CListViewColumnDefine("Count", "Count title", 80, HorizontalAlignment.Right, CListViewControl.EComparerMode.Integer))
    defines(1).Display = False
    Return defines
  End Function

  ''' <summary>
  ''' Only the second entry is checked in detail, because it is the one carrying non-default
  ''' alignment, compare mode and Display.
  ''' </summary>
  Private Shared Sub AssertLoaded(ByVal loaded As CListViewColumnDefineCollection)
    Assert.Equal(2, loaded.Count)
    Assert.Equal("Count", loaded(1).ColumnName)
    Assert.Equal(80, loaded(1).Width)
    Assert.Equal(HorizontalAlignment.Right, loaded(1).TextAlign)
    Assert.False(loaded(1).Display)
    ' Title is not saved; the compare mode is.
    Assert.Null(loaded(1).Title)
    Assert.Equal(CListViewControl.EComparerMode.Integer, loaded(1).CompareMode)
  End Sub

  <Fact>
  Public Sub SaveAndLoadFromFile_RoundTrip()
    Assert.True(CXmlUtility.Save(fileName, MakeDefines()))
    ' Plain Save writes readable XML, in contrast with the AES save, whose file text must not
    ' contain the element name.
    Assert.Contains("<ColumnName>Count</ColumnName>", File.ReadAllText(fileName))
    ' Loading asks only to read, so a file that another reader holds open loads too.
    Using reader As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
      AssertLoaded(CXmlUtility.LoadFromFile(fileName, New CListViewColumnDefineCollection))
    End Using
  End Sub

  <Fact>
  Public Sub SaveAndLoadFromFile_FailuresGiveFalseOrNothing()
    ' Bad arguments are reported as False rather than thrown.
    Assert.False(CXmlUtility.Save(Nothing, MakeDefines()))
    Assert.False(CXmlUtility.Save("", MakeDefines()))
    Assert.False(CXmlUtility.Save(fileName, Nothing))
    ' An empty name or a missing file makes the load return Nothing.
    Assert.Null(CXmlUtility.LoadFromFile("", New CListViewColumnDefineCollection))
    Assert.Null(CXmlUtility.LoadFromFile(fileName & ".missing", New CListViewColumnDefineCollection))
  End Sub

  <Fact>
  Public Sub SaveWithAES_RoundTripWithStringAndByteKeys()
    ' The fourth argument is a namespace that must match on load; a different one makes the load
    ' return Nothing.
    Assert.True(CXmlUtility.SaveWithAES(fileName, MakeDefines(), "0123456789abcdef", "urn:test"))
    Assert.DoesNotContain("ColumnName", File.ReadAllText(fileName))
    ' The ASCII bytes of the string key work as the same key, so the Byte() overload can read a
    ' file saved with the String overload.
    Dim byteKey As Byte() = System.Text.Encoding.ASCII.GetBytes("0123456789abcdef")
    AssertLoaded(CXmlUtility.LoadFromFileWithAES(fileName, GetType(CListViewColumnDefineCollection), byteKey, "urn:test"))
  End Sub

  <Fact>
  Public Sub LoadFromFileWithAES_FailuresGiveNothing()
    ' A 32-character key, so a second key length is exercised next to the 16-character key used
    ' elsewhere.
    Dim key As String = "0123456789abcdef0123456789abcdef"
    Dim type As Type = GetType(CListViewColumnDefineCollection)
    Assert.True(CXmlUtility.SaveWithAES(fileName, MakeDefines(), key))
    Assert.Null(CXmlUtility.LoadFromFileWithAES(fileName, type, "fedcba9876543210fedcba9876543210"))
    Assert.Null(CXmlUtility.LoadFromFileWithAES(fileName, type, key, "urn:other"))
    Assert.Null(CXmlUtility.LoadFromFileWithAES(fileName & ".missing", type, key))
    ' The earlier failed loads leave the file intact, and it still reads with the right key.
    Assert.NotNull(CXmlUtility.LoadFromFileWithAES(fileName, type, key))
    ' A key that AES cannot take is refused when saving.
    Assert.False(CXmlUtility.SaveWithAES(fileName, MakeDefines(), "short"))
    ' So is a file that can't be completed when the stream is closed, as on a full disk.
    Assert.False(CXmlUtility.SaveWithAES("/dev/full", MakeDefines(), key))
  End Sub

End Class
