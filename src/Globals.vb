''' <summary>
''' Holds the instances and constants shared across the program, and builds the header layout of
''' every named table on Table. BuildGameDataTables selects each table name with SetCurrentName and
''' then appends that table's headers in sequence, so a header's position in its block follows its
''' place in the code. Image headers take their bitmaps from Images, so Images must be filled and
''' Table assigned before the build runs. A key missing from Images yields a blank 1×1 bitmap rather
''' than an error. ImageCache writes its low-resolution log through Files, so Files needs a value
''' before images are added with logging on.
''' </summary>
Module Globals

#Region "デフォルトインスタンスモジュール変数"


  ''' <summary>
  ''' Images supplies every bitmap that BuildGameDataTables passes to Table. If Images is still
  ''' Nothing when the build starts, the first GetImage call throws NullReferenceException.
  ''' </summary>
  Public Images As ImageCache


  ''' <summary>
  ''' 音管理クラス
  ''' </summary>
  Public Sounds As SoundManager

  ''' <summary>
  ''' ファイル操作
  ''' </summary>
  Public Files As FileHelper

  ''' <summary>
  ''' Thumbnails is a second, independent ImageCache, so keys added to it cannot be seen through
  ''' Images and the other way round.
  ''' </summary>
  Public Thumbnails As ImageCache

  Public Items As CreatureRoster

  Public Monsters As GameDataStore
  Public Trophies As GameSession

  Public Storage As RecordRepository

  ''' <summary>
  ''' Table receives every call in BuildGameDataTables and must hold an instance before that method
  ''' runs.
  ''' </summary>
  Public Table As HeaderCollection

  Public Config As MainForm

  Public Effects As SettingsStore

  Public Localizer As BoundedCounter

#End Region

#Region "定数、マクロ、列挙型"

  Public Const TrialTitle As String = "体験版　魔術師の塔"
  Public Const Title As String = "魔術師の塔"

  ''' <summary>
  ''' プロジェクト識別名
  ''' </summary>  
  Public Const ProductId As String = "mgct"

  ''' <summary>
  ''' データ初期化時の規定キー（不可侵）
  ''' </summary>
  Public Const MainTabName As String = "メイン"


#End Region

  ''' <summary>
  ''' Takes no arguments and returns nothing. All of its effect goes through Table, and every bitmap
  ''' it passes comes from Images.GetImage, which returns a fresh 1×1 bitmap for an unknown key.
  ''' </summary>
  Public Sub BuildGameDataTables()


#Region "引数を逐次入力"

    ' With evaluates Table once, so replacing Table partway through would not redirect the
    ' remaining calls.
    With Table

      ' The "check" bitmap is fetched once here, before any table name is set. If that key is
      ' absent from Images, a blank 1×1 bitmap is passed instead.
      Call .SetDefaultImage(Images.GetImage("check"), 20)

      'ゲームデータ
      Call .SetCurrentName("ゲームデータ")
      ' Every table whose name ends in 一覧, plus 技表示 and 戦闘履歴, starts without AddCheckHeader. All
      ' the other tables start with it, as this one does.
      Call .AddCheckHeader()
      ' The first text header has an empty title and width 25. The text widths in this block total
      ' 875 (25+140+180+70×3+160×2), not counting the check header, which takes no width argument.
      Call .AddTextHeader("", 25, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("プレイヤー名", 140, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("王国暦", 180, System.Drawing.StringAlignment.Center)
      ' Amounts and counts here use Far alignment while titles use Center. Most blocks below
      ' follow the same split, except that AddNumericHeader columns are centered.
      Call .AddTextHeader("資金", 70, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("育成数", 70, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("塔建設", 70, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("記録日時", 160, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("プレイ時間", 160, System.Drawing.StringAlignment.Far)


      '研究
      Call .SetCurrentName("研究")
      Call .AddCheckHeader()

      Call .AddTextHeader("マテリアル名", 140, System.Drawing.StringAlignment.Center)
      ' An image header takes a bitmap from Images, two alignments and a trailing value. Every 素材
      ' image header in this method passes 5 and every ランク image header passes 6, so a change to
      ' one should be matched in the others.
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("数量", 40, System.Drawing.StringAlignment.Far)
      ' 研究値 uses AddNumericHeader rather than AddTextHeader. In this method that call is used only
      ' for the titles 研究値 and 経験値, both centered.
      Call .AddNumericHeader("研究値", 50, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("効果1", 100, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("効果2", 100, System.Drawing.StringAlignment.Center)

      ' AddMarkerHeader takes only a title, with no width or alignment, and closes this block.
      Call .AddMarkerHeader("ID")


      '装備購入
      Call .SetCurrentName("装備購入")
      Call .AddCheckHeader()
      Call .AddTextHeader("アイテム名", 140, System.Drawing.StringAlignment.Center)

      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("錬金", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("素材", 50, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      
      '装備選択
      Call .SetCurrentName("装備選択")
      Call .AddCheckHeader()
      Call .AddTextHeader("アイテム名", 140, System.Drawing.StringAlignment.Center)

      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("会心", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("錬金", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("値段", 50, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      '錬金装備
      Call .SetCurrentName("錬金装備")
      Call .AddCheckHeader()
      Call .AddTextHeader("アイテム名", 140, System.Drawing.StringAlignment.Center)

      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("会心", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("錬金", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("素材", 50, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")


      'チケット
      Call .SetCurrentName("チケット")
      Call .AddCheckHeader()

      Call .AddTextHeader("交換品目", 200, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("必要チケット", 200, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")


      'コア
      Call .SetCurrentName("コア")
      Call .AddCheckHeader()

      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)

      Call .AddNumericHeader("経験値", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("必要チケット", 200, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")


      'モンスター作成
      Call .SetCurrentName("モンスター作成")
      Call .AddCheckHeader()

      Call .AddTextHeader("モンスター名", 120, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("体力", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回避", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔攻", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")


      'アビリティ
      Call .SetCurrentName("アビリティ")
      Call .AddCheckHeader()

      Call .AddTextHeader("アビリティ", 120, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("必要pt", 60, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("効果", 300, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")

      'トロフィ一覧
      Call .SetCurrentName("トロフィ一覧")
      Call .AddTextHeader("No.", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("トロフィ名", 150, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("獲得日1", 150, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("獲得日2", 160, System.Drawing.StringAlignment.Center)
      Call .AddMarkerHeader("ID")


      'アビリティ一覧
      Call .SetCurrentName("アビリティ一覧")

      Call .AddTextHeader("アビリティ", 120, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("効果", 300, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")

      'マテリアル一覧
      Call .SetCurrentName("マテリアル一覧")
      Call .AddTextHeader("マテリアル名", 140, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)
      Call .AddTextHeader("数量", 40, System.Drawing.StringAlignment.Far)
      Call .AddNumericHeader("研究値", 50, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("効果1", 100, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("効果2", 100, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("発見エリア", 140, System.Drawing.StringAlignment.Center)
      Call .AddMarkerHeader("ID")

      '装備一覧
      Call .SetCurrentName("装備一覧")
      Call .AddTextHeader("アイテム名", 140, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("会心", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("錬金", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("値段", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("所有", 100, System.Drawing.StringAlignment.Center)
      Call .AddMarkerHeader("ID")


      'コア一覧
      Call .SetCurrentName("コア一覧")

      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)
      Call .AddNumericHeader("経験値", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("所有", 150, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")


      'モンスター一覧
      Call .SetCurrentName("モンスター一覧")
      Call .AddTextHeader("モンスター名", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("体力", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回避", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔攻", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("敏捷", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("作成数", 60, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")


      '技一覧
      Call .SetCurrentName("技一覧")

      Call .AddTextHeader("技名", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("威力", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回数", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("会心", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("技Lv", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("グループ", 80, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")


      '大会一覧
      Call .SetCurrentName("大会一覧")

      Call .AddTextHeader("大会名", 140, System.Drawing.StringAlignment.Center)

      Call .AddImageHeader("級", 20, Images.GetImage("ランク"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 6)

      Call .AddTextHeader("月", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("週", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("賞金", 60, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("条件", 160, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("優勝数", 60, System.Drawing.StringAlignment.Far)
      Call .AddMarkerHeader("ID")


      '探索一覧
      Call .SetCurrentName("探索一覧")

      Call .AddTextHeader("探索地名", 150, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("期間", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("無属性", 60, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("火属性", 60, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("水属性", 60, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("風属性", 60, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("土属性", 60, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("条件", 120, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")

      'アルバイト
      Call .SetCurrentName("アルバイト")
      Call .AddCheckHeader()

      Call .AddTextHeader("バイト名", 120, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("バイト代", 80, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      '探索
      Call .SetCurrentName("探索")
      Call .AddCheckHeader()

      Call .AddTextHeader("探索エリア", 120, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("期間", 60, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      '施設設置
      Call .SetCurrentName("施設設置")
      Call .AddCheckHeader()

      Call .AddTextHeader("施設名", 140, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)


      Call .AddTextHeader("素材", 50, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("維持費", 50, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("効果", 300, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")

      '道場
      Call .SetCurrentName("道場")
      Call .AddCheckHeader()


      Call .AddTextHeader("技名", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("威力", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("会心", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回数", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("成功率", 60, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("+回数", 60, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("期間", 50, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      '特訓
      Call .SetCurrentName("特訓")
      Call .AddCheckHeader()


      Call .AddTextHeader("技名", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("威力", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("会心", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回数", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("成功率", 60, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("期間", 50, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      '加工装置
      Call .SetCurrentName("加工装置")
      Call .AddCheckHeader()

      'プレイヤー用
      Call .AddTextHeader("マテリアル名", 140, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)
      Call .AddTextHeader("数量", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("効果1", 100, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("効果2", 100, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("素材", 100, System.Drawing.StringAlignment.Far)


      Call .AddMarkerHeader("ID")

      '餌
      Call .SetCurrentName("えさ")
      Call .AddCheckHeader()

      Call .AddTextHeader("えさ", 100, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("値段", 80, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      'アイテム装着処理用
      Call .SetCurrentName("アイテム装備")
      Call .AddCheckHeader()

      Call .AddTextHeader("アイテム名", 140, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)

      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("会心", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("Lv", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("錬金", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("値段", 50, System.Drawing.StringAlignment.Far)
      Call .AddMarkerHeader("ID")


      '技選択
      Call .SetCurrentName("技選択")
      Call .AddCheckHeader()

      Call .AddTextHeader("技名", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("威力", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回数", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("会心", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("技Lv", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("グループ", 80, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")

      '技　閲覧（説明）用
      Call .SetCurrentName("技表示")

      Call .AddTextHeader("技名", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("属性", 20, Images.GetImage("素材"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 5)

      Call .AddTextHeader("威力", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回数", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("会心", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("対象", 60, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("技Lv", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("グループ", 80, System.Drawing.StringAlignment.Center)

      Call .AddMarkerHeader("ID")




      '戦闘履歴
      Call .SetCurrentName("戦闘履歴")

      Call .AddTextHeader("日付", 130, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("大会名", 140, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("級", 20, Images.GetImage("ランク"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 6)
      Call .AddTextHeader("結果", 100, System.Drawing.StringAlignment.Center)


      '殿堂入り
      Call .SetCurrentName("殿堂入りモンスター一覧")

      Call .AddTextHeader("名前", 120, System.Drawing.StringAlignment.Center)
      Call .AddImageHeader("級", 20, Images.GetImage("ランク"), System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center, 6)

      Call .AddTextHeader("Lv", 30, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("体力", 50, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("攻撃", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("防御", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("命中", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("回避", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔攻", 40, System.Drawing.StringAlignment.Far)
      Call .AddTextHeader("魔防", 40, System.Drawing.StringAlignment.Far)

      Call .AddTextHeader("敏捷", 40, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      '捜索隊モード
      Call .SetCurrentName("捜索隊")
      Call .AddCheckHeader()

      Call .AddTextHeader("編成数", 120, System.Drawing.StringAlignment.Center)
      Call .AddTextHeader("費用", 100, System.Drawing.StringAlignment.Far)

      Call .AddMarkerHeader("ID")

      

    End With

#End Region

  End Sub

End Module
