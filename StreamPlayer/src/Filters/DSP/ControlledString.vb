' Feeds a DSPString one excitation sample per call, taking it from the Brust buffer while that
' buffer holds data and zero afterwards, and outputs the string's response.
Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP
    Public Class ControlledString
        Inherits DSPFilter

        Public Brust As New Data.CircularBuffer(44100)
        Public Str As New DSPString
        Public Sub New(ByVal Str As DSPString)
            Brust.Clear()
            Me.Str = Str
        End Sub

        Public Overrides Sub Process()
            Dim v As Int16 = 0
            If Brust.Count > 0 Then
                v = Brust.Read
            End If
            Outputs = Str.Process(v)

        End Sub
    End Class
End Namespace
