' Builds the XML markup for a height-for-age growth chart: the patient's measured heights plotted
' against percentile reference curves. The patient's DOB and measurement rows come from
' GrowthChartBLL and are reduced to one height per whole year of age. That summary sets the y-axis
' range and is then matched against each reference row from GetDefaultValueGC2To20StatureForAge.
' Each percentile becomes its own line dataset, followed by the patient series, centimetre/inch
' trendlines and animation styles. Type "IN" covers ages 5 to 18 without a P95 curve; any other
' Type covers 2 to 20 with month-based labels, and adds P95 only when Type is exactly "US".
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region " INDIA IAP "

    ''' <summary>
    ''' Used for 5 to 18 stature for age
    ''' </summary>
    ''' <remarks>Param[Type] is needed in getting the growth default values table in GetDefaultValueGC2To20StatureForAge</remarks>
    Public Shared Function DrawHeightChart2To20_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String

        ' gen is used both for converting the date of birth and for logging in the Catch block, so
        ' it is declared outside the Try.
        Dim gen As New GenFunction()
        Dim strTable As String

        Try
            Dim obj As New Cylaza.Sysatro.CAS.Domain.GrowthChartBLL()

            Dim dtPtDOB As New DataTable

            Dim ptDob1 As Date = New Date()
            Dim gc As New DataTable

            ' When this lookup returns no rows, gc stays an empty table with no columns and ptDob1
            ' keeps its default value, so the steps below still run and produce a chart with no
            ' patient points.
            dtPtDOB = obj.GetPatientDOBAndSex(Ptno)

            If dtPtDOB IsNot Nothing AndAlso dtPtDOB.Rows.Count > 0 Then
                If Not IsDBNull(dtPtDOB.Rows(0)("PtDob")) Then
                    ' Passes ptDob1 and the dd/MM/yyyy pattern to ConvertToDate. Only ptDob1.Year
                    ' is read later, so day and month matter only for the year they fall in.
                    gen.ConvertToDate(CStr(dtPtDOB.Rows(0)("PtDob")), ptDob1, "dd/MM/yyyy")
                Else
                    ' Without a stored DOB, the birth date is approximated by counting the
                    ' whole-year age in PtYrs back from today, which is enough because only the
                    ' year is used.
                    ptDob1 = Date.Now.Date.AddYears(-Val(dtPtDOB.Rows(0)("PtYrs")))
                End If
                gc = obj.GetPatient2To20Height(Ptno, dtPtDOB, Type)

            End If 'If dtPtDOB.Rows.Count > 0 Then

            Dim colAgeYr As System.Data.DataColumn
            colAgeYr = New DataColumn("AgeYr")
            colAgeYr.DataType = System.Type.GetType("System.Double")
            ' The column is added even when gc has no rows, so the Select on AgeYr further down
            ' does not fail on a missing column.
            gc.Columns.Add(colAgeYr)
            If Not gc Is Nothing AndAlso gc.Rows.Count > 0 Then
                For Each dr As DataRow In gc.Rows

                    ' Age is the difference of calendar years, not an exact age: a row whose yr is
                    ' 7 more than the birth year gets AgeYr 7, whatever the months are.
                    dr("AgeYr") = Val(dr("yr")) - ptDob1.Year
                Next
            End If
            ' gcActual holds exactly one row per whole year in the chart's age range, keyed by
            ' AgeMosDbl (holding years despite its name), with Val as the height or 0 when no
            ' measurement exists.
            Dim gcActual As New DataTable
            Dim agemos As System.Data.DataColumn
            Dim colVal As System.Data.DataColumn
            agemos = New DataColumn("AgeMosDbl")
            colVal = New DataColumn("Val")
            agemos.DataType = System.Type.GetType("System.Double")
            colVal.DataType = System.Type.GetType("System.Double")
            gcActual.Columns.Add(agemos)
            gcActual.Columns.Add(colVal)
            Dim r As System.Data.DataRow
            Dim drResult As DataRow

            Dim j As Integer
            Dim ageFrom As Integer = 2
            Dim ageTo As Integer = 20
            ' The IAP chart spans ages 5 to 18; every other Type uses 2 to 20.
            If Type = "IN" Then
                ageFrom = 5
                ageTo = 18
            End If
            For j = ageFrom To ageTo
                r = gcActual.NewRow
                r.Item("AgeMosDbl") = j
                ' If several measurements fall in the same year, only the first matching row in
                ' table order is used.
                drResult = gc.Select("AgeYr =" & j & "", "").FirstOrDefault
                If Not IsNothing(drResult) Then
                    r.Item("Val") = Val(drResult.Item("height"))
                Else
                    ' Zero marks a missing year; the min/max and plotting steps below treat 0 as
                    ' no data.
                    r.Item("Val") = 0
                End If
                gcActual.Rows.Add(r)
            Next
            Dim minVal As Integer = 0
            Dim maxVal As Integer = 0
            If gcActual.Rows.Count > 0 Then
                Dim dt As New DataTable
                Dim objMin As Object = New Object
                ' Zeros are excluded before taking the minimum, otherwise any missing year would
                ' force minVal to 0 and the axis could not shrink to the data.
                If gcActual.Select("val <> 0", "").Count > 0 Then
                    'min. value of val only where val is not equal to zero to show graph
                    dt = gcActual.Select("val <> 0", "").CopyToDataTable
                    If dt.Rows.Count > 0 Then
                        objMin = dt.Compute("min(val)", String.Empty)
                    End If
                Else
                    objMin = Nothing
                End If
                ' With no non-zero heights objMin is Nothing and minVal stays 0, which leaves the
                ' default lower bound untouched.
                If Not IsNothing(objMin) Then
                    minVal = Convert.ToInt32(objMin)
                End If
                ' The maximum can include zeros harmlessly; if all values are 0, maxVal is 0 and
                ' the default upper bound stays.
                Dim objMax As Object = gcActual.Compute("max(val)", String.Empty)
                maxVal = Convert.ToInt32(objMax)
            End If
            Dim gcRef As New DataTable
            gcRef = obj.GetDefaultValueGC2To20StatureForAge(PtSex, Type)

            strTable = ""
            ' Default y-axis runs 75 to 200 in steps of 5. It only widens to fit the patient's
            ' data and never narrows.
            Dim miny As Integer = 75
            Dim maxy As Integer = 200
            Dim grid As Integer = 5
            If minVal < miny And minVal <> 0 Then
                ' Rounds the minimum to the nearest multiple of 5 and drops one more step for
                ' margin: minVal 68 gives 68/5 = 13.6, rounded to 14, so 70 − 5 = 65. The result
                ' is then kept at zero or above.
                miny = (Convert.ToInt32(minVal / grid) * grid) - grid
                If miny < 0 Then
                    miny = 0
                End If
            End If
            If maxVal > maxy Then
                ' Same idea upward: maxVal 203 gives 40.6, rounded to 41, so 205 + 5 = 210.
                maxy = (Convert.ToInt32(maxVal / grid) * grid) + grid
            End If

            Dim trendLine As String = ""
            Dim stbAnchorNegative2 As New Text.StringBuilder()
            Dim stbAnchorNegative1 As New Text.StringBuilder()
            Dim stbAnchorZero As New Text.StringBuilder()
            Dim stbAnchorPositive1 As New Text.StringBuilder()
            Dim stbAnchorPositive2 As New Text.StringBuilder()
            Dim stbAnchorPositive3 As New Text.StringBuilder()
            Dim stbAnchorPositive4 As New Text.StringBuilder()
            Dim stbAnchorPositive5 As New Text.StringBuilder()
            Dim stbAnchorBlue As New Text.StringBuilder()
            Dim dataSetGender, colorDefine, colorBlue As String
            ' Any PtSex other than "M" gets the female caption and colours. colorDefine draws the
            ' reference curves and gridlines, and colorBlue draws only the patient's series.
            If PtSex = "M" Then
                dataSetGender = "Male:"
                colorDefine = "#3399FF"
                colorBlue = "#A60053"
            Else
                dataSetGender = "Female:"
                colorDefine = "#EF74EF"
                colorBlue = "#61D549"
            End If
            If Type = "IN" Then
                dataSetGender += " 5 To 18 IAP GROWTH CHART"
            Else
                dataSetGender += " 2 To 20 CDC US GROWTH CHART"
            End If
            strTable = "<graph palette='1' caption='" & dataSetGender & "' subCaption='Height for Age Chart' showLegend='1' "
            strTable += " hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Height' xaxisname='Age(Years)' "
            strTable += " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF' "
            strTable += " showYAxisValues='0' connectNullData='1'"
            strTable += " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            strTable += " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='1' "
            strTable += " divLineIsDashed='1' divLineDashLen='5' divLineDashGap='0' numberPrefix='' "
            strTable += "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            ' miny and maxy go into the graph attributes here and also bound the trendline loop
            ' below, so the gridlines always cover the whole axis.
            strTable += " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & miny & "' yAxisMaxValue='" & maxy & "' showOnTop='0' >"
            strTable += "<categories>"

            ' One dataset per percentile column: P3, P10, P25, P50, P75, P90, P95 and P97, in that
            ' order. Every dataset gets exactly one set per reference row so all series line up
            ' with the categories.
            stbAnchorNegative2.AppendLine("<dataset  renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            stbAnchorNegative1.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            stbAnchorZero.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            stbAnchorPositive1.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            stbAnchorPositive2.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            stbAnchorPositive3.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            ' The P95 dataset appears only when Type is exactly "US". Its opening tag, its sets,
            ' its closing tag and its concatenation are each guarded by the same test, and all
            ' four must stay in step or the markup becomes unbalanced.
            If Type = "US" Then
                stbAnchorPositive4.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            stbAnchorPositive5.AppendLine("<dataset renderAs='Line' color='" & colorDefine & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorDefine & "' anchorRadius='2' anchorBorderThickness='2'>")
            stbAnchorBlue.AppendLine("<dataset seriesName='Height' renderAs='Line' color='" & colorBlue & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorBlue & "' anchorRadius='2' anchorBorderThickness='2'>")
            ' Each reference row adds one x-axis category, one vertical line and one point to
            ' every dataset, including the patient's.
            For Each dr As Object In gcRef.Rows
                If Type = "IN" Then
                    ' For IN the AGEMOS value is used directly as the label and as the lookup key
                    ' into gcActual, so it only matches patient data when it is on the same
                    ' whole-year scale.
                    strTable = strTable & "<category Label='" & Val(dr("AGEMOS")) & "' thickness='1' color='FF4747' dashed='1' />"
                Else
                    ' Month values are turned into whole years: AGEMOS 24 gives 2 and 36 gives 3,
                    ' while values in between are rounded by the "0#" format, so neighbouring
                    ' monthly rows can share one year label.
                    strTable = strTable & "<category Label='" & Val(Format(Val(dr("AGEMOS")) / 12, "0#")) & "' thickness='1' color='FF4747' dashed='1' />"
                End If
                strTable = strTable & "<vLine linePosition='0'  color='" & colorDefine & "' Thickness='1' />"

                ' A null or empty percentile writes an empty set rather than skipping the row,
                ' which keeps the point count equal across datasets.
                If Not IsDBNull(dr("P3")) Then
                    If Not String.IsNullOrEmpty(dr("P3")) Then
                        stbAnchorNegative2.AppendLine("<set value='" & Val(dr("P3")) & "' />")
                    Else
                        stbAnchorNegative2.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorNegative2.AppendLine("<set value='' />")
                End If
                If Not IsDBNull(dr("P10")) Then
                    If Not String.IsNullOrEmpty(dr("P10")) Then
                        stbAnchorNegative1.AppendLine("<set value='" & Val(dr("P10")) & "' />")
                    Else
                        stbAnchorNegative1.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorNegative1.AppendLine("<set value='' />")
                End If
                If Not IsDBNull(dr("P25")) Then
                    If Not String.IsNullOrEmpty(dr("P25")) Then
                        stbAnchorZero.AppendLine("<set value='" & Val(dr("P25")) & "' />")
                    Else
                        stbAnchorZero.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorZero.AppendLine("<set value='' />")
                End If
                If Not IsDBNull(dr("P50")) Then
                    If Not String.IsNullOrEmpty(dr("P50")) Then
                        stbAnchorPositive1.AppendLine("<set value='" & Val(dr("P50")) & "' />")
                    Else
                        stbAnchorPositive1.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorPositive1.AppendLine("<set value='' />")
                End If
                If Not IsDBNull(dr("P75")) Then
                    If Not String.IsNullOrEmpty(dr("P75")) Then
                        stbAnchorPositive2.AppendLine("<set value='" & Val(dr("P75")) & "' />")
                    Else
                        stbAnchorPositive2.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorPositive2.AppendLine("<set value='' />")
                End If
                If Not IsDBNull(dr("P90")) Then
                    If Not String.IsNullOrEmpty(dr("P90")) Then
                        stbAnchorPositive3.AppendLine("<set value='" & Val(dr("P90")) & "' />")
                    Else
                        stbAnchorPositive3.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorPositive3.AppendLine("<set value='' />")
                End If
                If Type = "US" Then
                    If Not IsDBNull(dr("P95")) Then
                        If Not String.IsNullOrEmpty(dr("P95")) Then
                            stbAnchorPositive4.AppendLine("<set value='" & Val(dr("P95")) & "' />")
                        Else
                            stbAnchorPositive4.AppendLine("<set value='' />")
                        End If
                    Else
                        stbAnchorPositive4.AppendLine("<set value='' />")
                    End If
                End If
                If Not IsDBNull(dr("P97")) Then
                    If Not String.IsNullOrEmpty(dr("P97")) Then
                        stbAnchorPositive5.AppendLine("<set value='" & Val(dr("P97")) & "' />")
                    Else
                        stbAnchorPositive5.AppendLine("<set value='' />")
                    End If
                Else
                    stbAnchorPositive5.AppendLine("<set value='' />")
                End If

                Dim drResultNew As DataRow
                If Type = "IN" Then
                    ' The same key conversion as the category label is used, so the patient's
                    ' point lands on the category with the matching year. US rows that round to
                    ' the same year each repeat that year's height.
                    drResultNew = gcActual.Select("AgeMosDbl=" & Val(dr("AGEMOS")) & "", "").FirstOrDefault
                Else
                    drResultNew = gcActual.Select("AgeMosDbl=" & Val(Format(Val(dr("AGEMOS")) / 12, "0#")) & "", "").FirstOrDefault
                End If

                ' Heights of 0, meaning missing years, are written as empty sets, and the chart's
                ' connectNullData setting joins the line across those gaps.
                If Not drResultNew Is Nothing AndAlso Val(drResultNew("val")) > 0 Then
                    stbAnchorBlue.AppendLine("<set value='" & drResultNew("val") & "' />")
                Else
                    stbAnchorBlue.AppendLine("<set value='' />")
                End If
            Next
            strTable = strTable & "</categories>"

            stbAnchorNegative2.AppendLine("</dataset>")
            stbAnchorNegative1.AppendLine("</dataset>")
            stbAnchorZero.AppendLine("</dataset>")
            stbAnchorPositive1.AppendLine("</dataset>")
            stbAnchorPositive2.AppendLine("</dataset>")
            stbAnchorPositive3.AppendLine("</dataset>")
            If Type = "US" Then
                stbAnchorPositive4.AppendLine("</dataset>")
            End If
            stbAnchorPositive5.AppendLine("</dataset>")
            stbAnchorBlue.AppendLine("</dataset>")

            ' Datasets are concatenated in percentile order with the patient series last, matching
            ' the order they were opened.
            strTable = strTable + stbAnchorNegative2.ToString
            strTable = strTable + stbAnchorNegative1.ToString
            strTable = strTable + stbAnchorZero.ToString
            strTable = strTable + stbAnchorPositive1.ToString
            strTable = strTable + stbAnchorPositive2.ToString
            strTable = strTable + stbAnchorPositive3.ToString
            If Type = "US" Then
                strTable = strTable + stbAnchorPositive4.ToString
            End If
            strTable = strTable + stbAnchorPositive5.ToString
            strTable = strTable + stbAnchorBlue.ToString
            trendLine = "  <trendlines>"

            ' For every 5 cm step of the axis, three trendlines share the same start value: a cm
            ' label on the left, a cm label on the right, and an inch label.
            For temp As Integer = miny To maxy Step grid
                trendLine = trendLine & "<line displayvalue='" & temp & " cm' startvalue='" & temp & "' color='" & colorDefine & "' showOnTop='1' Thickness='1'  isTrendZone='1' />"
                trendLine = trendLine & "<line displayvalue='" & temp & " cm' startvalue='" & temp & "' color='" & colorDefine & "' showOnTop='1' Thickness='1'  isTrendZone='1' valueonright='1' showbelow='1' />"
                ' Inches are cm × 0.3937 rounded to a whole number, e.g. 150 cm gives 59.055,
                ' shown as 59 in.
                trendLine = trendLine & "<line displayvalue='" & Math.Round(temp * 0.3937, 0) & " in________' startvalue='" & temp & "' color='" & colorDefine & "' showOnTop='1' Thickness='1'  isTrendZone='1'/>"
            Next
            trendLine = trendLine & "  </trendlines>"
            strTable = strTable + trendLine
            Dim chartStyles As String = ""
            ' Both the canvas and the trendlines get the y-scale animation so the gridlines grow
            ' together with the plotted lines.
            chartStyles = "<styles>"
            'Specify the chart style
            chartStyles += "<definition>"
            chartStyles += "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            chartStyles += "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            chartStyles += "</definition>"
            chartStyles += "<application>"
            'Apply chart style for various objects
            chartStyles += "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            chartStyles += "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            chartStyles += "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            chartStyles += "</application>"
            chartStyles += "</styles>"
            strTable += chartStyles
            strTable += "</graph>"

            Return strTable
        Catch ex As Exception
            ' Any failure is logged with the method name, message and request URL, and an empty
            ' string is returned instead of partial markup, so callers get either a complete graph
            ' or nothing.
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
#End Region
End Class
