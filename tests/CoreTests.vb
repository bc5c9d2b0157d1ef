Imports Cylaza.Mediware.CAS.Core
Imports Xunit

''' <summary>DialysisBLL against the test database, and GenFunction's dates.</summary>
Public Class CoreTests
    <Fact>
    Public Sub PrescriptionIsFoundForItsOwnPatientAndRequestOnly()
        Dim bll As New DialysisBLL
        Dim found As DataTable = bll.GetPrescriptions(0, "P1001", 1)
        Assert.Equal(1, found.Rows.Count)
        ' The DataTable finds columns by name without regard to case, so upper-case names read the
        ' lower-case columns.
        Assert.Equal(11, found.Rows(0)("DP_SLNO"))
        Assert.Equal("OP", found.Rows(0)("DVC_PATIENTSTATUS"))
        Assert.Equal(1, bll.GetPrescriptions(5001, "P1002", 2).Rows.Count)
        Assert.Equal(0, bll.GetPrescriptions(0, "P1002", 1).Rows.Count)
        Assert.Equal(0, bll.GetPrescriptions(0, "P1001", 2).Rows.Count)
        Assert.Equal(0, bll.GetPrescriptions(0, "P1002", 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveScheduleStoresEveryEntryAndTheCountsSeeThem()
        Dim bll As New DialysisBLL
        ' The count is read first because earlier tests may already have stored visits for P1002
        ' in the shared database.
        Dim before As Integer = bll.GetDialysisSchedule("P1002")
        Assert.True(SaveVisits("S", #2/1/2028#, #2/3/2028#))
        Dim rows As DataTable = Visits("P1002", #2/1/2028#, #2/3/2028#)
        Assert.Equal(2, rows.Rows.Count)
        For Each row As DataRow In rows.Rows
            Assert.Equal({"S2", "fasting", "N", "S", "N", "IP", "U2", "0001", "12"},
                         {row("ds_code"), row("dvc_remarks"), row("dvc_sms"), row("dvc_schtype"), row("dvc_status"), row("dvc_patientstatus"), row("dvc_usercode"), row("dvc_finyear"), row("dp_slno").ToString()})
        Next
        Assert.Equal(before + 2, bll.GetDialysisSchedule("P1002"))
        Assert.Equal(1, bll.GetStatusForDialysisDetails("P1002", #2/3/2028#))
        ' Only 1 and 3 February were saved, so 2 February counts zero.
        Assert.Equal(0, bll.GetStatusForDialysisDetails("P1002", #2/2/2028#))
        ' With no dates the list is empty and SaveSchedule returns False.
        Assert.False(SaveVisits("S"))
    End Sub

    <Fact>
    Public Sub DatesKeepDayMonthYear()
        Dim fun As New GenFunction
        Dim value As Date
        fun.ConvertToDate("05/01/2027", value, "dd/MM/yyyy")
        ' The "dd/MM/yyyy" text "05/01/2027" is 5 January, and the VB literal #1/5/2027# is
        ' written month first, so the two are equal.
        Assert.Equal(#1/5/2027#, value)
        Assert.Equal("05/01/2027", fun.GetDateString(value, "dd/MM/yyyy"))
        Assert.ThrowsAny(Of FormatException)(Sub() fun.ConvertToDate("2027-01-05", value, "dd/MM/yyyy"))
    End Sub

    <Fact>
    Public Sub ErrorsAreAppendedToTheLogFile()
        ' The test reads errors.log in the base directory, so ErrorLogPath in the test
        ' configuration has to name that file.
        Dim logPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errors.log")
        Dim fun As New GenFunction
        fun.AddToLogFile("first failure", New InvalidOperationException("no connection"), "P1001", "S")
        fun.AddToLogFile("second failure", New InvalidOperationException("no connection"), "P1002", "")
        Dim logged As String = IO.File.ReadAllText(logPath)
        ' The log line holds the message, text1 and text2, then the exception on the next line,
        ' which is why the pattern uses \s+.
        Assert.Matches("first failure P1001 S\s+System.InvalidOperationException: no connection", logged)
        ' Appending keeps the entries in call order.
        Assert.True(logged.IndexOf("first failure") < logged.IndexOf("second failure P1002"))
    End Sub
End Class
