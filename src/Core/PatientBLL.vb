Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Registered patients. Criteria name the patient columns: PtNo, PtFullName, PtMobile,
    ''' PtEmail, PtGender, PtDOB, PtNationality.
    ''' </summary>
    Public Class PatientBLL

        ''' <summary>
        ''' The matching patients as a table for a grid, PtNo first; orderBy "" sorts by number and
        ''' limit "" takes all.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal criteria As Criteria, ByVal orderBy As String, ByVal limit As String) As DataTable
            Dim values As New List(Of Object)
            Return DataAccess.GetTable("SELECT p.ptno AS ""PtNo"", s.saalias AS ""Title"", p.ptfullname AS ""Name"", p.ptgender AS ""Gender"", to_char(p.ptdob, 'DD/MM/YYYY') AS ""DOB"", p.ptmobile AS ""Mobile"", p.ptemail AS ""Email"", p.ptnationality AS ""Nationality"" " &
                "FROM patient p LEFT JOIN salutation s ON s.sacode = p.sacode" & criteria.ToWhere(values) & " ORDER BY " & If(orderBy = "", "ptno", orderBy) & If(limit = "", "", " LIMIT " & CInt(limit)), values.ToArray)
        End Function

        Public Function Retrieve(ByVal criteria As Criteria) As List(Of PatientDto)
            Dim values As New List(Of Object)
            Dim patients As New List(Of PatientDto)
            For Each row As DataRow In DataAccess.GetTable("SELECT * FROM patient" & criteria.ToWhere(values) & " ORDER BY ptno", values.ToArray).Rows
                patients.Add(New PatientDto With {.PtNo = row("ptno"), .PtFullName = row("ptfullname"), .PtMobile = row("ptmobile"), .PtEmail = row("ptemail"), .PtGender = row("ptgender"),
                    .PtDOB = row("ptdob"), .PtAddress1 = row("ptaddress1"), .PtAddress2 = row("ptaddress2"), .PtAddress3 = row("ptaddress3"), .PtAddress4 = row("ptaddress4"),
                    .SalutationCode = row("sacode").ToString, .PatientType = row("ptcode").ToString})
            Next
            Return patients
        End Function

        ''' <summary>
        ''' Patient numbers are stored as "P" and six digits: "42", "p42" and "P000042" are all
        ''' "P000042". Any other text is only trimmed and upper-cased.
        ''' </summary>
        Public Function PatientNumberConvert(ByVal number As String) As String
            Dim digits As String = number.Trim.ToUpper.TrimStart("P"c)
            If digits <> "" AndAlso digits.All(AddressOf Char.IsDigit) Then Return "P" & digits.PadLeft(6, "0"c)
            Return number.Trim.ToUpper
        End Function

        ''' <summary>
        ''' The patient's type code as PTCODE, or Nothing when the patient has none. Only the
        ''' number selects; the page passes four empty strings after it.
        ''' </summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal ParamArray unused() As String) As DataTable
            Dim dt As DataTable = DataAccess.GetTable("SELECT ptcode AS ""PTCODE"" FROM patient WHERE ptno = @p0 AND ptcode IS NOT NULL", ptNo)
            Return If(dt.Rows.Count = 0, Nothing, dt)
        End Function

        ''' <summary>
        ''' The type's description as PTC_DESC, or Nothing for an unknown type. Types are the same
        ''' in every hospital.
        ''' </summary>
        Public Function GetPatientType(ByVal hospitalCode As String, ByVal ptCode As String) As DataTable
            Dim dt As DataTable = DataAccess.GetTable("SELECT ptdesc AS ""PTC_DESC"" FROM patient_type WHERE ptcode = @p0", ptCode)
            Return If(dt.Rows.Count = 0, Nothing, dt)
        End Function

        ''' <summary>How many times the patient stands in the death register.</summary>
        Public Function CheckDeathStatus(ByVal ptNo As String) As Integer
            Return CInt(DataAccess.GetTable("SELECT count(*) FROM death_register WHERE ptno = @p0", ptNo).Rows(0)(0))
        End Function

        ''' <summary>
        ''' The patient's messages joined into message. True when one of them blocks booking, False
        ''' when they only warn or there are none.
        ''' </summary>
        Public Function GetPatientMessage(ByVal ptNo As String, ByRef message As String) As Boolean
            Dim blocks As Boolean = False
            message = ""
            For Each row As DataRow In DataAccess.GetTable("SELECT message, blocking FROM patient_message WHERE ptno = @p0 ORDER BY id", ptNo).Rows
                message = (message & " " & row("message")).Trim
                blocks = blocks OrElse row("blocking") = "Y"
            Next
            Return blocks
        End Function
    End Class
End Namespace
