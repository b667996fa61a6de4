''' <summary>
''' The library's example: the image files it is started with become a slideshow, and every other
''' file a list that the buttons play.
''' </summary>
Public Class MediaDemo
    Inherits Form

    Private ReadOnly Slides As New Photo
    Private ReadOnly Player As New VoiceVideo
    Private ReadOnly Status As New Label With {.Dock = DockStyle.Bottom}
    ''' <summary>
    ''' Holds the text of the last Action event so that position updates, which carry no action of
    ''' their own, can show it again.
    ''' </summary>
    Private LastAction As String = ""

    Public Shared Sub Main(ByVal files As String())
        Application.Run(New MediaDemo(files))
    End Sub

    Public Sub New(ByVal files As String())
        Text = "MediaDemo"
        ClientSize = New Size(640, 380)
        Dim photoPanel As New Panel With {.Bounds = New Rectangle(0, 0, 320, 300)}
        Dim videoPanel As New Panel With {.Bounds = New Rectangle(320, 0, 320, 300), .BackColor = Color.Black}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32}
        Controls.AddRange(New Control() {photoPanel, videoPanel, buttons, Status})

        ' Count is read before the add, so effects go by each image's place among the images: the
        ' 1st image gets None, the 2nd Fade, the 3rd FadeOutIn, the 4th FadeIn and the 5th None
        ' again.
        Dim effectsInTurn As PhotoEffect() = {PhotoEffect.None, PhotoEffect.Fade, PhotoEffect.FadeOutIn, PhotoEffect.FadeIn}
        For Each file As String In files
            ' The extension is lower-cased, so "A.JPG" is a slide; a file with any other
            ' extension, or none, goes to the player.
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".png", ".jpg", ".jpeg", ".bmp", ".gif"
                    Slides.Items.Add(New PhotoItem(file, 3, effectsInTurn(Slides.Items.Count Mod 4)))
                Case Else
                    Player.Items.Add(New VoiceVideoFile(file, 100))
            End Select
        Next
        Slides.Owner = photoPanel
        Player.OwnerHandle = videoPanel.Handle.ToInt32()

        AddButton(buttons, "Play", Sub() Player.PlayStart())
        AddButton(buttons, "Pause", Sub() Player.PlayPause())
        AddButton(buttons, "Stop", Sub()
                                       Player.PlayStop()
                                       Slides.PlayStop()
                                   End Sub)
        AddButton(buttons, "Next", Sub() Player.PlayNext())
        AddButton(buttons, "Back", Sub() Player.Backward())
        AddButton(buttons, "Forward", Sub() Player.Foreward())
        AddButton(buttons, "Mute", Sub() Player.Mute())
        AddButton(buttons, "UnMute", Sub() Player.UnMute())

        ' Both events go through OnFormThread because the player can raise them off the form's
        ' thread, where the label must not be touched.
        AddHandler Player.Action, Sub(actionType) OnFormThread(Sub() ShowStatus(actionType.ToString()))
        AddHandler Player.PositionChanged, Sub() OnFormThread(Sub() ShowStatus(LastAction, Player.CurrentPosition & " / " & Player.Duration))
        ' The slideshow starts only once the form is first shown, so it paints onto a visible
        ' panel.
        AddHandler Shown, Sub() Slides.PlayStart()
        AddHandler FormClosing, Sub()
                                    Slides.Dispose()
                                    Player.Dispose()
                                End Sub
    End Sub

    Private Shared Sub AddButton(ByVal buttons As FlowLayoutPanel, ByVal caption As String, ByVal click As Action)
        Dim button As New Button With {.Text = caption, .Width = 72}
        ' The lambda adapts the parameterless Action to Click's (sender, e) signature.
        AddHandler button.Click, Sub() click()
        buttons.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' The player raises its events on its polling thread as well as on this one.
    ''' </summary>
    Private Sub OnFormThread(ByVal update As MethodInvoker)
        ' BeginInvoke needs a window handle, so updates before the form has one or after disposal
        ' are dropped; being asynchronous, it never makes the polling thread wait for the form.
        If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(update)
    End Sub

    Private Sub ShowStatus(ByVal action As String, Optional ByVal position As String = "")
        LastAction = action
        Status.Text = action & "  " & position
    End Sub
End Class
