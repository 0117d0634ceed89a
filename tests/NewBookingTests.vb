''' <summary>
''' The booking page opened for a new booking, and the free end times FillFreeSlots lists.
''' </summary>
Public Class NewBookingTests

    <Fact>
    Public Sub NewBookingShowsTheSlotAndItsLists()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15"), inactive = Data.Title("N")
        Dim doctor = Data.NewCode("D"), referrer = Data.NewCode("D"), refHospital = Data.NewCode("R")
        Data.Sql("INSERT INTO doctor VALUES (@p0, 'Dr Reads', 'Y', 'N'), (@p1, 'Dr Sends', 'N', 'Y'); INSERT INTO ref_hospital VALUES (@p2, 'Sending Hospital')", doctor, referrer, refHospital)
        Data.Booking(eq, "10:30", "11:00")
        Dim browser = Site.SignedIn(ho)

        browser.Open(Data.PageUrl(eq, "09:30-20"))

        Assert.Equal(Data.DayText, browser.Value("lblAppDate"))
        Assert.Equal("09:30", browser.Value("lblAppStartTime"))
        Assert.Equal("Test Scanner " & eq, browser.Value("lblMachineName"))
        Assert.Equal("Type " & eq, browser.Value("lblMachineType"))
        ' A fresh machine offers exactly the placeholder "0" and its two procedures, A then B.
        Assert.Equal({"0", eq & "A", eq & "B"}, browser.Options("cmbProcedure"))
        Assert.Equal("0", browser.Options("cmbDoctor")(0))
        ' Doctors and referring doctors go to separate lists, each including the doctor row
        ' inserted for it above.
        Assert.Contains(doctor, browser.Options("cmbDoctor"))
        Assert.Contains(referrer, browser.Options("cmbRefDoctor"))
        Assert.Contains(refHospital, browser.Options("cmbRefHospital"))
        Assert.Equal("0", browser.Options("cmbSalutation")(0))
        Assert.DoesNotContain(inactive, browser.Options("cmbSalutation"))
        Assert.Equal({"09:45", "10:00", "10:15"}, browser.Options("cmbSlotTimeTo"))
        Assert.Equal("15 Minutes", browser.Value("lblAppDuration"))
        ' On a new booking the patient search panel is rendered, unlike on edit, where Tag finds
        ' no element.
        Assert.NotEqual("", browser.Tag("AppSearch"))
        Assert.Contains("inline-grid", browser.Tag("trchargesid"))
    End Sub

    <Fact>
    Public Sub ChargesRowIsHiddenForAHospitalWithoutCharges()
        Dim ho = Data.Hospital("N"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim browser = Site.SignedIn(ho)
        browser.Open(Data.PageUrl(eq, "09:30-20"))
        Assert.Contains("display:none", browser.Tag("trchargesid"))
    End Sub

    <Fact>
    Public Sub WithoutASessionTheSignInStandInSendsTheUserBack()
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, "09:00-12:00/15")
        Dim browser As New Site
        ' A browser without the sign-in cookie is redirected; Url holds the final address after
        ' redirects.
        browser.Open(Data.PageUrl(eq, "09:30-20"))
        Assert.Contains("/stubs/SignIn.aspx", browser.Url)

        browser.Post("btnSignIn", "txtUserCode=tester", "txtHoCode=" & ho)

        Assert.Contains("NewAppointment.aspx?Ecode=" & eq, browser.Url)
        Assert.Equal("09:30", browser.Value("lblAppStartTime"))
    End Sub

    <Fact>
    Public Sub AnUnknownMachineLandsOnTheErrorFormAndIsLogged()
        ' Data.NewCode("X") gives a code for which no machine was created.
        Dim browser = Site.SignedIn(Data.Hospital("Y")), unknown = Data.NewCode("X")
        browser.Open(Data.PageUrl(unknown, "09:30-20"))
        Assert.Contains("ErrorForm.aspx", browser.Url)
        Assert.Equal("Failed to Load Appointment Details.", browser.Value("lblMessage"))
        ' The log sits under the site folder, found by walking up from the test binaries to the
        ' first folder holding Web.config. If none is found, root becomes Nothing and the loop
        ' throws.
        Dim root = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(root.FullName, "Web.config"))
            root = root.Parent
        End While
        Assert.Contains("Ecode=" & unknown, IO.File.ReadAllText(IO.Path.Combine(root.FullName, "logs", "error.log")))
    End Sub

    ''' <summary>
    ''' taken lists "block|book HH:mm-HH:mm cancelled" items; expected is the end times offered
    ''' from start.
    ''' </summary>
    <Theory>
    <InlineData("09:00-10:00/15/09:00-09:30", "", "09:00", "09:30 09:45 10:00")>
    <InlineData("09:00-11:00/15/10:00-10:30", "", "09:30", "09:45")>
    <InlineData("09:00-11:00/15", "block 10:00-10:30 N", "09:30", "09:45")>
    <InlineData("09:00-11:00/15", "book 10:00-10:30 N", "09:30", "09:45")>
    <InlineData("09:00-10:00/15", "block 09:45-10:00 Y,book 09:45-10:00 Y", "09:30", "09:45 10:00")>
    <InlineData("09:00-10:10/20", "", "10:00", "10:20")>
    Public Sub FreeEndTimesFollowBreaksBlockingsAndBookings(ByVal schedule As String, ByVal taken As String, ByVal start As String, ByVal expected As String)
        Dim ho = Data.Hospital("Y"), eq = Data.Machine(ho, schedule)
        ' Each item such as "block 09:45-10:00 Y" splits into kind, span and the cancelled flag.
        ' Commas separate items, and empty entries are skipped, so "" adds nothing.
        For Each item In taken.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = item.Split(" "c), span = parts(1).Split("-"c)
            ' Bookings are made with an empty patient. The fifth case shows that items flagged Y
            ' (cancelled) leave their span free, so 09:45 and 10:00 are both offered.
            If parts(0) = "block" Then Data.Blocking(eq, span(0), span(1), parts(2)) Else Data.Booking(eq, span(0), span(1), "", parts(2))
        Next
        Dim browser = Site.SignedIn(ho)
        ' Only the start varies here; the "-15" part is the same for every case.
        browser.Open(Data.PageUrl(eq, start & "-15"))
        Assert.Equal(expected, String.Join(" ", browser.Options("cmbSlotTimeTo")))
    End Sub
End Class
