Imports System.Text.RegularExpressions
Imports Cylaza.Mediware.CAS.Core
Imports Xunit

''' <summary>Each job of the page, through HTTP on the running site.</summary>
Public Class PageTests
    <Fact>
    Public Sub OpeningShowsThePrescriptionAndTheSmsOptionByHospital()
        Dim page As New SchedulePage("H1")
        For Each shown As String In {">Mr.Ravi Kumar<", ">45Y 3D / Male<", ">Dr.Meera Nair<", ">10/12/2026<", ">Bicarbonate<", ">62.5 Kg<", ">Yes<", ">5000 IU<"}
            Assert.Contains(shown, page.Html)
        Next
        Assert.Equal("16/12/2026", page.Value("txtSDate"))
        Assert.Contains("id=""chkSendSms""", page.Html)
        Assert.DoesNotContain("id=""chkSendSms""", New SchedulePage("H2").Html)
    End Sub

    <Fact>
    Public Sub DailyScheduleListsEachDayWithTheSession()
        Dim page As New SchedulePage("H1")
        ' Three days, counted inclusively, give three rows, and each row carries the session code
        ' S1 posted in hidSession.
        page.Generate("D", "16/12/2026", "18/12/2026")
        Assert.Equal({"16/12/2026", "17/12/2026", "18/12/2026"}, page.Dates())
        Assert.Equal(3, Regex.Matches(page.Html, "hidSchSessionCode_\d"" type=""hidden"" value=""S1""").Count)
        Assert.Equal("Morning", page.Value("gvSchedule_ctl04_txtSchSession_2"))

        ' Reversed dates produce a warning instead of a schedule.
        page.Generate("D", "18/12/2026", "16/12/2026")
        Assert.Contains("ShowError('Warning','End Date Should Be Greater Than Start Date')", page.Html)
    End Sub

    <Fact>
    Public Sub OtherScheduleTypes()
        Dim page As New SchedulePage("H1")
        ' The test expects these four dates between 16/12 and 29/12 for the two ticked weekday
        ' boxes.
        page.Generate("W", "16/12/2026", "29/12/2026", "chkWDay02", "on", "chkWDay06", "on")
        Assert.Equal({"18/12/2026", "21/12/2026", "25/12/2026", "28/12/2026"}, page.Dates())
        ' Type M with an interval of 3 steps from the start date as 1, 4, 7, 10, and the end date
        ' is included because it falls on a step.
        page.Generate("M", "01/03/2027", "10/03/2027", "txtIntervalDays", "3")
        Assert.Equal({"01/03/2027", "04/03/2027", "07/03/2027", "10/03/2027"}, page.Dates())
        ' A count of 2 repeats each date twice.
        page.Generate("D", "01/03/2027", "02/03/2027", "txtNooftimes", "2")
        Assert.Equal({"01/03/2027", "01/03/2027", "02/03/2027", "02/03/2027"}, page.Dates())
        ' Type O gives only the start date and ignores the end date.
        page.Generate("O", "05/03/2027", "09/03/2027")
        Assert.Equal({"05/03/2027"}, page.Dates())
        ' An empty interval produces a warning.
        page.Generate("M", "01/03/2027", "10/03/2027", "txtIntervalDays", "")
        Assert.Contains("ShowError('Warning','Enter interval days')", page.Html)
    End Sub

    <Fact>
    Public Sub SecondPageShowsTheLaterDates()
        Dim page As New SchedulePage("H1")
        page.Generate("D", "01/01/2027", "15/01/2027")
        ' A page holds ten rows, so 15 days leave 5 dates for the second page.
        Assert.Equal(10, page.Dates().Length)
        page.Post("__EVENTTARGET", "gvSchedule", "__EVENTARGUMENT", "Page$2")
        Assert.Equal({"11/01/2027", "12/01/2027", "13/01/2027", "14/01/2027", "15/01/2027"}, page.Dates())
    End Sub

    <Fact>
    Public Sub SavingStoresOneVisitADateOfEveryPage()
        Dim page As New SchedulePage("H1")
        page.Generate("D", "01/04/2027", "12/04/2027")
        ' The remark is posted for the first row of page 1 (01/04) while moving to page 2. The
        ' test expects the remark to be kept, and expects the apostrophe to be removed before it
        ' is stored.
        page.Post("__EVENTTARGET", "gvSchedule", "__EVENTARGUMENT", "Page$2", "gvSchedule$ctl02$txtRemarks", "patient's first")
        page.Post("btSave", "Save", "chkSendSms", "on", "gvSchedule$ctl03$txtRemarks", "last")
        Assert.Contains("ShowSuccess();", page.Html)

        Dim rows As DataTable = Visits("P1001", #4/1/2027#, #4/12/2027#)
        ' All twelve dates are stored, not only the six... not only the rows of the visible page.
        Assert.Equal(12, rows.Rows.Count)
        Assert.Equal({"patients first", "last"}, {rows.Rows(0)("dvc_remarks"), rows.Rows(11)("dvc_remarks")})
        ' Each visit's next date is the following visit's date: 01/04 points to 02/04 and 10/04
        ' points to 11/04. The last visit has none, so it is stored as NULL.
        Assert.Equal(#4/2/2027#, rows.Rows(0)("dvd_nextschdate"))
        Assert.Equal(#4/11/2027#, rows.Rows(9)("dvd_nextschdate"))
        Assert.Equal(DBNull.Value, rows.Rows(11)("dvd_nextschdate"))
        For Each row As DataRow In rows.Rows
            ' The SMS flag is Y because chkSendSms was ticked. The user U1 comes from the sign-in
            ' and the serial 11 from the prescription.
            Assert.Equal({"S1", "Y", "S", "N", "U1", "11"}, {row("ds_code"), row("dvc_sms"), row("dvc_schtype"), row("dvc_status"), row("dvc_usercode"), row("dp_slno").ToString()})
        Next
    End Sub

    <Fact>
    Public Sub CheckDialysisScheduleCountsThePatientsVisits()
        ' One visit is saved on 1 January 2029 with an empty schedule type.
        Assert.True(SaveVisits("", #1/1/2029#))
        Dim page As New SchedulePage("H2")
        ' Type O counts the visits on the given date. Type D with no date gives the same total as
        ' GetDialysisSchedule.
        Assert.Equal("1", page.Check("P1002", "O", "01/01/2029")("Count"))
        Assert.Equal(CStr(New DialysisBLL().GetDialysisSchedule("P1002")), page.Check("P1002", "D", "")("Count"))
        ' Without a patient the answer reports "No data found.." and has no Count.
        Dim noPatient As Dictionary(Of String, String) = page.Check(Nothing, "O", "01/01/2029")
        Assert.Equal("No data found..", noPatient("success"))
        Assert.False(noPatient.ContainsKey("Count"))
    End Sub
End Class
