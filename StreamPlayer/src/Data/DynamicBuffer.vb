Namespace Data
    ''' <summary>
    ''' An array that writes at Pointer and grows when Pointer passes its end. A new one holds a
    ''' four-second stereo loop (4 x 44100 x 2 values).
    ''' </summary>
    Public Class DynamicBuffer
        Public Items(4 * 44100 * 2 - 1) As Short
        Public Pointer As Integer

        Public ReadOnly Property Capacity() As Integer
            Get
                Return Items.Length
            End Get
        End Property

        Public Sub Write(ByVal Value As Short)
            If Pointer >= Items.Length Then ReDim Preserve Items(Math.Max(Pointer, Items.Length * 2 - 1))
            Items(Pointer) = Value
            Pointer += 1
        End Sub

        Public Sub WriteAdd(ByVal Value As Short)
            If Pointer < Items.Length Then Value = Filters.Filter.Clamp(CInt(Items(Pointer)) + Value)
            Write(Value)
        End Sub
    End Class
End Namespace
