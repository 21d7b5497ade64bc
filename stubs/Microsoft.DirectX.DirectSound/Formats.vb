' Stand-in for Microsoft.DirectX.DirectSound (managed DirectX, a Windows DLL that can't be had
' here): the formats, descriptions and flags that the project passes to the sound stand-in.
Namespace Microsoft.DirectX.DirectSound
    Public Enum CooperativeLevel
        Normal = 1
        Priority = 2
        WritePrimary = 3
    End Enum

    Public Enum WaveFormatTag As Short
        Pcm = 1
    End Enum

    Public Enum BufferPlayFlags
        [Default] = 0
        Looping = 1
    End Enum

    Public Enum LockFlag
        None = 0
        FromWriteCursor = 1
        EntireBuffer = 2
    End Enum

    Public Structure WaveFormat
        Public FormatTag As WaveFormatTag
        Public Channels As Short
        Public SamplesPerSecond As Integer
        Public AverageBytesPerSecond As Integer
        Public BlockAlign As Short
        Public BitsPerSample As Short
    End Structure

    Public Class BufferDescription
        Public Format As WaveFormat
        Public BufferBytes As Integer
        ''' <summary>
        ''' The stub's SecondaryBuffer reads only Format and BufferBytes, so these flags change
        ''' nothing, unlike DirectSound, where they set the buffer's controls and placement.
        ''' </summary>
        Public ControlPan As Boolean
        Public ControlVolume As Boolean
        Public ControlEffects As Boolean
        Public GlobalFocus As Boolean
        Public LocateInHardware As Boolean
        Public LocateInSoftware As Boolean
        Public DeferLocation As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal Format As WaveFormat)
            Me.Format = Format
        End Sub
    End Class

    Public Class CaptureBufferDescription
        Public Format As WaveFormat
        Public BufferBytes As Integer
    End Class

    Public Structure CaptureBufferCaps
        Public BufferBytes As Integer
    End Structure

    Public Structure BufferPositionNotify
        Public Offset As Integer
        Public EventNotifyHandle As IntPtr
    End Structure
End Namespace
