' Stand-in for Microsoft.DirectX.DirectSound (managed DirectX, a Windows DLL that can't be had
' here): a CaptureBuffer fills its ring in real time from the 16-bit WAV file named by
' DIRECTSOUND_CAPTURE (silence when unset or at its end) and signals the events of its
' notification positions as it passes them.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

Namespace Microsoft.DirectX.DirectSound
    Public Class Capture
        Public Sub Dispose()
        End Sub
    End Class

    Public Class CaptureBuffer
        Private Ring() As Byte
        Private Format As WaveFormat
        Private Source() As Short
        Private SourceChannels As Integer = 1
        Private SourceFrame As Integer
        Private Filler As Thread
        Private Running As Boolean
        Friend Notifications() As BufferPositionNotify = New BufferPositionNotify() {}

        Public Sub New(ByVal Description As CaptureBufferDescription, ByVal Device As Capture)
            Format = Description.Format
            ReDim Ring(Description.BufferBytes - 1)
            Source = ReadSource(Environment.GetEnvironmentVariable("DIRECTSOUND_CAPTURE"))
        End Sub

        Public ReadOnly Property Caps() As CaptureBufferCaps
            Get
                Return New CaptureBufferCaps With {.BufferBytes = Ring.Length}
            End Get
        End Property

        ''' <summary>
        ''' The samples of the WAV file's data chunk; none when there is no file.
        ''' </summary>
        Private Function ReadSource(ByVal Path As String) As Short()
            If String.IsNullOrEmpty(Path) OrElse Not File.Exists(Path) Then Return New Short() {}
            Using Reader As New BinaryReader(File.OpenRead(Path))
                Reader.ReadBytes(12)
                While Reader.BaseStream.Position + 8 <= Reader.BaseStream.Length
                    Dim Id As String = Text.Encoding.ASCII.GetString(Reader.ReadBytes(4))
                    Dim Size As Integer = Reader.ReadInt32()
                    Dim Chunk() As Byte = Reader.ReadBytes(Size)
                    If Id = "fmt " Then SourceChannels = BitConverter.ToInt16(Chunk, 2)
                    If Id = "data" Then
                        Dim Samples(Chunk.Length \ 2 - 1) As Short
                        System.Buffer.BlockCopy(Chunk, 0, Samples, 0, Samples.Length * 2)
                        Return Samples
                    End If
                    If Size Mod 2 = 1 Then Reader.ReadByte()
                End While
            End Using
            Return New Short() {}
        End Function

        Public Sub Start(ByVal Looping As Boolean)
            Running = True
            Filler = New Thread(AddressOf Fill)
            Filler.IsBackground = True
            Filler.Start()
        End Sub

        ''' <summary>
        ''' Writes as many frames as the time since Start asks for, one 16-bit sample per channel,
        ''' and sets each notification's event when the ring position passes its offset.
        ''' </summary>
        Private Sub Fill()
            Dim Clock As Stopwatch = Stopwatch.StartNew()
            Dim Written As Long = 0
            Dim Block As Integer = Format.BlockAlign
            Do
                Thread.Sleep(5)
                Dim Due As Long = CLng(Clock.Elapsed.TotalSeconds * Format.AverageBytesPerSecond) \ Block * Block
                While Written < Due
                    Dim At As Integer = CInt(Written Mod Ring.Length)
                    For Channel As Integer = 0 To Format.Channels - 1
                        Dim Value As Short = NextSample(Channel)
                        Ring(At + Channel * 2) = CByte(Value And &HFF)
                        Ring(At + Channel * 2 + 1) = CByte((Value >> 8) And &HFF)
                    Next
                    SourceFrame += 1
                    For Each Position As BufferPositionNotify In Notifications
                        ' Once an event is gone, nobody waits for this buffer any more.
                        If Position.Offset >= At AndAlso Position.Offset < At + Block AndAlso Not Signal(Position.EventNotifyHandle) Then Return
                    Next
                    Written += Block
                End While
            Loop While Running
        End Sub

        Public Sub [Stop]()
            Running = False
        End Sub

        Public Sub Dispose()
            [Stop]()
        End Sub

        Private Function NextSample(ByVal Channel As Integer) As Short
            Dim Index As Integer = SourceFrame * SourceChannels + Math.Min(Channel, SourceChannels - 1)
            If Index < Source.Length Then Return Source(Index)
            Return 0
        End Function

        ''' <summary>
        ''' Sets the event of that handle; False when the handle is closed.
        ''' </summary>
        Private Shared Function Signal(ByVal Handle As IntPtr) As Boolean
            Dim Signaled As New EventWaitHandle(False, EventResetMode.AutoReset)
            Signaled.SafeWaitHandle = New SafeWaitHandle(Handle, False)
            Try
                Return Signaled.Set()
            Catch Ex As IOException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns Count values of the given type read from the ring at Offset, wrapping at its end.
        ''' </summary>
        Public Function Read(ByVal Offset As Integer, ByVal ReturnedDataType As Type, ByVal Flags As LockFlag, ByVal ParamArray Ranks() As Integer) As Array
            Dim Result As Array = Array.CreateInstance(ReturnedDataType, Ranks(0))
            Dim Bytes(System.Buffer.ByteLength(Result) - 1) As Byte
            For I As Integer = 0 To Bytes.Length - 1
                Bytes(I) = Ring((Offset + I) Mod Ring.Length)
            Next
            System.Buffer.BlockCopy(Bytes, 0, Result, 0, Bytes.Length)
            Return Result
        End Function
    End Class

    Public Class Notify
        Private Buffer As CaptureBuffer

        Public Sub New(ByVal Buffer As CaptureBuffer)
            Me.Buffer = Buffer
        End Sub

        Public Sub SetNotificationPositions(ByVal Positions() As BufferPositionNotify)
            Buffer.Notifications = Positions
        End Sub
    End Class
End Namespace
