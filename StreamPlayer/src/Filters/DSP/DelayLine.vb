' Keeps a fixed-capacity history of samples in a CircularBuffer and reads it back a chosen number
' of samples behind the newest one. Length is the default delay, Read can add to it and ReadTapped
' scales it. Write and WriteAdd lower Count by one before writing, and Clear fills every slot with
' zero between two resets.
Namespace Filters.DSP

    Public Class DelayLine

        Private Buffer As Data.CircularBuffer

        Public Length As Int32
        Public Sub New(ByVal MaxLenght As Int32, ByVal Length As Int32)
            Buffer = New Data.CircularBuffer(MaxLenght)
            Buffer.ClearRange(MaxLenght)

            Me.Length = Length
        End Sub

        Public ReadOnly Property Capacity() As Int32
            Get
                Return Buffer.Capacity
            End Get
        End Property

        Public Sub Write(ByVal Input As Int16)
            Buffer.Count -= 1
            Buffer.Write(Input)
        End Sub

        Public Sub Clear()
            Buffer.Clear()
            For i = 0 To Buffer.Capacity - 1
                Buffer.Write(0)
            Next
            Buffer.Clear()

        End Sub

        Public Function Read() As Int16
            Return Buffer.ReadDelay(Length)
        End Function

        Public Function ReadActual() As Int16
            Return Buffer.ReadDelay(0)
        End Function

        Public Function Read(ByVal ExtraDelay As Int32) As Int16
            Return Buffer.ReadDelay(Length + ExtraDelay)
        End Function

        Public Function ReadTapped(ByVal Relative As Single) As Int16
            ' A Relative of 0.5 on a Length of 11050 reads 5525 samples back.
            Return Buffer.ReadDelay(Length * Relative)
        End Function

        Public Sub WriteAdd(ByVal Input As Int16)
            Buffer.Count -= 1
            Buffer.WriteAdd(Input)
        End Sub
    End Class
End Namespace
