''' <summary>
''' The import UI's image types, which clsMUGPDAImageConvert converts between.
''' </summary>
Public Class clsIFImportUI

  Public Enum MUGPDAImageType
    BMP
    JPEG
    WSQ
  End Enum

End Class
