#Region "Imports"
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Math
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text

#End Region
Partial Public Class EMR_GrowthChart
    Inherits System.Web.UI.Page
#Region "Growth GraphC36Height"

    ''' <summary>
    ''' Builds the chart XML for one patient: reference percentile curves by month, with the
    ''' patient's recorded heights drawn as a separate line over them. The patient's date of birth
    ''' comes from a data-access call. Any exception is logged and turns into an empty string, so
    ''' callers must treat "" as "no chart".
    ''' </summary>
    Public Shared Function DrawGC36Height(ByVal Ptno As String, ByVal PtSex As String) As String
        Dim GF As New GenFunction
        Try
            Dim objGrowthBLL As New GrowthChartBLL
            Dim dtPt As New DataTable
            Dim ptdob As New Date

            ' Only the first row is read, so a patient number that returns no rows makes Rows(0)
            ' throw, and the catch block returns "".
            dtPt = objGrowthBLL.GetPatientDOBAndSex(Ptno)
            ' ptdob is handed to the converter with the dd/MM/yyyy pattern, and the month
            ' arithmetic below reads it as the parsed date of birth.
            GF.ConvertToDate(dtPt.Rows(0).Item("PtDob"), ptdob, "dd/MM/yyyy")

            Dim dtPtHT As DataTable
            dtPtHT = New DataTable
            dtPtHT = objGrowthBLL.GetPatient36Height(Ptno)
            'On day of pt measurement
            'dirty method
            Dim colAgeMthHt As DataColumn

            ' The Double column holds each measurement's age in whole months, so the 0 to 36
            ' lookup below can match it numerically.
            colAgeMthHt = New DataColumn("AgeMnth")
            colAgeMthHt.DataType = System.Type.GetType("System.Double")
            dtPtHT.Columns.Add(colAgeMthHt)
            Dim dRowPt As DataRow, ptMth As New DateTime
            For Each dRowPt In dtPtHT.Rows
                ' Rows carry only a month and a year, so day 28 is fixed to give a valid date in
                ' every month, February included.
                GF.ConvertToDate(28 & "/" & dRowPt("mon") & "/" & dRowPt("yr"), ptMth, "dd/MM/yyyy")
                ' Whole months from birth to the 28th of the measurement month, for example birth
                ' 30/01/2020 and measurement 03/2021 gives (1*12)+3-1 = 14.
                Dim ptAge As Integer = (((ptMth.Year - ptdob.Year) * 12) + ptMth.Month - ptdob.Month)
                ' Because ptMth.Day is always 28, only births on the 29th to 31st lose a month, so
                ' the example above becomes 13.
                If ptdob.Day > ptMth.Day Then
                    dRowPt("AgeMnth") = ptAge - 1
                Else
                    dRowPt("AgeMnth") = ptAge
                End If

            Next

            'for blank data testing
            Dim dtPtGGTemp As New DataTable
            Dim colAgeMosDouble As New DataColumn("AgeMosDbl")
            Dim c1Val As New DataColumn("Val")

            colAgeMosDouble.DataType = System.Type.GetType("System.Double")
            c1Val.DataType = System.Type.GetType("System.Double")
            dtPtGGTemp.Columns.Add(colAgeMosDouble)
            dtPtGGTemp.Columns.Add(c1Val)
            Dim i As Integer
            ' One row per month from 0 to 36 inclusive gives 37 rows, whether or not a measurement
            ' exists for that month.
            For i = 0 To 36
                Dim drmem As DataRow
                drmem = dtPtGGTemp.NewRow
                drmem("AgeMosDbl") = i

                Dim drow As DataRow
                ' When two measurements fall in the same month, only the first row Select returns
                ' is used. Ages outside 0 to 36 are never picked up.
                drow = dtPtHT.Select("AgeMnth =" & i, "").FirstOrDefault

                If Not IsNothing(drow) Then
                    ' Val turns the height into a Double, and a month with no measurement stores
                    ' 0. Later steps read 0 as "no data".
                    drmem("Val") = Val(drow.Item("height"))
                Else
                    drmem("Val") = 0
                End If

                dtPtGGTemp.Rows.Add(drmem)
            Next
            Dim minY As Int32 = 0, maxY As Int32 = 0

            If dtPtGGTemp.Rows.Count > 0 Then
                Dim dtMinY As New DataTable
                Dim objMinY As New Object

                ' Zeros are the placeholders for missing months, so the minimum is taken over
                ' non-zero heights only. With no heights at all, minY stays 0.
                If dtPtGGTemp.Select("val <> 0", "").Count > 0 Then
                    dtMinY = dtPtGGTemp.Select("val <> 0", "").CopyToDataTable
                    If dtMinY.Rows.Count > 0 Then
                        objMinY = dtMinY.Compute("min(val)", String.Empty)
                    End If
                Else
                    objMinY = Nothing
                End If
                If Not IsNothing(objMinY) Then
                    minY = Convert.ToInt32(objMinY)
                End If
                ' The maximum includes the zero placeholders, so it is 0 when there are no
                ' heights.
                maxY = Convert.ToInt32(dtPtGGTemp.Compute("max(val)", String.Empty))
            End If

            Dim dtDefaultValue As New DataTable
            ' Gives the reference table for this sex and the "US" argument, with an AgeMos column
            ' and percentile columns P3 to P97.
            dtDefaultValue = objGrowthBLL.GetDefaultValueGC36Height(PtSex, "US")
            Dim colAgeMosDouble1 As New DataColumn("AgeMosDbl")
            colAgeMosDouble1.DataType = System.Type.GetType("System.Double")
            dtDefaultValue.Columns.Add(colAgeMosDouble1)
            ' By default the Y axis runs from 45 to 95 cm with 5 cm steps. It widens only when the
            ' patient's data falls outside that range.
            Dim minY1 As Int32 = 45, maxY1 As Int32 = 95
            Dim YInter As Integer = 5
            If minY < minY1 And minY <> 0 Then
                ' Convert.ToInt32 rounds half to even. For example, minY 43 gives 43/5 = 8.6,
                ' which rounds to 9, so the minimum becomes 45-5 = 40. The result is clamped at 0.
                minY1 = Convert.ToInt32(minY / YInter) * YInter - YInter
                If (minY1) < 0 Then
                    minY1 = 0
                End If
            End If
            If maxY > maxY1 Then
                ' For example, maxY 97 gives 19.4, which rounds to 19, so the maximum becomes 95+5
                ' = 100. maxY 98 gives 19.6, which rounds to 20, so it becomes 105. Both bounds
                ' stay multiples of 5, which the gridline loop relies on.
                maxY1 = Convert.ToInt32(maxY / YInter) * YInter + YInter
            End If


            Dim dwDfHt As DataRow
            For Each dwDfHt In dtDefaultValue.Rows
                ' Copying AgeMos into a Double column makes the sort on AgeMosDbl below numeric,
                ' whatever type AgeMos has.
                dwDfHt("AgeMosDbl") = Val(dwDfHt("AgeMos"))
            Next

            ' Holds the last whole month written, so reference rows that round to the same month
            ' add no second category or point.
            Dim prevAge As Integer = -1
            Dim strXML = "", strTrendLine = ""



            Dim newset3cm As New StringBuilder
            Dim newset5cm As New StringBuilder
            Dim newset10cm As New StringBuilder
            Dim newset25cm As New StringBuilder
            Dim newset50cm As New StringBuilder
            Dim newset75cm As New StringBuilder
            Dim newset90cm As New StringBuilder
            Dim newset95cm As New StringBuilder
            Dim newset97cm As New StringBuilder
            Dim vlHt As New StringBuilder


            Dim strCaption As String
            Dim strLineColor As String
            Dim strHeightColor As String
            ' Any value other than "M" (empty included) gets the female caption and colours.
            If PtSex = "M" Then
                strCaption = "Male:"
                strLineColor = "#3399FF"
                strHeightColor = "#A60053"
            Else
                strCaption = "Female:"
                strLineColor = "#EF74EF"
                strHeightColor = "#61D549"
            End If

            strCaption = strCaption & " BIRTH TO 24 MONTHS GROWTH CHART"

            'Start Height
            strXML = "<graph palette='1' caption='" & strCaption & "' subCaption='Height For Age Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Height(cm)' xaxisname='Age(Months)' "
            strXML = strXML & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            strXML = strXML & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            strXML = strXML & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            strXML = strXML & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            strXML = strXML & " chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            strXML = strXML & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1' yAxisMinValue='" & minY1 & "' yAxisMaxValue='" & maxY1 & "' showOnTop='0' >"
            strXML = strXML & "<categories>"


            'Line Dataset 3cm
            newset3cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")

            'Line Dataset 5cm
            newset5cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")

            'Line Dataset 10cm
            newset10cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")

            'Line Dataset 25cm
            newset25cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")

            'Line Dataset 50cm
            newset50cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")

            ' The 75th to 97th percentile series are opened only if some reference row has that
            ' column. Otherwise their builders stay empty, and the later ToString <> "" checks
            ' leave them out of the XML entirely.
            If (dtDefaultValue.Select("P75 is not null", "AgeMosDbl").Length > 0) Then
                'Line Dataset 75cm
                newset75cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If

            If (dtDefaultValue.Select("P90 is not null", "AgeMosDbl").Length > 0) Then
                'Line Dataset 90cm
                newset90cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If

            If (dtDefaultValue.Select("P95 is not null", "AgeMosDbl").Length > 0) Then
                'Line Dataset 95cm
                newset95cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If

            If (dtDefaultValue.Select("P97 is not null", "AgeMosDbl").Length > 0) Then
                'Line Dataset 97cm
                newset97cm.AppendLine("<dataset seriesName='' renderAs='Line' color='" & strLineColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strLineColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If

            'Visit Line Height
            vlHt.AppendLine("<dataset seriesName='Height' renderAs='Line' color='" & strHeightColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & strHeightColor & "' anchorRadius='2' anchorBorderThickness='2'>")


            ' Walks the reference rows in age order. Format with "0#" followed by Val rounds each
            ' age to a whole month, which becomes the category and the key for the patient lookup.
            For Each drVal In dtDefaultValue.Select("", "AgeMosDbl").CopyToDataTable.Rows
                If prevAge <> Val(Format(Val(drVal("AGEMOSDBL")), "0#")) Then
                    'for first category BIRTH
                    If Val(Format(Val(drVal("AGEMOSDBL")), "0#")) = 0 Then
                        ' Month 0 is labelled "Birth", and every other month uses its number as
                        ' the label.
                        strXML = strXML & "<category Label='Birth' />"
                    Else
                        strXML = strXML & "<category Label='" & Val(Format(Val(drVal("AGEMOSDBL")), "0#")) & "'/>"
                    End If
                    ' One vertical line per category gives the month grid.
                    strXML = strXML & "<vLine linePosition='0'  color='" & strLineColor & "' Thickness='1'/>"
                    ' Val of an empty string is 0, so a missing P3 to P50 value plots as 0, while
                    ' P75 to P97 are skipped when empty.
                    newset3cm.AppendLine("<set value='" & Val(drVal("P3").ToString) & "' />")
                    newset5cm.AppendLine("<set value='" & Val(drVal("P5").ToString) & "' />")
                    newset10cm.AppendLine("<set value='" & Val(drVal("P10").ToString) & "' />")
                    newset25cm.AppendLine("<set value='" & Val(drVal("P25").ToString) & "' />")
                    newset50cm.AppendLine("<set value='" & Val(drVal("P50").ToString) & "' />")
                    ' Skipping empty values means these series can have fewer points than there
                    ' are categories.
                    If drVal("P75").ToString() <> "" Then
                        newset75cm.AppendLine("<set value='" & Val(drVal("P75").ToString) & "' />")
                    End If
                    If drVal("P90").ToString() <> "" Then
                        newset90cm.AppendLine("<set value='" & Val(drVal("P90").ToString) & "' />")
                    End If
                    If drVal("P95").ToString() <> "" Then
                        newset95cm.AppendLine("<set value='" & Val(drVal("P95").ToString) & "' />")
                    End If
                    If drVal("P97").ToString() <> "" Then
                        newset97cm.AppendLine("<set value='" & Val(drVal("P97").ToString) & "' />")
                    End If
                    Dim drValueGG As DataRow
                    ' Finds the temp row for the same month, which is how the patient's heights
                    ' line up with the reference categories.
                    drValueGG = dtPtGGTemp.Select("AgeMosDbl=" & Val(Format(Val(drVal("AGEMOSDBL")), "0#")), "").FirstOrDefault
                    ' A zero height is written as an empty value so the point is left unplotted.
                    ' connectNullData='1' on the graph tag joins the line across these gaps.
                    If Val(drValueGG("val")) = 0 Then vlHt.AppendLine("<set value='' />") Else vlHt.AppendLine("<set value='" & drValueGG("val") & "' />")
                    ' Updated only when a new month is emitted, which is enough to drop repeats
                    ' because the rows are sorted.
                    prevAge = Val(Format(Val(drVal("AGEMOSDBL")), "0#"))
                End If
            Next
            strXML = strXML & "</categories>"
            ' Every dataset opened above is closed here. The optional ones are closed only if
            ' their opening tag was written.
            newset3cm.AppendLine("</dataset>")
            newset5cm.AppendLine("</dataset>")
            newset10cm.AppendLine("</dataset>")
            newset25cm.AppendLine("</dataset>")
            newset50cm.AppendLine("</dataset>")
            If newset75cm.ToString() <> "" Then
                newset75cm.AppendLine("</dataset>")
            End If
            If newset90cm.ToString() <> "" Then
                newset90cm.AppendLine("</dataset>")
            End If
            If newset95cm.ToString() <> "" Then
                newset95cm.AppendLine("</dataset>")
            End If
            If newset97cm.ToString() <> "" Then
                newset97cm.AppendLine("</dataset>")
            End If
            vlHt.AppendLine("</dataset>")

            ' The percentile lines are added lowest first, and the patient's height line goes
            ' last.
            strXML = strXML & newset3cm.ToString
            strXML = strXML & newset5cm.ToString
            strXML = strXML & newset10cm.ToString
            strXML = strXML & newset25cm.ToString
            strXML = strXML & newset50cm.ToString
            If newset75cm.ToString() <> "" Then
                strXML = strXML & newset75cm.ToString
            End If
            If newset90cm.ToString() <> "" Then
                strXML = strXML & newset90cm.ToString
            End If
            If newset95cm.ToString() <> "" Then
                strXML = strXML & newset95cm.ToString
            End If
            If newset97cm.ToString() <> "" Then
                strXML = strXML & newset97cm.ToString
            End If
            strXML = strXML & vlHt.ToString


            'Horizontal trendline
            strTrendLine = "  <trendlines>"
            ' Gridlines run every 5 cm from the axis minimum to the maximum. For example, the
            ' default 45 to 95 gives 11 values.
            For yAxis As Integer = minY1 To maxY1 Step YInter
                strTrendLine = strTrendLine & "<line displayvalue='" & yAxis & " cm' startvalue='" & yAxis & "' color='" & strLineColor & "' showOnTop='0' thickness='1' isTrendZone='2'/>"
                ' Each value gets a second identical line with valueonright, so its cm label shows
                ' on both sides of the canvas.
                strTrendLine = strTrendLine & "<line displayvalue='" & yAxis & " cm' startvalue='" & yAxis & "' color='" & strLineColor & "' showOnTop='0' Thickness='1' isTrendZone='2' valueonright='1' showbelow='1' />"
            Next
            strTrendLine = strTrendLine & "</trendlines>"

            strXML = strXML & strTrendLine

            Dim strStyle3 As String = ""

            ' Animation styles scale the canvas and trendlines up from zero when the chart is
            ' drawn.
            strStyle3 = "<styles>"
            strStyle3 = strStyle3 & "<definition>"
            strStyle3 = strStyle3 & "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            strStyle3 = strStyle3 & "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            strStyle3 = strStyle3 & "</definition>"
            strStyle3 = strStyle3 & "<application>"
            strStyle3 = strStyle3 & "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            strStyle3 = strStyle3 & "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            strStyle3 = strStyle3 & "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            strStyle3 = strStyle3 & "</application>"
            strStyle3 = strStyle3 & "</styles>"
            strXML = strXML & strStyle3


            ' The graph tag is closed only after categories, datasets, trendlines and styles have
            ' been added, in that order.
            strXML = strXML & "</graph>"
            Return strXML

        Catch ex As Exception
            ' The log entry records the method name, the message and the request's raw URL taken
            ' from HttpContext.Current, so this needs a live request. The caller then receives an
            ' empty string.
            GF.AddToLogFile("Method : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
#End Region

End Class
