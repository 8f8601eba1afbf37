' Builds the markup string for a weight-for-age growth chart, either the 2-to-20-year US layout
' or, when Type is "IN", a 5-to-18-year layout. The patient's recorded weights are first reduced
' to one value per whole year of age in a helper table. Reference percentile rows from
' GrowthChartBLL are then walked once, and each kept row adds an axis category plus one point to
' every percentile series and to the patient series, so all series stay aligned. The Y axis grows
' past 110 when the patient's largest weight needs it, and trend lines every 5 units label the
' grid in kilograms and pounds. Any exception is logged with the request URL and an empty string
' is returned.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain
Imports System
Imports System.Text
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region " Methods "

#Region "Growth Chart 2 to 20 And 5 to 18"
    ''' <summary>
    ''' PtSex "M" selects the male colors and caption, and any other value takes the female branch.
    ''' Type is compared case-sensitively: only "IN" switches the age range and category rule, while
    ''' the P95 series needs exactly "US", so any other value draws the 2-to-20 layout without P95.
    ''' </summary>
    Public Shared Function DrawWeightChart2To20_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String
        Try
            Dim objGC As New GrowthChartBLL
            Dim objGeneral As New GenFunction
            Dim dtPatInfo = New DataTable
            Dim dtDOB As Date = Nothing
            Dim dt2to20yearPats = New DataTable
            ' Without a patient row, dtDOB keeps its default and the weight table stays empty, so
            ' every yearly value below becomes 0.
            dtPatInfo = objGC.GetPatientDOBAndSex(Ptno)
            Dim maxval As Integer
            Dim minVal As Integer
            If Not dtPatInfo Is Nothing AndAlso dtPatInfo.Rows.Count > 0 Then
                objGeneral.ConvertToDate(dtPatInfo.Rows(0)("PtDob"), dtDOB)
                dt2to20yearPats = objGC.GetPatient2To20Weight(Ptno, dtPatInfo, "US")
            End If

            Dim colAge As New DataColumn("AgeYr")
            colAge.DataType = System.Type.GetType("System.Double")

            If Not dt2to20yearPats Is Nothing AndAlso dt2to20yearPats.Rows.Count > 0 Then
                dt2to20yearPats.Columns.Add(colAge)
                For Each row As DataRow In dt2to20yearPats.Rows
                    If Not IsDBNull(row("yr")) Then
                        ' AgeYr is the calendar-year difference between the row's yr and the birth
                        ' year, not an exact age. A yr 7 greater than the birth year gives AgeYr 7
                        ' even if the birthday falls later that year. Rows with a null yr keep a
                        ' null AgeYr and match no year below.
                        row("AgeYr") = Val(row("yr")) - dtDOB.Year
                    End If
                Next
            End If

            ' Helper table with one row per whole year of the chart range. Despite its name,
            ' AgeMosDbl holds years, and Val holds the weight for that year or 0 when none is
            ' recorded. The US range yields 19 rows and the IN range 14.
            Dim dt2to20yearPatsDefault = New DataTable
            Dim colAgeMosDbl As New DataColumn("AgeMosDbl")
            Dim colVal As New DataColumn("Val")
            colAgeMosDbl.DataType = System.Type.GetType("System.Double")
            colVal.DataType = System.Type.GetType("System.Double")
            Dim rowDefault As DataRow
            dt2to20yearPatsDefault.Columns.Add(colAgeMosDbl)
            dt2to20yearPatsDefault.Columns.Add(colVal)
            Dim start As Integer = 2
            Dim ends As Integer = 20
            If Type = "IN" Then
                start = 5
                ends = 18
            End If
            For i As Integer = start To ends 'Default value is 2 years to 20 years Cdc chart 
                rowDefault = dt2to20yearPatsDefault.NewRow()
                rowDefault("AgeMosDbl") = i
                If Not dt2to20yearPats Is Nothing AndAlso dt2to20yearPats.Rows.Count > 0 Then
                    ' When several weights share a year, only the first row returned by Select is
                    ' used.
                    Dim dr As DataRow = dt2to20yearPats.Select("AgeYr =" & i).FirstOrDefault()
                    If Not IsNothing(dr) Then
                        rowDefault("Val") = Val(dr("opn_Weight"))
                    Else
                        rowDefault("Val") = 0
                    End If
                    dt2to20yearPatsDefault.Rows.Add(rowDefault)
                Else
                    rowDefault("Val") = 0
                    dt2to20yearPatsDefault.Rows.Add(rowDefault)
                End If


            Next
            minVal = 0
            maxval = 0
            If dt2to20yearPatsDefault.Rows.Count > 0 Then
                Dim dt As New DataTable
                Dim obj2to20yearPatsMin = New Object
                ' Zero means no reading, so the minimum is taken only over nonzero values. With
                ' none, minVal stays 0.
                If dt2to20yearPatsDefault.Select("val <> 0").Count() > 0 Then
                    dt = dt2to20yearPatsDefault.Select("val <> 0").CopyToDataTable()
                    If dt.Rows.Count > 0 Then
                        obj2to20yearPatsMin = dt.Compute("min(val)", String.Empty)
                    End If
                Else
                    obj2to20yearPatsMin = Nothing
                End If
                If Not IsNothing(obj2to20yearPatsMin) Then
                    minVal = Convert.ToInt32(obj2to20yearPatsMin)
                End If

                ' The maximum includes the zero rows, which cannot exceed a real weight.
                ' Convert.ToInt32 rounds the Double to the nearest integer.
                maxval = Convert.ToInt32(dt2to20yearPatsDefault.Compute("max(val)", String.Empty))
            End If

            Dim dtCDC = New DataTable
            ' The reference rows supply AGEMOS and P3 through P97. They are read in the order
            ' returned, and that order becomes the X axis order.
            dtCDC = objGC.GetDefaultValueGC2To20WeightForAge(PtSex, Type)

            Dim minScale As Integer = 0
            Dim maxScale As Integer = 110
            Dim SpaceBetweenLines As Integer = 5

            If maxval > maxScale Then
                ' Above the default top of 110, the axis is rounded to a multiple of 5 and one
                ' step is added. Maxval 112 gives 22.4, which rounds to 22, so the top is 115.
                ' Maxval 118 gives 23.6, which rounds to 24, so the top is 125.
                maxScale = Convert.ToInt32(maxval / SpaceBetweenLines) * SpaceBetweenLines + SpaceBetweenLines
            End If
            Dim PreAgeMonth As Integer = -1

            'String Builder to save chart info
            Dim strChart As String = ""
            Dim trendlines As String = ""
            Dim sbP03 As New StringBuilder
            Dim sbP10 As New StringBuilder
            Dim sbP25 As New StringBuilder
            Dim sbP50 As New StringBuilder
            Dim sbP75 As New StringBuilder
            Dim sbP90 As New StringBuilder
            Dim sbP95 As New StringBuilder
            Dim sbP97 As New StringBuilder
            Dim sbChartDataForWeight As New StringBuilder

            Dim strCaption As String
            Dim strColor As String
            Dim strColorPt As String
            If PtSex = "M" Then
                strCaption = "Male:"
                strColor = "#3399FF"
                strColorPt = "#A60053" 'Pink colour
            Else
                strCaption = "Female:"
                strColor = "#EF74EF"
                strColorPt = "#61D549"
            End If

            If Type = "IN" Then
                strCaption = strCaption + " 5 To 18 IAP GROWTH CHART"
            Else
                strCaption = strCaption + " 2 To 20 CDC US GROWTH CHART"
            End If

            strChart = "<graph palette='1' caption='" & strCaption & "' subCaption='Weight for Age Chart'  showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Weight' xaxisname='Age(Years)' "
            strChart &= " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            strChart &= " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            strChart &= " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            strChart &= " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            strChart &= " chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            ' The Y axis range uses the same minScale and maxScale as the grid-line loop, so the lines
            ' span the full axis.
            strChart &= " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & minScale & "' yAxisMaxValue='" & maxScale & "' showOnTop='0' >"
            strChart += "<categories>"
            ' Each series opens its dataset tag here and receives one set per category in the loop
            ' below. P95 exists only for Type "US", and the patient series uses the contrasting
            ' strColorPt.
            sbP03.AppendLine("<dataset renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbP10.AppendLine("<dataset  renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbP25.AppendLine("<dataset  renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbP50.AppendLine("<dataset  renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbP75.AppendLine("<dataset  renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbP90.AppendLine("<dataset  renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            If Type = "US" Then
                sbP95.AppendLine("<dataset  renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            sbP97.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbChartDataForWeight.AppendLine("<dataset seriesName='Weight' renderAs='Line' color='" & strColorPt & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strColorPt & "' anchorRadius='2' anchorBorderThickness='2'>")
            For Each rowP In dtCDC.Rows
                ' For US, only rows whose AGEMOS is a whole number of years (24, 36, and so on)
                ' are kept, while IN keeps every row. PreAgeMonth skips a row whose AGEMOS equals
                ' the previous kept one, so a repeated age does not add a second category.
                If (Type = "IN" OrElse Val(rowP("AGEMOS")) Mod 12 = 0) AndAlso Not PreAgeMonth = Val(rowP("AGEMOS")) Then
                    If Type = "IN" Then
                        ' IN uses AGEMOS directly as both label and lookup key, so those reference
                        ' rows are read as years. US divides by 12, so AGEMOS 60 gives label 5.
                        strChart += "<category Label='" & Val(rowP("AGEMOS")) & "' thickness='1' color='FF4747' dashed='0'/>"
                    Else
                        strChart += "<category Label='" & Val(rowP("AGEMOS")) / 12 & "' thickness='1' color='FF4747' dashed='0'/>"
                    End If

                    strChart += "<vLine linePosition='0'  color='" & strColor & "' Thickness='1'/>"
                    sbP03.AppendLine("<set value='" & Val(rowP("P3")) & "' />")
                    sbP10.AppendLine("<set value='" & Val(rowP("P10")) & "' />")
                    sbP25.AppendLine("<set value='" & Val(rowP("P25")) & "' />")
                    sbP50.AppendLine("<set value='" & Val(rowP("P50")) & "' />")
                    sbP75.AppendLine("<set value='" & Val(rowP("P75")) & "' />")
                    sbP90.AppendLine("<set value='" & Val(rowP("P90")) & "' />")
                    If Type = "US" Then
                        sbP95.AppendLine("<set value='" & Val(rowP("P95")) & "' />")
                    End If
                    sbP97.AppendLine("<set value='" & Val(rowP("P97")) & "' />")
                    If Type = "IN" Then
                        Dim dr As DataRow = dt2to20yearPatsDefault.Select("AgeMosDbl=" & Val(rowP("AGEMOS"))).FirstOrDefault
                        ' An empty value leaves a gap for a year without a weight, and
                        ' connectNullData='1' in the graph header draws the line across it. Every
                        ' category still gets exactly one set, so the points line up with their
                        ' labels.
                        If Not dr Is Nothing AndAlso Val(dr("val")) > 0 Then
                            sbChartDataForWeight.AppendLine("<set value='" & dr("val") & "' />")
                        Else
                            sbChartDataForWeight.AppendLine("<set value='' />")
                        End If
                    Else
                        ' AGEMOS/12 is exact here because only multiples of 12 reach this branch,
                        ' so the filter matches the integer AgeMosDbl rows.
                        Dim dr As DataRow = dt2to20yearPatsDefault.Select("AgeMosDbl=" & Val(rowP("AGEMOS")) / 12).FirstOrDefault
                        If Not dr Is Nothing AndAlso Val(dr("val")) > 0 Then
                            sbChartDataForWeight.AppendLine("<set value='" & dr("val") & "' />")
                        Else
                            sbChartDataForWeight.AppendLine("<set value='' />")
                        End If

                    End If

                    PreAgeMonth = Val(rowP("AGEMOS"))
                End If
            Next
            strChart &= "</categories>"
            sbP03.AppendLine("</dataset>")
            sbP10.AppendLine("</dataset>")
            sbP25.AppendLine("</dataset>")
            sbP50.AppendLine("</dataset>")
            sbP75.AppendLine("</dataset>")
            sbP90.AppendLine("</dataset>")
            If Type = "US" Then
                sbP95.AppendLine("</dataset>")
            End If
            sbP97.AppendLine("</dataset>")
            sbChartDataForWeight.AppendLine("</dataset>")
            ' The order of appending decides the order of the series in the output, and the
            ' patient series goes last.
            strChart &= sbP03.ToString
            strChart &= sbP10.ToString
            strChart &= sbP25.ToString
            strChart &= sbP50.ToString
            strChart &= sbP75.ToString
            strChart &= sbP90.ToString
            If Type = "US" Then
                strChart &= sbP95.ToString
            End If
            strChart &= sbP97.ToString
            strChart &= sbChartDataForWeight.ToString

            'adding dotted lines on chart for lbs
            trendlines = "  <trendlines>"

            ' Grid lines run from minScale to maxScale inclusive in steps of 5. Each step adds a
            ' kilogram label on the left, a pound label, and a kilogram label on the right. K 50
            ' shows 110 lb, from 50 × 2.2046 = 110.23 rounded.
            For K As Integer = minScale To maxScale Step SpaceBetweenLines
                trendlines &= "<line  displayvalue='" & K & " kg' startvalue='" & K & "' color='" & strColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                trendlines &= "<line displayvalue='" & Math.Round(K * 2.2046) & " lb________' startvalue='" & K & "' color='" & strColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                trendlines &= "<line  displayvalue='" & K & " kg' startvalue='" & K & "' color='" & strColor & "' showOnTop='0' Thickness='1' isTrendZone='1' valueonright='1' showbelow='1' />"
            Next
            trendlines += "  </trendlines>"
            strChart += trendlines
            'X and Y axis line will take chart animation from left and buttom
            Dim FcstrChart As String = ""
            ' These animation styles scale the canvas and the trend lines in from zero over the
            ' given duration.
            FcstrChart = "<styles>"
            FcstrChart += "<definition>"
            FcstrChart += "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            FcstrChart += "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            FcstrChart += "</definition>"
            FcstrChart += "<application>"
            FcstrChart += "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            FcstrChart += "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            FcstrChart += "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            FcstrChart += "</application>"
            FcstrChart += "</styles>"
            strChart += FcstrChart

            strChart += "</graph>"
            Return strChart
        Catch ex As Exception
            Dim _gen As New GenFunction()
            ' HttpContext.Current supplies the request URL for the log, so this handler expects to
            ' run inside a web request.
            _gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + "Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On any failure, callers receive an empty string rather than an exception.
            Return ""
        End Try
    End Function
#End Region
#End Region
End Class
