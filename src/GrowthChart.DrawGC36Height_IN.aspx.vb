' Builds the XML markup for a height-for-age growth chart. The chart shows reference percentile
' curves for the patient's sex and the patient's own measured heights along a month axis. The
' birth date and height readings come from GrowthChartBLL, and each reading is turned into a
' whole-month age. One value per month, from 0 to the chart's last month, is kept in a working
' table that sets the y-axis range and feeds the patient series. The reference table from
' GetDefaultValueGC36Height supplies the category labels and every percentile dataset in one
' sorted pass, which keeps all series aligned with the categories. Type "IN" gives a 60-month axis
' with extra 1st, 15th, 85th and 99th curves, "US" gives 36 months with 10th and 90th curves, and
' any exception is logged and yields an empty string.
Imports System.Data
Imports System.Text
Imports System.Web.Services
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page
#Region "WHO GC Height for Age 36 Months"
    ''' <summary>
    ''' Ptno keys both patient lookups. PtSex "M" selects the male caption and colours, and any
    ''' other value is drawn as female. Type selects both the reference data set and the length of
    ''' the month axis. The result is one XML string, or an empty string if anything inside throws.
    ''' </summary>
    Public Shared Function DrawGC36Height_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String
        Dim mReturnText As String
        Dim GenFuncObj As New Cylaza.Sysatro.CAS.Core.GenFunction
        Try
            Dim oGrowthChartBLL As New Cylaza.Sysatro.CAS.Domain.GrowthChartBLL
            Dim dtPtDobAndSex As New DataTable
            Dim dtPtDob As Date = Nothing
            Dim dtPt36Height As New DataTable
            dtPtDobAndSex = oGrowthChartBLL.GetPatientDOBAndSex(Ptno)
            If dtPtDobAndSex IsNot Nothing Then
                If dtPtDobAndSex.Rows.Count > 0 Then
                    ' Only the first row's birth date is used, parsed as day/month/year. Heights
                    ' are fetched only when that row exists, so a patient without it ends up with
                    ' an empty height table and an all-empty patient series.
                    GenFuncObj.ConvertToDate(dtPtDobAndSex.Rows(0).Item("PtDob"), dtPtDob, "dd/MM/yyyy")
                    dtPt36Height = oGrowthChartBLL.GetPatient36Height(Ptno)
                End If
            End If
            Dim tmpDate As Date
            Dim TMPAge As Integer
            Dim colAge As DataColumn = New DataColumn("AgeMnth")
            colAge.DataType = System.Type.GetType("System.Double")
            ' The column is added to whatever table is held at this point. When no birth-date row
            ' was found, this is the empty table created above, so the age loop below has nothing
            ' to visit.
            dtPt36Height.Columns.Add(colAge)
            '----CURRENT Age----
            If dtPt36Height IsNot Nothing Then
                If dtPt36Height.Rows.Count > 0 Then
                    For Each dw As DataRow In dtPt36Height.Rows
                        ' Readings carry only a month and a year, so the day is pinned to 28,
                        ' which exists in every month.
                        GenFuncObj.ConvertToDate("28" & "/" & dw("mon") & "/" & dw("yr"), tmpDate, "dd/MM/yyyy")
                        ' This counts calendar months between birth and the reading. For example,
                        ' a birth in January 2020 and a reading in March 2021 gives (1*12)+3-1 =
                        ' 14.
                        TMPAge = ((tmpDate.Year - dtPtDob.Year) * 12) + tmpDate.Month - dtPtDob.Month
                        ' The reading's day is always 28, so a month is taken off only for births
                        ' on the 29th to 31st. This yields completed months: a birth on 30 January
                        ' 2020 with the reading above gives 13 instead of 14.
                        If dtPtDob.Day > tmpDate.Day Then
                            dw("AgeMnth") = (TMPAge - 1)
                        Else
                            dw("AgeMnth") = TMPAge
                        End If
                    Next
                End If
            End If
            '-----
            Dim dtResult As New DataTable
            Dim dw1 As DataRow
            Dim colDAgeMos As DataColumn = New DataColumn("AgeMosDbl")
            Dim colVal As DataColumn = New DataColumn("Val")
            colDAgeMos.DataType = System.Type.GetType("System.Double")
            colVal.DataType = System.Type.GetType("System.Double")
            dtResult.Columns.Add(colDAgeMos)
            dtResult.Columns.Add(colVal)
            Dim MonthCount As Integer = 0
            ' The WHO layout runs to 60 months and every other Type value runs to 36. This bound
            ' also decides which patient months can appear at all.
            If Type <> "" AndAlso Type = "IN" Then
                MonthCount = 60
            Else
                MonthCount = 36
            End If
            ' The bound is inclusive, so the table gets 61 or 37 rows, one per month starting at
            ' birth.
            For i As Integer = 0 To MonthCount Step 1
                dw1 = dtResult.NewRow
                dw1("AgeMosDbl") = i
                ' Only the first reading that falls in a month is used, so later readings in the
                ' same month are dropped. Val turns the stored height into a number, and a result
                ' of 0 serves as the marker for "no reading".
                Dim drA As DataRow = (From x In dtPt36Height.Select("AgeMnth =" & i, "")).FirstOrDefault
                If Not IsNothing(drA) Then
                    dw1("Val") = Val(drA.Item("height"))
                Else
                    dw1("Val") = 0
                End If
                dtResult.Rows.Add(dw1)
            Next
            Dim minVal As Integer = 0, maxVal As Integer = 0
            If dtResult.Rows.Count > 0 Then
                Dim tblAgeMos As New DataTable
                Dim VarMinVal As Object = New Object()
                ' The minimum is taken only over months that have a reading, so placeholder zeros
                ' cannot pull the lower bound down to 0. VarMinVal stays Nothing when there are no
                ' readings at all.
                If (From x In dtResult.Select("val <> 0", "")).Count > 0 Then
                    tblAgeMos = (From x In dtResult.Select("val <> 0", "")).CopyToDataTable()

                    If tblAgeMos.Rows.Count > 0 Then
                        VarMinVal = tblAgeMos.Compute("min(val)", String.Empty)
                    End If
                Else
                    VarMinVal = Nothing
                End If
                If Not IsNothing(VarMinVal) Then
                    ' Convert.ToInt32 rounds to the nearest whole number, so a lowest height of
                    ' 62.7 becomes 63.
                    minVal = Convert.ToInt32(VarMinVal)
                End If

                ' The maximum includes the zero placeholders, so it is 0 when there are no
                ' readings and the default upper bound below is kept.
                maxVal = Convert.ToInt32(dtResult.Compute("max(val)", String.Empty))
            End If

            Dim dtValuesResult As New DataTable
            dtValuesResult = oGrowthChartBLL.GetDefaultValueGC36Height(PtSex, Type)
            Dim colAgeMos As DataColumn = New DataColumn("AgeMosDbl")
            colAgeMos.DataType = System.Type.GetType("System.Double")
            dtValuesResult.Columns.Add(colAgeMos)

            Dim YMinValue As Integer
            Dim YMaxValue As Integer

            ' These are the default axis limits in cm. The lower limit is shared by both layouts,
            ' and the upper limit is raised for the 60-month chart.
            YMinValue = 35
            YMaxValue = 105
            If Type = "IN" Then
                YMaxValue = 125
            Else
                YMaxValue = 105
            End If
            Dim YIntervals As Integer
            YIntervals = 5

            ' The lower limit is moved down to the 5 cm step nearest a lower patient height, then
            ' one extra step below it. For example, a minimum of 32 gives 32/5 = 6.4, which rounds
            ' to 6, so 30 - 5 = 25. A minimum of 33 gives 6.6, which rounds to 7, so 35 - 5 = 30.
            ' The result is floored at 0.
            If minVal < YMinValue And minVal <> 0 Then
                YMinValue = Convert.ToInt32(minVal / YIntervals) * YIntervals - YIntervals
                If YMinValue < 0 Then
                    YMinValue = 0
                End If
            End If

            ' The upper limit grows in the same way. A maximum of 108 gives 21.6, which rounds to
            ' 22, so 110 + 5 = 115.
            If maxVal > YMaxValue Then
                YMaxValue = Convert.ToInt32(maxVal / YIntervals) * YIntervals + YIntervals
            End If

            For Each row As DataRow In dtValuesResult.Rows
                ' A numeric copy of AgeMos is needed because the sort in the main loop orders by
                ' it. A text sort would put "10" before "2" and scramble the categories.
                row("AgeMosDbl") = Val(row("AgeMos"))
            Next
            ' Starting at -1 means the first reference row, month 0, never matches the previous
            ' month and is always emitted.
            Dim MonthCountLast As Integer = -1
            mReturnText = ""

            Dim trend_lines As New StringBuilder
            Dim lip3 As New StringBuilder
            Dim lip5 As New StringBuilder
            Dim lip10 As New StringBuilder
            Dim lip25 As New StringBuilder
            Dim lip50 As New StringBuilder
            Dim lip75 As New StringBuilder
            Dim lip90 As New StringBuilder
            Dim lip95 As New StringBuilder
            Dim lip97 As New StringBuilder
            Dim lipIN1 As New StringBuilder
            Dim lipIN15 As New StringBuilder
            Dim lipIN85 As New StringBuilder
            Dim lipIN99 As New StringBuilder
            Dim patient_series As New StringBuilder

            Dim sex_color As String
            Dim chart_caption As String

            Dim patient_color As String
            ' The sex decides both the colour of the reference curves and gridlines and a separate
            ' colour for the patient's own line.
            If PtSex = "M" Then
                chart_caption = "Male:"
                sex_color = "#3399FF"
                patient_color = "#A60053"

            Else
                chart_caption = "Female:"
                sex_color = "#EF74EF"
                patient_color = "#61D549"
            End If
            If Type <> "" AndAlso Type = "IN" Then
                chart_caption = chart_caption + " BIRTH TO 60 MONTHS WHO GROWTH CHART"
            Else
                chart_caption = chart_caption + " BIRTH TO 36 MONTHS CDC US GROWTH CHART"
            End If
            ' This opens the root graph element. Y-axis values are hidden here; the trend lines
            ' added near the end carry cm labels on both sides and inch labels instead.
            mReturnText = "<graph palette='1' caption='" & chart_caption & "' subCaption='Height For Age Chart' showLegend='1' " & _
                                " hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Height(cm)' xaxisname='Age(Months)' "
            mReturnText = mReturnText & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF' " & _
                                        " showYAxisValues='0' connectNullData='1'"


            mReturnText = mReturnText & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            mReturnText = mReturnText & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            mReturnText = mReturnText & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            mReturnText = mReturnText & " chartTopMargin='10' chartBottomMargin='10' " & _
                                        " chartLeftMargin='10'  "
            ' The computed limits are written here, so they must be final before this line. The
            ' trend-line loop later uses the same values.
            mReturnText = mReturnText & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1' yAxisMinValue='" & YMinValue & "' yAxisMaxValue='" & YMaxValue & "' showOnTop='0' >"

            '------Labels------
            mReturnText = mReturnText & "<categories>"

            ' Each series gets its own builder: the opening tag now, one set per category in the
            ' loop, and the closing tag afterwards. This lets every curve be filled in a single
            ' pass over the reference rows and joined in order at the end. Opening, filling and
            ' closing all use the same Type conditions.
            If Type <> "" Then
                If Type = "IN" Then
                    lipIN1.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2'>")
                End If
            End If

            lip3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2'>")
            lip5.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2'>")
            If Type <> "" Then
                If Type = "US" Then
                    lip10.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
                End If
            End If
            If Type <> "" Then
                If Type = "IN" Then
                    lipIN15.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2'>")
                End If
            End If
            lip25.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
            lip50.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
            lip75.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
            If Type <> "" Then
                If Type = "IN" Then
                    lipIN85.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2'>")
                End If
            End If
            If Type <> "" Then
                If Type = "US" Then
                    lip90.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
                End If
            End If
            lip95.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
            lip97.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2' >")
            If Type <> "" Then
                If Type = "IN" Then
                    lipIN99.AppendLine("<dataset seriesName='' renderAs='Line' color='" & sex_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sex_color & "' anchorRadius='2' anchorBorderThickness='2'>")
                End If
            End If

            patient_series.AppendLine("<dataset seriesName='Height' renderAs='Line' color='" & patient_color & "' showValues='0' parentYAxis='S' anchorBorderColor='" & patient_color & "' anchorRadius='2' anchorBorderThickness='2'>")

            ' The reference rows are copied in ascending month order, so the categories and all
            ' set values come out left to right by age.
            For Each drr As Object In (From x In dtValuesResult.Select("", "AgeMosDbl")).CopyToDataTable.Rows
                ' Formatting with "0#" rounds the age to a whole month, and Val turns it back into
                ' a number. A row is skipped when its rounded month equals the previous one. For
                ' example, rows at 2.0 and 2.4 both round to 2, so only the first produces a
                ' category and set values.
                If MonthCountLast <> Val(Format(Val(drr("AGEMOSDBL")), "0#")) Then
                    If Val(Format(Val(drr("AGEMOSDBL")), "0#")) = 0 Then
                        mReturnText = mReturnText & "<category Label='Birth' />"
                    Else
                        mReturnText = mReturnText & "<category Label='" & Val(Format(Val(drr("AGEMOSDBL")), "0#")) & "'/>"
                    End If

                    ' A vertical gridline is added for every category kept, in the sex colour.
                    mReturnText = mReturnText & "<vLine linePosition='0'  color='" & sex_color & "' Thickness='1'/>"

                    If Type <> "" Then
                        If Type = "IN" Then
                            ' Every branch appends exactly one set per category, with an empty
                            ' value when the reference cell is DBNull or empty. The chart matches
                            ' sets to categories by position, so a missing append would shift the
                            ' rest of that curve one month left.
                            If Not IsDBNull(drr("GCC_P1")) Then
                                If Not String.IsNullOrEmpty(drr("GCC_P1")) Then
                                    lipIN1.AppendLine("<set value='" & Val(drr("GCC_P1")) & "' />")
                                Else
                                    lipIN1.AppendLine("<set value='' />")
                                End If
                            Else
                                lipIN1.AppendLine("<set value='' />")
                            End If
                        End If
                    End If
                    If Not IsDBNull(drr("P3")) Then
                        If Not String.IsNullOrEmpty(drr("P3")) Then
                            lip3.AppendLine("<set value='" & Val(drr("P3")) & "' />")
                        Else
                            lip3.AppendLine("<set value='' />")
                        End If
                    Else
                        lip3.AppendLine("<set value='' />")
                    End If

                    If Not IsDBNull(drr("P5")) Then
                        If Not String.IsNullOrEmpty(drr("P5")) Then
                            lip5.AppendLine("<set value='" & Val(drr("P5")) & "' />")
                        Else
                            lip5.AppendLine("<set value='' />")
                        End If

                    Else
                        lip5.AppendLine("<set value='' />")

                    End If
                    ' The 10th and 90th curves exist only for "US". For other Type values these
                    ' columns are never read, and their builders stay empty.
                    If Type = "US" Then
                        If Not IsDBNull(drr("P10")) Then
                            If Not String.IsNullOrEmpty(drr("P10")) Then
                                lip10.AppendLine("<set value='" & Val(drr("P10")) & "' />")
                            Else
                                lip10.AppendLine("<set value='' />")
                            End If
                        Else
                            lip10.AppendLine("<set value='' />")
                        End If
                    End If
                    If Type <> "" Then
                        If Type = "IN" Then
                            ' The 15th, 85th and 99th curves, like the 1st, are read only for
                            ' "IN".
                            If Not IsDBNull(drr("GCC_P15")) Then
                                If Not String.IsNullOrEmpty(drr("GCC_P15")) Then
                                    lipIN15.AppendLine("<set value='" & Val(drr("GCC_P15")) & "' />")
                                Else
                                    lipIN15.AppendLine("<set value='' />")
                                End If

                            Else
                                lipIN15.AppendLine("<set value='' />")

                            End If
                        End If
                    End If
                    If Not IsDBNull(drr("P25")) Then
                        If Not String.IsNullOrEmpty(drr("P25")) Then
                            lip25.AppendLine("<set value='" & Val(drr("P25")) & "' />")
                        Else
                            lip25.AppendLine("<set value='' />")
                        End If
                    Else
                        lip25.AppendLine("<set value='' />")
                    End If
                    If Not IsDBNull(drr("P50")) Then
                        If Not String.IsNullOrEmpty(drr("P50")) Then
                            lip50.AppendLine("<set value='" & Val(drr("P50")) & "' />")
                        Else
                            lip50.AppendLine("<set value='' />")
                        End If
                    Else
                        lip50.AppendLine("<set value='' />")
                    End If
                    If Not IsDBNull(drr("P75")) Then
                        If Not String.IsNullOrEmpty(drr("P75")) Then
                            lip75.AppendLine("<set value='" & Val(drr("P75")) & "' />")
                        Else
                            lip75.AppendLine("<set value='' />")
                        End If
                    Else
                        lip75.AppendLine("<set value='' />")
                    End If
                    If Type <> "" Then
                        If Type = "IN" Then
                            If Not IsDBNull(drr("GCC_P85")) Then
                                If Not String.IsNullOrEmpty(drr("GCC_P85")) Then
                                    lipIN85.AppendLine("<set value='" & Val(drr("GCC_P85")) & "' />")
                                Else
                                    lipIN85.AppendLine("<set value='' />")
                                End If
                            Else
                                lipIN85.AppendLine("<set value='' />")
                            End If
                        End If
                    End If
                    If Type = "US" Then
                        If Not IsDBNull(drr("P90")) Then
                            If Not String.IsNullOrEmpty(drr("P90")) Then
                                lip90.AppendLine("<set value='" & Val(drr("P90")) & "' />")
                            Else
                                lip90.AppendLine("<set value='' />")
                            End If
                        Else
                            lip90.AppendLine("<set value='' />")
                        End If
                    End If
                    If Not IsDBNull(drr("P95")) Then
                        If Not String.IsNullOrEmpty(drr("P95")) Then
                            lip95.AppendLine("<set value='" & Val(drr("P95")) & "' />")
                        Else
                            lip95.AppendLine("<set value='' />")
                        End If
                    Else
                        lip95.AppendLine("<set value='' />")
                    End If
                    If Not IsDBNull(drr("P97")) Then
                        If Not String.IsNullOrEmpty(drr("P97")) Then
                            lip97.AppendLine("<set value='" & Val(drr("P97")) & "' />")
                        Else
                            lip97.AppendLine("<set value='' />")
                        End If
                    Else
                        lip97.AppendLine("<set value='' />")
                    End If
                    If Type <> "" Then
                        If Type = "IN" Then
                            If Not IsDBNull(drr("GCC_P99")) Then
                                If Not String.IsNullOrEmpty(drr("GCC_P99")) Then
                                    lipIN99.AppendLine("<set value='" & Val(drr("GCC_P99")) & "' />")
                                Else
                                    lipIN99.AppendLine("<set value='' />")
                                End If
                            Else
                                lipIN99.AppendLine("<set value='' />")
                            End If
                        End If
                    End If
                    ' The patient height is looked up by the same rounded month as the category.
                    ' Patient months that have no reference row never appear on the chart, and a
                    ' month beyond the chart's last month has no row in dtResult.
                    Dim drResult As DataRow = (From x In dtResult.Select("AgeMosDbl=" & Val(Format(Val(drr("AGEMOSDBL")), "0#")), "")).FirstOrDefault
                    ' Only positive values are plotted. The 0 placeholder for a month without a
                    ' reading becomes an empty set, and the graph's connectNullData setting joins
                    ' the points on either side.
                    If drResult IsNot Nothing AndAlso Not IsDBNull(drResult.Item("val")) AndAlso Not String.IsNullOrEmpty(drResult.Item("val")) AndAlso Val(drResult.Item("val")) > 0 Then
                        patient_series.AppendLine("<set value='" & drResult.Item("val") & "' />")
                    Else
                        patient_series.AppendLine("<set value='' />")
                    End If
                    ' Recording the rounded month here is what lets the duplicate check above skip
                    ' the next row of the same month.
                    MonthCountLast = Val(Format(Val(drr("AGEMOSDBL")), "0#"))
                End If
            Next
            mReturnText = mReturnText & "</categories>"


            ' Closing tags follow the same Type conditions as the openings, so no curve is closed
            ' that was never opened.
            If Type <> "" Then
                If Type = "IN" Then
                    lipIN1.AppendLine("</dataset>")
                    lipIN15.AppendLine("</dataset>")
                    lipIN85.AppendLine("</dataset>")
                    lipIN99.AppendLine("</dataset>")
                End If
            End If
            lip3.AppendLine("</dataset>")
            lip5.AppendLine("</dataset>")
            If Type = "US" Then
                lip10.AppendLine("</dataset>")
            End If
            lip25.AppendLine("</dataset>")
            lip50.AppendLine("</dataset>")
            lip75.AppendLine("</dataset>")
            If Type = "US" Then
                lip90.AppendLine("</dataset>")
            End If
            lip95.AppendLine("</dataset>")
            lip97.AppendLine("</dataset>")
            patient_series.AppendLine("</dataset>")


            '------
            If Type <> "" Then
                If Type = "IN" Then
                    ' Curves are appended in ascending percentile order, with the patient series
                    ' added last.
                    mReturnText = mReturnText + lipIN1.ToString()
                End If
            End If
            mReturnText = mReturnText + lip3.ToString()
            mReturnText = mReturnText + lip5.ToString()
            If Type = "US" Then
                mReturnText = mReturnText + lip10.ToString()
            End If

            If Type <> "" Then
                If Type = "IN" Then
                    mReturnText = mReturnText + lipIN15.ToString()
                End If
            End If
            mReturnText = mReturnText + lip25.ToString()
            mReturnText = mReturnText + lip50.ToString()
            mReturnText = mReturnText + lip75.ToString()

            If Type <> "" Then
                If Type = "IN" Then
                    mReturnText = mReturnText + lipIN85.ToString()
                End If
            End If
            If Type = "US" Then
                mReturnText = mReturnText + lip90.ToString()
            End If
            mReturnText = mReturnText + lip95.ToString()
            mReturnText = mReturnText + lip97.ToString()
            If Type <> "" Then
                If Type = "IN" Then
                    mReturnText = mReturnText + lipIN99.ToString()
                End If
            End If
            mReturnText = mReturnText + patient_series.ToString()
            trend_lines.AppendLine("<trendlines>")

            ' Three trend lines are drawn at each 5 cm step across the axis range. With the
            ' default 35 to 105 this is 15 steps and 45 lines.
            For j As Integer = YMinValue To YMaxValue Step YIntervals
                ' This line sits at the given height and shows its cm label at the default left
                ' position.
                trend_lines.AppendLine("<line displayvalue='" & j & " cm' " & _
                                                           "startvalue='" & j & "' " & _
                                                           "color='" & sex_color & "' showOnTop='0' thickness='1' isTrendZone='2'/>")
                ' This duplicate at the same height shows the cm label on the right-hand side.
                trend_lines.AppendLine("<line displayvalue='" & j & " cm' " & "startvalue='" & j & "' color='" & sex_color & "' showOnTop='0' Thickness='1' isTrendZone='2' valueonright='1' showbelow='1' />")
                ' Multiplying by 0.3937 (inches per cm) gives the inch label drawn over the
                ' canvas. For example, 50 cm gives 19.685, which rounds to 20 in.
                trend_lines.AppendLine("<line displayvalue='" & Math.Round(j * 0.3937, 0) & " in________' " & "startvalue='" & j & "' color='" & sex_color & "' showOnTop='1' Thickness='1'  isTrendZone='1'/>")
            Next
            trend_lines.AppendLine("</trendlines>")

            mReturnText = mReturnText + trend_lines.ToString()

            Dim styleTxt As String = ""
            styleTxt = "<styles>"
            styleTxt = styleTxt & "<definition>"
            ' Two animation styles are defined that scale from 0 over 5 units. One is applied to
            ' both canvas axes, and the vertical one also to the trend lines.
            styleTxt = styleTxt & "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            styleTxt = styleTxt & "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            styleTxt = styleTxt & "</definition>"
            styleTxt = styleTxt & "<application>"
            styleTxt = styleTxt & "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            styleTxt = styleTxt & "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            styleTxt = styleTxt & "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            styleTxt = styleTxt & "</application>"
            styleTxt = styleTxt & "</styles>"
            ' The styles block and the closing graph tag complete the document. The returned
            ' string is ready for the chart component.
            mReturnText = mReturnText + styleTxt
            mReturnText = mReturnText + "</graph>"
            Return mReturnText
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' current request, along with the exception itself.
            GenFuncObj.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Callers receive an empty string rather than partial markup, because the text built
            ' so far is discarded.
            Return ""
        End Try
    End Function

#End Region

End Class
