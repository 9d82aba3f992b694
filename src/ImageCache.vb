''' <summary>
''' Stores CachedImage entries in a Collection keyed by image key and returns their bitmaps and
''' sizes, or changes their transparency, by key. A lookup with an absent key throws inside the
''' Collection. Each key-lookup method catches that and either returns a fallback or does nothing.
''' </summary>
Public Class ImageCache

  Private mycoImages As New Collection

  Public Function ContainsKey(ByVal imageKey As String) As Boolean

    Dim found As Boolean = False

    Dim entry As CachedImage
    For Each entry In Me.mycoImages

      ' ContainsKey scans the entries one by one with a case-insensitive ordinal comparison.
      If String.Equals(entry.Key, imageKey, StringComparison.OrdinalIgnoreCase) Then
        found = True
        Exit For
      End If

    Next

    Return found

  End Function

  ''' <summary>
  ''' コレクションにBitmap型を追加する
  ''' </summary>
  ''' <param name="imageKey">識別キー</param>
  ''' <param name="sourceImage">BitMap型イメージの参照</param>
  Public Sub AddImage(ByVal imageKey As String, ByRef sourceImage As System.Drawing.Bitmap, Optional ByVal logLowResolution As Boolean = False, _
                Optional ByVal logText As String = "")

    Dim objImage As New CachedImage(imageKey, sourceImage)

    Try

      ' Add throws on a duplicate key before the resolution check runs, and the empty Catch
      ' swallows it. The first image stored under a key is kept, and a later one is neither stored
      ' nor logged.
      mycoImages.Add(objImage, imageKey)

      If logLowResolution = True Then


        ' Fix truncates, so 95.9 dpi becomes 95 and passes, while 94.9 becomes 94 and is logged.
        ' The log line is imageKey and logText joined with no separator.
        If Fix(sourceImage.VerticalResolution) < 95 _
            OrElse Fix(sourceImage.HorizontalResolution) < 95 Then

          '描画速度が悪化する原因「255dpi」サイズの画像(画像の解像度)使用の検出 2012.01.07
          '      こちらも参照↓
          '      http://msdn.microsoft.com/ja-jp/library/cx9s0t5s.aspx

       
          Call Globals.Files.AppendText(System.Windows.Forms.Application.StartupPath & "\ImageErrLog.txt", imageKey & logText)

        End If

      End If


    Catch

    End Try

  End Sub

  ''' <summary>
  ''' コレクションからBitMap型を取得する
  ''' </summary>
  ''' <param name="imageKey">識別キー</param>
  Public Function GetImage(ByVal imageKey As String) As System.Drawing.Bitmap

    Try
      Dim entry As CachedImage = Me.mycoImages(imageKey)
      Return entry.Image
    Catch ex As Exception
      ' A missing key returns a new 1×1 bitmap on each call, and that bitmap is not added to the
      ' collection.
      Return New System.Drawing.Bitmap(1, 1)
    End Try

  End Function

  ''' <summary>
  ''' 左上のピクセルの色を透過色として設定する
  ''' </summary>
  ''' <param name="imageKey">識別キー</param>
  Public Sub ApplyTransparency(ByVal imageKey As String)

    Try

      Dim entry As CachedImage = Me.mycoImages(imageKey)
      entry.MakeTransparent()
    Catch ex As Exception

    End Try

  End Sub

  Public Sub ApplyTransparency(ByVal imageKey As String, ByVal transparentColor As System.Drawing.Color)
    Try

      Dim entry As CachedImage = Me.mycoImages(imageKey)
      entry.MakeTransparent(transparentColor)
    Catch ex As Exception

    End Try
  End Sub

  '画像のサイズを返す
  Public Function GetImageSize(ByVal imageKey As String) As System.Drawing.Size

    Try

      Dim entry As CachedImage = Me.mycoImages(imageKey)
      ' On failure the Function ends without a Return, so a missing key yields a 0×0 Size.
      Return entry.GetSize()
    Catch ex As Exception

    End Try

  End Function

End Class
