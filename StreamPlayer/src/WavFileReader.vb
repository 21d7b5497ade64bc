Imports System.IO

''' <summary>
''' The 16-bit samples of a RIFF/WAVE PCM stream (mono or stereo, interleaved in Data).
''' </summary>
Public Class WavFileReader
    Public Data As New List(Of Short)
    Public Channels As Integer = 1

    Private Sub New()
    End Sub

    Public Sub New(ByVal Stream As Stream)
        Dim Reader As New BinaryReader(Stream)
        Reader.ReadBytes(12)
        Do While Stream.Position + 8 <= Stream.Length
            Dim Id As String = Text.Encoding.ASCII.GetString(Reader.ReadBytes(4))
            Dim Size As Integer = Reader.ReadInt32()
            Dim Chunk() As Byte = Reader.ReadBytes(Size)
            Select Case Id
                Case "fmt "
                    Channels = BitConverter.ToInt16(Chunk, 2)
                Case "data"
                    ReadSamples(Chunk)
                    Exit Do
            End Select
            ' Chunks of odd size are padded to an even length.
            If Size Mod 2 = 1 AndAlso Stream.Position < Stream.Length Then Reader.ReadByte()
        Loop
    End Sub

    Private Sub ReadSamples(ByVal Bytes() As Byte)
        For I As Integer = 0 To Bytes.Length - 2 Step 2
            Data.Add(BitConverter.ToInt16(Bytes, I))
        Next
    End Sub

    ''' <summary>
    ''' Reads headerless mono 16-bit samples, the whole stream.
    ''' </summary>
    Public Shared Function GetWavFileReaderFromPlainData(ByVal Stream As Stream) As WavFileReader
        Dim Reader As New WavFileReader
        Dim Bytes As New MemoryStream
        Stream.CopyTo(Bytes)
        Reader.ReadSamples(Bytes.ToArray())
        Return Reader
    End Function

    Public Function GetReader() As WaveFileBufferRead
        Return New WaveFileBufferRead(Me)
    End Function
End Class

''' <summary>
''' Reads the frames of a WavFileReader one at a time from ReadPosition.
''' </summary>
Public Class WaveFileBufferRead
    Private Wave As WavFileReader
    Public ReadPosition As Integer

    Public Sub New(ByVal Wave As WavFileReader)
        Me.Wave = Wave
    End Sub

    ''' <summary>
    ''' The number of frames.
    ''' </summary>
    Public ReadOnly Property Size() As Integer
        Get
            Return Wave.Data.Count \ Wave.Channels
        End Get
    End Property

    ''' <summary>
    ''' Gives the next frame (mono gives the same value on both sides) and False, with zeros, past
    ''' the end.
    ''' </summary>
    Public Function Read(ByRef L As Short, ByRef R As Short) As Boolean
        If ReadPosition >= Size Then
            L = 0
            R = 0
            Return False
        End If
        L = Wave.Data(ReadPosition * Wave.Channels)
        R = Wave.Data(ReadPosition * Wave.Channels + Wave.Channels - 1)
        ReadPosition += 1
        Return True
    End Function
End Class
