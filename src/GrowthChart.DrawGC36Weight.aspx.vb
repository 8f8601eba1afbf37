' Builds the XML for a weight-for-age chart with three parts: reference percentile curves for the
' patient's sex, the patient's own monthly weights, and a grid of one-kilogram trendlines. The one
' shared function reads three things through GrowthChartBLL: the birth date, the patient's weight
' rows and the sex-specific reference table. It turns each weight's month and year into an age in
' months and places the weights in a table indexed by month. One pass over the reference rows,
' sorted by age, writes a category, the percentile points and the patient point for each whole
' month, so the series stay aligned. The weight range sets the y-axis limits and the trendline
' grid, and any exception is logged and yields an empty string.
Imports Cylaza.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.Core
Imports Cylaza.Sysatro.Utility
Imports System.Data
Imports System.Text

Imports System.Web
Imports System.Web.UI

Imports CylazaFx40.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.Domain.EMR.Dto
Imports CylazaFx40.Sysatro.CAS.Domain.WebServiceCall
Imports CylazaFx40.Sysatro.CAS.Domain.EMR
Imports CylazaFx40.Sysatro.CAS.Domain.EMR.Entities
Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region "Draw Graph36Weight"
    ''' <summary>
    ''' Ptno selects the patient for both patient lookups. PtSex is compared with "M" to pick the
    ''' caption and colours, and is also passed with "US" to the reference lookup. The result is one
    ''' graph element, or an empty string if any step throws.
    ''' </summary>
    Public Shared Function DrawGC36Weight(ByVal Ptno As String, ByVal PtSex As String) As String
        Dim GenFunc As New GenFunction
        Try
            Dim objGrowth As New Cylaza.Sysatro.CAS.Domain.GrowthChartBLL
            Dim dtPt As New DataTable
            Dim PtDOB As Date = Nothing
            dtPt = objGrowth.GetPatientDOBAndSex(Ptno)
            ' Only the first row of the patient lookup is used. When that lookup returns no rows,
            ' Rows(0) throws and the Catch returns an empty string.
            GenFunc.ConvertToDate(dtPt.Rows(0).Item("PtDob"), PtDOB, "dd/MM/yyyy")
            '-------------------------------------------------------------------
            Dim dtWeight36 As New DataTable
            ' Each row carries the mon, yr and weight columns that are read below.
            dtWeight36 = objGrowth.GetPatient36Weight(Ptno)

            'Convert Age to Months
            Dim col5 As DataColumn = New DataColumn("AgeMnth")
            col5.DataType = System.Type.GetType("System.Double")
            dtWeight36.Columns.Add(col5)
            For Each dr As DataRow In dtWeight36.Rows
                Dim dtMeasured As Date
                ' Measurements carry only a month and a year, so each one is dated on day 28 of
                ' that month before its age is computed.
                GenFunc.ConvertToDate(28 & "/" & dr.Item("mon") & "/" & dr.Item("yr"), dtMeasured, "dd/MM/yyyy")
                Dim ageInMnth As Integer = ((dtMeasured.Year - PtDOB.Year) * 12) + (dtMeasured.Month - PtDOB.Month)
                ' The age is the whole months between birth and measurement, less one when the
                ' birth day is later than the measurement day. Since the measurement day is always
                ' 28, only birth days 29 to 31 lose a month. Born on day 30 of month 3 and weighed
                ' in month 6 of the next year gives 12 + 3 = 15, which then becomes 14.
                If (PtDOB.Day > dtMeasured.Day) Then
                    dr.Item("AgeMnth") = ageInMnth - 1
                Else
                    dr.Item("AgeMnth") = ageInMnth
                End If
            Next


            'Generate Default 36 Month Table
            Dim dtNew As DataTable = New DataTable
            ' dtNew holds one row per month index with the patient's weight for that month, or 0
            ' when none was recorded. Later steps read it both for the axis range and for the
            ' patient series.
            Dim colMonth As DataColumn = New DataColumn("AgeMosDbl")
            Dim colValue As DataColumn = New DataColumn("Val")
            colMonth.DataType = System.Type.GetType("System.Double")
            colValue.DataType = System.Type.GetType("System.Double")
            dtNew.Columns.Add(colMonth)
            dtNew.Columns.Add(colValue)

            '-------------------------------------------
            Dim drWeight36 As DataRow
            Dim dtDefVal36 As New DataTable
            ' Reference rows for this sex and the "US" set, with an AGEMOS age and percentile
            ' columns P3 to P97. The row count also sets how many month rows dtNew gets.
            dtDefVal36 = objGrowth.GetDefaultValueGC36(PtSex, "US")
            ' Month indexes run from 0 through the reference row count inclusive, so a reference
            ' table of 25 rows gives 26 rows here.
            For ctr As Integer = 0 To dtDefVal36.Rows.Count
                drWeight36 = dtNew.NewRow
                drWeight36("AgeMosDbl") = ctr
                ' Only the first matching measurement is kept, so a second weight in the same
                ' month is ignored. Months with no match store 0, which later steps treat as no
                ' value.
                Dim wDrPat = dtWeight36.Select("AgeMnth =" & ctr, "").FirstOrDefault()
                If Not IsNothing(wDrPat) Then
                    drWeight36("Val") = Val(wDrPat("weight"))
                Else
                    drWeight36("Val") = 0
                End If
                dtNew.Rows.Add(drWeight36)
            Next

            Dim minWeight36 As Integer = 0
            Dim maxWeight36 As Integer = 0
            If (dtNew.Rows.Count > 0) Then
                Dim minPtDt As New DataTable
                Dim minPt As New Object
                ' Zero rows stand for missing months, so the minimum is taken only over nonzero
                ' weights. When there are none, minPt becomes Nothing and minWeight36 stays 0.
                If dtNew.Select("val <> 0", "").Count > 0 Then
                    minPtDt = dtNew.Select("val <> 0", "").CopyToDataTable()
                    If minPtDt.Rows.Count > 0 Then
                        minPt = minPtDt.Compute("min(val)", String.Empty)
                    End If
                Else
                    minPt = Nothing
                End If

                If Not IsNothing(minPt) Then
                    minWeight36 = Convert.ToInt32(minPt)
                End If
                ' Convert.ToInt32 rounds to the nearest whole number before 1 is added, so a
                ' largest weight of 17.4 gives 17 + 1 = 18.
                maxWeight36 = Convert.ToInt32(dtNew.Compute("max(val)", String.Empty)) + 1
            End If

            ' The fixed axis range is 0 to 16 kg, and the patient's own weights can widen it.
            Dim defaultMin36 As Integer = 0
            Dim defaultMax36 As Integer = 16

            Dim colToAgeMosInDouble As DataColumn = New DataColumn("AGEMOSDBL")
            colToAgeMosInDouble.DataType = Type.GetType("System.Double")
            dtDefVal36.Columns.Add(colToAgeMosInDouble)

            Dim yInterval As Integer = 1

            ' Only a negative nonzero minimum passes this test, and the clamp then resets it to 0,
            ' so the lower bound ends at 0 whatever the weights.
            If minWeight36 < defaultMin36 And minWeight36 <> 0 Then
                defaultMin36 = minWeight36
                If defaultMin36 < 0 Then
                    defaultMin36 = 0
                End If
            End If
            ' In the 17.4 kg example, 18 exceeds 16 and becomes the top of both the y-axis and the
            ' trendline grid.
            If maxWeight36 > defaultMax36 Then
                defaultMax36 = maxWeight36
            End If
            Dim kgValue As Integer

            ' AGEMOS gets a numeric copy so the reference rows can be sorted and rounded by age.
            ' The Select calls below sort on this added column.
            For Each drRow As DataRow In dtDefVal36.Rows
                drRow("AGEMOSDBL") = Val(drRow("AGEMOS"))
            Next

            ' prevMonth starts below any month, so the first reference row always opens a
            ' category.
            Dim prevMonth As Integer = -1
            Dim sRetWeightGC As String = ""

            Dim sTrendlines As String = ""
            Dim set0, set1, set2, set3, set4, set5, set6 As StringBuilder
            Dim set7, set8 As StringBuilder
            Dim sRetWeight As StringBuilder
            Dim lineColor, sCaption As String
            Dim sexColor As String
            set0 = New StringBuilder
            set1 = New StringBuilder
            set2 = New StringBuilder
            set3 = New StringBuilder
            set4 = New StringBuilder
            set5 = New StringBuilder
            set6 = New StringBuilder
            set7 = New StringBuilder
            set8 = New StringBuilder
            sRetWeight = New StringBuilder
            ' Any value other than "M" takes the female caption and colours.
            If PtSex = "M" Then
                sCaption = "Male:"
                lineColor = "#3399FF"
                sexColor = "#A60053"
            Else
                sCaption = "Female:"
                lineColor = "#EF74EF"
                sexColor = "#61D549"
            End If

            'Add 36 Month Line
            sCaption = sCaption & " BIRTH TO 24 MONTHS GROWTH CHART"
            ' connectNullData='1' lets the chart join a line across the empty points written for
            ' months without a value. The y-axis limits come from defaultMin36 and defaultMax36
            ' computed above.
            sRetWeightGC = "<graph palette='1' caption='" & sCaption & "' subCaption='Weight For Age Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Weight' xaxisname='Age(Months)' "
            sRetWeightGC &= " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            sRetWeightGC &= " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            sRetWeightGC &= " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            sRetWeightGC &= " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            sRetWeightGC &= "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            sRetWeightGC &= " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & defaultMin36 & "' yAxisMaxValue='" & defaultMax36 & "' showOnTop='0' >"

            sRetWeightGC &= "<categories>"

            set0.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            set1.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            set2.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            set3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            set4.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            ' The five lower percentile series are always opened. P75, P90, P95 and P97 get a
            ' series only when at least one reference row has a value in that column. An unopened
            ' builder stays empty, and the later checks test for exactly that.
            If dtDefVal36.Select("P75 is not null", "AgeMosDbl").Length > 0 Then
                set5.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            If dtDefVal36.Select("P90 is not null", "AgeMosDbl").Length > 0 Then
                set6.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            If dtDefVal36.Select("P95 is not null", "AgeMosDbl").Length > 0 Then
                set7.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            If dtDefVal36.Select("P97 is not null", "AgeMosDbl").Length > 0 Then
                set8.AppendLine("<dataset seriesName='' renderAs='Line' color='" & lineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & lineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If

            ' The patient series is drawn in sexColor rather than the lineColor shared by all
            ' percentile curves.
            sRetWeight.AppendLine("<dataset seriesName='Weight' renderAs='Line' color='" & sexColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & sexColor & "' anchorRadius='2' anchorBorderThickness='2'>")

            ' Reference rows are visited in ascending age, so rows that fall in the same whole
            ' month arrive together and the prevMonth test can skip all but the first.
            For Each drRw As Object In dtDefVal36.Select("", "AGEMOSDBL").CopyToDataTable.Rows
                ' Format with "0#" rounds the age to a whole month before Val reads it back; for
                ' example, 2.3 becomes 2. A reference row whose rounded month equals the previous
                ' one adds nothing.
                If prevMonth <> Val(Format(Val(drRw("AGEMOSDBL")), "0#")) Then
                    ' Month 0 is labelled Birth, and every other category is labelled with its
                    ' month number.
                    If Val(Format(Val(drRw("AGEMOSDBL")), "0#")) = 0 Then
                        sRetWeightGC = sRetWeightGC & "<category Label='Birth' />"
                    Else
                        sRetWeightGC = sRetWeightGC & "<category Label='" & Val(Format(Val(drRw("AGEMOSDBL")), "0#")) & "' />"
                    End If
                    ' Each category also gets a vertical divider in the line colour.
                    sRetWeightGC = sRetWeightGC & "<vLine linePosition='0'  color='" & lineColor & "' Thickness='1'/>"
                    'set0
                    set0.AppendLine("<set value='" & Val(drRw("P3")) & "' />")
                    'set1
                    set1.AppendLine("<set value='" & Val(drRw("P5")) & "' />")
                    'set2
                    set2.AppendLine("<set value='" & Val(drRw("P10")) & "' />")
                    'set3
                    set3.AppendLine("<set value='" & Val(drRw("P25")) & "' />")
                    'set4
                    set4.AppendLine("<set value='" & Val(drRw("P50")) & "' />")

                    ' A blank percentile cell in an opened series adds an empty point, so every
                    ' series keeps one point per category.
                    If drRw("P75").ToString() <> "" Then
                        'set5
                        set5.AppendLine("<set value='" & Val(drRw("P75").ToString()) & "' />")
                    ElseIf set5.Length > 0 Then
                        set5.AppendLine("<set value='' />")
                    End If
                    If drRw("P90").ToString() <> "" Then
                        'set6
                        set6.AppendLine("<set value='" & Val(drRw("P90").ToString()) & "' />")
                    ElseIf set6.Length > 0 Then
                        set6.AppendLine("<set value='' />")
                    End If
                    If drRw("P95").ToString() <> "" Then
                        'set7
                        set7.AppendLine("<set value='" & Val(drRw("P95").ToString()) & "' />")
                    ElseIf set7.Length > 0 Then
                        set7.AppendLine("<set value='' />")
                    End If
                    If drRw("P97").ToString() <> "" Then
                        'set8
                        set8.AppendLine("<set value='" & Val(drRw("P97").ToString()) & "' />")
                    ElseIf set8.Length > 0 Then
                        set8.AppendLine("<set value='' />")
                    End If

                    'weight
                    Dim dr As DataRow = dtNew.Select("AgeMosDbl=" & Val(Format(Val(drRw("AGEMOSDBL")), "0#")), "").FirstOrDefault()
                    ' The patient value for this month comes from dtNew. A stored 0 is written as
                    ' an empty point, so no weight is plotted for that month.
                    If (Val(dr("val")) = 0) Then
                        sRetWeight.AppendLine("<set value='' />")
                    Else
                        sRetWeight.AppendLine("<set value='" & dr("val") & "' />")
                    End If

                    ' Recording the rounded month here is what lets the test above skip later rows
                    ' of the same month.
                    prevMonth = CInt(Val(Format(Val(drRw("AGEMOSDBL")), "0#")))
                End If
            Next
            sRetWeightGC = sRetWeightGC & "</categories>"
            set0.AppendLine("</dataset>")
            set1.AppendLine("</dataset>")
            set2.AppendLine("</dataset>")
            set3.AppendLine("</dataset>")
            set4.AppendLine("</dataset>")
            ' Optional series are closed, and later appended, only when they were opened, which is
            ' shown by their builders being nonempty.
            If set5.ToString() <> "" Then
                set5.AppendLine("</dataset>")
            End If
            If set6.ToString() <> "" Then
                set6.AppendLine("</dataset>")
            End If
            If set7.ToString() <> "" Then
                set7.AppendLine("</dataset>")
            End If
            If set8.ToString() <> "" Then
                set8.AppendLine("</dataset>")
            End If

            sRetWeight.AppendLine("</dataset>")
            ' In the output, the percentile series come first, from P3 upward, and the patient
            ' weight series comes last.
            sRetWeightGC = sRetWeightGC & set0.ToString
            sRetWeightGC = sRetWeightGC & set1.ToString
            sRetWeightGC = sRetWeightGC & set2.ToString
            sRetWeightGC = sRetWeightGC & set3.ToString
            sRetWeightGC = sRetWeightGC & set4.ToString
            If set5.ToString() <> "" Then
                sRetWeightGC = sRetWeightGC & set5.ToString
            End If
            If set6.ToString() <> "" Then
                sRetWeightGC = sRetWeightGC & set6.ToString
            End If
            If set7.ToString() <> "" Then
                sRetWeightGC = sRetWeightGC & set7.ToString
            End If
            If set8.ToString() <> "" Then
                sRetWeightGC = sRetWeightGC & set8.ToString
            End If
            sRetWeightGC = sRetWeightGC & sRetWeight.ToString()
            sTrendlines = "  <trendlines>"

            ' The loop takes one step per whole kilogram from the lower to the upper axis bound;
            ' from 0 to 16 that is 17 values and 34 line entries.
            For kgValue = defaultMin36 To defaultMax36 Step yInterval
                ' Each kilogram gets two trendline entries labelled "N kg"; the second has
                ' isTrendZone='2', valueonright and showbelow set.
                sTrendlines += "<line  displayvalue='" & kgValue & " kg' startvalue='" & kgValue & "' color='" & lineColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                sTrendlines += "<line  displayvalue='" & kgValue & " kg' startvalue='" & kgValue & "' color='" & lineColor & "' showOnTop='0' Thickness='1' isTrendZone='2' valueonright='1' showbelow='1' />"
            Next

            sTrendlines &= "</trendlines>"
            sRetWeightGC &= sTrendlines
            Dim str2 As String = ""
            ' These animation styles scale the canvas horizontally and vertically, and scale the
            ' trendlines vertically.
            str2 = "<styles>"
            str2 &= "<definition>"
            str2 &= "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            str2 &= "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            str2 &= "</definition>"
            str2 &= "<application>"
            str2 &= "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            str2 &= "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            str2 &= "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            str2 &= "</application>"
            str2 &= "</styles>"
            sRetWeightGC &= str2

            sRetWeightGC = sRetWeightGC & "</graph>"
            Return sRetWeightGC
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so the function expects to run within a
            ' web request. Callers receive an empty string on any failure and must treat it as no
            ' chart.
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
#End Region

End Class
