''' <summary>
''' Wraps System.IO calls for text, binary and timestamp access by path. Text is always written in
''' Shift_JIS, and AppendText falls back to WriteText when the target file does not exist yet, so
''' both paths give the same encoding. Each method opens, uses and closes its own stream and keeps
''' no state between calls.
''' </summary>
Public Class FileHelper


#Region "ファイル操作"

  ''' <summary>
  ''' テキストファイルの末尾にテキストを追加する(文字コードshift-jis指定)
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  ''' <param name="text">追加するテキスト</param>
  Public Sub AppendText(ByVal filePath As String, ByVal text As String)

    If System.IO.File.Exists(filePath) Then

      'ファイルが存在する時は文字の追加
      Dim writer As New System.IO.StreamWriter(filePath, _
                                            True, _
                                            System.Text.Encoding.GetEncoding("shift_jis"))
      ' The newline goes before the text, so a new file made by WriteText starts without a blank
      ' line and each later append lands on its own line. For example, "a" followed by an append
      ' of "b" gives "a", a newline, then "b".
      writer.Write(vbNewLine + text)
      writer.Close()

    Else

      'ファイルが無ければ作成する
      WriteText(filePath, text)

    End If

  End Sub

  ''' <summary>
  ''' テキストファイルを作成してテキストを書き込む(文字コードshift-jis指定)
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  ''' <param name="text">書き込むテキスト</param>
  ''' <remarks>作成するファイルのフォルダが存在しない場合はエラーになります</remarks>
  Public Sub WriteText(ByVal filePath As String, ByVal text As String)
    ' Passing False for append truncates an existing file, so this replaces its contents instead
    ' of extending them.
    Dim writer As New System.IO.StreamWriter(filePath, _
                                      False, _
                                      System.Text.Encoding.GetEncoding("shift_jis"))
    writer.Write(text)
    writer.Close()
  End Sub

  ''' <summary>
  ''' ファイルを削除する
  ''' </summary>
  ''' <param name="filePath">パスとファイル名(拡張子含む)</param>
  Public Sub DeleteFile(ByVal filePath As String)
    ' File.Delete does not throw when the file is already absent. It does throw for a missing
    ' folder or a file in use.
    Call System.IO.File.Delete(filePath)
  End Sub

  ''' <summary>
  ''' ファイルの存在を確認する
  ''' </summary>
  ''' <param name="filePath">パスとファイル名(拡張子含む)</param>
  Public Function FileExists(ByVal filePath As String) As Boolean
    Return System.IO.File.Exists(filePath)
  End Function

  ''' <summary>
  ''' フォルダの存在を確認する
  ''' </summary>
  ''' <param name="folderPath">存在を確認したいフォルダのフルパス</param>
  Public Function DirectoryExists(ByVal folderPath As String) As Boolean
    Return System.IO.Directory.Exists(folderPath)
  End Function

 
  ''' <summary>
  ''' 指定したファイルサイズをリターンする
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  ''' <returns>指定したパスのファイルサイズ(Byte)</returns>
  Public Function GetFileLength(ByVal filePath As String) As Long

    ' FileInfo.Length throws FileNotFoundException when the path does not exist, so a FileExists
    ' check belongs before this call.
    Dim info As New System.IO.FileInfo(filePath)
    Dim length As Long = info.Length

    Return length

  End Function

  ''' <summary>
  ''' バイナリファイルの内容をバイト型配列に格納する(ファイルサイズ指定)
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  ''' <param name="size">取得するファイルサイズ</param>
  Public Function ReadBytesRange(ByVal filePath As String, ByVal size As Long) As Byte()
    Dim stream As New System.IO.FileStream(filePath, _
                                   System.IO.FileMode.Open, _
                                   System.IO.FileAccess.Read)
    ' The array holds exactly size bytes, and a size of 0 gives an empty array. If size exceeds
    ' the file length, the unread tail stays zero. A size above Integer.MaxValue overflows when it
    ' is converted for Read.
    Dim buffer((size - 1)) As Byte
    stream.Read(buffer, 0, size)
    stream.Close()
    Return buffer
  End Function

  

  ''' <summary>
  ''' バイナリファイルの内容をバイト型配列に格納する
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  Public Function ReadAllBytes(ByVal filePath As String) As Byte()

    Dim stream As New System.IO.FileStream(filePath, _
                                   System.IO.FileMode.Open, _
                                   System.IO.FileAccess.Read)
    ' The array length follows the stream length, so an empty file gives a zero-length array.
    Dim buffer((stream.Length - 1)) As Byte
    stream.Read(buffer, 0, stream.Length)
    stream.Close()
    Return buffer
  End Function

  ''' <summary>
  ''' バイト型配列の内容をバイナリファイルに書き込む
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  ''' <param name="data">書き込むデータ</param>
  ''' <remarks>作成するファイルのフォルダが存在しない場合はエラーになります</remarks>
  Public Sub WriteAllBytes(ByVal filePath As String, ByVal data() As Byte)

    ' FileMode.Create truncates an existing file before writing, so the file ends up holding
    ' exactly data.
    Dim stream As New System.IO.FileStream(filePath, _
                                   System.IO.FileMode.Create, _
                                   System.IO.FileAccess.Write)
    stream.Write(data, 0, data.Length)
    stream.Close()
  End Sub

  ''' <summary>
  ''' ファイルの作成日時を取得する
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  Public Function GetCreationTime(ByVal filePath As String) As Date

    ' For a path that does not exist, these three time getters return a fixed sentinel value
    ' instead of throwing. All three report local time.
    Dim result As Date = System.IO.File.GetCreationTime(filePath)

    Return result

  End Function

  ''' <summary>
  ''' ファイルの更新日時を取得する
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  Public Function GetLastWriteTime(ByVal filePath As String) As Date

    Dim result As Date = System.IO.File.GetLastWriteTime(filePath)

    Return result

  End Function

  ''' <summary>
  ''' ファイルの最終アクセス日時を取得する
  ''' </summary>
  ''' <param name="filePath">ファイルのフルパス</param>
  Public Function GetLastAccessTime(ByVal filePath As String) As Date

    Dim result As Date = System.IO.File.GetLastAccessTime(filePath)

    Return result

  End Function
#End Region

End Class
