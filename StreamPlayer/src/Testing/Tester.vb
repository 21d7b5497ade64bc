' Runs a fixed series of smoke checks on arrays, WAV streaming, filter math, GDI+ drawing and
' DirectSound, and reports progress and errors only as text through the Out event. StartTest calls
' each check in order, and each check has its own Try, so a failure is reported and the next check
' still runs. Apart from whether a call throws, results are never inspected; the one exception is
' StreamTest, which warns when the reader never reports its end. The window handle given to the
' constructor is the only shared state, and DeviceTest and BufferTest use it for the DirectSound
' cooperative level. Handlers must be attached to Out before StartTest is called, because
' RaiseEvent with no handler does nothing.
Option Explicit On
Option Strict On

Imports Microsoft.DirectX.DirectSound
Imports System.Drawing
Imports System.IO
Imports StreamPlayer.Filters
Namespace Testing
	
	Public Class Tester
		''' <summary>
		''' Contiene el manejador que utiliza el player
		''' </summary>
		''' <remarks></remarks>
		Private Handle As IntPtr

        ''' <summary>
        ''' Inicializar un objeto de pruebas
        ''' </summary>
        ''' <param name="Handle">Manejador de la ventana del player</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Handle As IntPtr)
            Me.Handle = Handle
        End Sub

        ''' <summary>
        ''' Iniciar el testing
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub StartTest()
            ' This outer handler only sees what escapes the per-check handlers, such as an
            ' exception thrown by an Out handler.
            Try
				RaiseEvent Out("Release testing...")
				ArrayTest()
                StreamTest()
				FMathTest()
				GraphicsTest()
				DeviceTest()
				BufferTest()
			Catch EX As Exception
				RaiseEvent Out("Can't make testing: " & EX.Message)
			End Try
        End Sub

        ''' <summary>
        ''' Escribir con afirmaciones el proceso de pruebas
        ''' </summary>
        ''' <param name="Text"></param>
        ''' <remarks></remarks>
        Public Event Out(ByVal Text As String)

        ''' <summary>
        ''' Visualizar las pruebas de arrays
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ArrayTest()
            RaiseEvent Out("Array test...")
            Try
                ' VB takes 44100 as the upper bound, so the array holds 44101 elements, indexes 0
                ' to 44100, and the loop writes all of them.
                Dim B(44100) As Short
                Dim I As Integer
                For I = 0 To B.Length - 1
                    B(I) = 10
                Next
            Catch EX As Exception
                RaiseEvent Out("Array test error: " & EX.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Visualizar pruebas de streaming
        ''' </summary>
        ''' <remarks></remarks>
		Private Sub StreamTest()
            RaiseEvent Out("Stream test...")
			Try
				Dim Reader As New WavFileReader(My.Resources.Cymbal1)
				Dim FrameReader As WaveFileBufferRead = Reader.GetReader
				Dim Reading As Boolean = True
				Dim L As Short
				Dim R As Short
                Dim Pos As Integer
				' Limits the run to Data.Count * 2 + 1 Read calls; for example, with Count = 1000,
				' Pos runs 0 to 2000. A reader that ends within that limit leaves Reading False.
				For Pos = 0 To Reader.Data.Count * 2
					' Stops as soon as a Read has returned False, leaving Reading False.
					If Reading = False Then Exit For
					Reading = FrameReader.Read(L, R)
				Next
				' Reading is still True only if Read never returned False within the limit, and
				' that case is reported as a warning rather than an error.
				If Reading Then
					RaiseEvent Out("Warning: Stream test: WavFileReader doesn't stop reading")
				End If
			Catch EX As Exception
				RaiseEvent Out("Stream test: " & EX.Message)
			End Try
		End Sub

        ''' <summary>
        ''' Visualizar pruebas de matematicas de filtros
        ''' </summary>
        ''' <remarks></remarks>
		Private Sub FMathTest()
			Try
                RaiseEvent Out("Fitler math test...")
				Dim M As New FilterMath
				' Blocks the calling thread for two seconds, because StartTest runs synchronously.
				System.Threading.Thread.Sleep(2000)

                RaiseEvent Out("Filter math Add...")
                Dim I1 As Integer
                ' Each sweep covers all 65536 Short values, from -32768 to 32767, and uses an
                ' Integer counter because a Short counter would overflow on the step past 32767.
                ' Return values are discarded, so only thrown exceptions count as failures.
                For I1 = Short.MinValue To Short.MaxValue
                    M.Add(CShort(I1), CShort(I1))
                Next

                RaiseEvent Out("Filter math GetWahAlpha1...")
                Dim I2 As Integer
                For I2 = Short.MinValue To Short.MaxValue
                    M.GetWahAlpha1(CShort(I2))
                Next

                RaiseEvent Out("Filter math GetWahAlpha2...")
                Dim I3 As Integer
                For I3 = Short.MinValue To Short.MaxValue
                    M.GetWahAlpha2(CShort(I3))
                Next

                RaiseEvent Out("Filter math Lerp...")
                Dim I4 As Integer
                For I4 = Short.MinValue To Short.MaxValue
                    M.Lerp(CShort(I4), CShort(I4), 128, 128)
                Next

                RaiseEvent Out("Filter math Multiply...")
                Dim I5 As Integer
                For I5 = Short.MinValue To Short.MaxValue
                    ' Called through the type rather than through M, so Multiply is Shared; its
                    ' second argument is the Integer counter itself.
                    FilterMath.Multiply(CShort(I5), I5)
                Next

                RaiseEvent Out("Filter math Sin...")
                Dim I6 As Integer
                For I6 = Short.MinValue To Short.MaxValue
                    ' I6 / Short.MaxValue is floating-point division, so inputs run from about
                    ' -1.00003 (-32768/32767) up to exactly 1.0 before CSng.
                    M.Sin(CSng(I6 / Short.MaxValue))
                Next

                RaiseEvent Out("Filter math SoftClipping...")
                Dim I7 As Integer
                For I7 = Short.MinValue To Short.MaxValue
                    M.SoftClipping(CShort(I7))
                Next

                RaiseEvent Out("Filter math SoftClipping...")
                Dim I8 As Integer
                For I8 = Short.MinValue To Short.MaxValue
                    M.SoftClipping(CShort(I8))
                Next

                RaiseEvent Out("Filter math Triangle...")
                Dim I9 As Integer
                For I9 = Short.MinValue To Short.MaxValue
                    M.Triangle(CSng(I9 / Short.MaxValue))
                Next

			Catch EX As Exception
				RaiseEvent Out("Filter math error: " & EX.Message)
			End Try
		End Sub

        ''' <summary>
        ''' Visualizar pruebas de videgrafica
        ''' </summary>
        ''' <remarks></remarks>
		Private Sub GraphicsTest()
            RaiseEvent Out("GraphicsTest...")
            Try
                RaiseEvent Out("Creating 32 bits bitmap")
                ' The same drawing sequence runs on 800x600 bitmaps in 32-bit premultiplied ARGB,
                ' 24-bit RGB and 16-bit RGB565. Using disposes each bitmap even if drawing throws,
                ' but the first exception skips the formats that follow.
                Using B1 As New Bitmap(800, 600, Imaging.PixelFormat.Format32bppPArgb)
                    TestGraphicsWithBitmap(B1)
                End Using

                RaiseEvent Out("Creating 24 bits bitmap")
                Using B2 As New Bitmap(800, 600, Imaging.PixelFormat.Format24bppRgb)
                    TestGraphicsWithBitmap(B2)
                End Using

                RaiseEvent Out("Creating 16 bits bitmap")
                Using B3 As New Bitmap(800, 600, Imaging.PixelFormat.Format16bppRgb565)
                    TestGraphicsWithBitmap(B3)
                End Using

            Catch EX As Exception
                RaiseEvent Out("GraphicsTest error: " & EX.Message)
            End Try
		End Sub

        ''' <summary>
        ''' Utilizado para probar las operaciones graficas
        ''' </summary>
        ''' <param name="B">Mapa de bits donde se hacen las pruebas</param>
        ''' <remarks></remarks>
		Private Sub TestGraphicsWithBitmap(ByVal B As Bitmap)
            ' There is no Try here, so any exception goes to GraphicsTest's handler.
            RaiseEvent Out("Creating graphics object")
            Using G As Graphics = Graphics.FromImage(B)
                RaiseEvent Out("Drawing...")
                ' Pixels are never read back, so only whether each call throws matters; the text
                ' ends up black on a black background.
                G.Clear(Color.White)
                G.DrawLine(Pens.Black, 0, 0, 100, 100)
                G.Clear(Color.Black)
                RaiseEvent Out("Drawing text...")
                Using TextFont As New Font("Arial", 12)
                    G.DrawString("Text", TextFont, Brushes.Black, 0, 0)
                End Using
                RaiseEvent Out("Disposing...")
            End Using
		End Sub

        ''' <summary>
        ''' Hacer pruebas con el dispositivo de sonido
        ''' </summary>
        ''' <remarks></remarks>
		Private Sub DeviceTest()
			Try
				RaiseEvent Out("Device test...")
                RaiseEvent Out("Create device...")
                ' The parameterless constructor opens the default playback device, which is
                ' disposed right after the cooperative level is set.
                Dim device As New Device
                RaiseEvent Out("Set device coop level...")
                device.SetCooperativeLevel(Handle, CooperativeLevel.Normal)
                device.Dispose()
            Catch ex As Exception
                RaiseEvent Out("Device test error: " & ex.Message)
			End Try
		End Sub

        ''' <summary>
        ''' Hacer pruebas de creacion de buffers de sonido
        ''' </summary>
        ''' <remarks></remarks>
		Private Sub BufferTest()
			Try
                RaiseEvent Out("Buffer test...")
                RaiseEvent Out("Create device...")
                Dim device As New Device
                RaiseEvent Out("Set device coop level...")
                device.SetCooperativeLevel(Handle, CooperativeLevel.Normal)
                RaiseEvent Out("Create wave format...")

                ' Latency is in milliseconds, because CreateBuffer scales AverageBytesPerSecond by
                ' Latency / 1000.
                Dim SamplesPerSecond As Integer = 44100
                Dim Latency As Single = 400

                ' Instalar formato
                Dim Format As New WaveFormat
                Format.BitsPerSample = 16
                Format.Channels = 2
                ' BlockAlign = 2 channels * 16 bits / 8 = 4 bytes per frame, and
                ' AverageBytesPerSecond = 44100 * 4 = 176400.
                Format.BlockAlign = CShort((Format.Channels * Format.BitsPerSample) / 8)
                Format.FormatTag = WaveFormatTag.Pcm
                Format.SamplesPerSecond = SamplesPerSecond
                Format.AverageBytesPerSecond = Format.SamplesPerSecond * Format.BlockAlign

                ' Eight combinations are tried: software then hardware, each with no controls,
                ' then volume, then volume plus pan, then all three plus effects. CreateBuffer has
                ' no Try, so the first failing combination ends the rest.
                CreateBuffer(Format, CInt(Latency), device, False, False, False, False)

                CreateBuffer(Format, CInt(Latency), device, False, True, False, False)

                CreateBuffer(Format, CInt(Latency), device, False, True, True, False)

                CreateBuffer(Format, CInt(Latency), device, False, True, True, True)

                CreateBuffer(Format, CInt(Latency), device, True, False, False, False)

                CreateBuffer(Format, CInt(Latency), device, True, True, False, False)

                CreateBuffer(Format, CInt(Latency), device, True, True, True, False)

                CreateBuffer(Format, CInt(Latency), device, True, True, True, True)
                device.Dispose()
			Catch EX As Exception
				RaiseEvent Out("BufferTest error: " & EX.Message)
			End Try
		End Sub

        ''' <summary>
        ''' Crear un buffer de sonido de prueba
        ''' </summary>
        ''' <param name="Format">Formato</param>
        ''' <param name="Latency">Latencia</param>
        ''' <param name="Device">Dispositivo</param>
        ''' <param name="LocateInHardware">Si trabaja en hardware</param>
        ''' <param name="ControlVolume">Si se controla el volumen</param>
        ''' <param name="ControlPan">Si se controla el paneo</param>
        ''' <param name="ControlEffets">Si se controla el entorno</param>
        ''' <remarks></remarks>
		Private Sub CreateBuffer( _
				ByVal Format As WaveFormat, ByVal Latency As Integer, ByVal Device As Device, _
				ByVal LocateInHardware As Boolean, ByVal ControlVolume As Boolean, ByVal ControlPan As Boolean, ByVal ControlEffets As Boolean)
            RaiseEvent Out("Create buffer LocateInHardware: " & CStr(LocateInHardware) & " ControlVolume: " & CStr(ControlVolume) & " Pan: " & CStr(ControlPan) & " ControlEffects: " & CStr(ControlEffets))
			Dim Description As New BufferDescription(Format)
            ' With the format from BufferTest this gives 176400 * (400 / 1000) = 70560 bytes.
            ' Floating-point division keeps latencies under one second from truncating to zero.
            Description.BufferBytes = CInt(Format.AverageBytesPerSecond * (Latency / 1000))
			Description.ControlPan = ControlPan
			Description.GlobalFocus = False
			' Hardware and software location are always set as opposites, so exactly one of them
			' is requested.
			Description.LocateInHardware = LocateInHardware
			Description.LocateInSoftware = Not LocateInHardware
			Description.ControlEffects = ControlEffets
			Description.ControlVolume = ControlVolume
			' Only creation is exercised; nothing is written or played before the buffer is
			' disposed.
			Dim Buffer As New SecondaryBuffer(Description, Device)
			Buffer.Dispose()
		End Sub
	End Class
End Namespace
