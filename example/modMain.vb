''' <summary>
''' Run with a file name without extension, NAME: converts NAME.BMP to NAME.JPEG and to NAME.WSQ.
''' </summary>
Module modMain

  Function Main(ByVal sArgs() As String) As Integer
    Dim oConvert As New MUGPDAImageConvert.clsMUGPDAImageConvert
    Dim nJpegRetCode As Integer = oConvert.ConvertImage(sArgs(0), MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.BMP, MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.JPEG)
    Report("JPEG", nJpegRetCode, oConvert)
    Dim nWsqRetCode As Integer = oConvert.ConvertBMPtoWSQ(sArgs(0) & ".BMP", sArgs(0) & ".WSQ", 2.25)
    Report("WSQ", nWsqRetCode, oConvert)
    Main = nJpegRetCode Or nWsqRetCode
  End Function

  Private Sub Report(ByVal sType As String, ByVal nRetCode As Integer, ByVal oConvert As MUGPDAImageConvert.clsMUGPDAImageConvert)
    Console.WriteLine(sType & If(nRetCode = 0, ": converted", ": failed - " & oConvert.LastError()))
  End Sub

End Module
