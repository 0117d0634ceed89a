''' <summary>
''' A stored booking opened for edit (AE=E) or copied from the query string (Plist=CopyAppnt).
''' </summary>
Public Class EditCopyTests

    <Fact>
    Public Sub EditShowsTheStoredBookingWithoutItsOwnSpan()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15"), pt = Data.Patient("Edit Person"), title = Data.Title("N")
        Dim doctor = Data.NewCode("D"), referrer = Data.NewCode("D"), refHospital = Data.NewCode("R")
        Data.Sql("INSERT INTO doctor VALUES (@p0, 'Dr Reads', 'Y', 'N'), (@p1, 'Dr Sends', 'N', 'Y'); INSERT INTO ref_hospital VALUES (@p2, 'Sending Hospital')", doctor, referrer, refHospital)
        Dim serial = Data.Booking(eq, "10:00", "10:30", pt)
        ' Every column shown on the form is overwritten with a distinct value, so each assertion
        ' below can only pass if that column was read back into its own control.
        Data.Sql("UPDATE booking SET sacode = @p1, pt_name = 'Edit Person', gender = 'F', mobile = '0509', email = 'edit@test.io', address1 = '1 Road', remarks = 'Bring scans', " &
            "oral_charge = 12.5, iv_charge = 3, confirm = 'Y', confirm_remarks = 'Called', reference = 'Y', ref_hosp_code = @p2, ref_doctor_code = @p3, do_code = @p4, pd_code = @p5 WHERE bk_slno = @p0",
            serial, title, refHospital, referrer, doctor, eq & "B")
        ' The second booking at 11:00 bounds the end-time list: with it in place the last end
        ' offered after 10:00 is 10:45.
        Data.Booking(eq, "11:00", "11:15")
        Dim browser = Site.SignedIn(ho)

        browser.Open(Data.PageUrl(eq, "10:00-30", "&AE=E&AppSerial=" & serial & "&AppLhCode=" & ho))

        ' The patient number and type labels come from the patient record, not the booking row, so
        ' they show pt even though pt_name was changed above.
        Assert.Equal("Patient ID: " & pt, browser.Value("lblPatientID"))
        Assert.Equal("Kind " & pt, browser.Value("lblPatientType"))
        Assert.Equal(title, browser.Selected("cmbSalutation"))
        ' Money columns come back with two decimals: 12.5 shows as 12.50 and 3 as 3.00.
        Assert.Equal({"Edit Person", "0509", "edit@test.io", "1 Road", "Bring scans", "12.50", "3.00", "01/01/1990", "Called"},
            {"txtFirstName", "txtMobile", "txtEmail", "txtAddress", "txtRemarks", "txtoralcharges", "txtivcharge", "txtDOB", "txtconfirmationremarks"}.Select(AddressOf browser.Value))
        Assert.Equal({"F", refHospital, referrer, doctor, eq & "B"}, {"DdlGender", "cmbRefHospital", "cmbRefDoctor", "cmbDoctor", "cmbProcedure"}.Select(AddressOf browser.Selected))
        Assert.Contains("checked", browser.Tag("chkConfirm"))
        Assert.Contains("checked", browser.Tag("chkreference"))
        ' The booking being edited does not block itself: from 10:00 the ends 10:15, 10:30 and
        ' 10:45 are offered although 10:00-10:30 is stored, and the stored end 10:30 is
        ' preselected.
        Assert.Equal({"10:15", "10:30", "10:45"}, browser.Options("cmbSlotTimeTo"))
        Assert.Equal("10:30", browser.Selected("cmbSlotTimeTo"))
        Assert.Equal("E", browser.Value("hdnMode"))
        ' Tag returns an empty string when no element has that id, so this asserts the search
        ' panel is not rendered at all when editing.
        Assert.Equal("", browser.Tag("AppSearch"))
        Assert.Contains("disabled", browser.Tag("txtFirstName"))
        Assert.Contains("disabled", browser.Tag("cmbSalutation"))
        ' The regex requires a "Reserved" element carrying an inline background colour, not just
        ' the word.
        Assert.Matches("background-color:[^;""]+;?"">Reserved<", browser.Html)

        ' The same edit link with CopyMode=C still loads the booking but leaves hdnMode empty
        ' instead of "E".
        browser.Open(Data.PageUrl(eq, "10:00-30", "&AE=E&AppSerial=" & serial & "&AppLhCode=" & ho & "&CopyMode=C"))
        Assert.Equal("", browser.Value("hdnMode"))
    End Sub

    <Fact>
    Public Sub CopyFillsThePatientFromTheQueryString()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15"), title = Data.Title("Y")
        Dim browser = Site.SignedIn(ho)
        ' pdcode is left last and empty so each Open below can append its own procedure code to
        ' the same query string.
        Dim copy = "&AE=A&Plist=CopyAppnt&ptno=P123&ptname=Copy%20Person&sacode=" & title & "&mobno=0501&email=c@test.io&gender=female&dob=20/03/2000&address=5%20Lane&priority=High&pdcode="

        browser.Open(Data.PageUrl(eq, "09:30-15", copy & eq & "B"))

        ' The patient number from ptno fills both the label and the hidden box, and %20 in the
        ' query string arrives decoded as a space.
        Assert.Equal({"P123", "P123", "Copy Person", "0501", "c@test.io", "20/03/2000", "5 Lane", "High"},
            {"lblPatientID", "txtPatientId", "txtFirstName", "txtMobile", "txtEmail", "txtDOB", "txtAddress", "hidPriority"}.Select(AddressOf browser.Value))
        ' gender=female in the query string is mapped to the list value "F".
        Assert.Equal({title, "F", eq & "B"}, {"cmbSalutation", "DdlGender", "cmbProcedure"}.Select(AddressOf browser.Selected))
        Assert.Contains("disabled", browser.Tag("txtFirstName"))
        Assert.Contains("disabled", browser.Tag("cmbSalutation"))
        Assert.Contains("SetAge('20/03/2000');", browser.Html)
        Assert.Contains("$('#AppSearch').css('display','none');", browser.Html)

        ' A procedure code that is not in the machine's list leaves the placeholder "0" selected
        ' instead of failing the page.
        browser.Open(Data.PageUrl(eq, "09:30-15", copy & "NOTHERE"))
        Assert.Equal("0", browser.Selected("cmbProcedure"))
    End Sub

    ''' <summary>
    ''' A date of birth 26 years and monthsBack months ago, on a day of the month still ahead or
    ''' not; after edit and after picking such a patient, the boxes must show the whole years,
    ''' months and days since then.
    ''' </summary>
    <Theory>
    <InlineData(3, True)>
    <InlineData(3, False)>
    <InlineData(0, True)>
    <InlineData(-2, False)>
    Public Sub AgeBoxesShowTheTrueAge(ByVal monthsBack As Integer, ByVal dayAhead As Boolean)
        ' With monthsBack at -2 the month lies ahead of today's month, so the age comes out under
        ' 26 years.
        Dim month = Date.Today.AddMonths(-monthsBack)
        ' The day is capped at 28 so the date exists in every month. With dayAhead false it is the
        ' 1st, which has always passed by today.
        Dim dob As New Date(month.Year - 26, month.Month, If(dayAhead, Math.Min(Date.Today.Day + 1, 28), 1))
        Dim months = 0
        ' This counts whole months between dob and today. Example: today is the 15th, monthsBack
        ' is 3 and dayAhead is False, so dob is the 1st of the month 26 years and 3 months back.
        ' months reaches 315, and the expected boxes are 26, 3 and 14.
        While dob.AddMonths(months + 1) <= Date.Today
            months += 1
        End While
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim serial = Data.Booking(eq, "10:00", "10:30")
        ' Only the booking's own dob is changed, so the first check reads the age from the stored
        ' booking.
        Data.Sql("UPDATE booking SET dob = @p1 WHERE bk_slno = @p0", serial, dob)
        Dim browser = Site.SignedIn(ho)

        browser.Open(Data.PageUrl(eq, "10:00-30", "&AE=E&AppSerial=" & serial & "&AppLhCode=" & ho))

        ' Years and months come from splitting the month count. Days are counted from the last
        ' whole-month date to today.
        Dim age = {(months \ 12).ToString, (months Mod 12).ToString, (Date.Today - dob.AddMonths(months)).Days.ToString}
        Assert.Equal(age, {"txtAgeYears", "txtAgeMonths", "txtAgeDays"}.Select(AddressOf browser.Value))

        Dim pt = Data.Patient("Aged Person")
        ' The same dob is then put on a patient record, so picking that patient must compute an
        ' identical age.
        Data.Sql("UPDATE patient SET ptdob = @p1 WHERE ptno = @p0", pt, dob)
        browser.Open(Data.PageUrl(eq, "11:00-15"))
        browser.Post("btnRowClick", "hdnPatientId=" & pt)
        Assert.Equal(age, {"txtAgeYears", "txtAgeMonths", "txtAgeDays"}.Select(AddressOf browser.Value))
    End Sub
End Class
