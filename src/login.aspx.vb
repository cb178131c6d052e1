Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core


Public Class PP_Login
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnLogin As Global.System.Web.UI.WebControls.Button
    Protected WithEvents divMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        If IsNothing(Session.Item("HoCode")) Then
            ' On the first sign-in of a session the hospital defaults to the lowest-coded one; the
            ' (0) index fails when the hospital table is empty. This must come before
            ' ValidateAndInsertUser, which reads Session("HoCode").
            Session.Item("HoCode") = (New HospitalBLL).Retrieve(New Criteria)(0).HospitalCode
        End If
        ' The trimmed name and password are checked here, and the same trimmed values are stored
        ' in the session below.
        Dim _result As PortalUserDto = (New PortalUserBLL).ValidateAndInsertUser(txtUserName.Text.Trim, txtPassword.Text.Trim)
        If _result.PunCode = 0 Then
            divMessage.InnerText = "Invalid user name or password"
            Exit Sub
        End If
        ' PortalUserCode is the key that GenFunction.CheckPotalSession looks for, so once it is
        ' set the other pages stop redirecting to sign-in.
        Session.Add("PortalUserCode", _result.PunCode)
        Session.Add("PortalUserName", _result.UserName)
        Session.Add("PortalPatient", _result.PatientNo)
        Session.Add("PortalDispName", _result.DisplayName)
        Session.Item("Balance") = _result.Balance
        Session.Item("Uname") = txtUserName.Text.Trim
        Session.Item("Pwd") = txtPassword.Text.Trim
        ' The relative URL resolves beside this page, so a successful sign-in ends on
        ' RadResultView.aspx in the same folder.
        Response.Redirect("RadResultView.aspx")
    End Sub

End Class
