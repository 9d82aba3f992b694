''' <summary>
''' Holds a Bitmap under a string key for ImageCache. It turns a chosen color, or the color of pixel
''' (0,0), transparent by changing that Bitmap in place, so every reference to the same Bitmap sees
''' the result.
''' </summary>
Public Class CachedImage

  Private mybmpImage As System.Drawing.Bitmap
  Private mystrFilename As String


  ''' <summary>
  ''' 左上のピクセルの色を透過色として設定する
  ''' </summary>
  Public Sub MakeTransparent()

    Dim cornerColor As System.Drawing.Color = Me.mybmpImage.GetPixel(0, 0)
    Me.mybmpImage.MakeTransparent(cornerColor)

    Dim afterColor As System.Drawing.Color = Me.mybmpImage.GetPixel(0, 0)

  End Sub

  ''' <summary>
  ''' 任意の単色を透過色として設定する
  ''' </summary>
  ''' <param name="transparentColor">透過色として設定する色</param>
  Public Sub MakeTransparent(ByVal transparentColor As System.Drawing.Color)

    Me.mybmpImage.MakeTransparent(transparentColor)

  End Sub


  Public ReadOnly Property Key() As String
    Get
      Return Me.mystrFilename
    End Get
  End Property


  Public ReadOnly Property Image() As System.Drawing.Bitmap
    Get
      Return Me.mybmpImage
    End Get
  End Property


  ''' <summary>
  ''' 画像のサイズを返す
  ''' </summary>
  Public Function GetSize() As System.Drawing.Size
    Return Me.mybmpImage.Size
  End Function


  Public Sub New(ByVal imageKey As String, ByRef sourceImage As System.Drawing.Bitmap)
    ' The reference is stored, not copied. ByRef changes nothing here because the parameter is
    ' never reassigned.
    Me.mybmpImage = sourceImage
    Me.mystrFilename = imageKey
  End Sub

End Class
