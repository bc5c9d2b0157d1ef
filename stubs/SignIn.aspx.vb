' Stands in for the hospital system's sign-in, which is not part of this project: it puts the
' UserCode, Hocode and DoCode of its query in the session, as a signed-in user would have them,
' and opens the Dialysis Schedule page for the PatientNo, OPNKey and DialReqNo of the same query.
Public Class Stubs_SignIn
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        For Each key As String In New String() {"UserCode", "Hocode", "DoCode"}
            Session(key) = Request.QueryString(key)
        Next
        Response.Redirect(String.Format("DialysisSchedule.aspx?PatientNo={0}&OPNKey={1}&DialReqNo={2}",
                                        Server.UrlEncode(Request.QueryString("PatientNo")), Server.UrlEncode(Request.QueryString("OPNKey")),
                                        Server.UrlEncode(Request.QueryString("DialReqNo"))))
    End Sub
End Class
