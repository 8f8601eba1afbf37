' Builds the chart XML string for a child's body-mass-index-for-age growth chart, drawing the
' patient's BMI readings over reference percentile curves. DrawBMI2To20_IN reads the birth date
' and BMI readings through GrowthChartBLL and reduces them to one value per whole year of age. It
' widens the BMI axis to fit those values, then walks the reference percentile rows to emit
' categories, one dataset per percentile and the patient series. Type "US" covers ages 2 to 20 and
' keeps only whole-year reference rows. Type "IN" covers ages 5 to 18, uses every reference row
' and drops some percentile curves by sex. Any exception is logged and yields an empty string.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports System.Web
Imports System.Data
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain.Enums
Imports System.Linq
Imports System.Reflection

Partial Public Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region "Drawing Graph Code"



    ''' <summary>
    ''' PtSex "M" selects the male colours and caption; any other value gets the female ones. Type
    ''' "IN" changes the age range, gridline step, labels and percentile set. Any other Type follows
    ''' the US branches, but the P85 and P97 datasets are opened only when Type is exactly "US".
    ''' </summary>
    Public Shared Function DrawBMI2To20_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String
        Dim GenFunction As New GenFunction
        Dim Xml As String = ""
        Try
            Dim cls As New GrowthChartBLL
            Dim dtPatientDOBAndSex As New DataTable
            Dim DOB As DateTime = Nothing
            Dim dt As New DataTable
            ' Readings are fetched only when this table has a row; otherwise dt stays an empty
            ' table and every yearly value below becomes 0. The readings call always passes "US",
            ' whatever Type is.
            dtPatientDOBAndSex = cls.GetPatientDOBAndSex(Ptno)
            If Not dtPatientDOBAndSex Is Nothing Then
                If dtPatientDOBAndSex.Rows.Count > 0 Then
                    ' PtDob is parsed with the day-first pattern dd/MM/yyyy; only its year is used
                    ' below.
                    GenFunction.ConvertToDate(dtPatientDOBAndSex.Rows(0).Item("PtDob"), DOB, "dd/MM/yyyy")
                    dt = cls.GetPatient2To20BMI(Ptno, dtPatientDOBAndSex, "US")
                End If
            End If

            ' AgeYr is the reading's year minus the birth year, a calendar-year difference rather
            ' than an exact age. For example, a child born in the last month of one year and
            ' measured in the first month of the next gets AgeYr 1.
            Dim ValColumn As New DataColumn("AgeYr")
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    ValColumn.DataType = System.Type.GetType("System.Double")
                    dt.Columns.Add(ValColumn)
                    For Each dr As DataRow In dt.Rows
                        dr.Item("AgeYr") = Val(dr.Item("yr")) - DOB.Year
                    Next
                End If
            End If

            ' dtHt holds one row per whole year of age, from AgeFrom to AgeTo. AgeMosDbl carries
            ' that year and Val carries the BMI, or 0 when no reading exists for the year.
            Dim dtHt As New DataTable
            Dim AgeMosDblColumn As New DataColumn("AgeMosDbl")
            Dim ValColumnNew As New DataColumn("Val")

            AgeMosDblColumn.DataType = System.Type.GetType("System.Double")
            ValColumnNew.DataType = System.Type.GetType("System.Double")
            dtHt.Columns.Add(AgeMosDblColumn)
            dtHt.Columns.Add(ValColumnNew)
            Dim cnt As Integer
            Dim AgeFrom As Integer = 2
            Dim AgeTo As Integer = 20
            ' These bounds also limit which patient values can ever be plotted, because the
            ' per-category lookup below searches only dtHt.
            If Type = "IN" Then
                AgeFrom = 5
                AgeTo = 18
            End If
            For cnt = AgeFrom To AgeTo
                Dim dr As DataRow
                dr = dtHt.NewRow()
                dr.Item("AgeMosDbl") = cnt
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        ' When several readings share an AgeYr, only the first row that Select
                        ' returns is used and the rest are ignored.
                        Dim drReading As DataRow = dt.Select("AgeYr =" & cnt, "").FirstOrDefault
                        If Not IsNothing(drReading) Then
                            dr.Item("Val") = Val(drReading.Item("BMI"))
                        Else
                            dr.Item("Val") = 0
                        End If
                    Else
                        dr.Item("Val") = 0
                    End If
                Else
                    dr.Item("Val") = 0
                End If
                dtHt.Rows.Add(dr)
            Next
            ' minVal is taken only over non-zero values, so years without a reading do not drag
            ' the axis down to 0. minVal stays 0 when there are no readings, and the axis test
            ' below treats 0 as "no minimum".
            Dim minVal As Integer = 0
            Dim maxVal As Integer = 0
            If dtHt.Rows.Count > 0 Then
                Dim dtMaxMin As New DataTable
                Dim objMin As Object = New Object()
                If dtHt.Select("val <> 0", "").Count > 0 Then
                    dtMaxMin = dtHt.Select("val <> 0", "").CopyToDataTable()
                    If dtMaxMin.Rows.Count > 0 Then
                        objMin = dtMaxMin.Compute("min(val)", String.Empty)
                    End If
                Else
                    objMin = Nothing
                End If
                If Not IsNothing(objMin) Then
                    ' Rounded down, so a lowest reading of 9.6 gives 9 and still lowers the
                    ' axis below it.
                    minVal = Convert.ToInt32(Math.Floor(CDbl(objMin)))
                End If
                ' maxVal is computed over all rows, zeros included, so with no readings it is 0
                ' and the top bound keeps its default. Ceiling pushes a reading of 36.2 up to 37,
                ' which then widens the axis.
                maxVal = Convert.ToInt32(Math.Ceiling(CDbl(dtHt.Compute("max(val)", String.Empty))))
            End If
            Dim dtp As New DataTable
            ' The row order of this reference table sets the left-to-right order of the categories
            ' and of every dataset.
            dtp = cls.GetDefaultValueGC2To20BMIForAge(PtSex, Type)
            ' Agegap holds the rounded AGEMOS of the last accepted row. It starts at -1 so the
            ' first row can never be taken as a duplicate.
            Dim Agegap As Integer = -1
            ' BMIAxisMin and BMIAxisMax are the y-axis (BMI) bounds, 10 to 36 by default. They are
            ' widened only when the patient's values fall outside that range.
            Dim BMIAxisMin As Integer = 10
            Dim BMIAxisMax As Integer = 36
            ' gap is the BMI step between gridline trendlines: every 2 units for US and every unit
            ' for IN.
            Dim gap As Integer = 2
            If Type = "IN" Then
                gap = 1
            End If

            If minVal < BMIAxisMin And minVal <> 0 Then
                ' Convert.ToInt32 rounds halves to even. For example, minVal 9 gives 4.5, which
                ' rounds to 4, then 8 - 2 = 6. minVal 7 gives 3.5, which rounds to 4, so it also
                ' ends at 6. The bound stays even and lands 2 or 3 below the lowest reading.
                BMIAxisMin = Convert.ToInt32(minVal / 2) * 2 - 2
                ' A very low reading can push the formula negative; minVal 1 gives ToInt32(0.5) =
                ' 0, then 0 - 2 = -2, which is clamped here to 0.
                If BMIAxisMin < 0 Then
                    BMIAxisMin = 0
                End If
            End If

            If maxVal > BMIAxisMax Then
                ' Rounds to an even number and adds a margin of 2 above, e.g. maxVal 37 gives
                ' ToInt32(18.5)=18, then 36+2=38. Both bounds therefore stay even, so a step of 2
                ' in the gridline loop lands exactly on BMIAxisMax.
                BMIAxisMax = Convert.ToInt32(maxVal / 2) * 2 + 2
            End If

            Dim strCat As String = ""
            Dim strTrendLine As String = ""

            Dim BuildPercentile3 As New StringBuilder
            Dim BuildPercentile10 As New StringBuilder
            Dim BuildPercentile25 As New StringBuilder
            Dim BuildPercentile50 As New StringBuilder
            Dim BuildPercentile75 As New StringBuilder
            Dim BuildPercentile85 As New StringBuilder
            Dim BuildPercentile90 As New StringBuilder
            Dim BuildPercentile95 As New StringBuilder
            Dim BuildPercentile97 As New StringBuilder
            Dim BuildPatientachieved As New StringBuilder
            Dim strSex As String = ""
            Dim ChartColor As String = ""
            Dim ChartLineColor As String = ""
            If PtSex = "M" Then
                strSex = "Male:"
                ChartColor = "#3399FF"
                ChartLineColor = "#A60053"
            Else
                strSex = "Female:"
                ChartColor = "#EF74EF"
                ChartLineColor = "#61D549"
            End If

            If Type = "IN" Then
                strSex = strSex & " 5 To 18 IAP GROWTH CHART"
            Else
                strSex = strSex & " 2 To 20 CDC US GROWTH CHART"
            End If
            ' The sex and chart-type caption goes inside a single-quoted attribute.
            ' connectNullData='1' lets the chart join a line across the empty set values written
            ' for missing points.
            strCat = "<graph palette='1' caption='" & strSex & "' subCaption='Body Mass Index Chart' showLegend='1' " & _
            " hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Body Mass Index' xaxisname='Age(Years)' "

            strCat = strCat & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF' " & _
            " showYAxisValues='0' connectNullData='1'"
            strCat = strCat & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            strCat = strCat & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            strCat = strCat & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            strCat = strCat & " numberSuffix=' kg/m' chartTopMargin='10' chartBottomMargin='10' " & _
                              " chartLeftMargin='10'  "

            ' The computed axis bounds go into yAxisMinValue and yAxisMaxValue. This is the only
            ' place they reach the chart, apart from the trendline loop.
            strCat = strCat & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1' " & _
                              " yAxisMinValue='" & BMIAxisMin & "' yAxisMaxValue='" & BMIAxisMax & "' showOnTop='0' >"

            strCat = strCat & "<categories>"
            ' Each dataset is opened here and closed after the loop. The percentile series have an
            ' empty seriesName and sit on axis 'S', while the patient series is named BMI and sits
            ' on axis 'P'.
            BuildPercentile3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            BuildPercentile10.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            BuildPercentile25.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            BuildPercentile50.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            BuildPercentile75.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            BuildPercentile90.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            BuildPercentile95.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            ' Only the US chart opens the 85th and 97th percentile datasets, and only the US path
            ' fills them in the loop.
            If Type = "US" Then
                BuildPercentile85.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
                BuildPercentile97.AppendLine("<dataset seriesName='' renderAs='Line' color='" & ChartColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & ChartColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If
            BuildPatientachieved.AppendLine("<dataset seriesName='BMI' renderAs='Line' color='" & ChartLineColor & "' showValues='0' parentYAxis='P' anchorBorderColor='" & ChartLineColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            ' Each accepted row adds exactly one category, one vLine and one set to every open
            ' dataset. The datasets therefore line up with the categories by position, so every
            ' branch must still append a set, even an empty one.
            For Each dr As Object In dtp.Rows
                ' For US, a row is kept only when its rounded AGEMOS is a multiple of 12. For
                ' example, 23.6 rounds to 24 and passes, while 30 fails. For IN, every row passes.
                If Type = "IN" Or Math.Round(Val(dr("AGEMOS"))) Mod 12 = 0 Then
                    ' For US, this drops a second row that rounds to the same month as the
                    ' previous one. For example, with 23.6 and then 24.4, both round to 24, so the
                    ' second is skipped because Agegap is already 24. Math.Round rounds halves to
                    ' even, so 24.5 also gives 24.
                    If Type = "IN" Or Not (Agegap = Math.Round(Val(dr("AGEMOS")))) Then
                        If Type = "IN" Then
                            ' The IN label is AGEMOS exactly as stored. The US label below is the
                            ' rounded month count divided by 12, so 24 becomes 2.
                            strCat = strCat & "<category Label='" & Val(dr("AGEMOS")) & "' thickness='1' color='FF4747' dashed='0'/>"
                        Else
                            strCat = strCat & "<category Label='" & Math.Round(Val(dr("AGEMOS"))) / 12 & "' thickness='1' color='FF4747' dashed='0'/>"
                        End If
                        strCat = strCat & "<vLine linePosition='0'  color='" & ChartColor & "' Thickness='1'/>"

                        ' A DBNull or empty percentile writes an empty set rather than skipping
                        ' the row, which keeps the dataset aligned with the categories.
                        If Not IsDBNull(dr("P3")) Then
                            If Not String.IsNullOrEmpty(dr("P3")) Then
                                BuildPercentile3.AppendLine("<set value='" & Val(dr("P3")) & "' />")
                            Else
                                BuildPercentile3.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile3.AppendLine("<set value='' />")
                        End If
                        If Not IsDBNull(dr("P10")) Then
                            If Not String.IsNullOrEmpty(dr("P10")) Then
                                BuildPercentile10.AppendLine("<set value='" & Val(dr("P10")) & "' />")
                            Else
                                BuildPercentile10.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile10.AppendLine("<set value='' />")
                        End If

                        If Not IsDBNull(dr("P25")) Then
                            If Not String.IsNullOrEmpty(dr("P25")) Then
                                BuildPercentile25.AppendLine("<set value='" & Val(dr("P25")) & "' />")
                            Else
                                BuildPercentile25.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile25.AppendLine("<set value='' />")
                        End If
                        If Not IsDBNull(dr("P50")) Then
                            If Not String.IsNullOrEmpty(dr("P50")) Then
                                BuildPercentile50.AppendLine("<set value='" & Val(dr("P50")) & "' />")
                            Else
                                BuildPercentile50.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile50.AppendLine("<set value='' />")
                        End If
                        If Not IsDBNull(dr("P75")) Then
                            If Not String.IsNullOrEmpty(dr("P75")) Then
                                BuildPercentile75.AppendLine("<set value='" & Val(dr("P75")) & "' />")
                            Else
                                BuildPercentile75.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile75.AppendLine("<set value='' />")
                        End If
                        If Not IsDBNull(dr("P90")) Then
                            If Not String.IsNullOrEmpty(dr("P90")) Then
                                BuildPercentile90.AppendLine("<set value='" & Val(dr("P90")) & "' />")
                            Else
                                BuildPercentile90.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile90.AppendLine("<set value='' />")
                        End If
                        If Not IsDBNull(dr("P95")) Then
                            If Not String.IsNullOrEmpty(dr("P95")) Then
                                BuildPercentile95.AppendLine("<set value='" & Val(dr("P95")) & "' />")
                            Else
                                BuildPercentile95.AppendLine("<set value='' />")
                            End If
                        Else
                            BuildPercentile95.AppendLine("<set value='' />")
                        End If

                        ' The P85 and P97 columns are read only on the US path, so the IN
                        ' reference table is never asked for them.
                        If Type = "US" Then
                            If Not IsDBNull(dr("P85")) Then
                                If Not String.IsNullOrEmpty(dr("P85")) Then
                                    BuildPercentile85.AppendLine("<set value='" & Val(dr("P85")) & "' />")
                                Else
                                    BuildPercentile85.AppendLine("<set value='' />")
                                End If
                            Else
                                BuildPercentile85.AppendLine("<set value='' />")
                            End If

                            If Not IsDBNull(dr("P97")) Then
                                If Not String.IsNullOrEmpty(dr("P97")) Then
                                    BuildPercentile97.AppendLine("<set value='" & Val(dr("P97")) & "' />")
                                Else
                                    BuildPercentile97.AppendLine("<set value='' />")
                                End If
                            Else
                                BuildPercentile97.AppendLine("<set value='' />")
                            End If
                        End If

                        ' The patient value is matched by whole year. IN looks up AGEMOS itself,
                        ' so it finds a row only when AGEMOS equals a whole age from 5 to 18. US
                        ' divides the rounded months by 12, so 120 looks up age 10.
                        Dim PtRecords As DataRow
                        If Type = "IN" Then
                            PtRecords = dtHt.Select("AgeMosDbl=" & Val(dr("AGEMOS")), "").FirstOrDefault
                        Else
                            PtRecords = dtHt.Select("AgeMosDbl=" & Math.Round(Val(dr("AGEMOS"))) / 12, "").FirstOrDefault
                        End If

                        ' A missing row or a zero value writes an empty set, so years with no
                        ' reading leave a gap that connectNullData bridges.
                        If Not PtRecords Is Nothing AndAlso Val(PtRecords("val")) > 0 Then
                            BuildPatientachieved.AppendLine("<set value='" & PtRecords("val") & "' />")
                        Else
                            BuildPatientachieved.AppendLine("<set value='' />")
                        End If

                        ' The accepted rounded age is recorded so the next row can be checked for
                        ' a duplicate.
                        Agegap = CInt(Math.Round(Val(dr("AGEMOS"))))
                    End If
                End If
            Next


            strCat = strCat & "</categories>"

            BuildPercentile3.AppendLine("</dataset>")
            BuildPercentile10.AppendLine("</dataset>")
            BuildPercentile25.AppendLine("</dataset>")
            BuildPercentile50.AppendLine("</dataset>")
            BuildPercentile75.AppendLine("</dataset>")
            BuildPercentile90.AppendLine("</dataset>")
            BuildPercentile95.AppendLine("</dataset>")
            If Type = "US" Then
                BuildPercentile85.AppendLine("</dataset>")
                BuildPercentile97.AppendLine("</dataset>")
            End If

            BuildPatientachieved.AppendLine("</dataset>")

            ' Datasets are appended in a fixed order, with the patient series last.
            strCat = strCat & BuildPercentile3.ToString()
            strCat = strCat & BuildPercentile10.ToString()
            strCat = strCat & BuildPercentile25.ToString()
            strCat = strCat & BuildPercentile50.ToString()
            ' For IN, the male chart leaves out the 75th and 95th percentiles. Those builders were
            ' still filled in the loop but are simply not appended.
            If Type = "IN" AndAlso PtSex = "M" Then

            Else
                strCat = strCat & BuildPercentile75.ToString()
                strCat = strCat & BuildPercentile95.ToString()
            End If
            ' For IN, the female chart leaves out the 90th percentile.
            If Type = "IN" AndAlso PtSex = "F" Then

            Else
                strCat = strCat & BuildPercentile90.ToString()
            End If
            ' For IN these builders were never filled, so appending them adds nothing.
            strCat = strCat & BuildPercentile85.ToString()
            strCat = strCat & BuildPercentile97.ToString()
            strCat = strCat & BuildPatientachieved.ToString()

            strTrendLine = "  <trendlines>"

            ' With the default US bounds, 10 to 36 in steps of 2 gives 14 values; IN, stepping by
            ' 1, gives 27. Each value writes two line elements at the same startvalue, and the
            ' second carries valueonright='1'.
            For i As Integer = BMIAxisMin To BMIAxisMax Step gap
                strTrendLine = strTrendLine & "<line  startvalue='" & i & "' color='" & ChartColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                strTrendLine = strTrendLine & "<line  startvalue='" & i & "' color='" & ChartColor & "' showOnTop='0' Thickness='1'  isTrendZone='1' valueonright='1' showbelow='1' />"
            Next

            strTrendLine = strTrendLine & "  </trendlines>"
            strCat = strCat & strTrendLine

            ' The styles animate the canvas along both axes and the trendlines along the y axis.
            Dim xml_Style As String = ""
            xml_Style = "<styles>"
            xml_Style += "<definition>"
            xml_Style += "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            xml_Style += "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            xml_Style += "</definition>"
            xml_Style += "<application>"
            xml_Style += "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            xml_Style += "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            xml_Style += "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            xml_Style += "</application>"
            xml_Style += "</styles>"

            strCat = strCat & xml_Style

            strCat = strCat & "</graph>"

            Xml = strCat

        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request, so this handler depends on being
            ' called while a web request is in progress.
            GenFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
        ' On success this is the complete graph document built in strCat.
        Return Xml
    End Function

#End Region

End Class
