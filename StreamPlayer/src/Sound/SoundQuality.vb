Namespace Sound
    Public Structure SoundQuality
        Public LocateInHardware As Boolean
        Public UseEQ As Boolean

        ''' <summary>
        ''' The equalizer on, the sound buffers in software.
        ''' </summary>
        Public Shared ReadOnly Hi As New SoundQuality With {.UseEQ = True}
    End Structure
End Namespace
