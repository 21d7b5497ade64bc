Namespace Data
    ''' <summary>
    ''' A growable line of Short values: writes go to its end, reads start at Pos.
    ''' </summary>
    Public Class BufferStream
        Private Values As List(Of Short)
        Public Pos As Integer

        Public Sub New(ByVal Size As Integer)
            Values = New List(Of Short)(Size)
        End Sub

        Public Sub Write(ByVal Data() As Short)
            Values.AddRange(Data)
        End Sub

        Public Function Read(ByVal Length As Integer) As Short()
            Dim Data() As Short = Values.GetRange(Pos, Length).ToArray()
            Pos += Length
            Return Data
        End Function

        Public ReadOnly Property MaxReadLen() As Integer
            Get
                Return Values.Count - Pos
            End Get
        End Property

        ''' <summary>
        ''' Adds Length zeros at the end.
        ''' </summary>
        Public Sub Grow(ByVal Length As Integer)
            Values.AddRange(New Short(Length - 1) {})
        End Sub

        Public Sub Clear()
            Values.Clear()
            Pos = 0
        End Sub
    End Class
End Namespace
