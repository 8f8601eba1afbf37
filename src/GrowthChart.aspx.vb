Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Configuration
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbFactory

Partial Public Class EMR_GrowthChart
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Server controls declared to match the markup IDs. PatientDetails fills PrintAreaDiv and
    ''' PrintAreaBottom, and Page_Load toggles the two graph groups and writes hdnPtData.
    ''' </summary>
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnPtData As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divGraphFor2To20 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divGraphFor36 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PrintAreaBottom As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Used by Page_Load only; PatientDetails and the shared DrawGrowthChart each create their own
    ''' GenFunction.
    ''' </summary>
    Private _genFun As New GenFunction


#Region "COMMON "

    ''' <summary>
    ''' On the first request only, reads the patient's DOB and sex and derives an age. It then shows
    ''' one chart group, clicks its height tab, stores the patient data for the page script, and
    ''' fills the print details. Postbacks do none of this.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If Not IsPostBack Then
                Dim dtPatientAge As New DataTable : Dim strSex As String = Nothing : Dim intPtYrs As Integer = 0 : Dim PtAgeInYears As Double
                Dim objSqlHlp As New Cylaza.Sysatro.CAS.Domain.GrowthChartBLL : dtPatientAge = objSqlHlp.GetPatientDOBAndSex(Request("Pt_No")) : Dim PtDOB As Date
                If dtPatientAge.Rows.Count > 0 Then
                    If Not IsDBNull(dtPatientAge.Rows(0)("PtSex")) Then strSex = dtPatientAge.Rows(0)("PtSex")
                    If Not IsDBNull(dtPatientAge.Rows(0)("PtDob")) Then
                        ' An unparseable DOB raises a client error and leaves both ages at 0. With
                        ' a known sex, that selects the birth-to-36-month group below.
                        If Not _genFun.ConvertToDate(dtPatientAge.Rows(0)("PtDob"), PtDOB, "dd/MM/yyyy") Then
                            _genFun.RunScript(Me, "ShowError('Error','Invalid DOB date Format')", False)
                        Else
                            ' Counts whole days since the DOB (CInt rounds TotalDays) and divides
                            ' by 365, ignoring leap days. For example, 1,900 days gives
                            ' PtAgeInYears 5.205 and, by integer division, intPtYrs 5.
                            Dim datediff = Now - PtDOB : Dim intdatediff As Integer = CInt(datediff.TotalDays) : PtAgeInYears = intdatediff / 365
                            intPtYrs = intdatediff \ 365
                        End If
                    ElseIf Not IsDBNull(dtPatientAge.Rows(0)("PtYrs")) Then
                        intPtYrs = Val(dtPatientAge.Rows(0)("PtYrs"))
                        PtAgeInYears = Val(dtPatientAge.Rows(0)("PtYrs"))
                    End If
                End If

                ' The chart group is chosen only when PtSex was read. With a null sex, neither
                ' group's Visible is changed and no tab is clicked.
                If Not IsNothing(intPtYrs) And Not IsNothing(strSex) Then
                    ' For Type IN the split is at 5 years, and for any other Type it is at 3. A
                    ' 4-year-old therefore sees the 36-month group under IN and the 2-to-20 group
                    ' otherwise.
                    If Request("Type") <> "" AndAlso Request("Type") = "IN" Then
                        If PtAgeInYears >= 5 Then
                            divGraphFor2To20.Visible = True
                            divGraphFor36.Visible = False
                            _genFun.RunScript(Me, "$('#li2To20Height').click();", True)
                        Else
                            divGraphFor2To20.Visible = False
                            divGraphFor36.Visible = True
                            _genFun.RunScript(Me, "$('#li36Height').click();", True)
                        End If
                    ElseIf PtAgeInYears >= 3 Then
                        divGraphFor2To20.Visible = True
                        divGraphFor36.Visible = False
                        _genFun.RunScript(Me, "$('#li2To20Height').click();", True)
                    Else
                        divGraphFor2To20.Visible = False
                        divGraphFor36.Visible = True
                        _genFun.RunScript(Me, "$('#li36Height').click();", True)
                    End If
                End If

                ' Joins the patient number, sex code and whole years with "|", e.g. "…|M|5". A
                ' null sex leaves the middle part empty.
                hdnPtData.Value = Request("Pt_No") & "|" & strSex & "|" & intPtYrs
                ' PatientDetails is called only here, inside the first-request branch. It depends
                ' on that, because it consumes the placeholders in PrintAreaBottom's markup.
                PatientDetails("")
            End If
        Catch ex As Exception
            ' Errors are logged, and the page then renders without the chart selection or the
            ' details.
            _genFun.AddToLogFile("DrawGrowthChart " & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Page method called from the page's script with the chart name, patient number, sex and Type.
    ''' A Type of exactly "IN" or "US" (case-sensitive) routes to the _IN variants, which also
    ''' receive Type. Any other Type, including empty, goes to the variants without it. An unknown
    ''' ChartType returns "", and so does any exception, after it is logged.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function DrawGrowthChart(ByVal ChartType As String, ByVal PtNo As String, ByVal PtSex As String, ByVal Type As String) As String
        Dim _genFun As New GenFunction
        Try
            If Type = "IN" Or Type = "US" Then
                Select Case ChartType
                    Case "DrawHeightChart2To20"
                        Return DrawHeightChart2To20_IN(PtNo, PtSex, Type)
                    Case "DrawWeightChart2To20"
                        Return DrawWeightChart2To20_IN(PtNo, PtSex, Type)
                    Case "DrawBMI2To20"
                        Return DrawBMI2To20_IN(PtNo, PtSex, Type)
                    Case "DrawGC36Height"
                        Return DrawGC36Height_IN(PtNo, PtSex, Type)
                    Case "DrawGC36Weight"
                        Return DrawGC36Weight_IN(PtNo, PtSex, Type)
                    Case "DrawGC36HeadCircum"
                        Return DrawGC36HeadCircum_IN(PtNo, PtSex, Type)
                    Case "DrawGC36BMI"
                        Return DrawGC36BMI_IN(PtNo, PtSex, Type)
                    Case Else
                        Return ""
                End Select
            Else
                Select Case ChartType
                    Case "DrawHeightChart2To20"
                        Return DrawHeightChart2To20(PtNo, PtSex)
                    Case "DrawWeightChart2To20"
                        Return DrawWeightChart2To20(PtNo, PtSex)
                    Case "DrawBMI2To20"
                        Return DrawBMI2To20(PtNo, PtSex)
                    Case "DrawGC36Height"
                        Return DrawGC36Height(PtNo, PtSex)
                    Case "DrawGC36Weight"
                        Return DrawGC36Weight(PtNo, PtSex)
                    Case "DrawGC36HeadCircum"
                        Return DrawGC36HeadCircum(PtNo, PtSex)
                    Case "DrawGC36BMI"
                        Return DrawGC36BMI(PtNo, PtSex)
                    Case Else
                        Return ""
                End Select
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("DrawGrowthChart " & ex.Message, Nothing, "", "")
            Return ""
        End Try
    End Function


#End Region

End Class
