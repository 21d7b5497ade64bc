' Synthesizes plucked strings. GuitarCharacter bundles filter, seed and sustain settings, and
' Guitar turns each note request into either one MonoGuitar or a DualGuitar made of two slightly
' detuned MonoGuitars. PluckNoise and PluckNoiseReader supply resampled noise tables. On note on,
' a MonoGuitar fills a burst buffer with seeded, low-pass filtered, envelope-shaped noise one
' delay line long. Each processed sample feeds that burst, and then zeros, into a DSPString, whose
' output is multiplied by an exponential decay.
Imports StreamPlayer.Data
Imports StreamPlayer.Filters
Imports StreamPlayer.Filters.DSP
Imports StreamPlayer.Filters.DSP.Subtractive
Imports StreamPlayer.Filters.DSP.Effects
Imports StreamPlayer.Music
Namespace Instruments.Applied
	Public Structure GuitarCharacter
		''' <summary>
		''' The values are used as Random seeds in PluckString, so each character's burst is
		''' identical on every pluck.
		''' </summary>
		Enum GuitarSeed
			Acustic = 1000
			Nasal = 400
		End Enum
		Public StringFilterFreq As Single
		Public StringFilterQ As Single
		Public PickCutOffFreq As Single
		Public PickCutOffQ As Single
        Public Seed As GuitarSeed

        Public Resonance As Single

		Public Sub New(ByVal StringFilterFreq As Single, ByVal StringFilterQ As Single, ByVal PickCutOffFreq As Single, ByVal PickCutOffQ As Single, ByVal Resonance As Single, ByVal SustainTime As Single, ByVal Seed As GuitarSeed)
			Me.StringFilterFreq = StringFilterFreq
			Me.StringFilterQ = StringFilterQ
            Me.PickCutOffFreq = PickCutOffFreq
            Me.PickCutOffQ = PickCutOffQ
            Me.Seed = Seed
            Me.Resonance = Resonance

			Dim Level As Single = 0.1
			' Chosen so that GetEnvelopeVolume falls to Level at SustainTime. With SustainTime 8,
			' ln(0.1) is about -2.303, giving a constant near 3.474, and e^(-8/3.474) is 0.1.
			sustainConstant = -SustainTime / Math.Log(Level)
		End Sub
		''' <summary>
		''' Presets pass string frequency, string Q, pick cutoff, pick Q, resonance, sustain time
		''' and seed, in that order.
		''' </summary>
		Public Shared ReadOnly Property NylonDampedGuitar() As GuitarCharacter
			Get
				Return New GuitarCharacter(15, 6, 20, 1, 1, 8, GuitarSeed.Acustic)
			End Get
        End Property
		Public Shared ReadOnly Property NylonGuitar() As GuitarCharacter
			Get
                Return New GuitarCharacter(20, 6, 10, 1, 1, 8, GuitarSeed.Acustic)
			End Get
        End Property
		Public Shared ReadOnly Property SteelGuitar() As GuitarCharacter
			Get
                Return New GuitarCharacter(20, 10, 20, 1, 1, 8, GuitarSeed.Acustic)
			End Get
        End Property
		''' <summary>
		''' Same arguments as NylonGuitar.
		''' </summary>
		Public Shared ReadOnly Property Bass() As GuitarCharacter
			Get
                Return New GuitarCharacter(20, 6, 10, 1, 1, 8, GuitarSeed.Acustic)
			End Get
		End Property
        ''' <summary>
        ''' Differs from SteelGuitar only in its seed.
        ''' </summary>
        Public Shared ReadOnly Property ElectricGuitar() As GuitarCharacter
            Get
                Return New GuitarCharacter(20, 10, 20, 1, 1, 8, GuitarSeed.Nasal)
            End Get
        End Property
        ''' <summary>
        ''' Time constant in seconds for the exponential amplitude decay applied by MonoGuitar.
        ''' </summary>
        Public sustainConstant As Single
    End Structure
End Namespace

Namespace Instruments.Applied
    Public Class Guitar
        Inherits Instrument

        Public Character As GuitarCharacter
        Private LFilter As New DSP.Effects.Resonance
        ''' <summary>
        ''' Shared noise tables, each holding one random cycle at the given frequency, built once
        ''' for all instances.
        ''' </summary>
        Public Shared LowPluckNoise As New PluckNoise(500, 82)
        Public Shared HiPluckNoise As New PluckNoise(1000, 440)

        Public Sub New(ByVal Character As GuitarCharacter, ByVal PitchOffset As Integer, ByVal Volume As Single, ByVal DualPick As Boolean)
            MyBase.new(PitchOffset, Volume)
            Me.Character = Character
            ' Scales the resonance effect's B coefficient by the character's resonance factor.
            LFilter.B *= Character.Resonance
            Me.DualPick = DualPick
        End Sub

        Private PluckImpulse As New PluckNoise(Samples.PluckSamples.PluckNoise.Value.GetReader, MusicHelper.CalcNoteFreq(-3))
        Private DualPick As Boolean
        Protected Overrides Function InternGetNote(ByVal NoteIndex As Integer, ByVal Force As Single) As MonoPlayer
            Dim NewMonoPlayer As MonoPlayer


            Dim PickCutFrequency = Character.PickCutOffFreq
            Dim StringCutFrequency = Character.StringFilterFreq
            Dim StringCutQ = Character.StringFilterQ
            ' Every note uses the low pluck noise table, whatever its pitch.
            Dim Noise As PluckNoise = LowPluckNoise

            ' Dual pick builds two strings detuned by plus and minus 0.25 percent; otherwise a
            ' single string with FreqOffset 0 sounds exactly at the note frequency.
            If DualPick Then
                NewMonoPlayer = New DualGuitar(NoteIndex, Force, PickCutFrequency, Character.PickCutOffQ, StringCutFrequency, StringCutQ, SamplesPerSecond, Volume, PitchOffset, Character.sustainConstant, Noise, Character.Seed)
            Else
                NewMonoPlayer = New MonoGuitar(NoteIndex, Force, PickCutFrequency, Character.PickCutOffQ, StringCutFrequency, StringCutQ, SamplesPerSecond, Volume, PitchOffset, Character.sustainConstant, Noise, 0.0!, Character.Seed)
            End If

            Return NewMonoPlayer

        End Function
        Protected Overrides Sub BodyFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
        End Sub

        Public Class MonoGuitar
            Inherits MonoPlayer
            ''' <summary>
            ''' The string model; its delay line length also sizes the burst buffer and the noise
            ''' reader.
            ''' </summary>
            Public Player As DSPString


            ''' <summary>
            ''' Low-pass filter for the pluck noise; its state carries over from one pluck to the
            ''' next because it is never reset.
            ''' </summary>
            Private PickLP As BiQuad

            Private Force As Single
            Private Volume As Single
            Private Seed As GuitarCharacter.GuitarSeed
            Dim Noise As PluckNoiseReader
            ''' <summary>
            ''' Holds the excitation burst, which is fed into the string one sample at a time.
            ''' </summary>
            Private Brust As Data.CircularBuffer




            Private SustainConstant As Single
            Private FreqVol As Single
            Private PickVol As Single

            Private Initted As Boolean

            Private CreationFreq As Single

            ''' <summary>
            ''' Counts seconds from the first processed sample at 44100 Hz and drives the decay
            ''' envelope; NoteOn does not reset it.
            ''' </summary>
            Private TimeSinceNoteOn As Double

            Dim Read As Boolean

            Public DisableRendering As Boolean
            ''' <summary>
            ''' Exponential decay e^(-Time/SustainConstant), which equals 1 at Time 0.
            ''' </summary>
            Public Function GetEnvelopeVolume(ByVal Time As Single) As Single
                Return Math.Pow(Math.E, -Time / SustainConstant)
            End Function
            Public Sub New(ByVal NoteIndex As Integer, ByVal Force As Single, ByVal PickCutFreq As Single, ByVal PickCutQ As Single, ByVal StringFilterFreq As Single, ByVal StringFilterQ As Single, ByVal SamplesPerSecond As Integer, ByVal Volume As Single, ByVal PitchOffset As Integer, ByVal SustainConstant As Single, ByVal Noise As PluckNoise, ByVal FreqOffset As Single, ByVal Seed As GuitarCharacter.GuitarSeed)
                MyBase.New(PitchOffset)
                Dim NewFreq As Single = MusicHelper.CalcNoteFreq(NoteIndex + PitchOffset)


                CreationFreq = NewFreq

                Player = New DSPString
                ' Positive offsets raise the pitch and negative ones lower it by the same ratio.
                ' At 440 Hz, +0.0025 gives about 441.1 Hz and -0.0025 gives 440/1.0025, about
                ' 438.9 Hz. An offset of zero takes the Else branch and leaves the frequency
                ' unchanged.
                If FreqOffset > 0 Then
                    Player.SetFrequency(NewFreq * (1 + FreqOffset), SamplesPerSecond)
                Else
                    Player.SetFrequency(NewFreq / (1 - FreqOffset), SamplesPerSecond)
                End If

                ' The string frequency setting is in kHz, so 20 becomes 20000. The third argument
                ' is the note frequency, capped at 329, times StringFilterQ/10000, then capped at
                ' 0.95. For example, Q 6 at 440 Hz gives 329 × 0.0006 ≈ 0.197, and at 110 Hz gives
                ' 0.066.
                Player.Filter = BiQuad.LowPassFilter(44100, StringFilterFreq * 1000, Math.Min(Math.Min(NewFreq, 329) * (StringFilterQ / 10000), 0.95!))

                ' Sized one larger than the burst PluckString writes, which is exactly one delay
                ' line length.
                Brust = New Data.CircularBuffer(Player.DelayLine.Length + 1)

                PickLP = BiQuad.LowPassFilter(44100, PickCutFreq * 1000, 0.001 * PickCutQ)

                ' The pick gain falls as pick cutoff and Q rise: NylonGuitar (10, 1) gives 10, and
                ' SteelGuitar (20, 1) gives 5.
                PickVol = 100.0! / (PickCutQ * PickCutFreq)

                Me.Force = Force
                Me.Volume = Volume
                Me.SustainConstant = SustainConstant

				Me.Noise = Noise.GetReader(Player.DelayLine.Length)

                Me.Seed = Seed

                Me.FreqVol = 1.0!
                Initted = True
            End Sub

            Protected Overrides Function InternIsSlepping() As Boolean
                Return True
            End Function
            Protected Overrides Sub InternNoteOff()
                ' Release lowers the string damping factor from the 0.998 set while the key is
                ' held to 0.8.
                Player.LinearDamping = 0.8
            End Sub
            Protected Overrides Sub InternNoteOn()


                ' Each note on rewrites the burst, so retriggering restarts the excitation.
                PluckString(Force)
                Player.LinearDamping = 0.998

            End Sub

            Private Sub PluckString(ByVal Force As Single)
                ' Clearing discards any unread part of a previous burst.
                Brust.Clear()
                ' A fresh Random with the character seed yields the same noise sequence on every
                ' pluck.
                Dim Rnd As New Random(Seed)

                Dim I As Integer, Vol As Single
                Dim NoiseValue As Short

                For I = 0 To Player.DelayLine.Length - 1
                    ' Sums a value in [0, 32767] and one in [-32768, 0], so the noise spans
                    ' roughly the whole Short range.
                    NoiseValue = Rnd.NextDouble * Short.MaxValue + Rnd.NextDouble * Short.MinValue
                    ' The envelope position runs from 0 toward 1 across the delay line length.
                    Vol = CalcBrustVolume(0.1, 0, I / Player.DelayLine.Length)
                    ' Each noise sample is low-passed, shaped, scaled by half the pick gain and by
                    ' force, then clamped before it is stored.
                    Brust.Write(Filters.Filter.Clamp(PickLP.Process(NoiseValue) * Vol * (PickVol * 0.5!) * Force))
                Next


                Read = True
            End Sub
            ''' <summary>
            ''' Linear attack, then a linear fall. With AttackTime 0.1 and FinalVolume 0, Time 0.05
            ''' gives 0.5 and Time 0.1 gives 1. Time 0.55 gives 1 - (0.45/0.9) = 0.5, and the value
            ''' reaches 0 at Time 1.
            ''' </summary>
            Private Function CalcBrustVolume(ByVal AttackTime As Single, ByVal FinalVolume As Single, ByVal Time As Single) As Single
                Dim AttackVol As Single
                Dim SustainVol As Single
                If Time < AttackTime Then
                    Return Time / AttackTime
                Else
                    AttackVol = 1 - AttackTime
                    Time -= AttackTime
                    SustainVol = Time / AttackVol
                    Return 1 - SustainVol * (1 - FinalVolume)
                End If
            End Function

            Protected Overloads Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
                Buffer.Filter(Samples)
                Dim I As Integer
                Dim Sample As Short
                For I = 0 To Samples - 1
                    Sample = Process()
                    Buffer.WriteAdd(Sample, Sample)
                Next


            End Sub

            Public Function Process() As Int16
                ' A zero is written ahead of each read, so once the stored burst has been consumed
                ' the string receives silence and only rings on.
                Brust.Write(0)
                ' The string output is multiplied by the decay envelope before the FreqVol gain
                ' and clamping are applied.
                Dim Value As Int16 = (Player.Process(Brust.Read) * GetEnvelopeVolume(TimeSinceNoteOn))
                Value = Filters.Filter.Clamp(Value * FreqVol)

                TimeSinceNoteOn += 1 / 44100.0#
                ' Turned off for strings inside a DualGuitar, which records their sum instead.
                If Not DisableRendering Then
                    RenderValue(Value)
                End If

                Return Value
            End Function

            Public Overrides ReadOnly Property SupportRendering() As Boolean
                Get
                    Return Not DisableRendering
                End Get
            End Property
        End Class

        Class DualGuitar
            Inherits MonoPlayer

            ''' <summary>
            ''' Two strings built from the same settings, one flat and one sharp by 0.25 percent.
            ''' </summary>
            Public G1, G2 As MonoGuitar
            Private TimeToPluck As Integer


            Public Sub New(ByVal NoteIndex As Integer, ByVal Force As Single, ByVal PickCutFreqMultiplier As Single, ByVal PickCutOffQ As Single, ByVal StringFilterFreq As Single, ByVal StringFilterQ As Single, ByVal SamplesPerSecond As Integer, ByVal Volume As Single, ByVal PitchOffset As Integer, ByVal SustainConstant As Single, ByVal Noise As PluckNoise, ByVal Seed As GuitarCharacter.GuitarSeed)
                MyBase.New(PitchOffset)

                G1 = New MonoGuitar(NoteIndex, Force, PickCutFreqMultiplier, PickCutOffQ, StringFilterFreq, StringFilterQ, SamplesPerSecond, Volume, PitchOffset, SustainConstant, Noise, -0.0025, Seed)
                G2 = New MonoGuitar(NoteIndex, Force, PickCutFreqMultiplier, PickCutOffQ, StringFilterFreq, StringFilterQ, SamplesPerSecond, Volume, PitchOffset, SustainConstant, Noise, 0.0025, Seed)

                ' G1 and G2 are built directly rather than through Instrument.GetNote, so Init
                ' never gives them a RenderedStream; disabling rendering keeps them from writing
                ' to it.
                G1.DisableRendering = True
                G2.DisableRendering = True
            End Sub
            Protected Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
                Buffer.Filter(Samples)
                Dim I As Integer
                Dim Sample1, Sample2, Sample3 As Short

                For I = 0 To Samples - 1
                    ' Countdown in samples: the second string is plucked 200 samples, about 4.5 ms
                    ' at 44100 Hz, after the first.
                    If TimeToPluck > 0 Then
                        TimeToPluck -= 1
                        If TimeToPluck = 0 Then G2.NoteOn()
                    End If


                    Sample2 = G1.Process()
                    Sample3 = G2.Process()
                    ' Both strings are processed every sample, including before G2 has been
                    ' plucked.
                    Sample1 = DSP.DSPFilter.FMath.Add(Sample2, Sample3)
                    RenderValue(Sample1)
                    Buffer.WriteAdd(Sample1, Sample1)
                Next
            End Sub
            Protected Overrides Function InternIsSlepping() As Boolean
                Return True
            End Function
            Protected Overrides Sub InternNoteOff()
                ' Clearing the countdown cancels the pending second pluck if the key is released
                ' within 200 samples.
                TimeToPluck = 0
                G1.NoteOff()
                G2.NoteOff()
            End Sub
            Protected Overrides Sub InternNoteOn()
                G1.NoteOn()
                TimeToPluck = 200
            End Sub
            Public Overrides ReadOnly Property SupportRendering() As Boolean
                Get
                    Return True
                End Get
            End Property


        End Class

        
    End Class
    ''' <summary>
    ''' A noise wavetable plus a chain of successively halved copies, for reading back at different
    ''' lengths.
    ''' </summary>
    Public Class PluckNoise
        Public Data() As Short
        Public MipMaps As Generic.List(Of Short())
        Public Frequency As Single
        Public Sub New(ByVal Seed As Integer, ByVal Freq As Single)
            Dim Rnd As New Random(Seed)

            Dim SamplesPerCycle As Single
            Dim I As Integer

            ' One cycle at Freq: for 440 Hz, 44100/440 ≈ 100.2, which gives a table of 100
            ' entries.
            SamplesPerCycle = 44100 / Freq

            ReDim Data(SamplesPerCycle - 1)

            For I = 0 To SamplesPerCycle - 1
                Data(I) = Rnd.NextDouble * Short.MaxValue + Rnd.NextDouble * Short.MinValue
            Next

            Me.Frequency = Freq

            GenerateMipmaps()
        End Sub
        ''' <summary>
        ''' Loads the table from a wave reader instead of random data; the mipmaps are built the
        ''' same way.
        ''' </summary>
        Public Sub New(ByVal Reader As WaveFileBufferRead, ByVal Freq As Single)
            Me.Frequency = Freq


            Dim i As Integer = 0
            ' Allocates Size + 1 entries, since the loop reads indexes 0 through Size.
            ReDim Data(Reader.Size)
            While i <= Reader.Size
                Reader.Read(Data(i), Data(i))
                i += 1
            End While

            GenerateMipmaps()
        End Sub
        ''' <summary>
        ''' Level 0 is Data itself. Each further level is half the previous length, using integer
        ''' division, and the chain ends at length 1.
        ''' </summary>
        Private Sub GenerateMipmaps()
            MipMaps = New Generic.List(Of Short())
            Dim SourceArr() As Short
            Dim DestArr() As Short
            Dim ArrLenght As Integer
            Dim I As Integer

            SourceArr = Data
            ArrLenght = SourceArr.Length

            MipMaps.Add(SourceArr)


            While ArrLenght > 1
                ArrLenght \= 2
                ReDim DestArr(ArrLenght - 1)
                For I = 0 To DestArr.Length - 1
                    ' Each value is halved before adding, so the average of two Short values stays
                    ' within Short range; an odd trailing element is dropped.
                    DestArr(I) = (SourceArr(I * 2) >> 1) + (SourceArr(I * 2 + 1) >> 1)
                Next
                MipMaps.Add(DestArr)
                SourceArr = DestArr
            End While

        End Sub
        ''' <summary>
        ''' Returns the first, largest level whose length is closer to Samples than half that length
        ''' is, roughly the first length below 4/3 of Samples. For example, with lengths 538, 269
        ''' and 134 and Samples 200, the result is index 2: 269 is 69 away while its half is only 66
        ''' away. The last level is returned if none qualifies.
        ''' </summary>
        Public Function GetNearestMipMap(ByVal Samples As Integer) As Integer
            Dim I As Integer
            Dim N1, N2 As Integer


            For I = 0 To MipMaps.Count - 1
                N1 = MipMaps(I).Length - Samples
                N2 = (MipMaps(I).Length / 2) - Samples
                If Math.Abs(N1) < Math.Abs(N2) Then
                    Return I
                End If
            Next

            Return MipMaps.Count - 1
        End Function
        Public Function GetReader(ByVal Samples As Integer) As PluckNoiseReader
            Return New PluckNoiseReader(Samples, Me)
        End Function
        Public Function GetReaderFreq(ByVal Frequency As Single) As PluckNoiseReader
            ' Reads the table at another pitch by scaling its length: 538 entries at 82 Hz
            ' requested at 164 Hz give 269 samples.
            Return GetReader(Data.Length * (Me.Frequency / Frequency))
        End Function
    End Class
    Public Structure PluckNoiseReader
        Private Data As Short()
        Private DataStep As Single
        Private ActualIndex As Single
        Private DataIndex As Integer
        Public Sub New(ByVal Samples As Integer, ByVal Parent As PluckNoise)
            Me.Data = Parent.MipMaps(Parent.GetNearestMipMap(Samples))
            ' Sets the step between reads so that Samples reads span the table from index 0 to its
            ' last index; 134 entries over 200 samples step by 0.665.
            DataStep = (Me.Data.Length - 1) / Samples
            ActualIndex = DataStep
            DataIndex = 0
        End Sub

        Public Function ReadNext() As Short
            Dim Reserved As Short
            Call ReadNext(Reserved)
            Return Reserved
        End Function
        Public Function ReadNext(ByRef Out As Short) As Boolean
            Dim Delta As Single
            Dim Index1, Index2 As Integer

            ' The position is recomputed from the read count each time rather than accumulated, so
            ' rounding error does not build up.
            ActualIndex = DataIndex * DataStep
			
            Index1 = Math.Floor(ActualIndex)
            Index2 = Math.Ceiling(ActualIndex)
            Delta = ActualIndex - Index1

            DataIndex += 1
            ' Linear interpolation between neighbouring entries: position 1.99 mixes 1 percent of
            ' entry 1 with 99 percent of entry 2.
            Out = (Me.Data(Index1) * (1 - Delta)) + (Me.Data(Index2) * (Delta))

            ' True while the upper neighbour lies before the last two entries of the table.
            Return Index2 < Me.Data.Length - 2

        End Function

    End Structure
End Namespace
