Namespace Data
    ''' <summary>
    ''' A ring of Short values. WritePointer is where the next value goes; Count is how many written
    ''' values are still unread, so the oldest unread value sits Count places behind WritePointer.
    ''' </summary>
    Public Class CircularBuffer
        Public Data() As Short
        Public WritePointer As Integer
        Private _Count As Integer

        Public Sub New(ByVal Capacity As Integer)
            ReDim Data(Capacity - 1)
        End Sub

        Public ReadOnly Property Capacity() As Integer
            Get
                Return Data.Length
            End Get
        End Property

        ''' <summary>
        ''' Never above Capacity: a write on a full ring replaces the oldest value.
        ''' </summary>
        Public Property Count() As Integer
            Get
                Return _Count
            End Get
            Set(ByVal value As Integer)
                _Count = Math.Min(value, Capacity)
            End Set
        End Property

        ''' <summary>
        ''' Moves Pointer by Steps (either way), wrapping at Capacity.
        ''' </summary>
        Public Sub StepPointer(ByVal Steps As Integer, ByRef Pointer As Integer)
            Pointer = ((Pointer + Steps) Mod Capacity + Capacity) Mod Capacity
        End Sub

        Public Sub Write(ByVal Value As Short)
            Data(WritePointer) = Value
            StepPointer(1, WritePointer)
            Count += 1
        End Sub

        Public Sub Write(ByVal Values() As Short)
            For Each Value As Short In Values
                Write(Value)
            Next
        End Sub

        ''' <summary>
        ''' Adds Value to what is stored at WritePointer, clamped to 16 bits, and moves on.
        ''' </summary>
        Public Sub WriteAdd(ByVal Value As Integer)
            Write(CShort(Math.Max(Math.Min(Data(WritePointer) + Value, Short.MaxValue), Short.MinValue)))
        End Sub

        ''' <summary>
        ''' The oldest unread value; 0 when nothing is unread.
        ''' </summary>
        Public Function Read() As Short
            If Count <= 0 Then Return 0
            Dim Index As Integer = WritePointer
            StepPointer(-Count, Index)
            Count -= 1
            Return Data(Index)
        End Function

        ''' <summary>
        ''' 0 gives the value just written, N the one written N writes before it.
        ''' </summary>
        Public Function ReadDelay(ByVal Delay As Integer) As Short
            Dim Index As Integer = WritePointer
            StepPointer(-1 - Delay, Index)
            Return Data(Index)
        End Function

        Public Function ReadAtAbsoluteIndex(ByVal Index As Integer) As Short
            Return Data(Index)
        End Function

        Public Sub ClearRange(ByVal Samples As Integer)
            For I As Integer = 1 To Samples
                Write(0)
            Next
        End Sub

        ''' <summary>
        ''' Resets the pointer and Count; the stored values stay.
        ''' </summary>
        Public Sub Clear()
            WritePointer = 0
            _Count = 0
        End Sub

        ''' <summary>
        ''' Copies the Samples most recent values into Values, oldest first.
        ''' </summary>
        Public Sub Peek(ByVal Values() As Short, ByVal Samples As Integer)
            For I As Integer = 0 To Samples - 1
                Values(I) = ReadDelay(Samples - 1 - I)
            Next
        End Sub
    End Class
End Namespace
