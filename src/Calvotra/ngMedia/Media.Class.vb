Imports System
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging


Namespace Calvotra.ngMedia
''' <summary>
''' One slide holds its image file, its display seconds and its transition.
''' </summary>
Public Class PhotoItem
    ''' <summary>
    ''' Full path to image file.
    ''' </summary>
    Public Property FileName As String = ""
    ''' <summary>
    ''' Image delay Time in Second.
    ''' </summary>
    Public Property TimeOut As Integer = 30
    ''' <summary>
    ''' Changing effect to image on display.
    ''' </summary>
    Public Property Effect As PhotoEffect = PhotoEffect.None
    Public Sub New()

    End Sub
    Public Sub New(ByVal tFileName As String, ByVal tTimeOut As Integer)
        FileName = tFileName
        TimeOut = tTimeOut
    End Sub
    Public Sub New(ByVal tFileName As String, ByVal tTimeOut As Integer, ByVal tEffect As PhotoEffect)
        FileName = tFileName
        TimeOut = tTimeOut
        Effect = tEffect
    End Sub

End Class
Public Class Photo
    Implements IDisposable
    ''' <summary>
    ''' Image List For findency effect.
    ''' </summary>
    Public Property Items As New List(Of PhotoItem)
    Private _Owner As Control
    Public Property Owner As Object
        Get
            Return _Owner
        End Get
        Set(ByVal value As Object)
            ' The value must be a Control, or CType throws. Setting it subscribes the control's
            ' Paint event.
            _Owner = CType(value, Control)
            AddHandler _Owner.Paint, AddressOf OwnerPaint
        End Set
    End Property

    Private _IsPlaying As Boolean
    Public ReadOnly Property ISPlaying As Boolean
        Get
            Return _IsPlaying
        End Get
    End Property
    Private _IsPause As Boolean
    Public ReadOnly Property ISPause As Boolean
        Get
            Return _IsPause
        End Get
    End Property

    ''' <summary>
    ''' Start findency view to Images On control.
    ''' </summary>
    Public Function PlayStart() As Boolean
        Dim _Result As Boolean = True
        ' A null or empty list returns False and starts no thread.
        If Items Is Nothing Then
            _Result = False
        ElseIf Items.Count = 0 Then
            _Result = False
        End If
        If _Result Then
            ' A playback thread that still runs, even one that PlayStop has just told to end, goes on;
            ' a second one is started only when none runs.
            If _BackgroundPlayThread IsNot Nothing AndAlso _BackgroundPlayThread.IsAlive Then
                _IsPlaying = True
            Else
                _BackgroundPlayThread = New Thread(AddressOf BackgroundPlay)

                ' Playback runs on its own thread, so PlayStart returns at once.
                _BackgroundPlayThread.Start()
            End If

        End If
        Return _Result
    End Function
    Private _BackgroundPlayThread As Thread
    Private _ActiveImage_Index As Integer = -1
    Private _EffectObject As New Effects
    Private _OldImage As Bitmap = Nothing
    Private Sub BackgroundPlay()
        _IsPause = False
        _IsPlaying = True
        Do While _IsPlaying

            For _Index As Integer = 0 To Items.Count - 1

                _ActiveImage_Index = _Index
                ' A file that is missing or no image leaves its slide blank, and the show goes on.
                Try
                    Dim _NewImage As New Bitmap(Items.Item(_ActiveImage_Index).FileName)
                    Select Case Items.Item(_ActiveImage_Index).Effect

                        Case PhotoEffect.None
                            ' Clearing the effect frame makes OwnerPaint draw the scaled file instead.
                            _EffectObject.CurrentImage = Nothing
                        Case PhotoEffect.Fade
                            _EffectObject.EffectFade(_OldImage, _NewImage, _Owner)
                        Case PhotoEffect.FadeOutIn
                            _EffectObject.EffectFadeOutIn(_OldImage, _NewImage, _Owner)
                        Case PhotoEffect.FadeIn
                            _EffectObject.EffectFadeIn(_OldImage, _NewImage, _Owner)
                    End Select
                    ' This keeps the shown image as the starting picture for the next transition, and
                    ' disposes the one before.
                    If _OldImage IsNot Nothing Then _OldImage.Dispose()
                    _OldImage = _NewImage
                Catch ex As Exception
                End Try
                _Owner.Invalidate()
                Dim m_Time As Long = Now.Ticks
                ' Ticks are 100 ns units, so dividing by TicksPerSecond gives seconds. The division is
                ' floating point, so 29.9 seconds is still under a TimeOut of 30.
                Do While (Now.Ticks - m_Time) / TimeSpan.TicksPerSecond < Items.Item(_ActiveImage_Index).TimeOut
                    Thread.Sleep(100)
                    Application.DoEvents()
                    ' The stop flag is checked after every 100 ms sleep. Leaving the For returns
                    ' to the Do While, which then ends the thread.
                    If Not _IsPlaying Then
                        Exit For
                    End If
                Loop
            Next
        Loop
    End Sub
    ''' <summary>
    ''' Stop view images.
    ''' </summary>
    Public Function PlayStop() As Boolean
        ' This ends the playback loop at its next flag check.
        _IsPlaying = False
        Return True
    End Function
    Private Sub OwnerPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not ISPlaying Or ISPause Then
            Return
        ElseIf _EffectObject.CurrentImage IsNot Nothing Then
            ' The transition draws and disposes its frame on the playback thread under this lock.
            SyncLock _EffectObject
                If _EffectObject.CurrentImage IsNot Nothing Then e.Graphics.DrawImage(_EffectObject.CurrentImage, 0, 0)
            End SyncLock
            Return
        End If
        Try
            Using _Bitmap As New Bitmap(Items.Item(_ActiveImage_Index).FileName)
                Dim m_H As Integer
                ' This is a fit-inside scale that uses the smaller of the two ratios. For an 800x600
                ' control and a 1600x900 image, the ratios are 0.5 and 0.667, so the image is drawn at
                ' 800x450 with a top offset of 75.
                Dim _Scale As Single = CSng(_Owner.Width / _Bitmap.Width)
                Dim _ScaleH As Single = CSng(_Owner.Height / _Bitmap.Height)
                If _ScaleH < _Scale Then
                    _Scale = _ScaleH
                End If
                Dim m_W As Integer = CInt(_Bitmap.Width * _Scale)
                m_H = CInt(_Bitmap.Height * _Scale)
                e.Graphics.DrawImage(_Bitmap, CInt((_Owner.Width - m_W) / 2), CInt((_Owner.Height - m_H) / 2), m_W, m_H)
            End Using
        Catch exp As Exception
        End Try
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' This ends the playback loop at its next flag check.
                _IsPlaying = False
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
Public Class VoiceVideoFile
    ''' <summary>
    ''' Voice or Video File Name
    ''' </summary>
    Public Property FileName As String = ""
    ''' <summary>
    ''' Audio Volume Max 100 and Min 0
    ''' </summary>
    Public Property Volume As Byte = 100

    Public Sub New()

    End Sub
    Public Sub New(ByVal tFileName As String, ByVal tVolume As Byte)
        FileName = tFileName
        Volume = tVolume
    End Sub
End Class

End Namespace
