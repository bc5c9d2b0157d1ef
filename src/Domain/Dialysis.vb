Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>A dialysis schedule: the visits it lists.</summary>
    Public Class Dialysis
        Public Property lstScheduleDate As List(Of DialysisVisit)
    End Class
End Namespace
