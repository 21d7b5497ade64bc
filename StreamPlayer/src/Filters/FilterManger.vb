' Runs an ordered list of filters on one StereoBuffer, all sharing the manager's sample rate. Add
' ignores Nothing and stamps the rate, and ProcessFilter stamps it again before each run, so a
' rate set directly on a filter is overridden.
Namespace Filters
    Public Class FilterManger
        Public Filters As New List(Of Filter)
        Public SamplesPerSecond As Integer
        Sub New(ByVal SamplesPerSecond As Integer)
            Me.SamplesPerSecond = SamplesPerSecond
        End Sub
        Sub Add(ByVal Filter As Filter)
            If Not IsNothing(Filter) Then
                Filter.SamplesPerSecond = SamplesPerSecond
                Filters.Add(Filter)
            End If
        End Sub
        Sub ProcessFilters(ByVal Buffer As Data.StereoBuffer, ByVal ToCopy As Integer)
            ' List order is processing order.
            For C As Integer = 0 To Filters.Count - 1
                ProcessFilter(Filters(C), Buffer, ToCopy)
            Next
        End Sub
        Sub ProcessFilter(ByVal Filter As Filter, ByVal Buffer As Data.StereoBuffer, ByVal ToCopy As Integer)
            Filter.SamplesPerSecond = SamplesPerSecond
            Filter.Filter(Buffer, ToCopy)
        End Sub
    End Class
End Namespace
