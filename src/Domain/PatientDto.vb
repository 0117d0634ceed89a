Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' A registered patient.
    ''' </summary>
    Public Class PatientDto
        ''' <summary>
        ''' Text properties default to "" rather than Nothing. Retrieve sets every property from the
        ''' patient row.
        ''' </summary>
        Public Property PtNo As String = ""
        Public Property PtFullName As String = ""
        Public Property PtMobile As String = ""
        Public Property PtEmail As String = ""
        Public Property PtGender As String = ""
        ''' <summary>
        ''' Keeps Date's default when never set.
        ''' </summary>
        Public Property PtDOB As Date
        Public Property PtAddress1 As String = ""
        Public Property PtAddress2 As String = ""
        Public Property PtAddress3 As String = ""
        Public Property PtAddress4 As String = ""
        Public Property SalutationCode As String = ""
        ''' <summary>
        ''' Holds the patient's ptcode, with NULL read as "".
        ''' </summary>
        Public Property PatientType As String = ""
    End Class
End Namespace
