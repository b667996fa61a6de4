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
    Private busy_Owner As Control
    Public Property Owner As Object
        Get
            Return busy_Owner
        End Get
        Set(ByVal value As Object)
            ' The value must be a Control, or CType throws. Setting it subscribes the control's
            ' Paint event.
            busy_Owner = CType(value, Control)
            AddHandler busy_Owner.Paint, AddressOf OwnerPaint
        End Set
    End Property

    Private busy_IsPlaying As Boolean
    Public ReadOnly Property ISPlaying As Boolean
        Get
            Return busy_IsPlaying
        End Get
    End Property
    Private busy_IsPause As Boolean
    Public ReadOnly Property ISPause As Boolean
        Get
            Return busy_IsPause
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
            If busy__BackdoorPlayThread IsNot Nothing AndAlso busy__BackdoorPlayThread.IsAlive Then
                busy_IsPlaying = True
            Else
                Dim busy__BackdoorPlay As New ThreadStart(AddressOf BackdoorPlay)
                busy__BackdoorPlayThread = New Thread(busy__BackdoorPlay)

                ' Playback runs on its own thread, so PlayStart returns at once.
                busy__BackdoorPlayThread.Start()
            End If

        End If
        Return _Result
    End Function
    Private busy__BackdoorPlayThread As Thread
    Private busy_ActiveImage_Index As Integer = -1
    Private busy_EffectObject As New Effects
    Private busy_OldImage As Bitmap = Nothing
    Private Sub BackdoorPlay()
        busy_IsPause = False
        busy_IsPlaying = True
        Do While busy_IsPlaying

            For _capt As Integer = 0 To Items.Count - 1

                busy_ActiveImage_Index = _capt
                ' A file that is missing or no image leaves its slide blank, and the show goes on.
                Try
                    Dim busy_NewImage As New Bitmap(Items.Item(busy_ActiveImage_Index).FileName)
                    Select Case Items.Item(busy_ActiveImage_Index).Effect

                        Case PhotoEffect.None
                            ' Clearing the effect frame makes OwnerPaint draw the scaled file instead.
                            busy_EffectObject.CurrentImage = Nothing
                        Case PhotoEffect.Fade
                            busy_EffectObject.EffectFade(busy_OldImage, busy_NewImage, busy_Owner)
                        Case PhotoEffect.FadeOutIn
                            busy_EffectObject.EffectFadeOutIn(busy_OldImage, busy_NewImage, busy_Owner)
                        Case PhotoEffect.FadeIn
                            busy_EffectObject.EffectFadeIn(busy_OldImage, busy_NewImage, busy_Owner)
                    End Select
                    ' This keeps the shown image as the starting picture for the next transition, and
                    ' disposes the one before.
                    If busy_OldImage IsNot Nothing Then busy_OldImage.Dispose()
                    busy_OldImage = busy_NewImage
                Catch ex As Exception
                End Try
                busy_Owner.Invalidate()
                Dim busy_m_Time As Long = Now.Ticks
                ' Ticks are 100 ns units, so dividing by 10,000,000 gives seconds. The division is
                ' floating point, so 29.9 seconds is still under a TimeOut of 30.
                Do While (Now.Ticks - busy_m_Time) / 10000000 < Items.Item(busy_ActiveImage_Index).TimeOut
                    Thread.Sleep(100)
                    Application.DoEvents()
                    ' The stop flag is checked after every 100 ms sleep. Leaving the For returns
                    ' to the Do While, which then ends the thread.
                    If Not busy_IsPlaying Then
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
        Dim _Result As Boolean = True
        ' This ends the playback loop at its next flag check.
        busy_IsPlaying = False
        Return _Result
    End Function
    Private Sub OwnerPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not ISPlaying Or ISPause Then
            Return
        ElseIf busy_EffectObject.CurrentImage IsNot Nothing Then
            ' The transition draws and disposes its frame on the playback thread under this lock.
            SyncLock busy_EffectObject
                If busy_EffectObject.CurrentImage IsNot Nothing Then e.Graphics.DrawImage(busy_EffectObject.CurrentImage, 0, 0)
            End SyncLock
            Return
        End If
        Try
            Using _Bitmap As New Bitmap(Items.Item(busy_ActiveImage_Index).FileName)
                Dim m_H As Integer
                ' This is a fit-inside scale that uses the smaller of the two ratios. For an 800x600
                ' control and a 1600x900 image, the ratios are 0.5 and 0.667, so the image is drawn at
                ' 800x450 with a top offset of 75.
                Dim _Scale As Single = CSng(busy_Owner.Width / _Bitmap.Width)
                Dim _ScaleH As Single = CSng(busy_Owner.Height / _Bitmap.Height)
                If _ScaleH < _Scale Then
                    _Scale = _ScaleH
                End If
                Dim m_W As Integer = CInt(_Bitmap.Width * _Scale)
                m_H = CInt(_Bitmap.Height * _Scale)
                e.Graphics.DrawImage(_Bitmap, CInt((busy_Owner.Width - m_W) / 2), CInt((busy_Owner.Height - m_H) / 2), m_W, m_H)
            End Using
        Catch exp As Exception
        End Try
    End Sub


#Region "IDisposable Support"
    Private busy_disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.busy_disposedValue Then
            If disposing Then
                ' This ends the playback loop at its next flag check.
                busy_IsPlaying = False
            End If
        End If
        Me.busy_disposedValue = True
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
