''' <summary>
''' Finding and picking a patient on a new booking.
''' </summary>
Public Class PatientTests

    ''' <summary>
    ''' Each call makes a new hospital and machine, so tests using it share no bookings and open the
    ''' page at 09:30.
    ''' </summary>
    Private Shared Function NewBooking() As Site
        Dim ho = Data.Hospital("Y")
        Dim browser = Site.SignedIn(ho)
        browser.Open(Data.PageUrl(Data.Machine(ho, "09:00-12:00/15"), "09:30-15"))
        Return browser
    End Function

    <Fact>
    Public Sub SearchListsThePatientsPageByPage()
        ' A unique name keeps the twelve patients apart from any others in the database, so the
        ' page counts below are exact.
        Dim name = Data.NewCode("Paged ")
        Dim patients = Enumerable.Range(0, 12).Select(Function(i) Data.Patient(name)).ToList
        Dim browser = NewBooking()

        browser.Post("btnSearch", "txtSearchFullName=" & name)
        ' Ten of the twelve appear on the first page. AddressOf binds to the Html string as it is
        ' at this line, after the search.
        Assert.Equal(10, patients.Where(AddressOf browser.Html.Contains).Count)
        ' The booking form is not rendered while the search results are shown.
        Assert.Equal("", browser.Tag("AppContentDiv"))

        ' Grid paging is posted as a script postback: Post sets __EVENTTARGET to the grid, and
        ' Page$2 asks for the second page, holding the other two.
        browser.Post("grdPatients", "__EVENTARGUMENT=Page$2")
        Assert.Equal(2, patients.Where(AddressOf browser.Html.Contains).Count)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheSearchAndBringsBackTheForm()
        Dim browser = NewBooking()
        ' The search fields must be filled first so that Clear has something to empty.
        browser.Post("btnSearch", "txtSearchFullName=Nobody Of That Name", "txtSearchMobile=999")
        browser.Post("btnClear")
        Assert.Equal({"", ""}, {"txtSearchFullName", "txtSearchMobile"}.Select(AddressOf browser.Value))
        ' After Clear the form is back and the result list is gone.
        Assert.NotEqual("", browser.Tag("AppContentDiv"))
        Assert.Equal("", browser.Tag("SearchListDiv"))
    End Sub

    <Fact>
    Public Sub PickFillsTheFormFromThePatient()
        Dim pt = Data.Patient("Picked Person")
        ' The booking made for the patient on another hospital's machine does not stop them being
        ' picked here.
        Data.Booking(Data.Machine(Data.Hospital("Y"), "09:00-12:00/15"), "09:00", "09:15", pt)
        Dim browser = NewBooking()

        browser.Post("btnRowClick", "hdnPatientId=" & pt)

        ' The expected mobile, email, address and date of birth are the values Data.Patient gives
        ' a patient. Substring(1) drops the leading "P" from the number.
        Assert.Equal({"Patient ID: " & pt, "Kind " & pt, "Picked Person", "05" & pt.Substring(1), "mail" & pt.Substring(1) & "@test.io", "A Street, C Town, D Land", "14/05/1980"},
            {"lblPatientID", "lblPatientType", "txtFirstName", "txtMobile", "txtEmail", "txtAddress", "txtDOB"}.Select(AddressOf browser.Value))
        ' The picked patient's title and gender are selected in their lists as "1" and "F".
        Assert.Equal({"1", "F"}, {"cmbSalutation", "DdlGender"}.Select(AddressOf browser.Selected))
        Assert.Contains(">Reserved<", browser.Html)
        Assert.Contains("disabled", browser.Tag("txtFirstName"))
        Assert.Contains("disabled", browser.Tag("txtAddress"))
        Assert.Contains("disabled", browser.Tag("cmbSalutation"))
        Assert.Equal("", browser.Tag("AppSearch"))
    End Sub

    ''' <summary>
    ''' Search boxes "box=value;..." with {n} for the patient's six digits; found tells whether the
    ''' patient named "Crit {n} Name" must be among the results.
    ''' </summary>
    <Theory>
    <InlineData("txtSearchPatientID={n}", True)>
    <InlineData("txtSearchPatientID=P1{n}", False)>
    <InlineData("txtSearchMobile={n}", True)>
    <InlineData("txtSearchFullName={n} nAME", True)>
    <InlineData("txtSearchFullName=Crit {n};txtSearchGender=f", True)>
    <InlineData("txtSearchFullName=Crit {n};txtSearchGender=m", False)>
    <InlineData("txtSearchFullName=Crit {n};txtSearchDOB=14/05/1980", True)>
    <InlineData("txtSearchFullName=Crit {n};txtSearchDOB=15/05/1980", False)>
    <InlineData("txtSearchEmail=mail{n}@", True)>
    <InlineData("txtSearchNationality=atP{n}", True)>
    Public Sub EachSearchBoxMatchesExactlyOrByContainedText(ByVal boxes As String, ByVal found As Boolean)
        ' The number Data.Patient returns is "P" followed by digits, and number holds the digits
        ' alone.
        Dim number = Data.Patient("").Substring(1)
        ' The name is rewritten to "Crit <digits> Name" so the name cases can match on it. The ||
        ' operator concatenates in the SQL here.
        Data.Sql("UPDATE patient SET ptfullname = 'Crit ' || @p0 || ' Name' WHERE ptno = 'P' || @p0", number)
        Dim browser = NewBooking()
        ' Each ";"-separated box becomes its own change, after {n} is replaced with the digits.
        browser.Post("btnSearch", boxes.Replace("{n}", number).Split(";"c))
        ' Patient numbers appear as cell text, so ">P<digits><" marks this patient among the
        ' results. The "P1{n}" case shows that the number must match whole, while the name case
        ' "{n} nAME" matches by contained text regardless of letter case.
        Assert.Equal(found, browser.Html.Contains(">P" & number & "<"))
    End Sub

    <Fact>
    Public Sub ABadDateOfBirthWarnsAndTheSearchRunsWithoutIt()
        Dim pt = Data.Patient(Data.NewCode("Dob "))
        Dim browser = NewBooking()
        ' 31/02 is not a real date, so the date box is dropped with a warning and the number alone
        ' still finds the patient.
        browser.Post("btnSearch", "txtSearchPatientID=" & pt, "txtSearchDOB=31/02/1980")
        Assert.Contains("Invalid Date Format", browser.Html)
        Assert.Contains(">" & pt & "<", browser.Html)
    End Sub

    <Fact>
    Public Sub NoCriteriaOrNoMatchWarns()
        Dim browser = NewBooking()
        ' A post with every search box empty gives the criteria warning instead of a search.
        browser.Post("btnSearch")
        Assert.Contains("ShowError('Warning','Give atleast one criteria')", browser.Html)
        browser.Post("btnSearch", "txtSearchFullName=" & Data.NewCode("Nobody "))
        Assert.Contains("ShowError('Warning','No patient found in given criteria')", browser.Html)
    End Sub

    <Fact>
    Public Sub APatientInTheDeathRegisterIsRefused()
        Dim pt = Data.Patient("Late Person")
        Data.Sql("INSERT INTO death_register VALUES (@p0, CURRENT_DATE)", pt)
        Dim browser = NewBooking()
        browser.Post("btnRowClick", "hdnPatientId=" & pt)
        Assert.Contains("Patient already entered in death register, Unable to take appointment", browser.Html)
        ' After the refusal the form stays empty.
        Assert.Equal("", browser.Value("txtFirstName"))
    End Sub

    <Theory>
    <InlineData("Y")>
    <InlineData("N")>
    Public Sub ABlockingMessageHidesSaveAndAWarningKeepsIt(ByVal blocking As String)
        Dim pt = Data.Patient("Noted Person")
        ' blocking "Y" makes the message stop the booking; "N" makes it only a warning.
        Data.Sql("INSERT INTO patient_message (ptno, message, blocking) VALUES (@p0, 'see the desk', @p1)", pt, blocking)
        Dim browser = NewBooking()
        browser.Post("btnRowClick", "hdnPatientId=" & pt)
        ' The message is shown in title case, so "see the desk" becomes "See The Desk".
        Assert.Contains("$('#divPMessage').html('See The Desk')", browser.Html)
        ' The Save button is rendered only for a non-blocking message: Tag is empty when it is
        ' absent.
        Assert.Equal(blocking = "N", browser.Tag("btnSaveAppointment") <> "")
        Assert.Contains(If(blocking = "Y", "$('#btnMsgClose').show();", "$('#btnMsgOK').show();"), browser.Html)
    End Sub
End Class
