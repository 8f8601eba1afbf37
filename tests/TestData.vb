Imports System.Configuration
Imports Npgsql

''' <summary>
''' The patients, doctors and visits that the tests read, stored through the schema once per run,
''' and the helpers that open the page and read a chart's XML.
''' </summary>
Public Class TestData
    Public Const Site As String = "http://127.0.0.1:8093/GrowthChart.aspx"
    ' A boy born 15/03/2010, measured in 2015 and 2016 (twice), and in 2025 above the default axes;
    ' a girl born 30/01/2024, measured in 03/2024, in 07/2024 (twice) and in 01/2026.
    Public Const Boy As String = "T-BOY", Girl As String = "T-GIRL"

    Shared Sub New()
        Execute("DELETE FROM patients WHERE pt_no LIKE 'T-%'; DELETE FROM doctors WHERE docode LIKE 'T-%';
            INSERT INTO hospital SELECT 'Test Clinic', '1 Main Road', '555-0100', 'desk@example.org' WHERE NOT EXISTS (SELECT 1 FROM hospital);
            INSERT INTO departments (departmentname) SELECT 'Paediatrics' WHERE NOT EXISTS (SELECT 1 FROM departments WHERE departmentname = 'Paediatrics');
            INSERT INTO doctors SELECT code, name, 'Dr.', degree, dept_id FROM departments,
                (VALUES ('T-D1', 'Asha Rao', 'MD'), ('T-D2', 'Vikram Sen', 'DCH')) AS d (code, name, degree) WHERE departmentname = 'Paediatrics' LIMIT 2;
            INSERT INTO doctor_settings VALUES ('T-D2', 'Consultant');
            INSERT INTO patients (pt_no, ptc_title, ptc_ptname, ptc_sex, ptd_dob, ptd_date) VALUES
                ('T-BOY', 'Mr', 'ravi kumar', 'M', '2010-03-15', '2015-06-01'), ('T-GIRL', 'Ms', 'mira', 'F', '2024-01-30', '2024-02-01'),
                ('T-10Y', 'Mr', 'arun', 'M', current_date - 3660, '2020-05-04'), ('T-1Y', 'Ms', 'lina', 'F', current_date - 400, current_date),
                ('T-4Y', 'Mr', 'omar', 'M', current_date - 1700, current_date);
            UPDATE patients SET ptc_loadd1 = 'Rose & Crown Lane' WHERE pt_no = 'T-10Y';
            INSERT INTO visits VALUES ('T-BOY', '2015-06-10', 110, 19, NULL), ('T-BOY', '2016-01-20', 116, 21, NULL),
                ('T-BOY', '2016-09-01', 118, 22, NULL), ('T-BOY', '2025-05-05', 208, 123, NULL),
                ('T-GIRL', '2024-03-12', 55, 4.5, 37), ('T-GIRL', '2024-07-10', 63, 6.8, 41), ('T-GIRL', '2024-07-25', 64, 7, 42),
                ('T-GIRL', '2026-01-15', 86, 12, 47), ('T-10Y', current_date - 30, 140, 33, NULL),
                ('T-1Y', current_date - 35, 75, 9, 45);")
    End Sub

    ''' <summary>Runs the SQL and returns the first value it selects, if any.</summary>
    Public Shared Function Execute(ByVal Sql As String) As Object
        Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("GrowthChart").ConnectionString)
            con.Open()
            Using cmd As New NpgsqlCommand(Sql, con)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The address of the page for the patient, Type and doctor.</summary>
    Public Shared Function PageUrl(ByVal PtNo As String, ByVal Type As String, Optional ByVal DoCode As String = "T-D1") As String
        Return Site & "?Pt_No=" & PtNo & "&Type=" & Type & "&doCode=" & DoCode & "&VisitDate=15/12/2026"
    End Function

    Public Shared Function OpenPage(ByVal PtNo As String, ByVal Type As String, Optional ByVal DoCode As String = "T-D1") As String
        Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString(PageUrl(PtNo, Type, DoCode))
        End Using
    End Function

    ''' <summary>The page method's answer, parsed as XML.</summary>
    Public Shared Function Chart(ByVal ChartType As String, ByVal PtNo As String, ByVal PtSex As String, ByVal Type As String) As XElement
        Return XElement.Parse(EMR_GrowthChart.DrawGrowthChart(ChartType, PtNo, PtSex, Type))
    End Function

    ''' <summary>The values of each dataset (the patient's is the last) at the first category with that label.</summary>
    Public Shared Function ValuesAt(ByVal Graph As XElement, ByVal Label As String) As List(Of String)
        Dim index As Integer = Graph.Element("categories").Elements("category").ToList().FindIndex(Function(c) c.@Label = Label)
        Assert.True(index >= 0, "no category " & Label)
        Return Graph.Elements("dataset").Select(Function(d) d.Elements("set").ElementAt(index).@value).ToList()
    End Function
End Class
