' Holds one ProgFilter instruction: the operation, source registers RegA and RegB, and a Dest
' register. Compiler builds tokens directly, while the string constructor parses a text form.
Namespace Filters.Programable
    Public Structure Token
        Public Instruction As Instruction
        Public RegA As Integer
        Public RegB As Integer
        Public RegC As Integer
        Public Dest As Integer

        Sub New(ByVal Instruction As Instruction)
            Me.Instruction = Instruction
        End Sub

        Sub New(ByVal Instruction As Instruction, ByVal Value As Short)
            Me.Instruction = Instruction
            Me.RegA = Value
        End Sub

        ''' <summary>
        ''' Parses text like "Mul S1, 5, Out" into Mul with RegA 203, RegB 5 and Dest 200. Names are
        ''' case-insensitive and missing fields stay 0.
        ''' </summary>
        Sub New(ByVal Line As String)
            Dim Words As String() = Line.Split(New String() {" ", ","}, StringSplitOptions.RemoveEmptyEntries)

            Me.Instruction = [Enum].Parse(GetType(Instruction), Words(0), True)

            If Words.Length > 1 Then Me.RegA = ParseReg(Words(1))
            If Words.Length > 2 Then Me.RegB = ParseReg(Words(2))
            If Words.Length > 3 Then Me.Dest = ParseReg(Words(3))

        End Sub

        ''' <summary>
        ''' A word that is neither a special register name nor numeric makes CInt throw.
        ''' </summary>
        Private Function ParseReg(ByVal Word As String) As Integer
            Dim Names As String() = [Enum].GetNames(GetType(ProgFilter.SpecialRegisters))
            For Each Name As String In Names
                If Name.ToUpper = Word.ToUpper Then
                    Return CInt([Enum].Parse(GetType(ProgFilter.SpecialRegisters), Name))
                End If
            Next
            Return CInt(Word)
        End Function
    End Structure
End Namespace
