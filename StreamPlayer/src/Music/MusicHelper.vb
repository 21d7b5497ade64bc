' Equal-temperament helpers built on semitone indices relative to A at 440 Hz. They convert
' between indices, frequencies, note names and octaves. Also included are a decibel conversion and
' a simple linear pan law.
Namespace Music
    Public Class MusicHelper
        ''' <summary>
        ''' Frequency ratio of seven equal-tempered semitones, 2^(7/12).
        ''' </summary>
        Public Const Fifth As Double = 1.4983070562426002
        Public Const MajorTriad As Double = 1.189207115002721

        Public Enum NotePitch
            C
            CSharp
            D
            DSharp
            E
            F
            FSharp
            G
            GSharp
            A
            ASharp
            B
        End Enum

        ''' <summary>
        ''' Semitone index to Hz, e.g. N 12 gives 880 and N -12 gives 220. CalcNote is the inverse,
        ''' 12 * log2(f / 440).
        ''' </summary>
        Public Shared Function CalcNoteFreq(ByVal N As Integer) As Single
            Return 2 ^ (N / 12) * 440
        End Function
        Public Shared Function CalcNote(ByVal Freq As Single) As Single
            Return Math.Log((Freq / 440) ^ 12, 2)
        End Function
        ''' <summary>
        ''' Semitone distance between harmonic h and h+1, e.g. h 2 gives 12 * log2(1.5), about 7.02.
        ''' </summary>
        Public Shared Function CalcHarmonic(ByVal Harmonic As Single) As Single
            Return Math.Log(((Harmonic + 1) / Harmonic) ^ 12, 2)
        End Function
        Public Shared Function CalcNoteFreq(ByVal Note As NotePitch, ByVal Octave As Integer) As Single
            ' A in octave 3 maps to index 0, i.e. 440 Hz, and C in octave 3 maps to -9, about
            ' 261.6 Hz.
            Return CalcNoteFreq(Note - 9 + (Octave - 3) * 12)
        End Function
        Public Shared Function CalcBendFreq(ByVal OriginalFreq As Single, ByVal Bend As Single) As Single
            Return 2 ^ (Bend / 12.0) * OriginalFreq
        End Function
        ''' <summary>
        ''' Here index 0 is C of octave 3. Integer division truncates toward zero, so negatives are
        ''' corrected: -1 gives octave 0, note -1, then B of octave 2.
        ''' </summary>
        Public Shared Sub GetNoteOctave(ByVal NoteIndex As Integer, ByRef OutNote As NotePitch, ByRef OutOctave As Integer)
            Dim Note As NotePitch = NoteIndex

            OutOctave = NoteIndex \ 12
            Note = Note - OutOctave * 12
            OutNote = Note
            OutOctave += 3
            If OutNote < 0 Then
                OutNote += 12
                OutOctave -= 1
            End If
        End Sub

        ''' <summary>
        ''' Power-style ratio, so Value equal to MaxValue gives 0 and half of it gives about -3.01.
        ''' </summary>
        Public Shared Function ConvertTodB(ByVal Value As Single, ByVal MaxValue As Single) As Single
            Return 10 * Math.Log10(Value / MaxValue)
        End Function
        ''' <summary>
        ''' Pan 0.25 gives left 0.75 and right 1, while -0.5 gives left 1 and right 0.5. A NaN pan
        ''' matches no branch and leaves both outputs untouched.
        ''' </summary>
        Public Shared Sub GetLeftRightVolumes(ByVal Pan As Single, ByRef OutLeftVolume As Single, ByRef OutRightVolume As Single)
            If Pan = 0 Then
                OutLeftVolume = 1
                OutRightVolume = 1
            ElseIf Pan > 0 Then
                OutRightVolume = 1
                OutLeftVolume = 1 - Pan
            ElseIf Pan < 0 Then
                OutLeftVolume = 1
                OutRightVolume = 1 + Pan
            End If
        End Sub
    End Class
End Namespace
