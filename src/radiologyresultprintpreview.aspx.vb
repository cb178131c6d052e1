Imports Cylaza.Sysatro.CAS.Core


Public Class Radiology_RadiologyResultPrintPreview
    Inherits System.Web.UI.Page

    Protected WithEvents rptReport As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents divMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Dim _genFun As New GenFunction

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a signed-in user, Response.Redirect ends the request, so nothing below runs.
        _genFun.CheckPotalSession()
        ' The rows need BmcSlno and BmcCnt columns, which GetRadiologyReports reads.
        Dim _dtPrint As DataTable = Session.Item("PrintData")
        ' When the data is missing or empty, only the message shows and the repeater stays
        ' unbound.
        If IsNothing(_dtPrint) OrElse _dtPrint.Rows.Count = 0 Then
            divMessage.InnerText = "No results to print"
            Exit Sub
        End If
        rptReport.DataSource = (New LabResultBLL).GetRadiologyReports(_dtPrint)
        rptReport.DataBind()
    End Sub

End Class
