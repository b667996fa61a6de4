' Plays the files in Items one after another through a DirectShow filter graph from the Quartz
' interop, with video shown in a host window when OwnerHandle is set. PlayStart builds a new graph
' for the current item, sets that item's volume and starts a background thread. Every 500 ms that
' thread raises PositionChanged, and when an item ends it moves on to the next one, wraps around,
' or stops and raises Finished. The caller and the polling thread share the graph fields. Old
' polling threads are retired through _PlayThreadPause and by comparing themselves with
' _checkPositionThread.
Imports QuartzTypeLib

Namespace Calvotra.ngMedia
Public Class VoiceVideo : Implements IDisposable

    ''' <summary>
    ''' Raised with PlayStart, Pause, PlayStop or Finished by the methods below.
    ''' </summary>
    Public Event Action(ByVal ActionType As ngActionType)
    Public Event PositionChanged()

    Public Enum ngActionType
        PlayStop
        PlayStart
        Pause
        Backward
        Foreward
        Finished
        PlayLoop
    End Enum

    ''' <summary>
    ''' The playlist that CurrentPlayIndex points into; each item supplies FileName and a Volume on
    ''' the same 0 to 100 scale as the Volume property.
    ''' </summary>
    Public Property Items As New List(Of VoiceVideoFile)
    ''' <summary>
    ''' When true, passing the last item goes back to index 0; when false, PlayNext returns False
    ''' and the polling thread stops playback.
    ''' </summary>
    Public Property PlayLoop As Boolean = True


    ''' <summary>
    ''' IMediaPosition reports seconds, which are scaled by StepSize and rounded to Long; with no
    ''' graph yet the result is 0.
    ''' </summary>
    Public ReadOnly Property Duration As Long
        Get
            If Me._MediaPosition Is Nothing Then Return 0
            Return Me._MediaPosition.Duration * StepSize
        End Get
    End Property

    Public Property CurrentPosition As Long
        Get
            If Me._MediaPosition Is Nothing Then Return 0
            Return Me._MediaPosition.CurrentPosition * StepSize

        End Get
        Set(value As Long)
            If Me._MediaPosition Is Nothing Then Exit Property
            ' Divides by StepSize, the inverse of the getter, so a value read from CurrentPosition
            ' can be written back unchanged.
            Me._MediaPosition.CurrentPosition = value / StepSize
        End Set
    End Property

    ''' <summary>
    ''' Zero, the value of Nothing for Integer, leaves the video window alone; any other handle
    ''' becomes the window's owner and message drain in PlayStart.
    ''' </summary>
    Public Property OwnerHandle As Integer

    Public ReadOnly Property ISPlaying As Boolean
        Get
            Return Me._isPlaying
        End Get
    End Property

    ''' <summary>
    ''' Returns False when no graph exists or when the end of the list is reached without looping.
    ''' Otherwise it returns True whatever PlayStart then reports.
    ''' </summary>
    Public Function PlayNext() As Boolean
        PlayNext = True
        If Me._FilterGraph2 Is Nothing Then Return False
        Try
            Me.CurrentPlayIndex += 1

            If Me.CurrentPlayIndex >= Me.Items.Count Then
                If Me.PlayLoop = True Then
                    Me.CurrentPlayIndex = 0
                Else
                    PlayNext = False
                End If
            End If

            If PlayNext Then PlayStart()
        Catch ex As Exception
            PlayNext = False
        End Try

    End Function

    ''' <summary>
    ''' -1 means no item is selected; PlayStart treats it as 0, and PlayStop sets it back to -1.
    ''' </summary>
    Public Property CurrentPlayIndex As Integer = -1
    Public Function PlayStart() As Boolean
        PlayStart = True
        ' Tells any running polling thread to leave its loop before the graph it reads is
        ' released.
        Me._PlayThreadPause = True
        System.Threading.Thread.Sleep(0)

        If Items.Count = 0 Then Return False
        If CurrentPlayIndex = -1 Then CurrentPlayIndex = 0

        ' A missing file makes the call return False, with the old graph and the index left as
        ' they were.
        If System.IO.File.Exists(Items(CurrentPlayIndex).FileName) = False Then PlayStart = False

        If PlayStart Then
            ' A successful release leaves _FilterGraph2 at Nothing, so each start gets a fresh
            ' graph; the old one is kept only if its Stop threw.
            Call Me.ReleaseFilterGraph()

            If _FilterGraph2 Is Nothing Then
                _FilterGraph2 = New FilgraphManagerClass()
            End If

            ' These are casts of the one graph object, so they must be redone after every new
            ' graph.
            _basicAudio = DirectCast(_FilterGraph2, QuartzTypeLib.IBasicAudio)
            _MediaPosition = DirectCast(_FilterGraph2, QuartzTypeLib.IMediaPosition)

            Try
                _FilterGraph2.RenderFile(Me.Items(CurrentPlayIndex).FileName)
            Catch ex As Exception

                ' A file that cannot be rendered is skipped by trying the next item, up to the end of
                ' the list, where the index goes back to 0; this call still reports False.
                Me.CurrentPlayIndex += 1
                If Me.CurrentPlayIndex >= Me.Items.Count Then
                    Me.CurrentPlayIndex = 0
                Else
                    Me.PlayStart()
                End If
                PlayStart = False
            End Try


            If PlayStart Then
                ' Puts the video inside the owner window and forwards mouse and keyboard messages
                ' to it.
                If Not Me.OwnerHandle = Nothing Then
                    _videoWindow = DirectCast(_FilterGraph2, QuartzTypeLib.IVideoWindow)
                    _videoWindow.FullScreenMode = 0
                    _videoWindow.Owner = OwnerHandle
                    _videoWindow.WindowStyle = 1
                    _videoWindow.WindowState = 3
                    _videoWindow.MessageDrain = OwnerHandle
                End If
                Try
                    Me._MediaPosition.CurrentPosition = 0
                    _FilterGraph2.Run()
                    Me._MediaPosition.CurrentPosition = 0
                    System.Threading.Thread.Sleep(0)
                    Me._isPlaying = True
                    Me._isPause = False

                    Try
                        ' Maps the item's 0 to 100 volume to hundredths of a decibel of
                        ' attenuation: 100 gives 0, 50 gives -5000 and 0 gives -10000 (silent).
                        Me._basicAudio.Volume = (0 - (10000 - Items(CurrentPlayIndex).Volume * 100))
                    Catch ex As Exception

                    End Try

                    ' The flag is cleared only after the new graph runs. Storing the new thread in
                    ' _checkPositionThread makes any older thread that wakes later see a mismatch
                    ' and exit.
                    Me._PlayThreadPause = False
                    Me._checkPositionThread = New System.Threading.Thread(AddressOf Me.CheckPositionthreadMethod)
                    Me._checkPositionThread.Name = "CheckPosition"
                    Me._checkPositionThread.IsBackground = True
                    Me._checkPositionThread.Start()

                    RaiseEvent Action(ngActionType.PlayStart)
                Catch ex As Exception
                    PlayStart = False
                End Try
            End If

        End If

    End Function


    ''' <summary>
    ''' State is reset only when the graph released cleanly; index -1 makes the next PlayStart begin
    ''' at the first item.
    ''' </summary>
    Public Function PlayStop() As Boolean
        PlayStop = True
        PlayStop = Me.ReleaseFilterGraph()
        If PlayStop Then
            Me._isPlaying = False
            Me._isPause = False
            Me._PlayThreadPause = True
            Me.CurrentPlayIndex = -1
            RaiseEvent Action(ngActionType.PlayStop)
        End If
    End Function

    ''' <summary>
    ''' If Stop throws, the reference is kept and False is returned, so PlayStop leaves the playing
    ''' state unchanged.
    ''' </summary>
    Private Function ReleaseFilterGraph() As Boolean
        ReleaseFilterGraph = True
        If Me._FilterGraph2 IsNot Nothing Then
            Try
                Me._FilterGraph2.Stop()
                Me._FilterGraph2 = Nothing
            Catch ex As Exception
                ReleaseFilterGraph = False
            End Try
        End If
    End Function

    Public ReadOnly Property ISPause As Boolean
        Get
            Return Me._isPause
        End Get

    End Property

    ''' <summary>
    ''' _isPause flips only after Run or Pause succeeds; with no graph the call does nothing and
    ''' returns True.
    ''' </summary>
    Public Function PlayPause() As Boolean
        PlayPause = True
        If Me._FilterGraph2 IsNot Nothing Then
            Try
                If Me._isPause Then
                    Me._FilterGraph2.Run()
                    RaiseEvent Action(ngActionType.PlayStart)
                Else
                    Me._FilterGraph2.Pause()
                    RaiseEvent Action(ngActionType.Pause)
                End If
                Me._isPause = Not Me._isPause
            Catch ex As Exception
                PlayPause = False
            End Try

        End If
    End Function

    ''' <summary>
    ''' FStep is in media seconds, the raw IMediaPosition unit, not the StepSize-scaled unit of
    ''' CurrentPosition; the default of 5 moves five seconds.
    ''' </summary>
    Public Function Foreward(Optional ByVal FStep As Integer = 5) As Boolean
        Foreward = True
        If Not _FilterGraph2 Is Nothing Then
            Try
                Me._MediaPosition.CurrentPosition += FStep
            Catch ex As Exception
                Foreward = False
            End Try
        End If
    End Function


    Public Function Backward(Optional ByVal FStep As Integer = 5) As Boolean
        Backward = True
        If Not _FilterGraph2 Is Nothing Then
            Try
                Me._MediaPosition.CurrentPosition -= FStep
            Catch ex As Exception
                Backward = False
            End Try
        End If
    End Function

    Private Sub CheckPositionthreadMethod()
        ' Checks twice a second; a new PlayStart ends this thread, even one asleep through it, and
        ' starts another.
        Do Until Me._PlayThreadPause Or Me._checkPositionThread IsNot System.Threading.Thread.CurrentThread
            If Me._FilterGraph2 Is Nothing = True Then Exit Do
            If Me._MediaPosition Is Nothing = True Then Exit Do
            ' End of item reached: advance the index, wrapping when PlayLoop is set, or otherwise
            ' stop and report Finished.
            If Me._MediaPosition.CurrentPosition >= Me._MediaPosition.Duration Then
                Me.CurrentPlayIndex += 1

                If Me.CurrentPlayIndex >= Me.Items.Count Then
                    If Me.PlayLoop Then
                        Me.CurrentPlayIndex = 0
                    Else
                        Me.PlayStop()
                        RaiseEvent Action(ngActionType.Finished)
                        Exit Do
                    End If
                End If

                If Me.CurrentPlayIndex <> -1 Then
                    Try
                        ' PlayStart starts its own polling thread, so this one leaves once it
                        ' returns.
                        Me.PlayStart()
                        Exit Do
                    Catch ex As Exception
                    End Try
                End If
            Else
                RaiseEvent PositionChanged()
            End If
            System.Threading.Thread.Sleep(500)
        Loop
        System.Threading.Thread.EndThreadAffinity()
    End Sub

    ''' <summary>
    ''' Fades down from Volume in steps of 10 every 100 ms, then sets the item's volume minus Value.
    ''' For example, Volume 100 and Value 10 pass through 0 and -1000 and end at -1000. The Static
    ''' flag, kept per instance, ignores a call made while a fade is running.
    ''' </summary>
    Public Sub Mute(Optional ByVal Value As Byte = 10)
        If Me._basicAudio Is Nothing Then Exit Sub
        Static isMuting As Boolean = False
        If isMuting Then Exit Sub
        isMuting = True
        Try
            For vcount As Integer = Me.Volume To Me.Volume - Value Step -10
                Me._basicAudio.Volume = 0 - ((100 * 100) - (vcount * 100))
                System.Threading.Thread.Sleep(100)
            Next
            Me._basicAudio.Volume = (0 - (10000 - (Items(CurrentPlayIndex).Volume - Value) * 100))
        Catch ex As Exception
        End Try
        isMuting = False
    End Sub

    Public Sub UnMute()
        If Me._basicAudio Is Nothing Then Exit Sub
        Static isUnMuting As Boolean = False
        If isUnMuting Then Exit Sub
        isUnMuting = True

        ' Converts the current attenuation back to the 0 to 100 scale, so -1000 becomes 90. It
        ' then rises one step every 100 ms up to Volume, which is about 1.1 seconds from 90 to
        ' 100, and finally applies the item's volume.
        Dim newVol As Integer = Me._basicAudio.Volume

        newVol = 100 + (newVol / 100)

        System.Threading.Thread.Sleep(100)
        Try
            For vcount As Integer = newVol To Me.Volume Step 1
                Me._basicAudio.Volume = 0 - ((100 * 100) - (vcount * 100))
                System.Threading.Thread.Sleep(100)
            Next
            Me._basicAudio.Volume = (0 - (10000 - Items(CurrentPlayIndex).Volume * 100))
        Catch ex As Exception
        End Try
        isUnMuting = False
    End Sub


    ''' <summary>
    ''' Stored even with no graph, but PlayStart applies the item's own volume rather than this
    ''' value.
    ''' </summary>
    Public Property Volume As Byte
        Set(value As Byte)
            Me._Volumn = value
            If Me._basicAudio Is Nothing Then Exit Property
            Try
                Me._basicAudio.Volume = 0 - (10000 - Me._Volumn * 100)
            Catch ex As Exception
            End Try
        End Set
        Get
            Return (Me._Volumn)
        End Get
    End Property


    ''' <summary>
    ''' Stopping first releases the graph, and the flag makes the polling thread exit on its next
    ''' check.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.PlayStop()
        Me._PlayThreadPause = True
        Me._FilterGraph2 = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region "PRIVATE"


#Region "QUARTZ"
    ''' <summary>
    ''' Factor between IMediaPosition seconds and the Long positions exposed by Duration and
    ''' CurrentPosition.
    ''' </summary>
    Private Const StepSize As Int32 = 4260
    Private _FilterGraph2 As FilgraphManager

    Private _basicAudio As QuartzTypeLib.IBasicAudio

    Private _MediaPosition As QuartzTypeLib.IMediaPosition

    Private _videoWindow As QuartzTypeLib.IVideoWindow
    ''' <summary>
    ''' When true, the polling loop ends; it is set by PlayStart before the graph is replaced, and
    ''' by PlayStop and Dispose.
    ''' </summary>
    Private _PlayThreadPause As Boolean = False
    Private _checkPositionThread As System.Threading.Thread
    Private _isPlaying As Boolean = False
    Private _Volumn As Byte = 100
    Private _isPause As Boolean = False
#End Region

#End Region
End Class
End Namespace
