''' <summary>
''' The library's calls, run through clsMUGPDAImageConvert with the stub libraries of stubs/ loaded.
''' </summary>
Public Class clsMUGPDAImageConvertTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit tests for the image converter. xUnit builds a fresh instance for each test, so every
  ''' test gets its own converter and its own temporary base name, and Dispose afterwards deletes
  ''' the files that test wrote. WriteBmp creates a small gray BMP whose pixel values are known. The
  ''' tests then check the return codes, the output bytes and LastError.
  ''' </summary>
  Private ReadOnly m_oConvert As New MUGPDAImageConvert.clsMUGPDAImageConvert
  ''' <summary>
  ''' Base name without an extension; the tests append ".BMP", ".JPEG" or ".WSQ" themselves.
  ''' </summary>
  Private ReadOnly m_sFileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The pattern "NAME.*" matches every extension the test wrote under its base name.
    For Each sFile As String In Directory.GetFiles(Path.GetTempPath(), Path.GetFileName(m_sFileName) & ".*")
      File.Delete(sFile)
    Next
  End Sub

  ''' <summary>
  ''' Writes an 8-bit BMP with a gray palette, whose pixels from the top row on are 1, 2, 3 ...
  ''' </summary>
  Private Shared Sub WriteBmp(ByVal sFile As String, ByVal nWidth As Integer, ByVal nHeight As Integer)
    ' Rows are padded to a multiple of 4 bytes: a width of 3 gives 6 And Not 3 = 4.
    Dim nRowSize As Integer = (nWidth + 3) And Not 3
    Using bwBmp As New BinaryWriter(File.Create(sFile))
      ' 1078 = 14-byte file header + 40-byte info header + 256 four-byte palette entries, so a 3x2
      ' image makes a file of 1078 + 4*2 = 1086 bytes.
      bwBmp.Write(New Byte() {66, 77}) : bwBmp.Write(1078 + nRowSize * nHeight) : bwBmp.Write(0) : bwBmp.Write(1078)
      bwBmp.Write(40) : bwBmp.Write(nWidth) : bwBmp.Write(nHeight) : bwBmp.Write(CShort(1)) : bwBmp.Write(CShort(8))
      ' The 24 zero bytes fill the rest of the 40-byte info header.
      bwBmp.Write(New Byte(23) {})
      For n As Integer = 0 To 255
        bwBmp.Write(New Byte() {n, n, n, 0})
      Next
      ' BMP rows are stored bottom-up, so the last row is written first. A 3x2 image gets a top
      ' row of 1,2,3 and a bottom row of 4,5,6, each followed by one padding zero.
      For nY As Integer = nHeight - 1 To 0 Step -1
        For nX As Integer = 0 To nRowSize - 1
          bwBmp.Write(CByte(If(nX < nWidth, nY * nWidth + nX + 1, 0)))
        Next
      Next
    End Using
  End Sub

  <Fact>
  Public Sub GetImageTypeFileExtensionNamesEachType()
    Assert.Equal("BMP", m_oConvert.GetImageTypeFileExtension(MUGPDAImageType.BMP))
    Assert.Equal("JPEG", m_oConvert.GetImageTypeFileExtension(MUGPDAImageType.JPEG))
    Assert.Equal("WSQ", m_oConvert.GetImageTypeFileExtension(MUGPDAImageType.WSQ))
  End Sub

  <Fact>
  Public Sub ConvertImageOfTheSameTypeSucceedsWithoutAFile()
    ' The same source and destination type returns 0 and writes no file.
    Assert.Equal(0, m_oConvert.ConvertImage(m_sFileName, MUGPDAImageType.WSQ, MUGPDAImageType.WSQ))
    Assert.False(File.Exists(m_sFileName & ".WSQ"))
  End Sub

  <Theory>
  <InlineData(MUGPDAImageType.BMP, MUGPDAImageType.WSQ, "destination ImageType: WSQ")>
  <InlineData(MUGPDAImageType.JPEG, MUGPDAImageType.BMP, "source ImageType: JPEG")>
  Public Sub ConvertImageOfAnUnhandledPairFails(ByVal eSource As MUGPDAImageType, ByVal eDestination As MUGPDAImageType, ByVal sUnhandled As String)
    Assert.Equal(1, m_oConvert.ConvertImage(m_sFileName, eSource, eDestination))
    Assert.Equal("Invalid ImageType conversion request: unhandled " & sUnhandled, m_oConvert.LastError())
  End Sub

  <Fact>
  Public Sub ConvertImageWritesAJpegOfTheBmp()
    WriteBmp(m_sFileName & ".BMP", 3, 2)
    Assert.Equal(0, m_oConvert.ConvertImage(m_sFileName, MUGPDAImageType.BMP, MUGPDAImageType.JPEG))
    Dim byJpeg() As Byte = File.ReadAllBytes(m_sFileName & ".JPEG")
    Assert.Equal(New Byte() {&HFF, &HD8}, byJpeg.Take(2))
    Assert.Equal(New Byte() {&HFF, &HD9}, byJpeg.TakeLast(2))
  End Sub

  <Fact>
  Public Sub ConvertBMPtoJPEGOfAMissingFileFails()
    Assert.Equal(1, m_oConvert.ConvertBMPtoJPEG(m_sFileName & ".BMP", m_sFileName & ".JPEG"))
    Assert.Contains("fnConvertBmpToJpeg returned an unspecified error (Error Code - 1).", m_oConvert.LastError())
  End Sub

  <Fact>
  Public Sub ConvertBMPtoWSQWritesTheGrayPixels()
    WriteBmp(m_sFileName & ".BMP", 3, 2)
    Assert.Equal(0, m_oConvert.ConvertBMPtoWSQ(m_sFileName & ".BMP", m_sFileName & ".WSQ", 2.5))
    ' After the two leading marker bytes come width 3 and height 2 as two-byte values, then the
    ' pixels 1..6 in top-down order with the row padding dropped.
    Assert.Equal(New Byte() {&HFF, &HA0, 0, 3, 0, 2, 2, 1, 2, 3, 4, 5, 6, &HFF, &HA1}, File.ReadAllBytes(m_sFileName & ".WSQ"))
  End Sub

  <Fact>
  Public Sub ConvertBMPtoWSQFailsOnABadFile()
    File.WriteAllText(m_sFileName & ".BMP", "no bitmap")
    Assert.Equal(1, m_oConvert.ConvertBMPtoWSQ(m_sFileName & ".BMP", m_sFileName & ".WSQ", 2))
    Assert.Equal("-1 DwpBmpToWsq: the buffer is no BMP", m_oConvert.LastError())
    Assert.Equal(1, m_oConvert.ConvertBMPtoWSQ(m_sFileName & ".missing", m_sFileName & ".WSQ", 2))
    ' 53 is the Visual Basic error number for a missing file.
    Assert.StartsWith("MUGPDAImageConvert.ConvertBMPtoWSQ: 53", m_oConvert.LastError())
  End Sub

End Class
