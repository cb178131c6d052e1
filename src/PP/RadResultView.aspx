<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="RadResultView.aspx.vb" Inherits="PP_RadResultView" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>|| Patient Portal ||</title>
    <link href="css/inner_css.css" rel="stylesheet" type="text/css" />
    <link href="css/responsive.css" rel="stylesheet" type="text/css" />
    <link href="CSS/buttons.css" rel="stylesheet" type="text/css" />
    <meta name="viewport" content="width=device-width, initial-scale=1">
    <script type="text/javascript" src="../jqueryui/js/jquery-1.9.0.js"></script>
    <script src="js/jquery-ui-1.10.0.custom.js" type="text/javascript"></script>
    <link href="CSS/jquery-ui-1.10.0.custom.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript">
        $(function () {
            SetDataTable();
            LoadFirst();
        });
        function SetDataTable() {
            $("#tblList tr").off("click").on("click", function () {
                var row = $(this);
                $("#hidbmslno").val(row.find("input[id*='hidbmcslno']").val());
                $("#hidbmno").val($.trim(row.find(".ActionButton").text()));
                $("#hidbmddt").val($.trim(row.find("td").eq(2).text()));
                $("#hidptname").val(row.find("input[id*='hidptname']").val());
                $("#btnbind").click();
            });
            $("#btnview .active_tog").off("click").on("click", function () {
                $("#btnpreview").click();
            });
        }
        function SetBackground(slno) {
            $("#tblList tr").removeClass("active_tog").filter(function () {
                return $(this).find("input[id*='hidbmcslno']").val() == slno;
            }).addClass("active_tog");
        }
        function LoadFirst() {
            setTimeout(function () { $("#tblList tr:first").click(); }, 0);
        }
        function ShowMessage() {
            $("#divMessage").show();
        }
        function PrintPreview(url) {
            window.open(url, "_blank");
        }
    </script>
    <style type="text/css">
        .set_add
        {
            padding: 1px;
        }
        .toggle_box
        {
            width: 100%;
            float: left;
        }
        .toggle_box ul
        {
            background-color: #fff;
        }
        .toggle_box ul li
        {
            width: 48%;
            float: left;
            height: 36px;
            line-height: 36px;
            cursor: pointer;
            margin: 0;
            font-weight: bold;
        }
        .toggle_box ul li.active
        {
            background-color: #4DC0C0;
            color: #fff;
        }
        .toggle_box ul li:hover
        {
            background-color: #4DC0C0;
            color: #fff;
        }
        .active_tog
        {
            background-color: #4DC0C0 !important;
            color: #fff !important;
            width: 100% !important;
        }
        .deact_tab
        {
            pointer-events: none;
        }
        .deact_tab a
        {
            color: #ccc !important;
        }
        .option_box #cmbPttype, #cmbHospital
        {
            font-weight: bold;
            padding: 5px;
            border: 1px solid rgb(235, 230, 230);
            background: rgb(250, 250, 250);
            outline: none;
        }
        .option_box #cmbPttype:hover, #cmbHospital:hover
        {
            font-weight: bold;
            padding: 5px;
            border: 1px solid rgb(221, 221, 221);
        }
        .set_add
        {
            background-color: #d5d5d5 !important;
            text-align: left;
            padding: 10px;
            font-weight: bold;
        }
        .test_name2
        {
            float: left;
            width: 98%;
            border: 1px solid #b3b3b3;
        }
        .test_name2 ul
        {
            float: left;
            width: 100%;
            margin: 0;
            padding: 0;
            list-style: none;
        }
        .test_name2 ul li
        {
            float: left;
            width: auto;
            margin-right: 20px;
            margin: 0;
            color: #000;
            font-size: 13px;
            padding: 10px 10px;
        }
        
        .test_name2 ul li.selected
        {
            background-color: #4DC0C0 !important;
            color: #fff !important;
        }
        
        .test_name2 ul li:hover
        {
            background-color: #4DC0C0 !important;
            color: #fff !important;
        }
        .chkclass
        {
            float: left;
            position: relative;
            overflow: hidden;
            padding: 0;
            zoom: 0;
            width: 30px;
        }
        .btnclass
        {
            float: right;
            width: 24%;
        }
        .Printlable
        {
            font-weight: bold;
            color: #000;
            line-height: 30px;
            height: 30px;
        }
        .divLoadStatus
        {
            background-color: #CCC;
            color: Black;
            font-weight: bold;
            left: 50%;
            margin-left: -177.5px;
            margin-top: 87.5px;
            height: 30px;
            line-height: 30px;
            padding-left: 15px;
            padding-right: 15px;
            position: fixed;
            text-align: left;
            vertical-align: middle;
            width: auto;
            z-index: 9999;
            display: block;
            top: 20px;
        }
    </style>
</head>
<body style="overflow:hidden">
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server">
    </asp:ScriptManager>
    <asp:UpdateProgress ID="UpdateProgress1" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
        <ProgressTemplate>
            <div class="divLoadStatus" style="top: 40px">
                Loading...
            </div>
        </ProgressTemplate>
    </asp:UpdateProgress>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <div class="content_box">
                <h2>
                    Radiology Result View</h2>
                     <div class="option_box" runat="server" id="divHospital">
                    <p>
                        Hospital</p>
                    <asp:DropDownList ID="cmbHospital" runat="server" class="input_option" AutoPostBack="true">
                    </asp:DropDownList>
                </div>

                <div class="option_box">
                    <p>
                        Patient</p>
                    <asp:DropDownList ID="cmbPatient" runat="server" class="input_option" AutoPostBack="true">
                    </asp:DropDownList>
                </div>
                <div class="option_box">
                    <p>
                        &nbsp;</p>
                    <asp:DropDownList ID="cmbPttype" runat="server" class="input_option" Style="width: 28%;"
                        AutoPostBack="true">
                        <asp:ListItem Value="A" Text="ALL"></asp:ListItem>
                        <asp:ListItem Value="O" Text="OP"></asp:ListItem>
                        <asp:ListItem Value="I" Text="IP"></asp:ListItem>
                    </asp:DropDownList>
                </div>
                <div class="clear">
                </div>
                <br />
                <div class="clear" style="border-bottom: 1px solid rgb(199, 190, 190);"></div>
                <br/>
                <input type="hidden" runat="server" id="hidbmslno" />
                <input type="hidden" runat="server" id="hidbmno" />
                <input type="hidden" runat="server" id="hidbmddt" />
                <input type="hidden" runat="server" id="hidptname" />
                <asp:Repeater ID="rptList" runat="server">
                    <HeaderTemplate>
                        <table id="tblList" width="100%">
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr bgcolor="#fcfcfc">
                            <td>
                                <%#Container.ItemIndex + 1%>
                            </td>
                            <td class="btnclass">
                                <div class="ActionButton">
                                    
                                    <%#Container.DataItem("BM_NO") %></div>
                                <input type="hidden" runat="server" id="hidbmcslno" value='<%#Container.DataItem("BMC_SLNO") %>' />
                            </td>
                            <td>
                                <%#DataBinder.Eval(Container.DataItem, "BMD_DATE", "{0:dd/MM/yyyy}") %>
                            </td>
                            <td>
                                <%#Container.DataItem("PT_NO") %>
                            </td>
                            <td>
                                <%#Container.DataItem("PTC_NAME") %>
                                  <%#IIf(Container.DataItem("BMC_IPOPIND") = "IP", "<span class='Legend LGShadow IP' style='float:right;'>IP</span>", "<span class='Legend LGShadow OP' style='float:right;'>OP</span>")%>
                                  <input type="hidden" runat="server" id="hidptname" value='<%#Container.DataItem("PTC_NAME") %>' />
                            </td>
                           
                        </tr>
                    </ItemTemplate>
                    <AlternatingItemTemplate>
                        <tr bgcolor="#f5f5f5">
                            <td>
                                <%#Container.ItemIndex + 1%>
                            </td>
                            <td class="btnclass">
                                <div class="ActionButton">
                                    
                                    <%#Container.DataItem("BM_NO") %></div>
                                <input type="hidden" runat="server" id="hidbmcslno" value='<%#Container.DataItem("BMC_SLNO") %>' />
                            </td>
                            <td>
                                <%#DataBinder.Eval(Container.DataItem, "BMD_DATE", "{0:dd/MM/yyyy}") %>
                            </td>
                            <td>
                                <%#Container.DataItem("PT_NO") %>
                            </td>
                            <td>
                                <%#Container.DataItem("PTC_NAME") %>
                                <%#IIf(Container.DataItem("BMC_IPOPIND") = "IP", "<span class='Legend LGShadow IP' style='float:right;'>IP</span>", "<span class='Legend LGShadow OP' style='float:right;'>OP</span>")%>
                                 <input type="hidden" runat="server" id="hidptname" value='<%#Container.DataItem("PTC_NAME") %>' />
                            </td>
                            
                        </tr>
                    </AlternatingItemTemplate>
                    <FooterTemplate>
                        </table>
                    </FooterTemplate>
                </asp:Repeater>
                <div style=" padding-right: 0.7%; font-weight: bold; text-align: right;">
                    <label style=" padding-right: 2%;" runat="server" id="lblbillno">
                        </label>
                    </b>Date: <b>
                        <label style="padding-right: 2%;" runat="server" id="lblbilldate">
                        </label>
                    </b>Patient Name : <b>
                        <label style=" padding-right: 2%;" runat="server" id="lblptname">
                        </label>
                    </b>
                    <div class="option_box" style="float: right;display:none;margin-right:0%;margin-bottom:4px;" id="btnview" runat="server">
                        <p>
                            &nbsp;
                        </p>
                        <ul class="toggle_box">
                            <li class="active_tog active1">Option 1</li>
                            <li class="deact_tab active2">Option 2</li>
                        </ul>
                    </div>
                </div>

                <asp:Repeater ID="rptTest" runat="server">
                    <HeaderTemplate>
                        <table id="tblTest" width="100%">
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr bgcolor="#fcfcfc">
                            <td>
                                <%#Container.ItemIndex + 1%>
                            </td>
                            <td>
                                <%#Container.DataItem("PDC_DESC") %>
                            </td>
                            <td>
                                <%#If(Container.DataItem("SCAN_CHECKED") = "Y", "<span class='Legend LGBorder Visit' style='min-width:0px;'><b>Yes</b></span>", "<span class='Legend LGBorder Cancel' style='min-width:0px;'><b>No</b></span>")%>
                            </td>
                            <td>
                                <input type='checkbox' runat="server" id="chkPrint" class="chkclass" visible='<%#IIf(Container.DataItem("SCAN_CHECKED") = "Y", True, False)%>'
                                    checked='<%#IIf(Container.DataItem("SCAN_CHECKED") = "Y", True, False)%>' />
                                <input type="hidden" runat="server" id="hidPbmcslno" value='<%#Container.DataItem("BMC_SLNO") %>' />
                                <input type="hidden" runat="server" id="hidPbmno" value='<%#Container.DataItem("BM_NO") %>' />
                                <input type="hidden" runat="server" id="hidPbmccnt" value='<%#Container.DataItem("BMC_CNT") %>' />
                                <input type="hidden" runat="server" id="hidPpdcode" value='<%#Container.DataItem("PD_CODE") %>' />
                                <input type="hidden" runat="server" id="hidPpdsubcode" value='<%#Container.DataItem("TSC_PDCODESUB") %>' />
                                <input type="hidden" runat="server" id="hidPpgcode" value='<%#Container.DataItem("PG_CODE") %>' />
                            </td>
                        </tr>
                    </ItemTemplate>
                    <AlternatingItemTemplate>
                        <tr bgcolor="#f5f5f5">
                            <td>
                                <%#Container.ItemIndex + 1%>
                            </td>
                            <td>
                                <%#Container.DataItem("PDC_DESC") %>
                            </td>
                            <td>
                                <%#If(Container.DataItem("SCAN_CHECKED") = "Y", "<span class='Legend LGBorder Visit' style='min-width:0px;'><b>Yes</b></span>", "<span class='Legend LGBorder Cancel' style='min-width:0px;'><b>No</b></span>")%>
                            </td>
                            <td>
                                <input type='checkbox' runat="server" id="chkPrint" class="chkclass" visible='<%#IIf(Container.DataItem("SCAN_CHECKED") = "Y", True, False)%>'
                                    checked='<%#IIf(Container.DataItem("SCAN_CHECKED") = "Y", True, False)%>' />
                                <input type="hidden" runat="server" id="hidPbmcslno" value='<%#Container.DataItem("BMC_SLNO") %>' />
                                <input type="hidden" runat="server" id="hidPbmno" value='<%#Container.DataItem("BM_NO") %>' />
                                <input type="hidden" runat="server" id="hidPbmccnt" value='<%#Container.DataItem("BMC_CNT") %>' />
                                <input type="hidden" runat="server" id="hidPpdcode" value='<%#Container.DataItem("PD_CODE") %>' />
                                <input type="hidden" runat="server" id="hidPpdsubcode" value='<%#Container.DataItem("TSC_PDCODESUB") %>' />
                                <input type="hidden" runat="server" id="hidPpgcode" value='<%#Container.DataItem("PG_CODE") %>' />
                                
                            </td>
                        </tr>
                    </AlternatingItemTemplate>
                    <FooterTemplate>
                        </table>
                    </FooterTemplate>
                </asp:Repeater>
                <input type="button" runat="server" id="btnbind" value="binddata" style="display: none;" />
                <input type="button" runat="server" id="btnpreview" value="Preview" style="display: none;" />
                <div class="clear"></div>
                <div runat="server" id="divMessage" style="color: red; margin-top: 7px; display: none; margin: 10px;font-weight: bold;" class="divMessage">
                </div>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
    </form>
</body>
</html>
