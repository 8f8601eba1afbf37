' Builds the XML definition for a head-circumference growth chart for one patient. It lays the
' patient's own measurements over reference percentile curves for the patient's sex. The date of
' birth is read first so that each measurement's month and year can become an age in whole months.
' Measurements are then placed on a month grid (0–36, or 0–60 when Type is "IN"), and that grid
' sets the y-axis range and the plotted patient series. Reference rows supply one category and one
' point per percentile line for each distinct whole month. Trend lines label every axis step in cm
' and inches, and any exception is logged and yields an empty string.
Imports System.Data
Imports System.IO
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.Services.WebService
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web.HttpServerUtility
Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Shared, so it reads no page instance state. Type "IN" selects the 60-month layout with
    ''' P1/P15/P85/P99 lines and no P10/P90. Any other value gives the 36-month layout with P10/P90.
    ''' PtSex "M" selects male styling, and every other value gets female styling.
    ''' </summary>
    Public Shared Function DrawGC36HeadCircum_IN(ByVal Ptno As String, ByVal PtSex As String, Optional ByVal Type As String = "US") As String

        Dim _GenFunction As New GenFunction

        Try

            Dim _GrowthChartBLL As New GrowthChartBLL()

            Dim _dtPtList As New DataTable
            ' If no patient row comes back, this stays at 1/1/0001, so every computed age becomes
            ' very large and no measurement lands on the month grid.
            Dim _PtDob As Date = Nothing

            _dtPtList = _GrowthChartBLL.GetPatientDOBAndSex(Ptno)
            If (Not _dtPtList Is Nothing) AndAlso (_dtPtList.Rows.Count > 0) Then
                ' PtDob is taken as text and parsed with a day/month/year pattern into _PtDob by
                ' reference.
                _GenFunction.ConvertToDate(CStr(_dtPtList.Rows(0)("PtDob")), _PtDob, "dd/MM/yyyy")
            End If

            Dim _dtPtHC As New DataTable
            _dtPtHC = _GrowthChartBLL.GetPatient36HeadCirc(Ptno)
            Dim _col As DataColumn
            _col = New DataColumn("AgeMnth")
            _col.DataType = System.Type.GetType("System.Double")
            ' AgeMnth is a Double column so that the Select filters below compare numbers, not
            ' text.
            _dtPtHC.Columns.Add(_col)
            If (Not _dtPtHC Is Nothing) AndAlso (_dtPtHC.Rows.Count > 0) Then
                For Each _row As DataRow In _dtPtHC.Rows
                    Dim _PtDt As Date
                    ' Measurements carry only a month and a year, so day 28 (which exists in every
                    ' month) stands in for the day. Age in months is the year difference times 12
                    ' plus the month difference. Example: born 30/01/2020, measured mon=3 yr=2021
                    ' gives 12+3−1=14, and since 30>28 it becomes 13.
                    _GenFunction.ConvertToDate(28 & "/" & _row("mon") & "/" & _row("yr"), _PtDt, "dd/MM/yyyy")
                    Dim _Age As Integer = (((_PtDt.Year - _PtDob.Year) * 12) + _PtDt.Month - _PtDob.Month)
                    ' Because the measurement day is always 28, only birth days 29–31 take a month
                    ' off, since those months are not yet complete.
                    If _PtDob.Day > _PtDt.Day Then
                        _row("AgeMnth") = _Age - 1
                    Else
                        _row("AgeMnth") = _Age
                    End If
                Next
            End If

            ' Grid with one row per month from 0 to _AgeMts. Val holds the measurement for that
            ' month, or 0 meaning "none", and the rest of the method relies on that sentinel.
            Dim dtTest As New DataTable
            Dim _row1 As DataRow
            Dim col1 As DataColumn
            Dim col2 As DataColumn
            col1 = New DataColumn("AgeMosDbl")
            col2 = New DataColumn("Val")
            col1.DataType = System.Type.GetType("System.Double")
            col2.DataType = System.Type.GetType("System.Double")
            dtTest.Columns.Add(col1)
            dtTest.Columns.Add(col2)
            Dim _AgeMts As Integer = 0
            If Type = "IN" Then
                _AgeMts = 60
            Else
                _AgeMts = 36
            End If
            For i As Integer = 0 To _AgeMts Step 1
                _row1 = dtTest.NewRow
                _row1("AgeMosDbl") = i
                ' If two measurements fall in the same month, the first one in table order wins.
                ' Val() turns non-numeric text into 0, which is then treated as "no measurement".
                Dim _datarow As DataRow = _dtPtHC.Select("AgeMnth =" & i, "").FirstOrDefault()
                If Not IsNothing(_datarow) Then
                    _row1("Val") = Val(_datarow("HC"))
                Else
                    _row1("Val") = 0
                End If

                dtTest.Rows.Add(_row1)
            Next
            Dim _minHC As Integer = 0
            Dim _maxHC As Integer = 0
            If dtTest.Rows.Count > 0 Then

                Dim dt As New DataTable
                Dim rowmin As Object = New Object()
                ' The minimum is taken only over non-zero values so placeholder months do not pull
                ' it to 0. With no measurements at all, rowmin is Nothing and _minHC stays 0.
                If dtTest.Select("val <> 0", "").Count() > 0 Then

                    dt = dtTest.Select("val <> 0", "").CopyToDataTable()
                    If dt.Rows.Count > 0 Then
                        rowmin = dt.Compute("min(val)", String.Empty)
                    End If

                Else
                    rowmin = Nothing
                End If
                If Not IsNothing(rowmin) Then
                    _minHC = Convert.ToInt32(rowmin)
                End If

                ' The maximum is taken over all rows; zeros cannot raise it, and an all-empty grid
                ' gives 0. Convert.ToInt32 rounds to the nearest integer, with halves going to
                ' even.
                Dim rowmax As Object = dtTest.Compute("max(val)",
                                  String.Empty)
                _maxHC = Convert.ToInt32(rowmax)
            End If

            Dim dtDefault As New DataTable
            ' Reference percentile rows for the sex and chart type. AGEMOSDBL holds a numeric copy
            ' of AGEMOS so the sort below orders months numerically rather than as text.
            dtDefault = _GrowthChartBLL.GetDefaultValueGC36HeadCirc(PtSex, Type)
            Dim col As DataColumn
            col = New DataColumn("AGEMOSDBL")
            col.DataType = System.Type.GetType("System.Double")
            dtDefault.Columns.Add(col)

            ' The axis defaults to 30–60 cm in 2 cm steps and widens only when measurements fall
            ' outside it.
            Dim _MinYaxis = 30
            Dim _MaxYaxis = 60
            Dim _YaxisInterval As Integer = 2

            ' A _minHC of 0 means no measurements, so it never moves the axis.
            If _minHC < _MinYaxis And Not _minHC = 0 Then
                ' Rounds to a multiple of the interval and then steps one interval lower. Example:
                ' _minHC 27 → 27/2=13.5 → 14 → 28−2=26.
                _MinYaxis = Convert.ToInt32(_minHC / _YaxisInterval) * _YaxisInterval - _YaxisInterval
                If _MinYaxis < 0 Then
                    _MinYaxis = 0
                End If
            End If
            If _maxHC > _MaxYaxis Then
                ' Rounds to a multiple of the interval and then steps one interval higher.
                ' Example: _maxHC 63 → 31.5 → 32 → 64+2=66.
                _MaxYaxis = Convert.ToInt32(_maxHC / _YaxisInterval) * _YaxisInterval + _YaxisInterval
            End If

            For Each _drDefault As DataRow In dtDefault.Rows
                _drDefault("AGEMOSDBL") = Val(_drDefault("AGEMOS"))
            Next

            ' Starting at -1 lets the first reference month, including month 0, pass the change
            ' check.
            Dim _LastAge As Integer = -1

            Dim xml As String = ""
            Dim XMLStyle As String = ""

            Dim strP3 As New StringBuilder
            Dim strP5 As New StringBuilder
            Dim strP10 As New StringBuilder
            Dim strP25 As New StringBuilder
            Dim strP50 As New StringBuilder
            Dim strP75 As New StringBuilder
            Dim strP90 As New StringBuilder
            Dim strP95 As New StringBuilder
            Dim strP97 As New StringBuilder

            Dim srSPLP1 As New StringBuilder
            Dim srSPLP15 As New StringBuilder
            Dim srSPLP85 As New StringBuilder
            Dim srSPLP99 As New StringBuilder

            Dim srHC As New StringBuilder
            Dim _strSex As String

            Dim colorAxis As String
            Dim colorTtlAxis As String
            If PtSex = "M" Then
                _strSex = "Male:"
                colorAxis = "#3399FF"
                colorTtlAxis = "#A60053"
            Else
                _strSex = "Female:"
                colorAxis = "#EF74EF"
                colorTtlAxis = "#61D549"
            End If
            If Type = "IN" Then
                _strSex = _strSex & " BIRTH TO 60 MONTHS WHO GROWTH CHART"
            Else
                _strSex = _strSex & " BIRTH TO 36 MONTHS CDC US GROWTH CHART"
            End If
            ' The computed range goes into yAxisMinValue/yAxisMaxValue. The numeric axis values
            ' are hidden because the trend lines built later carry the cm and inch labels.
            xml = "<graph palette='1' caption='" & _strSex & "' subCaption='Head Circumference Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Head Circ' xaxisname='Age(Months)' "
            xml = xml & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            xml = xml & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            xml = xml & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            xml = xml & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            xml = xml & "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            xml = xml & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & _MinYaxis & "' yAxisMaxValue='" & _MaxYaxis & "' showOnTop='0' >"

            xml = xml & "<categories>"

            ' Opening tags for the percentile series used only in the "IN" layout; the matching
            ' closing tags and concatenation are gated on the same Type test.
            If Type = "IN" Then
                srSPLP1.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
                srSPLP15.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
                srSPLP85.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
                srSPLP99.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If


            ' P10 and P90 are opened only for the non-"IN" layout. The else branch at the closing
            ' step relies on these two tests being exact opposites.
            If Type <> "IN" Then
                strP10.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
                strP90.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            End If

            strP3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            strP5.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            strP25.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            strP50.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            strP75.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            strP95.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            strP97.AppendLine("<dataset seriesName='' renderAs='Line' color='" & colorAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorAxis & "' anchorRadius='2' anchorBorderThickness='2'>")
            srHC.AppendLine("<dataset seriesName='Head Circumference' renderAs='Line' color='" & colorTtlAxis & "' showValues='0' parentYAxis='S' anchorBorderColor='" & colorTtlAxis & "' anchorRadius='2' anchorBorderThickness='2'>")


            ' Reference rows are walked in ascending age order. Format "0#" rounds each age to a
            ' whole month (e.g. 2.25 → "02" → 2). Only the first row of each whole month is used,
            ' so every category gets exactly one point in every active series and all series stay
            ' aligned with the categories.
            For Each _row2 As Object In dtDefault.Select("", "AGEMOSDBL").CopyToDataTable.Rows
                If _LastAge <> Val(Format(Val(_row2("AGEMOSDBL")), "0#")) Then
                    If Val(Format(Val(_row2("AGEMOSDBL")), "0#")) = 0 Then
                        ' Month 0 is labelled "Birth"; other months show their number.
                        xml = xml & "<category Label='" & "Birth" & "' />"
                    Else
                        xml = xml & "<category Label='" & Val(Format(Val(_row2("AGEMOSDBL")), "0#")) & "' />"
                    End If
                    ' A vertical divider line follows each category.
                    xml = xml & "<vLine linePosition='0' " _
                        & " color='" & colorAxis & "' Thickness='1'/>"
                    If Type = "IN" Then
                        srSPLP1.AppendLine("<set value='" & Val(_row2("GCC_P1")) & "' />")
                        srSPLP15.AppendLine("<set value='" & Val(_row2("GCC_P15")) & "' />")
                        srSPLP85.AppendLine("<set value='" & Val(_row2("GCC_P85")) & "' />")
                        srSPLP99.AppendLine("<set value='" & Val(_row2("GCC_P99")) & "' />")

                    Else
                        strP10.AppendLine("<set value='" & Val(_row2("P10")) & "' />")
                        strP90.AppendLine("<set value='" & Val(_row2("P90")) & "' />")
                    End If
                    strP3.AppendLine("<set value='" & Val(_row2("P3")) & "' />")
                    strP5.AppendLine("<set value='" & Val(_row2("P5")) & "' />")
                    strP25.AppendLine("<set value='" & Val(_row2("P25")) & "' />")
                    strP50.AppendLine("<set value='" & Val(_row2("P50")) & "' />")
                    strP75.AppendLine("<set value='" & Val(_row2("P75")) & "' />")
                    strP95.AppendLine("<set value='" & Val(_row2("P95")) & "' />")
                    strP97.AppendLine("<set value='" & Val(_row2("P97")) & "' />")

                    ' Looks up the grid row for this month. The reference months must stay within
                    ' 0.._AgeMts, otherwise no row is found, the next access raises an exception,
                    ' and the Catch returns "".
                    Dim _drRow As DataRow = dtTest.Select("AgeMosDbl=" & Val(Format(Val(_row2("AGEMOSDBL")), "0#")), "").FirstOrDefault()
                    If (Val(_drRow("val")) = 0) Then
                        ' An empty value, rather than 0, leaves months without a measurement
                        ' unplotted.
                        srHC.AppendLine("<set value='' />")
                    Else
                        srHC.AppendLine("<set value='" & _drRow("val") & "' />")
                    End If
                    _LastAge = Val(Format(Val(_row2("AGEMOSDBL")), "0#"))
                End If
            Next
            xml = xml & "</categories>"

            If Type = "IN" Then
                srSPLP1.AppendLine("</dataset>")
                srSPLP15.AppendLine("</dataset>")
                srSPLP85.AppendLine("</dataset>")
                srSPLP99.AppendLine("</dataset>")
            Else
                strP10.AppendLine("</dataset>")
                strP90.AppendLine("</dataset>")
            End If

            strP3.AppendLine("</dataset>")
            strP5.AppendLine("</dataset>")
            strP25.AppendLine("</dataset>")
            strP50.AppendLine("</dataset>")
            strP75.AppendLine("</dataset>")
            strP95.AppendLine("</dataset>")
            strP97.AppendLine("</dataset>")
            srHC.AppendLine("</dataset>")

            ' Datasets are appended in ascending percentile order: for "IN" P1, P3, P5, P15, P25,
            ' P50, P75, P85, P95, P97, P99; otherwise P3, P5, P10, P25, P50, P75, P90, P95, P97.
            ' The patient series comes last.
            If Type = "IN" Then
                xml = xml & srSPLP1.ToString
            End If

            xml = xml & strP3.ToString
            xml = xml & strP5.ToString

            If Type <> "IN" Then
                xml = xml & strP10.ToString
            End If
            If Type = "IN" Then
                xml = xml & srSPLP15.ToString
            End If
            xml = xml & strP25.ToString
            xml = xml & strP50.ToString
            xml = xml & strP75.ToString
            If Type = "IN" Then
                xml = xml & srSPLP85.ToString
            End If
            If Type <> "IN" Then
                xml = xml & strP90.ToString
            End If
            xml = xml & strP95.ToString
            xml = xml & strP97.ToString

            If Type = "IN" Then
                xml = xml & srSPLP99.ToString
            End If

            xml = xml & srHC.ToString

            XMLStyle = "  <trendlines>"

            ' Each axis step gets three trend lines: a cm label on the left, a cm label on the
            ' right, and the inch equivalent at 0.3937 in per cm. Example: 40 cm → 15.748 → "16
            ' in".
            For i As Integer = _MinYaxis To _MaxYaxis Step _YaxisInterval
                XMLStyle = XMLStyle & "<line  displayvalue='" & i & " cm' startvalue='" & i & "' color='" & colorAxis & "' showOnTop='0' thickness='1' isTrendZone='1'/>"

                XMLStyle = XMLStyle & "<line  displayvalue='" & i & " cm' startvalue='" & i & "' color='" & colorAxis & "' showOnTop='0' Thickness='1' isTrendZone='1' valueonright='1' showbelow='1' />"

                XMLStyle = XMLStyle & "<line displayvalue='" & Math.Round(i * 0.3937, 0) & " in________' startvalue='" & i & "' color='" & colorAxis & "' showOnTop='1' Thickness='1'  isTrendZone='1'/>"

            Next
            XMLStyle = XMLStyle & "</trendlines>"
            xml = xml & XMLStyle

            ' Animation styles scale the canvas along both axes and the trend lines along y.
            Dim stylexml As String = ""
            stylexml = "<styles>"
            stylexml = stylexml & "<definition>"
            stylexml = stylexml & "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            stylexml = stylexml & "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            stylexml = stylexml & "</definition>"
            stylexml = stylexml & "<application>"
            stylexml = stylexml & "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            stylexml = stylexml & "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            stylexml = stylexml & "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            stylexml = stylexml & "</application>"
            stylexml = stylexml & "</styles>"
            xml = xml & stylexml

            xml = xml & "</graph>"
            Return xml

        Catch ex As Exception
            ' Logs the method name, message and request URL, then returns an empty string instead
            ' of letting the exception reach the caller.
            _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try

    End Function

End Class
