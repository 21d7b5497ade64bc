' Generates a periodic tone by stepping through shared 10,000-entry sine and triangle tables,
' which are scaled to Short.MaxValue and built by the first Beep constructed. SetFrequency turns a
' frequency into a table step per sample. Each Process call emits the entry under WritePointer, or
' a square level, and then advances by that step while SpeedErr carries the fraction. OsciType
' picks the table or the square path.
Imports StreamPlayer.Filters.DSP.FM
Imports System.Runtime.CompilerServices

Namespace Filters.DSP
    ''' <summary>
    ''' Hat beliebige verschiedene Werte um einen Ton mit einer Frequens zu erzeugen
    ''' und kann
    ''' (aber hier nicht)
    ''' als einzelne Wellenform genuetzt werden
    ''' </summary>
    Public Class Beep
        Inherits DSPFilter
        Implements ICloneable

        ''' <summary>
        ''' These tables are shared by every Beep and have equal capacity, which SetFrequency and
        ''' SquareFunc rely on.
        ''' </summary>
        Public Shared SineTable, TriangleTable As Data.CircularBuffer
        ''' <summary>
        ''' Speed is measured in table entries per sample. The default of 200, with 10,000 entries
        ''' at 44100 samples per second, gives 882 Hz.
        ''' </summary>
        Private Speed As Single = 200, SpeedErr As Single
        Private WritePointer As Int32
        Public Table As Data.CircularBuffer

        Public UsePulseWidth As Boolean

        Private _OsciType As FM.OscillatorType = FM.OscillatorType.Sine

        Private Function Triangle(ByVal I As Single) As Object
            I = I Mod 2
            Dim Sign As Single = 1
            If I > 1 Then
                I -= 1
                Sign = -1
            End If
            Dim Value As Single
            If I < 0.5 Then
                Value = I / 0.5!
            Else
                Value = 1 - (I - 0.5) / 0.5
            End If
            Return Value * Sign

        End Function

        Public Sub New()
            If IsNothing(SineTable) Then
                SineTable = New Data.CircularBuffer(10000)
                TriangleTable = New Data.CircularBuffer(SineTable.Capacity)
                For i = 0 To SineTable.Capacity - 1
                    Dim Wave As Double = Math.Sin(i / SineTable.Capacity * Math.PI * 2)
                    SineTable.Write(Wave * Short.MaxValue)

                    Wave = Triangle(i / SineTable.Capacity * 2)
                    TriangleTable.Write(Wave * Short.MaxValue)
                Next
            End If
            Amplitude = 0.5
            OsciType = FM.OscillatorType.Sine
            DutyCycle = 0.5

            Table = SineTable
        End Sub

        Public Sub SetFrequency(ByVal Freq As Single, ByVal SamplesPerSecond As Int32)

            ' For 440 Hz at 44100 this gives 10000*440/44100, about 99.77 entries per sample.
            Speed = SineTable.Capacity * Freq / SamplesPerSecond

        End Sub

        Public Property OsciType() As FM.OscillatorType
            Get
                Return _OsciType
            End Get
            Set(ByVal value As FM.OscillatorType)
                _OsciType = value

                Select Case _OsciType
                    Case FM.OscillatorType.Sine
                        Table = SineTable
                        UsePulseWidth = False

                    Case FM.OscillatorType.Triangle
                        Table = TriangleTable
                        UsePulseWidth = False

                    Case FM.OscillatorType.Square
                        UsePulseWidth = True
                End Select
            End Set
        End Property

        Private _Ampli As Single = 1
        Private bAmpli As Byte
        Public Property Amplitude() As Single
            Get
                Return _Ampli
            End Get
            Set(ByVal value As Single)
                ' The Single feeds the table path, while the byte form and the MaxAmpli derived
                ' from it feed the square path, so all three are set together.
                _Ampli = value
                bAmpli = FMath.ToByte(value)
                MaxAmpli = FMath.Multiply(32766S, bAmpli)
            End Set
        End Property
        Private MaxAmpli As Int16
        Private _DutyCycle1000 As Int32 = 500
        Public Property DutyCycle() As Single
            Get
                Return _DutyCycle1000 / 1000!
            End Get
            Set(ByVal value As Single)

                _DutyCycle1000 = value * 1000!
            End Set
        End Property

        Private Function SquareFunc() As Int16
            ' With a duty of 500 and 10,000 entries, the first 5000 pointer positions give
            ' +MaxAmpli and the rest give -MaxAmpli.
            Dim CountIn As Int32 = (_DutyCycle1000 * Table.Capacity) \ 1000
            If WritePointer < CountIn Then
                Return MaxAmpli
            Else
                Return -MaxAmpli
            End If
        End Function
        Public Overrides Sub Process()
            ' Whole-step phase accumulator: with Speed 2.5 the steps run 2, 2, 3, 2, 3, and so on,
            ' so SpeedErr keeps the average at 2.5 entries per sample.
            Dim TableStep As Int32 = Math.Floor(Speed) + Math.Floor(SpeedErr)
            SpeedErr += Speed - TableStep

            If UsePulseWidth Then
                Outputs = SquareFunc()
            Else
                Outputs = Table.ReadAtAbsoluteIndex(WritePointer) * _Ampli
            End If

            Table.StepPointer(TableStep, WritePointer)
        End Sub

        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' WritePointer is not copied, so the clone starts at table position zero. A Table
            ' assigned directly, rather than through OsciType, is not carried over either.
            Dim NewBeep As New Beep
            NewBeep.Speed = Speed
            NewBeep.SpeedErr = SpeedErr
            NewBeep.Amplitude = Amplitude
            NewBeep.DutyCycle = DutyCycle
            NewBeep.OsciType = OsciType
            Return NewBeep
        End Function
    End Class
End Namespace
