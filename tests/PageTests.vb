Imports TestData

''' <summary>Opening GrowthChart.aspx on the running site: the chart group, hdnPtData and the print header.</summary>
Public Class PageTests
    <Fact> Public Sub OpensTheChartGroupAndFillsThePrintHeader()
        ' T-10Y is seeded 3660 days before today, so with Type US the page should pick the 2-20
        ' year group and report 10 completed years.
        Dim html As String = OpenPage("T-10Y", "US")
        Assert.Contains("Growth Chart", html)
        Assert.Contains("id=""divGraphFor2To20""", html)
        Assert.DoesNotContain("id=""divGraphFor36""", html)
        Assert.Contains("$('#li2To20Height').click();", html)
        Assert.Contains("id=""hdnPtData"" type=""hidden"" value=""T-10Y|M|10""", html)

        ' Both slices run to the end of the page, so the header checks also match text inside the
        ' footer; a missing marker makes IndexOf return -1 and Substring throw.
        Dim header As String = html.Substring(html.IndexOf("id=""PrintAreaDiv"""))
        Dim footer As String = header.Substring(header.IndexOf("id=""PrintAreaBottom"""))
        ' The hospital name is read back from the database because the seed only adds a row when
        ' the table is empty. The ampersand in the seeded address must appear HTML-encoded, and
        ' 15/12/2026 is the VisitDate that PageUrl always sends.
        For Each text As String In {"<b>" & Execute("SELECT hospitalname FROM hospital LIMIT 1").ToString() & "</b>",
                                    "<td>Mr. Arun</td>", "<td>Rose &amp; Crown Lane<br />", "<td>Male</td>", "<td>10 Years</td>", "<td>15/12/2026</td>", "<td>04/05/2020</td>",
                                    "<td>Doctor</td><td>Dr. Asha Rao</td>", "<td>MD</td>", "<td>Paediatrics</td>"}
            Assert.Contains(text, header)
        Next
        ' The footer repeats the doctor and the registration date, then today's date followed by a
        ' space.
        For Each text As String In {"Dr. Asha Rao", "04/05/2020<p>Reg Date", Now.ToString("dd/MM/yyyy") & " "}
            Assert.Contains(text, footer)
        Next
    End Sub

    ' The 2-20 year group from 3 years of age; with Type=IN the 5-18 year group from 5. hdnPtData
    ' holds the completed years: 4 years and 8 months give 4.
    <Theory>
    <InlineData("T-1Y", "US", "divGraphFor36", "divGraphFor2To20", "li36Height", "T-1Y|F|1")>
    <InlineData("T-4Y", "IN", "divGraphFor36", "divGraphFor2To20", "li36Height", "T-4Y|M|4")>
    <InlineData("T-4Y", "US", "divGraphFor2To20", "divGraphFor36", "li2To20Height", "T-4Y|M|4")>
    Public Sub AgeChoosesTheGroup(ByVal PtNo As String, ByVal Type As String, ByVal Shown As String, ByVal Hidden As String, ByVal Tab As String, ByVal PtData As String)
        ' T-1Y is seeded 400 days before today, so 1 completed year.
        Dim html As String = OpenPage(PtNo, Type)
        Assert.Contains("value=""" & PtData & """", html)
        Assert.Contains("id=""" & Shown & """", html)
        Assert.DoesNotContain("id=""" & Hidden & """", html)
        Assert.Contains("$('#" & Tab & "').click();", html)
    End Sub

    <Fact> Public Sub DoctorLabelComesFromTheDoctorsSettings()
        ' T-D2 has a doctor_settings row, so its label replaces the Doctor label shown for the
        ' default T-D1.
        Assert.Contains("<td>Consultant</td><td>Dr. Vikram Sen</td>", OpenPage("T-10Y", "US", "T-D2"))
    End Sub
End Class
