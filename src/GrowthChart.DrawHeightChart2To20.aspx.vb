' Builds an XML chart definition string that plots one patient's height for each whole year of age
' from 2 to 20 against eight reference percentile curves. The patient's birth date or age comes
' from the business layer and is used to turn each measurement year into an age, giving a 19-row
' table with 0 for years without a measurement. That table sets the vertical axis range, and the
' reference rows then drive the categories and every dataset point. Trendlines give centimetre and
' inch labels, and animation styles are added at the end. Any exception is logged and the caller
' gets an empty string.
Imports System.Security.Permissions
Imports System.Web.Script.Services
Imports System.Web.Services
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region "Growth Chart for 2 To 20 yr Male/Female"

    ''' <summary>
    ''' Shared page method that assembles the markup in a fixed order: graph attributes, categories,
    ''' nine datasets, trendlines, then styles. PtSex only picks colours and caption here; it is
    ''' also passed through to select the sex-specific reference data.
    ''' </summary>
    Public Shared Function DrawHeightChart2To20(ByVal Ptno As String, ByVal PtSex As String) As String

        Dim FunCaller As GenFunction = New GenFunction
        Dim retStr As String
        Dim PtDob As DateTime = Nothing
        Dim tmpStr As String
        Dim dtPtMain As DataTable
        Dim dtChartTable As DataTable
        Dim dtPtHeight As DataTable
        Dim dtDefaultData As DataTable
        Dim pRow As DataRow

        Try
            Dim chartBll As New GrowthChartBLL
            dtPtMain = New DataTable
            dtPtMain = chartBll.GetPatientDOBAndSex(Ptno)

            ' Reads only the first returned row, so a patient lookup with no rows throws and ends
            ' in the empty-string result. Without a birth date, one is estimated as today's date
            ' minus PtYrs years; for example, PtYrs 7 gives the date seven years before today.
            If Not IsDBNull(dtPtMain.Rows(0)("PtDob")) Then
                FunCaller.ConvertToDate(dtPtMain.Rows(0)("PtDob"), PtDob, "dd/MM/yyyy")
            Else
                PtDob = DateTime.Now.Date.AddYears(-Val(dtPtMain.Rows(0)("PtYrs")))
            End If

            dtPtHeight = New DataTable
            dtPtHeight = chartBll.GetPatient2To20Height(Ptno, dtPtMain, "US")

            Dim col As DataColumn
            col = New DataColumn("AgeYr")
            col.DataType = System.Type.GetType("System.Double")
            dtPtHeight.Columns.Add(col)

            For Each heightRow As DataRow In dtPtHeight.Rows
                ' Age is the calendar year of the measurement minus the birth year, not an exact
                ' age. A child born in December and measured in January four years later gets 4,
                ' though they are just over 3.
                heightRow("AgeYr") = Val(heightRow("yr")) - PtDob.Year
            Next

            dtChartTable = New DataTable
            Dim AgeCol As New DataColumn("AgeMosDbl")
            Dim ValCol As New DataColumn("Val")

            AgeCol.DataType = System.Type.GetType("System.Double")
            ValCol.DataType = System.Type.GetType("System.Double")
            dtChartTable.Columns.Add(AgeCol)
            dtChartTable.Columns.Add(ValCol)
            ' One row per whole year from 2 to 20, which is 19 rows. AgeMosDbl holds years despite
            ' its name, and the category lookup further down matches against it.
            For i As Integer = 2 To 20
                pRow = dtChartTable.NewRow
                pRow("AgeMosDbl") = i
                Dim row As DataRow

                ' If several measurements fall in the same year, only the first in table order is
                ' used. A year with none gets 0, which marks the point as having no data from here
                ' on.
                row = dtPtHeight.Select("AgeYr =" & i, "").FirstOrDefault
                If Not IsNothing(row) Then
                    pRow("Val") = Val(row("height"))
                Else
                    pRow("Val") = 0
                End If
                dtChartTable.Rows.Add(pRow)
            Next


            Dim rangeMin As Integer = 0
            Dim rangeMax As Integer = 0

            If dtChartTable.Rows.Count > 0 Then
                'Get the MiniMum and maximum
                Dim dtVitalData As New DataTable
                'GetReq Min
                Dim obMinVal = New Object
                ' Zeros are excluded so a missing year cannot become the minimum. With no real
                ' heights, rangeMin stays 0 and the default lower bound is kept.
                If dtChartTable.Select("val <> 0", "").Count > 0 Then
                    dtVitalData = dtChartTable.Select("val <> 0", "").CopyToDataTable
                    If dtVitalData.Rows.Count > 0 Then
                        obMinVal = dtVitalData.Compute("min(val)", String.Empty)
                    End If
                Else
                    obMinVal = Nothing
                End If
                If Not IsNothing(obMinVal) Then
                    rangeMin = Convert.ToInt32(obMinVal)
                End If


                ' The maximum includes the zero placeholders, so it is 0 when no heights exist and
                ' the default upper bound then stands.
                rangeMax = Convert.ToInt32(dtChartTable.Compute("max(val)", String.Empty))
            End If

            dtDefaultData = New DataTable
            dtDefaultData = chartBll.GetDefaultValueGC2To20StatureForAge(PtSex, "US")

            tmpStr = ""

            Dim yAxisMinValue As Integer = 75
            Dim yAxisMaxValue As Integer = 200
            Dim yAxisStep As Integer = 5


            ' Widens the axis down to a multiple of 5 with one step of margin. For example,
            ' rangeMin 62 gives 62/5 = 12.4, rounded to 12, then 12*5 - 5 = 55.
            If rangeMin < yAxisMinValue And rangeMin <> 0 Then
                yAxisMinValue = Convert.ToInt32(rangeMin / yAxisStep) * yAxisStep - yAxisStep
                If yAxisMinValue < 0 Then yAxisMinValue = 0
            End If

            ' Widens the axis up the same way. For example, rangeMax 203 gives 40.6, rounded to
            ' 41, then 41*5 + 5 = 210.
            If rangeMax > yAxisMaxValue Then
                yAxisMaxValue = Convert.ToInt32(rangeMax / yAxisStep) * yAxisStep + yAxisStep
            End If

            Dim trendStr As String = ""
            Dim P3Data As New StringBuilder
            Dim P10Data As New StringBuilder
            Dim P25Data As New StringBuilder
            Dim P50Data As New StringBuilder
            Dim P75Data As New StringBuilder
            Dim P90Data As New StringBuilder
            Dim P95Data As New StringBuilder
            Dim P97Data As New StringBuilder
            Dim ptData As New StringBuilder
            Dim findRow As DataRow
            Dim chartColor As String
            Dim ptlineColor As String
            Dim chartCaption As String
            ' Only an exact "M" gets the male styling; any other value, including lowercase or
            ' empty, is drawn with the female colours and caption.
            If PtSex = "M" Then ' male
                chartCaption = "Male:"
                chartColor = "#3399FF"
                ptlineColor = "#A60053"

            Else ' female
                chartCaption = "Female:"
                chartColor = "#EF74EF"
                ptlineColor = "#61D549"

            End If

            chartCaption += " 2 To 20  GROWTH CHART"


            ' Y-axis values are hidden (showYAxisValues='0'), so the trendlines built below
            ' provide the visible scale labels. connectNullData='1' lets the patient line join
            ' across empty points.
            tmpStr = "<graph palette='1' caption='" & chartCaption & "' subCaption='Height for Age Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Height' xaxisname='Age(Years)' "
            tmpStr &= " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            tmpStr &= " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            tmpStr &= " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='1' "
            tmpStr &= " divLineIsDashed='1' divLineDashLen='5' divLineDashGap='0' numberPrefix='' "
            tmpStr &= "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            tmpStr = tmpStr & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & yAxisMinValue & "' yAxisMaxValue='" & yAxisMaxValue & "' showOnTop='0' >"
            tmpStr += "<categories>"
            ' The eight percentile series share one colour and have no seriesName, so only the
            ' patient series is labelled in the legend.
            P3Data.AppendLine("<dataset  renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P10Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P25Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P50Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P75Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P90Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P95Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            P97Data.AppendLine("<dataset renderAs='Line' color='" & chartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & chartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            ptData.AppendLine("<dataset seriesName='Height' renderAs='Line' color='" & ptlineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ptlineColor & "' anchorRadius='2' anchorBorderThickness='2'>")

            ' Each reference row adds exactly one category and one point to every dataset, which
            ' keeps all nine series aligned. The label is AGEMOS divided by 12 and formatted to a
            ' whole number; for example, 24 or 29 months both give 2.
            For Each defRow In dtDefaultData.Rows
                tmpStr += "<category Label='" & Val(Format(Val(defRow("AGEMOS")) / 12, "0#")) & "' thickness='1' color='FF4747' dashed='1' />"
                tmpStr += "<vLine linePosition='0'  color='" & chartColor & "' Thickness='1' />"

                P3Data.AppendLine("<set value='" & Val(defRow("P3")) & "' />")
                P10Data.AppendLine("<set value='" & Val(defRow("P10")) & "' />")
                P25Data.AppendLine("<set value='" & Val(defRow("P25")) & "' />")
                P50Data.AppendLine("<set value='" & Val(defRow("P50")) & "' />")
                P75Data.AppendLine("<set value='" & Val(defRow("P75")) & "' />")
                P90Data.AppendLine("<set value='" & Val(defRow("P90")) & "' />")
                P95Data.AppendLine("<set value='" & Val(defRow("P95")) & "' />")
                P97Data.AppendLine("<set value='" & Val(defRow("P97")) & "' />")

                ' The patient value is looked up by the same rounded year as the category label.
                ' This lookup relies on each reference row's year falling within 2 to 20.
                findRow = dtChartTable.Select("AgeMosDbl=" & Val(Format(Val(defRow("AGEMOS")) / 12, "0#")), "").FirstOrDefault

                ' A stored 0 means no measurement, so the point is written with an empty value and
                ' appears as a gap instead of a drop to zero.
                If Val(findRow("val")) = 0 Then
                    ptData.AppendLine("<set value='' />")
                Else
                    ptData.AppendLine("<set value='" & findRow("val") & "' />")
                End If

            Next

            tmpStr += "</categories>"


            P3Data.AppendLine("</dataset>")
            P10Data.AppendLine("</dataset>")
            P25Data.AppendLine("</dataset>")
            P50Data.AppendLine("</dataset>")
            P75Data.AppendLine("</dataset>")
            P90Data.AppendLine("</dataset>")
            P95Data.AppendLine("</dataset>")
            P97Data.AppendLine("</dataset>")
            ptData.AppendLine("</dataset>")

            ' Append order fixes the series order: P3 up to P97, then the patient line last.
            tmpStr += P3Data.ToString
            tmpStr += P10Data.ToString
            tmpStr += P25Data.ToString
            tmpStr += P50Data.ToString
            tmpStr += P75Data.ToString
            tmpStr += P90Data.ToString
            tmpStr += P95Data.ToString
            tmpStr += P97Data.ToString
            tmpStr += ptData.ToString

            trendStr = "  <trendlines>"
            ' Each 5 cm step adds three lines: the centimetre label on the left, the same label on
            ' the right, and an inch label. For example, 100 cm gives 100 * 0.3937 = 39.37, which
            ' rounds to 39 in.
            For i As Integer = yAxisMinValue To yAxisMaxValue Step yAxisStep
                trendStr += "<line displayvalue='" & i & " cm' startvalue='" & i & "' color='" & chartColor & "' showOnTop='1' Thickness='1'  isTrendZone='1' />"
                trendStr += "<line displayvalue='" & i & " cm' startvalue='" & i & "' color='" & chartColor & "' showOnTop='1' Thickness='1'  isTrendZone='1' valueonright='1' showbelow='1' />"
                trendStr += "<line displayvalue='" & Math.Round(i * 0.3937, 0) & " in________' startvalue='" & i & "' color='" & chartColor & "' showOnTop='1' Thickness='1'  isTrendZone='1'/>"
            Next
            trendStr += "  </trendlines>"

            tmpStr += trendStr

            Dim chartAnimation As String = ""

            ' Both canvas scales and the trendlines animate from zero over the set duration, so
            ' they grow in together.
            chartAnimation = "<styles>"
            chartAnimation += "<definition>"
            chartAnimation += "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            chartAnimation += "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            chartAnimation += "</definition>"
            chartAnimation += "<application>"
            chartAnimation += "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            chartAnimation += "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            chartAnimation += "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            chartAnimation += "</application>"
            chartAnimation += "</styles>"

            tmpStr += chartAnimation

            tmpStr += "</graph>"

            retStr = tmpStr.ToString

        Catch ex As Exception
            ' Logging reads HttpContext.Current, so this relies on being called during a web
            ' request. The empty return is the only failure signal the caller receives.
            FunCaller.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            retStr = ""
        End Try

        Return retStr

    End Function

#End Region

End Class
