Namespace Filters.Controllers
    ''' <summary>
    ''' Switches the filters that hold it on or off.
    ''' </summary>
    Public Class FilterController
        Public Event EnabledChanged(ByVal Value As Boolean)

        Public Sub SetEnabled(ByVal Value As Boolean)
            RaiseEvent EnabledChanged(Value)
        End Sub
    End Class
End Namespace
