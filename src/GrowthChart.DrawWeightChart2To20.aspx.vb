' Builds the XML definition for a weight-for-age chart covering ages 2 to 20, returned as a single
' string. It reads the patient's birth date and weight records, reduces the weights to one value
' per whole year of age, and loads a sex-specific reference table of percentile weights. Eight
' percentile line datasets plus one patient weight dataset are filled in step from that reference
' table. Kilogram and pound trendlines and animation styles are then appended. Any exception is
' logged and turns the result into an empty string.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Text

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Ptno drives both database lookups, while PtSex chooses the caption, the colours and the
    ''' reference percentile table. An empty return value means some step threw and was logged.
    ''' </summary>
    Public Shared Function DrawWeightChart2To20(ByVal Ptno As String, ByVal PtSex As String) As String
        Dim objGenFunction As New GenFunction
        Try
            Dim objGrowthChartBLL As New GrowthChartBLL
            Dim dtPt As DataTable = New DataTable
            Dim dtPrg As DataTable
            Dim dobLookup As DateTime = New DateTime
            dtPt = objGrowthChartBLL.GetPatientDOBAndSex(Ptno)
            ' Only dobLookup.Year is read later. If no patient row comes back, Rows(0) throws and
            ' the Catch block returns "".
            objGenFunction.ConvertToDate(dtPt.Rows(0)("PtDob"), dobLookup, "dd/MM/yyyy")

            Dim dtWeightData As DataTable = New DataTable
            dtWeightData = objGrowthChartBLL.GetPatient2To20Weight(Ptno, dtPt, "US")
            Dim ColYr As DataColumn = New DataColumn("AgeYr")
            ColYr.DataType = System.Type.GetType("System.Double")

            dtWeightData.Columns.Add(ColYr)
            For Each drRow As DataRow In dtWeightData.Rows
                ' Age is a plain difference of calendar years that ignores months. For example, a
                ' yr of 2015 with a birth year of 2010 gives 5. Val turns a non-numeric yr into 0,
                ' which yields a negative age that matches no year below.
                drRow("AgeYr") = Val(drRow("yr")) - dobLookup.Year
            Next
            dtPrg = New DataTable
            Dim ColAgeMo As DataColumn = New DataColumn("AgeMosDbl")
            Dim ColVal As DataColumn = New DataColumn("Val")
            ColAgeMo.DataType = System.Type.GetType("System.Double")
            ColVal.DataType = System.Type.GetType("System.Double")
            dtPrg.Columns.Add(ColAgeMo)
            dtPrg.Columns.Add(ColVal)
            Dim i As Integer = 0
            ' Exactly 19 rows are always produced, one per age from 2 to 20. The reference loop
            ' later looks up ages only in this table.
            For i = 2 To 20
                Dim drRowPrg As DataRow = dtPrg.NewRow
                drRowPrg("AgeMosDbl") = i
                ' When several measurements share the same age, only the first row Select returns
                ' is used.
                Dim drr As DataRow = dtWeightData.Select("AgeYr =" & i, "").FirstOrDefault
                If IsNothing(drr) = False Then
                    drRowPrg("Val") = Val(drr("opn_Weight"))
                Else
                    ' Zero marks "no measurement". The min calculation filters it out, and the
                    ' weight dataset renders it as an empty value.
                    drRowPrg("Val") = 0
                End If
                dtPrg.Rows.Add(drRowPrg)
            Next
            Dim Min, Max As Integer
            Min = 0
            Max = 0
            ' The loop above always adds 19 rows, so this check always passes.
            If dtPrg.Rows.Count > 0 Then
                Dim mindt As DataTable = New DataTable
                Dim result As Object = New Object
                ' Zeros are excluded so that missing years don't become the minimum. If every year
                ' is zero, result is set to Nothing and Min stays 0.
                If dtPrg.Select("val <> 0", "").Count > 0 Then
                    mindt = dtPrg.Select("val <> 0", "").CopyToDataTable
                    If mindt.Rows.Count > 0 Then
                        result = mindt.Compute("min(val)", String.Empty)
                    End If
                Else
                    result = Nothing
                End If
                If IsNothing(result) = False Then
                    Min = Convert.ToInt32(result)
                End If
                ' Max covers every row, but the zeros cannot exceed real weights. Convert.ToInt32
                ' rounds to the nearest integer, with ties going to the even value.
                Max = Convert.ToInt32(dtPrg.Compute("max(val)", String.Empty))
            End If


            Dim dtDefault As DataTable = New DataTable
            dtDefault = objGrowthChartBLL.GetDefaultValueGC2To20WeightForAge(PtSex, "US")
            Dim DefaultMin, DefaultMax, DefaultInterval As Integer
            DefaultMin = 0
            DefaultMax = 110
            DefaultInterval = 5
            ' The y-axis grows only when the patient's heaviest weight exceeds the default 110 kg
            ' ceiling.
            If Max > DefaultMax Then
                ' The new ceiling is rounded to a multiple of the interval and then raised by one
                ' more interval. For example, Max 123 gives 123/5 = 24.6, which rounds to 25, so
                ' the ceiling is 125 + 5 = 130. Max 112 gives 22.4, which rounds to 22, so the
                ' ceiling is 115.
                DefaultMax = Convert.ToInt32(Max / DefaultInterval) * DefaultInterval + DefaultInterval

            End If

            Dim lastinterval As Integer
            lastinterval = -1
            Dim CHARTTITLE, chartTrendline As String
            CHARTTITLE = ""
            chartTrendline = ""
            Dim sb3, sb10, sb25, sb50, sb75, sb90, sb95, sb97, sbWeightdata As StringBuilder
            sb3 = New StringBuilder
            sb10 = New StringBuilder
            sb25 = New StringBuilder
            sb50 = New StringBuilder
            sb75 = New StringBuilder
            sb90 = New StringBuilder
            sb95 = New StringBuilder
            sb97 = New StringBuilder
            sbWeightdata = New StringBuilder
            Dim _Strcolor As String
            Dim _WeightDigitColor As String

            Dim Caption As String
            ' Any PtSex value other than "M", including an empty one, takes the female caption and
            ' colours.
            If PtSex = "M" Then
                Caption = "Male:"
                _Strcolor = "#3399FF"
                _WeightDigitColor = "#A60053"
            Else
                Caption = "Female:"
                _Strcolor = "#EF74EF"
                _WeightDigitColor = "#61D549"
            End If
            Caption = Caption & " 2 To 20 GROWTH CHART"
            Dim strXML As String
            strXML = "<graph palette='1' caption='" + Caption + "' subCaption='Weight for Age Chart'  showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Weight' xaxisname='Age(Years)' "
            strXML = strXML + " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            strXML = strXML + " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            strXML = strXML + " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            strXML = strXML + " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            strXML = strXML + " chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            ' The y-axis bounds come from DefaultMin and DefaultMax, so they follow the widened
            ' ceiling computed above.
            strXML = strXML + " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & DefaultMin & "' yAxisMaxValue='" & DefaultMax & "' showOnTop='0' >"
            strXML = strXML + "<categories>"
            ' Each StringBuilder opens its own dataset here. The set elements added in the loop
            ' below must stay in the same order as the category labels so that the points line up.
            sb3.AppendLine("<dataset renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sb10.AppendLine("<dataset  renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")

            sb25.AppendLine("<dataset  renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")

            sb50.AppendLine("<dataset  renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")

            sb75.AppendLine("<dataset  renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")

            sb90.AppendLine("<dataset  renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")

            sb95.AppendLine("<dataset  renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sb97.AppendLine("<dataset seriesName='' renderAs='Line' color='" & _Strcolor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _Strcolor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbWeightdata.AppendLine("<dataset seriesName='Weight' renderAs='Line' color='" & _WeightDigitColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & _WeightDigitColor & "' anchorRadius='2' anchorBorderThickness='2'>")

            ' Only reference rows whose rounded AGEMOS is a whole number of years produce a
            ' category and one point in every dataset. lastinterval stops a repeat when successive
            ' rows round to the same month, but it compares only against the most recently emitted
            ' month. Math.Round uses banker's rounding, so 24.5 becomes 24 and is treated as year
            ' 2.
            For Each drRow As Object In dtDefault.Rows
                If (Math.Round(Val(drRow("AGEMOS"))) Mod 12 = 0) Then
                    If lastinterval <> Math.Round(Val(drRow("AGEMOS"))) Then
                        ' The label is the age in years, for example AGEMOS 36 gives 3.
                        strXML = strXML & "<category Label='" & Math.Round(Val(drRow("AGEMOS"))) / 12 & "' thickness='1' color='FF4747' dashed='0'/>"
                        strXML = strXML + "<vLine linePosition='0'  color='" + _Strcolor + "' Thickness='1'/>"
                        sb3.AppendLine("<set value='" & Val(drRow("P3")) & "' />")
                        sb10.AppendLine("<set value='" & Val(drRow("P10")) & "' />")
                        sb25.AppendLine("<set value='" & Val(drRow("P25")) & "' />")
                        sb50.AppendLine("<set value='" & Val(drRow("P50")) & "' />")
                        sb75.AppendLine("<set value='" & Val(drRow("P75")) & "' />")
                        sb90.AppendLine("<set value='" & Val(drRow("P90")) & "' />")
                        sb95.AppendLine("<set value='" & Val(drRow("P95")) & "' />")
                        sb97.AppendLine("<set value='" & Val(drRow("P97")) & "' />")
                        ' The month count divided by 12 is matched against the ages 2 to 20 in
                        ' dtPrg. A reference year outside that range finds no row, and reading
                        ' drrDT then throws, so the whole chart comes back as "".
                        Dim drrDT As DataRow = dtPrg.Select("AgeMosDbl=" & Math.Round(Val(drRow("AGEMOS"))) / 12, "").FirstOrDefault
                        If Val(drrDT("val")) = 0 Then
                            ' A missing year is written as an empty value rather than 0, so no
                            ' point is drawn at zero weight.
                            sbWeightdata.AppendLine("<set value='' />")
                        Else
                            sbWeightdata.AppendLine("<set value='" & drrDT("val") & "' />")
                        End If

                        lastinterval = CInt(Math.Round(Val(drRow("AGEMOS"))))

                    End If
                End If

            Next
            strXML = strXML & "</categories>"
            sb3.AppendLine("</dataset>")
            sb10.AppendLine("</dataset>")
            sb25.AppendLine("</dataset>")
            sb50.AppendLine("</dataset>")
            sb75.AppendLine("</dataset>")
            sb90.AppendLine("</dataset>")
            sb95.AppendLine("</dataset>")
            sb97.AppendLine("</dataset>")
            sbWeightdata.AppendLine("</dataset>")
            ' The datasets are appended in ascending percentile order, with the patient's weight
            ' series last.
            strXML = strXML + sb3.ToString
            strXML = strXML + sb10.ToString
            strXML = strXML + sb25.ToString
            strXML = strXML + sb50.ToString
            strXML = strXML + sb75.ToString
            strXML = strXML + sb90.ToString
            strXML = strXML + sb95.ToString
            strXML = strXML + sb97.ToString
            strXML = strXML + sbWeightdata.ToString

            chartTrendline = "  <trendlines>"
            ' Each 5 kg step adds three lines: a kg label, a pound label, and a kg label on the
            ' right. For example, 20 kg becomes Math.Round(20 × 2.2046) = Math.Round(44.092) = 44
            ' lb. With the default ceiling of 110 this gives 23 steps and 69 line elements.
            For iCounter As Integer = DefaultMin To DefaultMax Step DefaultInterval
                chartTrendline = chartTrendline & "<line  displayvalue='" & iCounter & " kg' startvalue='" & iCounter & "' color='" + _Strcolor + "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                chartTrendline = chartTrendline & "<line displayvalue='" & Math.Round(iCounter * 2.2046) & " lb________' startvalue='" & iCounter & "' color='" + _Strcolor + "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                chartTrendline = chartTrendline & "<line  displayvalue='" & iCounter & " kg' startvalue='" & iCounter & "' color='" + _Strcolor + "' showOnTop='0' Thickness='1' isTrendZone='1' valueonright='1' showbelow='1' />"
            Next
            chartTrendline = chartTrendline & "  </trendlines>"

            strXML = strXML & chartTrendline


            ' Two animation styles scale the x and y axes from 0. The canvas gets both, and the
            ' trendlines get only the y-scale style.
            Dim LineStyle As String = ""
            LineStyle = "<styles>"
            LineStyle = LineStyle & "<definition>"
            LineStyle = LineStyle & "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            LineStyle = LineStyle & "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"

            LineStyle = LineStyle & "</definition>"
            LineStyle = LineStyle & "<application>"
            LineStyle = LineStyle & "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            LineStyle = LineStyle & "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            LineStyle = LineStyle & "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            LineStyle = LineStyle & "</application>"
            LineStyle = LineStyle & "</styles>"

            strXML = strXML & LineStyle

            ' The closing graph tag must come last, after the categories, datasets, trendlines and
            ' styles.
            strXML = strXML & "</graph>"
            Return strXML
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the request's raw
            ' URL, so it relies on a current HTTP request being present.
            objGenFunction.AddToLogFile("Method : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function

End Class
