Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Partial Public Class EMR_GrowthChart
    Inherits System.Web.UI.Page

#Region " PATIENT DETAILS "
    ''' <summary>
    ''' Builds the patient summary from the GrowthChart.html template, and the footer from
    ''' PrintAreaBottom's markup. Both are filled by plain string replacement of bracketed
    ''' placeholders. The values come from the patient row for PT_NO in the request and from the
    ''' first doctor matched by doCode. Any exception is logged and swallowed, so the page still
    ''' renders, but in that case neither div is written.
    ''' </summary>
    Private Sub PatientDetails(Optional ByVal Mode As String = "")
        Dim InsuranceRecord As New InsuranceBLL
        Dim PatientBo As New PatientBLL
        Dim HospitalBo As New HospitalBLL
        Dim dt_Ptdetail As New DataTable
        Dim cri As New Criteria
        Dim LB_SummaryHTML As String = ""
        Dim LB_PrintHTMLContent As String = ""
        Dim DoctorList As New List(Of DoctorDto)
        Dim Doctor As New DoctorDto
        Dim sCalcAge As String = ""
        Dim DoctorBo As New DoctorBLL
        Dim sGetSetSysDocLbl As String = ""
        Dim dt_Doctor As New DataTable
        Dim objSet As New SettingsBLL
        Dim genFn As New GenFunction
        Dim sCalcDOB As String = ""
        Dim doBLL As New OpConsultBLL
        Dim doOPDto As New OpConsultDto
        Try
            ' The template is read from the site root's html folder on every call. A missing file
            ' throws and lands in the Catch, leaving both print areas untouched.
            Dim spath As String = Server.MapPath("~") & "\html\"
            Dim fi As New System.IO.FileInfo(spath & "GrowthChart.html")
            Dim sr As System.IO.StreamReader = fi.OpenText()
            ' The file's text is HTML-decoded once, before any substitution, so the values
            ' inserted afterwards, mostly HtmlEncoded, are not decoded again.
            LB_SummaryHTML = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            dt_Ptdetail = PatientBo.GetPatientById(Request("PT_NO"), "", "", "", "")
            cri.Clear()
            cri.Add("DoCode", "=", Request("doCode"), "")
            DoctorList = DoctorBo.Retrieve(cri)
            ' An empty DoctorDto stands in when no doctor matches doCode, so the
            ' DoctorList.Item(0) reads below always find an element.
            If DoctorList.Count = 0 Then DoctorList.Add(Doctor)

            ' With no patient row none of the placeholders is filled. The summary div gets the raw
            ' template, and the footer is emptied because LB_PrintHTMLContent stays "".
            If dt_Ptdetail.Rows.Count > 0 Then
                genFn.HospitalInformation(LB_SummaryHTML, "")

                'Patient Details
                LB_SummaryHTML = LB_SummaryHTML.Replace("[PatientID]", Server.HtmlEncode(CStr(dt_Ptdetail.Rows(0)("PT_NO"))))
                ' Dots are stripped from the title and ". " is appended, then the whole string is
                ' proper-cased. A title of "MR." gives "Mr. " ahead of the name, while a null or
                ' empty title leaves a bare ". " before it.
                LB_SummaryHTML = LB_SummaryHTML.Replace("[PatientName]", Server.HtmlEncode(StrConv(CStr(dt_Ptdetail.Rows(0)("PTC_TITLE").ToString().Replace(".", "") & ". ") & dt_Ptdetail.Rows(0)("PTC_PTNAME"), vbProperCase)))

                ' Two non-null lines are joined with a comma. If either is DBNull its ToString is
                ' empty and the lines run together without a separator, so "12 Main St" with a
                ' null second line gives "12 Main St". A non-null empty string still gets the
                ' comma.
                If (Not IsDBNull(dt_Ptdetail.Rows(0)("PTC_LOADD1"))) And (Not IsDBNull(dt_Ptdetail.Rows(0)("PTC_LOADD2"))) Then
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[Address1]", Server.HtmlEncode(CStr(dt_Ptdetail.Rows(0)("PTC_LOADD1").ToString() & "," & dt_Ptdetail.Rows(0)("PTC_LOADD2").ToString())))
                Else
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[Address1]", Server.HtmlEncode(CStr(dt_Ptdetail.Rows(0)("PTC_LOADD1").ToString() & dt_Ptdetail.Rows(0)("PTC_LOADD2").ToString())))
                End If

                ' Same joining rule as Address1, applied to the third and fourth address lines.
                If (Not IsDBNull(dt_Ptdetail.Rows(0)("PTC_LOADD3"))) And (Not IsDBNull(dt_Ptdetail.Rows(0)("PTC_LOADD4"))) Then
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[Address2]", Server.HtmlEncode(CStr(dt_Ptdetail.Rows(0)("PTC_LOADD3").ToString() & "," & dt_Ptdetail.Rows(0)("PTC_LOADD4").ToString())))
                Else
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[Address2]", Server.HtmlEncode(CStr(dt_Ptdetail.Rows(0)("PTC_LOADD3").ToString() & dt_Ptdetail.Rows(0)("PTC_LOADD4").ToString())))
                End If

                ' GetGender returns only fixed words, so this value is inserted without encoding.
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Sex]", GetGender(dt_Ptdetail.Rows(0)("PTC_SEX")))

                If Not IsDBNull(dt_Ptdetail.Rows(0)("PtAge")) Then
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[Age]", CStr(dt_Ptdetail.Rows(0)("PtAge")))
                Else
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[Age]", "")
                End If


                If IsDBNull(dt_Ptdetail.Rows(0)("PTD_DOB")) Then
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[DOB]", "")
                Else
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[DOB]", CDate(dt_Ptdetail.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                End If

                ' Trim turns a missing VisitDate (Nothing) into "", so an absent parameter takes
                ' the empty branch.
                If Trim(Request("VisitDate")).Length > 0 Then
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[DoVisit]", Server.HtmlEncode(CStr(Request("VisitDate"))))
                Else
                    LB_SummaryHTML = LB_SummaryHTML.Replace("[DoVisit]", "")
                End If

                LB_SummaryHTML = LB_SummaryHTML.Replace("[Home]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("PTC_LOPHONE").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Work]", Server.HtmlEncode(CStr(dt_Ptdetail.Rows(0)("PT_NO"))))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Email]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("PTC_EMAIL").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Mobile]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("PTC_MOBILE").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[DoctorName]", Server.HtmlEncode(CStr(DoctorList.Item(0).Salutation & " " & DoctorList.Item(0).DocName.ToString())))
                sGetSetSysDocLbl = objSet.GetDoctorSettings(DoctorList.Item(0).DoCode).DefaultDocLabel
                ' Falls back to "Doctor" when the doctor's settings give an empty label.
                If sGetSetSysDocLbl.Length <= 0 Then sGetSetSysDocLbl = "Doctor"
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Doctor Label]", Server.HtmlEncode(sGetSetSysDocLbl))

                LB_SummaryHTML = LB_SummaryHTML.Replace("[DocQualification]", Server.HtmlEncode(CStr(DoctorList.Item(0).DocQualification.ToString)))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Speciality]", Server.HtmlEncode(CStr(DoctorList.Item(0).DepartmentName.ToString())))
                ' Placeholder keys must match the template's text exactly, spelling included, or
                ' Replace leaves them in place.
                LB_SummaryHTML = LB_SummaryHTML.Replace("[SourceOfInromation]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("SOURCEOFINFORMATION").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Nationality]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("PTC_NATIONALITY").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Religion]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("RELIGION").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Region]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("REGION").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Occupation]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("OCCUPATION").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[MStatus]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("MARRITALSTATUS").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[NextKin]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("NEXTOFKIN").ToString()))
                LB_SummaryHTML = LB_SummaryHTML.Replace("[Relation]", Server.HtmlEncode(dt_Ptdetail.Rows(0)("KINRELATION").ToString()))
                ' Uses the server time at render, on a 12-hour clock with AM/PM. It is formatted
                ' with the invariant culture, so the output does not depend on the server's
                ' regional settings.
                LB_SummaryHTML = LB_SummaryHTML.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                ' sCalcDOB holds the PTD_DATE value here as dd/MM/yyyy, or "" when it is null.
                If IsDBNull(dt_Ptdetail.Rows(0)("PTD_DATE")) Then
                    sCalcDOB = ""
                Else
                    sCalcDOB = CDate(dt_Ptdetail.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If
                LB_SummaryHTML = LB_SummaryHTML.Replace("[RegDate]", sCalcDOB)
                LB_SummaryHTML = LB_SummaryHTML.Replace("[UserName]", StrConv(CStr(Session("UserName")), vbProperCase))


                'Print Area Bottom Details
                LB_PrintHTMLContent = PrintAreaBottom.InnerHtml
                ' The footer template is whatever markup PrintAreaBottom currently holds, and the
                ' method's final assignment overwrites it. Its placeholders therefore exist only
                ' for the first fill, which is why Page_Load calls this method only when the
                ' request is not a postback.
                LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                If IsDBNull(dt_Ptdetail.Rows(0)("PTD_DATE")) Then
                    sCalcDOB = ""
                Else
                    sCalcDOB = CDate(dt_Ptdetail.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If
                LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[RegDate]", sCalcDOB)
                LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[UserName]", StrConv(CStr(Session("UserName")), vbProperCase))
                LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[DocQualification]", Server.HtmlEncode(CStr(DoctorList.Item(0).DocQualification.ToString)))
                LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[Speciality]", Server.HtmlEncode(CStr(DoctorList.Item(0).DepartmentName.ToString())))
                LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[DoctorName]", Server.HtmlEncode(CStr(DoctorList.Item(0).Salutation & " " & DoctorList.Item(0).DocName.ToString())))

                ' Request("er") is compared numerically. A value of "1" adds the Nurse label,
                ' while a missing parameter converts to 0 and leaves the label empty.
                If Request("er") = 1 Then
                    LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[Nurse]", "Nurse")
                Else
                    LB_PrintHTMLContent = LB_PrintHTMLContent.Replace("[Nurse]", "")
                End If
            End If

            PrintAreaDiv.InnerHtml = LB_SummaryHTML
            PrintAreaBottom.InnerHtml = LB_PrintHTMLContent
            ' The summary stays in the page but is hidden on the client. The hide script is
            ' registered without the document-ready wrapper.
            RunScript("$('#PrintAreaDiv').css('display','none');")
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw URL, and passes the
            ' exception itself.
            genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' With addScriptTag set, Script is wrapped in a jQuery document-ready callback. The key
    ''' combines the current second with Rnd(1500), the next number in VB's random sequence, so
    ''' several blocks registered in one request get distinct keys; ScriptManager keeps only one
    ''' block per type and key. The final True makes ScriptManager add the script tags itself.
    ''' </summary>
    Private Sub RunScript(Script As String, Optional addScriptTag As Boolean = False)
        If addScriptTag Then Script = "$(document).ready(function() {   " & Script & "});"
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), Date.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Maps one-letter sex codes to words. Matching is case-sensitive, so "m", an empty string or
    ''' any unknown code yields "Other".
    ''' </summary>
    Private Function GetGender(GenderCode As String) As String
        Select Case GenderCode
            Case "M" : Return "Male"
            Case "F" : Return "Female"
            Case "T" : Return "Transgender"
            Case "O" : Return "Other"
            Case Else : Return "Other"
        End Select
    End Function
End Class
