Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Turns the Criteria into a doctor query, runs it and maps each result row into a DoctorDto.
    ''' Department fields come from a LEFT JOIN, so a doctor without a department is still returned.
    ''' </summary>
    Public Class DoctorBLL
        ''' <summary>The doctors, with their department, that match every condition of the criteria.</summary>
        Public Function Retrieve(ByVal cri As Criteria) As List(Of DoctorDto)
            ' WHERE true lets every condition be appended with a leading AND. Empty criteria
            ' therefore return all doctors.
            Dim sql As String = "SELECT docode, docname, salutation, docqualification, departmentname FROM doctors LEFT JOIN departments USING (dept_id) WHERE true"
            Dim values As New List(Of Object)
            For Each item As Object() In cri.Items
                ' Column and operator are written into the SQL text as given, and only the value
                ' is bound. The placeholder number is values.Count before the Add, so the first
                ' item gets @p0 and the second @p1, matching Query's binding order.
                sql &= " AND " & item(0) & " " & item(1) & " @p" & values.Count
                values.Add(item(2))
            Next
            Dim DoctorList As New List(Of DoctorDto)
            For Each row As DataRow In Database.Query(sql & " ORDER BY docode", values.ToArray()).Rows
                ' ToString turns DBNull into "", for example departmentname for a doctor with no
                ' department.
                DoctorList.Add(New DoctorDto With {.DoCode = row("docode").ToString(), .DocName = row("docname").ToString(),
                    .Salutation = row("salutation").ToString(), .DocQualification = row("docqualification").ToString(),
                    .DepartmentName = row("departmentname").ToString()})
            Next
            Return DoctorList
        End Function
    End Class
End Namespace
