' Base class for buffer stages: callers use the public Filter method, which runs the subclass's
' InternFilter only while Enabled is True. Enabled follows the Controller's EnabledChanged event
' or direct assignment, and setting SamplesPerSecond to a different value calls the overridable
' SamplesPerSecondChanged hook.
Namespace Filters
    Public MustInherit Class Filter
        Shared Function Lerp(ByVal A As Single, ByVal B As Single, ByVal Ammount As Single) As Single
            ' Ammount 0 gives A and 1 gives B, e.g. A 0, B 100 and 0.25 give 25; values outside
            ' 0..1 extrapolate.
            Return (1 - Ammount) * A + Ammount * B
        End Function
        Shared Function Clamp(ByVal V As Integer) As Short
            ' Limits to -32767..32766, e.g. 40000 becomes 32766.
            Return Math.Max(Math.Min(V, Short.MaxValue - 1), Short.MinValue + 1)
        End Function

        Private _SamplesPerSecond As Integer = 44100
        Public Property SamplesPerSecond() As Integer
            Get
                Return _SamplesPerSecond
            End Get
            Set(ByVal Value As Integer)
                If _SamplesPerSecond <> Value Then
                    _SamplesPerSecond = Value
                    SamplesPerSecondChanged()
                End If
            End Set
        End Property
        Protected Overridable Sub SamplesPerSecondChanged()

        End Sub

        Public WithEvents Controller As Filters.Controllers.FilterController
        Public Enabled As Boolean = True
        Private Sub EnabledChanged(ByVal Value As Boolean) Handles Controller.EnabledChanged
            Enabled = Value
        End Sub
        Protected MustOverride Sub InternFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
        Public Sub Filter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
            If Enabled Then InternFilter(Buffer, Samples)
        End Sub
    End Class
End Namespace
