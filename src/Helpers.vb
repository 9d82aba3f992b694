Imports System.Runtime.InteropServices

Module Helpers
    Public Declare Sub MoveMemory Lib "kernel32" Alias _
                        "RtlMoveMemory" (ByRef dest As Byte, ByRef src As Byte, ByVal length As Integer)

    ''' <summary>テキストの最後の一文字を無慈悲に削除する</summary>
    ''' <returns>テキストの最後の一文字を削除したテキスト</returns>
    Public Function RemoveLastChar(text As String) As String

        RemoveLastChar = ""
        If text = vbNullString Then Exit Function

        RemoveLastChar = text.Substring(0, text.Length - 1)

    End Function
    Private Randomization As New Random()
    Public Function ExtractBytes(ByRef data() As Byte, ByVal startIndex As Integer, ByVal endIndex As Integer) As Byte()
        Dim i As Integer
        Dim buffer As Byte()
        Dim length As Integer
        Dim result As Byte()
        For i = 4 To 7
            If (data(startIndex + i) - i < 0) Then
                data(startIndex + i) = 256 - (i - data(startIndex + i))
            Else
                data(startIndex + i) = data(startIndex + i) - i
            End If
        Next
        length = endIndex - startIndex + 1
        ReDim buffer(0 To length - 1)
        MoveMemory(buffer(0), data(startIndex), length)
        result = buffer
        ExtractBytes = result
    End Function
    ''' <summary>minValue以上maxValue以下のランダムな値を返す</summary>
    ''' <param name="minValue">下限値</param>
    ''' <param name="maxValue">上限値</param>
    ''' <returns>ランダムな値</returns>
    Public Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Dim value As Integer
        value = Randomization.Next(minValue, maxValue + 1)
        NextRandom = value
    End Function
    ''' <summary>minValue以上maxValue以下のランダムな値が存在するint配列を返す</summary>
    ''' <param name="minValue">下限値</param>
    ''' <param name="maxValue">上限値</param>
    ''' <param name="count">欲しい値の数 0で特に指定なし</param>
    ''' <returns>ランダムな値が存在するint配列</returns>
    Public Function ShuffleRange(ByVal minValue As Integer, ByVal maxValue As Integer, Optional ByVal count As Integer = 0) As Integer()
        Dim values() As Integer
        Dim resultCount As Integer
        Dim result As Integer()
        Dim shuffled As Integer()
        Dim value As Integer
        Dim index As Integer
        If count = 0 Then
            resultCount = maxValue - minValue + 1
        Else
            resultCount = count
        End If
        ReDim values(0 To maxValue - minValue)
        For value = minValue To maxValue
            values(value - minValue) = value
        Next
        shuffled = values.OrderBy(Function(v) Guid.NewGuid).ToArray
        ReDim result(0 To (resultCount - 1))
        For index = 0 To resultCount - 1
            result(index) = shuffled(index)
        Next
        ShuffleRange = result
    End Function
    ''' <summary>要素数sizeの配列のうち、count個がランダムに選ばれて1が入った配列を返す</summary>
    ''' <param name="size">配列の要素数と同じになる</param>
    ''' <param name="count">ランダムに選ばれる数</param>
    ''' <returns>0と1のみで構成されたint配列</returns>
    ''' <remarks>ランダム抽選でのスキルの発動に使用</remarks>
    Public Function ShuffledFlags(ByVal size As Integer, ByVal count As Integer) As Integer()
        Dim flags(0 To size - 1) As Integer
        Dim result() As Integer
        Dim shuffled() As Integer
        If count > 0 Then
            For i = 0 To count - 1
                flags(i) = 1
            Next
            shuffled = flags.OrderBy(Function(v) Guid.NewGuid).ToArray
        Else
            ReDim shuffled(size - 1)
        End If
        result = shuffled
        ShuffledFlags = result
    End Function
    ''' <summary>整数valueのpercent%にあたる値(小数点以下切り捨て)を返す 但しlimitを下限、またはmodeが0以外の時は上限とする</summary>
    ''' <param name="value">割り込まれる数</param>
    ''' <param name="percent">割合 num = 150% =150</param>
    ''' <param name="limit">mode 0で最小値、それ以外で最大値</param>
    ''' <param name="mode">0でlimitを最小値、0以外でlimitを最大値として扱う</param>
    ''' <returns>整数value***％にあたる値</returns>
    Public Function ClampPercent(ByVal value As Integer, ByVal percent As Integer, ByVal limit As Integer, Optional ByVal mode As Integer = 0) As Integer
        Dim amount As Integer
        Dim result As Integer
        amount = Fix(value / 100 * percent)
        If mode = 0 Then
            If amount > limit Then
                result = amount
            Else
                result = limit
            End If
        Else
            If amount > limit Then
                result = limit
            Else
                result = amount
            End If
        End If
        ClampPercent = result
    End Function
    ''' <summary>テキストtextの文字が、テキストotherの文字の何れとも被っていないかを返す</summary>
    ''' <param name="text">被っているか、調べるテキスト</param>
    ''' <param name="other">調べる対象のテキスト</param>
    ''' <returns>被っていない：True, 既に被っている:false</returns>
    Public Function NoSuffixMatch(ByRef text As String, ByRef other As String) As Boolean
        Dim result As Boolean
        result = True
        If text <> vbNullString Then
            If other = vbNullString Then Return result
            For i = 0 To text.Length - 1
                For j = 0 To other.Length - 1
                    If text.Substring(i, 1) = other.Substring(j, 1) Then
                        result = False
                        Exit For
                    End If
                Next
                If result = False Then Exit For
            Next
        End If
        NoSuffixMatch = result
    End Function
    ''' <summary>バイトデータを暗号化する</summary>
    ''' <param name="data">暗号化前データを収めたバイト配列</param>
    ''' <param name="password">暗号化パスワード</param>
    ''' <returns>暗号化されたデータの入った配列</returns>
    Public Function EncodeWithKey(ByRef data() As Byte, ByVal password As String) As Byte()
        Dim key() As Byte
        Dim index As Integer
        Dim keyLast As Integer
        Dim position As Integer
        Dim salt As Integer
        Dim keyIndex As Integer
        Dim value As Integer
        If (password = vbNullString) Then
            ReDim key(0 To 9)
            keyIndex = 9
            For value = 0 To 9
                key(value) = keyIndex
                keyIndex = keyIndex - 1
            Next
        Else
            key = System.Text.Encoding.Unicode.GetBytes(password)
        End If
        keyLast = key.Length - 1
        Dim encoded(0 To UBound(data) * 2 + 1) As Byte
        keyIndex = 0
        For index = 0 To UBound(data)
            position = index Mod 256
            salt = NextRandom(0, 255)
            value = CInt(data(index) + position + key(keyIndex) + salt)
            encoded(index * 2) = salt
            If value < 256 Then
                encoded(index * 2 + 1) = value
            ElseIf value < 512 Then
                encoded(index * 2 + 1) = value - 256
            ElseIf value < 768 Then
                encoded(index * 2 + 1) = value - 512
            ElseIf value < 1024 Then
                encoded(index * 2 + 1) = value - 768
            End If
            keyIndex = keyIndex + 1
            If keyIndex > keyLast Then keyIndex = 0
        Next
        EncodeWithKey = encoded
    End Function
    ''' <summary>バイトデータを複合化する</summary>
    ''' <param name="data">暗号を複合化したいデータを収めた配列</param>
    ''' <param name="password">複合化パスワード</param>
    ''' <returns>複合化されたデータの入った配列</returns>
    Public Function DecodeWithKey(ByRef data() As Byte, ByVal password As String) As Byte()
        Dim key() As Byte
        Dim index As Integer
        Dim keyLast As Integer
        Dim position As Integer
        Dim value As Integer
        Dim keyIndex As Integer
        If password = vbNullString Then
            ReDim key(0 To 9)
            keyIndex = 9
            For keyLast = 0 To 9
                key(keyLast) = keyIndex
                keyIndex = keyIndex - 1
            Next
        Else
            key = System.Text.Encoding.Unicode.GetBytes(password)
        End If
        keyLast = key.Length - 1
        Dim decoded(0 To UBound(data) \ 2) As Byte
        keyIndex = 0
        For index = 0 To UBound(data) - 1 Step 2
            position = (index \ 2) Mod 256
            value = data(index + 1) - position - key(keyIndex) - data(index)
            If value >= 0 Then
                decoded(index \ 2) = value
            ElseIf value >= -256 Then
                decoded(index \ 2) = value + 256
            ElseIf value >= -512 Then
                decoded(index \ 2) = value + 512
            ElseIf value >= -768 Then
                decoded(index \ 2) = value + 768
            End If
            keyIndex = keyIndex + 1
            If keyIndex > keyLast Then keyIndex = 0
        Next
        DecodeWithKey = decoded
    End Function
    ''' <summary>value内でbit番目のビットがたっているか調べる</summary>
    ''' <param name="value">調べる整数</param>
    ''' <param name="bit">ビットの位置 1～31</param>
    ''' <returns>たっていれば true たってなければfalse</returns>
    Public Function IsBitSet(ByVal value As Integer, ByVal bit As Integer) As Boolean
        Dim result As Boolean
        Dim masked As Integer

        result = False
        If bit > 0 AndAlso bit <= 31 Then

            masked = value And CInt(2 ^ (bit - 1))

            If masked Then
                result = True

            End If

        End If
        IsBitSet = result
    End Function
    ''' <summary>value内でbit番目のビットをたてた整数を返す</summary>
    ''' <param name="value">元の整数</param>
    ''' <param name="bit">ビットの位置 1～31</param>
    ''' <returns>ビットをたてた整数 位置が範囲外なら0</returns>
    Public Function SetBit(ByVal value As Integer, ByVal bit As Integer) As Integer

        If bit <= 0 Then Return 0
        If bit > 31 Then Return 0

        Dim result As Integer

        result = value Or CInt(2 ^ (bit - 1))
        SetBit = result
    End Function
    ''' <summary>value内のbit番目のビットを消した数を返す</summary>
    ''' <param name="value">消したいビットをもつ整数</param>
    ''' <param name="bit">ビットの位置 1～31</param>
    ''' <returns>ビットを消した整数 位置が範囲外なら0</returns>
    Public Function ClearBit(ByVal value As Integer, ByVal bit As Integer) As Integer

        If bit <= 0 Then Return 0
        If bit > 31 Then Return 0

        Dim result As Integer

        result = value And (Integer.MaxValue Xor CInt(2 ^ (bit - 1)))
        ClearBit = result
    End Function
    ''' <summary>画像sourceのorigin以降に色tintでpercent%かけた画像を生成する</summary>
    ''' <param name="source">元となる画像</param>
    ''' <param name="target">生成された画像</param>
    ''' <param name="origin">切り出す始点</param>
    ''' <param name="area">画像のサイズ</param>
    ''' <param name="tint">色</param>
    ''' <param name="percent">透明度 %指定</param>
    Public Sub BlendImageColor(ByRef source As Image, ByRef target As Bitmap, ByRef origin As Point, ByRef area As Size, ByRef tint As Color, ByRef percent As Int32)
        Dim sourceRect As Rectangle = New Rectangle(origin.X, origin.Y, area.Width, area.Height)
        Dim destRect As Rectangle = New Rectangle(0, 0, area.Width, area.Height)

        Dim sourceBitmap As Bitmap = DirectCast(source, Bitmap)
        Dim ratio As Single = (100 - percent) / 100

        Dim pixelColor As Color = New Color
        For i = 0 To area.Width - 1
            For j = 0 To area.Height - 1
                With sourceBitmap.GetPixel(origin.X + i, origin.Y + j)
                    pixelColor = ColorTranslator.FromOle(RGB(Fix(.R * ratio + tint.R * (1 - ratio)),
                                                     Fix(sourceBitmap.GetPixel(origin.X + i, origin.Y + j).G * ratio + tint.G * (1 - ratio)),
                                                     Fix(sourceBitmap.GetPixel(origin.X + i, origin.Y + j).B * ratio + tint.B * (1 - ratio))))
                    target.SetPixel(i, j, pixelColor)
                End With
            Next
        Next

    End Sub
    ''' <summary>画像sourceのorigin以降に色tintでpercent%かけた画像を生成する</summary>
    ''' <param name="source">元となる画像</param>
    ''' <param name="target">生成された画像</param>
    ''' <param name="origin">切り出す始点</param>
    ''' <param name="area">画像のサイズ</param>
    ''' <param name="tint">色</param>
    ''' <param name="percent">透明度 %指定</param>
    Public Sub OverlayColor(ByRef source As Image, ByRef target As Bitmap, ByRef origin As Point, ByRef area As Size, ByRef tint As Color, ByRef percent As Int32)
        'GraphicsクラスだとAntiAliasや縮小時に乱れを抑えられるため高画質！(当たり前だが)

        Dim sourceRect As Rectangle = New Rectangle(origin.X, origin.Y, area.Width, area.Height)
        Dim destRect As Rectangle = New Rectangle(0, 0, area.Width, area.Height)

        Dim sourceBitmap As Bitmap = DirectCast(source, Bitmap)
        Dim alpha As Integer = Fix(percent / 100 * 255)

        Dim fillColor As Color = New Color

        '出来上がった画像を描画するGraphicsオブジェクトを作成する
        Dim overlay As Bitmap = New Bitmap(area.Width, area.Height)
        Dim resX As Single = source.HorizontalResolution
        Dim resY As Single = source.VerticalResolution

        '色を設定する
        sourceBitmap.SetResolution(target.HorizontalResolution, target.VerticalResolution)
        fillColor = Color.FromArgb(alpha, CType(tint.R, Integer), CType(tint.G, Integer), CType(tint.B, Integer))

        Dim fillBrush As SolidBrush = New SolidBrush(fillColor)

        '塗りつぶす
        Using g As Graphics = Graphics.FromImage(overlay)
            g.FillRectangle(fillBrush, destRect)
        End Using
        fillBrush.Dispose()

        Using g2 As Graphics = Graphics.FromImage(target)
            g2.DrawImage(source, 0, 0, sourceRect, GraphicsUnit.Pixel)
            g2.DrawImage(overlay, 0, 0, destRect, GraphicsUnit.Pixel)
        End Using
        overlay.Dispose()

        sourceBitmap.SetResolution(resX, resY)

    End Sub
    ''' <summary>画像sourceのorigin以降に色tintでpercent%かけた画像を生成する</summary>
    ''' <param name="source">元となる画像</param>
    ''' <param name="target">生成された画像</param>
    ''' <param name="origin">切り出す始点</param>
    ''' <param name="area">画像のサイズ</param>
    ''' <param name="tint">色</param>
    ''' <param name="percent">透明度 %指定</param>
    Public Sub OverlayColorMatrix(ByRef source As Image, ByRef target As Bitmap, ByRef origin As Point, ByRef area As Size, ByRef tint As Color, ByRef percent As Int32)
        If Environment.Is64BitOperatingSystem = False Then
            'GraphicsクラスだとAntiAliasや縮小時に乱れを抑えられるため高画質！(当たり前だが)
            OverlayColor(source, target, origin, area, tint, percent)
            Exit Sub
        End If

        Dim sourceRect As Rectangle = New Rectangle(origin.X, origin.Y, area.Width, area.Height)
        Dim destRect As Rectangle = New Rectangle(0, 0, area.Width, area.Height)

        'ColorMatrixオブジェクトの作成
        Dim matrix As Imaging.ColorMatrix = New System.Drawing.Imaging.ColorMatrix()
        Dim overlayGraphics As Graphics
        Dim targetGraphics As Graphics
        Dim attributes As Imaging.ImageAttributes

        '出来上がった画像を描画するGraphicsオブジェクトを作成する
        Dim overlay As Bitmap = New Bitmap(area.Width, area.Height)

        '.Matrix33に1以外の数字($0~$1)を入れると透過合成できる　　！０でバグ
        With matrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            .Matrix33 = percent / 100
            .Matrix44 = 1
        End With

        'ImageAttributesオブジェクトの作成
        attributes = New System.Drawing.Imaging.ImageAttributes()

        'ColorMatrixを設定する
        attributes.SetColorMatrix(matrix)

        '塗りつぶす
        overlayGraphics = Graphics.FromImage(overlay)
        Dim fillBrush As SolidBrush = New SolidBrush(tint)
        overlayGraphics.FillRectangle(fillBrush, destRect)
        fillBrush.Dispose()
        overlayGraphics.Dispose()


        'ImageAttributesを使用して描画
        targetGraphics = Graphics.FromImage(target)
        Dim sourceCopy As Bitmap = New Bitmap(source)
        targetGraphics.DrawImage(sourceCopy, 0, 0, sourceRect, GraphicsUnit.Pixel)
        targetGraphics.DrawImage(overlay, destRect, 0, 0, area.Width, area.Height, GraphicsUnit.Pixel, attributes)

        'リソースを解放する
        targetGraphics.Dispose()
        attributes.Dispose()

        overlay.Dispose()
        sourceCopy.Dispose()


    End Sub


    ''' <summary>左上のピクセルと同じ色を透過色にする</summary>
    ''' <param name="picture">対象の画像</param>
    Public Sub MakeBackgroundTransparent(ByRef picture As Bitmap)
        Dim source As Bitmap = DirectCast(picture, Bitmap)

        Dim bdat As System.Drawing.Imaging.BitmapData

        Dim r, g, b As Byte
        Dim width, height As Integer
        Dim pixelsize As Integer
        Dim bytes() As Byte
        Dim x, y, p As Integer

        width = source.Width
        height = source.Height
        pixelsize = 4
        ReDim bytes(source.Width * source.Height * pixelsize - 1)

        bdat = picture.LockBits( _
          New Rectangle(0, 0, source.Width, source.Height), _
          Imaging.ImageLockMode.ReadWrite, _
          Imaging.PixelFormat.Format32bppArgb)

        Runtime.InteropServices.Marshal.Copy( _
          bdat.Scan0, bytes, 0, bytes.Length)

        'bytes(0) "B"
        'bytes(1) "G"
        'bytes(2) "R"
        'bytes(3) " "

        r = bytes(2)
        g = bytes(1)
        b = bytes(0)

        '背景を透過色で塗りつぶす
        p = 0
        For y = 0 To height - 1
            For x = 0 To width - 1
                p = (y * width + x) * pixelsize
                Try
                    If bytes(p) = b AndAlso bytes(p + 1) = g AndAlso bytes(p + 2) = r Then
                        bytes(p + 3) = 0
                        bytes(p) = 0
                        bytes(p + 1) = 0
                        bytes(p + 2) = 0

                    End If
                Catch
                    Exit For
                End Try
            Next
        Next

        'マーシャリングを終了
        System.Runtime.InteropServices.Marshal.Copy( _
        bytes, 0, bdat.Scan0, bytes.Length)

        picture.UnlockBits(bdat)

    End Sub


    ''' <summary>色を半透明にする</summary>
    ''' <param name="source">bitmap</param>
    ''' <param name="x">x座標</param>
    ''' <param name="y">y座標</param>
    ''' <param name="width">画像横</param>
    ''' <param name="height">画像高さ</param>
    ''' <param name="tint">色指定</param>
    ''' <param name="percent">透明度</param>
    ''' <returns>半透明にしたbitmap</returns>
    Public Function TintRegion(ByRef source As Bitmap, x As Integer, y As Integer, width As Integer, height As Integer, tint As Color, percent As Integer) As Bitmap
        Dim ratio As Single = (100 - percent) / 100

        Dim data As Imaging.BitmapData

        'ビットマップのピクセルデータをロックし、
        'ピクセルデータを格納するための配列も作成する
        Dim pixels(width * height * 4 - 1) As Byte
        Dim sourceBitmap As Bitmap = source
        Dim result As Bitmap
        Dim rect As Rectangle = New Rectangle(x, y, width, height)

        data = sourceBitmap.LockBits(rect, Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)

        '配列にピクセルデータを転送
        For row As Integer = 0 To height - 1
            System.Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, row * data.Stride), pixels, row * width * 4, width * 4)
        Next

        'ビットマップのロックを解除
        source.UnlockBits(data)


        '配列を参照し、色要素のバイト値を変更して書き込む
        Dim p As Integer = 0
        For i As Integer = 0 To height - 1
            For j As Integer = 0 To width - 1
                p = (i * width * 4) + j * 4

                '不透明度が0のピクセルの場合は書き込みをスキップ
                If pixels(p + 3) = 0 Then Continue For
                pixels(p) = Fix(pixels(p) * ratio + tint.B * (1 - ratio)) '青
                pixels(p + 1) = Fix(pixels(p + 1) * ratio + tint.G * (1 - ratio)) '緑
                pixels(p + 2) = Fix(pixels(p + 2) * ratio + tint.R * (1 - ratio)) '赤
            Next
        Next

        '新しいBitmapオブジェクトを作成する
        result = New Bitmap(width, height)

        'ビットマップのピクセルデータをロックし、
        '配列のピクセルデータをコピー
        Dim destRect As Rectangle = New Rectangle(0, 0, width, height)
        data = result.LockBits(destRect, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
        System.Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        result.UnlockBits(data)

        TintRegion = result
    End Function
    ''' <summary>四角に縁取りの線をかく</summary>
    ''' <param name="g">画像を表示する Graphicオブジェクト</param>
    ''' <param name="width">画像横幅</param>
    ''' <param name="height">画像高さ</param>
    ''' <param name="thickness">縁の太さ ０だと表示されない</param>
    ''' <param name="borderColor">枠色</param>
    Public Sub DrawBorder(ByVal g As Graphics, ByVal width As Integer, ByVal height As Integer, ByVal thickness As Integer, ByVal borderColor As Color)
        If thickness = 0 Then Exit Sub

        Dim borderPen As Pen = New Pen(borderColor, thickness)
        g.DrawRectangle(borderPen, 0, 0, width - thickness, height - thickness)
        borderPen.Dispose()

    End Sub
    ''' <summary>コントロールのスクリーンショットを返す</summary>
    ''' <param name="target">スクリーンショットを撮りたい Controlクラス</param>
    ''' <returns>スクリーンショットデータのbitmap</returns>
    Public Function CaptureControl(ByRef target As Control) As Bitmap
        Dim bounds As Rectangle
        Dim g As Graphics
        Dim capture As Bitmap
        '画像を格納する解像度1.0xの原寸のサイズのBitmapの作成
        bounds = If(target.Parent Is Nothing, target.Bounds, target.Parent.RectangleToScreen(target.Bounds))
        capture = New Bitmap(bounds.Width, bounds.Height)

        'ImageオブジェクトのGraphicsオブジェクトを作成する
        g = Graphics.FromImage(capture)
        'Graphicsのメソッドで画像をコピーする
        g.CopyFromScreen(bounds.X, bounds.Y, 0, 0, bounds.Size, CopyPixelOperation.SourceCopy)
        'リソースを解放する
        g.Dispose()
        CaptureControl = capture
    End Function

    ''' <summary>文字列を指定した配置で描画する</summary>
    Public Sub DrawAlignedText(ByRef g As Graphics, ByRef text As String, ByRef textFont As Font, area As RectangleF, ByRef textColor As Color, Optional alignment As StringAlignment = StringAlignment.Near, Optional ByVal lineAlignment As StringAlignment = StringAlignment.Center, Optional ByVal noWrap As Boolean = False)
        Dim textBrush As Brush = New SolidBrush(textColor)
        Dim layout As StringFormat = New StringFormat
        layout.Alignment = alignment
        layout.LineAlignment = lineAlignment
        If noWrap Then
            layout.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        End If

        g.DrawString(text, textFont, textBrush, area, layout)
        textBrush.Dispose()
        layout.Dispose()

    End Sub
    ''' <summary>文字列を描画する 専用タグあり</summary>
    ''' <param name="g">Graphicクラス</param>
    ''' <param name="text">描画したい文字列</param>
    ''' <param name="textFont">文字列の描画に使用するフォント定義オブジェクト</param>
    ''' <param name="textColor">文字列の描画に使用する色</param>
    ''' <param name="marginX">AutoSize true時 文字列以外の幅　横に使うよう</param>
    ''' <param name="marginY">AutoSize true時 文字列以外の幅　縦に使うよう</param>
    Public Sub DrawColorTaggedText(ByRef g As Graphics, ByRef text As String, ByRef textFont As Font, textColor As Color, Optional marginX As Integer = 2, Optional marginY As Integer = 2)
        Dim joined As String = text.Replace(vbCrLf, vbNullChar)
        Dim lines() As String = joined.Split(vbNullChar)
        Dim area As RectangleF

        Dim openTag As String = "<color=#"
        Dim closeTag As String = "</color>"
        Dim lastEnd As Integer = 0
        Dim tagStart As Integer = 0

        Dim layout As StringFormat = New StringFormat
        layout.Alignment = StringAlignment.Near
        layout.LineAlignment = StringAlignment.Center

        For i = 0 To UBound(lines)
            area.Location = New PointF(CSng(marginX), CSng(marginY + (2 * i) + (i * textFont.Height)))

            lastEnd = 0
            tagStart = 0
            tagStart = lines(i).IndexOf(openTag)

            If tagStart >= 0 Then
                While tagStart >= 0
                    Dim tagEnd As Integer = lines(i).IndexOf(">", tagStart)
                    Dim colorCode As String = ""
                    If tagEnd >= 0 Then
                        colorCode = lines(i).Substring(tagStart + openTag.Length, tagEnd - (tagStart + openTag.Length))
                    End If
                    Dim closeIndex As Integer = lines(i).IndexOf(closeTag, tagStart)

                    If lastEnd < tagStart Then
                        Dim plainText As String
                        plainText = lines(i).Substring(lastEnd, tagStart - lastEnd)
                        area.Size = g.MeasureString(plainText, textFont, 1000, layout)
                        area.Size = New Size(CInt(area.Size.Width + 2), CInt(area.Size.Height))
                        DrawAlignedText(g, plainText, textFont, area, textColor, StringAlignment.Near, StringAlignment.Center, False)
                        area.Location = New PointF(area.Left + MeasureTextWidth(g, textFont, plainText) + 1, area.Top)
                    End If
                    If tagEnd < closeIndex AndAlso closeIndex < lines(i).Length Then
                        Dim coloredText As String
                        coloredText = lines(i).Substring(tagEnd + 1, closeIndex - tagEnd - 1)
                        Dim tagColor As Color = ColorTranslator.FromHtml("#" + colorCode)
                        area.Size = g.MeasureString(coloredText, textFont, 1000, layout)
                        area.Size = New Size(CInt(area.Size.Width + 2), CInt(area.Size.Height))
                        DrawAlignedText(g, coloredText, textFont, area, tagColor, StringAlignment.Near, StringAlignment.Center, False)
                        area.Location = New PointF(area.Left + MeasureTextWidth(g, textFont, coloredText) + 1, area.Top)
                    Else
                        Exit While
                    End If

                    tagStart = lines(i).IndexOf(openTag, closeIndex)
                    lastEnd = closeIndex + closeTag.Length


                    If tagStart = -1 AndAlso lastEnd < lines(i).Length Then
                        Dim plainText As String
                        plainText = lines(i).Substring(lastEnd, lines(i).Length - lastEnd)
                        area.Size = g.MeasureString(plainText, textFont, 1000, layout)
                        area.Size = New Size(CInt(area.Size.Width + 2), CInt(area.Size.Height))
                        DrawAlignedText(g, plainText, textFont, area, textColor, StringAlignment.Near, StringAlignment.Center, False)
                        area.Location = New PointF(area.Left + MeasureTextWidth(g, textFont, plainText) + 1, area.Top)
                    End If

                End While
            Else
                Dim lineText As String = lines(i)
                area.Size = g.MeasureString(lineText, textFont, 1000, layout)
                area.Size = New Size(CInt(area.Size.Width + 1), CInt(area.Size.Height))

                DrawAlignedText(g, lineText, textFont, area, textColor, StringAlignment.Near, StringAlignment.Center, False)

            End If
        Next

    End Sub
    ''' <summary>バイト配列から画像を作成する</summary>
    ''' <param name="data">画像データ</param>
    ''' <returns>作成した画像</returns>
    Public Function BytesToBitmap(ByRef data() As Byte) As Bitmap
        Dim stream As IO.MemoryStream = New IO.MemoryStream(data)

        Using decoded As Bitmap = New Bitmap(stream)
            BytesToBitmap = New Bitmap(decoded)
            BytesToBitmap.SetResolution(decoded.HorizontalResolution, decoded.VerticalResolution)
        End Using

        stream.Close()
        stream.Dispose()
    End Function

    ''' <summary>文字列の幅を取得する</summary>
    ''' <param name="g">描画に使用するGraphics</param>
    ''' <param name="textFont">描画に使用するフォント</param>
    ''' <param name="text">取得したい文字列</param>
    ''' <returns>文字列の幅</returns>
    Public Function MeasureTextWidth(ByRef g As Graphics, ByRef textFont As Font, text As String) As Single
        Dim ranges() As System.Drawing.CharacterRange = New System.Drawing.CharacterRange() _
                                                    {New System.Drawing.CharacterRange(0, text.Length)}
        Dim layout As StringFormat = New StringFormat()
        layout.SetMeasurableCharacterRanges(ranges)
        Dim regions As Drawing.Region() = _
            g.MeasureCharacterRanges(text, textFont, _
            New Drawing.RectangleF(0, 0, 500, 100), layout)
        Dim bounds As RectangleF = regions(0).GetBounds(g)
        layout.Dispose()
        For Each measured As Drawing.Region In regions
            measured.Dispose()
        Next
        MeasureTextWidth = bounds.Width
    End Function
    ''' <summary>"HH:MM:SS"から"HH時間MM分"形式に変換して返す</summary>
    ''' <param name="time">時刻を表すデータ</param>
    ''' <returns>専用形式にしたデータ</returns>
    Public Function FormatHoursMinutes(ByVal time As String, Optional ByVal padMinutes As Boolean = True) As String
        Dim source As String = time
        Dim parts() As String
        Dim result As String
        parts = source.Split(":"c)
        If UBound(parts) = 2 Then
            If padMinutes = False Then
                result = parts(0) & "時間" & parts(1) & "分"
            Else
                If parts(1).Length = 1 Then
                    result = parts(0) & "時間0" & parts(1) & "分"
                Else
                    result = parts(0) & "時間" & parts(1) & "分"
                End If
            End If
        Else
            result = "無効なデータ"
        End If
        FormatHoursMinutes = result
    End Function
    ''' <summary>指定したファイルをSHA-256でハッシュ化</summary>
    ''' <param name="path">ハッシュ化したいファイル名を含む相対パス</param>
    ''' <returns>ハッシュ値</returns>
    Public Function ComputeFileHash(ByVal path As String) As Byte()
        Dim stream As System.IO.FileStream
        Dim sha As System.Security.Cryptography.SHA256CryptoServiceProvider
        Dim hash As Byte()
        stream = New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        sha = New System.Security.Cryptography.SHA256CryptoServiceProvider()
        Try
            hash = sha.ComputeHash(stream)
        Finally
            stream.Close()
            sha.Clear()
        End Try
        ComputeFileHash = hash
    End Function
    ''' <summary>まとめる物の値を区切り文字でつないで返す</summary>
    ''' <param name="values">まとめる物の配列</param>
    ''' <returns>まとめたデータ</returns>
    Public Function JoinValues(ByVal values() As BoundedCounter, Optional ByVal separator As String = ";") As String
        Dim result As String = ""
        For i = 0 To values.Count - 1
            result = result & CStr(values(i).ReadValue())
            If i < values.Count - 1 Then
                result = result & separator
            End If
        Next
        JoinValues = result
    End Function
    ''' <summary>テキストの末尾に改行して一行を追記する</summary>
    ''' <param name="text">元のテキスト</param>
    ''' <param name="line">追記する行(空なら追記しない)</param>
    ''' <returns>追記したテキスト</returns>
    Public Function AppendLine(ByVal text As String, ByVal line As String) As String
        If line = "" Then Return text
        If text = "" Then Return line
        Return text & vbCrLf & line
    End Function
End Module
