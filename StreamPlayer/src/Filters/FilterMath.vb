' Precomputes Short lookup tables for sample math: 65536-entry tables for soft clipping, sine,
' triangle, sawtooth and two-pole coefficients, and a 65536 by 256 table for multiplying a sample
' by a byte factor. New starts the multiplication table through a delegate's BeginInvoke and
' builds the rest synchronously; until that call completes, Multiply computes the product
' directly, so results match either way. The To* helpers map Shorts and Bytes to fractions and
' back, and Add saturates.
Namespace Filters
    Public Class FilterMath
        Dim MultiplyLookUp(,) As Short
        Dim SoftClippingLookUp() As Short
        Dim SinLookUp() As Short
        Dim TriangleLookUp() As Short
        Dim SawtoothLookUp() As Short
        Dim WahAlpha1LookUp() As Short
        Dim WahAlpha2LookUp() As Short
        ''' <summary>
        ''' Builds 65536 entries because the array bound is inclusive. Entry Index holds
        ''' Generator(Index - 32768).
        ''' </summary>
        Shared Function GenerateTable(ByVal Generator As Func1) As Short()
            Dim Table(UShort.MaxValue) As Short
            Dim Value As Integer = Short.MinValue
            For Index As Integer = 0 To Table.Length - 1
                Table(Index) = Generator.Invoke(Value)
                Value += 1
            Next
            Return Table
        End Function
        Shared Function GenerateTable(ByVal Generator As Func2) As Short(,)
            ' 65536 by 256 Shorts is 16,777,216 entries, 32 MiB; every byte factor 0..255 is
            ' filled for each sample.
            Dim Table(UShort.MaxValue, Byte.MaxValue) As Short
            Dim Value As Integer = Short.MinValue
            For Index As Integer = 0 To UShort.MaxValue
                For Y As Integer = 0 To Byte.MaxValue
                    Table(Index, Y) = Generator.Invoke(Value, Y)
                Next
                Value += 1
            Next
            Return Table
        End Function
        Private Function MultiplyGen(ByVal X As Short, ByVal Y As Byte) As Short
            ' Example: 1000 with factor 128 gives 1000 * 0.502, rounded to 502.
            Return X * ToSingle(Y)
        End Function
        Private Function SoftClippingGen(ByVal Value As Short) As Short
            ' Inputs beyond about ±327 saturate, keeping outputs within about ±2184; the cubic
            ' meets that limit smoothly at ±1.
            Dim Scaled As Single = ToSingle(Value) * 100
            Dim Level As Single = 0.1
            If Scaled < -1.0 Then Return ToShort(-0.6666667F * Level)
            If Scaled > 1.0 Then Return ToShort(0.6666667F * Level)
            Return ToShort((Scaled - Scaled * Scaled * Scaled / 3) * Level)
        End Function
        Private Function SinGen(ByVal X As Short) As Short
            ' Entry i gets phase i / 32768, so indexes 0..32767 cover one full cycle.
            Dim Phase As Single = ToSingle(X) + 1
            Return Math.Sin(Phase * Math.PI * 2) * Short.MaxValue
        End Function
        Private Function TriangleGen(ByVal X As Short) As Short
            ' Doubling the phase fits a full 0..2 triangle cycle into indexes 0..32767; the upper
            ' half repeats it.
            Dim Phase As Single = ((ToSingle(X) + 1) * 2) Mod 2
            Dim Wave As Single
            If Phase < 0.5 Then
                Wave = Phase * 2
            ElseIf Phase < 1 Then
                Wave = 1 - ((Phase - 0.5) * 2)
            ElseIf Phase < 1.5 Then
                Wave = -(Phase - 1) * 2
            ElseIf Phase < 2 Then
                Wave = (-(1 - ((Phase - 1.5) * 2)))
            End If
            Return ToShort(Wave)
        End Function
        Private Function SawthoothGen(ByVal X As Short) As Short
            Dim Phase As Single = (ToSingle(X) + 1) Mod 1
            ' Phase 0..1 maps to -1..1, so index 0 gives -32767 and index 16384 gives 0.
            Dim Wave As Single = (Phase - 0.5) * 2
            Return ToShort(Wave)
        End Function
        Private Function WahAlpha1Gen(ByVal X As Short) As Short
            Dim Radius As Single = 0.9
            Dim Frequency As Single = X
            Dim Alpha1 As Single = 0
            Dim Alpha2 As Single = 0
            StreamPlayer.Filters.DSP.Subtractive.TwoPole.GetAlpha1And2(Radius, Frequency, Alpha1, Alpha2)
            ' Alpha1 spans -1.8..1.8 for radius 0.9, so it is halved to fit the -1..1 a Short
            ' holds; GetWahAlpha1 doubles it back.
            Return ToShort(Alpha1 * 0.5)
        End Function
        ''' <summary>
        ''' Alpha2 is the radius squared, 0.81, whatever X is.
        ''' </summary>
        Private Function WahAlpha2Gen(ByVal X As Short) As Short
            Dim Radius As Single = 0.9
            Dim Frequency As Single = X
            Dim Alpha2 As Single = 0
            Dim Alpha1 As Single = 0
            StreamPlayer.Filters.DSP.Subtractive.TwoPole.GetAlpha1And2(Radius, Frequency, Alpha1, Alpha2)
            Return ToShort(Alpha2 * 0.5)
        End Function

        Function ToSingle(ByVal X As Short) As Single
            ' -32768 maps to exactly -1 and 32767 to about 0.99997; since ToShort multiplies by
            ' 32767, a round trip turns 32767 into 32766.
            Return -(X / Short.MinValue)
        End Function
        Function ToShort(ByVal X As Single) As Short
            Return X * Short.MaxValue
        End Function
        Function ToSingle(ByVal X As Byte) As Single
            Return X / 255.0F
        End Function
        Function ToByte(ByVal X As Single) As Byte
            ' X is expected in 0..1; e.g. 0.5 gives 127.5, which rounds to 128.
            Return X * 255
        End Function
        Function ToLargeByte(ByVal X As Single) As Byte
            Return (X / 10.0F * 255)
        End Function
        Function ToLargeSingle(ByVal X As Byte) As Single
            Return (X * 10.0F / 255)
        End Function
        Dim InitThread As New System.Threading.Thread(AddressOf InitMul)
        Dim MulComplete As IAsyncResult
        Sub New()
            Dim Builder As Func1 = AddressOf InitMul
            ' Builds MultiplyLookUp on a thread-pool thread while Init runs here; Multiply polls
            ' MulComplete.
            MulComplete = Builder.BeginInvoke(0, Nothing, Nothing)
            Init()
        End Sub
        Private Function InitMul(ByVal X As Short) As Short
            MultiplyLookUp = GenerateTable(AddressOf MultiplyGen)
        End Function
        Private Sub Init()
            SoftClippingLookUp = GenerateTable(AddressOf SoftClippingGen)
            SinLookUp = GenerateTable(AddressOf SinGen)
            TriangleLookUp = GenerateTable(AddressOf TriangleGen)
            SawtoothLookUp = GenerateTable(AddressOf SawthoothGen)
            WahAlpha1LookUp = GenerateTable(AddressOf WahAlpha1Gen)
            WahAlpha2LookUp = GenerateTable(AddressOf WahAlpha2Gen)
        End Sub
        Function Multiply(ByVal X As Short, ByVal Y As Byte) As Short
            If MulComplete.IsCompleted Then
                Return MultiplyLookUp(X - CInt(Short.MinValue), Y)
            Else
                Return MultiplyGen(X, Y)
            End If
        End Function
        Function SoftClipping(ByVal X As Short) As Short
            Return SoftClippingLookUp(X - CInt(Short.MinValue))
        End Function
        ''' <summary>
        ''' Example: 30000 + 5000 returns 32767 and -30000 + -5000 returns -32768; operands of
        ''' opposite sign cannot overflow and are added directly.
        ''' </summary>
        Function Add(ByVal X As Short, ByVal Y As Short) As Short
            If X > 0 Then
                If Y >= Short.MaxValue - X Then Return Short.MaxValue
                Return X + Y
            Else
                If Y <= Short.MinValue - X Then Return Short.MinValue
                Return X + Y
            End If
        End Function
        Shared Function Multiply(ByVal Value As Short, ByVal Volume As Single) As Short
            ' Clamps to the full Short range, e.g. 20000 at Volume 2 gives 32767.
            Return Math.Min(Math.Max(Value * Volume, Short.MinValue), Short.MaxValue)
        End Function
        Function Lerp(ByVal A As Short, ByVal B As Short, ByVal Ammount As Byte, ByVal InvAmmount As Byte) As Short
            ' Both factors are passed, so the caller keeps them complementary; e.g. 1000 and 2000
            ' with 64 and 191 give 749 + 502 = 1251.
            Return Multiply(A, InvAmmount) + Multiply(B, Ammount)
        End Function
        Function Sin(ByVal Period As Single) As Short
            ' Indexes without the 32768 offset, so Period from 0 to about 2 maps straight onto the
            ' table's phase; a negative Period falls below the array.
            Return SinLookUp(Period * Short.MaxValue)
        End Function
        Function Triangle(ByVal Period As Single) As Short
            ' Period 0.25 gives index 8192, phase 0.5 and the peak 32767.
            Return TriangleLookUp(Period * Short.MaxValue)
        End Function
        Function Sawthooth(ByVal Period As Single) As Short
            Return SawtoothLookUp(Period * Short.MaxValue)
        End Function
        Function GetWahAlpha1(ByVal Freq As Short) As Single
            ' Example: Freq 0 stores -29490 and reads back about -1.8.
            Return ToSingle(WahAlpha1LookUp(Freq - CInt(Short.MinValue))) * 2
        End Function
        Function GetWahAlpha2(ByVal Freq As Short) As Single
            Return ToSingle(WahAlpha2LookUp(Freq - CInt(Short.MinValue))) * 2
        End Function
    End Class
End Namespace
