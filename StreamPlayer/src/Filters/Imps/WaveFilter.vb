' Adds a wave reader's stereo samples, scaled by Volume and clamped, into the buffer with
' WriteAdd. While not Playing, or after the reader reports its end, zeros are added instead; Play
' rewinds to position 0 and restarts.
Namespace Filters.Imps
    Public Class WaveFilter
        Inherits StreamPlayer.Filters.Filter
        Public Reader As StreamPlayer.WaveFileBufferRead
        Sub New(ByVal Reader As WaveFileBufferRead)
            Me.Reader = Reader
        End Sub
        Public IsEnded As Boolean = False
        Public Playing As Boolean
        Public Volume As Single = 1
        Protected Overrides Sub InternFilter(ByVal Buffer As StreamPlayer.Data.StereoBuffer, ByVal Samples As Integer)
            Buffer.Filter(Samples)
            For C As Integer = 0 To Samples - 1
                Dim SL, SR As Short
                SL = 0
                SR = 0
                If Not IsEnded And Playing Then
                    ' A failed read sets IsEnded, which stays set until Play.
                    If Not Reader.Read(SL, SR) Then
                        IsEnded = True
                    End If
                End If
                ' Clamp limits to -32767..32766, e.g. 20000 at Volume 2 becomes 32766.
                SL = StreamPlayer.Filters.Filter.Clamp(SL * Volume)
                SR = StreamPlayer.Filters.Filter.Clamp(SR * Volume)
                Buffer.WriteAdd(SL, SR)
            Next
        End Sub
        Public Sub Play()
            Reader.ReadPosition = 0
            IsEnded = False
            Playing = True
        End Sub
    End Class
End Namespace
