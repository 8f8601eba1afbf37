<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="GrowthChart.aspx.vb" Inherits="EMR_GrowthChart" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
<link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
<link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
<link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet" />
<style type="text/css">ul.tabs li { display: inline-block; padding: 4px 12px; border: 1px solid #999; cursor: pointer; }</style>
<script src="node_modules/jquery/dist/jquery.min.js" type="text/javascript"></script>
<script src="node_modules/fusioncharts/fusioncharts.js" type="text/javascript"></script>
<script src="node_modules/fusioncharts/fusioncharts.charts.js" type="text/javascript"></script>
    
    <script type="text/javascript">
        function OpenHandCursor() {
            document.getElementById('divGraphFor2To20').style.cursor = "move";
            document.getElementById('PrintAreaBottom').style.cursor = "move";
        }
        function OpenHandCursor36() {
            document.getElementById('divGraphFor36').style.cursor = "move";
            document.getElementById('PrintAreaBottom').style.cursor = "move";
        }

        function ShowError(title, message) {
            alert(title + ': ' + message);
        }

        // A tab asks the page method for its chart's XML and draws it in its group's chart area.
        $(document).on('click', 'li[data-chart]', function () {
            var pt = $('#hdnPtData').val().split('|'), area = $(this).parent().next('.chartArea')[0];
            $.ajax({
                type: 'POST', url: 'GrowthChart.aspx/DrawGrowthChart', contentType: 'application/json; charset=utf-8', dataType: 'json',
                data: JSON.stringify({ ChartType: $(this).data('chart'), PtNo: pt[0], PtSex: pt[1], Type: '<%= HttpUtility.JavaScriptStringEncode(Request("Type")) %>' }),
                success: function (r) {
                    if (r.d) new FusionCharts({ type: 'mscombi2d', renderAt: area, width: '100%', height: '600', dataFormat: 'xml', dataSource: r.d }).render();
                }
            });
        });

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
    <asp:UpdatePanel ID="UpdatePanel1" runat="server" UpdateMode="Conditional">
        <ContentTemplate>
            <div id="PrintAreaDiv" runat="server" style="display: none; width: 100%">
            </div>
            <div style="width: 100%;box-sizing:border-box;">
            
                <input type="hidden" id="hdnPtData" runat="server" />
                <div id="divGraphFor2To20" runat="server" style="width: 100%;box-sizing:border-box;">
                    <ul class="tabs">
                        <li id="li2To20Height" data-chart="DrawHeightChart2To20">Height</li>
                        <li id="li2To20Weight" data-chart="DrawWeightChart2To20">Weight</li>
                        <li id="li2To20BMI" data-chart="DrawBMI2To20">BMI</li>
                    </ul>
                    <div class="chartArea"></div>
                    <p style="position: absolute; width: 100%;box-sizing:border-box; transform: rotate(-60deg); top: 350px; left: 20%; opacity: 0.1; filter: alpha(opacity = 10); font: bold 12em Georgia; color: Black; z-index: -1000;">FOR POPULATION STUDIES ONLY</p>
                </div>
                <div class="Clear">
                </div>
                <div id="divGraphFor36" runat="server" style="width: 100%;box-sizing:border-box;">
                    <ul class="tabs">
                        <li id="li36Height" data-chart="DrawGC36Height">Height</li>
                        <li id="li36Weight" data-chart="DrawGC36Weight">Weight</li>
                        <li id="li36HeadCircum" data-chart="DrawGC36HeadCircum">Head Circumference</li>
                        <li id="li36BMI" data-chart="DrawGC36BMI">Weight for Length</li>
                    </ul>
                    <div class="chartArea"></div>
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
