Namespace Cylaza.Sysatro.CAS.Core

    Public Class RadiologyBLL

        ''' <summary>
        ''' "Y" when the hospital takes oral and IV charges with a booking, "N" when not, "" for an
        ''' unknown hospital.
        ''' </summary>
        Public Function GetChargeStatusForHospital(ByVal hoCode As Object) As String
            Dim dt As DataTable = DataAccess.GetTable("SELECT charge_status FROM hospital WHERE ho_code = @p0", hoCode)
            Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0).ToString)
        End Function
    End Class
End Namespace
