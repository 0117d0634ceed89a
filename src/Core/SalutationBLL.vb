Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Titles (Mr., Mrs., ...); a title with Active "N" is no longer offered for new patients.
    ''' </summary>
    Public Class SalutationBLL

        Public Function RetrieveAsDt(ByVal criteria As Criteria) As DataTable
            Dim values As New List(Of Object)
            Return DataAccess.GetTable("SELECT sacode AS ""SaCode"", saalias AS ""SaAlias"" FROM salutation" & criteria.ToWhere(values) & " ORDER BY sacode", values.ToArray)
        End Function
    End Class
End Namespace
