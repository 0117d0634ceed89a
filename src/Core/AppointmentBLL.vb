Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' The booking page creates it and calls nothing on it.
    ''' </summary>
    Public Class AppointmentBLL
    End Class
End Namespace
