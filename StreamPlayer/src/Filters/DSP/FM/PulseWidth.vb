' PulseWidth is a DSPFilter, so it can be driven through the shared Process(Input) call like the
' other filters.
Namespace Filters.DSP.FM
    Public Class PulseWidth
        Inherits DSPFilter

        Public Overrides Sub Process()

        End Sub

    End Class
End Namespace
