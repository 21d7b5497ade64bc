Namespace Data
    ''' <summary>
    ''' Two rings that move together, one value per channel for each frame.
    ''' </summary>
    Public Class StereoBuffer
        Public Left As CircularBuffer
        Public Right As CircularBuffer

        Public Sub New(ByVal Capacity As Integer)
            Left = New CircularBuffer(Capacity)
            Right = New CircularBuffer(Capacity)
        End Sub

        Public ReadOnly Property Capacity() As Integer
            Get
                Return Left.Capacity
            End Get
        End Property

        Public ReadOnly Property WritePointer() As Integer
            Get
                Return Left.WritePointer
            End Get
        End Property

        Public Sub Write(ByVal L As Short, ByVal R As Short)
            Left.Write(L)
            Right.Write(R)
        End Sub

        Public Sub WriteAdd(ByVal L As Integer, ByVal R As Integer)
            Left.WriteAdd(L)
            Right.WriteAdd(R)
        End Sub

        Public Sub ReadAtAbsoluteIndex(ByVal Index As Integer, ByRef L As Short, ByRef R As Short)
            L = Left.ReadAtAbsoluteIndex(Index)
            R = Right.ReadAtAbsoluteIndex(Index)
        End Sub

        ''' <summary>
        ''' Steps the write position back Samples frames, so that a filter rewrites the block just
        ''' written in place.
        ''' </summary>
        Public Sub Filter(ByVal Samples As Integer)
            For Each Channel As CircularBuffer In New CircularBuffer() {Left, Right}
                Channel.StepPointer(-Samples, Channel.WritePointer)
                Channel.Count -= Samples
            Next
        End Sub

        Public Sub ClearRange(ByVal Samples As Integer)
            Left.ClearRange(Samples)
            Right.ClearRange(Samples)
        End Sub

        Public Sub Clear()
            Left.Clear()
            Right.Clear()
        End Sub

        ''' <summary>
        ''' Zeroes the frames From to [To], both included.
        ''' </summary>
        Public Sub Fill(ByVal From As Integer, ByVal [To] As Integer)
            Array.Clear(Left.Data, From, [To] - From + 1)
            Array.Clear(Right.Data, From, [To] - From + 1)
        End Sub
    End Class
End Namespace
