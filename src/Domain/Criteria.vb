Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Conditions "column operator value" that a Retrieve joins with AND.</summary>
    Public Class Criteria
        Friend ReadOnly Items As New List(Of Object())

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Sub Add(ByVal Column As String, ByVal Operation As String, ByVal Value As Object, ByVal Arg4 As String)
            Items.Add(New Object() {Column, Operation, Value})
        End Sub
    End Class
End Namespace
