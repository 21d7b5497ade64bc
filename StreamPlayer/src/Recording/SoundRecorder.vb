' Captures audio on its own thread with DirectSound and hands it over as 16-bit samples. The
' constructor sizes one capture buffer and, when a device is given, a looping playback buffer. It
' then arms two position notifications on a shared AutoResetEvent and starts CaptureThreadWork.
' That thread waits for each notification, reads the half of the capture buffer just filled,
' echoes it to the playback buffer when one exists, and appends it to Buffer, which consumers read
' on other threads. StopRecording ends the loop and releases the DirectSound objects.
Imports Microsoft.DirectX.DirectSound

Namespace Recording
    Public Class SoundRecorder
        Private NotifySize As Integer
        Private CaptureBufferSize As Integer
        Private OutputBufferSize As Integer
        Private Const NUM_BUFFERS As Integer = 1
        Private CapBuffer As CaptureBuffer
        Private CaptureDevice As Capture
        Private DevBuffer As SecondaryBuffer
        Private Device As Microsoft.DirectX.DirectSound.Device
        Private resetEvent As System.Threading.AutoResetEvent
        Private captureNotify As Microsoft.DirectX.DirectSound.Notify
        Private CaptureThread As System.Threading.Thread
        Private Offset As Integer
        Public Buffer As Data.CircularBuffer
        Private WriteOffset As Integer
        Private Close As Boolean
        Public Shared ReadOnly Property WaveFormat() As Microsoft.DirectX.DirectSound.WaveFormat
            Get
                Return StreamPlayer.Sound.Streaming.StereoSoundPlayer.GetDefaultWaveFormat(1)
            End Get
        End Property
        ''' <summary>
        ''' This is half of the capture buffer expressed in milliseconds, treating bytes/2 as 16-bit
        ''' samples at 44100 Hz: a 4096-byte buffer gives 2048 × 1000 / 44100 ≈ 46.4 ms.
        ''' </summary>
        Public ReadOnly Property Delay() As Single
            Get
                Return CaptureBufferSize / 2.0F * 1000.0F / 44100.0F
            End Get
        End Property
        Public Sub New(ByVal Device As Microsoft.DirectX.DirectSound.Device)
            Me.Device = Device
            Dim format As Microsoft.DirectX.DirectSound.WaveFormat = WaveFormat
            ' One notification chunk is an eighth of a second of audio but at least 4096 bytes,
            ' rounded down to whole sample frames.
            NotifySize = CInt(Math.Max(4096, format.AverageBytesPerSecond / 8))
            NotifySize -= NotifySize Mod format.BlockAlign
            ' With NUM_BUFFERS at 1, the capture buffer is one chunk and each output read is half
            ' of it, e.g. 4096 and 2048 bytes.
            CaptureBufferSize = NUM_BUFFERS * NotifySize
            OutputBufferSize = CInt(NUM_BUFFERS * NotifySize / 2)
            CapBuffer = CreateCaptureBuffer()
            DevBuffer = CreateDeviceBuffer()
            SubscribeEvents()
            Offset = 0
            ' Holds five capture buffers' worth of 16-bit samples. It is made before the thread
            ' that writes to it starts.
            Buffer = New Data.CircularBuffer(CInt(CapBuffer.Caps.BufferBytes / 2 * 5))
            CaptureThread = New System.Threading.Thread(AddressOf CaptureThreadWork)
            CaptureThread.Start()
        End Sub
        Private Function CreateCaptureBuffer() As CaptureBuffer
            CaptureDevice = New Capture
            Return New CaptureBuffer(New CaptureBufferDescription With {.BufferBytes = CaptureBufferSize, .Format = WaveFormat}, CaptureDevice)
        End Function
        Private Function CreateDeviceBuffer() As SecondaryBuffer
            ' Without a device no playback buffer is made and the function returns Nothing, so
            ' capture still works and only the echo is skipped.
            If Not IsNothing(Device) Then
                Dim description As New BufferDescription
                description.BufferBytes = OutputBufferSize
                description.Format = WaveFormat
                description.DeferLocation = True
                description.GlobalFocus = True
                Return New SecondaryBuffer(description, Device)
            End If
        End Function
        Private Sub SubscribeEvents()
            resetEvent = New System.Threading.AutoResetEvent(False)
            captureNotify = New Microsoft.DirectX.DirectSound.Notify(CapBuffer)
            ' Both positions signal the same event, once as the first half fills and once at the
            ' end, so each wake-up corresponds to one half of the buffer.
            Dim halfPosition As New BufferPositionNotify
            Dim endPosition As BufferPositionNotify
            halfPosition.Offset = CInt(CapBuffer.Caps.BufferBytes / 2 - 1)
            halfPosition.EventNotifyHandle = resetEvent.SafeWaitHandle.DangerousGetHandle()
            endPosition = New BufferPositionNotify
            endPosition.Offset = CapBuffer.Caps.BufferBytes - 1
            endPosition.EventNotifyHandle = resetEvent.SafeWaitHandle.DangerousGetHandle()
            captureNotify.SetNotificationPositions(New BufferPositionNotify() {halfPosition, endPosition})
        End Sub
        Private Sub CaptureThreadWork()
            CapBuffer.Start(True)
            If Not IsNothing(DevBuffer) Then
                DevBuffer.Play(0, BufferPlayFlags.Looping)
            End If
            ' Close is read only between wake-ups, so the loop leaves after the next notification
            ' following StopRecording.
            While IsReady()
                resetEvent.WaitOne()
                ' OutputBufferSize / 2 shorts are exactly OutputBufferSize bytes, one half of the
                ' capture buffer; Offset then toggles between 0 and that half, e.g. 0, 2048, 0.
                Dim captured() As Short = CType(CapBuffer.Read(Offset, GetType(Short), LockFlag.None, CInt(OutputBufferSize / 2)), Short())
                If Not IsNothing(DevBuffer) Then
                    DevBuffer.Write(WriteOffset, captured, LockFlag.EntireBuffer)
                End If
                Buffer.Write(captured)
                Offset = (Offset + OutputBufferSize) Mod CaptureBufferSize
            End While
        End Sub
        Public Sub StopRecording()
            ' The loop sees Close only after its next wake-up, so the 1.5 × Delay sleep gives it
            ' time to do so. Once it has ended, the buffers, the device and the event are released.
            Close = True
            System.Threading.Thread.Sleep(CInt(Delay * 1.5F))
            CaptureThread.Join()
            CapBuffer.Stop()
            CapBuffer.Dispose()
            CaptureDevice.Dispose()
            If Not IsNothing(DevBuffer) Then
                DevBuffer.Stop()
                DevBuffer.Dispose()
            End If
            resetEvent.Close()
        End Sub
        Private Function IsReady() As Boolean
            Return Not Close
        End Function
    End Class
End Namespace
