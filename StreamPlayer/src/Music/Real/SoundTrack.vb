' Declares SoundTrack under Music.Real as a class with no fields, properties or methods.
Namespace Music.Real

    Public Class SoundTrack

    End Class

End Namespace
