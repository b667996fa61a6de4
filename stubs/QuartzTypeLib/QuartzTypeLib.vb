' Stand-in for DirectShow's filter graph (quartz.dll through its QuartzTypeLib interop), a
' renderer that needs Windows and COM. It plays nothing: RenderFile reads a RIFF WAVE file's
' length, and a clock stands for playback. Only the members that VoiceVideo calls are here.
Namespace QuartzTypeLib
    Public Interface FilgraphManager
        Sub RenderFile(ByVal strFilename As String)
        Sub Run()
        Sub Pause()
        Sub [Stop]()
    End Interface

    Public Interface IBasicAudio
        Property Volume As Integer
    End Interface

    Public Interface IMediaPosition
        ReadOnly Property Duration As Double
        Property CurrentPosition As Double
    End Interface

    Public Interface IVideoWindow
        Property FullScreenMode As Integer
        Property Owner As Integer
        Property WindowStyle As Integer
        Property WindowState As Integer
        Property MessageDrain As Integer
    End Interface

    Public Class FilgraphManagerClass
        Implements FilgraphManager, IBasicAudio, IMediaPosition, IVideoWindow

        Private _Duration As Double
        ' Seconds where the clock was last set; the stopwatch adds the time run since.
        Private _SetPosition As Double
        Private ReadOnly _Clock As New Diagnostics.Stopwatch

        ''' <summary>
        ''' Takes the duration from a WAVE file's data size and byte rate; throws for any other file.
        ''' </summary>
        Public Sub RenderFile(ByVal strFilename As String) Implements FilgraphManager.RenderFile
            Using reader As New BinaryReader(File.OpenRead(strFilename))
                Dim byteRate As Integer = 0
                If reader.BaseStream.Length >= 12 AndAlso ReadId(reader) = "RIFF" Then
                    reader.ReadInt32()
                    If ReadId(reader) = "WAVE" Then
                        Do While reader.BaseStream.Position + 8 <= reader.BaseStream.Length
                            Dim chunkId As String = ReadId(reader)
                            Dim chunkSize As Integer = reader.ReadInt32()
                            If chunkId = "data" AndAlso byteRate > 0 Then
                                _Duration = chunkSize / byteRate
                                Return
                            End If
                            Dim chunk As Byte() = reader.ReadBytes(chunkSize + (chunkSize And 1))
                            If chunkId = "fmt " AndAlso chunk.Length >= 12 Then byteRate = BitConverter.ToInt32(chunk, 8)
                        Loop
                    End If
                End If
            End Using
            Throw New Runtime.InteropServices.COMException("Cannot render " & strFilename)
        End Sub

        Private Shared Function ReadId(ByVal reader As BinaryReader) As String
            Return Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
        End Function

        Public Sub Run() Implements FilgraphManager.Run
            _Clock.Start()
        End Sub

        Public Sub Pause() Implements FilgraphManager.Pause
            _Clock.Stop()
        End Sub

        Public Sub [Stop]() Implements FilgraphManager.Stop
            _Clock.Stop()
        End Sub

        Public ReadOnly Property Duration As Double Implements IMediaPosition.Duration
            Get
                Return _Duration
            End Get
        End Property

        Public Property CurrentPosition As Double Implements IMediaPosition.CurrentPosition
            Get
                Return Math.Min(_Duration, _SetPosition + _Clock.Elapsed.TotalSeconds)
            End Get
            Set(value As Double)
                _SetPosition = Math.Max(0, Math.Min(_Duration, value))
                If _Clock.IsRunning Then _Clock.Restart() Else _Clock.Reset()
            End Set
        End Property

        ''' <summary>
        ''' Volume keeps any integer in this stub, whereas DirectShow's IBasicAudio accepts only
        ''' -10000 to 0 and rejects other values.
        ''' </summary>
        Public Property Volume As Integer Implements IBasicAudio.Volume
        Public Property FullScreenMode As Integer Implements IVideoWindow.FullScreenMode
        ''' <summary>
        ''' Owner and MessageDrain only store the number here, whereas DirectShow's video window is
        ''' made a child of that window and forwards its mouse and keyboard messages to the drain.
        ''' </summary>
        Public Property Owner As Integer Implements IVideoWindow.Owner
        Public Property WindowStyle As Integer Implements IVideoWindow.WindowStyle
        Public Property WindowState As Integer Implements IVideoWindow.WindowState
        Public Property MessageDrain As Integer Implements IVideoWindow.MessageDrain
    End Class
End Namespace
