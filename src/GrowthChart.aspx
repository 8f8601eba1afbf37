<%@ Page Language="VB" AutoEventWireup="false" CodeFile="GrowthChart.aspx.vb" Inherits="EMR_GrowthChart" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
<link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
<link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
<link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet" />
    
    <script type="text/javascript">
        function OpenHandCursor() {
            document.getElementById('divGraphFor2To20').style.cursor = "move";
            document.getElementById('PrintAreaBottom').style.cursor = "move";
        }
        function OpenHandCursor36() {
            document.getElementById('divGraphFor36').style.cursor = "move";
            document.getElementById('PrintAreaBottom').style.cursor = "move";
        }

        window.onscroll = function () {
            localStorage["scrollTop_" + '<%= HttpUtility.JavaScriptStringEncode(Request("Type")) %>'] = document.body.scrollTop;
            //localStorage["scrollLeft_" + '<%= HttpUtility.JavaScriptStringEncode(Request("Type")) %>'] = document.body.scrollLeft;
        };

        $(document).ready(function () {
            $(document).bind("selectstart", function () {
                return false;
            });


            $("body").scrollLeft(localStorage["scrollLeft_" + '<%= HttpUtility.JavaScriptStringEncode(Request("Type")) %>'])
            $("body").scrollTop(localStorage["scrollTop_" + '<%= HttpUtility.JavaScriptStringEncode(Request("Type")) %>'])
        });
    </script>
</head>
<body>
    <form id="form1" runat="server">
    <div class="TitleDisplay">
        Growth Chart
    </div>
     
  <asp:UpdateProgress ID="divLoadMessage" runat="server">
            <ProgressTemplate>
                <div class="divLoadStatus" style="top:28px">
                    Processing.. Please Wait...</div>
            </ProgressTemplate>
        </asp:UpdateProgress>
    <div id="SummaryDiv" style="width: 100%; padding: 3px !important;box-sizing:border-box;height:92vh;">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server" UpdateMode="Conditional" style="width: 100%;box-sizing:border-box;">
        <ContentTemplate>
            <div id="PrintAreaDiv" runat="server" style="display: none; width: 100%">
            </div>
            <div style="width: 100%;box-sizing:border-box;">
            
                <input type="hidden" id="hdnPtData" runat="server" />
                <div id="divGraphFor2To20" runat="server" style="width: 100%;box-sizing:border-box;">
                    <p style="position: absolute; width: 100%;box-sizing:border-box; transform: rotate(-60deg); top: 350px; left: 20%; opacity: 0.1; filter: alpha(opacity = 10); font: bold 12em Georgia; color: Black; z-index: -1000;">FOR POPULATION STUDIES ONLY</p>
                </div>
                <div class="Clear">
                </div>
                <div id="divGraphFor36" runat="server" style="width: 100%;box-sizing:border-box;">
                    <p style="position: absolute; width: 100%;box-sizing:border-box; transform: rotate(-60deg); top: 350px; left: 20%; opacity: 0.1; filter: alpha(opacity = 10); font: bold 12em Georgia; color: Black; z-index: -1000;">FOR POPULATION STUDIES ONLY</p>
                </div>
            </div>
            <div id="PrintAreaBottom" runat="server" style="display: none; width: 100%">
                    <table style="width: 100%;">
                        <tr>
                            <td>_______________<p>Signature</p>
                            </td>
                            <td align="right">[UserName]<p>Registered User</p>
                            </td>
                        </tr>
                        <tr>
                            <td>[DoctorName]
                        <p>Consultant</p>
                            </td>
                            <td align="right">[PrintDate]<p>Printed on</p>
                            </td>
                        </tr>
                        <tr>
                            <td>[Doctor Label]<p id="getSetSysDocLbl2">-</p>
                            </td>
                            <td align="right">[RegDate]<p>Reg Date</p>
                            </td>
                        </tr>
                    </table>
                </div>
        </ContentTemplate>
    </asp:UpdatePanel>
    </div>
    </form>
</body>
</html>
