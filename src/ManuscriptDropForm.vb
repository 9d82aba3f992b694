''' <summary>
''' Takes a file dropped onto the dialog and, when confirmed, turns its hash into a row of numbers
''' passed to SetDecipherData and grants one yellow ticket. DragEnter accepts only file drops, and
''' DragDrop keeps the first dropped path, shows it and enables OK. StartDecipher then runs
''' DecipherManuscript on that path.
''' </summary>
Public Class ManuscriptDropForm
    Inherits MessageDialog

    '古文書が入っている場所を格納
    Private manuscriptPath As String = ""

    '古文書を解読する
    Private Sub DecipherManuscript(ByVal path As String)
        ' Field 0 holds a count chosen by file size band (up to 1,000,000 bytes, up to
        ' 100,000,000, or larger) plus Seed Mod 3. Hash bytes are summed onto zstart, and after
        ' each group the sum becomes the next field as (sum Mod 500) + 1 and resets. The first
        ' group has zpoint + 1 bytes and later ones zpoint, since y restarts at 1: zstart 100,
        ' zpoint 2 and bytes 10, 20, 30 give 161. A trailing partial group is dropped, and at most
        ' 20 fields are written.
        Dim zfile As Byte() = Helpers.ComputeFileHash(path)
        Dim zvalue As SortableRow
        Dim zbase As Integer
        Const zmin As Integer = 1
        Const zmax As Integer = 500
        Dim zstart As Integer = Helpers.NextRandom(zmin, zmax)
        Dim zline As Integer = 0
        Dim zpoint As Integer = Helpers.NextRandom(2, 6) '要素を区切る点数(2点~6点)

        '初期化
        zbase = zstart
        '要素の数を初期化
        Dim y As Integer
        Dim x As Integer
        zvalue = New SortableRow(20)
        Dim fsize As Long = Globals.Files.GetFileLength(path)

        If fsize <= 1000000 Then
            '小さなデータは要素を少なく
            x = Helpers.NextRandom(2, 3)
        ElseIf fsize <= 100000000 Then
            x = Helpers.NextRandom(4, 6)
        Else
            x = Helpers.NextRandom(7, 10)
        End If

        '更にシード値で要素数を加算
        x += Globals.Trophies.Seed Mod 3
        '上限数を設定
        zvalue.SetText(0, CType(x, String))

        'データを分割
        For Each b As Byte In zfile
            zbase += b

            If zpoint <= y Then
                zline += 1
                zvalue.SetText(zline, CType((zbase Mod zmax) + 1, String))

                '初期化
                zbase = zstart
                y = 1
                zpoint = Helpers.NextRandom(2, 6)
            Else
                y += 1
            End If

            '要素数上限に達した場合、ループを抜ける
            If zline >= 20 Then
                Exit For
            End If
        Next

        Globals.Monsters.SetDecipherData(zvalue)
    End Sub

    Public Sub New(ByVal formLocation As Point, ByVal formSize As Size, Optional ByVal buttonText As String = "閉じる")
        MyBase.New(formLocation, formSize, buttonText)

        Me.OkButtonEnabled = False

        'ドラッグアンドドロップ可能にする
        Me.AllowPictureDrop = True
        Me.DrawCaption("古文書(ファイル)をここにドロップしてください" & vbCrLf & "巨大な古文書は解読に時間がかかります", 50, 500, 600, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)
    End Sub

    '古文書読み込み処理を開始
    Private Sub StartDecipher() Handles MyBase.Confirmed
        Me.DecipherManuscript(Me.manuscriptPath)
        Globals.Trophies.AdjustTicket(GameSession.TicketColor.Yellow, 1)
    End Sub

    'ドラッグアンドドロップによる古文書の読み込み
    Private Sub Manuscript_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles MyBase.DragDrop
        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
        ' Only the first dropped file is used.
        Me.manuscriptPath = files(0)
        Me.DrawCaption("古文書の場所 : " & Me.manuscriptPath, 100, 100, 600, 200, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        Me.DisplayPicture.Refresh()
        Me.OkButtonEnabled = True
    End Sub

    Private Sub Manuscript_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles MyBase.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
End Class
