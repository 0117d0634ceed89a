Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Machines, their procedures, schedules, blockings and bookings.
    ''' </summary>
    Public Class CssdBLL

        ''' <summary>The booking columns in the order of BookingValues.</summary>
        Private Const BookingColumns As String = "eq_code, et_code, book_date, from_time, to_time, old_to_time, pt_no, sacode, salutation, pt_name, gender, dob, day_age, month_age, year_age, mobile, email, address1, address2, remarks, oral_charge, iv_charge, confirm, confirm_remarks, reference, ref_hosp_code, ref_doctor_code, do_code, pd_code, outlet_code, bill_counter_code, user_code, ho_code, token, serial_no, insurance, priority"

        ''' <summary>
        ''' Yields at most the one machine eqCode, and only when its category matches, so a wrong
        ''' category gives an empty table. The quoted upper-case aliases fix the column names that
        ''' callers read.
        ''' </summary>
        Public Function GetMachines(ByVal category As String, ByVal eqCode As String) As DataTable
            Return DataAccess.GetTable("SELECT e.eq_code AS ""EQ_CODE"", e.eq_name AS ""EQ_NAME"", t.et_name AS ""EQ_TYPE"", e.et_code AS ""EQ_TYPE_CODE"" FROM equipment e JOIN equipment_type t ON t.et_code = e.et_code WHERE e.category = @p0 AND e.eq_code = @p1", category, eqCode)
        End Function

        Public Function GetProceduresOfEquipment(ByVal eqCode As String, ByVal eqTypeCode As String) As DataTable
            ' Only procedures linked to the machine through equipment_procedure are returned,
            ' sorted by description. When eqTypeCode is not the machine's own type, the table is
            ' empty.
            Return DataAccess.GetTable("SELECT p.pd_code AS ""PD_CODE"", p.pd_desc AS ""PDC_DESC"" FROM equipment_procedure ep JOIN rad_procedure p ON p.pd_code = ep.pd_code JOIN equipment e ON e.eq_code = ep.eq_code WHERE ep.eq_code = @p0 AND e.et_code = @p1 ORDER BY p.pd_desc", eqCode, eqTypeCode)
        End Function

        ''' <summary>Radiology doctors; doCode "" lists them all.</summary>
        Public Function GetDoctorsForRadiology(ByVal doCode As String) As DataTable
            ' A non-empty code still passes only a doctor flagged radiology 'Y', so the code of
            ' any other doctor gives an empty table.
            Return DataAccess.GetTable("SELECT do_code AS ""DO_CODE"", do_name AS ""DOC_NAME"" FROM doctor WHERE radiology = 'Y' AND (@p0 = '' OR do_code = @p0) ORDER BY do_name", doCode)
        End Function

        Public Function GetReferenceDoctors() As DataTable
            ' Only doctors flagged referring 'Y', sorted by name.
            Return DataAccess.GetTable("SELECT do_code AS ""DO_CODE"", do_name AS ""DOC_NAME"" FROM doctor WHERE referring = 'Y' ORDER BY do_name")
        End Function

        Public Function GetReferenceHospitals() As DataTable
            ' Every referring hospital, unfiltered, sorted by name.
            Return DataAccess.GetTable("SELECT rh_code AS ""RH_CODE"", rh_name AS ""RHC_DESC"" FROM ref_hospital ORDER BY rh_name")
        End Function

        ''' <summary>
        ''' The machine's schedule rows in the hospital for each day from fromDate to toDate, with
        ''' the times on that day.
        ''' </summary>
        Public Function GetScheduleForMachine(ByVal eqCode As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal hoCode As Object) As DataTable
            ' generate_series yields midnight of each day from fromDate's day up to toDate. Adding
            ' that day to a schedule's time of day gives the real moment. For example, fromDate
            ' 5th 10:30, toDate 6th 00:00 and a row of 08:00-12:00 give 5th 08:00-12:00 and 6th
            ' 08:00-12:00. toDate's own day is always included, since its midnight is never later
            ' than toDate. With no break, ISBREAK is 'N' and the break columns come out NULL.
            ' ORDER BY 1 sorts by FromTime.
            Return DataAccess.GetTable("SELECT d + s.from_time AS ""FromTime"", d + s.to_time AS ""ToTime"", s.slot_minutes AS ""SlotDuation"", CASE WHEN s.break_start IS NULL THEN 'N' ELSE 'Y' END AS ""ISBREAK"", d + s.break_start AS ""BreakStartTime"", d + s.break_end AS ""BreakEndTime"" " &
                "FROM machine_schedule s CROSS JOIN generate_series(date_trunc('day', @p1::timestamp), @p2::timestamp, interval '1 day') AS g(d) WHERE s.eq_code = @p0 AND s.ho_code = @p3 ORDER BY 1", eqCode, fromDate, toDate, hoCode)
        End Function

        ''' <summary>
        ''' The machine's bookings in the date range, start and end as HHmm numbers; ptNo ""
        ''' takes every patient's.
        ''' </summary>
        Public Function GetAppointmentForMachine(ByVal eqCode As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal ptNo As String) As DataTable
            ' Times become HHmm integers, so 09:05 gives 905 and 14:30 gives 1430, and they order
            ' and compare as numbers within a day. The range is compared after the cast to date,
            ' so the times on fromDate and toDate do not narrow it. Cancelled bookings stay in,
            ' flagged in BOOK_CANCEL.
            Return DataAccess.GetTable("SELECT eq_code AS ""EQ_CODE"", bk_slno AS ""BK_SLNO"", to_char(from_time, 'HH24MI')::int AS ""ApBk_AppNFrom"", to_char(to_time, 'HH24MI')::int AS ""ApBk_AppNTo"", cancelled AS ""BOOK_CANCEL"" " &
                "FROM booking WHERE eq_code = @p0 AND book_date BETWEEN @p1::date AND @p2::date AND (@p3 = '' OR pt_no = @p3)", eqCode, fromDate, toDate, ptNo)
        End Function

        Public Function GetAppSlotBlockingForMachine(ByVal eqCode As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
            ' Uses the same HHmm integers and whole-day range as the bookings. Cancelled blockings
            ' are returned too, flagged in BLOCK_CANCEL, and no hospital narrows the rows.
            Return DataAccess.GetTable("SELECT to_char(from_time, 'HH24MI')::int AS ""ApBk_AppNFrom"", to_char(to_time, 'HH24MI')::int AS ""ApBk_AppNTo"", cancelled AS ""BLOCK_CANCEL"" " &
                "FROM slot_blocking WHERE eq_code = @p0 AND block_date BETWEEN @p1::date AND @p2::date", eqCode, fromDate, toDate)
        End Function

        ''' <summary>
        ''' The patient's bookings, newest first, at most maxRows. Status is "Cancelled", "Reserved"
        ''' for a booking on or after asOf, or "Past".
        ''' </summary>
        Public Function GetMachineAppointmentHistory(ByVal ptNo As String, ByVal asOf As Date, ByVal maxRows As Integer, ByVal includeCancelled As Boolean) As DataTable
            ' Cancellation is tested first, so a cancelled future booking reads Cancelled. asOf is
            ' cut to its date, so every booking on asOf's day is Reserved whatever its hour. With
            ' includeCancelled False, only rows with cancelled 'N' remain. The LEFT JOIN keeps
            ' bookings without a procedure, with Procedure then NULL.
            Return DataAccess.GetTable("SELECT to_char(b.book_date, 'DD/MM/YYYY') AS ""Date"", to_char(b.from_time, 'HH24:MI') AS ""From"", to_char(b.to_time, 'HH24:MI') AS ""To"", e.eq_name AS ""Machine"", " &
                "CASE WHEN b.cancelled = 'Y' THEN 'Cancelled' WHEN b.book_date >= @p1::date THEN 'Reserved' ELSE 'Past' END AS ""Status"", p.pd_desc AS ""Procedure"" " &
                "FROM booking b JOIN equipment e ON e.eq_code = b.eq_code LEFT JOIN rad_procedure p ON p.pd_code = b.pd_code WHERE b.pt_no = @p0 AND (@p3 OR b.cancelled = 'N') ORDER BY b.from_time DESC LIMIT @p2", ptNo, asOf, maxRows, includeCancelled)
        End Function

        Public Function GetAppoinmentDTO(ByVal appSerial As Long) As RadiologyDTO
            ' Reading BookingColumns keeps the columns read in step with the ones
            ' SaveRadiologyBooking writes. An unknown serial yields no row, so Rows(0) throws.
            Dim row As DataRow = DataAccess.GetTable("SELECT bk_slno, " & BookingColumns & ", cancelled FROM booking WHERE bk_slno = @p0", appSerial).Rows(0)
            ' Columns read through ToString turn NULL into ""; the others are assigned as they
            ' come, and DoCode keeps a NULL as DBNull. confirm and insurance give their first
            ' character through CChar, and Cancelled is True only for "Y". OldToTime and EditMode
            ' stay at their defaults.
            Return New RadiologyDTO With {.BK_SlNo = row("bk_slno"), .EquipmentCode = row("eq_code"), .EquipmentTypeCode = row("et_code").ToString, .BookDate = row("book_date"),
                .FromTime = row("from_time"), .ToTime = row("to_time"), .PatientNo = row("pt_no"), .SalutationCode = row("sacode").ToString, .Salutation = row("salutation").ToString,
                .PatientName = row("pt_name").ToString, .Gender = row("gender").ToString, .DOB = row("dob"), .DayAge = row("day_age"), .MonthAge = row("month_age"), .YearAge = row("year_age"),
                .Mobile = row("mobile").ToString, .Email = row("email").ToString, .Address1 = row("address1").ToString, .Address2 = row("address2").ToString, .Remarks = row("remarks").ToString,
                .OralChanrge = row("oral_charge"), .IVCharge = row("iv_charge"), .PTC_CONFIRM = CChar(row("confirm")), .ConfirmationRemarks = row("confirm_remarks").ToString,
                .Reference = row("reference").ToString, .RefHospCode = row("ref_hosp_code").ToString, .RefDoctorCode = row("ref_doctor_code").ToString, .DoCode = row("do_code"),
                .ProcCode = row("pd_code").ToString, .OutletCode = row("outlet_code").ToString, .BillCounterCode = row("bill_counter_code").ToString, .UserCode = row("user_code").ToString,
                .MultiHospitalCode = row("ho_code").ToString, .RadToken = row("token"), .SerialNo = row("serial_no").ToString, .Insindication = CChar(row("insurance")),
                .Priority = row("priority").ToString, .Cancelled = row("cancelled") = "Y"}
        End Function

        ''' <summary>
        ''' The page doubles apostrophes in name, address and remarks for SQL literals; they are
        ''' halved back here, as the values go in as parameters.
        ''' </summary>
        Private Function BookingValues(ByVal dto As RadiologyDTO) As List(Of Object)
            ' Position i in this list becomes @pi and pairs with the i-th name in BookingColumns,
            ' so both must keep the same 37 entries in the same order. The two flags store "Y"
            ' only for 'Y'c and "N" for anything else. A DoCode of "" or DBNull goes in as
            ' Nothing, since Convert.ToString gives "" for both, and DataAccess sends Nothing as
            ' NULL.
            Return New List(Of Object) From {dto.EquipmentCode, dto.EquipmentTypeCode, dto.BookDate, dto.FromTime, dto.ToTime, dto.OldToTime, dto.PatientNo.Trim, dto.SalutationCode, dto.Salutation,
                dto.PatientName.Replace("''", "'"), dto.Gender, dto.DOB, dto.DayAge, dto.MonthAge, dto.YearAge, dto.Mobile, dto.Email, dto.Address1.Replace("''", "'"), dto.Address2.Replace("''", "'"),
                dto.Remarks.Replace("''", "'"), dto.OralChanrge, dto.IVCharge, If(dto.PTC_CONFIRM = "Y"c, "Y", "N"), dto.ConfirmationRemarks.Replace("''", "'"), dto.Reference, dto.RefHospCode, dto.RefDoctorCode, If(Convert.ToString(dto.DoCode) = "", Nothing, dto.DoCode),
                dto.ProcCode, dto.OutletCode, dto.BillCounterCode, dto.UserCode, dto.MultiHospitalCode, dto.RadToken, dto.SerialNo, If(dto.Insindication = "Y"c, "Y", "N"), dto.Priority}
        End Function

        ''' <summary>
        ''' Inserts the booking, or with EditMode "E" updates booking BK_SlNo. Returns "Success", or
        ''' the failure's message.
        ''' </summary>
        Public Function SaveRadiologyBooking(ByVal dto As RadiologyDTO) As String
            Try
                Dim values As List(Of Object) = BookingValues(dto)
                ' Built from the 37 booking values before the serial is appended, this gives "@p0,
                ' ..., @p36", matching BookingColumns one for one.
                Dim names As String = String.Join(", ", Enumerable.Range(0, values.Count).Select(Function(i) "@p" & i))
                If dto.EditMode = "E" Then
                    values.Add(dto.BK_SlNo)
                    ' The serial, appended last, has index 37, so the WHERE reads @p37. One ROW
                    ' assignment sets all 37 columns. cancelled is not among them, so an edit
                    ' keeps the cancellation state. No changed row means the serial does not
                    ' exist.
                    If DataAccess.Execute("UPDATE booking SET (" & BookingColumns & ") = ROW(" & names & ") WHERE bk_slno = @p" & (values.Count - 1), values.ToArray) = 0 Then Return "Appointment not found"
                Else
                    ' Any EditMode other than "E", "" included, inserts. bk_slno is not in the
                    ' column list, so BK_SlNo plays no part here.
                    DataAccess.Execute("INSERT INTO booking (" & BookingColumns & ") VALUES (" & names & ")", values.ToArray)
                End If
                Return "Success"
            Catch ex As Exception
                ' Any exception from building the values or from the database ends here as its
                ' message only; nothing is rethrown or logged.
                Return ex.Message
            End Try
        End Function

        ''' <summary>Marks booking BK_SlNo cancelled with the DTO's remarks.</summary>
        Public Function CancelAppoinment(ByVal dto As RadiologyDTO) As Boolean
            ' True when a row changed and False for an unknown serial. A booking that is already
            ' cancelled is updated again and still gives True.
            Return DataAccess.Execute("UPDATE booking SET cancelled = 'Y', cancel_remarks = @p0 WHERE bk_slno = @p1", dto.Remarks, dto.BK_SlNo) > 0
        End Function
    End Class
End Namespace
