' Stand-in for Microsoft.DirectX.DirectSound (managed DirectX, a Windows DLL that can't be had
' here): a Device mixes what the play cursors of its playing SecondaryBuffers pass over and writes
' it as a 16-bit stereo 44100 Hz WAV file to the path in DIRECTSOUND_OUTPUT, or drops it when that
' variable is unset.
Imports System.IO
Imports System.Threading

Namespace Microsoft.DirectX.DirectSound
    Public Class Device
        Private Const OutputRate As Integer = 44100
        Private Buffers As New List(Of SecondaryBuffer)
        Private OutputPath As String = Environment.GetEnvironmentVariable("DIRECTSOUND_OUTPUT")
        Private Output As FileStream
        Private DataBytes As Integer
        Private Mixer As Thread
        Private Disposed As Boolean

        Public Sub SetCooperativeLevel(ByVal Owner As IntPtr, ByVal Level As CooperativeLevel)
        End Sub

        Friend Sub StartMixing(ByVal Buffer As SecondaryBuffer)
            SyncLock Buffers
                If Not Buffers.Contains(Buffer) Then Buffers.Add(Buffer)
                If IsNothing(Mixer) Then
                    Mixer = New Thread(AddressOf MixLoop)
                    Mixer.IsBackground = True
                    Mixer.Start()
                End If
            End SyncLock
        End Sub

        Friend Sub StopMixing(ByVal Buffer As SecondaryBuffer)
            SyncLock Buffers
                Buffers.Remove(Buffer)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Every few milliseconds, each playing buffer's cursor moves on by the time that has
        ''' passed, and what it passed over is added into one block of output frames.
        ''' </summary>
        Private Sub MixLoop()
            Dim Clock As Stopwatch = Stopwatch.StartNew()
            Dim Mixed As Long = 0
            Do
                Thread.Sleep(5)
                Dim Due As Long = CLng(Clock.Elapsed.TotalSeconds * OutputRate)
                Dim Frames As Integer = CInt(Due - Mixed)
                If Frames <= 0 Then Continue Do
                Mixed = Due
                Dim Mix(Frames * 2 - 1) As Integer
                SyncLock Buffers
                    For Each Buffer As SecondaryBuffer In Buffers.ToArray()
                        Buffer.MixInto(Mix, Frames)
                    Next
                End SyncLock
                WriteOutput(Mix)
            Loop Until Disposed
            If Not IsNothing(Output) Then Output.Close()
        End Sub

        ''' <summary>
        ''' Ends the mixing; the mixer then closes the output file.
        ''' </summary>
        Public Sub Dispose()
            Disposed = True
        End Sub

        Private Sub WriteOutput(ByVal Mix() As Integer)
            If String.IsNullOrEmpty(OutputPath) Then Return
            Try
                If IsNothing(Output) Then
                    Output = New FileStream(OutputPath, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    WriteHeader()
                End If
                Dim Bytes(Mix.Length * 2 - 1) As Byte
                For I As Integer = 0 To Mix.Length - 1
                    Dim Value As Short = CShort(Math.Max(Math.Min(Mix(I), Short.MaxValue), Short.MinValue))
                    Bytes(I * 2) = CByte(Value And &HFF)
                    Bytes(I * 2 + 1) = CByte((Value >> 8) And &HFF)
                Next
                Output.Seek(0, SeekOrigin.End)
                Output.Write(Bytes, 0, Bytes.Length)
                DataBytes += Bytes.Length
                WriteHeader()
            Catch Ex As IOException
                OutputPath = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' The header is rewritten after every block, so the file is a whole WAV at all times.
        ''' </summary>
        Private Sub WriteHeader()
            Dim Writer As New BinaryWriter(Output)
            Output.Seek(0, SeekOrigin.Begin)
            Writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            Writer.Write(36 + DataBytes)
            Writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            Writer.Write(16)
            Writer.Write(CShort(WaveFormatTag.Pcm))
            Writer.Write(CShort(2))
            Writer.Write(OutputRate)
            Writer.Write(OutputRate * 4)
            Writer.Write(CShort(4))
            Writer.Write(CShort(16))
            Writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            Writer.Write(DataBytes)
            Writer.Flush()
        End Sub
    End Class

    ''' <summary>
    ''' A ring of sound data. While it plays, its cursor moves on at the format's
    ''' AverageBytesPerSecond, as the device's mixer passes over it.
    ''' </summary>
    Public Class SecondaryBuffer
        Private Data() As Byte
        Private Format As WaveFormat
        Private Device As Device
        Private Looping As Boolean
        Private Cursor As Integer
        Private Clock As New Stopwatch
        Private Passed As Long

        Public Sub New(ByVal Description As BufferDescription, ByVal Device As Device)
            Format = Description.Format
            ReDim Data(Description.BufferBytes - 1)
            Me.Device = Device
        End Sub

        Public ReadOnly Property PlayPosition() As Integer
            Get
                Return Cursor
            End Get
        End Property

        Public Sub Play(ByVal Priority As Integer, ByVal Flags As BufferPlayFlags)
            Looping = (Flags And BufferPlayFlags.Looping) <> 0
            SyncLock Me
                Clock.Restart()
                Passed = 0
            End SyncLock
            Device.StartMixing(Me)
        End Sub

        Public Sub [Stop]()
            Device.StopMixing(Me)
        End Sub

        Public Sub Dispose()
            [Stop]()
        End Sub

        ''' <summary>
        ''' Writes 16-bit samples or bytes into the ring from Offset (from 0 with EntireBuffer),
        ''' wrapping at its end.
        ''' </summary>
        Public Sub Write(ByVal Offset As Integer, ByVal Source As Array, ByVal Flags As LockFlag)
            If Flags = LockFlag.EntireBuffer Then Offset = 0
            Dim Bytes(System.Buffer.ByteLength(Source) - 1) As Byte
            System.Buffer.BlockCopy(Source, 0, Bytes, 0, Bytes.Length)
            For I As Integer = 0 To Bytes.Length - 1
                Data((Offset + I) Mod Data.Length) = Bytes(I)
            Next
        End Sub

        ''' <summary>
        ''' Adds the frames the cursor passes over since the last call, spread over Frames output
        ''' frames (mono goes to both sides).
        ''' </summary>
        Friend Sub MixInto(ByVal Mix() As Integer, ByVal Frames As Integer)
            Dim Block As Integer = Format.BlockAlign
            Dim Count As Integer
            SyncLock Me
                Dim Due As Long = CLng(Clock.Elapsed.TotalSeconds * Format.AverageBytesPerSecond) \ Block
                Count = CInt(Due - Passed)
                Passed = Due
            End SyncLock
            If Count <= 0 Then Return
            Dim Start As Integer = Cursor
            For K As Integer = 0 To Frames - 1
                Dim Frame As Long = Start \ Block + CLng(K) * Count \ Frames
                If Not Looping AndAlso Frame * Block >= Data.Length Then Exit For
                Dim At As Integer = CInt((Frame * Block) Mod Data.Length)
                Dim Left As Integer = BitConverter.ToInt16(Data, At)
                Dim Right As Integer = Left
                If Format.Channels > 1 Then Right = BitConverter.ToInt16(Data, At + 2)
                Mix(K * 2) += Left
                Mix(K * 2 + 1) += Right
            Next
            Dim Moved As Long = Start + CLng(Count) * Block
            If Not Looping AndAlso Moved >= Data.Length Then
                Cursor = 0
                [Stop]()
            Else
                Cursor = CInt(Moved Mod Data.Length)
            End If
        End Sub
    End Class
End Namespace
