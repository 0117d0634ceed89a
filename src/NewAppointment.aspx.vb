' Runs a radiology booking dialog for one machine and one start time taken from the query string,
' in add, edit and copy modes. On first load it fills the lookup lists and reads the machine, then
' lists the free end times with FillFreeSlots. It then either loads a stored booking, prefills the
' form from copy parameters, or shows a patient search whose chosen row fills the form through
' btnRowClick_Click. SaveAppoinment runs ValidatePage, then copies control, session and query
' values into _RadDto and passes it to the business layer; after a cut it also cancels the source
' booking. Hidden fields and view state carry the machine codes, mode, priority and old end time
' from the first load to the save postback.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Globalization
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain

''' <summary>
''' Page class for the booking dialog; session state is required because HoCode, OutletCode,
''' BillCounterCode and UserCode are read from Session during load and save.
''' </summary>
Public Class RadiologyAppointmentPage
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents ScriptManager2 As Global.System.Web.UI.ScriptManager
    ''' <summary>
    ''' Patient number that btnRowClick_Click checks against the death register and then loads into
    ''' the form.
    ''' </summary>
    Protected WithEvents hdnPatientId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidmonthage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hiddayage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidyearage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hiddob As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidSex As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' End time that the edit branch of Page_Load worked out from the query Time; SaveAppoinment
    ''' joins it to the appointment date and sends it as OldToTime.
    ''' </summary>
    Protected WithEvents hidoldtotime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Priority copied from the query in copy mode and sent unchanged as Priority on save.
    ''' </summary>
    Protected WithEvents hidPriority As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtSearchPatientID As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchMobile As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchFullName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchGender As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchDOB As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchEmail As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchNationality As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSearch As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnClear As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnRowClick As Global.System.Web.UI.WebControls.Button
    Protected WithEvents AppSearch As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents grdPatients As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents SearchListDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblPatientID As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmbSalutation As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblPatientType As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DdlGender As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtFirstName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDOB As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAgeYears As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAgeMonths As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAgeDays As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtMobile As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAddress As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtEmail As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtRemarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents chkreference As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cmbRefDoctor As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbRefHospital As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkConfirm As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtconfirmationremarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtoralcharges As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtivcharge As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents trchargesid As Global.System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' Number of the loaded or chosen patient; SaveAppoinment uses it as PatientNo when it is not
    ''' blank.
    ''' </summary>
    Protected WithEvents txtPatientId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtArrived As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to "E" only in edit mode when no CopyMode parameter is present; SaveAppoinment sends it
    ''' as EditMode.
    ''' </summary>
    Protected WithEvents hdnMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents AppHistoryGrid As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents AppHistoryDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSaveAppointment As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents AppContentDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents lblAppDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppStartTimeCaption As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppStartTime As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppEndTimeCaption As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmbSlotTimeTo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbDoctor As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbProcedure As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblStotDurCaption As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppDuration As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMachineName As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMachineType As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Shows "A" in add mode and "E" in edit mode, as set by Page_Load.
    ''' </summary>
    Protected WithEvents lblAE As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Machine code and equipment type code from GetMachines, kept in hidden fields so the save
    ''' postback can still use them after the first load.
    ''' </summary>
    Protected WithEvents hdnMachineCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEqTypeCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdatePanel3 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents AppRightDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents NewAppointment As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Business object that every machine, schedule, appointment, blocking, procedure, history and
    ''' save call in this page goes through.
    ''' </summary>
    Private _cssdBll As New CssdBLL
    Private _Salutation As New SalutationBLL
    Dim nScheduleDuration As Integer
    Private _genFun As New GenFunction
    Dim _HospitalSettingDto As New HospitalSettingsDto
    Dim _SettingBll As New SettingsBLL
    ''' <summary>
    ''' A new page instance is built for each request, so on the save postback this starts as a
    ''' fresh DTO. Values loaded into it during the first load do not survive, and SaveAppoinment
    ''' must fill every field it needs from controls, hidden fields, session or query string.
    ''' </summary>
    Dim _RadDto As New RadiologyDTO

    ''' <summary>
    ''' Expects the query keys Ecode, Date (dd/MM/yyyy) and Time ("HH:mm-duration"), plus AE,
    ''' AppSerial, Plist and CopyMode depending on the mode; the charge row visibility is set on
    ''' every request, postbacks included.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs before any other work on every request, postbacks included.
        _genFun.CheckSession()
        ' Hidden at the start of every request; the edit branch, btnRowClick_Click and
        ' cmbSlotTimeTo_SelectedIndexChanged show it again when the history grid has rows.
        AppHistoryDiv.Visible = False
        If Not IsPostBack Then
            Dim objDoctor As New DoctorBLL()
            Dim clsAppointment As New AppointmentBLL()
            Dim clsSchedule As New ScheduleBLL()
            Dim clsCriteria As New Criteria
            Dim dt As New DataTable
            Dim dtSchedule As New DataTable
            Dim sMaxDuration As String = ""
            Dim objSpeciality As New SpecialityBLL()

            Try
                ' Doctor and reference lists are filled first, because the edit branch later sets
                ' SelectedValue on them and needs their items, including the blank "0" entry.
                LoadComboboxes()

                _HospitalSettingDto = _SettingBll.GetHospitalSettings()

                clsCriteria.Clear()
                ' New bookings offer only active salutations; the edit branch and
                ' btnRowClick_Click rebind without this filter.
                clsCriteria.Add("Active", "=", "Y", "")
                dt = _Salutation.RetrieveAsDt(clsCriteria)
                cmbSalutation.DataSource = dt
                cmbSalutation.DataTextField = "SaAlias"
                cmbSalutation.DataValueField = "SaCode"
                cmbSalutation.DataBind()
                ' The "--Select--" entry with value 0 sits at index 0, and ValidatePage refuses a
                ' save while it is selected.
                cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
                cmbSalutation.SelectedIndex = 0

                ' Only the first returned row is used for the machine name, type and codes.
                dt = _cssdBll.GetMachines("R", Request("Ecode").Trim)
                lblAppDate.InnerText = Request("Date")
                ' Time holds the start and the duration joined by a dash, so "09:30-15" gives a
                ' start of "09:30" here and a duration of "15" from Substring(6) below.
                lblAppStartTime.InnerText = Request("Time").Trim().Substring(0, 5)
                hdnMachineCode.Value = dt.Rows(0).Item("EQ_CODE").ToString()
                lblMachineName.InnerHtml = StrConv(dt.Rows(0).Item("EQ_NAME").ToString(), VbStrConv.ProperCase)
                lblMachineType.InnerHtml = (dt.Rows(0).Item("EQ_TYPE").ToString())
                hdnEqTypeCode.Value = dt.Rows(0).Item("EQ_TYPE_CODE").ToString()
                lblAppDuration.InnerText = Request("Time").Trim().Substring(6)

                If _HospitalSettingDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.TimeSlot Then
                    nScheduleDuration = (Val(Request("Time").Trim().Substring(6)))
                End If

                ' Must follow the two hidden-field assignments above, since the procedure list is
                ' read for that machine and equipment type.
                LoadProcedures(hdnMachineCode.Value, hdnEqTypeCode.Value)


                ' Copy mode: the patient details arrive as query parameters instead of from a
                ' stored booking or a search.
                If Request("Plist") = "CopyAppnt" Then
                    lblPatientID.InnerText = Request("ptno")
                    lblPatientID.Visible = True
                    txtPatientId.Value = lblPatientID.InnerText

                    txtFirstName.Value = Request("ptname")
                    ' Selects from the active-only list bound above; the list is then disabled so
                    ' the title cannot be changed.
                    cmbSalutation.SelectedValue = Request("sacode")
                    cmbSalutation.Enabled = False
                    txtFirstName.Attributes.Add("disabled", "disabled")
                    txtMobile.Value = Request("mobno")
                    txtEmail.Value = Request("email")
                    ' Only the first letter of the gender, upper-cased, is matched against the
                    ' list values, so "male" selects "M".
                    DdlGender.SelectedValue = UCase(Left(Trim(Request("gender")), 1))
                    txtDOB.Value = Request("dob")
                    txtAddress.Value = Request("address")
                    hidPriority.Value = Request("priority")

                    If IsNothing(Request("pdcode")) = False Then
                        Dim ProcedureCode As String = Request("pdcode").Trim
                        Dim dtProcedures As DataTable
                        Dim drProcedures As DataRow()
                        dtProcedures = _cssdBll.GetProceduresOfEquipment(hdnMachineCode.Value, hdnEqTypeCode.Value)
                        If dtProcedures.Rows.Count > 0 Then
                            ' Single quotes in the code are doubled so the DataTable filter
                            ' expression stays valid.
                            drProcedures = dtProcedures.Select("[PD_CODE]='" & Replace(ProcedureCode, "'", "''") & "'")
                            If drProcedures.Count > 0 Then
                                cmbProcedure.SelectedValue = ProcedureCode
                            Else
                                ' No matching procedure for this machine selects the blank "0"
                                ' entry that LoadProcedures puts at the top, so ValidatePage will
                                ' ask for a procedure.
                                cmbProcedure.SelectedValue = 0
                            End If
                        Else
                            cmbProcedure.SelectedIndex = 0
                        End If
                    End If

                    _genFun.RunScript(Me, "$('#AppSearch').css('display','none');", True)
                    ' The DOB is JavaScript-encoded before being placed inside the quoted argument
                    ' of the client SetAge call.
                    _genFun.RunScript(Me, "SetAge('" & Web.HttpUtility.JavaScriptStringEncode(Trim(txtDOB.Value)) & "')", True)
                    ' Called without AppSerial, so no existing booking is left out of the conflict
                    ' check.
                    FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"))

                ElseIf Request("AE") = "E" Then
                    ' Edit mode: the stored booking named by AppSerial is loaded, and the search
                    ' panel is hidden with the name, title and address locked.
                    lblAE.InnerText = "E"
                    AppSearch.Visible = False
                    ControlLock(True)

                    clsCriteria.Clear()
                    clsCriteria.Add("ApBk_SLNO", "=", Request("AppSerial"), "And")
                    clsCriteria.Add("ApBk_LocalHospitalCode", "=", Request("AppLhCode"), "")
                    ' The booking is read by AppSerial alone.
                    _RadDto = _cssdBll.GetAppoinmentDTO(Request("AppSerial"))

                    ' A booking with a patient number gets its ID label, appointment history and
                    ' patient type; one without is shown as "New Patient".
                    If _RadDto.PatientNo.Length > 0 Then
                        lblPatientID.InnerText = "Patient ID: " & _RadDto.PatientNo.Trim
                        lblPatientID.Visible = True
                        txtPatientId.Value = _RadDto.PatientNo
                        If _RadDto.PatientNo.Trim.Length > 0 Then
                            Dim dAppDate As Date
                            ' The appointment date label is parsed as dd/MM/yyyy and passed to the
                            ' history query with the patient number.
                            _genFun.ConvertToDate(lblAppDate.InnerHtml, dAppDate, "dd/MM/yyyy")

                            Dim AppHistory As DataTable
                            AppHistory = _cssdBll.GetMachineAppointmentHistory(_RadDto.PatientNo, dAppDate, 500, False)

                            AppHistoryGrid.DataSource = AppHistory
                            AppHistoryGrid.DataBind()
                            ' Must run after DataBind, since it colours the rows the grid has just
                            ' created.
                            BindGridColor()
                            If AppHistory.Rows.Count > 0 Then
                                AppHistoryDiv.Visible = True
                            Else
                                AppHistoryDiv.Visible = False
                            End If

                            Dim PatientBusinessLogic As New PatientBLL
                            Dim PtCode As String = ""
                            Dim dtPatient As New DataTable
                            Dim dtptCode As New DataTable
                            ' Only the first returned row's PTCODE is used to look up the patient
                            ' type description.
                            dtptCode = PatientBusinessLogic.GetPatientById(_RadDto.PatientNo.Trim(), "", "", "", "")
                            If Not IsNothing(dtptCode) Then
                                PtCode = dtptCode.Rows(0)("PTCODE").ToString()
                            End If

                            If PtCode.Trim.Length > 0 Then
                                dtPatient = PatientBusinessLogic.GetPatientType("", PtCode)

                                If Not IsNothing(dtPatient) Then
                                    lblPatientType.InnerText = dtPatient.Rows(0)("PTC_DESC").ToString()
                                End If
                            Else
                                lblPatientType.InnerText = ""
                            End If


                        Else
                            AppHistoryDiv.Visible = False
                        End If
                    Else
                        lblPatientID.InnerText = "New Patient"
                        lblPatientID.Visible = True
                    End If

                    If Not IsDBNull(_RadDto.SalutationCode) Then

                        clsCriteria.Clear()
                        ' Rebound without the Active filter so an inactive stored salutation can
                        ' still be selected. The "--Select--" item goes back at index 0, which
                        ' ValidatePage rejects.
                        dt = _Salutation.RetrieveAsDt(clsCriteria)
                        cmbSalutation.DataSource = dt
                        cmbSalutation.DataTextField = "SaAlias"
                        cmbSalutation.DataValueField = "SaCode"
                        cmbSalutation.DataBind()
                        cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))

                        ' The stored salutation code is selected from the list rebound above; it
                        ' has every salutation, so inactive ones can still be found.
                        cmbSalutation.SelectedValue = _RadDto.SalutationCode

                    Else
                        cmbSalutation.SelectedIndex = 0
                    End If


                    txtFirstName.Value = _RadDto.PatientName.Trim
                    txtMobile.Value = _RadDto.Mobile
                    txtEmail.Value = _RadDto.Email
                    txtAddress.Value = _RadDto.Address1
                    txtRemarks.Value = _RadDto.Remarks
                    txtoralcharges.Value = _RadDto.OralChanrge
                    txtivcharge.Value = _RadDto.IVCharge
                    ' The stored DOB is shown as dd/MM/yyyy with the invariant culture, matching
                    ' the format SaveAppoinment parses back.
                    txtDOB.Value = _RadDto.DOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)

                    Dim DOB As Date
                    DOB = If(IsDBNull(_RadDto.DOB) = True, Date.Today, _RadDto.DOB)
                    ' Age boxes are filled only when the DOB is not today; a DOB of today leaves
                    ' them as they are.
                    If DateDiff(DateInterval.Day, DOB, Date.Today()) <> 0 Then
                        ' DateDiff by Year and by Month counts calendar boundaries, so each
                        ' overshoots when the birthday is still ahead. The months step back one
                        ' when the day of the month is still ahead, and the borrow fixes the years.
                        ' Example: born 20 November, seen 15 March 14 calendar years later, -8
                        ' months become -9, then 13 years, 3 months and 23 days.
                        Dim iYears = DateDiff(DateInterval.Year, DOB, Date.Today())
                        Dim iMonths As Long = DateDiff(DateInterval.Month, DOB.AddYears(iYears), Date.Today())
                        If DOB.AddYears(iYears).AddMonths(iMonths) > Date.Today() Then iMonths -= 1
                        If iMonths < 0 Then
                            iYears = iYears - 1
                            iMonths = 12 + iMonths
                        End If

                        ' Days left over after the whole years and months are added back to the
                        ' DOB.
                        Dim iDays As Long = (DateDiff(DateInterval.Day, DOB.AddYears(iYears).AddMonths(iMonths), Date.Today()))
                        txtAgeDays.Value = iDays
                        txtAgeMonths.Value = iMonths
                        txtAgeYears.Value = iYears
                    End If

                    DdlGender.SelectedValue = _RadDto.Gender

                    ' Only a stored value of "Y" ticks the confirmation box; any other value
                    ' clears it.
                    Select Case _RadDto.PTC_CONFIRM.ToString.Trim
                        Case "Y"
                            chkConfirm.Checked = True
                        Case Else
                            chkConfirm.Checked = False
                    End Select

                    If _RadDto.Reference.Trim = "Y" Then
                        chkreference.Checked = True
                    Else
                        chkreference.Checked = False
                    End If
                    txtconfirmationremarks.Value = _RadDto.ConfirmationRemarks

                    ' A blank hospital or doctor code selects the "0" entry that LoadComboboxes
                    ' adds, which SaveAppoinment turns back into an empty code.
                    If Not IsDBNull(_RadDto.RefHospCode) AndAlso _RadDto.RefHospCode <> "" Then
                        cmbRefHospital.SelectedValue = _RadDto.RefHospCode
                    Else
                        cmbRefHospital.SelectedValue = "0"
                    End If
                    If Not IsDBNull(_RadDto.RefDoctorCode) AndAlso _RadDto.RefDoctorCode <> "" Then
                        cmbRefDoctor.SelectedValue = _RadDto.RefDoctorCode
                    Else
                        cmbRefDoctor.SelectedValue = "0"
                    End If

                    ' AppSerial is passed so the booking being edited does not block its own time
                    ' range in the free-slot check.
                    FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"), Request("AppSerial"))

                    Dim sTime As Date
                    Dim dDefaultEndTime As Date

                    ' Default end time is start plus the duration from the query: "09:30-15" gives
                    ' 09:45, which is selected in the list and also kept in hidoldtotime.
                    Dim timeParts() As String = Request("Time").Split("-")
                    _genFun.ConvertToTime(timeParts(0), sTime, "HH:mm")

                    dDefaultEndTime = sTime.AddMinutes(Val(lblAppDuration.InnerHtml))

                    cmbSlotTimeTo.SelectedValue = dDefaultEndTime.ToString("HH:mm", CultureInfo.InvariantCulture)
                    hidoldtotime.Value = dDefaultEndTime.ToString("HH:mm", CultureInfo.InvariantCulture)

                    ' A missing CopyMode compares equal to "" in VB, so this branch runs exactly
                    ' when CopyMode is absent and marks the save as an edit. Both branches load
                    ' the stored doctor and procedure the same way.
                    If Request("CopyMode") Is Nothing AndAlso Request("CopyMode") = "" Then
                        hdnMode.Value = "E"
                        If Not IsDBNull(_RadDto.DoCode) Then
                            cmbDoctor.SelectedValue = _RadDto.DoCode
                        Else
                            cmbDoctor.SelectedValue = "0"
                        End If

                        If Not IsDBNull(_RadDto.ProcCode) Then
                            cmbProcedure.SelectedValue = _RadDto.ProcCode
                        Else
                            cmbProcedure.SelectedValue = "0"
                        End If

                    Else

                        If Not IsDBNull(_RadDto.DoCode) Then
                            cmbDoctor.SelectedValue = _RadDto.DoCode
                        Else
                            cmbDoctor.SelectedValue = "0"
                        End If

                        If Not IsDBNull(_RadDto.ProcCode) Then
                            cmbProcedure.SelectedValue = _RadDto.ProcCode
                        Else
                            cmbProcedure.SelectedValue = "0"
                        End If

                    End If

                Else
                    ' Add mode: free end times are listed, the search panel is shown and the name,
                    ' title and address stay editable.
                    FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"), Request("AppSerial"))
                    lblAE.InnerText = "A"
                    AppSearch.Visible = True
                    ControlLock(False)
                    txtSearchPatientID.Focus()
                End If

                ' When FillFreeSlots found at least one end time, the duration label is rebuilt
                ' from the start time and the selected end. A start of 09:30 with 10:00 selected
                ' shows "30 Minutes".
                If cmbSlotTimeTo.SelectedIndex >= 0 Then
                    Dim tFromDate As Date = Nothing
                    Dim tToDate As Date = Nothing
                    _genFun.ConvertToTime(Request("Time").Substring(0, 5), tFromDate, "HH:mm")
                    _genFun.ConvertToTime(cmbSlotTimeTo.SelectedItem.ToString(), tToDate, "HH:mm")
                    lblAppDuration.InnerHtml = (DateDiff(DateInterval.Minute, tFromDate, tToDate)) & " Minutes"

                End If

            Catch ex As Exception
                ' Any load failure is logged with the method name and URL, and the user is sent to
                ' the error page.
                _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                Response.Redirect("ErrorForm.aspx?Message=Failed to Load Appointment Details.")
            Finally
                ' Runs whether or not the load failed or redirected.
                dt.Dispose()
                dtSchedule.Dispose()
            End Try
        End If

        ' On postbacks the client reference checkbox handlers are run again so the reference
        ' fields keep their enabled state and visibility.
        If IsPostBack Then
            _genFun.RunScript(Me, "var $chk = $('#chkreference');ChangeDisable($chk);", False)
            _genFun.RunScript(Me, "showreftxt();", False)
        End If

        Dim sChargeStatus As String

        Dim objRadiology As New RadiologyBLL
        ' Charge status for the session's hospital decides whether the oral and IV charge row is
        ' shown.
        sChargeStatus = objRadiology.GetChargeStatusForHospital(Session("HoCode"))

        ' Only "N" and "Y" change the row's style; any other status leaves the markup's style as
        ' it is.
        Select Case sChargeStatus
            Case "N"

                trchargesid.Style.Add("display", "none")

            Case "Y"

                trchargesid.Style.Add("display", "inline-grid")

        End Select

    End Sub

    Protected Sub btnSearch_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.ServerClick
        ' Any message shown earlier is cleared before the new search.
        ShowMessage("")
        SearchPatient()
    End Sub

    Protected Sub grdPatients_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdPatients.PageIndexChanging
        ' GridView paging needs the data bound again, so the new page index is set and the whole
        ' search is rerun from the search boxes.
        grdPatients.PageIndex = e.NewPageIndex
        SearchPatient()
    End Sub

    Protected Sub cmbSlotTimeTo_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbSlotTimeTo.SelectedIndexChanged
        ' The duration is recomputed from the start part of Time and the newly chosen end; picking
        ' 10:15 for a 09:30 start shows "45 Minutes".
        If cmbSlotTimeTo.SelectedIndex >= 0 Then
            Dim tFromDate As Date = Nothing
            Dim tToDate As Date = Nothing
            Dim timeParts() As String = Request("Time").Split("-")
            _genFun.ConvertToTime(timeParts(0), tFromDate, "HH:mm")
            _genFun.ConvertToTime(cmbSlotTimeTo.SelectedItem.ToString(), tToDate, "HH:mm")
            lblAppDuration.InnerHtml = (DateDiff(DateInterval.Minute, tFromDate, tToDate)) & " Minutes"
            ' Page_Load hides the history panel on every request, so it is shown again here when
            ' the grid still holds rows from view state.
            If AppHistoryGrid.Rows.Count > 0 Then
                AppHistoryDiv.Visible = True
            End If
        End If

        cmbSlotTimeTo.Focus()
    End Sub

    Protected Sub btnSaveAppointment_ServerClick(sender As Object, e As System.EventArgs) Handles btnSaveAppointment.ServerClick
        SaveAppoinment()
    End Sub

    Protected Sub btnClear_ServerClick(sender As Object, e As System.EventArgs) Handles btnClear.ServerClick
        ' Empties every search box, brings back the booking form and hides the result list.
        txtSearchDOB.Value = ""
        txtSearchEmail.Value = ""
        txtSearchFullName.Value = ""
        txtSearchGender.Value = ""
        txtSearchMobile.Value = ""
        txtSearchNationality.Value = ""
        txtSearchPatientID.Value = ""
        AppContentDiv.Visible = True
        AppContentDiv.Style("Display") = "block"
        SearchListDiv.Visible = False
        SearchListDiv.Style("Display") = "none"
        txtPatientId.Focus()
    End Sub

    ''' <summary>
    ''' Fills the booking form from the patient chosen in the search grid, unless that patient is in
    ''' the death register.
    ''' </summary>
    Protected Sub btnRowClick_Click(sender As Object, e As System.EventArgs) Handles btnRowClick.Click
        Dim clsBll As New PatientBLL
        Dim clsCriteria As New Criteria
        Dim dt As DataTable
        Dim DtAppointmentHistory As New DataTable
        Dim dtPatientType As New DataTable
        Dim _PatientCriDto As PatientDto = New PatientDto
        Dim Allergy As String = " "
        clsCriteria.Clear()
        ' Bound without the Active filter so the patient's stored salutation can be selected. The
        ' "--Select--" item goes back at index 0, which ValidatePage rejects.
        dt = _Salutation.RetrieveAsDt(clsCriteria)

        cmbSalutation.DataSource = dt
        cmbSalutation.DataTextField = "SaAlias"
        cmbSalutation.DataValueField = "SaCode"
        cmbSalutation.DataBind()
        cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
        Dim DeathStatus As Integer = 0
        DeathStatus = (New PatientBLL).CheckDeathStatus(hdnPatientId.Value)

        ' A patient found in the death register cannot be booked; the result list is hidden and
        ' the search ID box is cleared for a new search.
        If DeathStatus > 0 Then
            ShowMessage("Patient already entered in death register, Unable to take appointment")
            SearchListDiv.Style("Display") = "none"
            txtSearchPatientID.Value = ""
            txtSearchPatientID.Focus()
        Else
            clsCriteria.Add("PtNo", "=", hdnPatientId.Value, "")
            ' The first patient returned for the number is used.
            _PatientCriDto = clsBll.Retrieve(clsCriteria)(0)
            AppContentDiv.Visible = True
            AppContentDiv.Style("Display") = "block"
            SearchListDiv.Visible = False
            SearchListDiv.Style("Display") = "none"

            txtFirstName.Value = _PatientCriDto.PtFullName
            txtMobile.Value = _PatientCriDto.PtMobile
            txtEmail.Value = _PatientCriDto.PtEmail
            txtPatientId.Value = _PatientCriDto.PtNo
            lblPatientID.InnerText = "Patient ID: " & _PatientCriDto.PtNo
            txtPatientId.Value = _PatientCriDto.PtNo
            ' A patient type code is turned into its description; a blank code clears the label.
            If _PatientCriDto.PatientType.Trim.Length > 0 Then

                dtPatientType = clsBll.GetPatientType("", _PatientCriDto.PatientType)

                If Not IsNothing(dtPatientType) Then
                    lblPatientType.InnerText = dtPatientType.Rows(0)("PTC_DESC").ToString()
                End If
            Else
                lblPatientType.InnerText = ""
            End If

            lblPatientID.Visible = True
            ' Selected from the unfiltered salutation list bound at the start of this method.
            cmbSalutation.SelectedValue = _PatientCriDto.SalutationCode

            ' Non-blank address lines are joined with ", "; lines "12 Main St", "", "North Side",
            ' "" become "12 Main St, North Side".
            Dim StrAddress As String = ""
            If _PatientCriDto.PtAddress1.Trim.Length > 0 Then
                StrAddress = _PatientCriDto.PtAddress1.Trim
            End If
            If _PatientCriDto.PtAddress2.Trim.Length > 0 Then
                If StrAddress.Length > 0 Then
                    StrAddress = StrAddress & ", " & _PatientCriDto.PtAddress2.Trim
                Else
                    StrAddress = _PatientCriDto.PtAddress2.Trim
                End If
            End If
            If _PatientCriDto.PtAddress3.Trim.Length > 0 Then
                If StrAddress.Length > 0 Then
                    StrAddress = StrAddress & ", " & _PatientCriDto.PtAddress3.Trim
                Else
                    StrAddress = _PatientCriDto.PtAddress3.Trim
                End If
            End If
            If _PatientCriDto.PtAddress4.Trim.Length > 0 Then
                If StrAddress.Length > 0 Then
                    StrAddress = StrAddress & ", " & _PatientCriDto.PtAddress4.Trim
                Else
                    StrAddress = _PatientCriDto.PtAddress4.Trim
                End If
            End If
            txtAddress.Value = StrAddress
            txtDOB.Value = _PatientCriDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)

            Dim DOB As Date
            DOB = If(IsDBNull(_PatientCriDto.PtDOB) = True, Date.Today, _PatientCriDto.PtDOB)
            ' Same age breakdown as in Page_Load: whole years, then months, then the remaining
            ' days.
            If DateDiff(DateInterval.Day, DOB, Date.Today()) <> 0 Then
                Dim iYears = DateDiff(DateInterval.Year, DOB, Date.Today())
                Dim iMonths As Long = DateDiff(DateInterval.Month, DOB.AddYears(iYears), Date.Today())
                If DOB.AddYears(iYears).AddMonths(iMonths) > Date.Today() Then iMonths -= 1
                If iMonths < 0 Then
                    iYears = iYears - 1
                    iMonths = 12 + iMonths
                End If

                Dim iDays As Long = (DateDiff(DateInterval.Day, DOB.AddYears(iYears).AddMonths(iMonths), Date.Today()))
                txtAgeDays.Value = iDays
                txtAgeMonths.Value = iMonths
                txtAgeYears.Value = iYears
            End If

            DdlGender.SelectedValue = _PatientCriDto.PtGender

            ' History is read up to the appointment date on the label, and the panel is shown only
            ' when rows come back.
            If _PatientCriDto.PtNo.Trim.Length > 0 Then
                Dim dAppDate As Date
                _genFun.ConvertToDate(lblAppDate.InnerText, dAppDate, "dd/MM/yyyy")

                DtAppointmentHistory = _cssdBll.GetMachineAppointmentHistory(_PatientCriDto.PtNo, dAppDate, 500, False)
                AppHistoryGrid.DataSource = DtAppointmentHistory
                AppHistoryGrid.DataBind()
                BindGridColor()
                If DtAppointmentHistory.Rows.Count > 0 Then
                    AppHistoryDiv.Visible = True
                Else
                    AppHistoryDiv.Visible = False
                End If
            Else
                AppHistoryDiv.Visible = False
            End If

            ' Once a patient is chosen, title, name and address are locked and the search panel is
            ' hidden.
            ControlLock(True)
            AppSearch.Visible = False
            AppSearch.Style("Display") = "block"

            If _PatientCriDto.PtNo.Trim.Length > 0 Then
                Dim strPMessage = ""
                ' A True result with a non-blank message hides the save button and offers only
                ' Close. A False result with a message keeps the save button and offers OK.
                If clsBll.GetPatientMessage(_PatientCriDto.PtNo.Trim, strPMessage) = True Then
                    If strPMessage.Trim.Length > 0 Then
                        btnSaveAppointment.Visible = False
                        ' The message is converted to proper case and JavaScript-encoded before
                        ' being placed in the quoted html() argument.
                        RunScript("$('#divPMessage').html('" & Web.HttpUtility.JavaScriptStringEncode(StrConv(strPMessage, vbProperCase)) & "');")
                        RunScript("$('#divPatientMessage').show();")
                        RunScript("$('#btnMsgOK').hide();")
                        RunScript("$('#btnMsgClose').show();")
                        RunScript("$('#btnMsgClose').focus();")
                    End If
                Else
                    If strPMessage.Trim.Length > 0 Then
                        btnSaveAppointment.Visible = True
                        RunScript("$('#divPMessage').html('" & Web.HttpUtility.JavaScriptStringEncode(StrConv(strPMessage, vbProperCase)) & "').show();")
                        RunScript("$('#divPatientMessage').show();")
                        RunScript("$('#btnMsgOK').show();")
                        RunScript("$('#btnMsgClose').hide();")
                        RunScript("$('#btnMsgOK').focus();")
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds search criteria from every non-blank search box, joined with AND, and binds matching
    ''' patients to grdPatients. With no criteria it shows a warning instead of searching.
    ''' </summary>
    Private Sub SearchPatient()
        Dim clsBll As New PatientBLL
        Dim clsCriteria As New Criteria
        Dim dt As New DataTable
        Try
            clsCriteria.Clear()
            If txtSearchPatientID.Value.Trim.Length > 0 Then
                ' The typed ID is converted by PatientNumberConvert, and the converted value is
                ' written back to both the server control and the browser box.
                txtSearchPatientID.Value = clsBll.PatientNumberConvert(txtSearchPatientID.Value.Trim)
                RunScript("$('#txtSearchPatientID').val('" & Web.HttpUtility.JavaScriptStringEncode(txtSearchPatientID.Value) & "')")
                clsCriteria.Add("PtNo", "=", txtSearchPatientID.Value.Trim, "AND")
            End If

            If txtSearchMobile.Value.Trim.Length > 0 Then
                clsCriteria.Add("PtMobile", "LIKE", txtSearchMobile.Value.Trim, "AND")
            End If

            If txtSearchFullName.Value.Trim.Length > 0 Then
                clsCriteria.Add("PtFullName", "LIKE", txtSearchFullName.Value.Trim, "AND")
            End If

            If txtSearchGender.Value.Trim.Length > 0 Then
                ' Gender is matched exactly after upper-casing.
                clsCriteria.Add("PtGender", "=", txtSearchGender.Value.Trim.ToUpper, "AND")
            End If

            If txtSearchDOB.Value.Trim.Length > 0 Then
                Dim FDOB As Date

                ' A DOB that is not dd/MM/yyyy shows a message and adds no criterion, so the
                ' search can still run on the other boxes.
                If _genFun.ConvertToDate(txtSearchDOB.Value, FDOB, "dd/MM/yyyy") = True Then
                    clsCriteria.Add("PtDOB", "=", FDOB, "AND")
                Else
                    ShowMessage("Invalid Date Format")
                End If
            End If

            If txtSearchEmail.Value.Trim.Length > 0 Then
                clsCriteria.Add("PtEmail", "LIKE", txtSearchEmail.Value.Trim, "AND")
            End If

            If txtSearchNationality.Value.Trim.Length > 0 Then
                clsCriteria.Add("PtNationality", "LIKE", txtSearchNationality.Value.Trim, "AND")
            End If

            ' With no criteria the booking form is hidden and the result list stays hidden,
            ' leaving the warning and the search boxes.
            If clsCriteria.Count() = 0 Then
                AppContentDiv.Visible = False
                AppContentDiv.Style("Display") = "none"
                SearchListDiv.Visible = True
                SearchListDiv.Style("Display") = "none"
                _genFun.RunScript(Me, "ShowError('Warning','Give atleast one criteria')", False)
                txtSearchPatientID.Focus()
            Else
                dt = clsBll.RetrieveAsDt(clsCriteria, "", "")

                grdPatients.DataSource = dt
                grdPatients.DataBind()

                ' An empty result still shows the empty list area, along with a warning.
                If dt.Rows.Count = 0 Then
                    _genFun.RunScript(Me, "ShowError('Warning','No patient found in given criteria')", False)
                End If
                AppContentDiv.Visible = False
                AppContentDiv.Style("Display") = "none"
                SearchListDiv.Visible = True
                SearchListDiv.Style("Display") = "block"

                AppSearch.Visible = True
                AppSearch.Style("Display") = "block"
            End If

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFun.RunScript(Me, "ShowError('Error','Failed to Search Patients')", False)
            ' The table is disposed only on this failure path.
            dt.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Fills cmbSlotTimeTo with the end times a booking starting at sStartTime may use. Each
    ''' schedule row is walked in SlotDuation steps; a step inside a break or an active blocking, or
    ''' booked on this machine, stops the walk once listing has begun. Free steps after the start
    ''' are added. Example: schedule 09:00 to 11:00 in 15-minute steps, start 09:30, a booking from
    ''' 1015 to 1030. The walk skips 09:00 and 09:15, starts listing at 09:30, adds 09:45 and 10:00,
    ''' then stops at 10:15.
    ''' </summary>
    Private Function FillFreeSlots(sDate As String, sMachines As String, sStartTime As String, sMode As String, Optional nAppSerial As Long = 0) As System.Collections.IEnumerable
        Dim objSchedule As New ScheduleBLL()
        Dim objAppointment As New AppointmentBLL()
        Dim dtSchedule As DataTable = New DataTable
        Dim dtAppointments As DataTable = New DataTable
        Dim clsAppBlock As New AppBlockBLL()
        Dim dtBlockings As DataTable = New DataTable
        Dim bFound As Boolean
        Dim bEnableList As Boolean
        Dim ScheduleDate As Date
        Dim SlotTime As Date

        Dim sStatus As New List(Of String)
        Dim rows As DataRow()
        Dim approws As DataRow()

        Try
            ' Only the "HH:mm" part of the Time value is kept, so "09:30-15" becomes "09:30".
            sStartTime = sStartTime.Substring(0, 5)
            ' A blank or unparsable date falls back to today.
            If sDate = "" Then
                ScheduleDate = Date.Today()
            Else
                If _genFun.ConvertToDate(sDate, ScheduleDate, "dd/MM/yyyy") = False Then
                    ScheduleDate = Date.Today()
                End If
            End If

            ' Emptied first, so each call lists end times only for this machine, date and start.
            cmbSlotTimeTo.Items.Clear()

            dtSchedule = _cssdBll.GetScheduleForMachine(sMachines, ScheduleDate, ScheduleDate, Session("HoCode"))
            dtAppointments = _cssdBll.GetAppointmentForMachine(sMachines, ScheduleDate, ScheduleDate, "")
            dtBlockings = _cssdBll.GetAppSlotBlockingForMachine(sMachines, ScheduleDate, ScheduleDate)

            ' bEnableList and bFound are declared outside this loop, so listing that began in one
            ' schedule row carries on into the next.
            For Each drow As DataRow In dtSchedule.Rows

                SlotTime = drow("FromTime")

                ' The loop runs while SlotTime is at or before ToTime, so a step landing exactly
                ' on ToTime is still checked.
                While SlotTime <= drow("ToTime")
                    Dim Strfilter As String = ""

                    ' Rows marked as having a break check the break window first; otherwise they
                    ' follow the same blocking and booking checks as rows without a break.
                    If drow("ISBREAK") = "Y" Then ''GETS WHEN ISBREAK IS YES

                        ' A step inside the break window ends the walk only once listing has
                        ' begun; before that the step is skipped.
                        If (SlotTime >= drow("BreakStartTime") And SlotTime < drow("BreakEndTime")) Then
                            If bEnableList = True Then
                                bFound = True
                                Exit While
                            End If


                        Else

                            ' Times are compared as HHmm numbers: a 09:45 step gives "945 >=
                            ' [ApBk_AppNFrom] and 945 < [ApBk_AppNTo]", so a blocking covers its
                            ' start and not its end.
                            Strfilter = Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                            Strfilter = Strfilter & Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
                            Strfilter = Strfilter & " and [BLOCK_CANCEL]='N' "

                            rows = dtBlockings.Select(Strfilter)

                            If rows.Count > 0 Then
                                If bEnableList = True Then
                                    bFound = True
                                    Exit While
                                End If
                            Else
                                ' Machine code quotes are doubled for the filter; only bookings on
                                ' this machine that are not cancelled count.
                                Strfilter = "[EQ_CODE]='" & Replace(sMachines, "'", "''") & "' and "
                                Strfilter = Strfilter & Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                                Strfilter = Strfilter & Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
                                Strfilter = Strfilter & " and [BOOK_CANCEL]='N' "

                                ' In edit mode the booking being edited is left out, so its own
                                ' time range stays free.
                                If sMode = "E" AndAlso nAppSerial > 0 Then
                                    Strfilter = Strfilter & " and [BK_SLNO]<>" & nAppSerial
                                End If

                                approws = dtAppointments.Select(Strfilter)

                                If approws.Count > 0 Then
                                    If bEnableList = True Then
                                        bFound = True
                                        Exit While
                                    End If
                                Else


                                    ' The first free step at or after the start time turns listing
                                    ' on; from then on any conflict ends the walk.
                                    If (Val(Replace(sStartTime, ":", "")) <= Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture))) Then
                                        bEnableList = True
                                    End If

                                    If bEnableList = True Then

                                        ' Strictly after the start, so the start time itself is
                                        ' never offered as an end time.
                                        If (Val(Replace(sStartTime, ":", "")) < Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture))) Then
                                            cmbSlotTimeTo.Items.Add(SlotTime.ToString("HH:mm", CultureInfo.InvariantCulture))

                                        End If
                                    End If

                                End If

                            End If

                        End If


                    Else

                        ' Rows without a break follow the same blocking then booking checks as
                        ' above.
                        Strfilter = Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                        Strfilter = Strfilter & Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
                        Strfilter = Strfilter & " and [BLOCK_CANCEL]='N' "

                        rows = dtBlockings.Select(Strfilter)

                        If rows.Count > 0 Then
                            If bEnableList = True Then
                                bFound = True
                                Exit While
                            End If

                        Else
                            Strfilter = "[EQ_CODE]='" & Replace(sMachines, "'", "''") & "' and "
                            Strfilter = Strfilter & Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                            Strfilter = Strfilter & Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
                            Strfilter = Strfilter & " and [BOOK_CANCEL]='N' "

                            If sMode = "E" AndAlso nAppSerial > 0 Then
                                Strfilter = Strfilter & " and [BK_SLNO]<>" & nAppSerial
                            End If

                            approws = dtAppointments.Select(Strfilter)

                            If approws.Count > 0 Then
                                If bEnableList = True Then
                                    bFound = True
                                    Exit While
                                End If
                            Else

                                If (Val(Replace(sStartTime, ":", "")) <= Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture))) Then
                                    bEnableList = True
                                End If

                                If bEnableList = True Then

                                    If (Val(Replace(sStartTime, ":", "")) < Val(SlotTime.ToString("HHmm", CultureInfo.InvariantCulture))) Then
                                        cmbSlotTimeTo.Items.Add(SlotTime.ToString("HH:mm", CultureInfo.InvariantCulture))
                                    End If
                                End If

                            End If
                        End If


                    End If

                    ''BELOW CODE WILL ENFORCE TO INCREMENT TOTIME BASED ON NUMBER OF SLOTS DEFINED


                    Dim duration = CInt(drow("SlotDuation"))

                    ' Exit While above skips this step, so after a conflict SlotTime still holds
                    ' the conflicting time.
                    SlotTime = SlotTime.AddMinutes(duration)


                    ''BELOW CONDITION WILL FALSE WITH CASES OF BELOW
                    '''ToTime=12:30 and Frequancy is 15.
                    ''''so we need to do sanity check with total time to avoid invalid time conditions
                    If ((SlotTime > drow("ToTime")) And dtSchedule.Rows.Count = 1) Then
                        ' With only one schedule row, stepping past ToTime marks the search
                        ' finished, so the empty-list fallback below runs.
                        bFound = True
                    End If


                End While


                ' SlotTime can equal ToTime here only when Exit While fired on that very step. That
                ' step is then offered as the end time.
                If SlotTime = drow("ToTime") Then
                    ' The step that was hit is offered as the last end time.
                    cmbSlotTimeTo.Items.Add(SlotTime.ToString("HH:mm", CultureInfo.InvariantCulture))
                End If

                ' Once a stop was hit, later schedule rows are not read; an empty list gets the
                ' stopping time as its only entry so the list is never left empty at this point.
                If bFound Then
                    If cmbSlotTimeTo.Items.Count = 0 Then
                        cmbSlotTimeTo.Items.Add(SlotTime.ToString("HH:mm", CultureInfo.InvariantCulture))
                    End If
                    Exit For
                End If

            Next
            ' On success this returns an empty list, and on failure a message string after
            ' logging.
            Return sStatus

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Failed to Display FillFreeSlots."
        End Try

    End Function

    ''' <summary>
    ''' RegisterClientScriptBlock registers a given type and key only once. The key therefore
    ''' combines the current second with a random number, so several scripts can be registered in
    ''' one request.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String)
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, Now.ToString("yyyyMMddHHmmss") & CStr(VBMath.Rnd(1500)), Script, True)
    End Sub

    ''' <summary>
    ''' An empty message hides the message box; any other text is shown and, unless bAutoHide is
    ''' False, fades out after 6000 ms.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim sScript As String
        If sMessage = "" Then
            sScript = "$('#divMessage').html('').hide();"
        Else
            sScript = "$('#divMessage').html('" & sMessage & "');" & "$('#divMessage').show();"
            If bAutoHide = True Then
                sScript &= "$('#divMessage').delay(6000).fadeOut('slow');"
            End If
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, Now.ToString("yyyyMMddHHmmss") & CStr(VBMath.Rnd(500)), sScript, True)
    End Sub

    ''' <summary>
    ''' True locks the title, name and address, as in edit mode and after a patient is chosen; False
    ''' unlocks them for a typed-in patient.
    ''' </summary>
    Private Sub ControlLock(ByVal Disabled As Boolean)
        cmbSalutation.Enabled = Not Disabled

        txtFirstName.Disabled = Disabled
        txtAddress.Disabled = Disabled
    End Sub

    ''' <summary>
    ''' Case-insensitive pattern match; ValidatePage calls it only when the email box is not blank.
    ''' </summary>
    Public Function IsEmail(ByVal email As String) As Boolean
        Static regexSearch As New Regex("^[_a-z0-9-]+(.[a-z0-9-]+)@[a-z0-9-]+(.[a-z0-9-]+)*(.[a-z]{2,4})$", RegexOptions.IgnoreCase)
        Return regexSearch.IsMatch(email)
    End Function

    ''' <summary>
    ''' Rows of type "R" get light yellow and all others white.
    ''' </summary>
    Protected Function SetRowColor(ByVal sRowType As String) As Color
        Return IIf(sRowType = "R", System.Drawing.Color.LightYellow, System.Drawing.Color.White)
    End Function


    ''' <summary>
    ''' Rows whose fifth cell reads "Reserved" get their first five cells shaded, and the fifth
    ''' column and its header are made visible. Errors are logged and not rethrown.
    ''' </summary>
    Public Sub BindGridColor()
        Try
            ''SET COLOR FOR RESERVED SLOTS
            For i As Integer = 0 To AppHistoryGrid.Rows.Count - 1
                If AppHistoryGrid.Rows(i).Cells(4).Text.Trim = "Reserved" Then
                    AppHistoryGrid.Rows(i).Cells(0).BackColor = Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(i).Cells(1).BackColor = Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(i).Cells(2).BackColor = Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(i).Cells(3).BackColor = Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(i).Cells(4).BackColor = Color.LightGoldenrodYellow

                End If
                ' Set for every row, reserved or not.
                AppHistoryGrid.Rows(i).Cells(4).Visible = True
            Next
            If AppHistoryGrid.Rows.Count > 0 Then
                ' HeaderRow is touched only when the grid has rows.
                AppHistoryGrid.HeaderRow.Cells(4).Visible = True
            End If


        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds the procedures for the machine and equipment type, with a blank "0" entry at index 0
    ''' that ValidatePage treats as no procedure chosen.
    ''' </summary>
    Private Sub LoadProcedures(MachineCode As String, EquipmenttypeCode As String)
        Dim dtProcedures As New DataTable
        dtProcedures = _cssdBll.GetProceduresOfEquipment(MachineCode, EquipmenttypeCode)
        cmbProcedure.DataSource = dtProcedures
        cmbProcedure.DataTextField = "PDC_DESC"
        cmbProcedure.DataValueField = "PD_CODE"
        cmbProcedure.DataBind()
        cmbProcedure.Items.Insert(0, New ListItem("", "0"))

    End Sub

    ''' <summary>
    ''' Binds the radiology doctors, reference hospitals and reference doctors, each with a blank
    ''' "0" entry on top. SaveAppoinment maps that entry to an empty code.
    ''' </summary>
    Private Sub LoadComboboxes()
        Dim dt As New DataTable

        dt = _cssdBll.GetDoctorsForRadiology("")
        cmbDoctor.DataSource = dt
        cmbDoctor.DataTextField = "DOC_NAME"
        cmbDoctor.DataValueField = "DO_CODE"
        cmbDoctor.DataBind()
        cmbDoctor.Items.Insert(0, New ListItem("", "0"))

        dt = _cssdBll.GetReferenceHospitals()
        cmbRefHospital.DataSource = dt
        cmbRefHospital.DataTextField = "RHC_DESC"
        cmbRefHospital.DataValueField = "RH_CODE"
        cmbRefHospital.DataBind()
        cmbRefHospital.Items.Insert(0, New ListItem("", "0"))

        dt = _cssdBll.GetReferenceDoctors()
        cmbRefDoctor.DataSource = dt
        cmbRefDoctor.DataTextField = "DOC_NAME"
        cmbRefDoctor.DataValueField = "DO_CODE"
        cmbRefDoctor.DataBind()
        cmbRefDoctor.Items.Insert(0, New ListItem("", "0"))
    End Sub

    ''' <summary>
    ''' Runs only when ValidatePage passes. Fills _RadDto from the form, hidden fields, session and
    ''' query string, then saves. After a successful save in cut mode it cancels the source booking,
    ''' and on full success closes the parent dialog.
    ''' </summary>
    Public Sub SaveAppoinment()

        Dim _PatientDto As PatientDto = New PatientDto
        Dim _Criteria As Criteria = New Criteria
        Dim _PatientBll As PatientBLL = New PatientBLL

        If ValidatePage() = True Then
            Try
                Dim _result
                Dim isSuccess As Boolean
                Dim FromTime As String
                Dim ToTime As String
                Dim oldToTime As String

                ' A blank hidden patient number leaves PatientNo as the new DTO holds it.
                If txtPatientId.Value <> "" Then _RadDto.PatientNo = txtPatientId.Value

                ' A patient typed in by hand has no number; a number that is given must match.
                If _RadDto.PatientNo.Trim() <> "" Then
                    _Criteria.Add("PtNo", "=", _RadDto.PatientNo.Trim(), "")
                    _PatientDto = _PatientBll.Retrieve(_Criteria)(0)
                End If

                _RadDto.EquipmentCode = hdnMachineCode.Value
                _RadDto.EquipmentTypeCode = hdnEqTypeCode.Value

                ' The blank "0" entry becomes an empty code; any other selection is saved as is.
                If cmbRefDoctor.SelectedValue = "0" Then
                    _RadDto.RefDoctorCode = String.Empty
                Else
                    _RadDto.RefDoctorCode = cmbRefDoctor.SelectedValue
                End If

                If cmbRefHospital.SelectedValue = "0" Then
                    _RadDto.RefHospCode = String.Empty
                Else
                    _RadDto.RefHospCode = cmbRefHospital.SelectedValue
                End If

                ' Name, address parts and remarks have single quotes doubled before saving.
                _RadDto.PatientName = txtFirstName.Value.Replace("'", "''")

                ' Only the first two comma-separated pieces are saved: "12 Main St, North Side,
                ' Town" gives Address1 "12 Main St" and Address2 " North Side".
                Dim addressParts() As String = txtAddress.Value.Split(",")
                If Not addressParts Is Nothing And addressParts.Length > 1 Then
                    _RadDto.Address1 = addressParts(0).Replace("'", "''")
                    _RadDto.Address2 = addressParts(1).Replace("'", "''")
                ElseIf addressParts.Length = 1 Then
                    _RadDto.Address1 = addressParts(0).Replace("'", "''")
                    _RadDto.Address2 = ""
                End If

                ' DOB text is parsed as dd/MM/yyyy straight into the DTO.
                _genFun.ConvertToDate(txtDOB.Value, _RadDto.DOB, "dd/MM/yyyy")

                ' A blank age box stores 0. Non-numeric text makes CInt throw, and the Catch logs it
                ' and tells the user that nothing was saved.
                _RadDto.DayAge = If(txtAgeDays.Value.Trim = "" Or txtAgeDays.Value.Trim.Length <= 0, 0, CInt(txtAgeDays.Value.Trim))
                _RadDto.MonthAge = If(txtAgeMonths.Value.Trim = "" Or txtAgeMonths.Value.Trim.Length <= 0, 0, CInt(txtAgeMonths.Value.Trim))
                _RadDto.YearAge = If(txtAgeYears.Value.Trim = "" Or txtAgeYears.Value.Trim.Length <= 0, 0, CInt(txtAgeYears.Value.Trim))

                _RadDto.Gender = DdlGender.SelectedValue
                _RadDto.Mobile = txtMobile.Value
                _RadDto.Email = txtEmail.Value

                If cmbDoctor.SelectedValue = "0" Then
                    _RadDto.DoCode = String.Empty
                Else
                    _RadDto.DoCode = cmbDoctor.SelectedValue
                End If

                ' ValidatePage has already refused the blank entry at index 0, so a procedure is
                ' selected here.
                _RadDto.ProcCode = cmbProcedure.SelectedValue


                _RadDto.Remarks = txtRemarks.Value.Replace("'", "''")

                ' Both the shown title and its code are saved.
                _RadDto.Salutation = cmbSalutation.SelectedItem.Text
                _RadDto.SalutationCode = cmbSalutation.SelectedValue

                ' Confirmation remarks are kept only when the box is ticked; an unticked box
                ' clears them and leaves PTC_CONFIRM as the new DTO holds it.
                If chkConfirm.Checked = True Then
                    _RadDto.PTC_CONFIRM = "Y"c
                    _RadDto.ConfirmationRemarks = txtconfirmationremarks.Value.Replace("'", "''")
                Else
                    _RadDto.ConfirmationRemarks = String.Empty
                End If

                ' An unticked reference box leaves Reference as the new DTO holds it.
                If chkreference.Checked = True Then
                    _RadDto.Reference = "Y"
                End If


                ' Start and end are built as "date HH:mm" strings, for example the date label then
                ' " 09:30", and parsed with the dd/MM/yyyy HH:mm format.
                FromTime = lblAppDate.InnerText & " " & lblAppStartTime.InnerText
                ToTime = lblAppDate.InnerText & " " & cmbSlotTimeTo.SelectedItem.Text

                _genFun.ConvertToDate(lblAppDate.InnerText, _RadDto.BookDate, "dd/MM/yyyy")
                _genFun.ConvertToDate(FromTime, _RadDto.FromTime, "dd/MM/yyyy HH:mm")
                _genFun.ConvertToTime(ToTime, _RadDto.ToTime, "dd/MM/yyyy HH:mm")

                ' Outlet, bill counter, user and hospital codes come from the session.
                _RadDto.OutletCode = Session("OutletCode")
                _RadDto.BillCounterCode = Session("BillCounterCode")
                _RadDto.UserCode = Session("UserCode")
                _RadDto.EditMode = hdnMode.Value

                _RadDto.MultiHospitalCode = Session("HoCode").ToString

                ' Blank charge boxes are saved as 0.
                _RadDto.OralChanrge = IIf(txtoralcharges.Value = "", 0, txtoralcharges.Value)
                _RadDto.IVCharge = IIf(txtivcharge.Value = "", 0, txtivcharge.Value)
                ' Val turns a missing or non-numeric Token into 0.
                _RadDto.RadToken = Val(Request("Token"))

                ' Insurance is flagged only when a SerialNo is present and InsIndi reads
                ' "Insurance".
                If IsNothing(Request("SerialNo")) = False Then
                    If Request("InsIndi").Trim = "Insurance" Then
                        _RadDto.Insindication = "Y"c
                    End If
                    _RadDto.SerialNo = Request("SerialNo")
                End If

                ' The old end time kept in hidoldtotime is joined to the appointment date the same
                ' way as the new end.
                oldToTime = lblAppDate.InnerText & " " & hidoldtotime.Value
                _genFun.ConvertToDate(oldToTime, _RadDto.OldToTime, "dd/MM/yyyy HH:mm")

                ' AppSerial identifies the booking being edited or copied.
                If Request("AppSerial") <> "" AndAlso Request("AppSerial") IsNot Nothing Then
                    _RadDto.BK_SlNo = Request("AppSerial").Trim
                End If

                _RadDto.Priority = hidPriority.Value.Trim

                ' Only the exact string "Success" counts as saved; any other result is shown to
                ' the user as an error.
                _result = _cssdBll.SaveRadiologyBooking(_RadDto)

                If _result = "Success" Then

                    ' CopyMode "X" is a cut: once the new booking is saved, the booking named by
                    ' AppSerial is cancelled with a fixed remark.
                    If Not Request("CopyMode") Is Nothing AndAlso Request("CopyMode") = "X" Then

                        _RadDto.Cancelled = True
                        _RadDto.BK_SlNo = Request("AppSerial").Trim
                        _RadDto.Remarks = "Cancelled From Cut operation"

                        isSuccess = _cssdBll.CancelAppoinment(_RadDto)
                        ' The new booking stays saved; the dialog stays open and shows that the
                        ' source booking was not cancelled.
                        If Not isSuccess Then
                            _genFun.RunScript(Me, "ShowError('Error','Data Saved, but Failed to Cancel the Original Appointment')", False)
                            Exit Sub
                        End If
                    End If

                    ' On success the parent page's AppointmentDiv dialog is closed.
                    _genFun.RunScript(Me, "ShowError('Info','Data Saved Successfully')", False)
                    _genFun.RunScript(Me, "window.parent.$('#AppointmentDiv').dialog('close');", False)

                Else
                    _genFun.RunScript(Me, "ShowError('Error','" + Web.HttpUtility.JavaScriptStringEncode(CStr(_result)) + "')", False)
                End If
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                _genFun.RunScript(Me, "ShowError('Error','Failed to Save Appointment')", False)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Checks title, name, mobile, email format and procedure in that order. The first failure
    ''' shows a warning, moves focus to that control and returns False.
    ''' </summary>
    Public Function ValidatePage() As Boolean

        If cmbSalutation.SelectedIndex = 0 Then
            _genFun.RunScript(Me, "ShowError('Warning','Please Select Title')", False)
            ' The title list is re-enabled so a locked form can still be corrected.
            cmbSalutation.Enabled = True
            cmbSalutation.Focus()
            Return False
        ElseIf (txtFirstName.Value.Trim.ToUpper.Length = 0) Then
            _genFun.RunScript(Me, "ShowError('Warning','Please Enter Patient Name')", False)
            txtFirstName.Focus()
            Return False
        ElseIf (txtMobile.Value.Trim.ToUpper.Length = 0) Then
            _genFun.RunScript(Me, "ShowError('Warning','Please Enter Mobile Number')", False)
            txtMobile.Focus()
            Return False
        ElseIf txtEmail.Value.Trim <> "" AndAlso Not IsEmail(txtEmail.Value) Then
            _genFun.RunScript(Me, "ShowError('Warning','Please Enter a Valid Email ID')", False)
            txtEmail.Focus()
            Return False
        ElseIf cmbProcedure.SelectedIndex = 0 Then
            _genFun.RunScript(Me, "ShowError('Warning','Please Select a Procedure')", False)
            cmbProcedure.Focus()
            Return False
        End If

        Return True
    End Function
End Class
