Imports System.Diagnostics
Imports System.Web.Script.Serialization
Imports TestData

''' <summary>
''' The page in headless Chromium, driven through ChromeDriver: the group's height tab is clicked on
''' load, with the patient's point on the grid line labelled with its value, and a click on another
''' tab draws its chart.
''' </summary>
Public Class BrowserTests
    Private Const Driver As String = "http://127.0.0.1:9516"
    Private Shared ReadOnly Json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    <Theory>
    <InlineData("T-10Y", "US", "Male: 2 To 20 CDC US GROWTH CHART|Height for Age Chart", "140 cm", "li2To20BMI", "Body Mass Index Chart")>
    <InlineData("T-1Y", "IN", "Female: BIRTH TO 60 MONTHS WHO GROWTH CHART|Height For Age Chart", "75 cm", "li36HeadCircum", "Head Circumference Chart")>
    Public Sub TabsDrawTheirCharts(ByVal PtNo As String, ByVal Type As String, ByVal OnLoad As String, ByVal Level As String, ByVal Tab As String, ByVal OnClick As String)
        Using chromedriver As Process = Process.Start(New ProcessStartInfo("chromedriver", "--port=9516") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim session As String = Nothing
            Try
                For attempt As Integer = 1 To 50
                    Try
                        session = "/session/" & Send("/session", New With {.capabilities = New With {.alwaysMatch = New Dictionary(Of String, Object) From {
                            {"goog:chromeOptions", New With {.args = {"--headless", "--no-sandbox", "--disable-gpu"}}}}}})("sessionId")
                        Exit For
                    Catch ex As Net.WebException
                        Threading.Thread.Sleep(200)
                    End Try
                Next
                Send(session & "/url", New With {.url = PageUrl(PtNo, Type)})
                Assert.Equal(OnLoad, WaitForCaption(session, OnLoad))
                Assert.InRange(DistanceFromLevel(session, Level), 0, 3)
                Dim element As Dictionary(Of String, Object) = Send(session & "/element", New With {.using = "css selector", .value = "#" & Tab})
                Send(session & "/element/" & element.Values.First() & "/click", New Dictionary(Of String, Object))
                Assert.EndsWith(OnClick, WaitForCaption(session, OnClick))
            Finally
                If session IsNot Nothing Then Send(session, Nothing, "DELETE")
                chromedriver.Kill()
                chromedriver.WaitForExit()
            End Try
        End Using
    End Sub

    ' The caption and subcaption drawn in the chart area, once they end with the one awaited.
    Private Shared Function WaitForCaption(ByVal Session As String, ByVal Awaited As String) As String
        Dim caption As String = ""
        For attempt As Integer = 1 To 60
            caption = Send(Session & "/execute/sync", New With {.args = New Object() {}, .script =
                "return $('.chartArea g[class*=caption] text').map(function () { return this.textContent; }).get().join('|');"})
            If caption.EndsWith(Awaited.Split("|"c).Last()) Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Return caption
    End Function

    ' How many pixels the patient's point nearest the grid line labelled Level lies above or below
    ' it, once two readings half a second apart agree (the chart has stopped moving).
    Private Shared Function DistanceFromLevel(ByVal Session As String, ByVal Level As String) As Double
        Dim distance As Object = Nothing, previous As Object
        For attempt As Integer = 1 To 20
            previous = distance
            Threading.Thread.Sleep(500)
            distance = Send(Session & "/execute/sync", New With {.args = {Level}, .script =
                "var level = arguments[0], chart = FusionCharts.items[Object.keys(FusionCharts.items).pop()]," &
                "    color = chart.getJSONData().dataset.slice(-1)[0].color.toLowerCase()," &
                "    mid = function (e) { var r = e.getBoundingClientRect(); return r.top + r.height / 2; }," &
                "    line = mid($('.chartArea text').filter(function () { return this.textContent === level; })[0]);" &
                "return Math.min.apply(null, $('.chartArea [stroke=""' + color + '""]').map(function () { return Math.abs(mid(this) - line); }).get());"})
            If Equals(distance, previous) Then Exit For
        Next
        Return distance
    End Function

    ' One WebDriver command: its JSON answer's value.
    Private Shared Function Send(ByVal Path As String, ByVal Body As Object, Optional ByVal Method As String = "POST") As Object
        Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            client.Headers("Content-Type") = "application/json"
            Return Json.Deserialize(Of Dictionary(Of String, Object))(client.UploadString(Driver & Path, Method, If(Body Is Nothing, "", Json.Serialize(Body))))("value")
        End Using
    End Function
End Class
