Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' The patient's date of birth, sex and measurements, and the reference percentiles, for the
    ''' growth charts. Readings come oldest first, only where the value was recorded.
    ''' </summary>
    Public Class GrowthChartBLL
        ''' <summary>
        ''' PtDob is text in DD/MM/YYYY, the form the chart code passes to ConvertToDate. PtYrs is
        ''' whole years from the date of birth, or the stored ptn_age when ptd_dob is null.
        ''' </summary>
        Public Function GetPatientDOBAndSex(ByVal Ptno As String) As DataTable
            Return Database.Query("SELECT to_char(ptd_dob, 'DD/MM/YYYY') AS PtDob, ptc_sex AS PtSex, " &
                "COALESCE(date_part('year', age(ptd_dob))::int, ptn_age) AS PtYrs FROM patients WHERE pt_no = @p0", Ptno)
        End Function

        Public Function GetPatient2To20Height(ByVal Ptno As String, ByVal dtPatient As DataTable, ByVal Type As String) As DataTable
            ' Returns yr and height for each visit with a recorded height, oldest first.
            Return Readings("height", "height IS NOT NULL", Ptno)
        End Function

        Public Function GetPatient2To20Weight(ByVal Ptno As String, ByVal dtPatient As DataTable, ByVal Type As String) As DataTable
            ' Weight is returned under the alias opn_Weight, next to yr.
            Return Readings("weight AS opn_Weight", "weight IS NOT NULL", Ptno)
        End Function

        Public Function GetPatient2To20BMI(ByVal Ptno As String, ByVal dtPatient As DataTable, ByVal Type As String) As DataTable
            ' Dividing height by 100 treats it as centimetres. For example, 20 kg at 110 cm gives
            ' 20 / 1.1² = 20 / 1.21 = 16.53. The height > 0 condition drops null and zero heights
            ' before the division.
            Return Readings("round(weight / (height / 100) ^ 2, 2) AS BMI", "weight IS NOT NULL AND height > 0", Ptno)
        End Function

        Public Function GetPatient36Height(ByVal Ptno As String) As DataTable
            ' mon is the visit month as two-digit text, for example "03", returned beside yr.
            Return Readings("to_char(visit_date, 'MM') AS mon, height", "height IS NOT NULL", Ptno)
        End Function

        Public Function GetPatient36Weight(ByVal Ptno As String) As DataTable
            Return Readings("to_char(visit_date, 'MM') AS mon, weight", "weight IS NOT NULL", Ptno)
        End Function

        Public Function GetPatient36HeadCirc(ByVal Ptno As String) As DataTable
            Return Readings("to_char(visit_date, 'MM') AS mon, hc", "hc IS NOT NULL", Ptno)
        End Function

        Public Function GetPatient36BMI(ByVal Ptno As String) As DataTable
            ' Returns the raw height and weight, and computes no BMI here. Only visits with both
            ' values recorded are included.
            Return Readings("height, weight", "height IS NOT NULL AND weight IS NOT NULL", Ptno)
        End Function

        Public Function GetDefaultValueGC2To20StatureForAge(ByVal PtSex As String, ByVal Type As String) As DataTable
            ' Reads the height chart rows of growth_reference, keyed by age under the name AGEMOS.
            Return Reference("height", "AGEMOS", PtSex, Type)
        End Function

        Public Function GetDefaultValueGC2To20WeightForAge(ByVal PtSex As String, ByVal Type As String) As DataTable
            Return Reference("weight", "AGEMOS", PtSex, Type)
        End Function

        Public Function GetDefaultValueGC2To20BMIForAge(ByVal PtSex As String, ByVal Type As String) As DataTable
            Return Reference("bmi", "AGEMOS", PtSex, Type)
        End Function

        Public Function GetDefaultValueGC36(ByVal PtSex As String, ByVal Type As String) As DataTable
            ' The chart key is weight36, and the rows are still keyed as AGEMOS.
            Return Reference("weight36", "AGEMOS", PtSex, Type)
        End Function

        Public Function GetDefaultValueGC36Height(ByVal PtSex As String, ByVal Type As String) As DataTable
            Return Reference("height36", "AGEMOS", PtSex, Type)
        End Function

        Public Function GetDefaultValueGC36HeadCirc(ByVal PtSex As String, ByVal Type As String) As DataTable
            Return Reference("hc36", "AGEMOS", PtSex, Type)
        End Function

        Public Function GetDefaultValueGC36WeightForLength(ByVal PtSex As String, ByVal Type As String) As DataTable
            ' Weight-for-length keys the rows on LENGTH_CM, so x holds a length here and not an
            ' age.
            Return Reference("wfl", "LENGTH_CM", PtSex, Type)
        End Function

        ' The visits' year (yr) and the given columns, where the condition holds.
        Private Function Readings(ByVal Columns As String, ByVal Condition As String, ByVal Ptno As String) As DataTable
            ' Columns and Condition are written into the SQL text, and only Ptno is bound as @p0.
            ' Ordering by visit_date puts the oldest reading first, so Select(...).FirstOrDefault
            ' in the chart code picks the earliest visit of a year.
            Return Database.Query("SELECT date_part('year', visit_date)::int AS yr, " & Columns &
                " FROM visits WHERE pt_no = @p0 AND " & Condition & " ORDER BY visit_date", Ptno)
        End Function

        ' PtSex "M" takes the male rows and any other value the female ones; Type "IN" takes the IN
        ' tables and any other value the US ones.
        Private Function Reference(ByVal Chart As String, ByVal Key As String, ByVal PtSex As String, ByVal Type As String) As DataTable
            ' Unquoted aliases such as AGEMOS and p3 come back lower-cased from PostgreSQL. The
            ' chart code still finds them because DataTable column lookup falls back to a
            ' case-insensitive match. Rows ascend by x, which the chart code's check against the
            ' previous category depends on.
            Return Database.Query("SELECT x AS " & Key & ", p3, p5, p10, p25, p50, p75, p85, p90, p95, p97, " &
                "gcc_p1, gcc_p15, gcc_p85, gcc_p99 FROM growth_reference WHERE chart = @p0 AND type = @p1 AND sex = @p2 ORDER BY x",
                Chart, If(Type = "IN", "IN", "US"), If(PtSex = "M", "M", "F"))
        End Function
    End Class
End Namespace
