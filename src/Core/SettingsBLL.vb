Namespace Cylaza.Sysatro.CAS.Core

    Public Class SettingsBLL

        ''' <summary>
        ''' The settings of the hospital the user signed in to (the session's HoCode).
        ''' </summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim settings As New HospitalSettingsDto
            Dim dt As DataTable = DataAccess.GetTable("SELECT appointment_mode FROM hospital WHERE ho_code = @p0", Web.HttpContext.Current.Session("HoCode"))
            If dt.Rows.Count > 0 Then settings.AppointmentMode = CInt(dt.Rows(0)(0))
            Return settings
        End Function
    End Class
End Namespace
