' Plays image transitions into an off-screen frame bitmap the size of a control, repainting the
' control after each step. Each transition method creates the frame, offers it through
' CurrentImage, then over eleven steps clears and redraws the outgoing and/or incoming bitmap
' scaled to fit, centred and given an alpha level through a ColorMatrix. Drawing into the frame
' happens under a lock on this instance so a painter taking the same lock never reads a half-built
' frame. After each step OnApplicationDoEvents repaints CurrentCtrl, moving to the control's
' thread when needed. Both fields are reassigned at the start of every transition, so one instance
' runs one transition at a time.
Imports System.Drawing.Imaging

Namespace Calvotra.ngMedia
    Public Class Effects

        ''' <summary>
        ''' Frame being composed during a transition; Nothing before the first transition and after
        ''' each one ends.
        ''' </summary>
        Private _imgCurrent As Bitmap
        ''' <summary>
        ''' Control being animated; OnApplicationDoEvents relies on it, so each transition sets it
        ''' before its first refresh.
        ''' </summary>
        Private CurrentCtrl As Control

        Public Property CurrentImage() As Bitmap
            Get
                Return _imgCurrent
            End Get
            Set(ByVal _imgCurrent As Bitmap)
                Me._imgCurrent = _imgCurrent
            End Set
        End Property

        ''' <summary>
        ''' Cross-fade: each step draws Last with alpha (100 - i)/100, then Current on top with
        ''' alpha i/100. Either may be Nothing, and then only the other is drawn.
        ''' </summary>
        Public Sub EffectFade(ByVal Last As Bitmap, ByVal Current As Bitmap, ByVal Ctrl As System.Windows.Forms.Control)
            CurrentCtrl = Ctrl

            ' The frame takes the control's size at the moment of the call.
            Me.CurrentImage = New Bitmap(Ctrl.Width, Ctrl.Height)
            Dim iTrans As Integer
            Dim grCurr As Graphics = Graphics.FromImage(CurrentImage)

            ' Eleven steps, i = 0, 10, ..., 100; the last frame shows Current opaque and Last
            ' fully transparent.
            For iTrans = 0 To 100 Step 10
                SyncLock Me
                    grCurr.Clear(Color.Transparent)
                    If (Not Last Is Nothing) Then
                        ' Fit-inside scale: the smaller of the two ratios keeps the whole image
                        ' visible. For a 400x300 control and an 800x400 image the ratios are 0.5
                        ' and 0.75, so 0.5 gives 400x200. The / operator divides in floating
                        ' point, so nothing is truncated here.
                        Dim dbl As Single = Ctrl.Width / Last.Width
                        Dim dbl1 As Single = Ctrl.Height / Last.Height
                        If dbl1 < dbl Then
                            dbl = dbl1
                        End If
                        Dim newWidth As Integer = CInt(Last.Width * dbl)
                        Dim newHeight As Integer = CInt(Last.Height * dbl)
                        ' Centring offsets: continuing the example, x = (400 - 400)/2 = 0 and y =
                        ' (300 - 200)/2 = 50.
                        Dim xWidth As Integer = CInt((Ctrl.Width - newWidth) / 2)
                        Dim yHeight As Integer = CInt((Ctrl.Height - newHeight) / 2)


                        Dim cm As New ColorMatrix
                        ' A new ColorMatrix is the identity, so setting Matrix33 scales only
                        ' alpha; at i = 30 Last is drawn at 0.7 opacity.
                        cm.Matrix33 = CSng((100 - iTrans) / 100.0)
                        Dim ia As New ImageAttributes
                        ia.SetColorMatrix(cm, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
                        ' The source rectangle spans the whole bitmap in pixels, and the
                        ' attributes apply the alpha while it is scaled into the target rectangle.
                        grCurr.DrawImage(Last, New Rectangle(xWidth, yHeight, newWidth, newHeight), 0, 0, Last.Width, Last.Height, GraphicsUnit.Pixel, ia)
                        ia.Dispose()
                    End If
                    If (Not Current Is Nothing) Then
                        Dim dblCurr As Single = Ctrl.Width / Current.Width
                        Dim dbl2 As Single = Ctrl.Height / Current.Height
                        If dbl2 < dblCurr Then
                            dblCurr = dbl2
                        End If
                        Dim nwidth As Integer = CInt(Current.Width * dblCurr)
                        Dim nheight As Integer = CInt(Current.Height * dblCurr)
                        Dim xWidth As Integer = CInt((Ctrl.Width - nwidth) / 2)
                        Dim yHeight As Integer = CInt((Ctrl.Height - nheight) / 2)
                        Dim cm As New ColorMatrix
                        cm.Matrix33 = CSng((iTrans) / 100.0)
                        Dim ia As New ImageAttributes
                        ia.SetColorMatrix(cm, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

                        grCurr.DrawImage(Current, New Rectangle(xWidth, yHeight, nwidth, nheight), 0, 0, Current.Width, Current.Height, GraphicsUnit.Pixel, ia)
                        ia.Dispose()
                    End If
                End SyncLock

                ' Called outside the lock: when the transition runs on a worker thread, Invoke
                ' waits for the UI thread's paint, which needs this same lock.
                Call OnApplicationDoEvents()
            Next

            ' The frame bitmap is only offered through CurrentImage while a transition runs, and is
            ' disposed with its Graphics after it. The owner's paint takes the same lock to draw it.
            SyncLock Me
                ' The Graphics is released before the bitmap it draws on.
                grCurr.Dispose()
                Me.CurrentImage.Dispose()
                Me.CurrentImage = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Fade out, then fade in: Last alone fades from opaque to transparent over eleven steps,
        ''' then Current alone rises from transparent to opaque over eleven more. The frame is
        ''' cleared every step, so the two never overlap. A phase is skipped when its bitmap is
        ''' Nothing.
        ''' </summary>
        Public Sub EffectFadeOutIn(ByVal Last As Bitmap, ByVal Current As Bitmap, ByVal Ctrl As System.Windows.Forms.Control)
            CurrentCtrl = Ctrl

            Me.CurrentImage = New Bitmap(Ctrl.Width, Ctrl.Height)
            Dim iTrans As Integer
            Dim grCurr As Graphics = Graphics.FromImage(CurrentImage)
            If (Not Last Is Nothing) Then

                For iTrans = 0 To 100 Step 10
                    SyncLock Me
                        grCurr.Clear(Color.Transparent)
                        Dim dbl As Single = Ctrl.Width / Last.Width
                        Dim dbl1 As Single = Ctrl.Height / Last.Height
                        If dbl1 < dbl Then
                            dbl = dbl1
                        End If
                        Dim newWidth As Integer = CInt(Last.Width * dbl)
                        Dim newHeight As Integer = CInt(Last.Height * dbl)
                        Dim xWidth As Integer = CInt((Ctrl.Width - newWidth) / 2)
                        Dim yHeight As Integer = CInt((Ctrl.Height - newHeight) / 2)
                        Dim cm As New ColorMatrix
                        cm.Matrix33 = CSng((100 - iTrans) / 100.0)
                        Dim ia As New ImageAttributes
                        ia.SetColorMatrix(cm, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
                        grCurr.DrawImage(Last, New Rectangle(xWidth, yHeight, newWidth, newHeight), 0, 0, Last.Width, Last.Height, GraphicsUnit.Pixel, ia)
                        ia.Dispose()
                    End SyncLock
                    Call OnApplicationDoEvents()
                Next
            End If
            If (Not Current Is Nothing) Then
                For iTrans = 0 To 100 Step 10
                    SyncLock Me
                        grCurr.Clear(Color.Transparent)
                        Dim dblCurr As Single = Ctrl.Width / Current.Width
                        Dim dbl2 As Single = Ctrl.Height / Current.Height
                        If dbl2 < dblCurr Then
                            dblCurr = dbl2
                        End If
                        Dim nwidth As Integer = CInt(Current.Width * dblCurr)
                        Dim nheight As Integer = CInt(Current.Height * dblCurr)
                        Dim xWidth As Integer = CInt((Ctrl.Width - nwidth) / 2)
                        Dim yHeight As Integer = CInt((Ctrl.Height - nheight) / 2)

                        Dim cm As New ColorMatrix
                        cm.Matrix33 = CSng((iTrans) / 100.0)
                        Dim ia As New ImageAttributes
                        ia.SetColorMatrix(cm, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

                        grCurr.DrawImage(Current, New Rectangle(xWidth, yHeight, nwidth, nheight), 0, 0, Current.Width, Current.Height, GraphicsUnit.Pixel, ia)
                        ia.Dispose()
                    End SyncLock

                    Call OnApplicationDoEvents()
                Next
            End If


            SyncLock Me
                grCurr.Dispose()
                Me.CurrentImage.Dispose()
                Me.CurrentImage = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Fade in over a fixed backdrop: Last is drawn opaque each step and Current over it with
        ''' rising alpha. If Current is Nothing no step runs and the frame is simply disposed.
        ''' </summary>
        Public Sub EffectFadeIn(ByVal Last As Bitmap, ByVal Current As Bitmap, ByVal Ctrl As System.Windows.Forms.Control)
            CurrentCtrl = Ctrl
            Me.CurrentImage = New Bitmap(Ctrl.Width, Ctrl.Height)
            Dim iTrans As Integer
            Dim grCurr As Graphics = Graphics.FromImage(CurrentImage)
            If (Not Current Is Nothing) Then

                For iTrans = 0 To 100 Step 10
                    SyncLock Me
                        ' The Clear sits inside this check, so with no Last the frame is never
                        ' cleared and the semi-transparent draws of Current accumulate from step
                        ' to step.
                        If (Not Last Is Nothing) Then
                            grCurr.Clear(Color.Transparent)
                            Dim dbl As Single = Ctrl.Width / Last.Width
                            Dim dbl1 As Single = Ctrl.Height / Last.Height
                            If dbl1 < dbl Then
                                dbl = dbl1
                            End If
                            Dim newWidth As Integer = CInt(Last.Width * dbl)
                            Dim newHeight As Integer = CInt(Last.Height * dbl)


                            Dim xWidth As Integer = CInt((Ctrl.Width - newWidth) / 2)
                            Dim yHeight As Integer = CInt((Ctrl.Height - newHeight) / 2)
                            ' No ImageAttributes here, so Last is drawn at full opacity.
                            grCurr.DrawImage(Last, New Rectangle(xWidth, yHeight, newWidth, newHeight), 0, 0, Last.Width, Last.Height, GraphicsUnit.Pixel)
                        End If
                    End SyncLock

                    ' Any exception in the step, including one from the refresh, is discarded and
                    ' the loop moves on to the next step.
                    Try
                        Dim dblCurr As Single = Ctrl.Width / Current.Width
                        Dim dblCurr1 As Single = Ctrl.Height / Current.Height
                        If dblCurr1 < dblCurr Then
                            dblCurr = dblCurr1
                        End If
                        Dim nwidth As Integer = CInt(Current.Width * dblCurr)
                        Dim nheight As Integer = CInt(Current.Height * dblCurr)
                        Dim xWidth As Integer = CInt((Ctrl.Width - nwidth) / 2)
                        Dim yHeight As Integer = CInt((Ctrl.Height - nheight) / 2)
                        Dim cm As New ColorMatrix
                        cm.Matrix33 = CSng((iTrans) / 100.0)
                        Dim ia As New ImageAttributes
                        ia.SetColorMatrix(cm, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

                        ' The lock is released between drawing Last and drawing Current, so a
                        ' paint arriving in between can show the backdrop without Current.
                        SyncLock Me
                            grCurr.DrawImage(Current, New Rectangle(xWidth, yHeight, nwidth, nheight), 0, 0, Current.Width, Current.Height, GraphicsUnit.Pixel, ia)
                            ia.Dispose()
                        End SyncLock
                        Call OnApplicationDoEvents()
                    Catch ex As Exception

                    End Try
                Next
            End If
            SyncLock Me
                grCurr.Dispose()
                Me.CurrentImage.Dispose()
                Me.CurrentImage = Nothing
            End SyncLock
        End Sub
        ''' <summary>
        ''' When called off the UI thread, it calls itself again on the control's thread through
        ''' Invoke and blocks until that call returns; the second call then takes the Else branch. A
        ''' failing Invoke is ignored, so the transition keeps going without repainting.
        ''' </summary>
        Private Sub OnApplicationDoEvents() 'DoEvents cross thread
            If CurrentCtrl.InvokeRequired Then
                Try
                    CurrentCtrl.Invoke(New MethodInvoker(AddressOf OnApplicationDoEvents))
                Catch ex As Exception

                End Try
            Else
                ' Refresh invalidates the control and paints it at once, so each frame is shown
                ' before the next step begins.
                CurrentCtrl.Refresh()
                ' Sleep(0) gives up the rest of the time slice to other ready threads without
                ' adding a fixed delay.
                Threading.Thread.Sleep(0)
            End If
        End Sub


    End Class

End Namespace
