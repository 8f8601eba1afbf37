Imports System.Globalization
Imports System.IO

Namespace Cylaza.Sysatro.CAS.Core
    Public Class GenFunction
        ''' <summary>Parses the value's text in the given format; True when it did.</summary>
        Public Function ConvertToDate(ByVal Value As Object, ByRef Result As Date, Optional ByVal Format As String = "dd/MM/yyyy") As Boolean
            Return Date.TryParseExact(Convert.ToString(Value), Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
        End Function

        ''' <summary>Registers the script with the page's ScriptManager, run on document ready when AddScriptTag is True.</summary>
        Public Sub RunScript(ByVal Page As System.Web.UI.Page, ByVal Script As String, ByVal AddScriptTag As Boolean)
            If AddScriptTag Then Script = "$(document).ready(function() {   " & Script & "});"
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), Guid.NewGuid().ToString(), Script, True)
        End Sub

        ''' <summary>Appends the message, and the exception when one is given, to App_Data/ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Arg3 As String, ByVal Arg4 As String)
            Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss ") & Message &
                If(ex Is Nothing, "", Environment.NewLine & ex.ToString()) & Environment.NewLine)
        End Sub

        ''' <summary>Fills the template's [HospitalName], [HospitalAddress], [HospitalPhone] and [HospitalEmail].</summary>
        Public Sub HospitalInformation(ByRef Html As String, ByVal Arg2 As String)
            Dim dt As DataTable = Domain.Database.Query("SELECT hospitalname AS ""HospitalName"", address AS ""HospitalAddress"", " &
                "phone AS ""HospitalPhone"", email AS ""HospitalEmail"" FROM hospital LIMIT 1")
            For Each col As DataColumn In dt.Columns
                Html = Html.Replace("[" & col.ColumnName & "]", HttpUtility.HtmlEncode(If(dt.Rows.Count > 0, dt.Rows(0)(col).ToString(), "")))
            Next
        End Sub
    End Class
End Namespace
