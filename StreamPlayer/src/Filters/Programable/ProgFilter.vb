' Runs a compiled program on each Process call over 256 Short registers in fixed point, where
' FloatScale stands for 1.0. SetCode compiles text with Compiler, preloads the constant registers
' and rebuilds the filter list from the declarations, so Proc tokens index that list. Before each
' run, Process writes the note frequency and tempo registers, then reads the result from Out.
' NoteOn and NoteOff reach the envelope filters only.
Imports StreamPlayer.Filters.DSP, StreamPlayer.Filters.DSP.Subtractive, StreamPlayer.Filters.DSP.FM

Namespace Filters.Programable

    Public Class ProgFilter
        Inherits DSP.DSPFilter

        ''' <summary>
        ''' Fixed register numbers shared with Compiler, which adds them as names and writes
        ''' intermediate results to AC.
        ''' </summary>
        Enum SpecialRegisters
            Out = 200
            [NoteFreq] = 201
            Tempo = 202
            S1 = 203
            S2 = 204
            S3 = 205
            AC = 206
        End Enum

        Public Registers(255) As Short
        Private Filters As New List(Of DSP.DSPFilter)

        Public FilterCreators As New List(Of String)

        Public Render As Boolean

        ''' <summary>
        ''' Indexes 0 to 2 map to S1 to S3 (registers 203 to 205), scaled by FloatScale. Any other
        ''' index makes Enum.Parse throw, and a value whose scaled form leaves the Short range makes
        ''' CShort throw.
        ''' </summary>
        Default Public Property Slider(ByVal Index As Integer) As Single
            Get
                Dim V As Object = [Enum].Parse(GetType(SpecialRegisters), "S" & CStr(Index + 1))

                Return Registers(CInt(V)) / FloatScale
            End Get
            Set(ByVal value As Single)
                Dim V As Object = [Enum].Parse(GetType(SpecialRegisters), "S" & CStr(Index + 1))
                Registers(CInt(V)) = CShort(value * FloatScale)
            End Set
        End Property

        Public Sub AddFilter(ByVal Creator As String)
            'Crea un filtro :S
            '"Oscillator Sine [Freq Rel Mult]"


            Dim Words As String() = Creator.Split(New String() {" ", ","}, StringSplitOptions.RemoveEmptyEntries)

            Select Case Words(0)
                Case "Oscillator"
                    Dim S As New BasicOscillator
                    S.Type = [Enum].Parse(GetType(OscillatorType), Words(1), True)
                    S.FreqMul = CSng(Words(2))

                    Filters.Add(S)
                Case "Envelope"
                    Filters.Add(New Envelope(CSng(Words(1)), CSng(Words(2)), CSng(Words(3)), CSng(Words(4))))
                Case "Lowpass"
                    Filters.Add(BiQuad.LowPassFilter(44100.0F, CSng(Words(1)), CSng(Words(2))))
            End Select

            FilterCreators.Add(Creator)

        End Sub

        Public Sub SetCode(ByVal Text As String)
            Dim comp As New Compiler
            Dim Tokens As List(Of Token) = comp.Compile(Text)

            OriginalCode = Text
            Code = Tokens.ToArray


            ' Each entry maps a constant value to its register, so this fills the registers the
            ' compiled code reads constants from. Other registers keep their previous contents.
            For Each P As KeyValuePair(Of Short, Integer) In comp.ConstDic
                Registers(P.Value) = P.Key
            Next

            ' Filters are rebuilt in FilterDec order, so the filter index in a Proc token points
            ' at the matching instance.
            Me.Filters.Clear()
            FilterCreators.Clear()

            For Each Creator As String In comp.FilterDec
                AddFilter(Creator)
            Next

        End Sub

        Public Sub ExecuteProgram()
            For I As Integer = 0 To Code.Length - 1
                ExecuteCode(I)
            Next
        End Sub

        Private Sub ExecuteCode(ByVal I As Integer)
            With Code(I)
                Select Case .Instruction
                    Case Instruction.Proc
                        ' A Proc whose filter index is out of range, or whose entry is Nothing,
                        ' leaves Dest unchanged.
                        If .RegA < Filters.Count Then
                            If Not IsNothing(Filters(.RegA)) Then
                                Registers(.Dest) = Filters(.RegA).Process(Registers(.RegB))
                            End If
                        End If
                    Case Instruction.Copy
                        Registers(.Dest) = Registers(.RegA)
                    Case Instruction.Add
                        Registers(.Dest) = FMath.Add(Registers(.RegA), Registers(.RegB))
                    Case Instruction.Mul
                        ' Fixed-point multiply: B is divided by FloatScale first. With A at 1000
                        ' and B at 1638 (about 0.5), the product is about 499.9, which CInt rounds
                        ' to 500.
                        Registers(.Dest) = Filter.Clamp(CInt(Registers(.RegA) * (Registers(.RegB) / FloatScale)))
                    Case Instruction.RShift
                        ' Shift counts are masked to 0 through 15, the bit width of Short.
                        Registers(.Dest) = CShort(Registers(.RegA) >> (Registers(.RegB) And 15))
                    Case Instruction.LShift
                        Registers(.Dest) = CShort(Registers(.RegA) << (Registers(.RegB) And 15))
                End Select
            End With
        End Sub

        Public Sub NoteOn()

            For Each F As DSP.DSPFilter In Filters
                If TypeOf F Is Envelope Then
                    Dim E As Envelope = CType(F, Envelope)

                    E.NoteOn()

                End If
            Next

        End Sub

        Public Sub NoteOff()

            For Each F As DSP.DSPFilter In Filters
                If TypeOf F Is Envelope Then
                    Dim E As Envelope = CType(F, Envelope)

                    E.NoteOff()

                End If
            Next

        End Sub

        Public Overrides Sub Process()
            If Enabled Then
                ' NoteFreq is stored as raw Hz, not scaled by FloatScale, so 440 stays 440.
                Registers(SpecialRegisters.NoteFreq) = CShort(NoteFreq)

                Registers(SpecialRegisters.Tempo) = 2

                ExecuteProgram()
                Outputs = Registers(SpecialRegisters.Out)
            Else
                Outputs = 0
            End If
        End Sub

        Public Sub LoadFilters()
            Me.Filters.Clear()

            For I As Integer = 0 To FilterCreators.Count - 1
                AddFilter(FilterCreators(I))
            Next

        End Sub

        Public Code(0) As Token
        ''' <summary>
        ''' 10.0 scales to 32767, the largest Short, so scaled values cover about -10 to 10.
        ''' </summary>
        Public Const FloatScale As Single = 3276.7
        Public OriginalCode As String
        Public Enabled As Boolean
        Public NoteFreq As Single = 440

        ''' <summary>
        ''' Duplicates the program, registers and filter setup, building new filter instances from
        ''' the creator strings. Token is a structure, so the copied array shares no tokens with
        ''' this one. Enabled, NoteFreq and OriginalCode are not copied, so the copy starts disabled
        ''' with NoteFreq 440.
        ''' </summary>
        Public Function GetCopy() As ProgFilter
            Dim Filter As New ProgFilter
            Filter.Code = New Token(Me.Code.Length - 1) {}

            Array.Copy(Me.Code, Filter.Code, Me.Code.Length)
            Array.Copy(Me.Registers, Filter.Registers, Me.Registers.Length)

            Filter.FilterCreators.Clear()

            Filter.FilterCreators.AddRange(Me.FilterCreators)
            Filter.LoadFilters()

            Filter.Render = Me.Render
            Return Filter
        End Function

    End Class

End Namespace
