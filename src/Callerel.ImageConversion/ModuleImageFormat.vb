''' <summary>
''' The five image formats the step recognises by extension and can write.
''' </summary>
Friend Enum ModuleImageFormat
    BMP
    GIF
    JPEG
    PNG
    TIFF
End Enum
