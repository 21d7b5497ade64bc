' Builds a ready-to-use Instrument from a display name and picks the icon shown for it. A default
' guitar with the piano icon is created first, and the Select Case replaces or adjusts it for each
' recognised name. Guitars, basses, drums and the programmable instrument turn chorus skipping on
' and may attach a distortion filter. The FM-based names only swap the instrument. After the
' Select, the shared tail stamps the icon and name and scales the volume.
Imports StreamPlayer.Instruments
Namespace Instruments
    Public Class InstrumentFactory
        Public Shared Function GetInstrument(ByVal Name As String) As Instrument
            ' Any name not matched below, including unknown ones, returns this guitar with
            ' SkipChorus False and the piano icon. Note that its third argument is 2, while the
            ' explicit guitar cases pass 1.
            Dim Instrum As Instrument = New Instruments.Applied.Guitar(Applied.GuitarCharacter.NylonGuitar, -12, 2, False)
            Instrum.SkipChorus = False
            Dim InstrumImage As Image = My.Resources.piano
            ' Lowercasing makes the match case-insensitive. A Nothing Name raises a
            ' NullReferenceException here.
            Select Case Name.ToLower
                Case "programable"
                    Instrum = New Instruments.Applied.ProgInstrument(New Filters.Programable.ProgFilter)
                    Instrum.SkipChorus = True
                Case "organ 1"
                    Instrum = New Instruments.Applied.Organ(0, 1)
                    InstrumImage = My.Resources.piano
                    Instrum.SkipChorus = True
                Case "nylon guitar"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.NylonGuitar, -12, 1, False)
                    InstrumImage = My.Resources.acusticguitar
                    Instrum.SkipChorus = True
                Case "nylon dampped guitar"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.NylonDampedGuitar, -12, 1, False)
                    InstrumImage = My.Resources.acusticguitar
                    Instrum.SkipChorus = True
                Case "steel guitar"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.SteelGuitar, -12, 1, False)
                    InstrumImage = My.Resources.acusticguitar
                    Instrum.SkipChorus = True
                Case "twelve string guitar"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.SteelGuitar, -12, 1, True)
                    InstrumImage = My.Resources.acusticguitar
                    Instrum.SkipChorus = True
                Case "solo guitar"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.ElectricGuitar, -12, 1, False)
                    InstrumImage = My.Resources.electricguitar
                    Instrum.Distortion = New Filters.DSP.Effects.Wah().ToMonoFilter
                    Instrum.SkipChorus = True
                Case "overdriven guitar 1"
                    ' Unlike the other guitar cases, this one does not replace Instrum. The amp is
                    ' therefore attached to the default guitar built before the Select.
                    InstrumImage = My.Resources.electricguitar
                    Dim Over As New Filters.DSP.Effects.GuitarAmp With {.Volume = 1}
                    Instrum.Distortion = Over.ToMonoFilter
                    Instrum.SkipChorus = True
                Case "overdriven guitar 2"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.ElectricGuitar, -12, 1, False)
                    InstrumImage = My.Resources.electricguitar
                    ' Apart from the base instrument, the amp volume of 0.6 (against 1 for
                    ' "overdriven guitar 1") is the only difference between the two overdriven
                    ' cases.
                    Dim Over As New Filters.DSP.Effects.GuitarAmp With {.Volume = 0.6}
                    Instrum.Distortion = Over.ToMonoFilter
                    Instrum.SkipChorus = True
                Case "clean guitar"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.ElectricGuitar, -12, 1, False)
                    InstrumImage = My.Resources.electricguitar
                    Instrum.SkipChorus = True
                    ' Setting Distortion to Nothing explicitly guarantees no effect filter,
                    ' whatever the Guitar constructor may have assigned.
                    Instrum.Distortion = Nothing

                Case "bass smooth"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.Bass, -24, 5, False)
                    InstrumImage = My.Resources.bass
                    Instrum.Distortion = New Filters.DSP.Effects.BassOver().ToMonoFilter
                    Instrum.SkipChorus = True
                Case "bass"
                    Instrum = New Instruments.Applied.Guitar(Applied.GuitarCharacter.Bass, -24, 5, False)
                    InstrumImage = My.Resources.bass
                    Instrum.SkipChorus = True
                ' Both spellings are accepted, and the 2.5 goes straight to the DrumKit
                ' constructor.
                Case "drumkit", "drum kit"
                    Instrum = New Instruments.Applied.DrumKit(2.5)
                    InstrumImage = My.Resources.drums
                    Instrum.SkipChorus = True
                ' None of the FM cases set SkipChorus or an icon. They keep False and the piano
                ' image from the defaults above.
                Case "piano"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.Piano)
                Case "synth string"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.SynthString)
                Case "square lead"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.SquareLead)
                Case "triangle lead"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.TriangleLead)
                Case "marimba"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.Marimba)
                Case "synth bass"
                    ' This value is set before the shared scaling below, so a synth bass ends with
                    ' Volume 5.0.
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.SynthBass) : Instrum.Volume = 1.0
                Case "synth bass smooth"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.SynthBassSmooth)
                Case "synth bass hard"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.SynthBassHard)
                Case "pad"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.Pad)
                Case "clarinet"
                    Instrum = New Instruments.Applied.FMInstrument(Filters.DSP.FM.OsciPair.Clarinet)
            End Select
            Instrum.Icon = InstrumImage
            ' The caller's original casing is stored, not the lowercased match key.
            Instrum.Name = Name
            ' The scaling applies to every returned instrument, so any volume set inside a case is
            ' a pre-scale value, e.g. 1.0 becomes 5.0.
            Instrum.Volume *= 5

            Return Instrum
        End Function
    End Class
End Namespace
