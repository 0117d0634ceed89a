''' <summary>
''' Changing the end time, saving a booking, and cutting one to another slot.
''' </summary>
Public Class SaveTests

    Private Shared Function Stored(ByVal column As String, ByVal where As String, ByVal ParamArray values() As Object) As String
        Return Convert.ToString(Data.Sql("SELECT " & column & " FROM booking WHERE " & where, values))
    End Function

    <Fact>
    Public Sub ChangingTheEndTimeShowsTheNewDuration()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim browser = Site.SignedIn(ho)
        browser.Open(Data.PageUrl(eq, "09:30-15"))
        ' Choosing a new end posts the list itself. From 09:30 to 10:30 gives 60 minutes.
        browser.Post("cmbSlotTimeTo", "cmbSlotTimeTo=10:30")
        Assert.Equal("60 Minutes", browser.Value("lblAppDuration"))
    End Sub

    <Fact>
    Public Sub SaveStoresAPickedPatientsBookingAndItsSpanIsTaken()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15"), pt = Data.Patient("Saved Person"), doctor = Data.NewCode("D")
        ' ON CONFLICT makes the title insert harmless if '0A' already exists, and the patient is
        ' given that title so the saved sacode and salutation can be checked.
        Data.Sql("INSERT INTO salutation VALUES ('0A', 'Mx.', 'Y') ON CONFLICT DO NOTHING; UPDATE patient SET sacode = '0A' WHERE ptno = @p0; INSERT INTO doctor VALUES (@p1, 'Dr Reads', 'Y', 'N')", pt, doctor)
        Dim browser = Site.SignedIn(ho)
        ' Token, SerialNo and InsIndi come only from the query string. They show up in the last
        ' expected group as "7 S9 Y", where InsIndi=Insurance is stored as Y.
        browser.Open(Data.PageUrl(eq, "09:30-15", "&AE=A&Token=7&SerialNo=S9&InsIndi=Insurance"))
        browser.Post("btnRowClick", "hdnPatientId=" & pt)

        browser.Post("btnSaveAppointment", "cmbSlotTimeTo=10:00", "cmbDoctor=" & doctor, "cmbProcedure=" & eq & "B", "chkConfirm=on", "txtconfirmationremarks=Phoned",
            "chkreference=on", "txtRemarks=Fasting", "txtoralcharges=4.5", "txtivcharge=2", "txtAgeYears=46", "txtAgeMonths=7", "txtAgeDays=1", "hidPriority=Urgent")

        Assert.Contains("ShowError('Info','Data Saved Successfully')", browser.Html)
        ' The machine is new, so the only booking on it is the one just saved.
        Dim serial = Stored("bk_slno", "eq_code = @p0", eq)
        ' The patient's address is split over two columns, so address2 keeps its leading space.
        ' Charges are stored with two decimals (4.5 becomes 4.50), and the new booking is not
        ' cancelled (N).
        Assert.Equal(
            {pt, "0A", "Mx.", "Saved Person", "A Street", " C Town", "F", "1980-05-14", "46/7/1", "05" & pt.Substring(1), doctor, eq & "B", eq, "Y Phoned Y Fasting 4.50 2.00",
             Data.Day.ToString("yyyy-MM-dd") & " 09:30 10:00", "O1 B1 tester " & ho, "7 S9 Y Urgent N"},
            {"pt_no", "sacode", "salutation", "pt_name", "address1", "address2", "gender", "to_char(dob, 'YYYY-MM-DD')", "year_age || '/' || month_age || '/' || day_age", "mobile", "do_code", "pd_code", "et_code",
             "concat_ws(' ', confirm, confirm_remarks, reference, remarks, oral_charge, iv_charge)", "to_char(from_time, 'YYYY-MM-DD HH24:MI') || to_char(to_time, ' HH24:MI')",
             "concat_ws(' ', outlet_code, bill_counter_code, user_code, ho_code)", "concat_ws(' ', token, serial_no, insurance, priority, cancelled)"}.Select(Function(c) Stored(c, "bk_slno = @p0", CInt(serial))))

        ' The saved 09:30 booking now blocks: from 09:00 only 09:15 is offered.
        browser.Open(Data.PageUrl(eq, "09:00-15"))
        Assert.Equal({"09:15"}, browser.Options("cmbSlotTimeTo"))
        browser.Open(Data.PageUrl(eq, "09:30-30", "&AE=E&AppSerial=" & serial & "&AppLhCode=" & ho))
        Assert.Equal({"Saved Person", "Fasting"}, {"txtFirstName", "txtRemarks"}.Select(AddressOf browser.Value))
    End Sub

    <Fact>
    Public Sub SaveStoresAHandTypedPatientWithoutANumber()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim browser = Site.SignedIn(ho)
        browser.Open(Data.PageUrl(eq, "09:30-15"))
        Dim form = {"cmbSalutation=1", "txtFirstName=Walk O'In", "txtMobile=0511", "txtDOB=01/02/2003", "cmbProcedure=" & eq & "A"}
        browser.Post("btnSaveAppointment", form.Append("txtAgeDays=x").ToArray)
        Assert.Contains("ShowError('Error','Failed to Save Appointment')", browser.Html)

        browser.Post("btnSaveAppointment", form.Append("txtAgeDays=").ToArray)

        Assert.Contains("Data Saved Successfully", browser.Html)
        ' A patient typed by hand is stored with an empty pt_no and shows as "New Patient" when
        ' the booking is edited.
        Dim serial = Stored("bk_slno", "eq_code = @p0 AND pt_no = ''", eq)
        browser.Open(Data.PageUrl(eq, "09:30-15", "&AE=E&AppSerial=" & serial & "&AppLhCode=" & ho))
        Assert.Equal({"New Patient", "Walk O'In"}, {"lblPatientID", "txtFirstName"}.Select(AddressOf browser.Value))
    End Sub

    <Fact>
    Public Sub CutCancelsTheSourceOnlyAfterASuccessfulSave()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim source = Data.Booking(eq, "09:00", "09:15")
        ' CopyMode=X moves the 09:00 booking to a new slot at 11:00.
        Dim cut = Data.PageUrl(eq, "11:00-15", "&AE=E&AppSerial=" & source & "&AppLhCode=" & ho & "&CopyMode=X")
        Dim browser = Site.SignedIn(ho)
        ' With a 30-character serial number the save ends in an error, which lets the test check
        ' the failure path.
        browser.Open(cut & "&InsIndi=Cash&SerialNo=" & New String("9"c, 30))
        browser.Post("btnSaveAppointment")
        Assert.Contains("ShowError('Error','", browser.Html)
        ' count(*) OVER () puts the total row count on every row. "N 1" means the source is still
        ' not cancelled and no second booking was written.
        Assert.Equal("N 1", Stored("cancelled || ' ' || count(*) OVER ()", "bk_slno = @p0 OR eq_code = @p1", source, eq))

        browser.Open(cut)
        browser.Post("btnSaveAppointment")

        ' After a successful save the source is cancelled with the cut remark, and the new row at
        ' 11:00 carries the source's patient name.
        Assert.Equal("Y Cancelled From Cut operation", Stored("concat_ws(' ', cancelled, cancel_remarks)", "bk_slno = @p0", source))
        Assert.Equal("N Booked Patient", Stored("concat_ws(' ', cancelled, pt_name)", "eq_code = @p0 AND from_time::time = '11:00'", eq))
    End Sub

    <Fact>
    Public Sub EditUpdatesTheBookingInPlace()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim serial = Data.Booking(eq, "09:00", "09:15")
        Dim browser = Site.SignedIn(ho)
        browser.Open(Data.PageUrl(eq, "09:00-15", "&AE=E&AppSerial=" & serial & "&AppLhCode=" & ho))

        browser.Post("btnSaveAppointment", "cmbSlotTimeTo=09:45", "txtRemarks=Moved")

        ' Saving an edit writes no new row: the machine still has exactly one booking.
        Assert.Equal("1", Stored("count(*)", "eq_code = @p0", eq))
        Assert.Equal("Moved 09:45", Stored("remarks || to_char(to_time, ' HH24:MI')", "bk_slno = @p0", serial))
    End Sub

    ''' <summary>Each case breaks the field named first, and fields checked after it.</summary>
    <Theory>
    <InlineData("cmbSalutation=0;txtFirstName=", "Please Select Title")>
    <InlineData("txtFirstName=;txtMobile=", "Please Enter Patient Name")>
    <InlineData("txtMobile=;txtEmail=not an email", "Please Enter Mobile Number")>
    <InlineData("txtEmail=not an email;cmbProcedure=0", "Please Enter a Valid Email ID")>
    <InlineData("cmbProcedure=0", "Please Select a Procedure")>
    Public Sub ValidationStopsAtTheFirstFailure(ByVal changes As String, ByVal warning As String)
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim browser = Site.SignedIn(ho)
        browser.Open(Data.PageUrl(eq, "09:30-15"))
        Dim valid = {"cmbSalutation=1", "txtFirstName=Some One", "txtMobile=0512", "txtEmail=some@test.io", "cmbProcedure=" & eq & "A"}

        ' Changes are applied in order after the valid values, so "txtFirstName=" overrides "Some
        ' One". Each case also breaks a later field, to show that only the first failure is
        ' reported.
        browser.Post("btnSaveAppointment", valid.Concat(changes.Split(";"c)).ToArray)

        ' Exactly one warning must be rendered.
        Assert.Single(Regex.Matches(browser.Html, "ShowError\('Warning','[^']*'\)"))
        Assert.Contains("ShowError('Warning','" & warning & "')", browser.Html)
        ' A failed validation stores nothing.
        Assert.Equal("0", Stored("count(*)", "eq_code = @p0", eq))
    End Sub
End Class
