Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>One scheduled dialysis visit.</summary>
    Public Class DialysisVisit
        Public Property DialVisitDate As Date
        ''' <summary>The next scheduled date; Date.MinValue when there is none.</summary>
        Public Property NextSchDate As Date
        ''' <summary>
        ''' SaveSchedule stores this in dvc_remarks, and Nothing is stored as an empty string.
        ''' </summary>
        Public Property ScheduleReamrks As String
        Public Property DSCode As String
        ''' <summary>
        ''' Stored in dvc_sms as its one-character string.
        ''' </summary>
        Public Property IsSmsEnabled As Char
        Public Property DialVisitStatus As String
        Public Property PatientNo As String
        ''' <summary>
        ''' SaveSchedule reads this and the fields below only from the shared visit it is given,
        ''' never from the list items.
        ''' </summary>
        Public Property DialPrescSLNO As Integer
        Public Property PatientStatus As String
        Public Property UserCode As String
        Public Property FinYear As String
    End Class
End Namespace
