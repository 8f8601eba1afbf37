' Builds the chart XML for a child's weight-for-age growth chart and returns it as one string for
' a client-side chart control. Type "IN" gives a 0–60 month chart and any other value a 0–36 month
' US chart. The single shared function fetches the birth date and the monthly weight readings
' through GrowthChartBLL, turns each reading into a whole-month age, and places it on a month grid
' where 0 means no reading. It then reads the reference percentile rows for the sex and chart
' type. From these it writes one category per whole month, one dataset per percentile curve plus
' the patient's own weight series, kg/lb trendlines for the y-axis, and animation styles. All
' state is local to the call, and any exception is logged and yields an empty string.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class EMR_GrowthChart
    Inherits System.Web.UI.Page
#Region "GC Weight for Age 36 And 60 Months"
    ''' <summary>
    ''' Ptno keys both patient lookups. PtSex "M" selects the male title and colours, and any other
    ''' value selects the female ones. Type "IN" selects the 60-month range, a 27 kg default ceiling
    ''' and the GCC_P* curves. Type "US", the default, selects the 36-month range, a 20 kg ceiling
    ''' and the P10/P90 curves.
    ''' </summary>
    Public Shared Function DrawGC36Weight_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String
        Dim Gf As GenFunction = New GenFunction()
        Try


            Dim sOutput As String
            Dim oGrowthChartBLL As New GrowthChartBLL()
            Dim dtptDOB As New DataTable
            Dim dtObs As DataTable
            Dim RowDob As Date = Nothing
            Dim datAge As Date = Nothing
            Dim dtDefaultValue As DataTable
            Dim drInput As DataRow
            ' The first row's PtDob text is parsed as day/month/year into RowDob. With no row,
            ' RowDob keeps the Date default of 1 January of year 1, so computed ages run far past
            ' the grid and no readings get plotted.
            dtptDOB = oGrowthChartBLL.GetPatientDOBAndSex(Ptno)
            If dtptDOB IsNot Nothing AndAlso dtptDOB.Rows.Count > 0 Then
                Gf.ConvertToDate(CStr(dtptDOB.Rows(0)("PtDob")), RowDob, "dd/MM/yyyy")
            End If
            dtObs = New DataTable
            dtObs = oGrowthChartBLL.GetPatient36Weight(Ptno)

            ' AgeMnth is typed Double so that the later filter "AgeMnth = i" compares numbers
            ' rather than text.
            Dim AgeMnth As DataColumn = New DataColumn("AgeMnth")
            AgeMnth.DataType = System.Type.GetType("System.Double")
            dtObs.Columns.Add(AgeMnth)
            If dtObs IsNot Nothing AndAlso dtObs.Rows.Count > 0 Then
                For Each row As DataRow In dtObs.Rows

                    ' Readings carry only a month and a year, so each one is dated on the 28th of
                    ' its month before its age is worked out.
                    Gf.ConvertToDate(28 & "/" & row("mon") & "/" & row("yr"), datAge, "dd/MM/yyyy")


                    ' Counts whole months between birth and reading. A birth on 15/03/2020 with a
                    ' reading in 05/2021 gives (2021-2020)*12 + (5-3) = 14. Because the reading
                    ' day is fixed at 28, a birth on the 29th, 30th or 31st has not completed that
                    ' month, so one is dropped: a birth on 30/03/2020 gives 13.
                    Dim mons As Integer = (datAge.Year - RowDob.Year) * 12 + (datAge.Month - RowDob.Month)
                    If RowDob.Day > datAge.Day Then
                        row("AgeMnth") = mons - 1
                    Else
                        row("AgeMnth") = mons
                    End If

                Next
            End If

            'field checking if the whole 36 obesrvaiotn table has vlaue and get the max and min weight here
            'prepare a data table that 0 - 36 month
            Dim dt36WeightMnth As DataTable = New DataTable
            ' The grid table holds one row per whole month. Its column names AgeMosDbl and Val are
            ' the names used by the later Select and Compute expressions.
            Dim Age36Mnth As DataColumn = New DataColumn("AgeMosDbl")
            Dim Weight36Mnth As DataColumn = New DataColumn("Val")

            Age36Mnth.DataType = System.Type.GetType("System.Double")
            Weight36Mnth.DataType = System.Type.GetType("System.Double")
            dt36WeightMnth.Columns.Add(Age36Mnth)
            dt36WeightMnth.Columns.Add(Weight36Mnth)
            Dim PtAgeRange As Integer = 0
            If Type= "IN" Then
                PtAgeRange=60
            Else
                PtAgeRange = 36
            End If
            ' Both bounds are inclusive, so the US grid has 37 rows (0 to 36) and the IN grid has
            ' 61 rows (0 to 60).
            For i = 0 To PtAgeRange
                Dim rowIN As DataRow = dt36WeightMnth.NewRow
                rowIN("AgeMosDbl") = i
                ' When several readings fall in the same month, only the first in table order is
                ' used. Readings with a negative age or an age past the range never match a grid
                ' row and are dropped.
                Dim r() As DataRow = dtObs.[Select]("AgeMnth =" & i.ToString, "")
                Dim row As DataRow = r.FirstOrDefault()
                If Not IsNothing(row) Then
                    rowIN("Val") = Val(row("weight"))
                Else
                    ' Zero marks "no reading" for the rest of the method. It is left out of the
                    ' minimum and later written as an empty point.
                    rowIN("Val") = 0
                End If
                dt36WeightMnth.Rows.Add(rowIN)
            Next
            Dim IntWeightMin As Integer = 0
            Dim IntWeightMAX As Integer = 0
            Dim WeighttCalMin As Object
            Dim WeighttCalMax As Object
            If dt36WeightMnth.Rows.Count > 0 Then
                Dim dtTemp As DataTable = New DataTable
                WeighttCalMin = New Object
                ' Zero rows are filtered out first so empty months do not pull the minimum down to
                ' 0. If there are no readings at all, WeighttCalMin becomes Nothing and
                ' IntWeightMin stays 0.
                If dt36WeightMnth.[Select]("val <> 0", "").Count > 0 Then
                    dtTemp = dt36WeightMnth.[Select]("val <> 0", "").CopyToDataTable()
                    If dtTemp.Rows.Count > 0 Then
                        WeighttCalMin = dtTemp.Compute("min(val)", String.Empty)
                    End If
                Else
                    WeighttCalMin = Nothing
                End If
                If Not IsNothing(WeighttCalMin) Then
                    ' Convert.ToInt32 rounds to the nearest integer, with ties going to the even
                    ' number. For example, a lightest reading of 3.6 kg gives 4.
                    IntWeightMin = Convert.ToInt32(WeighttCalMin)
                End If
                ' The maximum needs no filter because zeros can never exceed real weights. One kg
                ' is added as headroom, so a top reading of 22.3 gives 22 + 1 = 23.
                WeighttCalMax = dt36WeightMnth.Compute("max(val)", String.Empty)
                IntWeightMAX = Convert.ToInt32(WeighttCalMax) + 1
            End If

            dtDefaultValue = New DataTable
            ' AGEMOSDBL is a numeric copy of the AGEMOS value, made so the later sort orders
            ' months numerically. A text sort would put "10" before "2".
            dtDefaultValue = oGrowthChartBLL.GetDefaultValueGC36(PtSex,Type)
            Dim AGEMOSDBL As DataColumn = New DataColumn("AGEMOSDBL")
            AGEMOSDBL.DataType = System.Type.GetType("System.Double")
            dtDefaultValue.Columns.Add(AGEMOSDBL)
            Dim WeightMin As Integer = 0
            Dim WeightMAX As Integer = 20
            If Type= "IN" Then
                WeightMAX=27
            Else
                WeightMAX=20
            End If
            ' Step between y-axis trendlines: one line group per kilogram.
            Dim YInterval As Integer = 1

            ' The floor starts at 0. It can be set only from a non-zero patient minimum below it,
            ' and it is then held at no less than 0.
            If IntWeightMin < WeightMin And IntWeightMin <> 0 Then
                WeightMin = IntWeightMin
                If WeightMin < 0 Then
                    WeightMin = 0
                End If
            End If
            ' The ceiling grows to fit the patient. On a US chart with a top reading of 22.3 kg,
            ' IntWeightMAX of 23 replaces the default 20.
            If IntWeightMAX > WeightMAX Then
                WeightMAX = IntWeightMAX
            End If

            For Each row As DataRow In dtDefaultValue.Rows
                row("AGEMOSDBL") = Val(row("AGEMOS"))
            Next


            ' Holds the last whole month written. It starts at -1 so that month 0 can never be
            ' mistaken for a repeat.
            Dim dblMnth As Integer = -1
            Dim sCategories As String = ""
            Dim strTrendlines As String = ""
            Dim sSET1 As New StringBuilder
            Dim sSET2 As New StringBuilder
            Dim sSET3 As New StringBuilder
            Dim sSET4 As New StringBuilder
            Dim sSET5 As New StringBuilder
            Dim sSET6 As New StringBuilder
            Dim sSET7 As New StringBuilder
            Dim sSET8 As New StringBuilder
            Dim sSET9 As New StringBuilder

            Dim sSET1IN As New StringBuilder
            Dim sSET2IN As New StringBuilder
            Dim sSET3IN As New StringBuilder
            Dim sSET4IN As New StringBuilder
            Dim sTitle As String
            Dim sColor As String
            Dim sAnchorColor As String
            Dim sSET11 As New StringBuilder

            ' The sex chooses the title prefix, the colour of the reference curves and trendlines,
            ' and a separate colour for the patient's own series.
            If PtSex = "M" Then
                sTitle = "Male:"
                sColor = "#3399FF"
                sAnchorColor = "#A60053"
            Else
                sTitle = "Female:"
                sColor = "#EF74EF"
                sAnchorColor = "#61D549"
            End If
            If Type= "IN" Then
                sTitle += " BIRTH TO 60 MONTHS WHO GROWTH CHART"
            Else
                sTitle += " BIRTH TO 36 MONTHS CDC US GROWTH CHART"
            End If
            ' The graph element carries the y-axis range computed above. connectNullData='1' lets
            ' each line bridge the blank points written for missing values.
            sOutput = "<graph palette='1' caption='" + sTitle + "' subCaption='Weight For Age Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Weight' xaxisname='Age(Months)' "

            sOutput += " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            sOutput += " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            sOutput += " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            sOutput += " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            sOutput += "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "

            sOutput += " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" + WeightMin.ToString + "' yAxisMaxValue='" + WeightMAX.ToString + "' showOnTop='0' >"

            sOutput += "<categories>"

            If Type= "IN" Then
                sSET1IN.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET2IN.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET3IN.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET4IN.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
            End If

            If Type= "US" Then
                sSET1.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET6.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
                sSET2.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET3.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")

                sSET4.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET5.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET7.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET8.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")

                sSET9.AppendLine("<dataset seriesName='' renderAs='Line' color='" + sColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sColor + "' anchorRadius='2' anchorBorderThickness='2'>")
                sSET11.AppendLine("<dataset seriesName='Weight' renderAs='Line' color='" + sAnchorColor + "' showValues='0' parentYAxis='S' anchorBorderColor='" + sAnchorColor + "' anchorRadius='2' anchorBorderThickness='2'>")



                ' Reference rows are read in ascending numeric month order. Each row's month is
                ' rounded to a whole number with Format "0#" and read back with Val. A row whose
                ' rounded month equals the previous one is skipped, so ages 1.0 and 1.4 both give
                ' month 1 and only the first of them supplies points.
                For Each row As DataRow In dtDefaultValue.Select("", "AGEMOSDBL").CopyToDataTable().Rows
                    If dblMnth <> Val(Format(Val(row("AGEMOSDBL")), "0#")) Then
                        If Val(Format(Val(row("AGEMOSDBL")), "0#")) = 0 Then
                            ' Month 0 is labelled "Birth"; every other month is labelled with its
                            ' number.
                            sCategories += "<category Label='Birth' />"
                        Else
                            sCategories += "<category Label='" & Val(Format(Val(row("AGEMOSDBL")), "0#")) & "' />"
                        End If

                        ' A vertical divider line is emitted after each category label, drawn in
                        ' the sex colour.
                        sCategories += "<vLine linePosition='0'  color='" + sColor + "' Thickness='1'/>"
                        If Type= "IN" Then

                            ' Every branch of each column test appends exactly one set element.
                            ' That keeps each dataset at one point per category, aligned with the
                            ' month labels. DBNull and empty text both become a blank point.
                            If Not IsDBNull(row("GCC_P1")) Then
                                If Not String.IsNullOrEmpty(CStr(row("GCC_P1"))) Then
                                    sSET1IN.AppendLine("<set value='" & Val(row("GCC_P1")) & "' />")
                                Else
                                    sSET1IN.AppendLine("<set value='' />")
                                End If
                            Else
                                sSET1IN.AppendLine("<set value='' />")
                            End If

                            If Not IsDBNull(row("GCC_P15")) Then
                                If Not String.IsNullOrEmpty(CStr(row("GCC_P15"))) Then
                                    sSET2IN.AppendLine("<set value='" & Val(row("GCC_P15")) & "' />")
                                Else
                                    sSET2IN.AppendLine("<set value='' />")
                                End If
                            Else
                                sSET2IN.AppendLine("<set value='' />")
                            End If

                            If Not IsDBNull(row("GCC_P85")) Then
                                If Not String.IsNullOrEmpty(CStr(row("GCC_P85"))) Then
                                    sSET3IN.AppendLine("<set value='" & Val(row("GCC_P85")) & "' />")
                                Else
                                    sSET3IN.AppendLine("<set value='' />")
                                End If
                            Else
                                sSET3IN.AppendLine("<set value='' />")
                            End If

                            If Not IsDBNull(row("GCC_P99")) Then
                                If Not String.IsNullOrEmpty(CStr(row("GCC_P99"))) Then
                                    sSET4IN.AppendLine("<set value='" & Val(row("GCC_P99")) & "' />")
                                Else
                                    sSET4IN.AppendLine("<set value='' />")
                                End If
                            Else
                                sSET4IN.AppendLine("<set value='' />")
                            End If

                        Else
                            ' US charts draw the P10 and P90 columns, and IN charts draw GCC_P1,
                            ' GCC_P15, GCC_P85 and GCC_P99 instead. The P3 to P97 columns below
                            ' are drawn for both.
                            If Not IsDBNull(row("P10")) Then
                                If Not String.IsNullOrEmpty(CStr(row("P10"))) Then
                                    sSET1.AppendLine("<set value='" & Val(row("P10")) & "' />")
                                Else
                                    sSET1.AppendLine("<set value='' />")
                                End If
                            Else
                                sSET1.AppendLine("<set value='' />")
                            End If
                            If Not IsDBNull(row("P90")) Then
                                If Not String.IsNullOrEmpty(CStr(row("P90"))) Then
                                    sSET6.AppendLine("<set value='" & Val(row("P90")) & "' />")
                                Else
                                    sSET6.AppendLine("<set value='' />")
                                End If
                            Else
                                sSET6.AppendLine("<set value='' />")
                            End If

                        End If

                        ' Shared curves follow the same pattern: Val takes the numeric value of
                        ' the cell text, and a missing value writes a blank point.
                        If Not IsDBNull(row("P3")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P3"))) Then
                                sSET2.AppendLine("<set value='" & Val(row("P3")) & "' />")
                            Else
                                sSET2.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET2.AppendLine("<set value='' />")
                        End If

                        If Not IsDBNull(row("P5")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P5"))) Then
                                sSET3.AppendLine("<set value='" & Val(row("P5")) & "' />")
                            Else
                                sSET3.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET3.AppendLine("<set value='' />")
                        End If

                        If Not IsDBNull(row("P25")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P25"))) Then
                                sSET4.AppendLine("<set value='" & Val(row("P25")) & "' />")
                            Else
                                sSET4.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET4.AppendLine("<set value='' />")
                        End If


                        If Not IsDBNull(row("P50")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P50"))) Then
                                sSET5.AppendLine("<set value='" & Val(row("P50")) & "' />")
                            Else
                                sSET5.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET5.AppendLine("<set value='' />")
                        End If

                        If Not IsDBNull(row("P75")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P75"))) Then
                                sSET7.AppendLine("<set value='" & Val(row("P75")) & "' />")
                            Else
                                sSET7.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET7.AppendLine("<set value='' />")
                        End If

                        If Not IsDBNull(row("P95")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P95"))) Then
                                sSET8.AppendLine("<set value='" & Val(row("P95")) & "' />")
                            Else
                                sSET8.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET8.AppendLine("<set value='' />")
                        End If

                        If Not IsDBNull(row("P97")) Then
                            If Not String.IsNullOrEmpty(CStr(row("P97"))) Then
                                sSET9.AppendLine("<set value='" & Val(row("P97")) & "' />")
                            Else
                                sSET9.AppendLine("<set value='' />")
                            End If
                        Else
                            sSET9.AppendLine("<set value='' />")
                        End If
                        ' The patient's point comes from the grid row for the same rounded month.
                        ' A grid value of 0 becomes a blank point, which the line bridges because
                        ' connectNullData is on.
                        drInput = dt36WeightMnth.[Select]("AgeMosDbl=" & Val(Format(Val(row("AGEMOSDBL")), "0#")), "").FirstOrDefault
                        If drInput IsNot Nothing AndAlso Val(drInput("val")) = 0 Then
                            sSET11.AppendLine("<set value='' />")
                        Else
                            sSET11.AppendLine("<set value='" & drInput("val") & "' />")
                        End If
                        ' Stored after all points are written, so the next reference row with the
                        ' same rounded month is skipped.
                        dblMnth = Val(Format(Val(row("AGEMOSDBL")), "0#"))
                    End If
                Next
                ' Categories are closed only after the loop, because they are collected in
                ' sCategories while the dataset builders fill in parallel.
                sOutput += sCategories + "</categories>"


            ' Only the builders opened for this Type are closed and later appended. The P3–P97
            ' builders and the patient series are closed for every chart.
            If Type= "IN" Then
                sSET1IN.AppendLine("</dataset>")
                sSET2IN.AppendLine("</dataset>")
                sSET3IN.AppendLine("</dataset>")
                sSET4IN.AppendLine("</dataset>")
            Else
                sSET1.AppendLine("</dataset>")
                sSET6.AppendLine("</dataset>")
            End If

            sSET2.AppendLine("</dataset>")
            sSET3.AppendLine("</dataset>")
            sSET4.AppendLine("</dataset>")
            sSET5.AppendLine("</dataset>")
            sSET7.AppendLine("</dataset>")
            sSET8.AppendLine("</dataset>")
            sSET9.AppendLine("</dataset>")
            sSET11.AppendLine("</dataset>")

            ' Datasets are appended in ascending order of the number in their column names, with
            ' the patient's series appended last. IN order is 1, 3, 5, 15, 25, 50, 75, 85, 95, 97,
            ' 99; US order is 3, 5, 10, 25, 50, 75, 90, 95, 97.
            If Type= "IN" Then
                sOutput += sSET1IN.ToString
            End If

            sOutput += sSET2.ToString
            sOutput += sSET3.ToString

            If Type= "US" Then
                sOutput += sSET1.ToString
            End If

            If Type= "IN" Then
                sOutput += sSET2IN.ToString
            End If

            sOutput += sSET4.ToString
            sOutput += sSET5.ToString
            sOutput += sSET7.ToString

            If Type= "IN" Then
                sOutput += sSET3IN.ToString
            End If

            If Type= "US" Then
                sOutput += sSET6.ToString
            End If


            sOutput += sSET8.ToString
            sOutput += sSET9.ToString

            If Type= "IN" Then
                sOutput += sSET4IN.ToString
            End If



            sOutput += sSET11.ToString
            strTrendlines = "  <trendlines>"
            ' Writes three trendlines per kilogram from floor to ceiling: a kg label on the left,
            ' the same kg label on the right, and a pound label. The pound value is i * 2.2046
            ' rounded, so 10 kg gives 22 lb. showYAxisValues='0' hides the built-in axis labels,
            ' so these lines serve as the scale.
            For i = WeightMin To WeightMAX Step YInterval
                strTrendlines += "<line  displayvalue='" + CStr(i) + " kg' startvalue='" + CStr(i) + "' color='" + sColor + "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                strTrendlines += "<line  displayvalue='" + CStr(i) + " kg' startvalue='" + CStr(i) + "' color='" + sColor + "' showOnTop='0' Thickness='1' isTrendZone='2' valueonright='1' showbelow='1' />"
                strTrendlines += "<line displayvalue='" + CStr(Math.Round(i * 2.2046)) + " lb________' startvalue='" + CStr(i) + "' color='" + sColor + "' showOnTop='0' thickness='1' isTrendZone='1'/>"
            Next
            strTrendlines += "</trendlines>"
            sOutput += strTrendlines
            Dim sStyleDefinition As String = ""
            ' Styles scale the canvas in from zero on both axes and the trendlines on the y-axis,
            ' over a duration of 5.
            sStyleDefinition = "<styles>"
            sStyleDefinition += "<definition>"
            sStyleDefinition += "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            sStyleDefinition += "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            sStyleDefinition += "</definition>"
            sStyleDefinition += "<application>"
            sStyleDefinition += "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            sStyleDefinition += "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            sStyleDefinition += "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            sStyleDefinition += "</application>"
            sStyleDefinition += "</styles>"
            sOutput += sStyleDefinition
            sOutput += "</graph>"
            ' Assigning to the function name sets the return value. The string is complete only
            ' here, after the closing graph tag.
            DrawGC36Weight_IN = sOutput
        Catch ex As Exception
            ' Any failure, including one inside the data calls, is logged with the method name,
            ' the message and the current request's raw URL. The caller then gets an empty string
            ' rather than partial XML. This logging needs HttpContext.Current to be set.
            Gf.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try


    End Function
#End Region
End Class
