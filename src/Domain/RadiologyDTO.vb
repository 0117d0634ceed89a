Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' One machine booking as the booking page fills and reads it.
    ''' </summary>
    Public Class RadiologyDTO
        ''' <summary>
        ''' Text defaults are "" so that BookingValues' Trim and Replace calls do not meet Nothing
        ''' unless a caller sets it.
        ''' </summary>
        Public Property PatientNo As String = ""
        Public Property SalutationCode As String = ""
        Public Property Salutation As String = ""
        Public Property PatientName As String = ""
        Public Property Gender As String = ""
        Public Property DOB As Date
        Public Property DayAge As Integer
        Public Property MonthAge As Integer
        Public Property YearAge As Integer
        Public Property Mobile As String = ""
        Public Property Email As String = ""
        Public Property Address1 As String = ""
        Public Property Address2 As String = ""
        Public Property Remarks As String = ""
        Public Property OralChanrge As Decimal
        Public Property IVCharge As Decimal
        ''' <summary>
        ''' Saving stores "Y" only for 'Y'c; any other character is stored as "N".
        ''' </summary>
        Public Property PTC_CONFIRM As Char = "N"c
        Public Property ConfirmationRemarks As String = ""
        Public Property Reference As String = ""
        Public Property RefHospCode As String = ""
        Public Property RefDoctorCode As String = ""
        ''' <summary>DBNull when the booking has no doctor, as the page tests.</summary>
        Public Property DoCode As Object = ""
        Public Property ProcCode As String = ""
        Public Property EquipmentCode As String = ""
        Public Property EquipmentTypeCode As String = ""
        Public Property BookDate As Date
        Public Property FromTime As Date
        Public Property ToTime As Date
        ''' <summary>
        ''' Saved to old_to_time but not read back by GetAppoinmentDTO.
        ''' </summary>
        Public Property OldToTime As Date
        Public Property OutletCode As String = ""
        Public Property BillCounterCode As String = ""
        Public Property UserCode As String = ""
        ''' <summary>
        ''' "E" makes SaveRadiologyBooking update booking BK_SlNo, and any other value inserts. It
        ''' is never loaded from the database.
        ''' </summary>
        Public Property EditMode As String = ""
        Public Property MultiHospitalCode As String = ""
        Public Property RadToken As Integer
        Public Property Insindication As Char = "N"c
        Public Property SerialNo As String = ""
        ''' <summary>
        ''' Ignored on insert; it selects the row for an edit or a cancel.
        ''' </summary>
        Public Property BK_SlNo As Long
        Public Property Priority As String = ""
        ''' <summary>
        ''' Read from the cancelled column, True only for "Y". Saving never writes it; only
        ''' CancelAppoinment sets cancelled.
        ''' </summary>
        Public Property Cancelled As Boolean
    End Class
End Namespace
