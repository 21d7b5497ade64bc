Imports System.Runtime.CompilerServices

Namespace Filters.DSP
    ''' <summary>
    ''' Ein einfacher Digitaler Audio Sample Bearbeiter. Ideal Fuer Filter-Experimentation
    ''' </summary>
    Public MustInherit Class DSPFilter


        ''' <summary>
        ''' Ein global Verfügbarer FilterMath Typ
        ''' </summary>
        Public Shared FMath As FilterMath
        Public Inputs As Int16
        Public Outputs As Int16

        Public Sub New()
            ' FMath is shared by every filter; the first instance creates it and later instances
            ' reuse it.
            If IsNothing(FMath) Then
                FMath = New FilterMath
            End If
        End Sub

        ''' <summary>
        ''' Kopiert einen Wert nach Input,
        ''' Berechnet das Resultat,
        ''' und gibt Outputs zurueck
        ''' </summary>
        Public Function Process(ByVal Input As Int16) As Int16
            ' After the call, Inputs and Outputs hold the last sample processed.
            Me.Inputs = Input
            Me.Process()
            Return Outputs
        End Function

        Public Function ToMonoFilter() As Filters.Filter
            Return New Imps.MonoDSPImplementer(Me)
        End Function


        ''' <summary>
        ''' Each subclass reads Inputs and must set Outputs.
        ''' </summary>
        Public MustOverride Sub Process()
    End Class

    Public Class EmtyDSP
        Inherits DSPFilter

        Public Overrides Sub Process()
            Outputs = Inputs
        End Sub
    End Class
End Namespace
