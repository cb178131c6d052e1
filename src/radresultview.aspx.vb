Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core


''' <summary>
''' Lets a signed-in portal user choose a hospital, a linked patient and a patient type, lists that
''' user's radiology result bills, shows the tests of one chosen bill, and sends the ticked tests to
''' a print preview. LoadSettings runs on every request and stores two portal flags in ViewState.
''' FillRepeater caches the full bill-and-test table in ViewState("BillDetails") and binds one row
''' per bill to rptList. The browser fills the hidden fields and posts btnbind, which filters that
''' cached table into rptTest without another query. btnpreview then gathers the ticked rptTest rows
''' into Session for the preview page.
''' </summary>
Public Class PP_RadResultView
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents UpdateProgress1 As Global.System.Web.UI.UpdateProgress
    Protected WithEvents cmbHospital As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents divHospital As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmbPatient As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbPttype As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents hidbmslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidbmno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidbmddt As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidptname As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rptList As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents lblbillno As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblbilldate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblptname As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnview As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rptTest As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents btnbind As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnpreview As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents divMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Shared helper used for the session check, for registering client scripts and for error
    ''' logging.
    ''' </summary>
    Dim _genFun As New GenFunction

#Region "Page"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFun.CheckPotalSession()
        ' Runs on postbacks too, before any control event handler, so the ViewState flags read by
        ' btnbind and cmbHospital already reflect the hospital posted in cmbHospital.
        LoadSettings()
        If Not IsPostBack Then
            LoadHospital()
            FillPatient()
            FillRepeater()
        Else
            ' A patient counts as linked when its value is exactly 10 characters long; with "All"
            ' selected, any 10-character item in the list is enough. "All" itself is 3 characters,
            ' so it never counts.
            Dim linkStat As Boolean = False
            If cmbPatient.SelectedValue = "All" Then
                For i = 0 To cmbPatient.Items.Count - 1
                    If cmbPatient.Items(i).Value.Length = 10 Then
                        linkStat = True
                    End If
                Next
            Else
                If cmbPatient.SelectedValue.Length = 10 Then
                    linkStat = True
                End If
            End If
            ' The warning appears only when the session holds no portal patient and no listed
            ' patient ID passed the length test.
            If Session("PortalPatient").ToString.Trim.Length = 0 And linkStat = False Then
                divMessage.InnerText = "Patient ID Not Linked"
                _genFun.RunScript(Me, "ShowMessage();", True)
            End If
            ' Client scripts are lost on each partial postback, so the table setup and the bill
            ' highlight are run again here. The value is JavaScript-encoded so quotes cannot end
            ' the string literal early.
            _genFun.RunScript(Me, "SetDataTable();" & "SetBackground('" & HttpUtility.JavaScriptStringEncode(hidbmslno.Value.Trim) & "');", False)
        End If

    End Sub

    ''' <summary>
    ''' When the dropdown has items, both branches give the dropdown's selected value, since the
    ''' session value is used only when it equals that selection. On the first request the list is
    ''' still empty, so the session hospital is used.
    ''' </summary>
    Public Sub LoadSettings()
        Try
            Dim strHoCode As String = ""
            If cmbHospital.Items.Count > 0 Then
                If Session.Item("HoCode").Equals(cmbHospital.SelectedValue) = False Then
                    strHoCode = cmbHospital.SelectedValue
                Else
                    strHoCode = Session.Item("HoCode")
                End If
            Else
                strHoCode = Session.Item("HoCode")
            End If

            Dim _bizPortal As New PortalUserBLL
            Dim _dt = _bizPortal.GetPortalSettings(strHoCode)

            If Not IsNothing(_dt) Then
                If _dt.Rows.Count > 0 Then
                    ' Only the first settings row is read. _DistributedDB is used by
                    ' cmbHospital_SelectedIndexChanged, and _DrViewEnabled by btnbind_ServerClick.
                    Dim _arrDra() As DataRow = _dt.Select()
                    ViewState("_DistributedDB") = _arrDra(0).Item("PSC_DISTRIBUTED")
                    ViewState("_DrViewEnabled") = _arrDra(0).Item("PSC_RESULTAFTERDRVIEW")
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so any flags already in ViewState keep their
            ' earlier values.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    Private Sub FillPatient()
        Try
            Dim _bizPortal As New PortalUserBLL
            Dim _dtPatientData As DataTable = _bizPortal.GetLinkedPatients(CType(Session.Item("PortalUserCode"), Long))
            cmbPatient.Items.Clear()
            ' CopyToDataTable throws when there are no rows, so it runs only when at least one
            ' active patient exists. Otherwise the list stays empty after Clear.
            If _dtPatientData.Select("PPN_ACTIVE=1").Length > 0 Then
                Dim _dtView As DataTable = _dtPatientData.Select("PPN_ACTIVE=1").CopyToDataTable

                cmbPatient.DataSource = _dtView
                cmbPatient.DataTextField = "PatientName"
                cmbPatient.DataValueField = "PT_NO"
                cmbPatient.DataBind()

                ' Index 0 is always the ALL entry; FillRepeater relies on this position to send
                ' "A".
                cmbPatient.Items.Insert(0, New Web.UI.WebControls.ListItem("ALL", "All"))
                cmbPatient.SelectedIndex = 0

            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Loads the bills for the current patient, patient type and hospital selections. When the list
    ''' is empty, SelectedIndex is -1, so SelectedValue (an empty string) is sent.
    ''' </summary>
    Public Sub FillRepeater()
        Dim strPtNo As String = ""
        Dim strPtType As String = ""
        Dim _dtList As DataTable
        If cmbPatient.SelectedIndex = 0 Then
            strPtNo = "A"
        Else
            strPtNo = cmbPatient.SelectedValue
        End If
        strPtType = cmbPttype.SelectedValue

        _dtList = (New PortalUserBLL).GetRadiologyResultBillsData _
            (strPtNo, strPtType, CType(Session.Item("PortalUserCode"), Integer), cmbHospital.SelectedValue _
            )
        ' The undistinct table, holding one row per test, is kept so btnbind can filter tests by
        ' BMC_SLNO on later postbacks.
        ViewState("BillDetails") = _dtList
        If Not IsNothing(_dtList) Then
            If _dtList.Rows.Count > 0 Then
                Dim arrCols() As String = {"BM_NO", "BMC_SLNO", "BMD_DATE", "PT_NO", "PTC_NAME", "BMC_IPOPIND"}
                Dim _vwList As New DataView(_dtList)
                ' The distinct projection collapses test rows into bills; for example, a bill with
                ' three test rows becomes one rptList row. The rows are then ordered newest date
                ' first.
                Dim _dtView As DataTable = _vwList.ToTable(True, arrCols)
                rptList.DataSource = _dtView.Select("", "BMD_DATE DESC").CopyToDataTable
                rptList.DataBind()
            Else
                rptList.DataSource = _dtList
                rptList.DataBind()
                ' With no bills, the header labels and the test list are reset so no detail from
                ' an earlier selection remains.
                ClearControls()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the selected-bill header and the test list. The "not linked" warning fires for a
    ''' selected value that starts with "M" and is under 10 characters; for example, "M1234" (5
    ''' characters) triggers it.
    ''' </summary>
    Public Sub ClearControls()
        lblbillno.InnerText = ""
        lblbilldate.InnerText = ""
        lblptname.InnerText = ""
        rptTest.DataSource = Nothing
        rptTest.DataBind()
        If cmbPatient.SelectedValue.Trim.StartsWith("M", StringComparison.Ordinal) And cmbPatient.SelectedValue.Trim.Length < 10 Then
            divMessage.InnerText = "Patient ID Not Linked"
            _genFun.RunScript(Me, "ShowMessage();", True)
        End If
    End Sub

    Protected Sub btnbind_ServerClick(sender As Object, e As EventArgs) Handles btnbind.ServerClick
        ' Each label is overwritten only when its hidden field was filled by the client; otherwise
        ' the earlier text stays.
        If Not hidbmno.Value = "" Then
            lblbillno.InnerText = hidbmno.Value.Trim
        End If
        If Not hidbmddt.Value = "" Then
            lblbilldate.InnerText = hidbmddt.Value.Trim
        End If
        If Not hidptname.Value = "" Then
            lblptname.InnerText = hidptname.Value.Trim
        End If

        Dim strBmcSlno As String = ""
        If Not hidbmslno.Value = "" Then
            strBmcSlno = hidbmslno.Value.Trim
        End If
        ' Reads the table cached by FillRepeater. It is Nothing when the last load returned no
        ' table, and then the test list is left untouched.
        Dim _dtView As DataTable = ViewState("BillDetails")
        Dim _arrDra() As DataRow

        If Not IsNothing(_dtView) Then
            ' Tests are shown only once both entered and checked. Unless the flag is "N", the
            ' doctor must also have viewed them. Single quotes are doubled so the serial number
            ' stays inside the filter's string literal.
            If ViewState("_DrViewEnabled") = "N" Then
                _arrDra = _dtView.Select("[BMC_SLNO]='" & strBmcSlno.Replace("'", "''") & "' AND [SCAN_ENTERED]='Y' AND [SCAN_CHECKED]='Y'")
            Else
                _arrDra = _dtView.Select("[BMC_SLNO]='" & strBmcSlno.Replace("'", "''") & "' AND [SCAN_ENTERED]='Y' AND [SCAN_CHECKED]='Y' AND [SCAN_DOCTORVIEW]='Y'")
            End If
            If Not IsNothing(_arrDra) Then
                If _arrDra.Count > 0 Then
                    rptTest.DataSource = _arrDra.CopyToDataTable
                    rptTest.DataBind()
                Else
                    ' Binding an empty table clears any tests from a previously selected bill.
                    rptTest.DataSource = New DataTable
                    rptTest.DataBind()
                End If
            End If
            ' Shown as a block: under Mono, Style.Remove leaves the rendered style as it was
            btnview.Style.Item("display") = "block"
        End If
        ' Re-highlights the chosen bill after the partial postback, using the encoded serial
        ' number.
        _genFun.RunScript(Me, "SetBackground('" & HttpUtility.JavaScriptStringEncode(strBmcSlno) & "');", False)

    End Sub

    ''' <summary>
    ''' Builds one row for each ticked test from the hidden fields in that rptTest item. Each item
    ''' template must contain chkPrint and these hidden inputs. REPTYPE is fixed to "R" for
    ''' radiology.
    ''' </summary>
    Protected Sub btnpreview_ServerClick(sender As Object, e As EventArgs) Handles btnpreview.ServerClick
        Dim dt As New DataTable
        dt.Columns.Add("BmcSlno")
        dt.Columns.Add("BmcCnt")
        dt.Columns.Add("BmNo")
        dt.Columns.Add("PdCode")
        dt.Columns.Add("PdSubCode")
        dt.Columns.Add("REPTYPE")
        dt.Columns.Add("PGCODE")
        Dim chkPrint As HtmlInputCheckBox
        For indx = 0 To rptTest.Items.Count - 1
            chkPrint = rptTest.Items(indx).FindControl("chkPrint")
            If chkPrint.Checked Then
                Dim dr As DataRow = dt.NewRow
                dr("BmcSlno") = CType(rptTest.Items(indx).FindControl("hidPbmcslno"), HtmlInputHidden).Value
                dr("BmNo") = CType(rptTest.Items(indx).FindControl("hidPbmno"), HtmlInputHidden).Value
                dr("BmcCnt") = CType(rptTest.Items(indx).FindControl("hidPbmccnt"), HtmlInputHidden).Value
                dr("PdCode") = CType(rptTest.Items(indx).FindControl("hidPpdcode"), HtmlInputHidden).Value
                dr("PdSubCode") = CType(rptTest.Items(indx).FindControl("hidPpdsubcode"), HtmlInputHidden).Value
                dr("REPTYPE") = "R"
                dr("PGCODE") = CType(rptTest.Items(indx).FindControl("hidPpgcode"), HtmlInputHidden).Value
                dt.Rows.Add(dr)
            End If
        Next
        ' This runs even when nothing is ticked. The preview opens only for a Boolean True result
        ' and at least one row.
        Dim _result = (New PortalUserBLL).UpdateTestResultView(dt, "N", "")
        If TypeOf _result Is Boolean AndAlso CBool(_result) Then
            Dim args As String = "../Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreview&PrintStat=N"
            ' The selected rows and the lab outlet code are placed in Session before the script
            ' opens the preview URL.
            Session.Item("PrintData") = dt
            Session.Item("LbCode") = (New LabResultBLL).GetLabOutLet(Session.Item("HoCode").ToString.Trim).Trim
            If dt.Rows.Count > 0 Then
                _genFun.RunScript(Me, "PrintPreview('" & args & "');", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Serves both the patient and patient-type dropdowns. Clearing first drops the previous bill's
    ''' detail before the bill list is rebuilt and the first bill is loaded on the client.
    ''' </summary>
    Protected Sub cmbPatient_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPatient.SelectedIndexChanged, cmbPttype.SelectedIndexChanged
        ClearControls()
        FillRepeater()
        _genFun.RunScript(Me, "LoadFirst();", False)
    End Sub

    Private Sub LoadHospital()
        Try
            Dim _bizHospital As New HospitalBLL
            Dim _mulHospital As New MultiHospitalBLL
            Dim _criHospital As New Criteria
            ' The default hospital is taken from the first record fetched with empty criteria. The
            ' Active filter is added only afterwards, so it applies only to the dropdown list.
            Dim _dtoHospital As HospitalDto = _bizHospital.Retrieve(_criHospital)(0)
            _criHospital.Add("Active", "=", "Y", "")
            cmbHospital.DataSource = _mulHospital.RetrieveAsDt(_criHospital)
            cmbHospital.DataTextField = "MultiHospitalName"
            cmbHospital.DataValueField = "MH_Code"
            cmbHospital.DataBind()
            ' A hospital already in the session wins. Otherwise the default is selected and also
            ' written to the session, so later requests read it from there.
            If Not IsNothing(Session.Item("HoCode")) Then
                cmbHospital.SelectedValue = Session.Item("HoCode")
            Else
                cmbHospital.SelectedValue = _dtoHospital.HospitalCode
                Session.Item("HoCode") = _dtoHospital.HospitalCode
            End If
            ' The active list is fetched a second time just to count it; a single hospital hides
            ' the selector.
            If _mulHospital.RetrieveAsDt(_criHospital).Rows.Count = 1 Then
                ' Single Hospital Ids, Dont need to show in the list
                divHospital.Style.Add("display", "none")
            Else
                divHospital.Style.Remove("display")
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Page_Load's LoadSettings has already read the settings for the newly posted hospital, so
    ''' these flags belong to the new selection.
    ''' </summary>
    Protected Sub cmbHospital_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbHospital.SelectedIndexChanged
        If Not IsNothing(ViewState("_DistributedDB")) Then
            If ViewState("_DistributedDB") = "Y" Then
                Dim _result As PortalUserDto
                Dim _prevHospital As String = Session.Item("HoCode")
                ' In a distributed setup, the stored credentials are checked again against the new
                ' hospital. A zero PunCode means the user is not valid there, and both the session
                ' and the dropdown are set back to the previous hospital.
                Session.Item("HoCode") = cmbHospital.SelectedValue
                _result = (New PortalUserBLL).ValidateAndInsertUser(Session.Item("Uname").ToString.Trim, Session.Item("Pwd").ToString.Trim)
                If _result.PunCode <> 0 Then
                    Session.Add("PortalUserCode", _result.PunCode)
                    Session.Add("PortalUserName", _result.UserName)
                    Session.Add("PortalPatient", _result.PatientNo)
                    Session.Add("PortalDispName", _result.DisplayName)
                    Session.Item("Balance") = _result.Balance
                    ' Settings are reloaded because the session values above changed. The patient
                    ' list and bills are then rebuilt for the new user code.
                    LoadSettings()
                    FillPatient()
                    ClearControls()
                    FillRepeater()
                    _genFun.RunScript(Me, "LoadFirst();", False)
                    _genFun.RunScript(Me, "SetDataTable();" & "SetBackground('" & HttpUtility.JavaScriptStringEncode(hidbmslno.Value.Trim) & "')", False)

                Else
                    Session.Item("HoCode") = _prevHospital
                    cmbHospital.SelectedValue = _prevHospital
                End If
            Else
                ' Without a distributed setup, the session hospital and user are kept, and only
                ' the lists are rebuilt for the selected hospital.
                FillPatient()
                ClearControls()
                FillRepeater()
                _genFun.RunScript(Me, "LoadFirst();", False)
                _genFun.RunScript(Me, "SetDataTable();" & "SetBackground('" & HttpUtility.JavaScriptStringEncode(hidbmslno.Value.Trim) & "')", False)
            End If
        Else
            ' This path is taken when no settings row was loaded, so _DistributedDB was never set;
            ' the lists are refreshed the same way.
            FillPatient()
            ClearControls()
            FillRepeater()
            _genFun.RunScript(Me, "LoadFirst();", False)
            _genFun.RunScript(Me, "SetDataTable();" & "SetBackground('" & HttpUtility.JavaScriptStringEncode(hidbmslno.Value.Trim) & "')", False)
        End If
    End Sub

End Class
