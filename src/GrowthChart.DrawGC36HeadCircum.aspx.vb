' Builds the XML description of a head-circumference growth chart for one patient, for a
' client-side charting component. The single shared function reads the patient's birth date,
' measured head circumferences and sex-specific reference percentiles through GrowthChartBLL. It
' turns each measurement into an age in completed months and lays out one row per month, with 0
' for months without a measurement. It then sizes the y axis from the measured range, writes one
' category and one set per whole reference month into the percentile and patient datasets, and
' appends centimetre trend lines and animation styles. Any exception is logged and yields an empty
' string.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.SessionState
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Configuration

Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data.OleDb
Imports System.Text

Partial Class EMR_GrowthChart
    Inherits System.Web.UI.Page


#Region " 0 -36 months head circumference"



    ''' <summary>
    ''' Returns the chart XML for patient Ptno, using PtSex both to pick the reference table and the
    ''' colours. The parts are written in order: graph attributes, categories, datasets, trend
    ''' lines, styles. Sets are written in the same loop as categories, so the nth set belongs to
    ''' the nth category.
    ''' </summary>
    Public Shared Function DrawGC36HeadCircum(ByVal Ptno As String, ByVal PtSex As String) As String
        ' Created outside the Try so the Catch block can still use it for logging.
        Dim GenFun As New GenFunction
        Try
            'Get Patient Sex,DOB
            Dim BLL As New GrowthChartBLL
            Dim DTpatientDOBSex As New DataTable
            Dim Begindate As Date = Nothing
            DTpatientDOBSex = BLL.GetPatientDOBAndSex(Ptno)
            ' Rows(0) assumes the patient exists; with no row the indexer throws and the method
            ' returns an empty string through the Catch. The birth date is parsed as
            ' day/month/year.
            GenFun.ConvertToDate(CStr(DTpatientDOBSex.Rows(0).Item("PtDob")), Begindate, "dd/MM/yyyy")

            'Get Patient head circumference data
            Dim PtHCDT As New DataTable
            ' Each row is expected to carry mon, yr and HC; only the month and year of a
            ' measurement are known, not the day.
            PtHCDT = BLL.GetPatient36HeadCirc(Ptno)
            Dim DCPtMthAge As New DataColumn("AgeMnth")
            DCPtMthAge.DataType = System.Type.GetType("System.Double")
            PtHCDT.Columns.Add(DCPtMthAge)
            Dim Resultdate As Date = Nothing
            For Each DR As DataRow In PtHCDT.Rows
                ' Measurements are dated to the 28th of their month, a day every month has, so the
                ' built date is always valid.
                GenFun.ConvertToDate(28 & "/" & DR("mon") & "/" & DR("yr"), Resultdate, "dd/MM/yyyy")
                ' Months between the two dates, ignoring days: born 15/03/2020 and measured
                ' 06/2020 gives (0*12+6)-3 = 3.
                Dim MnthCount As Integer = (((Resultdate.Year - Begindate.Year) * 12) + Resultdate.Month) - Begindate.Month
                ' A birth day after the 28th means the last month is not complete: born 30/03/2020
                ' and measured 06/2020 gives 3-1 = 2, so ages count completed months.
                If Begindate.Day > Resultdate.Day Then
                    DR("AgeMnth") = MnthCount - 1
                Else
                    DR("AgeMnth") = MnthCount
                End If
            Next
            'Next, we fill in one row per month, if not any value for month a, then fill in zero as the value

            Dim PtLinkDT As New DataTable
            Dim DrPtLink As DataRow
            Dim DcAgeMosFill As DataColumn = New DataColumn("AgeMosDbl")
            Dim DcValFill As DataColumn = New DataColumn("Val")
            DcAgeMosFill.DataType = System.Type.GetType("System.Double")
            DcValFill.DataType = System.Type.GetType("System.Double")
            PtLinkDT.Columns.Add(DcAgeMosFill)
            PtLinkDT.Columns.Add(DcValFill)

            Dim RefDT As New DataTable
            ' Reference percentiles for the patient's sex from the "US" set; its row count also
            ' fixes how many months PtLinkDT covers.
            RefDT = BLL.GetDefaultValueGC36HeadCirc(PtSex, "US")

            ' The upper bound is inclusive, so months 0 through RefDT.Rows.Count get one row each.
            ' A month with no measurement gets 0, and 0 means "not measured" everywhere below.
            For i As Integer = 0 To RefDT.Rows.Count
                DrPtLink = PtLinkDT.NewRow
                DrPtLink("AgeMosDbl") = i
                ' Only the first measurement found for a month is used; further readings at the
                ' same age are ignored.
                Dim Tmp As DataRow = PtHCDT.Select("AgeMnth =" & i, "").FirstOrDefault
                If Not IsNothing(Tmp) Then
                    ' Val turns non-numeric HC text into 0, which is then treated like a missing
                    ' month.
                    DrPtLink("Val") = Val(Tmp("HC"))
                Else
                    DrPtLink("Val") = 0
                End If
                PtLinkDT.Rows.Add(DrPtLink)
            Next
            'find out the min and max measured values
            Dim MinCm As Integer = 0
            Dim MaxCm As Integer = 0
            If PtLinkDT.Rows.Count > 0 Then
                Dim DTTemp As New DataTable
                Dim MinHC As Object = New Object
                ' Zeros are excluded so the minimum is the smallest real measurement; with none,
                ' MinHC stays Nothing and MinCm keeps 0.
                If PtLinkDT.Select("val <> 0", "").Count > 0 Then
                    DTTemp = PtLinkDT.Select("val <> 0", "").CopyToDataTable
                    If DTTemp.Rows.Count > 0 Then
                        MinHC = DTTemp.Compute("min(val)", String.Empty)
                    End If
                Else
                    MinHC = Nothing
                End If
                If Not IsNothing(MinHC) Then
                    MinCm = Convert.ToInt32(MinHC)
                End If
                ' The maximum includes the zero placeholders; with no measurements MaxCm is 0.
                ' Convert.ToInt32 rounds half to even, so 52.5 becomes 52.
                MaxCm = Convert.ToInt32(PtLinkDT.Compute("max(val)", String.Empty))

            End If
            ' A numeric copy of AGEMOS so reference rows sort by month value rather than as text.
            Dim DCMosFill As DataColumn = New DataColumn("AGEMOSDBL")
            DCMosFill.DataType = System.Type.GetType("System.Double")
            RefDT.Columns.Add(DCMosFill)

            ' Default y-axis range in cm, widened below only when a real measurement is under 30
            ' and above only when one exceeds 52.
            Dim MinXCm As Integer = 30
            Dim MaxXCm As Integer = 52

            Dim Dvalx2 As Integer = 1
            If MinCm < MinXCm And MinCm <> 0 Then
                ' Rounds to an even number, then subtracts a 2 cm margin: MinCm 27 gives 13.5,
                ' rounded half to even to 14, so 28-2 = 26; MinCm 25 gives 12.5 to 12, so 22.
                MinXCm = Convert.ToInt32(MinCm / 2) * 2 - 2
                If MinXCm < 0 Then
                    MinXCm = 0
                End If
            End If

            If MaxCm > MaxXCm Then
                ' Same rounding with a margin above: MaxCm 55 gives 27.5 to 28, so 58; MaxCm 53
                ' gives 26.5 to 26, so 54.
                MaxXCm = Convert.ToInt32(MaxCm / 2) * 2 + 2
            End If


            For Each DR1 As DataRow In RefDT.Rows
                DR1("AGEMOSDBL") = Val(DR1("AGEMOS"))
            Next
            ' Last whole month written to the chart; starting at -1 guarantees month 0 is written.
            Dim num As Integer = -1
            Dim DrawStr As String = ""
            Dim TrendStr As String = ""
            Dim Stemp As New System.Text.StringBuilder
            Dim Stemp2 As New System.Text.StringBuilder
            Dim Stemp3 As New System.Text.StringBuilder
            Dim Stemp4 As New System.Text.StringBuilder
            Dim Stemp5 As New System.Text.StringBuilder
            Dim Stemp6 As New System.Text.StringBuilder
            Dim Stemp7 As New System.Text.StringBuilder
            Dim Stemp8 As New System.Text.StringBuilder
            Dim Stemp9 As New System.Text.StringBuilder
            Dim PtStemp As New System.Text.StringBuilder

            Dim TitleSex As String
            Dim fontColor As String
            Dim fontColorCanvas As String


            ' Any value other than "M" gets the female title and colours. fontColor styles the
            ' reference curves, grid and trend lines; fontColorCanvas styles the patient's own
            ' line.
            If PtSex = "M" Then
                TitleSex = "Male:"
                fontColor = "#3399FF"
                fontColorCanvas = "#A60053"
            Else
                TitleSex = "Female:"
                fontColor = "#EF74EF"
                fontColorCanvas = "#61D549"
            End If
            TitleSex = TitleSex & " BIRTH TO 24 MONTHS GROWTH CHART"

            'head circumference

            DrawStr = "<graph palette='1' caption='" & TitleSex & "' subCaption='Head Circumference Chart' showLegend='1'  hovercapbg='FFCCFF' toolTipBorder='FFFF99' divLineColor='FFFFFF' divLineAlpha='10' yaxisname='Head Circ' xaxisname='Age(Months)' "
            ' connectNullData='1' lets the patient line bridge the empty sets written for
            ' unmeasured months.
            DrawStr = DrawStr & " bgcolor='FFFFFF' showShadow='1' showValues='0' canvasBgColor='FFFFFF'  showYAxisValues='0' connectNullData='1'"
            DrawStr = DrawStr & " canvasBorderColor='FFFFFF' canvasBorderThickness='1' "
            DrawStr = DrawStr & " canvasBaseColor='FFFFFF' zeroPlaneColor='FFFFFF' canvasBaseAlpha='10' "
            DrawStr = DrawStr & " divLineIsDashed='0' divLineDashLen='0' divLineDashGap='0' numberPrefix='' "
            DrawStr = DrawStr & "  chartTopMargin='10' chartBottomMargin='10'  chartLeftMargin='10'  "
            ' The y-axis bounds computed above are written here, so they must be final before this
            ' line.
            DrawStr = DrawStr & " chartRightMargin='10' useRoundEdges='1' legendBorderAlpha='1'  yAxisMinValue='" & MinXCm & "' yAxisMaxValue='" & MaxXCm & "' showOnTop='0' >"

            DrawStr = DrawStr & "<categories>"

            ' Datasets for the 3rd, 5th, 10th, 25th and 50th percentiles are always opened; the
            ' higher ones only when the reference table has at least one non-null value for them.
            Stemp.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            Stemp2.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            Stemp3.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            Stemp4.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            Stemp5.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2'>")
            If RefDT.Select("P75 is not null", "AgeMosDbl").Length > 0 Then
                Stemp6.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            If RefDT.Select("P90 is not null", "AgeMosDbl").Length > 0 Then
                Stemp7.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            If RefDT.Select("P95 is not null", "AgeMosDbl").Length > 0 Then
                Stemp8.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            If RefDT.Select("P97 is not null", "AgeMosDbl").Length > 0 Then
                Stemp9.AppendLine("<dataset seriesName='' renderAs='Line' color='" & fontColor & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColor & "' anchorRadius='2' anchorBorderThickness='2' >")
            End If
            ' The patient's series is the only dataset given a series name.
            PtStemp.AppendLine("<dataset seriesName='Head Circumference' renderAs='Line' color='" & fontColorCanvas & "' showValues='0' parentYAxis='S' anchorBorderColor='" & fontColorCanvas & "' anchorRadius='2' anchorBorderThickness='2'>")

            ' Reference rows are walked in ascending month order.
            For Each dr As Object In RefDT.Select("", "AGEMOSDBL").CopyToDataTable.Rows
                ' Each reference month is rounded to a whole number; when several rows round to
                ' the same month, for example 2.2 and 2.4, only the first produces a category and
                ' its sets.
                If num <> Val(Format(Val(dr("AGEMOSDBL")), "0#")) Then
                    If Val(Format(Val(dr("AGEMOSDBL")), "0#")) = 0 Then
                        ' Month 0 is labelled Birth; later months use their number.
                        DrawStr = DrawStr & "<category Label='Birth' />"
                    Else
                        DrawStr = DrawStr & "<category Label='" & Val(Format(Val(dr("AGEMOSDBL")), "0#")) & "' />"
                    End If

                    ' One vertical grid line is added per category.
                    DrawStr = DrawStr & "<vLine linePosition='0'  color='" & fontColor & "' Thickness='1'/>"

                    ' The five lower percentiles get a set for every category.
                    Stemp.AppendLine("<set value='" & Val(dr("P3")) & "' />")
                    Stemp2.AppendLine("<set value='" & Val(dr("P5")) & "' />")
                    Stemp3.AppendLine("<set value='" & Val(dr("P10")) & "' />")
                    Stemp4.AppendLine("<set value='" & Val(dr("P25")) & "' />")
                    Stemp5.AppendLine("<set value='" & Val(dr("P50")) & "' />")
                    ' The higher percentiles get a set only when this row's value is non-empty; a
                    ' null field converts to an empty string and is skipped.
                    If dr("P75").ToString() <> "" Then
                        Stemp6.AppendLine("<set value='" & Val(dr("P75").ToString()) & "' />")
                    End If
                    If dr("P90").ToString() <> "" Then
                        Stemp7.AppendLine("<set value='" & Val(dr("P90").ToString()) & "' />")
                    End If
                    If dr("P95").ToString() <> "" Then
                        Stemp8.AppendLine("<set value='" & Val(dr("P95").ToString()) & "' />")
                    End If
                    If dr("P97").ToString() <> "" Then
                        Stemp9.AppendLine("<set value='" & Val(dr("P97").ToString()) & "' />")
                    End If
                    ' This lookup needs every rounded reference month to lie between 0 and RefDT's
                    ' row count. Otherwise no row is found, and the call ends in the catch,
                    ' returning an empty chart.
                    Dim tmpHC As DataRow = PtLinkDT.Select("AgeMosDbl=" & Val(Format(Val(dr("AGEMOSDBL")), "0#")), "").FirstOrDefault
                    ' An unmeasured month (0) becomes an empty set value, so no point is plotted
                    ' there.
                    If Val(tmpHC("val")) = 0 Then
                        PtStemp.AppendLine("<set value='' />")
                    Else
                        PtStemp.AppendLine("<set value='" & tmpHC("val") & "' />")
                    End If
                    ' Remembers the month just written so later rows rounding to it are skipped.
                    num = CInt(Val(Format(Val(dr("AGEMOSDBL")), "0#")))
                End If
            Next


            DrawStr = DrawStr & "</categories>"
            Stemp.AppendLine("</dataset>")
            Stemp2.AppendLine("</dataset>")
            Stemp3.AppendLine("</dataset>")
            Stemp4.AppendLine("</dataset>")
            Stemp5.AppendLine("</dataset>")
            ' The optional datasets are closed and appended only if they were opened, so a
            ' percentile with no reference data leaves no empty element.
            If Stemp6.ToString() <> "" Then
                Stemp6.AppendLine("</dataset>")
            End If
            If Stemp7.ToString() <> "" Then
                Stemp7.AppendLine("</dataset>")
            End If
            If Stemp8.ToString() <> "" Then
                Stemp8.AppendLine("</dataset>")
            End If
            If Stemp9.ToString() <> "" Then
                Stemp9.AppendLine("</dataset>")
            End If
            PtStemp.AppendLine("</dataset>")
            ' Datasets are appended from the lowest percentile to the highest, with the patient
            ' line last.
            DrawStr = DrawStr + Stemp.ToString
            DrawStr = DrawStr + Stemp2.ToString
            DrawStr = DrawStr + Stemp3.ToString
            DrawStr = DrawStr + Stemp4.ToString
            DrawStr = DrawStr + Stemp5.ToString
            If Stemp6.ToString() <> "" Then
                DrawStr = DrawStr + Stemp6.ToString
            End If
            If Stemp7.ToString() <> "" Then
                DrawStr = DrawStr + Stemp7.ToString
            End If
            If Stemp8.ToString() <> "" Then
                DrawStr = DrawStr + Stemp8.ToString
            End If
            If Stemp9.ToString() <> "" Then
                DrawStr = DrawStr + Stemp9.ToString
            End If
            DrawStr = DrawStr + PtStemp.ToString
            '<!-- Trend lines-->

            TrendStr = "  <trendlines>"
            ' One pair of trend lines per whole centimetre across the y-axis range, one labelled
            ' on the left and one on the right; the default 30 to 52 cm yields 23 pairs.
            For i As Integer = MinXCm To MaxXCm Step Dvalx2
                TrendStr = TrendStr + "<line  displayvalue='" & i & " cm' startvalue='" & i & "' color='" & fontColor & "' showOnTop='0' thickness='1' isTrendZone='1'/>"
                TrendStr = TrendStr + "<line  displayvalue='" & i & " cm' startvalue='" & i & "' color='" & fontColor & "' showOnTop='0' Thickness='1' isTrendZone='1' valueonright='1' showbelow='1' />"
            Next
            TrendStr = TrendStr & "</trendlines>"
            DrawStr = DrawStr + TrendStr
            Dim StyleDef As String
            StyleDef = ""
            StyleDef = "<styles>"
            StyleDef = StyleDef + "<definition>"
            ' Two scale animations: both are applied to the canvas, and the vertical one is also
            ' applied to the trend lines.
            StyleDef = StyleDef + "<style name='MyXScaleAnim' type='ANIMATION' duration='5' start='0' param='_xscale' />"
            StyleDef = StyleDef + "<style name='MyYScaleAnim' type='ANIMATION' duration='5' start='0' param='_yscale' />"
            StyleDef = StyleDef + "</definition>"
            StyleDef = StyleDef + "<application>"
            StyleDef = StyleDef + "<apply toObject='Canvas' styles='MyXScaleAnim' />"
            StyleDef = StyleDef + "<apply toObject='Canvas' styles='MyYScaleAnim' />"
            StyleDef = StyleDef + "<apply toObject='trendlines' styles='MyYScaleAnim' />"
            StyleDef = StyleDef + "</application>"
            StyleDef = StyleDef + "</styles>"
            DrawStr = DrawStr + StyleDef

            DrawStr = DrawStr + "</graph>"

            Return DrawStr
        Catch ex As Exception
            ' Logs the method name, message and requested URL, then returns an empty string so
            ' callers get no chart instead of an exception.
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try

    End Function
#End Region

End Class
