Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The settings of the signed-in hospital.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Enum AppointmentModes
            TimeSlot = 1
        End Enum

        Public Property AppointmentMode As AppointmentModes
    End Class
End Namespace
