' Plays percussion samples. DrumKit picks a sample by note index and hands its reader to a new
' DrumKitMonoPlayer. The player streams that sample through a WaveFilter at half the instrument
' volume and reports itself idle once the sample has played out.
Imports StreamPlayer.Instruments.Samples, StreamPlayer.Filters.Imps

Namespace Instruments.Applied

    Public Class DrumKit
        Inherits Instrument

        Public Sub New(ByVal Volume As Single)
            MyBase.New(0, Volume)
        End Sub
        Protected Overrides Sub BodyFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)

        End Sub

        Protected Overrides Function InternGetNote(ByVal NoteIndex As Integer, ByVal Force As Single) As MonoPlayer
            Dim Sample As LazyWaveFile

            ' Only the listed indexes select a distinct drum; any other, such as 1, 4 or 6, plays
            ' the snare.
            Select Case NoteIndex
                Case -5
                    Sample = PercusionSamples.BassDrum
                Case -4
                    Sample = PercusionSamples.TomVeryLow
                Case -2
                    Sample = PercusionSamples.TomLow
                Case 0
                    Sample = PercusionSamples.TomMid
                Case 2
                    Sample = PercusionSamples.TomHi
                Case 3
                    Sample = PercusionSamples.TomVeryHi
                Case 5
                    Sample = PercusionSamples.Snare
                Case 7
                    Sample = PercusionSamples.Cymbal
                Case 8
                    Sample = PercusionSamples.ClosedHiHat
                Case 10
                    Sample = PercusionSamples.OpenHiHat
                Case Else
                    Sample = PercusionSamples.Snare
            End Select

            Return New DrumKitMonoPlayer(Sample.Value.GetReader, Volume, PitchOffset)
        End Function

    End Class


    Public Class DrumKitMonoPlayer
        Inherits MonoPlayer

        Private Volume As Single
        Private WaveFilter As WaveFilter

        Public Sub New(ByVal Reader As WaveFileBufferRead, ByVal Volume As Single, ByVal PitchOffset As Integer)
            MyBase.New(PitchOffset)
            Me.WaveFilter = New Filters.Imps.WaveFilter(Reader)
            Me.Volume = Volume

        End Sub

        Protected Overrides Sub InternFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
            ' Volume is reapplied on every buffer at half strength, so a Volume of 0.8 plays at
            ' 0.4.
            WaveFilter.Volume = Volume * 0.5
            WaveFilter.Filter(Buffer, Samples)
        End Sub

        ''' <summary>
        ''' The player counts as sleeping once the WaveFilter reaches the end of the sample.
        ''' </summary>
        Protected Overrides Function InternIsSlepping() As Boolean
            Return WaveFilter.IsEnded
        End Function

        ''' <summary>
        ''' Note off is ignored, so a hit always plays to the end of its sample.
        ''' </summary>
        Protected Overrides Sub InternNoteOff()

        End Sub

        Protected Overrides Sub InternNoteOn()
            WaveFilter.Playing = True
        End Sub

        Public Overrides ReadOnly Property SupportRendering() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

End Namespace
