' Converts bitmap images to JPEG or WSQ through native library calls. Each public conversion
' method returns 0 on success and 1 on failure, and stores a failure message that LastError
' exposes. ConvertImage builds source and destination paths by adding type extensions to a base
' name, then hands the only supported pair, BMP to JPEG, to ConvertBMPtoJPEG. ConvertBMPtoWSQ is
' called on its own and works on in-memory buffers, not on file paths given to the native code.
Option Explicit On
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports MUGPDAIFImportUI


Public Class clsMUGPDAImageConvert

  ''' <summary>
  ''' Holds the message from the most recent failure. No method clears it after a success, so read
  ''' it only after a nonzero return.
  ''' </summary>
  Private m_sLastError As String

  Public Sub New()
    m_sLastError = ""
  End Sub

  Public Function LastError() As String
    LastError = m_sLastError
  End Function

  ''' <summary>
  ''' Returns the uppercase extension without a dot. A value outside the three cases returns
  ''' Nothing, which concatenates as empty, so base name "scan" gives "scan.".
  ''' </summary>
  Public Function GetImageTypeFileExtension(ByVal eImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType) As String

    Select Case eImageType
      Case MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.BMP
        GetImageTypeFileExtension = "BMP"
      Case MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.JPEG
        GetImageTypeFileExtension = "JPEG"
      Case MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.WSQ
        GetImageTypeFileExtension = "WSQ"
    End Select

  End Function

  ''' <summary>
  ''' Returns 0 when no work is needed or the conversion succeeds, and 1 otherwise; the result
  ''' starts at 1 so that any early exit reports failure.
  ''' </summary>
  Public Function ConvertImage(ByVal sFileName As String, ByVal eSourceImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType, ByVal eDestinationImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType, Optional ByVal iWidth As Integer = 0, Optional ByVal iHeight As Integer = 0, Optional ByVal iDepth As Integer = 0, Optional ByVal iPpi As Integer = 0, Optional ByRef dBitrate As Double = 0) As Integer

    On Error GoTo ErrHnd

    Dim sSource As String
    Dim sDest As String
    Dim nRetCode As Integer

    ConvertImage = 1 'set error condition
    sSource = sFileName & "." & GetImageTypeFileExtension(eSourceImageType)
    sDest = sFileName & "." & GetImageTypeFileExtension(eDestinationImageType)
    ' When both types are the same, for example BMP to BMP, both paths are "scan.BMP", so success
    ' is returned without touching any file.
    If sSource = sDest Then
      ConvertImage = 0
      Exit Function
    End If

    ' Only BMP to JPEG is dispatched; any other pair records a message and exits with the return
    ' still at 1.
    Select Case eSourceImageType

      Case MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.BMP
        Select Case eDestinationImageType
          Case MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.JPEG
            nRetCode = ConvertBMPtoJPEG(sSource, sDest)
          Case Else
            m_sLastError = "Invalid ImageType conversion request: unhandled destination ImageType: " & GetImageTypeFileExtension(eDestinationImageType)
            Exit Function
        End Select

      Case Else
        m_sLastError = "Invalid ImageType conversion request: unhandled source ImageType: " & GetImageTypeFileExtension(eSourceImageType)
        Exit Function

    End Select

    ' ConvertBMPtoJPEG has already set m_sLastError, so only the failure code is passed on here.
    If nRetCode <> 0 Then
      ConvertImage = 1 'set error condition
      Exit Function
    End If

    ConvertImage = 0
    Exit Function

ErrHnd:
    m_sLastError = "MUGPDAImageConvert.ConvertBMPtoJPEG: " & Err.Number & " - " & Err.Description
    ConvertImage = 1 'set error condition

  End Function

  ''' <summary>
  ''' Wraps both paths in StringBuilders, which the native call receives as character buffers. A
  ''' native result of 0 means success, and any other value is reported together with its code.
  ''' </summary>
  Public Function ConvertBMPtoJPEG(ByVal sBmpFileName As String, ByVal sJpegFileName As String) As Integer

    On Error GoTo ErrHnd
    Dim nRetCode As Integer
    Dim sBmpFile As New System.Text.StringBuilder(sBmpFileName)
    Dim sJpegFile As New System.Text.StringBuilder(sJpegFileName)

    nRetCode = 0
    ConvertBMPtoJPEG = 1 'set error condition

    'make DLL call to convert BMP to JPEG
    nRetCode = fnConvertBmpToJpeg(sBmpFile, sJpegFile)

    If nRetCode <> 0 Then
      m_sLastError = "MUGPDAImageConvert.ConvertBMPtoJPEG - " & _
                     " fnConvertBmpToJpeg returned an unspecified error (Error Code - " & _
                     nRetCode.ToString & ")."
      ConvertBMPtoJPEG = 1 'set error condition
      Exit Function
    End If

    ConvertBMPtoJPEG = 0
    Exit Function

ErrHnd:
    ' Adds the native error codes reported by both the Err object and Marshal, each on its own
    ' line.
    m_sLastError = "MUGPDAImageConvert.ConvertBMPtoJPEG: " & Err.Number & " - " & Err.Description & vbCrLf & _
    Err.LastDllError & vbCrLf & _
    Marshal.GetLastWin32Error
    ConvertBMPtoJPEG = 1 'set error condition

  End Function

  ''' <summary>
  ''' Reads the whole bitmap file into memory and has the native encoder fill an output buffer the
  ''' size of the bitmap. It then writes exactly the encoded byte count to sWsqFileName.
  ''' </summary>
  Public Function ConvertBMPtoWSQ(ByVal sBmpFileName As String, ByVal sWsqFileName As String, ByVal dBitrate As Double) As Integer

    On Error GoTo ErrHnd
    Dim byBmpBuffer() As Byte, nBmpLen As Integer
    Dim byWsqBuffer() As Byte, nWsqLen As Integer, nErrTextLen As Integer
    Dim nWsqLenHold As Integer = 0, nWsqLenDLL As Integer
    Dim byErrText() As Byte, sErrText As String
    Dim brBitmap As BinaryReader
    Dim bwWsq As BinaryWriter
    Dim byWsqPack() As Byte
    Const ERR_TEXT_MAX_SIZE As Integer = 256
    Dim nBitrate As Integer
    Dim nIndex As Integer

    ConvertBMPtoWSQ = 1 'set error condition

    'read bitmap into byte array
    brBitmap = New BinaryReader(File.Open(sBmpFileName, FileMode.Open))
    nBmpLen = brBitmap.BaseStream.Length
    ReDim byBmpBuffer(nBmpLen)
    brBitmap.Read(byBmpBuffer, 0, nBmpLen)
    brBitmap.Close()

    ReDim byWsqPack(0)
    nWsqLenHold = 0
    ' The capacity passed to the encoder is nBmpLen, so the encoded result must fit in the space
    ' the input bitmap used.
    ReDim byWsqBuffer(nBmpLen)
    nWsqLen = 0 : nErrTextLen = ERR_TEXT_MAX_SIZE
    ReDim byErrText(nErrTextLen)
    nWsqLenDLL = -1
    ' CInt rounds to the nearest integer and sends halves to the even value, so 0.75 becomes 1 and
    ' 2.5 becomes 2.
    nBitrate = CInt(dBitrate)

    ' A negative return means failure, with a NUL-terminated message in byErrText. Zero means
    ' success, with the encoded length written back through nWsqLen.
    nWsqLenDLL = DwpBmpToWsq(byBmpBuffer, nBmpLen, byWsqBuffer, nBmpLen, nBitrate, nWsqLen, byErrText, nErrTextLen)

    If nWsqLenDLL < 0 Then
      sErrText = ""
      ' The message is copied one character each up to its terminating NUL.
      For nIndex = 0 To 255
        If byErrText(nIndex) = 0 Then Exit For
        sErrText = sErrText & ChrW(byErrText(nIndex))
      Next
      m_sLastError = nWsqLenDLL.ToString & " " & sErrText
      ConvertBMPtoWSQ = 1 'set error condition
      Exit Function
    End If

    ' Copies the encoded bytes into a buffer of their own and shrinks the large one. A positive
    ' return skips this and leaves nWsqLenHold at 0, which the next check rejects.
    If nWsqLenDLL = 0 Then
      nWsqLenHold = nWsqLen
      ReDim byWsqPack(nWsqLenHold)
      Buffer.BlockCopy(byWsqBuffer, 0, byWsqPack, 0, nWsqLenHold)
      ReDim byWsqBuffer(0)
    End If

    ' A successful return that reports zero encoded bytes is also treated as a failure.
    If nWsqLenHold < 1 Then
      m_sLastError = "WSQ length not returned from conversion."
      ConvertBMPtoWSQ = 1 'set error condition
      Exit Function
    End If

    ' Any existing output file is removed before a fresh one is created and written.
    If File.Exists(sWsqFileName) Then
      File.Delete(sWsqFileName)
    End If

    bwWsq = New BinaryWriter(File.Open(sWsqFileName, FileMode.Create))
    bwWsq.Write(byWsqPack, 0, nWsqLenHold)
    bwWsq.Close()

    ConvertBMPtoWSQ = 0
    Exit Function

ErrHnd:
    m_sLastError = "MUGPDAImageConvert.ConvertBMPtoWSQ: " & Err.Number & " - " & Err.Description
    ConvertBMPtoWSQ = 1 'set error condition

  End Function

End Class
