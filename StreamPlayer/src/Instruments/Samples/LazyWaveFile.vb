' Defers WAV parsing until first use. LazyWaveFile keeps the source stream and, on the first Value
' access, builds a WavFileReader, caching it for every later call. The sample catalog classes
' below hold shared instances wrapping resource streams, so each sample is decoded at most once,
' and only when an instrument asks for it.
Imports System.IO

Namespace Instruments.Samples
    Public Class LazyWaveFile
        Private IsPlain As Boolean
        Private Stream As Stream
        Private _Value As WavFileReader
        ''' <summary>
        ''' Without the flag, IsPlain stays False and the stream is parsed as a regular WAV file.
        ''' </summary>
        Public Sub New(ByVal Stream As Stream)
            Me.Stream = Stream
        End Sub
        Public Sub New(ByVal Stream As Stream, ByVal IsPlain As Boolean)
            Me.Stream = Stream
            Me.IsPlain = IsPlain
        End Sub

        ''' <summary>
        ''' The IsPlain choice is made once, at the first read. If construction throws, _Value stays
        ''' Nothing and the next access tries again.
        ''' </summary>
        Public ReadOnly Property Value() As WavFileReader
            Get
                If IsNothing(_Value) Then
                    If IsPlain Then
                        _Value = WavFileReader.GetWavFileReaderFromPlainData(Stream)
                    Else
                        _Value = New WavFileReader(Stream)
                    End If
                End If

                Return _Value
            End Get
        End Property
    End Class
    Public Class PercusionSamples
        Public Shared BassDrum As New LazyWaveFile(My.Resources.Bass1)
        Public Shared TomVeryLow As New LazyWaveFile(My.Resources.Tom1)
        Public Shared TomLow As New LazyWaveFile(My.Resources.Tom2)
        Public Shared TomMid As New LazyWaveFile(My.Resources.Tom3)
        Public Shared TomHi As New LazyWaveFile(My.Resources.Tom4)
        Public Shared TomVeryHi As New LazyWaveFile(My.Resources.Tom5)
        Public Shared Snare As New LazyWaveFile(My.Resources.Snare)
        Public Shared Cymbal As New LazyWaveFile(My.Resources.Cymbal1)
        Public Shared CymbalHi As New LazyWaveFile(My.Resources.Cymbal2)
        Public Shared MinCymbal As New LazyWaveFile(My.Resources.MinCymbal1)
        Public Shared MinCymbalHi As New LazyWaveFile(My.Resources.MinCymbal2)
        Public Shared ClosedHiHat As New LazyWaveFile(My.Resources.CloseHiHat1)
        Public Shared ClosedHiHatHi As New LazyWaveFile(My.Resources.ClosedHiHat2)
        Public Shared OpenHiHat As New LazyWaveFile(My.Resources.OpenHiHat)
    End Class
    Public Class PianoSamples
        Public Shared PianoNoise As New LazyWaveFile(My.Resources.Piano_noise)
    End Class
    Public Class PluckSamples
        Public Shared PluckNoise As New LazyWaveFile(My.Resources.excite_plucked)
    End Class
End Namespace
