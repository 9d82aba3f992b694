Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program the way its own start does: a MainForm whose Load (initSystem) creates the
''' globals and loads the shipped title, game data, pictures and sounds. Under the test host,
''' Application.StartupPath is the test platform's folder, so the shipped Data folder and a fresh
''' Save folder are linked there first. The program's modal message boxes (MessageForm) are
''' answered by a timer, as a player would: Answer says yes or no, Dialogs counts them.
''' </summary>
Public Class GameFixture
    Implements IDisposable

    Public ReadOnly Main As MainForm
    Public Answer As Boolean = True
    Public Dialogs As Integer
    ''' <summary>Set by a test to work a modal screen other than a MessageForm (pick a row, press OK).</summary>
    Public OnDialog As Action(Of Form)
    Private WithEvents answerer As New Timer With {.Interval = 50}

    Public Sub New()
        Dim startup As String = Application.StartupPath
        Link(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"), IO.Path.Combine(startup, "Data"))
        Dim saves As String = IO.Path.Combine(IO.Path.GetTempPath(), "game-tests-save-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(saves)
        Link(saves, IO.Path.Combine(startup, "Save"))
        answerer.Start()
        Main = New MainForm()
        Main.Show()
        Application.DoEvents()
    End Sub

    Private Shared Sub Link(ByVal target As String, ByVal linkPath As String)
        Using p As Process = Process.Start(New ProcessStartInfo("ln", "-sfn """ & target & """ """ & linkPath & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    Private Sub AnswerDialog() Handles answerer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Modal AndAlso f.Visible Then
                Dialogs += 1
                If TypeOf f Is MessageForm Then
                    f.DialogResult = If(Answer, DialogResult.OK, DialogResult.Cancel)
                ElseIf OnDialog IsNot Nothing Then
                    Dim work As Action(Of Form) = OnDialog
                    OnDialog = Nothing
                    work(f)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A field of one of the program's objects, declared anywhere up its class chain (a WithEvents
    ''' field is kept as _name); Nothing when there is none.
    ''' </summary>
    Private Shared Function Field(ByVal target As Object, ByVal name As String) As FieldInfo
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly
        Dim t As Type = target.GetType()
        Do Until t Is Nothing
            Dim f As FieldInfo = If(t.GetField(name, flags), t.GetField("_" & name, flags))
            If f IsNot Nothing Then Return f
            t = t.BaseType
        Loop
        Return Nothing
    End Function

    Public Shared Function Member(ByVal target As Object, ByVal name As String) As Object
        Dim f As FieldInfo = Field(target, name)
        Return If(f Is Nothing, Nothing, f.GetValue(target))
    End Function

    Public Shared Sub SetMember(ByVal target As Object, ByVal name As String, ByVal value As Object)
        Field(target, name).SetValue(target, value)
    End Sub

    ''' <summary>Calls a handler of one of the program's screens, as its control's event does.</summary>
    Public Shared Function Run(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length).Invoke(target, args)
    End Function

    Public ReadOnly Property Screen(ByVal name As String) As Object
        Get
            Return Member(Main, name)
        End Get
    End Property

    ''' <summary>The tower's main screen.</summary>
    Public ReadOnly Property Tower As Object
        Get
            Return Member(Main, "m_cMain")
        End Get
    End Property

    ''' <summary>
    ''' The new-game screen as a player fills it: hover and click a monster (1 火 .. 4 土), pick a
    ''' starting bonus (0..4), type the names and press 決定. The opening story is skipped (Answer).
    ''' </summary>
    Public Sub NewGame(Optional ByVal element As Integer = 1, Optional ByVal bonus As Integer = 0,
                       Optional ByVal playerName As String = "テスト", Optional ByVal monsterName As String = "ヒノコ")
        Dim form As Object = Screen("m_cGameInit")
        Run(form, "ShowScreen")
        If element > 0 Then
            Run(form, "DrawMonster", element)
            Run(form, "SelectDice", element)
        End If
        SetMember(form, "select_starteq", bonus)
        CType(Member(form, "cName"), TextBox).Text = playerName
        CType(Member(form, "cMonName"), TextBox).Text = monsterName
        Answer = False
        Run(form, "cFinish_Click")
        Answer = True
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Stop()
        Main.Dispose()
    End Sub
End Class

<CollectionDefinition("game")>
Public Class GameCollection
    Implements ICollectionFixture(Of GameFixture)
End Class
