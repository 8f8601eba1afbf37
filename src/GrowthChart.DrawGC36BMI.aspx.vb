' Builds chart XML for a birth-to-24-months body mass index chart for one patient and returns it
' as a string. The patient's measurements get a rounded BMI per row, and the smallest and largest
' of those values widen the default Y range of 10 to 21. A sex-specific reference table supplies
' the P3 to P50 percentile curves and the category labels. Each reference row is numbered from the
' Y minimum upward, so patient BMI values can be matched to categories by that number. The
' categories, datasets, trendlines for every whole unit of the Y range, and animation styles are
' appended in that order inside one graph element, and any exception is logged and yields an empty
' string.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration.ConfigurationManager
Imports System.IO
Imports Telerik.Web.UI
Imports System.Net.Mail
Imports System.Drawing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization
Imports System.Web.Services

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page
#Region "Growth Chart 36 Months BMI"
    ''' <summary>
    ''' Ptno selects the patient rows and the percentile reference rows. PtSex selects the reference
    ''' set and the caption and colours, with "M" for male and any other value for female.
    ''' </summary>
    Public Shared Function DrawGC36BMI(ByVal Ptno As String, ByVal PtSex As String) As String
        Dim objGenFunction As New GenFunction
        Try
            Dim objGrowthChartBLL As New Cylaza.Sysatro.CAS.Domain.GrowthChartBLL
            Dim dtPatientDob As New DataTable
            Dim PtDOB As Date
            Dim tableTempForLength, tableTempForBMI As DataTable
            ' Rows(0) on the next line needs at least one row. With none, the exception lands in
            ' the catch and the method returns an empty string.
            dtPatientDob = objGrowthChartBLL.GetPatientDOBAndSex(Ptno)
            objGenFunction.ConvertToDate(dtPatientDob.Rows(0).Item("PtDob"), PtDOB, "dd/MM/yyyy")
            tableTempForBMI = New DataTable
            tableTempForBMI = objGrowthChartBLL.GetPatient36BMI(Ptno)

            Dim HeightSquared As Double
            Dim BMI As Double

            Dim colRoundHtVal As DataColumn
            Dim colRoundWtVal As DataColumn

            ' The two added Double columns receive the same rounded BMI in the loop below, so
            ' RoundHtVal holds BMI and not a height.
            colRoundHtVal = New DataColumn("RoundHtVal")
            colRoundHtVal.DataType = Type.GetType("System.Double")
            tableTempForBMI.Columns.Add(colRoundHtVal)

            colRoundWtVal = New DataColumn("RoundWtVal")
            colRoundWtVal.DataType = Type.GetType("System.Double")
            tableTempForBMI.Columns.Add(colRoundWtVal)


            For Each rowTempForBMI As DataRow In tableTempForBMI.Rows
                ' Height is in centimetres and is converted to metres before squaring. For
                ' example, 80 cm gives 0.8 * 0.8 = 0.64.
                HeightSquared = Val(rowTempForBMI.Item("Height")) / 100 * (Val(rowTempForBMI.Item("Height")) / 100)
                ' Continuing the example, 10 kg / 0.64 = 15.625.
                BMI = Val(rowTempForBMI.Item("weight")) / HeightSquared
                ' Format with "00#" rounds to a whole number padded to three digits, and Val turns
                ' it back into a number, so 15.625 becomes "016" and then 16.
                rowTempForBMI.Item("RoundHtVal") = Val(Format(BMI, "00#"))
                rowTempForBMI.Item("RoundWtVal") = Val(Format(BMI, "00#"))
            Next rowTempForBMI

            tableTempForLength = New DataTable
            ' Percentile reference rows for the given sex from the "US" set; the loop later reads
            ' LENGTH_CM and P3 to P50 from them.
            tableTempForLength = objGrowthChartBLL.GetDefaultValueGC36WeightForLength(PtSex, "US")
            Dim colx As DataColumn
            ' This column gets a sequence number per reference row further down, and both the sort
            ' and the BMI lookup use that number.
            colx = New DataColumn("LENGTHCMDBL")
            colx.DataType = Type.GetType("System.Double")

            tableTempForLength.Columns.Add(colx)


            Dim intStartWT As Integer
            Dim intEndWT As Integer
            Dim intWTSpace As Integer
            Dim intStartLength As Integer
            Dim intEndLength As Integer
            Dim intLengthSpace As Integer

            Dim intIncrement As Integer
            Dim rowSelectedCWC As DataRow
            Dim intMinSelected As Integer
            Dim intminmaxresult As Integer

            ' These are the default Y-axis bounds, which patient BMI values can only widen, and a
            ' trendline is drawn at each whole unit between them.
            intStartWT = 10
            intEndWT = 21
            intWTSpace = 1
            intStartLength = 0
            intEndLength = 24
            intLengthSpace = 1
            intMinSelected = 0
            intminmaxresult = 0

            'Added on 20/11/2013
            If tableTempForBMI.Rows.Count > 0 Then
                Dim tableTempCWC As New DataTable
                Dim vMin As Object = New Object()

                ' Only nonzero BMIs count toward the minimum, so a zero row cannot pull the axis
                ' down. When there are none, vMin becomes Nothing and intMinSelected stays 0.
                If tableTempForBMI.Select("RoundWtVal <> 0", "").Count() > 0 Then
                    tableTempCWC = tableTempForBMI.Select("RoundWtVal <> 0", "").CopyToDataTable()
                    If tableTempCWC.Rows.Count > 0 Then
                        vMin = tableTempCWC.Compute("min(RoundWtVal)", String.Empty)
                    End If
                Else
                    vMin = Nothing
                End If

                If Not IsNothing(vMin) Then
                    intMinSelected = Convert.ToInt32(vMin)
                End If

                ' The maximum is taken over all rows, including zero ones.
                intminmaxresult = Convert.ToInt32(tableTempForBMI.Compute("max(RoundWtVal)", String.Empty))
            End If

            ' The start moves only for a nonzero minimum below 10. For a minimum of 7, 7/2 = 3.5,
            ' Convert.ToInt32 rounds it to the even 4, and 4*2-2 gives 6. For a minimum of 1, the
            ' result of -2 is clamped to 0.
            If intMinSelected < intStartWT And intMinSelected <> 0 Then
                intStartWT = (Convert.ToInt32((intMinSelected / 2)) * 2) - 2
                If intStartWT < 0 Then
                    intStartWT = 0
                End If
            End If

            ' For a maximum of 23, 11.5 rounds to 12, so the end becomes 26. For 22 it becomes 24.
            If intminmaxresult > intEndWT Then
                intEndWT = (Convert.ToInt32((intminmaxresult / 2)) * 2) + 2
            End If

            Dim iMinSelected, iMinmaxresult As Integer

            iMinSelected = 0
            iMinmaxresult = 0
            'Added on 20/11/2013
            If tableTempForBMI.Rows.Count > 0 Then
                Dim tableTempCWC As New DataTable
                Dim vMin As Object = New Object()

                ' RoundHtVal holds the same values as RoundWtVal, so this block finds the same
                ' minimum and maximum as the one above.
                If tableTempForBMI.Select("RoundHtVal <> 0", "").Count() > 0 Then
                    tableTempCWC = tableTempForBMI.Select("RoundHtVal <> 0", "").CopyToDataTable()
                    If tableTempCWC.Rows.Count > 0 Then
                        vMin = tableTempCWC.Compute("min(RoundHtVal)", String.Empty)
                    End If
                Else
                    vMin = Nothing
                End If

                If Not IsNothing(vMin) Then
                    iMinSelected = Convert.ToInt32(vMin)
                End If
                iMinmaxresult = Convert.ToInt32(tableTempForBMI.Compute("max(RoundHtVal)", String.Empty))

            End If

            If iMinSelected < intStartLength And iMinSelected <> 0 Then
                intStartLength = iMinSelected
                If intStartLength < 0 Then
                    intStartLength = 0
                End If
            End If

            If iMinmaxresult > intEndLength Then
                intEndLength = iMinmaxresult
            End If


            ' Reference rows are numbered in table order, starting at the Y minimum. With a start
            ' of 10, they get 10, 11, 12 and so on, so the row order returned by the reference
            ' query decides which category each BMI lands in.
            intIncrement = intStartWT

            For Each rowSelectedCWC In tableTempForLength.Rows
                rowSelectedCWC.Item("LENGTHCMDBL") = intIncrement
                intIncrement = intIncrement + 1
            Next

            Dim intLastLength As Integer
            intLastLength = -1
            Dim strXML, strTrendlines As String
            strXML = ""
            strTrendlines = ""

            Dim strsbWT3, strsbWT5, strsbWT10, strsbWT25, strsbWT50, strsbWT75, strsbWT90, strsbWT95, strsbWT97 As New System.Text.StringBuilder
            Dim strsbRatio As New System.Text.StringBuilder
            Dim strCaption, strLineColor, strLineThickAnchorColorBMI As String

            ' Any sex value other than "M" takes the female caption and colours.
            If PtSex = "M" Then
                strCaption = "Male:"
                strLineColor = "#3399FF"
                strLineThickAnchorColorBMI = "#A60053"
            Else
                strCaption = "Female:"
                strLineColor = "#EF74EF"
                strLineThickAnchorColorBMI = "#61D549"
            End If

            strCaption = strCaption & " BIRTH TO 24 MONTHS GROWTH CHART"


            strXML = "<graph palette='1' caption='" & strCaption & "' subCaption='Body Mass Index Chart'  showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='BMI (kg/m2)' xaxisname='Age' "
            'Changes for yAxisMinValue and yAxisMaxValue

            strXML = strXML & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            strXML = strXML & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "

            strXML = strXML & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            strXML = strXML & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            strXML = strXML & "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            ' The widened Y range goes into the axis bounds so the patient series and trendlines
            ' fit on the canvas.
            strXML = strXML & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & intStartWT & "' yAxisMaxValue='" & intEndWT & "' showOnTop='0' >"


            strXML = strXML & "<categories>"


            ' Each builder opens its dataset here and receives exactly one set per category in the
            ' loop below. The percentile curves have an empty seriesName, so only the BMI series
            ' is named in the legend.
            strsbWT3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>>")
            strsbWT5.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>>")
            strsbWT10.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strsbWT25.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strsbWT50.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            strsbRatio.AppendLine("<dataset seriesName='BMI' renderAs='Line' color='" & strLineThickAnchorColorBMI & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineThickAnchorColorBMI & "' anchorRadius='2' anchorBorderThickness='2'>")


            Dim rowtempResultCWC As Object

            ' Rows are sorted by their sequence number into a copy. If the reference table is
            ' empty, CopyToDataTable throws and the method returns an empty string.
            For Each rowtempResultCWC In tableTempForLength.Select("", "LENGTHCMDBL").CopyToDataTable().Rows

                ' intLastLength starts at -1, so the first row always passes. A row is skipped
                ' only when its rounded number repeats the previous one, and because the category
                ' and every set are added together in this block, all datasets keep the same
                ' length as the categories.
                If intLastLength <> Val(Format(Val(rowtempResultCWC("LENGTHCMDBL")), "00#")) Then
                    ' The label is LENGTH_CM rounded to a whole number, so 45.6 becomes "046" and
                    ' then 46.
                    strXML = strXML & "<category Label='" & Val(Format(Val(rowtempResultCWC("LENGTH_CM")), "00#")) & "' Thickness='1' color='FF4747' dashed='0'/>"
                    ' The percentile values that follow pass through Val of their text, so an
                    ' empty or null cell plots as 0 rather than as a gap.
                    strXML = strXML & "<vLine linePosition='0'  color='" & strLineColor & "' Thickness='1'/>"
                    '3
                    strsbWT3.AppendLine("<set value='" & Val(rowtempResultCWC("P3").ToString) & "' />")
                    '5
                    strsbWT5.AppendLine("<set value='" & Val(rowtempResultCWC("P5").ToString) & "' />")
                    '10
                    strsbWT10.AppendLine("<set value='" & Val(rowtempResultCWC("P10").ToString) & "' />")
                    '25
                    strsbWT25.AppendLine("<set value='" & Val(rowtempResultCWC("P25").ToString) & "' />")
                    '50
                    strsbWT50.AppendLine("<set value='" & Val(rowtempResultCWC("P50").ToString) & "' />")

                    Dim rowSelectedBMI As DataRow
                    ' The patient row whose rounded BMI equals this row's sequence number is
                    ' chosen, and only the first match is used. The reference row numbered 16
                    ' therefore picks up a patient BMI of 16.
                    rowSelectedBMI = tableTempForBMI.Select("RoundHtVal=" & Val(Format(Val(rowtempResultCWC("LENGTHCMDBL")), "00#")), "").FirstOrDefault
                    ' When there is no match or the BMI is zero, an empty value is written so the
                    ' BMI series still has one set per category, and connectNullData on the graph
                    ' joins across such gaps.
                    If Not IsNothing(rowSelectedBMI) Then
                        If Val(rowSelectedBMI.Item("RoundHtVal")) = 0 Then
                            strsbRatio.AppendLine("<set value='' />")
                        Else
                            strsbRatio.AppendLine("<set value='" & rowSelectedBMI.Item("RoundHtVal") & "' />")
                        End If
                    Else
                        strsbRatio.AppendLine("<set value='' />")
                    End If


                    ' This stores the rounded number so that the next row can be compared for a
                    ' repeat.
                    intLastLength = Val(Format(Val(rowtempResultCWC("LENGTHCMDBL")), "00#"))
                End If
            Next rowtempResultCWC


            strXML = strXML & "</categories>"


            ' Each dataset is closed before it is appended, and each one follows the categories in
            ' the order P3, P5, P10, P25, P50 and then the patient BMI series.
            strsbWT3.AppendLine("</dataset>")
            strsbWT5.AppendLine("</dataset>")
            strsbWT10.AppendLine("</dataset>")
            strsbWT25.AppendLine("</dataset>")
            strsbWT50.AppendLine("</dataset>")
            strsbRatio.AppendLine("</dataset>")
            strXML = strXML & strsbWT3.ToString
            strXML = strXML & strsbWT5.ToString
            strXML = strXML & strsbWT10.ToString
            strXML = strXML & strsbWT25.ToString
            strXML = strXML & strsbWT50.ToString
            strXML = strXML & strsbRatio.ToString

            'trendlines..
            strTrendlines = "  <trendlines>"

            ' One pair of lines is written per whole number from the Y minimum to the Y maximum.
            ' The default range of 10 to 21 gives 12 values and 24 line elements.
            For intRowIncrement = intStartWT To intEndWT Step intWTSpace
                strTrendlines = strTrendlines & "<line displayvalue='" & intRowIncrement & "' startvalue='" & intRowIncrement & "' color='" & strLineColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                ' The second line of each pair repeats the first but sets valueonright, so each
                ' gridline value is labelled on both sides of the canvas.
                strTrendlines = strTrendlines & "<line displayvalue='" & intRowIncrement & "'  startvalue='" & intRowIncrement & "' color='" & strLineColor & "' showOnTop='0' Thickness='1' isTrendZone='1' valueonright='1' showbelow='1' />"
            Next

            strTrendlines = strTrendlines & "</trendlines>"

            strXML = strXML & strTrendlines

            Dim strAnimationXY As String
            strAnimationXY = ""
            ' The canvas is scaled in on both axes and the trendlines are scaled in vertically,
            ' each over a duration of 5 starting from 0.
            strAnimationXY = "<styles>"
            strAnimationXY = strAnimationXY & "<definition>"
            strAnimationXY = strAnimationXY & "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            strAnimationXY = strAnimationXY & "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            strAnimationXY = strAnimationXY & "</definition>"
            strAnimationXY = strAnimationXY & "<application>"
            strAnimationXY = strAnimationXY & "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            strAnimationXY = strAnimationXY & "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            strAnimationXY = strAnimationXY & "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            strAnimationXY = strAnimationXY & "</application>"
            strAnimationXY = strAnimationXY & "</styles>"

            strXML = strXML & strAnimationXY


            strXML = strXML & "</graph>"

            ' The result is a single graph element with categories, datasets, trendlines and
            ' styles in that order.
            Return strXML

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' current request. The empty return value is the only failure signal that callers
            ' receive.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
#End Region

End Class
