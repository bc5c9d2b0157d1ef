Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Npgsql
Imports Xunit

' The tests share the test database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The Dialysis Schedule page as a browser sees it on the site that run.sh serves, signed in through the stand-in.</summary>
Public Class SchedulePage
    Private ReadOnly client As New HttpClient()
    Private ReadOnly pageUrl As Uri
    Public Html As String

    Public Sub New(ByVal hospitalCode As String)
        Dim answer As HttpResponseMessage = client.GetAsync(ConfigurationManager.AppSettings("SiteUrl") &
            "SignIn.aspx?UserCode=U1&DoCode=D1&Hocode=" & hospitalCode & "&PatientNo=P1001&OPNKey=&DialReqNo=1").Result
        pageUrl = answer.RequestMessage.RequestUri
        Html = answer.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>Posts the form back with the page's hidden state and the given name, value pairs.</summary>
    Public Sub Post(ByVal ParamArray fields() As String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Html = client.PostAsync(pageUrl, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>Clicks Generate Schedule with the Morning session picked.</summary>
    Public Sub Generate(ByVal scheduleType As String, ByVal startDate As String, ByVal endDate As String, ByVal ParamArray fields() As String)
        Post({"__EVENTTARGET", "btnGenerateSchedle", "cmbSchType", scheduleType, "txtSDate", startDate, "txtEDate", endDate,
              "txtSession", "Morning", "hidSession", "S1"}.Concat(fields).ToArray())
    End Sub

    ''' <summary>The dates that the schedule grid shows.</summary>
    Public Function Dates() As String()
        Return Regex.Matches(Html, "<td>\d+</td><td>([\d/]+)</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Public Function Value(ByVal id As String) As String
        Return Regex.Match(Html, "id=""" & id & """[^>]*value=""([^""]*)""").Groups(1).Value
    End Function

    ''' <summary>Calls the page method CheckDialysisSchedule as the page's script does.</summary>
    Public Function Check(ByVal patientNo As String, ByVal scheduleType As String, ByVal selectedDate As String) As Dictionary(Of String, String)
        Dim json As New JavaScriptSerializer()
        Dim body As String = json.Serialize(New With {.paramData = New With {.Pt_No = patientNo, .Type = scheduleType, .selDate = selectedDate}})
        Dim answer As String = client.PostAsync(New Uri(pageUrl, "DialysisSchedule.aspx/CheckDialysisSchedule"),
                                                New StringContent(body, Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result
        Return json.Deserialize(Of Dictionary(Of String, Dictionary(Of String, String)))(answer)("d")
    End Function
End Class

Public Module TestData
    ''' <summary>Stores one visit a date for the sample patient P1002 through DialysisBLL, as the page does.</summary>
    Public Function SaveVisits(ByVal scheduleType As String, ByVal ParamArray dates() As Date) As Boolean
        Dim entries As List(Of DialysisVisit) = dates.Select(Function(d) New DialysisVisit With {.DialVisitDate = d, .DSCode = "S2", .ScheduleReamrks = "fasting", .IsSmsEnabled = "N"c}).ToList()
        Dim header As New DialysisVisit With {.DialPrescSLNO = 12, .PatientNo = "P1002", .PatientStatus = "IP", .DialVisitStatus = "N", .UserCode = "U2", .FinYear = "0001"}
        Return New DialysisBLL().SaveSchedule(header, entries, scheduleType)
    End Function

    Public Function Visits(ByVal patientNo As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
        Dim dt As New DataTable
        Using da As New NpgsqlDataAdapter("SELECT * FROM dialysis_visit WHERE pt_no = @p0 AND dvd_visitdate BETWEEN @p1 AND @p2 ORDER BY dv_slno",
                                          ConfigurationManager.ConnectionStrings("Dialysis").ConnectionString)
            da.SelectCommand.Parameters.AddWithValue("p0", patientNo)
            da.SelectCommand.Parameters.AddWithValue("p1", fromDate)
            da.SelectCommand.Parameters.AddWithValue("p2", toDate)
            da.Fill(dt)
        End Using
        Return dt
    End Function
End Module
