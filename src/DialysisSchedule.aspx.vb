' Shows one patient's dialysis prescription and builds, pages and saves a list of dialysis visit
' dates for it. On the first request the page reads PatientNo, OPNKey and DialReqNo from the query
' string, shows or hides the SMS option from a dialysis parameter, and fills the labels from the
' prescription. The generate button checks the dates and session, builds a DataTable of dates for
' the chosen schedule type, and keeps it in ViewState as "_dtSchedule". Paging and saving both
' read that table. Paging stores typed remarks in it, and saving turns every row into a
' DialysisVisit linked to the next date before calling SaveSchedule. A shared web method returns a
' schedule count for a patient without a page instance.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web.UI.HtmlControls
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Domain
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Core
''' <summary>
''' Each request creates a new instance, so the fields below live for one request only. Anything
''' that must survive a postback is kept in controls or in ViewState.
''' </summary>
Public Class Dialysis_DialysisSchedule
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Used for GetPrescriptions and SaveSchedule. _objDialRequest is a second DialysisBLL that is
    ''' only used for GetDialysisParams.
    ''' </summary>
    Dim _objDialysisPresc As New DialysisBLL
    Dim _objDialVisitdto As New DialysisVisit
    Dim _objDialRequest As New DialysisBLL
    ''' <summary>
    ''' Used for date formatting in FillControls and for parsing dates while saving.
    ''' </summary>
    Dim objDbFun As New GenFunction
#Region "Properties"

    Protected WithEvents ScriptManager1 As ScriptManager
    Protected WithEvents divLoadMessage As UpdateProgress

    Protected WithEvents txtPatrientId As HtmlGenericControl
    Protected WithEvents lblName As HtmlGenericControl
    Protected WithEvents lblGenderAge As HtmlGenericControl
    Protected WithEvents lblConsultDoctor As HtmlGenericControl
    Protected WithEvents lblPrescriptionDate As HtmlGenericControl
    Protected WithEvents lblStartDate As HtmlGenericControl
    Protected WithEvents lblFrequency As HtmlGenericControl
    Protected WithEvents lblDryWeight As HtmlGenericControl
    Protected WithEvents lblDialysateType As HtmlGenericControl
    Protected WithEvents lblDuration As HtmlGenericControl
    Protected WithEvents lblHeparinModel As HtmlGenericControl
    Protected WithEvents lblAntiCoag As HtmlGenericControl
    Protected WithEvents lblCoagType As HtmlGenericControl
    Protected WithEvents lblDosage As HtmlGenericControl
    Protected WithEvents lblInfusion As HtmlGenericControl
    Protected WithEvents lblBFRate As HtmlGenericControl
    Protected WithEvents lblDFRate As HtmlGenericControl


    ''' <summary>
    ''' Both boxes are read with the "dd/MM/yyyy" pattern when generating.
    ''' </summary>
    Protected WithEvents txtSDate As HtmlInputText
    Protected WithEvents txtEDate As HtmlInputText
    ''' <summary>
    ''' hidSession holds the code picked from the session list, and txtSession holds the visible
    ''' text. Generating requires both to be filled.
    ''' </summary>
    Protected WithEvents hidSession As HtmlInputHidden
    Protected WithEvents txtSession As HtmlInputText

    ''' <summary>
    ''' Its value "D", "W", "M" or "O" picks the date-building branch. The "O" value also changes
    ''' the last argument passed to SaveSchedule.
    ''' </summary>
    Protected WithEvents cmbSchType As HtmlSelect

    ''' <summary>
    ''' In the "W" branch chkWDay01 through chkWDay07 are matched to SUN through SAT, in that order.
    ''' </summary>
    Protected WithEvents chkWDay01 As HtmlInputCheckBox
    Protected WithEvents chkWDay02 As HtmlInputCheckBox
    Protected WithEvents chkWDay03 As HtmlInputCheckBox
    Protected WithEvents chkWDay04 As HtmlInputCheckBox
    Protected WithEvents chkWDay05 As HtmlInputCheckBox
    Protected WithEvents chkWDay06 As HtmlInputCheckBox
    Protected WithEvents chkWDay07 As HtmlInputCheckBox

    ''' <summary>
    ''' txtIntervalDays is read only by the "M" branch, and txtNooftimes only by the "D" branch.
    ''' </summary>
    Protected WithEvents txtIntervalDays As HtmlInputText
    Protected WithEvents txtNooftimes As HtmlInputText

    Protected WithEvents btnGenerateSchedle As HtmlButton
    Protected WithEvents gvSchedule As GridView
    Protected WithEvents divScheduleLeft As HtmlGenericControl
    Protected WithEvents updPanel1 As UpdatePanel
    Protected WithEvents hidvisitdate As HtmlInputHidden
    Protected WithEvents hidPatNo As HtmlInputHidden
    Protected WithEvents hiddoccode As HtmlInputHidden
    Protected WithEvents hidstartdate As HtmlInputHidden
    ''' <summary>
    ''' Holds the first parameter row's DPC_REMINDERSMS value, or "N" when there is no row.
    ''' </summary>
    Protected WithEvents hdnSmsParam As HtmlInputHidden

    Protected WithEvents chkSendSms As HtmlInputCheckBox
    Protected WithEvents divSendSms As HtmlGenericControl
    Protected WithEvents btnSave As HtmlInputButton

    Protected WithEvents btSave As HtmlInputButton
    Protected WithEvents btClose As HtmlInputButton
    Protected WithEvents form1 As HtmlForm
    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

#End Region

#Region "PageLoad"

    ''' <summary>
    ''' Method to load the data to the page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Runs only on the first request. Postbacks keep the labels and hidden values through
            ' ViewState, so they are not reloaded.
            If Not IsPostBack Then
                Dim PatNo As String = Request.Item("PatientNo")
                Dim OPNo As String = Request.Item("OPNKey")
                Dim dialReqNo As String = Request.Item("DialReqNo")
                hidPatNo.Value = Request.Item("PatientNo")
                hiddoccode.Value = CStr(Session("DoCode"))
                Dim dtSmsParam As DataTable
                dtSmsParam = New DataTable
                ' The parameter lookup is keyed by the session's Hocode value, and only the first
                ' returned row is read.
                dtSmsParam = _objDialRequest.GetDialysisParams(CStr(Session("Hocode")))
                If dtSmsParam.Rows.Count > 0 Then
                    hdnSmsParam.Value = dtSmsParam.Rows(0).Item("DPC_REMINDERSMS").ToString()

                Else
                    hdnSmsParam.Value = "N"
                End If
                ' Only an exact "Y" shows the SMS option. Any other value, including "N" from an
                ' empty result, hides it.
                If hdnSmsParam.Value = "Y" Then
                    divSendSms.Visible = True
                Else
                    divSendSms.Visible = False
                End If
                ' LoadPrescriptions reads the query string itself, so the locals above are not
                ' passed to it.
                LoadPrescriptions()
            End If

        Catch ex As Exception
            Dim objFun As New GenFunction
            ' The log entry carries the method name, the message and the raw URL, and the user
            ' only sees a generic error.
            objFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objFun.RunScript(Me, "ShowError('Error','Something Wrong Happens');", True)
        End Try
    End Sub

#End Region

#Region "Control Events"


#Region "LoadData"

    Public Sub LoadPrescriptions()
        ' btSave_ServerClick repeats this same query-string lookup.
        Dim OPNo As String = Request.Item("OPNKey")
        Dim dialReqNo As String = Request.Item("DialReqNo")
        Dim PatNo As String = Request.Item("PatientNo")

        ' A blank OPNKey is replaced with "0" so that CLng has a number to convert.
        If OPNo.Trim.Length <= 0 Then OPNo = "0"

        ' 0 means no visit registered
        Dim dtPresc As DataTable = _objDialysisPresc.GetPrescriptions(CLng(OPNo), PatNo, CInt(dialReqNo))
        ' With no rows the labels keep whatever the markup renders.
        If dtPresc IsNot Nothing AndAlso dtPresc.Rows.Count > 0 Then
            FillControls(dtPresc)
        End If
    End Sub

    ''' <summary>
    ''' Set the controls with datatable values
    ''' </summary>
    ''' <param name="dtPresc">Datatable with dialysis Prescription values</param>
    ''' <remarks></remarks>
    Sub FillControls(ByVal dtPresc As DataTable)
        Try

            ' Only the first row is shown, even if the query returns more.
            If dtPresc.Rows.Count > 0 Then
                Dim strStringAge As String
                Dim dr As DataRow = dtPresc.Rows(0)

                ' Each IIf here and below swaps a DBNull column for an empty string before CStr.
                txtPatrientId.InnerText = CStr(IIf(IsDBNull(dr("PT_NO")) = False, dr("PT_NO"), ""))

                ' The alias and the name are joined with a dot, and a doubled dot is collapsed.
                ' For example, "Mr." and "X" give "Mr..X", which becomes "Mr.X". A null alias
                ' leaves a leading ".".
                lblName.InnerText = Replace(CStr(IIf(IsDBNull(dr("SAC_ALIAS")) = False, dr("SAC_ALIAS"), "") & "." & IIf(IsDBNull(dr("PTC_PTNAME")) = False, dr("PTC_PTNAME"), "")), "..", ".")

                ' Builds the age from its non-zero parts, separated by spaces. For example, year
                ' 45, month 0 and day 3 give "45Y 3D". Val turns non-numeric text into 0, so such
                ' a part is skipped.
                strStringAge = ""
                If Val(dtPresc.Rows(0).Item("PTN_YEARAGE").ToString) > 0 Then
                    If strStringAge <> "" Then strStringAge = strStringAge & " "
                    strStringAge = strStringAge & dtPresc.Rows(0).Item("PTN_YEARAGE").ToString & "Y"
                End If

                If Val(dtPresc.Rows(0).Item("PTN_MONTHAGE").ToString) > 0 Then
                    If strStringAge <> "" Then strStringAge = strStringAge & " "
                    strStringAge = strStringAge & dtPresc.Rows(0).Item("PTN_MONTHAGE").ToString & "M"
                End If

                If Val(dtPresc.Rows(0).Item("PTN_DAYAGE").ToString) > 0 Then
                    If strStringAge <> "" Then strStringAge = strStringAge & " "
                    strStringAge = strStringAge & dtPresc.Rows(0).Item("PTN_DAYAGE").ToString & "D"
                End If

                ' The separator is always added, so a patient with no age parts and no sex code
                ' shows " / ".
                strStringAge = strStringAge & " / "

                ' Only F, M, O and T are mapped. A null or any other code leaves nothing after the
                ' slash.
                If Not IsDBNull(dr.Item("PTC_SEX")) AndAlso dr.Item("PTC_SEX") = "F" Then
                    strStringAge = strStringAge & "Female"
                ElseIf Not IsDBNull(dr.Item("PTC_SEX")) AndAlso dr.Item("PTC_SEX") = "M" Then
                    strStringAge = strStringAge & "Male"
                ElseIf Not IsDBNull(dr.Item("PTC_SEX")) AndAlso dr.Item("PTC_SEX") = "O" Then
                    strStringAge = strStringAge & "Other"
                ElseIf Not IsDBNull(dr.Item("PTC_SEX")) AndAlso dr.Item("PTC_SEX") = "T" Then
                    strStringAge = strStringAge & "Transgender"
                End If

                lblGenderAge.InnerText = strStringAge
                ' The "Dr." prefix is added even when DOC_NAME is null.
                lblConsultDoctor.InnerText = CStr("Dr." & IIf(IsDBNull(dr("DOC_NAME")) = False, dr("DOC_NAME"), ""))
                If Not IsDBNull(dr("ED_DATE")) Then
                    ' The date goes through GetDateString with "dd MMM yyyy", is read back by
                    ' CDate, and is passed again with "dd/MM/yyyy" for the label. The start date
                    ' below follows the same path.
                    Dim dialDate As String = objDbFun.GetDateString(CDate(dr("ED_DATE")), "dd MMM yyyy")
                    lblPrescriptionDate.InnerText = objDbFun.GetDateString(CDate(dialDate), "dd/MM/yyyy")
                End If
                If Not IsDBNull(dr("DPD_STARTDATE")) Then
                    Dim dialstartDate As String = objDbFun.GetDateString(CDate(dr("DPD_STARTDATE")), "dd MMM yyyy")
                    lblStartDate.InnerText = objDbFun.GetDateString(CDate(dialstartDate), "dd/MM/yyyy")
                End If
                lblDialysateType.InnerText = CStr(IIf(IsDBNull(dr("DTC_DESC")) = False, dr("DTC_DESC"), ""))
                lblAntiCoag.InnerText = CStr(IIf(IsDBNull(dr("ACC_DESC")) = False, dr("ACC_DESC"), ""))

                ' The unit text is appended even for a null value, so a missing infusion shows "
                ' ml". The duration, rate, weight and dosage labels below behave the same way.
                lblInfusion.InnerText = CStr(IIf(IsDBNull(dr("PRN_INFUICION")) = False, dr("PRN_INFUICION"), "") & " ml")
                lblFrequency.InnerText = CStr(IIf(IsDBNull(dr("DFC_DESC")) = False, dr("DFC_DESC"), ""))
                lblDuration.InnerText = CStr(IIf(IsDBNull(dr("DPN_DURATION")) = False, dr("DPN_DURATION"), "") & " hours")
                lblCoagType.InnerText = CStr(IIf(IsDBNull(dr("ACC_TYPE")) = False, dr("ACC_TYPE"), ""))
                lblBFRate.InnerText = CStr(IIf(IsDBNull(dr("PRN_PUMPSPEED")) = False, dr("PRN_PUMPSPEED"), "") & " ml/min")
                lblDryWeight.InnerText = CStr(IIf(IsDBNull(dr("DPN_DRYWEIGHT")) = False, dr("DPN_DRYWEIGHT"), "") & " Kg")
                ' Only "Y" shows Yes. A null or any other value shows No.
                If Not IsDBNull(dr("PRC_HEPARENMODEL")) AndAlso dr("PRC_HEPARENMODEL") = "Y" Then
                    lblHeparinModel.InnerText = "Yes"
                Else
                    lblHeparinModel.InnerText = "No"
                End If
                lblDosage.InnerText = CStr(IIf(IsDBNull(dr("PRN_DOSAGE")) = False, dr("PRN_DOSAGE"), "") & " IU")
                lblDFRate.InnerText = CStr(IIf(IsDBNull(dr("PRN_DIALYSATE")) = False, dr("PRN_DIALYSATE"), "") & " ml/min")
                ' A null start date leaves the start date box empty for the user to fill.
                If Not IsDBNull(dr("DPD_STARTDATE")) Then txtSDate.Value = objDbFun.GetDateString(CDate(dr("DPD_STARTDATE")), "dd/MM/yyyy")
                ' Stores DPD_REQDATE as CStr gives it, not in the dd/MM/yyyy form used by the text
                ' boxes.
                hidvisitdate.Value = CStr(IIf(IsDBNull(dr("DPD_REQDATE")) = False, dr("DPD_REQDATE"), ""))
                ' Copies the box just set, so it stays empty when DPD_STARTDATE is null.
                hidstartdate.Value = txtSDate.Value
            End If

        Catch ex As Exception

            Dim objFun As New GenFunction
            objFun.AddToLogFile("DialysisSchedule.aspx > FillControls()", ex, "", "")
            objFun.RunScript(Me, "ShowError('Error','Something Wrong Happens');", True)
        End Try
    End Sub

    Protected Sub btnGenerateSchedle_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        Dim _objFun As New GenFunction
        Try
            ' Both dates are required before anything is parsed.
            If (txtSDate.Value = "") Then
                _objFun.RunScript(Me, "ShowError('Warning','Enter Dialysis Start Date');", True)
                Return
            End If
            If (txtEDate.Value = "") Then
                _objFun.RunScript(Me, "ShowError('Warning','Enter Dialysis End Date');", True)
                Return
            End If
            Dim startDate As DateTime
            _objFun.ConvertToDate(txtSDate.Value, startDate, "dd/MM/yyyy")
            Dim enddate As DateTime
            _objFun.ConvertToDate(txtEDate.Value, enddate, "dd/MM/yyyy")
            ' Equal dates pass this check and give a one-day range.
            If (startDate > enddate) Then 'End Date Should be greater than start date
                _objFun.RunScript(Me, "ShowError('Warning','End Date Should Be Greater Than Start Date');$('#txtSDate').focus();", True)
                Return
            End If
            ' Session text that was typed but not picked from the list leaves hidSession empty and
            ' is rejected. The next check catches empty text.
            If (txtSession.Value.Trim <> "" And hidSession.Value = "") Then
                _objFun.RunScript(Me, "ShowError('Warning','Please Select Session From List');", True)
                txtSession.Focus()
                Return
            End If
            If (txtSession.Value = "") Then
                _objFun.RunScript(Me, "ShowError('Warning','Please select session from list');", True)
                txtSession.Focus()
                Return
            End If

            Dim sHTML As String = "<table id='tblSchedule' runat='server'>"

            'add class for header
            sHTML += "<tr> <td style='width:20px;'>Sl.No</td><td style='width:150px;'>Schedule Date</td><td style='width:100%;'>Remarks</td></tr>"
            Dim edate As Date
            _objFun.ConvertToDate(txtEDate.Value, edate, "dd/MM/yyyy")
            Dim sdate As Date
            _objFun.ConvertToDate(txtSDate.Value, sdate, "dd/MM/yyyy")
            ' The day count is inclusive. For example, 01/03 to 03/03 gives a DateDiff of 2 plus
            ' 1, which is 3 days.
            Dim noOfDays As Long = (DateDiff(DateInterval.Day, sdate, edate) + 1)


            ' Only scheduledate is filled here. The remarks column stays empty until paging copies
            ' typed text into it.
            Dim dtSchDate As New DataTable
            dtSchDate.Columns.Add(New DataColumn("scheduledate"))
            dtSchDate.Columns.Add(New DataColumn("remarks"))
            Dim slNo As Integer = 1
            ' "D" adds one row per day, repeated txtNooftimes times. For example, 3 days with a
            ' value of 2 gives 6 rows, with each date appearing twice in a row. A blank value
            ' converts to 0 and gives one row per day.
            If cmbSchType.Value = "D" Then
                Dim noTimes As Integer = CInt(IIf(txtNooftimes.Value <> "", txtNooftimes.Value, 0))
                If noTimes > 0 Then
                    For i As Integer = 0 To CInt(noOfDays - 1)
                        For j As Integer = 0 To noTimes - 1
                            Dim dr As DataRow
                            dr = dtSchDate.NewRow
                            dr("scheduledate") = sdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                            dtSchDate.Rows.Add(dr)
                        Next
                        ' sdate itself is moved forward here, so after the loop it no longer holds
                        ' the start date.
                        sdate = sdate.AddDays(1)
                    Next
                Else
                    For i As Integer = 0 To CInt(noOfDays - 1)
                        Dim dr As DataRow
                        dr = dtSchDate.NewRow
                        dr("scheduledate") = sdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        sdate = sdate.AddDays(1)
                        dtSchDate.Rows.Add(dr)
                    Next

                End If
            ElseIf (cmbSchType.Value = "W") Then
                ' Walks every day in the range and keeps the days whose checkbox is ticked. For
                ' example, 01/03 to 14/03 with Monday and Thursday ticked gives every Monday and
                ' Thursday in those two weeks.
                Dim tmpDate As DateTime = sdate
                For i As Integer = 0 To CInt(noOfDays - 1)
                    Dim chk As Boolean = False
                    ' The day abbreviation comes from the thread's current culture, is
                    ' upper-cased, and is compared with the SUN to SAT names.
                    If chkWDay01.Checked And tmpDate.ToString("ddd").ToUpper = "SUN" Then
                        chk = True
                    ElseIf chkWDay02.Checked And tmpDate.ToString("ddd").ToUpper = "MON" Then
                        chk = True
                    ElseIf chkWDay03.Checked And tmpDate.ToString("ddd").ToUpper = "TUE" Then
                        chk = True
                    ElseIf chkWDay04.Checked And tmpDate.ToString("ddd").ToUpper = "WED" Then
                        chk = True
                    ElseIf chkWDay05.Checked And tmpDate.ToString("ddd").ToUpper = "THU" Then
                        chk = True
                    ElseIf chkWDay06.Checked And tmpDate.ToString("ddd").ToUpper = "FRI" Then
                        chk = True
                    ElseIf chkWDay07.Checked And tmpDate.ToString("ddd").ToUpper = "SAT" Then
                        chk = True
                    End If
                    If chk Then
                        Dim dr As DataRow
                        dr = dtSchDate.NewRow
                        dr("scheduledate") = tmpDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        dtSchDate.Rows.Add(dr)
                    End If

                    tmpDate = tmpDate.AddDays(1)
                Next

            ElseIf (cmbSchType.Value = "M") Then
                ' "M" needs a positive interval. A blank or non-positive value stops generation
                ' before any row is built.
                If txtIntervalDays.Value = "" Then
                    _objFun.RunScript(Me, "ShowError('Warning','Enter interval days');", True)
                    Return
                End If
                Dim intervalDays As Integer = CInt(txtIntervalDays.Value)
                If intervalDays <= 0 Then
                    _objFun.RunScript(Me, "ShowError('Warning','Enter interval days');", True)
                    Return
                End If
                If noOfDays >= 0 Then
                    Dim iDate As Date = sdate
                    ' Steps from the start date by the interval and stops once past the end date.
                    ' For example, 01/03 to 10/03 with an interval of 3 gives 01, 04, 07 and 10.
                    While iDate <= edate
                        Dim dr As DataRow
                        dr = dtSchDate.NewRow
                        dr("scheduledate") = iDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        dtSchDate.Rows.Add(dr)
                        iDate = iDate.AddDays(intervalDays)
                    End While
                End If

            ElseIf (cmbSchType.Value = "O") Then
                ' "O" adds only the start date. The end date is only used by the validation above.
                Dim dr As DataRow
                dr = dtSchDate.NewRow
                dr("scheduledate") = sdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                dtSchDate.Rows.Add(dr)
            End If

            ' The table is kept in ViewState so paging can rebind it on later postbacks and saving
            ' can read every page.
            Me.ViewState("_dtSchedule") = dtSchDate
            BindGvSchedule()
        Catch ex As Exception
            _objFun.AddToLogFile("DialysisSchedule.aspx > btnGenerateSchedle_onserverclick()", ex, "", "")
            _objFun.RunScript(Me, "ShowError('Error','Something Wrong Happens');", True)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by generation and paging. It always binds from the ViewState table and then sets the
    ''' header and pager sections, which only exist after binding.
    ''' </summary>
    Private Sub BindGvSchedule()
        gvSchedule.DataSource = Me.ViewState("_dtSchedule")
        gvSchedule.DataBind()

        SetPager()
    End Sub
#End Region

#Region "Save Schedule"
    ''' <summary>
    ''' Saving rebuilds everything from the query string and the ViewState table. The grid alone
    ''' holds only the page being shown.
    ''' </summary>
    Protected Sub btSave_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btSave.ServerClick
        Dim dtPresc As DataTable
        Try
            Dim _objDial As New Dialysis
            Dim objFun As New GenFunction
            _objDial.lstScheduleDate = New List(Of DialysisVisit)
            Dim pOPNo As String = Request.Item("OPNKey")
            Dim dialreqNo As String = Request.Item("DialReqNo")
            Dim pPatientno1 As String = Request.Item("PatientNo")
            If pOPNo.Trim.Length <= 0 Then pOPNo = "0"
            ' The prescription is read again to get DP_SLNO and DVC_PATIENTSTATUS for the header
            ' visit.
            dtPresc = _objDialysisPresc.GetPrescriptions(CLng(pOPNo), pPatientno1, CInt(dialreqNo))

            Dim _objDialVisitdtos As New DialysisVisit

            Dim iScheduleCount As Integer = 0
            ' Every generated date is saved and linked to the next one, on all grid pages.
            ' GridView.Rows holds only the page being shown, so rows of the other pages take the
            ' remarks kept when paging and the page's session.
            Dim dtSchedule As DataTable = If(TryCast(Me.ViewState("_dtSchedule"), DataTable), New DataTable)
            ' Table index of the first row on the shown page. For example, PageIndex 2 with a
            ' PageSize of 10 gives 20, so table rows 20 to 29 come from the grid.
            Dim firstShownIndex As Integer = gvSchedule.PageIndex * gvSchedule.PageSize
            For rIndex As Integer = 0 To dtSchedule.Rows.Count - 1
                _objDialVisitdtos = New DialysisVisit
                Dim scheduleDate As String
                Dim nextDate As String
                scheduleDate = CStr(dtSchedule.Rows(rIndex)("scheduledate"))
                ' Each visit points to the next row's date, and the last row has none. For
                ' example, 01/03, 04/03 and 07/03 link 01 to 04 and 04 to 07. With "D" repeats,
                ' the next date can be the same day.
                Dim nextIndex As Integer = rIndex + 1
                If nextIndex < dtSchedule.Rows.Count Then
                    nextDate = CStr(dtSchedule.Rows(nextIndex)("scheduledate"))
                Else
                    nextDate = ""
                End If
                objDbFun.ConvertToDate(scheduleDate, _objDialVisitdtos.DialVisitDate, "dd/MM/yyyy")
                If nextDate <> "" Then
                    objDbFun.ConvertToDate(nextDate, _objDialVisitdtos.NextSchDate, "dd/MM/yyyy")
                End If

                ' Rows on the shown page take the live remarks and the row's hidden session code.
                ' RowDataBound set that code from the page-level session.
                If rIndex >= firstShownIndex AndAlso rIndex - firstShownIndex < gvSchedule.Rows.Count Then
                    Dim dr As GridViewRow = gvSchedule.Rows(rIndex - firstShownIndex)
                    Dim remarks As HtmlInputText = DirectCast(dr.FindControl("txtRemarks"), HtmlInputText)
                    ' Single quotes are removed from the remarks. The kept remarks on other pages
                    ' get the same treatment.
                    _objDialVisitdtos.ScheduleReamrks = remarks.Value.Replace("'", "")
                    Dim schSession As HtmlInputHidden = DirectCast(dr.FindControl("hidSchSessionCode"), HtmlInputHidden)
                    _objDialVisitdtos.DSCode = schSession.Value
                Else
                    _objDialVisitdtos.ScheduleReamrks = dtSchedule.Rows(rIndex)("remarks").ToString.Replace("'", "")
                    _objDialVisitdtos.DSCode = hidSession.Value
                End If
                ' The SMS choice is a single checkbox, so every visit gets the same flag.
                If chkSendSms.Checked = True Then
                    _objDialVisitdtos.IsSmsEnabled = "Y"c
                Else
                    _objDialVisitdtos.IsSmsEnabled = "N"c
                End If
                _objDial.lstScheduleDate.Add(_objDialVisitdtos)
            Next
            ' After the loop this variable holds the last schedule row's visit, which is also the last
            ' entry in the list, so the header fields below land on that entry too. With no rows
            ' it is the fresh object from above, which is not in the list.
            _objDialVisitdtos.DialVisitStatus = "N"
            _objDialVisitdtos.PatientNo = Request.Item("PatientNo")
            ' Taken from the first prescription row, the same row FillControls shows.
            _objDialVisitdtos.DialPrescSLNO = CInt(dtPresc.Rows(0).Item("DP_SLNO"))
            _objDialVisitdtos.PatientStatus = CStr(dtPresc.Rows(0).Item("DVC_PATIENTSTATUS"))
            _objDialVisitdtos.UserCode = Session("UserCode").ToString
            ' Always sent as the fixed text "0001".
            _objDialVisitdtos.FinYear = "0001"
            ' The header visit and the full list go together. The last argument is "" for the "O"
            ' type and "S" for every other type.
            Dim _isSaved As Boolean = _objDialysisPresc.SaveSchedule(_objDialVisitdtos, _objDial.lstScheduleDate, CStr(IIf(cmbSchType.Value = "O", "", "S")))

            If _isSaved Then
                ' Disables the button before the script shows success, closes the parent's dialog
                ' and refreshes the parent.
                btSave.Disabled = True
                objFun.RunScript(Me, "ShowSuccess();window.parent.$('#CallingChildpagediv').dialog('close');refreshParent();", True)
            Else
                objFun.RunScript(Me, "ShowError('Warning','Unable to save schedule');", True)
            End If
        Catch ex As Exception
            Dim objFun1 As New GenFunction
            objFun1.AddToLogFile("DialysisSchedule.aspx > btSave_ServerClick()", ex, "", "")
            objFun1.RunScript(Me, "ShowError('Error','Something Wrong Happens');", True)
        End Try
    End Sub

#End Region

#End Region

#Region "GridView Schedule Events"
    ''' <summary>
    ''' The grid still shows the old page here, which lets its rows be mapped back to table rows
    ''' before the page index changes.
    ''' </summary>
    Protected Sub gvSchedule_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvSchedule.PageIndexChanging
        ' The remarks typed on the page being left are kept in the schedule table for paging back
        ' and for saving.
        Dim dtSchedule As DataTable = TryCast(Me.ViewState("_dtSchedule"), DataTable)
        For Each dr As GridViewRow In gvSchedule.Rows
            ' The table index is the old PageIndex times PageSize plus the grid row. For example,
            ' page 1, size 10, row 3 maps to table row 13.
            dtSchedule.Rows(gvSchedule.PageIndex * gvSchedule.PageSize + dr.RowIndex)("remarks") = DirectCast(dr.FindControl("txtRemarks"), HtmlInputText).Value
        Next
        ' Set before rebinding so that BindGvSchedule renders the new page.
        gvSchedule.PageIndex = e.NewPageIndex
        BindGvSchedule()
    End Sub
    ''' <summary>
    ''' Every data row gets the page-level session name and code, including rows rebuilt by paging.
    ''' Remarks come from the bound table, where paging keeps them.
    ''' </summary>
    Protected Sub gvSchedule_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvSchedule.RowDataBound
        If (e.Row.RowType = DataControlRowType.DataRow) Then

            ' These locals hide the page fields of the same names, so the page values below are
            ' reached through Me.
            Dim txtSession As HtmlInputText = DirectCast(e.Row.FindControl("txtSchSession"), HtmlInputText)
            Dim hidSession As HtmlInputHidden = DirectCast(e.Row.FindControl("hidSchSessionCode"), HtmlInputHidden)
            ' Only the text box is checked for Nothing. The hidden field is assumed to be present
            ' whenever the text box is.
            If txtSession IsNot Nothing Then
                txtSession.Value = Me.txtSession.Value
                hidSession.Value = Me.hidSession.Value
            End If
        End If
    End Sub
#End Region

#Region "GridView Pager"
    ''' <summary>
    ''' Called after every bind, because HeaderRow and the pager rows are recreated each time.
    ''' </summary>
    Private Sub SetPager()
        Dim objFun As New GenFunction
        Try

            ' Makes the header render as header cells. The section settings below put the header
            ' and top pager in the table head and the bottom pager in the foot.
            gvSchedule.UseAccessibleHeader = True
            ' HeaderRow and the pager rows can be Nothing, for example when no rows were bound, so
            ' each one is checked.
            If Not IsNothing(gvSchedule.HeaderRow) Then
                gvSchedule.HeaderRow.TableSection = System.Web.UI.WebControls.TableRowSection.TableHeader
            End If


            If Not IsNothing(gvSchedule.TopPagerRow) Then
                gvSchedule.TopPagerRow.TableSection = System.Web.UI.WebControls.TableRowSection.TableHeader
            End If

            If Not IsNothing(gvSchedule.BottomPagerRow) Then
                gvSchedule.BottomPagerRow.TableSection = System.Web.UI.WebControls.TableRowSection.TableFooter
            End If
        Catch ex As Exception

            ' Errors are only logged here, with no message to the user.
            objFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region
#Region "Web Methods"
    ''' <summary>
    ''' Shared and called from the browser without a page instance, so it creates its own
    ''' GenFunction and DialysisBLL.
    ''' </summary>
    <WebMethod()>
    Public Shared Function CheckDialysisSchedule(paramData As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim _objFunction As New GenFunction
        Dim _response As New Dictionary(Of String, String)
        Dim objDialBLL As New DialysisBLL
        Try

            Dim iRetVal As Integer = 0
            ' The Dictionary indexer throws for a missing key. For example, a request without
            ' "Pt_No" or "Type" ends in the catch and returns Nothing.
            If Not IsNothing(paramData("Pt_No")) Then
                ' And evaluates both sides, so paramData("Type") is read even when it is Nothing.
                ' Only "O" goes through the date lookup, where selDate is parsed as dd/MM/yyyy.
                If Not IsNothing(paramData("Type")) And paramData("Type") = "O" Then
                    Dim selectedDate As DateTime
                    _objFunction.ConvertToDate(paramData("selDate"), selectedDate, "dd/MM/yyyy")
                    iRetVal = objDialBLL.GetStatusForDialysisDetails(paramData("Pt_No"), selectedDate)
                    ' success is the string form of True, and Count is the BLL's integer as text.
                    _response.Add("success", CStr(True))
                    _response.Add("Count", CStr(iRetVal))
                Else
                    ' Any Type other than "O" counts by patient number alone, without a date.
                    iRetVal = objDialBLL.GetDialysisSchedule(paramData("Pt_No"))
                    _response.Add("success", CStr(True))
                    _response.Add("Count", CStr(iRetVal))

                End If

            Else
                ' A null Pt_No value sends a success text with no Count entry.
                _response.Add("success", "No data found..")
            End If
            Return _response
        Catch ex As Exception
            _objFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On any error the caller gets a null result instead of a dictionary.
            Return Nothing
        End Try
    End Function

#End Region
End Class
