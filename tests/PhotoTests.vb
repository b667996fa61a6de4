''' <summary>
''' Tests of the Photo slideshow and of the Effects transitions, painted on a real, shown form whose
''' 200x200 panel is the owner. Each test gets a fresh form, panel and Photo from the constructor,
''' and Dispose ends the slideshow, pumps messages briefly, then closes the form. Results are read
''' as pixels from DrawToBitmap of the owner, polled through WaitFor so that the form's messages
''' keep being handled while the test waits. Kept reaches the private _OldImage field by reflection,
''' so renaming that field breaks these tests.
''' </summary>
Public Class PhotoTests
    Implements IDisposable
    Private ReadOnly Screen As New Form With {.ClientSize = New Size(200, 200)}
    Private ReadOnly Owner As New Panel With {.Size = New Size(200, 200)}
    Private ReadOnly Slides As New Photo

    Public Sub New()
        Screen.Controls.Add(Owner)
        Screen.Show()
        ' Lets the form and panel handle their show and paint messages before a test begins.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Slides.Dispose()
        ' A condition that never holds makes WaitFor simply pump messages for the full 0.3 s.
        WaitFor(Function() False, 0.3)
        Screen.Dispose()
    End Sub

    ''' <summary>
    ''' What the owner paints now.
    ''' </summary>
    Private Function Painted() As Bitmap
        Dim shot As New Bitmap(Owner.Width, Owner.Height)
        Owner.DrawToBitmap(shot, New Rectangle(0, 0, Owner.Width, Owner.Height))
        Return shot
    End Function

    Private Shared Function Shows(ByVal shot As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal fill As Color) As Boolean
        ' ARGB values are compared because Color equality also compares names, so GetPixel's
        ' result would never equal Color.Red with =.
        Return shot.GetPixel(x, y).ToArgb() = fill.ToArgb()
    End Function

    ''' <summary>
    ''' The image that the slideshow keeps as the start of its next transition.
    ''' </summary>
    Private Function Kept() As Bitmap
        Return GetType(Photo).GetField("_OldImage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Slides)
    End Function

    Private Shared Function Disposed(ByVal image As Bitmap) As Boolean
        Try
            ' Reading Width of a disposed Bitmap throws ArgumentException in GDI+, which is the
            ' sign of disposal here.
            Return image.Width = 0
        Catch ex As ArgumentException
            Return True
        End Try
    End Function

    <Fact>
    Public Sub SlideshowFitsAndCentresEachImageInTurn()
        Slides.Owner = Owner
        Slides.Items.Add(New PhotoItem(MakePng("wide.png", 400, 200, Color.Red), 1))
        Slides.Items.Add(New PhotoItem(MakePng("tall.png", 50, 100, Color.Blue), 1))
        ' The third item names a missing file, so the show must pass it over.
        Slides.Items.Add(New PhotoItem(Path.Combine(Path.GetTempPath(), "no-such-file.png"), 1, PhotoEffect.Fade))
        Assert.True(Slides.PlayStart())
        ' 400x200 in 200x200 is drawn 200x100 at (0, 50).
        Assert.True(WaitFor(Function() Shows(Painted(), 100, 60, Color.Red), 2))
        Assert.True(WaitFor(Function() Kept() IsNot Nothing, 1))
        ' The red slide is captured while it is kept, so the test can later check that it gets
        ' disposed.
        Dim wide As Bitmap = Kept()
        Dim shot As Bitmap = Painted()
        ' Rows 50 to 149 hold the image, so y = 140 is red and y = 40 and y = 160 lie in the bare
        ' margins.
        Assert.True(Shows(shot, 100, 140, Color.Red))
        Assert.False(Shows(shot, 100, 40, Color.Red) Or Shows(shot, 100, 160, Color.Red))
        ' 50x100 in 200x200 is drawn 100x200 at (50, 0).
        Assert.True(WaitFor(Function() Shows(Painted(), 60, 100, Color.Blue), 3))
        shot = Painted()
        ' Scale is min(200/50, 200/100) = 2, so columns 50 to 149 are blue; x = 140 is inside, x =
        ' 40 and x = 160 outside.
        Assert.True(Shows(shot, 140, 100, Color.Blue))
        Assert.False(Shows(shot, 40, 100, Color.Blue) Or Shows(shot, 160, 100, Color.Blue))
        ' The slide before is disposed; the missing file is passed over and the show goes on.
        Assert.True(WaitFor(Function() Disposed(wide), 1))
        ' Red coming back shows that the list wrapped to its start after skipping the missing
        ' third item.
        Assert.True(WaitFor(Function() Shows(Painted(), 100, 60, Color.Red), 4))
    End Sub

    <Fact>
    Public Sub PlayStopEndsTheSlideshow()
        Slides.Owner = Owner
        Slides.Items.Add(New PhotoItem(MakePng("stop.png", 200, 200, Color.Red), 1))
        Slides.PlayStart()
        Assert.True(WaitFor(Function() Slides.ISPlaying, 2))
        Assert.True(Slides.PlayStop())
        Assert.False(Slides.ISPlaying)
        ' Waiting longer than the slide's time checks that no later step restarts the show or
        ' repaints the red slide.
        WaitFor(Function() False, 1.5)
        Assert.False(Slides.ISPlaying)
        Assert.False(Shows(Painted(), 100, 100, Color.Red))
    End Sub

    <Fact>
    Public Sub EmptyListDoesNotStart()
        Assert.False(Slides.PlayStart())
        ' A list set to Nothing must give False like an empty one, not throw.
        Slides.Items = Nothing
        Assert.False(Slides.PlayStart())
    End Sub

    ''' <summary>
    ''' Runs a transition from red to blue on the owner and returns the centre of each frame it paints.
    ''' </summary>
    Private Function Frames(ByVal transition As Action(Of Effects, Bitmap, Bitmap)) As List(Of Color)
        Dim effect As New Effects
        Dim centres As New List(Of Color)
        Dim frame As Bitmap = Nothing
        ' In a single-line If both statements after Then are conditional, so only frames painted
        ' while the effect holds a current image are recorded, and the last one is kept to check
        ' that it is disposed.
        AddHandler Owner.Paint, Sub(sender, e) If effect.CurrentImage IsNot Nothing Then frame = effect.CurrentImage : centres.Add(frame.GetPixel(100, 100))
        transition(effect, Filled(100, 100, Color.Red), Filled(100, 100, Color.Blue))
        ' These asserts need the transition to have painted all frames and released its last image
        ' before it returns.
        Assert.Null(effect.CurrentImage)
        Assert.True(Disposed(frame))
        Return centres
    End Function

    <Fact>
    Public Sub FadeBlendsOldAndNew()
        Dim centres As List(Of Color) = Frames(Sub(effect, last, current) effect.EffectFade(last, current, Owner))
        ' Eleven frames running from pure red at frame 0 through a blend at frame 5 to pure blue
        ' at frame 10.
        Assert.Equal(11, centres.Count)
        Assert.Equal(Color.Red.ToArgb(), centres(0).ToArgb())
        Assert.True(centres(5).R > 0 And centres(5).B > 0)
        Assert.Equal(Color.Blue.ToArgb(), centres(10).ToArgb())
    End Sub

    <Fact>
    Public Sub FadeOutInFadesTheOldOutBeforeTheNew()
        Dim centres As List(Of Color) = Frames(Sub(effect, last, current) effect.EffectFadeOutIn(last, current, Owner))
        ' Frames 0 to 9 show fading red with no blue, frame 10 is fully transparent, and frames 11
        ' to 21 carry no red and end on pure blue.
        Assert.Equal(22, centres.Count)
        Assert.All(centres.GetRange(0, 10), Sub(c) Assert.True(c.R > 0 And c.B = 0))
        Assert.Equal(0, centres(10).A)
        Assert.All(centres.GetRange(11, 11), Sub(c) Assert.True(c.R = 0))
        Assert.Equal(Color.Blue.ToArgb(), centres(21).ToArgb())
    End Sub

    <Fact>
    Public Sub FadeInKeepsTheOldOpaqueUnderTheNew()
        Dim centres As List(Of Color) = Frames(Sub(effect, last, current) effect.EffectFadeIn(last, current, Owner))
        Assert.Equal(11, centres.Count)
        ' Alpha is 255 in every frame because the old image stays opaque under the new.
        Assert.All(centres, Sub(c) Assert.Equal(255, c.A))
        Assert.True(centres(5).R > 0 And centres(5).B > 0)
        Assert.Equal(Color.Blue.ToArgb(), centres(10).ToArgb())
    End Sub
End Class
