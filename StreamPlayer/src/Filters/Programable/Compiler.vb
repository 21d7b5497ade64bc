' Translates a small line-based language into a flat list of Token instructions for ProgFilter.
' Dim lines reserve variable registers, Filter lines record filter declarations, and assignment
' lines become arithmetic code. Each assignment passes through GetWords, Tokenize,
' InfixToReversePolish, ConvertNumbers and ExecuteExpression in that order. RegPointer is the one
' allocator shared by variables, constants and temporaries, counting up from 1. The caller reads
' ConstDic and FilterDec after Compile returns, to preload constant registers and build the
' filters. Names must be declared on an earlier line than the one that uses them, because each
' line is looked up as it is compiled.
Namespace Filters.Programable
    Public Class Compiler
        ''' <summary>
        ''' Maps upper-case instruction names and operator symbols to instructions. Tokenize checks
        ''' this before variable names, so a variable named like an instruction is read as that
        ''' instruction.
        ''' </summary>
        Public InsDic As New Dictionary(Of String, Instruction)
        ''' <summary>
        ''' Maps a constant value to the register that holds it. SetCode copies each value into its
        ''' register before the program runs.
        ''' </summary>
        Public ConstDic As New Dictionary(Of Short, Integer)
        ''' <summary>
        ''' Maps upper-case variable names and special-register names to register numbers.
        ''' </summary>
        Private VarDic As New Dictionary(Of String, Integer)
        ''' <summary>
        ''' Holds the last register handed out. The next allocation takes RegPointer + 1, so after
        ''' Compile resets it the first one is register 1.
        ''' </summary>
        Private RegPointer As Integer
        ''' <summary>
        ''' Maps an upper-case filter name to its 0-based declaration index, which a Proc token
        ''' carries in RegA.
        ''' </summary>
        Private FilterDic As New Dictionary(Of String, Integer)
        ''' <summary>
        ''' Holds filter declaration strings in declaration order, so their positions match the
        ''' indexes in FilterDic.
        ''' </summary>
        Public FilterDec As New List(Of String)

        Sub New()
            ' Registers the upper-case name of each enum value from 0 up to Instruction.Copy, so
            ' words such as ADD or PROC can be written in source code.
            For I As Integer = 0 To Instruction.Copy
                Dim NewIns As Instruction = CType(I, Instruction)
                InsDic.Add(NewIns.ToString.ToUpper, NewIns)
            Next
            InsDic.Add("+", Instruction.Add)
            InsDic.Add("*", Instruction.Mul)
            InsDic.Add("(", Instruction.OpenPar)
            InsDic.Add(")", Instruction.ClosePar)
            InsDic.Add(",", Instruction.Comma)
            InsDic.Add(">>", Instruction.RShift)
            InsDic.Add("<<", Instruction.LShift)
        End Sub

        Private Shared Function IsSpace(ByVal C As Char) As Boolean
            Return ((C = " ") OrElse (C = Chr(10)) OrElse (C = Chr(13)) OrElse (C = Chr(9)))
        End Function

        ''' <summary>
        ''' Trims whitespace from both ends by scanning inward from both sides in one loop.
        ''' StartIndex ends just past the last leading space and EndIndex at the first trailing one.
        ''' For "  ab " the loop stops with StartIndex 2 and EndIndex 4, and Mid(Text, 3, 2) gives
        ''' "ab"; Mid is 1-based, hence the + 1.
        ''' </summary>
        Private Shared Function RemoveSpaces(ByVal Text As String) As String
            Dim C As Char
            Dim SpaceInStart As Boolean = True
            Dim SpaceInEnd As Boolean = True
            Dim StartIndex As Integer = 0
            Dim EndIndex As Integer = Text.Length
            For I As Integer = 0 To Text.Length - 1
                C = Text.Chars(I)

                If SpaceInStart Then
                    If Not IsSpace(C) Then
                        SpaceInStart = False
                    Else
                        StartIndex = I + 1
                    End If
                End If

                If SpaceInEnd Then
                    Dim J As Integer = Text.Length - 1 - I
                    C = Text.Chars(J)

                    If Not IsSpace(C) Then
                        SpaceInEnd = False
                    Else
                        EndIndex = J
                    End If
                End If

                If Not (SpaceInStart Or SpaceInEnd) Then Exit For
            Next

            Return Mid(Text, StartIndex + 1, EndIndex - StartIndex)
        End Function

        ''' <summary>
        ''' Splits a line into words at whitespace and makes each of ( ) , + - * / = [ ] a word of
        ''' its own, then drops empty words. "X = F0(Y,2)" gives X, =, F0, (, Y, ",", 2, ). The
        ''' shift operators are not separators, so &gt;&gt; and &lt;&lt; only stand alone when
        ''' surrounded by spaces.
        ''' </summary>
        Private Shared Function GetWords(ByVal Text As String) As List(Of String)
            Dim StrB As New Text.StringBuilder
            Dim LastRec As Integer = 0
            Dim Words As New List(Of String)
            Dim C As Char

            For I As Integer = 0 To Text.Length - 1
                C = Text.Chars(I)
                If IsSpace(C) Then
                    Words.Add(RemoveSpaces(StrB.ToString))
                    StrB.Remove(0, StrB.Length)
                    LastRec = I + 1
                ElseIf (C = "(") OrElse (C = ")") OrElse (C = ",") OrElse (C = "+") OrElse (C = "-") OrElse (C = "*") OrElse (C = "/") OrElse (C = "=") OrElse (C = "[") OrElse (C = "]") Then
                    Words.Add(RemoveSpaces(StrB.ToString))
                    StrB.Remove(0, StrB.Length)
                    LastRec = I
                    Words.Add(RemoveSpaces(C))
                    LastRec += 1
                Else

                    StrB.Append(C)

                End If
            Next

            ' Flushes the word still being built when the line ends without a separator.
            Words.Add(StrB.ToString)

            Dim RemoveIndexes As New List(Of Integer)

            ' Indexes are gathered from the end backwards, so removing them in that order never
            ' shifts an index that is still to be removed.
            For I As Integer = Words.Count - 1 To 0 Step -1
                If Words(I) = "" Then
                    RemoveIndexes.Add(I)
                End If
            Next

            For I As Integer = 0 To RemoveIndexes.Count - 1
                Words.RemoveAt(RemoveIndexes(I))
            Next

            Return Words

        End Function

        ''' <summary>
        ''' Returns the register for a constant, allocating the next register the first time a value
        ''' is seen and reusing it afterwards. With RegPointer at 3, the first 100 goes to register
        ''' 4 and every later 100 also reads register 4. The Single argument is narrowed to Short to
        ''' form the key.
        ''' </summary>
        Private Function GetConstant(ByVal Value As Single) As Integer
            If Not ConstDic.ContainsKey(Value) Then
                ConstDic.Add(Value, RegPointer + 1)
                RegPointer += 1
                Return RegPointer
            Else
                Return ConstDic(Value)
            End If
        End Function

        ''' <summary>
        ''' Gives a variable the next register. Repeating a name, or using a special register's
        ''' name, makes Dictionary.Add throw.
        ''' </summary>
        Private Sub AllocVar(ByVal Var As String)
            VarDic.Add(Var.ToUpper, RegPointer + 1)
            RegPointer += 1
        End Sub

        ''' <summary>
        ''' Numbers filters 0, 1, 2 and so on by declaration order. SetCode replays FilterDec
        ''' through AddFilter in this order, and ExecuteCode uses the index to pick from the
        ''' resulting list.
        ''' </summary>
        Private Sub AllocFilter(ByVal FilterName As String, ByVal Declaration As String)
            FilterDic.Add(FilterName.ToUpper, FilterDic.Count)
            FilterDec.Add(Declaration)
        End Sub

        Public Function Compile(ByVal Code As String) As List(Of Token)
            ' Splitting on both CR and LF with empty entries removed handles either line ending
            ' and skips blank lines.
            Dim Lines As String() = Code.Split(New String() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)

            ConstDic.Clear()
            VarDic.Clear()
            FilterDic.Clear()
            FilterDec.Clear()

            'Add Special Registers 
            For Each SP As String In [Enum].GetNames(GetType(ProgFilter.SpecialRegisters))
                Dim Value = [Enum].Parse(GetType(ProgFilter.SpecialRegisters), SP)
                ' Special registers are added before any Dim, so names such as Out, AC and S1 work
                ' as assignment targets and operands.
                VarDic.Add(SP.ToUpper, CInt(Value))
            Next

            ' Numbering restarts on every compile. Registers allocated here must stay below 200,
            ' where the special registers begin.
            RegPointer = 0

            Dim NameToIndex As New Dictionary(Of String, Integer)

            Dim GeneratedCode As New List(Of Token)

            For Each Line As String In Lines
                Dim Words As List(Of String) = GetWords(Line)

                ' Dim name reserves a register; any words after the name are ignored.
                If Words.Count > 1 AndAlso Words(0).ToUpper = "DIM" Then
                    Dim nVar As String = Words(1)
                    AllocVar(nVar)
                ElseIf Words.Count > 1 AndAlso Words(0).ToUpper = "FILTER" Then
                    Dim FilterName As String = Words(1)
                    Dim Dec As String = ""
                    For I As Integer = 3 To Words.Count - 1
                        Dim Word As String
                        Word = Words(I)

                        If Word <> "(" And _
                                Word <> ")" And _
                                Word <> "," Then
                            Dec += Words(I) & " "
                        End If
                    Next
                    AllocFilter(FilterName, Dec)
                ElseIf Words.Count > 1 AndAlso Words(1) = "=" Then

                    Dim nVar As String = Words(0)

                    Words.RemoveAt(0)
                    Words.RemoveAt(0)

                    Dim Expr As List(Of Token) = Tokenize(Words, NameToIndex)
                    Expr = InfixToReversePolish(Expr)
                    ConvertNumbers(Expr)
                    GeneratedCode.AddRange(ExecuteExpression(Expr, VarDic(nVar.ToUpper)))

                End If

            Next

            Return GeneratedCode

        End Function

        ''' <summary>
        ''' After the names in RegDic, each word is classified in this priority: instruction,
        ''' declared variable, declared filter, F followed by a number, then number literal.
        ''' Variables and filters both become Register tokens carrying an index, and for a filter
        ''' that index is its declaration index, not a register. The F prefix test is
        ''' case-sensitive, so F2 names index 2 directly.
        ''' </summary>
        Private Function Tokenize(ByVal Words As List(Of String), ByVal RegDic As Dictionary(Of String, Integer)) As List(Of Token)
            Dim Tokens As New List(Of Token)
            Dim Item As Integer
            For Each S As String In Words
                If RegDic.ContainsKey(S.ToUpper) Then
                    Item = RegDic(S.ToUpper)
                    Tokens.Add(New Token(Instruction.Value, Item))
                ElseIf InsDic.ContainsKey(S.ToUpper) Then
                    Tokens.Add(New Token(InsDic(S.ToUpper)))
                ElseIf VarDic.ContainsKey(S.ToUpper) Then
                    Tokens.Add(New Token(Instruction.Register, VarDic(S.ToUpper)))
                ElseIf FilterDic.ContainsKey(S.ToUpper) Then
                    Tokens.Add(New Token(Instruction.Register, FilterDic(S.ToUpper)))
                ElseIf S.StartsWith("F") Then
                    Tokens.Add(New Token(Instruction.Register, CShort(Mid(S, 2))))
                Else
                    Tokens.Add(New Token(Instruction.Value, GetNumber(S)))
                End If
            Next

            Return Tokens

        End Function

        ''' <summary>
        ''' A trailing F marks a fixed-point literal scaled by FloatScale, so 0.5F becomes
        ''' CShort(1638.35) = 1638. A plain 0.5 would round to 0 as a raw Short. Values outside the
        ''' Short range make the conversion throw.
        ''' </summary>
        Private Function GetNumber(ByVal Word As String) As Short
            If Word.EndsWith("F") Then
                Word = Mid(Word, 1, Word.Length - 1)
                Return CShort(CSng(Word) * ProgFilter.FloatScale)
            Else
                Return CShort(Word)
            End If
        End Function

        ''' <summary>
        ''' A higher number binds tighter: shifts 4, Add 6, Mul 8, Proc 9, and Func highest.
        ''' Parentheses and any other instruction rank 0, which stops the popping loop in
        ''' InfixToReversePolish at an OpenPar.
        ''' </summary>
        Private Function GetPrecedence(ByVal T As Token) As Integer
            If T.Instruction = Instruction.Func Then Return Integer.MaxValue
            Select Case T.Instruction
                Case Instruction.RShift, Instruction.LShift
                    Return 4
                Case Instruction.Add
                    Return 6
                Case Instruction.Mul
                    Return 8
                Case Instruction.Proc
                    Return 9
                Case Instruction.OpenPar, Instruction.ClosePar
                    Return 0
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Shunting-yard conversion: operands go straight out, and operators wait on a stack until
        ''' one of lower precedence arrives. Popping on equal precedence makes operators
        ''' left-associative, so A + B * C becomes A B C Mul Add and A + B + C becomes A B Add C
        ''' Add. Proc(F, X) becomes F X Proc, with the filter index ahead of its input.
        ''' </summary>
        Private Function InfixToReversePolish(ByVal Items As List(Of Token)) As List(Of Token)
            ' Use a queue to store the output.
            Dim output As New Queue(Of Token)(Items.Count)
            Dim result As List(Of Token)

            ' Use a stack to store items which don't yet  need to go to the output.
            Dim stack As New Stack(Of Token)(Items.Count)

            ' Repeat for each incoming item.
            Dim i As Integer = 0

            For Each item As Token In Items
                Select Case item.Instruction
                    Case Instruction.Value, Instruction.Register
                        ' This is a value or a register. Simply output it.
                        output.Enqueue(item)
                    Case Instruction.Proc
                        ' This is a procedure call.
                        ' Put it in the stack.
                        stack.Push(item)
                    Case Instruction.Comma
                        ' This is a comma (argument separator).
                        ' Pop items until we find the last 
                        ' procedure call's OpenPar.
                        While stack.Peek.Instruction <> Instruction.OpenPar
                            output.Enqueue(stack.Pop)
                        End While
                        ' If the stack is empty, there is a problem.

                    Case Instruction.OpenPar
                        ' This is an open parenthesis. Put
                        ' it in the stack.
                        stack.Push(item)

                    Case Instruction.ClosePar
                        ' This is a close parenthesis. Find
                        ' the matching open parenthesis in the stack
                        ' and add everything in between to the output.
                        While stack.Peek.Instruction <> Instruction.OpenPar
                            output.Enqueue(stack.Pop)
                        End While
                        ' If the stack is empty, there is a problem.

                        ' Discard the matching open parenthesis.
                        stack.Pop()

                    Case Else
                        ' This is an operator.
                        ' Unload operators from the stack that have
                        ' higher or equal precedence.
                        While stack.Count > 0 AndAlso (GetPrecedence(item) <= GetPrecedence(stack.Peek))
                            output.Enqueue(stack.Pop)
                        End While

                        ' Save this operator in the stack.
                        stack.Push(item)

                End Select

                i += 1
            Next item

            ' Empty the stack.
            While stack.Count > 0
                output.Enqueue(stack.Pop)
            End While

            ' Copy the output into a list.
            result = New List(Of Token)(output.Count)
            While output.Count > 0
                result.Add(output.Dequeue)
            End While

            Return result
        End Function

        ''' <summary>
        ''' Rewrites every operand as a Value token whose RegA is a register number. Literals are
        ''' replaced by the register of their constant, while variables and filters keep their
        ''' index. ExecuteExpression relies on this, since it treats only Value tokens as operands.
        ''' </summary>
        Private Sub ConvertNumbers(ByVal Line As List(Of Token))
            For I As Integer = 0 To Line.Count - 1
                Dim Tk As Token = Line.Item(I)
                If Tk.Instruction = Instruction.Value Then
                    Line(I) = New Token(Instruction.Value, GetConstant(Line(I).RegA))
                ElseIf Line(I).Instruction = Instruction.Register Then
                    Line(I) = New Token(Instruction.Value, Line(I).RegA)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Emits three-address tokens from the RPN list using a compile-time stack of register
        ''' numbers. Every operator writes its result to the one register DestT, unless an earlier
        ''' result still waits there, when it takes a register of its own.
        ''' </summary>
        Private Function ExecuteExpression(ByVal Expression As List(Of Token), ByVal Register As Integer) As List(Of Token)
            Dim RegStack As New Stack(Of Integer)
            Dim Code As New List(Of Token)
            Dim DestT As Integer = Register
            ' If the target appears as an operand, intermediate results go to AC so the target is
            ' not overwritten before it is read. For X = Y * 2 + X, Mul writes AC, Add reads AC
            ' and X and writes AC, and a final Copy moves AC to X.
            For I As Integer = 0 To Expression.Count - 1
                If Expression(I).Instruction = Instruction.Value Then
                    If Expression(I).RegA = Register Then
                        DestT = ProgFilter.SpecialRegisters.AC
                        Exit For
                    End If
                End If
            Next

            For I As Integer = 0 To Expression.Count - 1
                Select Case Expression(I).Instruction
                    Case Instruction.Value
                        RegStack.Push(Expression(I).RegA)
                    ' Operands come off in reverse order, so the first-pushed value becomes RegA.
                    ' For Proc this puts the filter index in RegA and its input in RegB.
                    Case Instruction.Proc, Instruction.Add, Instruction.Mul, Instruction.RShift, Instruction.LShift
                        Dim B As Integer = RegStack.Pop
                        Dim A As Integer = RegStack.Pop
                        Dim T As New Token(Expression(I).Instruction)
                        T.RegA = A
                        T.RegB = B
                        T.Dest = DestT
                        ' A result still waiting in DestT would be overwritten, so this operator
                        ' gets a fresh register. For X = (A + B) * (C + D), the first Add writes
                        ' X, the second finds X still on the stack and writes a new register, and
                        ' Mul writes X again. Temporaries are never released before the next
                        ' Compile.
                        If RegStack.Contains(DestT) Then
                            RegPointer += 1
                            T.Dest = RegPointer
                        End If
                        Code.Add(T)
                        RegStack.Push(T.Dest)
                End Select
            Next

            ' The last value left is the result. When it is not already the target, as for X = Y
            ' or after AC was used, a Copy moves it there.
            Dim LastD As Integer = RegStack.Pop
            If LastD <> Register Then
                Dim T As New Token(Instruction.Copy)
                T.RegA = LastD
                T.Dest = Register
                Code.Add(T)
            End If

            Return Code

        End Function

    End Class

End Namespace
