' Builds an XML chart definition that plots a patient's measured weights against height over
' reference percentile curves, with a graph/categories/dataset/trendlines/styles layout. Patient
' measurements and reference curves are read from GrowthChartBLL, chosen by patient number, sex
' and chart type. The axis ranges are widened to fit the patient's values. Each whole centimetre
' of reference length becomes one category, with one point per category in every percentile series
' and in the patient series, so all series stay aligned. Type "IN" selects a GCC_P1/P15/P85/P99
' curve set and larger default ranges, while "US" adds P10 and P90. Any exception is logged and an
' empty string is returned.
Imports Infragistics.WebUI.UltraWebChart
Imports Infragistics.WebUI.Shared
Imports Cylaza.Common.Utility
Imports Cylaza.Sysatro.CAS.Domain

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region "Body Mass Index Chart"

    ''' <summary>
    ''' Returns the complete chart XML, or "" when anything inside fails. PtSex "M" gives the male
    ''' colours and caption, and every other value gives the female ones. Type values other than
    ''' "IN" or "US" still produce a chart, but with only the P3, P5, P25, P50, P75, P95 and P97
    ''' curves and the US defaults for the axes and caption.
    ''' </summary>
    Public Shared Function DrawGC36BMI_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String
        Dim oGen As New GenFunction
        Dim html As String
        Try
            Dim oGCBLL As New GrowthChartBLL
            Dim dtPTDOB As New DataTable
            Dim dtGCBMI As DataTable
            Dim dtGCAllBMI As DataTable
            Dim PTDOB As New Date
            ' The first returned row's PtDob is parsed with the dd/MM/yyyy pattern into PTDOB.
            ' When no rows come back, PTDOB keeps its default Date value.
            dtPTDOB = oGCBLL.GetPatientDOBAndSex(Ptno)
            If dtPTDOB IsNot Nothing AndAlso dtPTDOB.Rows.Count > 0 Then
                oGen.ConvertToDate(dtPTDOB.Rows(0).Item("PtDob"), PTDOB, "dd/MM/yyyy")
            End If

            dtGCAllBMI = New DataTable
            ' The patient's measurement rows must expose "height" and "weight" columns, which are
            ' read as text and parsed with Val below.
            dtGCAllBMI = oGCBLL.GetPatient36BMI(Ptno)

            ' Typed Double columns let the later Select filters and Compute min/max compare
            ' rounded values numerically instead of as strings.
            Dim newColumn As System.Data.DataColumn
            newColumn = New System.Data.DataColumn("RoundHtVal")
            newColumn.DataType = System.Type.GetType("System.Double")
            dtGCAllBMI.Columns.Add(newColumn)
            newColumn = New System.Data.DataColumn("RoundWtVal")
            newColumn.DataType = System.Type.GetType("System.Double")
            dtGCAllBMI.Columns.Add(newColumn)

            If dtGCAllBMI IsNot Nothing AndAlso dtGCAllBMI.Rows.Count > 0 Then
                For Each dr As DataRow In dtGCAllBMI.Rows
                    ' Format with "00#" rounds to a whole number and pads it to three digits, and
                    ' Val turns it back into a number. For example, height 72.6 becomes "073" and
                    ' then 73. Text that Val cannot parse becomes 0.
                    dr.Item("RoundHtVal") = Val(Format(Val(dr("height").ToString()), "00#"))
                    dr.Item("RoundWtVal") = Val(Format(Val(dr("weight").ToString()), "00#"))
                Next
            End If

            dtGCBMI = New DataTable
            ' The reference table supplies LENGTH_CM plus percentile columns. The rows read later
            ' are P3, P5, P25, P50, P75, P95 and P97 for every type, P10 and P90 for "US", and
            ' GCC_P1, GCC_P15, GCC_P85 and GCC_P99 for "IN".
            dtGCBMI = oGCBLL.GetDefaultValueGC36WeightForLength(PtSex, Type)

            newColumn = New System.Data.DataColumn("LENGTHCMDBL")
            newColumn.DataType = System.Type.GetType("System.Double")
            dtGCBMI.Columns.Add(newColumn)


            ' These are the default kg range (Y) and cm range (X). The patient's own extremes
            ' below can widen them. hTickValue is the kg step between the horizontal trend lines.
            Dim MinValueY As Integer = 0
            Dim MaxValueY As Integer = 22
            Dim hTickValue As Integer = 1
            Dim MinValueX As Integer = 45
            Dim MaxValueX As Integer = 104

            If Type = "IN" Then
                MinValueX = 45
                MaxValueX = 120
                MinValueY = 0
                MaxValueY = 30
            End If

            Dim startvalue As Integer = 1

            Dim CurMinRoundWtVal As Integer = 0
            Dim CurMaxRoundWtVal As Integer = 0
            If dtGCAllBMI.Rows.Count > 0 Then
                Dim drRoundWtVal As New DataTable
                Dim oRoundWtMinValue As Object = New Object
                ' Zero weights are excluded before taking the minimum, so a missing weight stored
                ' as 0 cannot become the lowest value. With no non-zero weights, the minimum stays
                ' 0 and is ignored.
                If dtGCAllBMI.Select("RoundWtVal <> 0", "").Count > 0 Then
                    drRoundWtVal = dtGCAllBMI.Select("RoundWtVal <> 0", "").CopyToDataTable
                    If drRoundWtVal.Rows.Count > 0 Then
                        oRoundWtMinValue = drRoundWtVal.Compute("min(RoundWtVal)", String.Empty)
                    End If
                Else
                    oRoundWtMinValue = Nothing
                End If
                If IsNothing(oRoundWtMinValue) = False Then
                    CurMinRoundWtVal = Convert.ToInt32(oRoundWtMinValue)
                End If
                ' The maximum is taken over all rows, zeros included, which is harmless because a
                ' zero can never be the maximum.
                CurMaxRoundWtVal = Convert.ToInt32(dtGCAllBMI.Compute("max(RoundWtVal)", String.Empty))

            End If

            ' The lower bound is rounded to an even number and then reduced by 2, and it is never
            ' allowed below 0. Both defaults start at 0, so only a minimum below 0 passes this
            ' test.
            If CurMinRoundWtVal < MinValueY And CurMinRoundWtVal <> 0 Then
                MinValueY = Convert.ToInt32(CurMinRoundWtVal / 2) * 2 - 2

                If MinValueY < 0 Then
                    MinValueY = 0
                End If
            End If
            If CurMaxRoundWtVal > MaxValueY Then
                ' The upper bound is rounded to an even number and raised by 2. Convert.ToInt32
                ' rounds halves to even: a max of 25 gives 12.5, then 12, then 26, while a max of
                ' 27 gives 13.5, then 14, then 30.
                MaxValueY = Convert.ToInt32(CurMaxRoundWtVal / 2) * 2 + 2
            End If

            Dim CurMinRoundHtVal As Integer = 0
            Dim CurMaxRoundHtVal As Integer = 0
            If dtGCAllBMI.Rows.Count > 0 Then
                Dim dtRoundHtVal As New DataTable
                Dim oRoundHtMinValue As Object = New Object
                ' Zero heights are skipped so that they do not pull the minimum height down, in
                ' the same way as for weight above.
                If dtGCAllBMI.Select("RoundHtVal <> 0", "").Count > 0 Then
                    dtRoundHtVal = dtGCAllBMI.Select("RoundHtVal <> 0", "").CopyToDataTable
                    If dtRoundHtVal.Rows.Count > 0 Then
                        oRoundHtMinValue = dtRoundHtVal.Compute("min(RoundHtVal)", String.Empty)
                    End If
                Else
                    oRoundHtMinValue = Nothing
                End If
                If IsNothing(oRoundHtMinValue) = False Then
                    CurMinRoundHtVal = Convert.ToInt32(oRoundHtMinValue)
                End If
                CurMaxRoundHtVal = Convert.ToInt32(dtGCAllBMI.Compute("max(RoundHtVal)", String.Empty))

            End If

            ' The height range is widened to the exact rounded patient extremes, with no even
            ' rounding or padding as there is for weight.
            If CurMinRoundHtVal < MinValueX And CurMinRoundHtVal <> 0 Then
                MinValueX = CurMinRoundHtVal
                If MinValueX < 0 Then
                    MinValueX = 0
                End If
            End If
            If CurMaxRoundHtVal > MaxValueX Then
                MaxValueX = CurMaxRoundHtVal
            End If


            For Each dr As DataRow In dtGCBMI.Rows
                ' LENGTH_CM is copied into a Double so that the sort below is numeric. As text,
                ' "100" would sort before "45".
                dr.Item("LENGTHCMDBL") = Val(dr("LENGTH_CM"))
            Next

            ' intIndex holds the last whole-centimetre label that was emitted, and -1 lets the
            ' first row through. Reference rows that round to the same centimetre as the row
            ' before them are skipped entirely. For example, with lengths 45.0 then 45.2, only the
            ' first row produces a category and points.
            Dim intIndex As Integer = -1

            Dim html1 As String = ""
            Dim trendlinesxml As String = ""
            Dim PTSexstring As String = ""
            Dim SexCoolorCode As String = ""
            Dim SexCoolorCodeBMI As String = ""
            Dim sbM3C As New Text.StringBuilder
            Dim sbM5C As New Text.StringBuilder
            Dim sbM10C As New Text.StringBuilder
            Dim sbM25C As New Text.StringBuilder
            Dim sbM50C As New Text.StringBuilder
            Dim sbM75C As New Text.StringBuilder
            Dim sbM90C As New Text.StringBuilder
            Dim sbM95C As New Text.StringBuilder
            Dim sbM97C As New Text.StringBuilder

            Dim sbGccP1 As New Text.StringBuilder
            Dim sbGccP15 As New Text.StringBuilder
            Dim sbGccP85 As New Text.StringBuilder
            Dim sbGccP99 As New Text.StringBuilder
            Dim sbBMI As New Text.StringBuilder

            ' SexCoolorCode colours the percentile curves and trend lines, and SexCoolorCodeBMI
            ' colours only the patient series.
            If PtSex = "M" Then
                PTSexstring = "Male:"
                SexCoolorCode = "#3399FF"
                SexCoolorCodeBMI = "#A60053"
            Else
                PTSexstring = "Female:"
                SexCoolorCode = "#EF74EF"
                SexCoolorCodeBMI = "#61D549"
            End If

            If Type = "IN" Then
                PTSexstring = PTSexstring & " BIRTH TO 60 MONTHS WHO GROWTH CHART"
            Else
                PTSexstring = PTSexstring & " BIRTH TO 36 MONTHS CDC US GROWTH CHART"
            End If

            ' Only the Y range is written into the graph attributes. connectNullData='1' makes the
            ' chart join lines across the empty set values that are emitted for missing data.
            html1 = "<graph palette='1' caption='" & PTSexstring & "' subCaption='Body Mass Index Chart'  showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Weight' xaxisname='Height(cm)' "
            html1 = html1 & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            html1 = html1 & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            html1 = html1 & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            html1 = html1 & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            html1 = html1 & "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            html1 = html1 & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & MinValueY & "' yAxisMaxValue='" & MaxValueY & "' showOnTop='0' >"

            html1 = html1 & "<categories>"


            If Type <> "" AndAlso Type = "IN" Then
                ' Each dataset is opened only for the chart types in which the loop fills it and
                ' the closing code ends it. Adding or removing a type condition here must be
                ' matched in the loop, the closing tags and the concatenation, or the XML becomes
                ' unbalanced.
                sbGccP1.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If

            sbM3C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbM5C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            If Type <> "" AndAlso Type = "US" Then
                sbM10C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            If Type <> "" AndAlso Type = "IN" Then
                sbGccP15.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            sbM25C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbM50C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbM75C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            If Type <> "" AndAlso Type = "US" Then
                sbM90C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            If Type <> "" AndAlso Type = "IN" Then
                sbGccP85.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            sbM95C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            sbM97C.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")

            If Type <> "" AndAlso Type = "IN" Then
                sbGccP99.AppendLine("<dataset seriesName='' renderAs='Line' color='" & SexCoolorCode & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCode & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If

            ' This is the patient's own series. It is the only dataset with a series name, so it
            ' is the only named entry shown in the legend.
            sbBMI.AppendLine("<dataset seriesName='BMI' renderAs='Line' color='" & SexCoolorCodeBMI & "' showValues='0' parentYAxis='S' anchorBorderColor='" & SexCoolorCodeBMI & "' anchorRadius='2' anchorBorderThickness='2'>")

            ' The rows are sorted ascending by numeric length. CopyToDataTable throws when the
            ' reference table has no rows, and the Catch then returns "".
            For Each drLength In dtGCBMI.Select("", "LENGTHCMDBL").CopyToDataTable.Rows
                ' A category is emitted only when the rounded length differs from the previous
                ' one. Because the rows are sorted, each whole centimetre appears at most once.
                If intIndex <> Val(Format(Val(drLength("LENGTHCMDBL")), "00#")) Then
                    ' Every category added here must be matched by exactly one set element in each
                    ' open dataset, or the points shift against the labels.
                    html1 = html1 & "<category Label='" & Val(Format(Val(drLength("LENGTHCMDBL")), "00#")) & "' Thickness='1' color='FF4747' dashed='0'/>"

                    html1 = html1 & "<vLine linePosition='0'  color='" & SexCoolorCode & "' Thickness='1'/>"

                    If Type <> "" AndAlso Type = "IN" Then

                        ' A DBNull or empty value still emits an empty set element, so the series
                        ' keeps its slot for this category. Non-empty values are parsed with Val.
                        If IsDBNull(drLength("GCC_P1")) = False Then
                            If String.IsNullOrEmpty(drLength("GCC_P1")) = False Then
                                sbGccP1.AppendLine("<set value='" & Val(drLength("GCC_P1")) & "' />")
                            Else
                                sbGccP1.AppendLine("<set value='' />")
                            End If
                        Else
                            sbGccP1.AppendLine("<set value='' />")
                        End If

                    End If

                    If IsDBNull(drLength("P3")) = False Then
                        If String.IsNullOrEmpty(drLength("P3")) = False Then
                            sbM3C.AppendLine("<set value='" & Val(drLength("P3")) & "' />")
                        Else
                            sbM3C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM3C.AppendLine("<set value='' />")
                    End If

                    If IsDBNull(drLength("P5")) = False Then
                        If String.IsNullOrEmpty(drLength("P5")) = False Then
                            sbM5C.AppendLine("<set value='" & Val(drLength("P5")) & "' />")
                        Else
                            sbM5C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM5C.AppendLine("<set value='' />")
                    End If

                    ' P10 is read only for "US". Reading it for other types would require that
                    ' column in their reference tables.
                    If Type <> "" AndAlso Type = "US" Then

                        If IsDBNull(drLength("P10")) = False Then
                            If String.IsNullOrEmpty(drLength("P10")) = False Then
                                sbM10C.AppendLine("<set value='" & Val(drLength("P10")) & "' />")
                            Else
                                sbM10C.AppendLine("<set value='' />")
                            End If
                        Else
                            sbM10C.AppendLine("<set value='' />")
                        End If

                    End If

                    If Type <> "" AndAlso Type = "IN" Then

                        If IsDBNull(drLength("GCC_P15")) = False Then
                            If String.IsNullOrEmpty(drLength("GCC_P15")) = False Then
                                sbGccP15.AppendLine("<set value='" & Val(drLength("GCC_P15")) & "' />")
                            Else
                                sbGccP15.AppendLine("<set value='' />")
                            End If
                        Else
                            sbGccP15.AppendLine("<set value='' />")
                        End If

                    End If

                    If IsDBNull(drLength("P25")) = False Then

                        If String.IsNullOrEmpty(drLength("P25")) = False Then
                            sbM25C.AppendLine("<set value='" & Val(drLength("P25")) & "' />")
                        Else
                            sbM25C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM25C.AppendLine("<set value='' />")
                    End If
                    If IsDBNull(drLength("P50")) = False Then

                        If String.IsNullOrEmpty(drLength("P50")) = False Then
                            sbM50C.AppendLine("<set value='" & Val(drLength("P50")) & "' />")
                        Else
                            sbM50C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM50C.AppendLine("<set value='' />")
                    End If

                    If IsDBNull(drLength("P75")) = False Then
                        If String.IsNullOrEmpty(drLength("P75")) = False Then
                            sbM75C.AppendLine("<set value='" & Val(drLength("P75")) & "' />")
                        Else
                            sbM75C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM75C.AppendLine("<set value='' />")
                    End If

                    If Type <> "" AndAlso Type = "IN" Then

                        If IsDBNull(drLength("GCC_P85")) = False Then
                            If String.IsNullOrEmpty(drLength("GCC_P85")) = False Then
                                sbGccP85.AppendLine("<set value='" & Val(drLength("GCC_P85")) & "' />")
                            Else
                                sbGccP85.AppendLine("<set value='' />")
                            End If
                        Else
                            sbGccP85.AppendLine("<set value='' />")
                        End If

                    End If

                    If Type <> "" AndAlso Type = "US" Then

                        If IsDBNull(drLength("P90")) = False Then
                            If String.IsNullOrEmpty(drLength("P90")) = False Then
                                sbM90C.AppendLine("<set value='" & Val(drLength("P90")) & "' />")
                            Else
                                sbM90C.AppendLine("<set value='' />")
                            End If
                        Else
                            sbM90C.AppendLine("<set value='' />")
                        End If

                    End If

                    If IsDBNull(drLength("P95")) = False Then
                        If String.IsNullOrEmpty(drLength("P95")) = False Then
                            sbM95C.AppendLine("<set value='" & Val(drLength("P95")) & "' />")
                        Else
                            sbM95C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM95C.AppendLine("<set value='' />")
                    End If

                    If IsDBNull(drLength("P97")) = False Then
                        If String.IsNullOrEmpty(drLength("P97")) = False Then
                            sbM97C.AppendLine("<set value='" & Val(drLength("P97")) & "' />")
                        Else
                            sbM97C.AppendLine("<set value='' />")
                        End If
                    Else
                        sbM97C.AppendLine("<set value='' />")
                    End If

                    If Type <> "" AndAlso Type = "IN" Then

                        If IsDBNull(drLength("GCC_P99")) = False Then
                            If String.IsNullOrEmpty(drLength("GCC_P99")) = False Then
                                sbGccP99.AppendLine("<set value='" & Val(drLength("GCC_P99")) & "' />")
                            Else
                                sbGccP99.AppendLine("<set value='' />")
                            End If
                        Else
                            sbGccP99.AppendLine("<set value='' />")
                        End If

                    End If

                    Dim drBMI As DataRow

                    ' The patient point for this category comes from the first measurement whose
                    ' rounded height equals the category's centimetre. Other measurements with the
                    ' same rounded height, and those whose height matches no category, are not
                    ' plotted. For example, heights 72.6 and 73.2 both round to 73, so only the
                    ' first row returned is used.
                    drBMI = dtGCAllBMI.Select("RoundHtVal=" & Val(Format(Val(drLength("LENGTHCMDBL")), "00#")), "").FirstOrDefault
                    If IsNothing(drBMI) = False Then
                        ' A weight that parses to 0 is treated as missing and leaves an empty
                        ' slot. Otherwise the raw weight text is written without rounding.
                        If Val(drBMI.Item("weight")) = 0 Then
                            sbBMI.AppendLine("<set value='' />")
                        Else
                            sbBMI.AppendLine("<set value='" & drBMI.Item("weight") & "' />")
                        End If
                    Else
                        sbBMI.AppendLine("<set value='' />")
                    End If

                    ' Remembers this centimetre so that later reference rows rounding to it are
                    ' skipped.
                    intIndex = Val(Format(Val(drLength("LENGTHCMDBL")), "00#"))
                End If
            Next
            html1 = html1 & "</categories>"

            ' These closing tags mirror the conditional openings above, with one close for each
            ' dataset that was opened for this type.
            If Type <> "" AndAlso Type = "IN" Then
                sbGccP1.AppendLine("</dataset>")
                sbGccP15.AppendLine("</dataset>")
                sbGccP85.AppendLine("</dataset>")
                sbGccP99.AppendLine("</dataset>")
            End If

            sbM3C.AppendLine("</dataset>")
            sbM5C.AppendLine("</dataset>")
            If Type = "US" Then
                sbM10C.AppendLine("</dataset>")
            End If
            sbM25C.AppendLine("</dataset>")
            sbM50C.AppendLine("</dataset>")
            sbM75C.AppendLine("</dataset>")

            If Type = "US" Then
                sbM90C.AppendLine("</dataset>")
            End If
            sbM95C.AppendLine("</dataset>")
            sbM97C.AppendLine("</dataset>")
            sbBMI.AppendLine("</dataset>")

            ' The order of concatenation sets the order of the series in the output, from the
            ' lowest percentile up to the highest, with the patient series last.
            If Type <> "" AndAlso Type = "IN" Then
                html1 = html1 & sbGccP1.ToString
            End If
            html1 = html1 & sbM3C.ToString
            html1 = html1 & sbM5C.ToString
            If Type = "US" Then
                html1 = html1 & sbM10C.ToString
            End If
            If Type <> "" AndAlso Type = "IN" Then
                html1 = html1 & sbGccP15.ToString
            End If
            html1 = html1 & sbM25C.ToString
            html1 = html1 & sbM50C.ToString
            html1 = html1 & sbM75C.ToString
            If Type <> "" AndAlso Type = "IN" Then
                html1 = html1 & sbGccP85.ToString
            End If
            If Type = "US" Then
                html1 = html1 & sbM90C.ToString
            End If
            html1 = html1 & sbM95C.ToString
            html1 = html1 & sbM97C.ToString
            If Type <> "" AndAlso Type = "IN" Then
                html1 = html1 & sbGccP99.ToString
            End If

            html1 = html1 & sbBMI.ToString

            trendlinesxml = "  <trendlines>"

            ' Each integer kg from the final Y minimum to the maximum gets three trend lines with
            ' the same start value. The first has a kg label, the second has a kg label on the
            ' right, and the third has a pound label. For example, 10 kg times 2.2046 gives
            ' 22.046, which Math.Round turns into a "22 lb" label.
            For i As Integer = MinValueY To MaxValueY Step hTickValue

                trendlinesxml = trendlinesxml & "<line displayvalue='" & i & " kg' startvalue='" & i & "' color='" & SexCoolorCode & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                trendlinesxml = trendlinesxml & "<line displayvalue='" & i & " kg'  startvalue='" & i & "' color='" & SexCoolorCode & "' showOnTop='0' Thickness='1' isTrendZone='1' valueonright='1' showbelow='1' />"
                trendlinesxml = trendlinesxml & "<line displayvalue='" & Math.Round(i * 2.2046) & " lb________' startvalue='" & i & "' color='" & SexCoolorCode & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
            Next
            trendlinesxml = trendlinesxml & "</trendlines>"
            html1 = html1 & trendlinesxml
            Dim styles As String = ""
            styles = "<styles>"
            styles = styles & "<definition>"

            ' These two animation styles scale the X and Y axes from zero over their duration.
            ' They are applied to the canvas and, for the Y scale only, to the trend lines.
            styles = styles & "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            styles = styles & "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"

            styles = styles & "</definition>"
            styles = styles & "<application>"


            styles = styles & "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            styles = styles & "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            styles = styles & "<apply toObject='trendlines' styles='MyYScaleAnim' />"

            styles = styles & "</application>"
            styles = styles & "</styles>"
            html1 = html1 & styles
            html1 = html1 & "</graph>"
            html = html1
        Catch ex As Exception
            ' Logs the method name, the exception message and the request's raw URL through
            ' HttpContext.Current, so this call expects to run inside a web request. Callers
            ' receive "" in place of the chart XML.
            oGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            html = ""
        End Try

        Return html
    End Function
#End Region
End Class
