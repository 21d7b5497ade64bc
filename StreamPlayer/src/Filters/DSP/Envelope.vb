Namespace Filters.DSP
    ''' <summary>
    ''' Ein ADSR (Attack, Decay, Sustain, Release) Envelope
    ''' </summary>
    Public Class Envelope
        Inherits DSPFilter
        Implements ICloneable

        Public AttackTime As Single = 1000.0!
        Public DecayTime As Single = 10.0!
        Public SustainLevel As Single = 0.9!
        Public ReleaseTime As Single = 1000.0!
        Public MaxSustainTime As Single = 60000.0F * 60
        Private TimeScale As Single = 100.0!
        Private TimeSinceNoteOn As Single
        Private TimeSinceNoteOff As Single

        ''' Creates a new Envelope.
        Public Sub New(ByVal A As Single, ByVal D As Single, ByVal S As Single, ByVal R As Single)
            AttackTime = A
            DecayTime = D
            SustainLevel = S
            ReleaseTime = R
            ' Both timers start at 1000 time units, so with a release time of 1000 or less a fresh
            ' envelope returns 0 until NoteOn.
            TimeSinceNoteOff = 100000.0F
            TimeSinceNoteOn = 100000.0F
        End Sub

        ''' Creates a copy of this Envelope.
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' Copy attributes
            Dim NewEnvelope As Envelope = New Envelope(AttackTime, DecayTime, SustainLevel, ReleaseTime)
            NewEnvelope.MaxSustainTime = MaxSustainTime
            Return NewEnvelope
        End Function

        ''' Is the key of the keyboard to which this envelope is bound pressed?
        Public IsPressed As Boolean

        ''' Velocity With which a note is played
        Public Velocity As Single = 2.0!

        Public Sub NoteOn()
            IsPressed = True
            TimeSinceNoteOn = 0.0F
            ' NoteOn restarts both timers. TimeSinceNoteOff then advances only while the key is
            ' up, so it counts time since release.
            TimeSinceNoteOff = 0.0F
        End Sub

        ''' Called when a note is released.
        Public Sub NoteOff()
            IsPressed = False
        End Sub

        Public Overrides Sub Process()
            ' Each sample adds 100 / 44100 * 1000 * Velocity. With the default Velocity 2 that is
            ' about 4.535, or 0.04535 time units after dividing by TimeScale. So 1000 units take
            ' 22050 samples, 0.5 s at 44100.
            TimeSinceNoteOn += (TimeScale / 44100 * 1000) * Velocity
            If Not IsPressed Then
                TimeSinceNoteOff += (TimeScale / 44100 * 1000) * Velocity
            End If

            Outputs = Inputs * GetVolume()
        End Sub

        ''' Retrieves the envelope volume.
        Function GetVolume() As Single
            If IsPressed Then
                Return GetNoteOnVolume()
            End If
            ' Release scales the ADS curve at the current TimeSinceNoteOn, which keeps advancing.
            ' The release does not start from a value frozen at NoteOff.
            Return GetNoteOffVolume(GetNoteOnVolume())
        End Function

        ''' Retrieves the envelope volume in ADS phase.
        Private Function GetNoteOnVolume() As Single
            Dim Fade, Volume As Single
            Dim Time As Single = (TimeSinceNoteOn / TimeScale)
            Dim PhaseTime As Single = Time
            If (PhaseTime < AttackTime) Then
                Return (PhaseTime / AttackTime)
            End If
            PhaseTime -= AttackTime
            If (PhaseTime < DecayTime) Then
                Dim DecayProgress As Single = (PhaseTime / DecayTime)
                Return (1.0F - (DecayProgress * (1.0F - SustainLevel)))
            End If
            ' Fade falls linearly with the time spent in the sustain part. It stays 0, silencing
            ' the note, once the sustain part reaches MaxSustainTime.
            If (PhaseTime < MaxSustainTime) Then
                Fade = (1.0F - (PhaseTime / MaxSustainTime))
            End If
            Volume = (SustainLevel * Fade)
            Return Volume
        End Function

        ''' Retrieves the envelope volume in R phase.
        Private Function GetNoteOffVolume(ByVal NoteOnVolume As Single) As Single
            Dim Time As Single = (TimeSinceNoteOff / TimeScale)
            ' A ReleaseTime of 0 goes straight to 0.
            If (Time < ReleaseTime) Then
                Dim ReleaseProgress As Single = (Time / ReleaseTime)
                Return ((1.0F - ReleaseProgress) * NoteOnVolume)
            End If
            Return 0.0F
        End Function

    End Class
End Namespace
