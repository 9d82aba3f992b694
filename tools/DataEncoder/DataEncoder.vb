''' <summary>
''' Build step: reads the readable game data (UTF-8, sections split by ";"), makes its line ends CRLF,
''' and writes it as UTF-16 encoded with the program's own Helpers.EncodeWithKey and the given key,
''' the form TrialDataLoader.LoadGameData reads. Arguments: source, destination, key.
''' </summary>
Module DataEncoder
    Sub Main(ByVal args() As String)
        Dim text As String = System.IO.File.ReadAllText(args(0), System.Text.Encoding.UTF8)
        text = text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes(text)
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(args(1))))
        System.IO.File.WriteAllBytes(args(1), Helpers.EncodeWithKey(plain, args(2)))
    End Sub
End Module
