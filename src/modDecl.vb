''' <summary>
''' Declares the native entry points for converting a BMP file to JPEG and for encoding a BMP buffer
''' to WSQ, both used by the conversion class.
''' </summary>
Module modDecl

  Public Declare Function fnConvertBmpToJpeg Lib "ImageConvert.dll" (ByVal sbBmpFileName As System.Text.StringBuilder, ByVal sbJpegFileName As System.Text.StringBuilder) As Integer

  Public Declare Function DwpBmpToWsq Lib "DwpBmpToWSQ.dll" (ByVal bmpBuffer() As Byte, ByVal bmpLen As Integer, _
 ByVal wsqBuffer() As Byte, ByVal maxWsqLen As Integer, ByVal bitRate As Integer, _
 ByRef wsqLen As Integer, ByVal ErrMsg() As Byte, ByVal ErrMsgLen As Integer) As Integer

End Module
