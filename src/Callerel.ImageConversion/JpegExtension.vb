''' <summary>
''' Chooses whether converted JPEG files are named .jpg or .jpeg.
''' </summary>
Friend Enum JpegExtension
  Jpg
  Jpeg
End Enum
