Imports TestData

''' <summary>
''' The page method DrawGrowthChart, as the page's script calls it, against the stored boy and girl:
''' each chart in its US, IN and default variant shows the caption, the patient's first reading of
''' each year (or month, or length) at its age, and the reference row of that sex and Type.
''' </summary>
Public Class ChartTests
    ' The chart's caption; then, at the first category labelled Label, the patient's value and one
    ' reference percentile.
    Private Shared Sub Check(ByVal ChartType As String, ByVal PtNo As String, ByVal Type As String, ByVal Caption As String,
                             ByVal Label As String, ByVal Measured As String, ByVal Reference As String)
        Dim g As XElement = Chart(ChartType, PtNo, If(PtNo = Boy, "M", "F"), Type)
        Assert.Equal(Caption, g.@caption)
        Dim values As List(Of String) = ValuesAt(g, Label)
        Assert.Equal(Measured, values.Last())
        Assert.Contains(Reference, values.Take(values.Count - 1))
    End Sub

    ' The boy's ages are calendar years less his birth year: 2016 gives 6, and the 116 cm of January
    ' 2016 is drawn, not the later 118 cm of that year.
    <Fact> Public Sub HeightForAge2To20()
        Check("DrawHeightChart2To20", Boy, "US", "Male: 2 To 20 CDC US GROWTH CHART", "6", "116", "112.16")
        Check("DrawHeightChart2To20", Boy, "IN", "Male: 5 To 18 IAP GROWTH CHART", "6", "116", "114.8")
        Check("DrawHeightChart2To20", Boy, "", "Male: 2 To 20  GROWTH CHART", "5", "110", "105.6")
    End Sub

    <Fact> Public Sub WeightForAge2To20()
        Check("DrawWeightChart2To20", Boy, "US", "Male: 2 To 20 CDC US GROWTH CHART", "6", "21", "20.68")
        Check("DrawWeightChart2To20", Boy, "IN", "Male: 5 To 18 IAP GROWTH CHART", "6", "21", "19.3")
        Check("DrawWeightChart2To20", Boy, "", "Male: 2 To 20 GROWTH CHART", "5", "19", "18.39")
    End Sub

    ' BMI is weight / (height / 100)^2 of one visit; the US chart draws the table's 85th centile too.
    <Fact> Public Sub BMIForAge2To20()
        Check("DrawBMI2To20", Boy, "US", "Male: 2 To 20 CDC US GROWTH CHART", "5", "15.7", "16.84")
        Check("DrawBMI2To20", Boy, "IN", "Male: 5 To 18 IAP GROWTH CHART", "6", "15.61", "17.8")
        Check("DrawBMI2To20", Boy, "", "Male: 2 To 24 MONTHS GROWTH CHART", "15", "28.43", "19.83")
    End Sub

    ' The girl was born on 30/01/2024: a reading of 07/2024 is dated the 28th, so she is 5 months
    ' old then, and the first reading of that month (63 cm) is drawn.
    <Fact> Public Sub HeightForAge0To36Months()
        Check("DrawGC36Height", Girl, "US", "Female: BIRTH TO 36 MONTHS CDC US GROWTH CHART", "5", "63", "62.54")
        Check("DrawGC36Height", Girl, "IN", "Female: BIRTH TO 60 MONTHS WHO GROWTH CHART", "5", "63", "64")
        Check("DrawGC36Height", Girl, "", "Female: BIRTH TO 24 MONTHS GROWTH CHART", "23", "86", "84.48")
    End Sub

    <Fact> Public Sub WeightForAge0To36Months()
        Check("DrawGC36Weight", Girl, "US", "Female: BIRTH TO 36 MONTHS CDC US GROWTH CHART", "1", "4.5", "3.8")
        Check("DrawGC36Weight", Girl, "IN", "Female: BIRTH TO 60 MONTHS WHO GROWTH CHART", "23", "12", "11.3")
        Check("DrawGC36Weight", Girl, "", "Female: BIRTH TO 24 MONTHS GROWTH CHART", "5", "6.8", "6.44")
    End Sub

    <Fact> Public Sub HeadCircumferenceForAge0To36Months()
        Check("DrawGC36HeadCircum", Girl, "US", "Female: BIRTH TO 36 MONTHS CDC US GROWTH CHART", "23", "47", "47.27")
        Check("DrawGC36HeadCircum", Girl, "IN", "Female: BIRTH TO 60 MONTHS WHO GROWTH CHART", "1", "37", "36.5")
        Check("DrawGC36HeadCircum", Girl, "", "Female: BIRTH TO 24 MONTHS GROWTH CHART", "5", "41", "41.35")
    End Sub

    ' Weights are placed by length; the default chart places each visit's rounded BMI.
    <Fact> Public Sub WeightForLength()
        Check("DrawGC36BMI", Girl, "US", "Female: BIRTH TO 36 MONTHS CDC US GROWTH CHART", "63", "6.8", "6.45")
        Check("DrawGC36BMI", Girl, "IN", "Female: BIRTH TO 60 MONTHS WHO GROWTH CHART", "86", "12", "11.3")
        Check("DrawGC36BMI", Girl, "", "Female: BIRTH TO 24 MONTHS GROWTH CHART", "50", "15", "3.26")
    End Sub

    <Fact> Public Sub UnknownChartTypeGivesNothing()
        Assert.Equal("", EMR_GrowthChart.DrawGrowthChart("DrawPulseChart", Boy, "M", "US"))
        Assert.Equal("", EMR_GrowthChart.DrawGrowthChart("DrawPulseChart", Boy, "M", ""))
    End Sub

    ' Readings above the default axis widen it to the next grid step past them (208 cm, 123 kg);
    ' readings inside it leave the defaults.
    <Fact> Public Sub AxisWidensToFitReadings()
        Assert.Equal("215", Chart("DrawHeightChart2To20", Boy, "M", "US").@yAxisMaxValue)
        Assert.Equal("130", Chart("DrawWeightChart2To20", Boy, "M", "IN").@yAxisMaxValue)
        Assert.Equal("36", Chart("DrawBMI2To20", Boy, "M", "US").@yAxisMaxValue)
        Assert.Equal("125", Chart("DrawGC36Height", Girl, "F", "IN").@yAxisMaxValue)
    End Sub

    ' Any sex other than M takes the female rows, with an empty set where the table has no value
    ' (the IAP girls' BMI has no 90th centile); a patient with no visits gets the curves alone.
    <Fact> Public Sub OtherSexIsDrawnFemaleAndNoVisitsDrawNoPoints()
        Assert.Equal("Female: 5 To 18 IAP GROWTH CHART", Chart("DrawBMI2To20", "T-NONE", "U", "IN").@caption)
        Dim g As XElement = Chart("DrawGC36Weight", "T-NONE", "U", "IN")
        Assert.Equal("Female: BIRTH TO 60 MONTHS WHO GROWTH CHART", g.@caption)
        Assert.Contains("6.4", ValuesAt(g, "5"))
        Assert.All(g.Elements("dataset").Last().Elements("set"), Sub(s) Assert.Equal("", s.@value))
    End Sub
End Class
