''' <summary>
''' Keeps every loaded SoundEntry in a Collection keyed by name, assigns channel numbers from the
''' collection count, and plays sounds by name with separate music and effect volumes. Before new
''' music plays, the music entry reported as playing is stopped and the new name is recorded. A
''' volume of 0 suppresses playback of that kind.
''' </summary>
Public Class SoundManager

#Region "音楽停止・再生・再生位置"

  'サウンドハンドル管理
  Private mycolSounds As New Collection

  Private myiEffectVolume As Integer = 50  '効果音量
    Public Property EffectVolume() As Integer
        Get
            Return Me.myiEffectVolume

        End Get
        Set(ByVal value As Integer)
            Me.myiEffectVolume = value
        End Set
    End Property


  Private myiMusicVolume As Integer = 50 'ボリューム
    Public Property MusicVolume() As Integer
        Get
            Return Me.myiMusicVolume

        End Get
        Set(ByVal value As Integer)
            ' Setting MusicVolume pushes the new value to every Music channel at once.
            ' EffectVolume is only read when an effect plays next.
            Me.myiMusicVolume = value


            'BGM
            For Each objVoice As SoundEntry In Me.mycolSounds
                If objVoice.Kind = SoundEntry.SoundKind.Music Then

                    Call SoundTools.STSetVolume(objVoice.Handle, myiMusicVolume)
                    
                End If
            Next

        End Set
    End Property

  ''' <summary>
  ''' 現在再生中のサウンドを停止する
  ''' </summary>
  Public Sub StopMusic()
    For Each objVoice As SoundEntry In Me.mycolSounds
      If objVoice.Kind = SoundEntry.SoundKind.Music Then
        ' STNumPlaying must return exactly 1 for a channel to be stopped. The loop exits after the
        ' first music channel it stops, so at most one is stopped per call.
        If SoundTools.STNumPlaying(objVoice.Handle) = 1 Then
          SoundTools.STStop(objVoice.Handle, 0)
          mystrCurrentMusic = ""
          Exit For
        End If
      End If
    Next
  End Sub

  Public Function IsPlaying(ByVal soundName As String) As Boolean
    Dim playing As Boolean = False

    Try
      ' A missing name throws inside the Collection lookup and is reported as not playing.
      Dim objVoice As SoundEntry = Me.mycolSounds(soundName)
      If SoundTools.STNumPlaying(objVoice.Handle) = 1 Then
        playing = True
      End If

    Catch

    End Try

    Return playing
  End Function

  Private mystrCurrentMusic As String

  ''' <summary>
  ''' コレクションから音楽を検索し、設定された音量で再生します
  ''' </summary>
  ''' <param name="soundName">再生する音楽名</param>
  Public Sub Play(ByVal soundName As String)

    '再生音楽ブランク指定時は何もしない

    If soundName = "" Then
      Exit Sub
    End If


    Dim found As Boolean = False


    For Each oSound As SoundEntry In Me.mycolSounds

      Dim oVoice As SoundEntry
      oVoice = oSound

      If oVoice.Name = soundName Then

        found = True

        If oVoice.Kind = SoundEntry.SoundKind.Music Then

          ' When the music volume is 0 or below, the request is dropped and the current music
          ' keeps playing.
          If myiMusicVolume > 0 Then

            '再生中に他のBGMを停止
            StopMusic()

            '音量設定
            Call SoundTools.STSetVolume(oVoice.Handle, myiMusicVolume)

            'ループ再生
            Call oVoice.Play(myiEffectVolume)

            '音楽名称を保持
            mystrCurrentMusic = oVoice.Name

            Exit Sub

          End If

          Exit Sub

        Else

          'ＳＥはループ指定なし

          If myiEffectVolume > 0 Then
            Call oVoice.Play(myiEffectVolume)
          End If

          Exit Sub

        End If

      End If

      oVoice = Nothing

    Next

  End Sub

  Public Function AddSound(ByVal soundName As String, ByRef data As Byte(), _
                     ByVal kind As SoundEntry.SoundKind, Optional ByVal oggOption As Integer = 0)

    AddSound = False


    Try

      ' The channel is Count + 1, so the first sound gets 1 and the nth gets n. A duplicate name
      ' makes Add throw and AddSound return False, but the entry has already been built and its
      ' data loaded on that channel.
      Dim obj As New SoundEntry(soundName, Me.mycolSounds.Count + 1, data, kind, oggOption)

      mycolSounds.Add(obj, soundName)


      AddSound = True


    Catch ex As Exception

    End Try


  End Function

#End Region

End Class
