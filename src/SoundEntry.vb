''' <summary>
''' Wraps one sound loaded into a SoundTools channel. The constructor uses the Ogg loader for Music
''' and the byte loader for Effect. Play loops Music, and for Effect it sets the volume and plays
''' the sound once.
''' </summary>
Public Class SoundEntry

  Private myiChanel As Integer
  Private mystrFilename As String


  Public Enum SoundKind
    Music = 1
    Effect = 2
  End Enum

  Private myeType As SoundKind

  Public ReadOnly Property Name() As String
    Get
      Return Me.mystrFilename
    End Get
  End Property

  Public ReadOnly Property Handle() As Integer
    Get
      Return Me.myiChanel
    End Get
  End Property

  Public ReadOnly Property Kind() As SoundKind
    Get
      Return Me.myeType
    End Get
  End Property

  Public Sub New(ByVal soundName As String, ByVal channel As Integer, ByRef data As Byte(), ByVal entryKind As SoundKind, Optional ByVal oggOption As Integer = 0)

    mystrFilename = soundName
    myiChanel = channel

    myeType = entryKind

    If Me.myeType = SoundKind.Music Then

      ' Only data(0) is passed, so an empty array throws IndexOutOfRangeException before anything
      ' loads.
      Call SoundTools.STReadOggBytes(Me.myiChanel, data(0), oggOption, 0)

    Else

      Call SoundTools.STReadBytes(Me.myiChanel, data(0), 2)

    End If

  End Sub

  ''' <summary>
  ''' 再生する(BGMはループ再生、ＳＥは音量を設定して一回だけ再生)
  ''' </summary>
  ''' <param name="volume">ＳＥの音量(BGMの音量は呼び出し側で設定済み)</param>
  Public Sub Play(ByVal volume As Integer)

    ' The volume argument is ignored for Music, and SoundManager sets the music volume before
    ' calling Play.
    If Me.myeType = SoundKind.Music Then

      'ループ再生
      Call SoundTools.STLoop(Me.myiChanel)

    Else

      'ＳＥはループ指定なし
      Call SoundTools.STSetVolume(Me.myiChanel, volume)
      Call SoundTools.STPlay(Me.myiChanel)

    End If

  End Sub

End Class
