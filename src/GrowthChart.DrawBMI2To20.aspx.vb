' Builds the XML definition of a body-mass-index-for-age growth chart for one patient, returned as
' a string for a client-side chart component. The single shared method reads the patient's birth
' date, the patient's recorded BMI values and a sex-specific reference table of percentile values.
' It buckets the readings by whole year of age and derives a y-axis range from them. It then
' writes the graph header, one category per 12-month reference row, eight percentile series plus
' the patient series, horizontal trendlines and animation styles. Any exception is logged and
' turns the result into an empty string.
Imports System.IO
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Shared, so it uses no page instance state. A PtSex of "M" selects the male colours and
    ''' title; any other value, including Nothing, selects the female ones.
    ''' </summary>
    Public Shared Function DrawBMI2To20(ByVal Ptno As String, ByVal PtSex As String) As String
        Dim objGenFun As New GenFunction
        Try
            Dim GrowthChartBLL As New Cylaza.Sysatro.CAS.Domain.GrowthChartBLL
            Dim dtPatientDOB As New DataTable
            Dim PtDOB As Date
            PtDOB = Nothing
            ' Only the first row of this table is read. If no row comes back, the Rows(0) access
            ' throws and the caller gets an empty string from the handler.
            dtPatientDOB = GrowthChartBLL.GetPatientDOBAndSex(Ptno)

            ' Only the Year part of PtDOB is used below, so the day and month parsed from the
            ' dd/MM/yyyy text do not affect the ages.
            objGenFun.ConvertToDate(dtPatientDOB.Rows(0).Item("PtDob"), PtDOB, "dd/MM/yyyy")

            Dim dtPatient2To20BMI As New DataTable
            dtPatient2To20BMI = GrowthChartBLL.GetPatient2To20BMI(Ptno, dtPatientDOB, "US")
            Dim dcAgeYr As New DataColumn("AgeYr")
            dcAgeYr.DataType = Type.GetType("System.Double")
            dtPatient2To20BMI.Columns.Add(dcAgeYr)
            For Each dr As DataRow In dtPatient2To20BMI.Rows
                ' Age is a plain calendar-year difference, not birthday-aware. A reading whose yr
                ' is three above the birth year gets AgeYr 3, whatever the months involved.
                dr("AgeYr") = Val(dr("yr")) - PtDOB.Year
            Next
            Dim dtDefaultValue As New DataTable
            dtDefaultValue = GrowthChartBLL.GetDefaultValueGC2To20BMIForAge(PtSex, "US")
            'Insert default value of Age in this table
            Dim dtResultBMILChart As New DataTable
            Dim AgeMosValue As New DataColumn("AgeMosDbl")
            Dim Value As New DataColumn("Val")
            AgeMosValue.DataType = Type.GetType("System.Double")
            Value.DataType = Type.GetType("System.Double")
            dtResultBMILChart.Columns.Add(AgeMosValue)
            dtResultBMILChart.Columns.Add(Value)
            ' Builds one row per whole year from 0 up to and including the number of reference
            ' rows. For example, 40 reference rows give years 0 to 40, that is 41 rows. Val holds
            ' the patient's BMI for that year.
            For intAgeYr As Integer = 0 To dtDefaultValue.Rows.Count
                Dim NewRow As DataRow = dtResultBMILChart.NewRow
                NewRow("AgeMosDbl") = intAgeYr
                ' If several readings share the same AgeYr, only the first one returned by Select
                ' is charted for that year.
                Dim dr As DataRow = dtPatient2To20BMI.Select("AgeYr =" & intAgeYr, "").FirstOrDefault
                If Not IsNothing(dr) Then
                    NewRow("Val") = Val(dr("BMI"))
                Else
                    ' Zero marks "no reading" from here on. The min calculation skips it and the
                    ' XML turns it into an empty point.
                    NewRow("Val") = 0
                End If
                dtResultBMILChart.Rows.Add(NewRow)
            Next
            Dim MinValue As Integer = 0
            Dim MaxValue As Integer = 0
            If dtResultBMILChart.Rows.Count > 0 Then
                Dim dtFilterValue As New DataTable
                Dim objMin
                objMin = New Object
                ' Zero rows are excluded so that missing years do not drag the minimum down to 0.
                ' With no real readings objMin stays Nothing and MinValue stays 0.
                If dtResultBMILChart.Select("val <> 0", "").Count > 0 Then
                    dtFilterValue = dtResultBMILChart.Select("val <> 0", "").CopyToDataTable
                    If dtFilterValue.Rows.Count > 0 Then
                        objMin = dtFilterValue.Compute("min(val)", String.Empty)
                    End If
                Else
                    objMin = Nothing
                End If
                If Not IsNothing(objMin) Then
                    ' Rounded down, so a lowest reading of 9.6 gives 9 and still lowers the
                    ' axis below it.
                    MinValue = Convert.ToInt32(Math.Floor(CDbl(objMin)))
                End If
                ' The maximum includes the zero rows, so it is 0 when there are no readings and
                ' then never raises the axis.
                MaxValue = Convert.ToInt32(Math.Ceiling(CDbl(dtResultBMILChart.Compute("max(val)", String.Empty))))
            End If
            Dim GridLineValue As Integer
            GridLineValue = -1
            'Round the min and max
            Dim nstartval As Integer
            Dim yAxisMinValue As Integer = 10
            Dim yAxisMaxValue As Integer = 36
            Dim ValueAxis As Integer = 2
            'Default value of growth chart Start Value as 10 and max value as 36
            'If min value from database is lesser than default min value then the min value will be lowered to nearest even number less than min value
            If MinValue < yAxisMinValue And MinValue <> 0 Then
                ' Convert.ToInt32 rounds halves to even. A MinValue of 9 gives 4.5 → 4 → 8 − 2 =
                ' 6, and a MinValue of 7 gives 3.5 → 4 → 8 − 2 = 6. The result is always even and
                ' at least one step below the reading, with a floor of 0.
                yAxisMinValue = Convert.ToInt32(MinValue / ValueAxis) * ValueAxis - ValueAxis
                If yAxisMinValue < 0 Then
                    yAxisMinValue = 0
                End If
            End If
            'If max value from database is larger than default max value then the max value will be raised to an even number above max value
            If MaxValue > yAxisMaxValue Then
                ' A MaxValue of 37 gives 18.5 → 18 → 36 + 2 = 38. A MaxValue of 39 gives 19.5 → 20
                ' → 40 + 2 = 42. This keeps the top even and above the highest reading.
                yAxisMaxValue = Convert.ToInt32(MaxValue / ValueAxis) * ValueAxis + ValueAxis
            End If
            Dim strXMLedit As String = ""
            Dim strTrend As String = ""
            Dim strDataSetP3 As New Text.StringBuilder
            Dim strDataSetP10 As New Text.StringBuilder
            Dim strDataSetP25 As New Text.StringBuilder
            Dim strDataSetP50 As New Text.StringBuilder
            Dim strDataSetP75 As New Text.StringBuilder
            Dim strDataSetP90 As New Text.StringBuilder
            Dim strDataSetP95 As New Text.StringBuilder
            Dim strDataSetP97 As New Text.StringBuilder
            Dim strDataSetBMI As New Text.StringBuilder

            Dim strChartTitle As String
            Dim strBMIGCLineColor As String
            Dim strBMIGCWeightLineColor As String
            ' The first colour is used for the percentile lines, grid lines and trendlines. The
            ' second colour is used only for the patient's own series.
            If PtSex = "M" Then
                strChartTitle = "Male:"
                strBMIGCLineColor = "#3399FF"
                strBMIGCWeightLineColor = "#A60053"
            Else
                strChartTitle = "Female:"
                strBMIGCLineColor = "#EF74EF"
                strBMIGCWeightLineColor = "#61D549"
            End If
            strChartTitle = strChartTitle & " 2 To 24 MONTHS GROWTH CHART"
            strXMLedit = "<graph palette='1' caption='" & strChartTitle & "' subCaption='Body Mass Index Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Body Mass Index' xaxisname='Age(Years)' "
            strXMLedit = strXMLedit & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            'dont remove the space before canvasBorderThickness, when drawing the chart was showing error while running TEST.UAT url
            strXMLedit = strXMLedit & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            strXMLedit = strXMLedit & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            strXMLedit = strXMLedit & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            strXMLedit = strXMLedit & " numberSuffix=' kg/m' chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            ' The computed axis limits go into the header here, so they must be final before this
            ' line runs.
            strXMLedit = strXMLedit & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & yAxisMinValue & "' yAxisMaxValue='" & yAxisMaxValue & "' showOnTop='0' >"

            strXMLedit = strXMLedit + "<categories>"
            ' The eight percentile series share one colour, carry blank series names and sit on
            ' the secondary axis. The patient series below uses the primary axis and is named
            ' "Weight".
            strDataSetP3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetP10.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetP25.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetP50.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetP75.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")

            strDataSetP90.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetP95.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetP97.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strBMIGCLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strBMIGCLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strDataSetBMI.AppendLine("<dataset seriesName='Weight' renderAs='Line' color='" & strBMIGCWeightLineColor & "' showValues='0' parentYAxis='P' anchorBorderColor='" & strBMIGCWeightLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            For Each row In dtDefaultValue.Rows
                ' Math.Round rounds halves to even, so an AGEMOS of 24.5 becomes 24 and counts as
                ' a year mark, while 25.5 becomes 26 and is skipped.
                If (Math.Round(Val(row("AGEMOS"))) Mod 12) = 0 Then
                    'For each 12 months need to draw the vertical div line
                    If GridLineValue <> Math.Round(Val(row("AGEMOS"))) Then
                        ' GridLineValue stops a repeated year mark from emitting a second
                        ' category. If consecutive rows of 23.5 and 24.5 both round to 24, only
                        ' the first one produces output.
                        strXMLedit = strXMLedit + "<category Label='" & Math.Round(Val(row("AGEMOS"))) / 12 & "' thickness='1' color='FF4747' dashed='0'/>"
                        'this tag will draw the vertical line
                        strXMLedit = strXMLedit + "<vLine linePosition='0'  color='" & strBMIGCLineColor & "' Thickness='1'/>"
                        ' Each series gets exactly one set per category, in the same order. The
                        ' chart matches points to categories by position, so any new series must
                        ' append here too.
                        strDataSetP3.AppendLine("<set  value='" & Val(row("P3")) & "' />")
                        strDataSetP10.AppendLine("<set  value='" & Val(row("P10")) & "' />")
                        strDataSetP25.AppendLine("<set  value='" & Val(row("P25")) & "' />")
                        strDataSetP50.AppendLine("<set  value='" & Val(row("P50")) & "' />")
                        strDataSetP75.AppendLine("<set  value='" & Val(row("P75")) & "' />")
                        strDataSetP90.AppendLine("<set  value='" & Val(row("P90")) & "' />")
                        strDataSetP95.AppendLine("<set  value='" & Val(row("P95")) & "' />")
                        strDataSetP97.AppendLine("<set  value='" & Val(row("P97")) & "' />")
                        ' Reference months are converted back to whole years to find the patient
                        ' row built earlier. For example, 36 months looks up AgeMosDbl = 3.
                        Dim PtRow As DataRow = dtResultBMILChart.Select("AgeMosDbl=" & (Math.Round(Val(row("AGEMOS"))) / 12), "").FirstOrDefault
                        If Val(PtRow("val")) = 0 Then
                            ' A zero reading is written as an empty value so the chart leaves no
                            ' point there. connectNullData in the header draws the line across the
                            ' gap.
                            strDataSetBMI.AppendLine("<set value='' />")
                        Else
                            strDataSetBMI.AppendLine("<set value='" & PtRow("val") & "' />")
                        End If
                        ' This records the month just emitted, which the duplicate check above
                        ' compares against.
                        GridLineValue = Math.Round(Val(row("AGEMOS")))
                    End If
                End If
            Next

            strXMLedit = strXMLedit + "</categories>" ' closing tag of categories

            strDataSetP3.AppendLine("</dataset>")
            strDataSetP10.AppendLine("</dataset>")
            strDataSetP25.AppendLine("</dataset>")
            strDataSetP50.AppendLine("</dataset>")
            strDataSetP75.AppendLine("</dataset>")
            strDataSetP90.AppendLine("</dataset>")
            strDataSetP95.AppendLine("</dataset>")
            strDataSetP97.AppendLine("</dataset>")
            strDataSetBMI.AppendLine("</dataset>")

            ' Series order here sets the drawing order. The patient series is appended last, after
            ' all percentile series, and must come after the closing categories tag.
            strXMLedit = strXMLedit + strDataSetP3.ToString
            strXMLedit = strXMLedit + strDataSetP10.ToString
            strXMLedit = strXMLedit + strDataSetP25.ToString
            strXMLedit = strXMLedit + strDataSetP50.ToString
            strXMLedit = strXMLedit + strDataSetP75.ToString
            strXMLedit = strXMLedit + strDataSetP90.ToString
            strXMLedit = strXMLedit + strDataSetP95.ToString
            strXMLedit = strXMLedit + strDataSetP97.ToString
            strXMLedit = strXMLedit + strDataSetBMI.ToString

            'Default values trend Line
            strTrend = "  <trendlines>"
            ' One horizontal band per even value across the axis range. The default range of 10 to
            ' 36 gives 14 values and 28 line elements.
            For nstartval = yAxisMinValue To yAxisMaxValue Step ValueAxis
                strTrend = strTrend & "<line  startvalue='" & nstartval & "' color='" & strBMIGCLineColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                ' This second line repeats the same value with valueonright set. Because
                ' showYAxisValues is 0 in the header, these lines are where the axis numbers are
                ' placed.
                strTrend = strTrend & "<line  startvalue='" & nstartval & "' color='" & strBMIGCLineColor & "' showOnTop='0' Thickness='1'  isTrendZone='1' valueonright='1' showbelow='1' />"
            Next
            strTrend = strTrend & "  </trendlines>"
            strXMLedit = strXMLedit & strTrend

            'animation styles for changing XML

            Dim AnimationString = ""
            AnimationString = "<styles>"
            AnimationString = AnimationString + "<definition>"
            AnimationString = AnimationString + "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            AnimationString = AnimationString + "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"

            AnimationString = AnimationString + "</definition>"
            AnimationString = AnimationString + "<application>"
            ' The canvas is scaled in on both axes, and the trendlines are scaled in only
            ' vertically.
            AnimationString = AnimationString + "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            AnimationString = AnimationString + "<apply toObject='Canvas' styles='MyYScaleAnim' />"

            AnimationString = AnimationString + "<apply toObject='trendlines' styles='MyYScaleAnim' />"


            AnimationString = AnimationString + "</application>"
            AnimationString = AnimationString + "</styles>"

            'tag end the graph tag 
            strXMLedit = strXMLedit & AnimationString


            strXMLedit = strXMLedit + "</graph>"

            Return strXMLedit

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. This line relies on HttpContext.Current, so it needs a live request.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Callers must treat an empty string as failure, since no partial XML is ever
            ' returned.
            Return ""
        End Try
    End Function


End Class
