Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Books or edits one machine slot for a patient. The first load reads the machine, date, start
''' time and mode from the query string, loads the lists, and fills the possible end times.
''' Postbacks then search for and pick a patient, and finally save. Only values held in controls
''' survive between requests; the page's fields are created again on each request.
''' </summary>
Public Class AppointmentBookingPage
	Inherits System.Web.UI.Page

	Protected WithEvents ScriptManager2 As Global.System.Web.UI.ScriptManager
	Protected WithEvents txtSearchPatientID As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtSearchMobile As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtSearchFullName As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtSearchGender As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtSearchDOB As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtSearchEmail As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtSearchNationality As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents btnSearch As Global.System.Web.UI.HtmlControls.HtmlButton
	Protected WithEvents grdclick As Global.System.Web.UI.HtmlControls.HtmlButton
	Protected WithEvents btnClear As Global.System.Web.UI.HtmlControls.HtmlButton
	Protected WithEvents AppSearch As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
	Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
	Protected WithEvents hidptno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents grdPatients As Global.System.Web.UI.WebControls.GridView
	Protected WithEvents SearchListDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents lblPatientID As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents cmbSalutation As Global.System.Web.UI.WebControls.DropDownList
	Protected WithEvents lblPatientType As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents txtFirstName As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtMobile As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtEmail As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents chkreference As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
	Protected WithEvents cmbRefDoctor As Global.System.Web.UI.WebControls.DropDownList
	Protected WithEvents cmbRefHospital As Global.System.Web.UI.WebControls.DropDownList
	Protected WithEvents chkConfirm As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
	Protected WithEvents txtconfirmationremarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
	Protected WithEvents txtDOB As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtAgeYears As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtAgeMonths As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents txtAgeDays As Global.System.Web.UI.HtmlControls.HtmlInputText
	Protected WithEvents DdlGender As Global.System.Web.UI.WebControls.DropDownList
	Protected WithEvents txtAddress As Global.System.Web.UI.HtmlControls.HtmlTextArea
	Protected WithEvents txtRemarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
	Protected WithEvents txtPatientId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtArrived As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hdnMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents AppContentDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents btnSaveAppointment As Global.System.Web.UI.HtmlControls.HtmlButton
	Protected WithEvents HdnisMultiDevice As Global.System.Web.UI.WebControls.HiddenField
	Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
	Protected WithEvents AppHistoryGrid As Global.System.Web.UI.WebControls.GridView
	Protected WithEvents AppHistoryDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
	Protected WithEvents hidmonthage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hiddayage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hidyearage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hiddob As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hidSex As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hidoldtotime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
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
	Protected WithEvents lblAE As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents hdnMachineCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hdnEqTypeCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents UpdatePanel3 As Global.System.Web.UI.UpdatePanel
	Protected WithEvents AppRightDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents NewAppointment As Global.System.Web.UI.HtmlControls.HtmlForm

	''' <summary>
	''' The booking being saved. It starts empty on every request: the first load fills it to show
	''' the form, and SaveAppoinment fills it again from the controls.
	''' </summary>
	Dim _PhyBLL As New Cylaza.Mediware.CAS.Domain.PhysioBLL
	Dim _Salutation As New SalutationBLL
	Dim nScheduleDuration As Integer
	Dim _genFun As New GenFunction
	''' <summary>
	''' Replaced by the stored settings only on the first load; on postbacks it keeps its default of
	''' Fixed.
	''' </summary>
	Dim _HospitalSettingDto As New HospitalSettingsDto
	Dim _SettingBll As New SettingsBLL
	Dim _PhyDTO As New PhysioDTO

	''' <summary>
	''' The first load takes two paths. "AE" = "E" loads an existing booking into the form, found by
	''' serial or through the physio request. Any other value opens an empty form with the patient
	''' search.
	''' </summary>
	Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
		Try
			Dim _sessionFun As New GenFunction
			Dim sPhyCode As String = ""
			Dim sPhyReqCode As String = ""
			' A PhyCode makes the edit path find the booking through the physio request and its
			' Pdcode procedure, not through AppSerial.
			If Not IsNothing(Request("PhyCode")) Then

				If Request("PhyCode").Trim.Length > 0 Then
					sPhyCode = Request("PhyCode").Trim
				End If
			End If
			If Not IsNothing(Request("Pdcode")) Then
				If Request("Pdcode").Trim.Length > 0 Then
					sPhyReqCode = Request("Pdcode").Trim
				End If
			End If

			' CheckSession redirects with endResponse False, so the rest of Page_Load still runs
			' for a visitor who is not signed in.
			_sessionFun.CheckSession()
			If IsPostBack = False Then
				AppHistoryDiv.Visible = False
				Dim _dt As New DataTable
				Dim _AppHistorydt As DataTable
				Dim _Criteria As New Criteria
				Try

					LoadComboboxes()

					_HospitalSettingDto = _SettingBll.GetHospitalSettings
					_Criteria.Clear()
					' Only salutations whose Active column is 'Y' are listed. ToSql turns this
					' into " WHERE Active = @p0" with "Y" as the value.
					_Criteria.Add("Active", "=", "Y", "")
					_dt = _Salutation.RetrieveAsDt(_Criteria)
					cmbSalutation.DataSource = _dt
					cmbSalutation.DataTextField = "SaAlias"
					cmbSalutation.DataValueField = "SaCode"
					cmbSalutation.DataBind()

					' The placeholder at index 0 has value "0". ValidatePage refuses a save while
					' it is still selected.
					cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
					cmbSalutation.SelectedIndex = 0

					' Time must have the form "HH:mm-N", with the start time in characters 0 to 4
					' and the minutes after the dash. For example, "09:30-15" gives start 09:30
					' and duration text "15".
					_dt = _PhyBLL.GetMachines("P", Request("Equipment").Trim)
					lblAppDate.InnerText = Request("Date")
					lblAppStartTime.InnerText = Request("Time").Trim.Substring(0, 5)

					' Row 0 is read without a check. If no machine matches, the error is caught
					' and logged below, and the page renders without the rest of its setup.
					hdnMachineCode.Value = _dt.Rows(0).Item("EQ_CODE").ToString
					lblMachineName.InnerHtml = StrConv(_dt.Rows(0).Item("EQ_NAME").ToString, VbStrConv.ProperCase)
					lblMachineType.InnerHtml = _dt.Rows(0).Item("EQ_TYPE").ToString
					hdnEqTypeCode.Value = _dt.Rows(0).Item("EQ_TYPE_CODE").ToString
					lblAppDuration.InnerText = Request("Time").Trim.Substring(6)
					If _HospitalSettingDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Free Then

						' Val reads the leading digits, so "15" gives 15 and "15 min" also gives
						' 15.
						nScheduleDuration = Val(Request("Time").Trim.Substring(6))
					End If
					LoadProcedures(hdnMachineCode.Value, hdnEqTypeCode.Value)

					If Request("AE") = "E" Then

						lblAE.InnerText = "E"
						AppSearch.Visible = False
						' In edit mode, the name, address and salutation are locked until btnEdit
						' unlocks them.
						ControlLock(True)

						_Criteria.Clear()
						_Criteria.Add("ApBk_SLNO", "=", Request("AppSerial"), "And")
						_Criteria.Add("ApBk_LocalHospitalCode", "=", Request("AppLhCode"), "")
						' When Date is missing or not in dd/MM/yyyy form, dAppointmentDate keeps
						' the default Date value and is still passed to the lookup.
						If sPhyCode.Trim.Length > 0 Then
							Dim dAppointmentDate As Date
							If Request("Date") <> "" Then
								_genFun.ConvertToDate(Request("Date"), dAppointmentDate, "dd/MM/yyyy")
							End If
							_PhyDTO = _PhyBLL.GetAppoinmentDetailsFrmPhysioRequest(sPhyCode, dAppointmentDate, sPhyReqCode)
						Else
							' AppSerial is converted implicitly to Long. Non-numeric text throws,
							' and the catch below logs it.
							_PhyDTO = _PhyBLL.GetAppoinmentDTO(Request("AppSerial"))
						End If
						' An empty patient number means either a booking made without one or no
						' booking found, since ToDto then returns defaults. Both cases show "New
						' Patient".
						If _PhyDTO.PatientNo.ToString.Length > 0 Then
							lblPatientID.InnerText = "Patient ID: " & _PhyDTO.PatientNo.ToString.Trim
							lblPatientID.Visible = True
							txtPatientId.Value = _PhyDTO.PatientNo
							If _PhyDTO.PatientNo.ToString.Trim.Length > 0 Then
								Dim dtmStartDate As Date
								_genFun.ConvertToDate(lblAppDate.InnerText, dtmStartDate, "dd/MM/yyyy")
								' Loads up to 500 of the patient's bookings from the displayed
								' date on, not from today.
								_AppHistorydt = _PhyBLL.GetMachineAppointmentHistory(_PhyDTO.PatientNo, dtmStartDate, 500, False)

								AppHistoryGrid.DataSource = _AppHistorydt
								AppHistoryGrid.DataBind()
								BindGridColor()
								If _AppHistorydt.Rows.Count > 0 Then
									AppHistoryDiv.Visible = True
								Else
									AppHistoryDiv.Visible = False
								End If
								Dim _PatientBll As New PatientBLL
								Dim sPatienttype As String = ""
								Dim _PatientTypeDT As New DataTable
								Dim _PatientDT As New DataTable
								' GetPatientById and GetPatientType return Nothing when nothing is
								' found. The type label is set only when both lookups succeed.
								_PatientDT = _PatientBll.GetPatientById(_PhyDTO.PatientNo.ToString.Trim, "", "", "", "")
								If Not IsNothing(_PatientDT) Then
									sPatienttype = _PatientDT.Rows(0).Item("PTCODE").ToString
								End If

								If sPatienttype.Trim.Length > 0 Then
									_PatientTypeDT = _PatientBll.GetPatientType("", sPatienttype)
									If Not IsNothing(_PatientTypeDT) Then
										lblPatientType.InnerText = _PatientTypeDT.Rows(0).Item("PTC_DESC").ToString
									End If
								Else
									lblPatientType.InnerText = ""

								End If

								cmbDoctor.SelectedValue = _PhyDTO.PhysioDoCode
								' Skips a procedure code that is blank or ".". Any error from
								' setting a code that is not in the list is swallowed, and the
								' current selection stays.
								If (_PhyDTO.ProcCode.Trim <> "") And (_PhyDTO.ProcCode.Trim <> ".") Then
									Try
										cmbProcedure.SelectedValue = _PhyDTO.ProcCode
									Catch ex As Exception

									End Try
								End If
							Else
								AppHistoryDiv.Visible = False

							End If

						Else
							lblPatientID.InnerText = "New Patient"
							lblPatientID.Visible = True
						End If

						If Not IsDBNull(_PhyDTO.SalutationCode) Then
							cmbSalutation.SelectedValue = _PhyDTO.SalutationCode
						Else
							cmbSalutation.SelectedIndex = 0
						End If
						txtFirstName.Value = _PhyDTO.PatientName.Trim
						txtMobile.Value = _PhyDTO.Mobile
						txtEmail.Value = _PhyDTO.Email
						txtAddress.Value = _PhyDTO.Address1
						txtRemarks.Value = _PhyDTO.Remarks
						txtDOB.Value = _PhyDTO.DOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
						' The age is split into years, months and days. Example: born on day 20 of
						' month 11, and today is day 5 of month 2 with the year 3 higher. The year
						' difference is 3. The months come out -9, then -10 after the overshoot
						' check, which borrows a year to give 2 years and 2 months. The days are
						' 16, counted from day 20 of month 1.
						Dim PDate As Date = If(IsDBNull(_PhyDTO.DOB), Date.Today, _PhyDTO.DOB)
						' When the birth date is today, the age boxes keep whatever they held.
						If DateDiff(DateInterval.Day, PDate, Date.Today) <> 0 Then
							Dim iYear As Long = DateDiff(DateInterval.Year, PDate, Date.Today)
							Dim iMonths As Long = DateDiff(DateInterval.Month, PDate.AddYears(iYear), Date.Today)
							If PDate.AddYears(iYear).AddMonths(iMonths) > Date.Today Then iMonths = iMonths - 1
							If iMonths < 0 Then
								iYear = iYear - 1
								iMonths = 12 + iMonths
							End If
							Dim iDays As Long = DateDiff(DateInterval.Day, PDate.AddYears(iYear).AddMonths(iMonths), Date.Today)
							txtAgeDays.Value = iDays
							txtAgeMonths.Value = iMonths
							txtAgeYears.Value = iYear
						End If

						' Gender is a Char, and the value must exist in DdlGender's list.
						DdlGender.SelectedValue = _PhyDTO.Gender
						If _PhyDTO.PTC_CONFIRM.ToString.Trim = "Y" Then
							chkConfirm.Checked = True
						Else
							chkConfirm.Checked = False
						End If
						If _PhyDTO.Reference.Trim = "Y" Then
							chkreference.Checked = True
						Else
							chkreference.Checked = False
						End If

						txtconfirmationremarks.Value = _PhyDTO.ConfirmationRemarks


						' An empty reference code selects the "0" placeholder that LoadComboboxes
						' inserts at the top of the list.
						If Not IsDBNull(_PhyDTO.RefHospCode) Then
							If _PhyDTO.RefHospCode <> "" Then
								cmbRefHospital.SelectedValue = _PhyDTO.RefHospCode
							Else
								cmbRefHospital.SelectedValue = "0"
							End If
						Else
							cmbRefHospital.SelectedValue = "0"
						End If
						If Not IsDBNull(_PhyDTO.RefDoctorCode) Then
							If _PhyDTO.RefDoctorCode <> "" Then
								cmbRefDoctor.SelectedValue = _PhyDTO.RefDoctorCode
							Else
								cmbRefDoctor.SelectedValue = "0"
							End If
						Else
							cmbRefDoctor.SelectedValue = "0"
						End If

						' Passes AppSerial in edit mode, so FillFreeSlots treats this booking's
						' own time as free and its end time can appear in the list.
						FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"), Request("AppSerial"))
						' DoCode holds the raw column, so a booking with no doctor selects the "0"
						' placeholder.
						If Not IsDBNull(_PhyDTO.DoCode) Then
							cmbDoctor.SelectedValue = _PhyDTO.DoCode
						Else
							cmbDoctor.SelectedValue = "0"
						End If
						' Selects the saved end time among the times FillFreeSlots offered.
						cmbSlotTimeTo.SelectedValue = _PhyDTO.ToTime.ToString("HH:mm", CultureInfo.InvariantCulture)
						' Keeps the original end time in a hidden field so a later save can read
						' it.
						hidoldtotime.Value = _PhyDTO.ToTime.ToString("HH:mm", CultureInfo.InvariantCulture)
						' VB treats Nothing = "" as True. So hdnMode becomes "E", and the save
						' updates, only when no CopyMode is given. With a CopyMode the save
						' inserts a new booking.
						If Request("CopyMode") Is Nothing Then
							If Request("CopyMode") = "" Then
								hdnMode.Value = "E"

								If Not IsDBNull(_PhyDTO.DoCode) Then
									cmbDoctor.SelectedValue = _PhyDTO.DoCode
								Else
									cmbDoctor.SelectedValue = "0"
								End If
								If Not IsDBNull(_PhyDTO.ProcCode) Then
									cmbProcedure.SelectedValue = _PhyDTO.ProcCode
								Else
									cmbProcedure.SelectedValue = "0"
								End If

							End If
						End If

					Else
						' In add mode, AE is not "E", so no booking is excluded from the busy
						' check.
						FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"), Request("AppSerial"))
						lblAE.InnerText = "A"
						AppSearch.Visible = True
						ControlLock(False)
						txtSearchPatientID.Focus()

					End If
					' Replaces the duration taken from the query string with the minutes from
					' start to the selected end. For example, 09:30 to 10:15 shows "45 Minutes".
					' An empty list gives index -1 and skips this.
					If cmbSlotTimeTo.SelectedIndex >= 0 Then
						Dim Fromtime As Date
						Dim Totime As Date
						_genFun.ConvertToTime(Request("Time").Substring(0, 5), Fromtime, "HH:mm")
						_genFun.ConvertToTime(cmbSlotTimeTo.SelectedItem.ToString, Totime, "HH:mm")
						lblAppDuration.InnerHtml = DateDiff(DateInterval.Minute, Fromtime, Totime) & " Minutes"
					End If
				Catch ex As Exception
					' Any failure in the first-load setup is logged, and the page still renders
					' whatever was set before the failure.
					_genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
				Finally

					' Runs whether or not the setup failed.
					_dt.Dispose()
				End Try

			End If
			' Each postback registers the reference-checkbox and date-picker setup again as
			' startup scripts, for both full and partial postbacks.
			If IsPostBack Then
				_genFun.RunScript(Me, "var $chk = $('#chkreference');ChangeDisable($chk); DatePick();", False)
				_genFun.RunScript(Me, "showreftxt();", False)
			End If
		Catch ex As Exception
			Dim _genFun As New GenFunction
			_genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
		End Try
	End Sub
	Protected Sub btnSearch_ServerClick(sender As Object, e As EventArgs) Handles btnSearch.ServerClick
		' Clears the previous message before a new search shows its own.
		ShowMessage("")
		SearchPatient()
	End Sub

	Protected Sub grdPatients_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdPatients.PageIndexChanging
		' The grid's rows are not kept, so each page change runs the search again with the current
		' search boxes.
		grdPatients.PageIndex = e.NewPageIndex
		SearchPatient()
	End Sub

	Protected Sub cmbSlotTimeTo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSlotTimeTo.SelectedIndexChanged
		Dim _genFun As New GenFunction
		Dim Fromtime As Date
		Dim Totime As Date
		If cmbSlotTimeTo.SelectedIndex >= 0 Then
			' The start time is the text before the dash in Time, so "09:30-15" gives "09:30".
			Dim sArr = Request("Time").Split("-")
			_genFun.ConvertToTime(sArr(0), Fromtime, "HH:mm")
			_genFun.ConvertToTime(cmbSlotTimeTo.SelectedItem.ToString, Totime, "HH:mm")
			lblAppDuration.InnerHtml = DateDiff(DateInterval.Minute, Fromtime, Totime) & " Minutes"
			' The history panel is shown again only when it already has rows bound.
			If AppHistoryGrid.Rows.Count > 0 Then
				AppHistoryDiv.Visible = True
			End If
		End If
		cmbSlotTimeTo.Focus()
	End Sub

	Protected Sub btnSave_ServerClick(sender As Object, e As EventArgs) Handles btnSaveAppointment.ServerClick
		SaveAppoinment()
	End Sub

	''' <summary>
	''' Unlocks the fields that ControlLock(True) disabled in edit mode or after a patient was
	''' picked.
	''' </summary>
	Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
		ControlLock(False)
	End Sub

	''' <summary>
	''' Empties the search boxes and goes back from the results list to the booking form.
	''' </summary>
	Protected Sub btnClear_ServerClick(sender As Object, e As EventArgs) Handles btnClear.ServerClick
		txtSearchDOB.Value = ""
		txtSearchEmail.Value = ""
		txtSearchFullName.Value = ""
		txtSearchGender.Value = ""
		txtSearchMobile.Value = ""
		txtSearchNationality.Value = ""
		txtSearchPatientID.Value = ""

		AppContentDiv.Visible = True
		AppContentDiv.Style.Item("Display") = "block"
		SearchListDiv.Visible = False
		SearchListDiv.Style.Item("Display") = "none"
		txtPatientId.Focus()
	End Sub
	''' <summary>
	''' The patient number comes from the hidden hidptno, which is set on the client. The steps
	''' match grdPatients_RowCommand.
	''' </summary>
	Protected Sub grdclick_ServerClick(sender As Object, e As EventArgs) Handles grdclick.ServerClick
		Dim _PatientBll As New PatientBLL
		Dim _Criteria As New Criteria
		Dim _dt As DataTable
		Dim _AppHistorydt As New DataTable
		Dim _PatientDT As New DataTable
		Dim _PatientDto As New PatientDto
		Dim _GenFun As New GenFunction
		Dim _PhysioBll As New PhysioBLL

		' Rebinds the salutations with the still-empty criteria, so ToSql adds no WHERE and
		' inactive salutations are listed too.
		_dt = _Salutation.RetrieveAsDt(_Criteria)
		cmbSalutation.DataSource = _dt
		cmbSalutation.DataTextField = "SaAlias"
		cmbSalutation.DataValueField = "SaCode"
		cmbSalutation.DataBind()
		cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
		' Added only after the salutation query, because the same Criteria object is reused. Added
		' earlier, the PtNo condition would also filter the salutation query.
		_Criteria.Add("PtNo", "=", hidptno.Value, "")
		' Item 0 is Nothing when no patient matches, so hidptno must hold an existing patient
		' number.
		_PatientDto = _PatientBll.Retrieve(_Criteria)(0)
		Dim sStatus As String = _PatientBll.CheckDeathStatus(_PatientDto.PtNo)
		' A patient listed in the death register only gets a message; the form is not filled.
		If sStatus = "1" Then
			ShowMessage("Patient is already found in Death Register")
		Else
			AppContentDiv.Visible = True
			AppContentDiv.Style.Item("Display") = "block"
			SearchListDiv.Visible = False
			SearchListDiv.Style.Item("Display") = "none"
			txtFirstName.Value = _PatientDto.PtFullName
			txtMobile.Value = _PatientDto.PtMobile
			txtEmail.Value = _PatientDto.PtEmail
			txtPatientId.Value = _PatientDto.PtNo
			lblPatientID.InnerText = "Patient ID: " & _PatientDto.PtNo
			txtPatientId.Value = _PatientDto.PtNo
			If _PatientDto.PatientType.Trim.Length > 0 Then
				_PatientDT = _PatientBll.GetPatientType("", _PatientDto.PatientType)
				If Not IsNothing(_PatientDT) Then
					lblPatientType.InnerText = _PatientDT.Rows(0).Item("PTC_DESC").ToString
				End If
			Else
				lblPatientType.InnerText = ""

			End If
			lblPatientID.Visible = True
			cmbSalutation.SelectedValue = _PatientDto.SalutationCode
			' The non-blank address lines are joined with ", ". For example, "A", "", "C" and "D"
			' give "A, C, D".
			Dim sAddress As String = ""
			If _PatientDto.PtAddress1.Trim.Length > 0 Then sAddress = _PatientDto.PtAddress1.Trim
			If _PatientDto.PtAddress2.Trim.Length > 0 Then
				If sAddress.Length > 0 Then
					sAddress = sAddress & ", " & _PatientDto.PtAddress2.Trim
				Else
					sAddress = _PatientDto.PtAddress2.Trim
				End If
			End If
			If _PatientDto.PtAddress3.Trim.Length > 0 Then
				If sAddress.Length > 0 Then
					sAddress = sAddress & ", " & _PatientDto.PtAddress3.Trim
				Else
					sAddress = _PatientDto.PtAddress3.Trim
				End If
			End If
			If _PatientDto.PtAddress4.Trim.Length > 0 Then
				If sAddress.Length > 0 Then
					sAddress = sAddress & ", " & _PatientDto.PtAddress4.Trim
				Else
					sAddress = _PatientDto.PtAddress4.Trim
				End If
			End If


			txtAddress.Value = sAddress
			txtDOB.Value = _PatientDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
			Dim PDate As Date = If(IsDBNull(_PatientDto.PtDOB), Date.Today, _PatientDto.PtDOB)
			' Same year, month and day split as in the first load.
			If DateDiff(DateInterval.Day, PDate, Date.Today) <> 0 Then
				Dim iYear As Long = DateDiff(DateInterval.Year, PDate, Date.Today)
				Dim iMonths As Long = DateDiff(DateInterval.Month, PDate.AddYears(iYear), Date.Today)
				If PDate.AddYears(iYear).AddMonths(iMonths) > Date.Today Then iMonths = iMonths - 1
				If iMonths < 0 Then
					iYear = iYear - 1
					iMonths = 12 + iMonths
				End If
				Dim iDays As Long = DateDiff(DateInterval.Day, PDate.AddYears(iYear).AddMonths(iMonths), Date.Today)
				txtAgeDays.Value = iDays
				txtAgeMonths.Value = iMonths
				txtAgeYears.Value = iYear
			End If
			DdlGender.SelectedValue = _PatientDto.PtGender
			If _PatientDto.PtNo.Trim.Length > 0 Then
				Dim dtmStartDate As Date
				_GenFun.ConvertToDate(lblAppDate.InnerText, dtmStartDate, "dd/MM/yyyy")
				_AppHistorydt = _PhysioBll.GetMachineAppointmentHistory(_PatientDto.PtNo, dtmStartDate, 500, False)

				AppHistoryGrid.DataSource = _AppHistorydt
				AppHistoryGrid.DataBind()
				BindGridColor()
				If _AppHistorydt.Rows.Count > 0 Then
					AppHistoryDiv.Visible = True
				Else
					AppHistoryDiv.Visible = False
				End If

			Else
				AppHistoryDiv.Visible = False
			End If
			' Locks the patient fields and hides the search once a patient is chosen.
			ControlLock(True)
			AppSearch.Visible = False
			AppSearch.Style.Item("Display") = "none"
			If _PatientDto.PtNo.Trim.Length > 0 Then
				Dim sPatientMessage As String
				sPatientMessage = ""
				' A blocking message hides the save button and offers only Close. A non-blocking
				' one keeps the save button and offers OK. With no message, nothing is shown.
				If _PatientBll.GetPatientMessage(_PatientDto.PtNo.Trim, sPatientMessage) = True Then

					If sPatientMessage.Trim.Length > 0 Then
						btnSaveAppointment.Visible = False
						' JavaScriptStringEncode escapes quotes and line breaks, so the message
						' stays inside the single-quoted script string.
						RunScript("$('#divPMessage').text('" & HttpUtility.JavaScriptStringEncode(StrConv(sPatientMessage, VbStrConv.ProperCase)) & "');")
						RunScript("$('#divPatientMessage').show();")
						RunScript("$('#btnMsgOK').hide();")
						RunScript("$('#btnMsgClose').show();")
						RunScript("$('#btnMsgClose').focus();")

					End If
				Else
					If sPatientMessage.Trim.Length > 0 Then
						btnSaveAppointment.Visible = True
						RunScript("$('#divPMessage').text('" & HttpUtility.JavaScriptStringEncode(StrConv(sPatientMessage, VbStrConv.ProperCase)) & "').show();")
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
	''' Works like grdclick_ServerClick, but the patient number comes from the row's
	''' CommandArgument. Commands other than "SelectItem" do nothing.
	''' </summary>
	Protected Sub grdPatients_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdPatients.RowCommand
		Dim _PatientBll As PatientBLL
		Dim _Criteria As Criteria
		Dim _dt As DataTable
		Dim _AppHistorydt As DataTable
		Dim _PatientDT As DataTable
		Dim _PatientDto As PatientDto
		Dim _GenFun As GenFunction
		Dim _PhysioBll As PhysioBLL
		If e.CommandName = "SelectItem" Then
			_PatientBll = New PatientBLL
			_Criteria = New Criteria
			_AppHistorydt = New DataTable
			_PatientDT = New DataTable
			_PatientDto = New PatientDto
			_GenFun = New GenFunction
			_PhysioBll = New PhysioBLL

			' Lists every salutation, because the criteria are still empty at this point.
			_dt = _Salutation.RetrieveAsDt(_Criteria)
			cmbSalutation.DataSource = _dt
			cmbSalutation.DataTextField = "SaAlias"
			cmbSalutation.DataValueField = "SaCode"
			cmbSalutation.DataBind()
			cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
			' Added after the salutation query for the same reason as in grdclick_ServerClick: the
			' Criteria object is shared.
			_Criteria.Add("PtNo", "=", e.CommandArgument, "")
			' Item 0 is Nothing when no patient matches the argument.
			_PatientDto = _PatientBll.Retrieve(_Criteria)(0)
			Dim sStatus As String = _PatientBll.CheckDeathStatus(_PatientDto.PtNo)
			If sStatus = "1" Then
				ShowMessage("Patient is already found in Death Register")
			Else
				AppContentDiv.Visible = True
				AppContentDiv.Style.Item("Display") = "block"
				SearchListDiv.Visible = False
				SearchListDiv.Style.Item("Display") = "none"
				txtFirstName.Value = _PatientDto.PtFullName
				txtMobile.Value = _PatientDto.PtMobile
				txtEmail.Value = _PatientDto.PtEmail
				txtPatientId.Value = _PatientDto.PtNo
				lblPatientID.InnerText = "Patient ID: " & _PatientDto.PtNo
				txtPatientId.Value = _PatientDto.PtNo
				If _PatientDto.PatientType.Trim.Length > 0 Then
					_PatientDT = _PatientBll.GetPatientType("", _PatientDto.PatientType)
					If Not IsNothing(_PatientDT) Then
						lblPatientType.InnerText = _PatientDT.Rows(0).Item("PTC_DESC").ToString
					End If
				Else
					lblPatientType.InnerText = ""

				End If
				lblPatientID.Visible = True
				cmbSalutation.SelectedValue = _PatientDto.SalutationCode
				Dim sAddress As String = ""
				If _PatientDto.PtAddress1.Trim.Length > 0 Then sAddress = _PatientDto.PtAddress1.Trim
				If _PatientDto.PtAddress2.Trim.Length > 0 Then
					If sAddress.Length > 0 Then
						sAddress = sAddress & ", " & _PatientDto.PtAddress2.Trim
					Else
						sAddress = _PatientDto.PtAddress2.Trim
					End If
				End If
				If _PatientDto.PtAddress3.Trim.Length > 0 Then
					If sAddress.Length > 0 Then
						sAddress = sAddress & ", " & _PatientDto.PtAddress3.Trim
					Else
						sAddress = _PatientDto.PtAddress3.Trim
					End If
				End If
				If _PatientDto.PtAddress4.Trim.Length > 0 Then
					If sAddress.Length > 0 Then
						sAddress = sAddress & ", " & _PatientDto.PtAddress4.Trim
					Else
						sAddress = _PatientDto.PtAddress4.Trim
					End If
				End If


				txtAddress.Value = sAddress
				txtDOB.Value = _PatientDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
				Dim PDate As Date = If(IsDBNull(_PatientDto.PtDOB), Date.Today, _PatientDto.PtDOB)
				' Same age split as in the first load. When the birth date is today, the boxes are
				' left as they were.
				If DateDiff(DateInterval.Day, PDate, Date.Today) <> 0 Then
					Dim iYear As Long = DateDiff(DateInterval.Year, PDate, Date.Today)
					Dim iMonths As Long = DateDiff(DateInterval.Month, PDate.AddYears(iYear), Date.Today)
					If PDate.AddYears(iYear).AddMonths(iMonths) > Date.Today Then iMonths = iMonths - 1
					If iMonths < 0 Then
						iYear = iYear - 1
						iMonths = 12 + iMonths
					End If
					Dim iDays As Long = DateDiff(DateInterval.Day, PDate.AddYears(iYear).AddMonths(iMonths), Date.Today)
					txtAgeDays.Value = iDays
					txtAgeMonths.Value = iMonths
					txtAgeYears.Value = iYear
				End If
				DdlGender.SelectedValue = _PatientDto.PtGender
				If _PatientDto.PtNo.Trim.Length > 0 Then
					Dim dtmStartDate As Date
					_GenFun.ConvertToDate(lblAppDate.InnerText, dtmStartDate, "dd/MM/yyyy")
					_AppHistorydt = _PhysioBll.GetMachineAppointmentHistory(_PatientDto.PtNo, dtmStartDate, 500, False)
					AppHistoryGrid.DataSource = _AppHistorydt
					AppHistoryGrid.DataBind()
					BindGridColor()
					If _AppHistorydt.Rows.Count > 0 Then
						AppHistoryDiv.Visible = True
					Else
						AppHistoryDiv.Visible = False
					End If

				Else
					AppHistoryDiv.Visible = False
				End If
				ControlLock(True)
				AppSearch.Visible = False
				AppSearch.Style.Item("Display") = "none"
				If _PatientDto.PtNo.Trim.Length > 0 Then
					Dim sPatientMessage As String
					sPatientMessage = ""
					' A blocking message hides the save button. A non-blocking one shows the
					' button and the OK choice.
					If _PatientBll.GetPatientMessage(_PatientDto.PtNo.Trim, sPatientMessage) = True Then

						If sPatientMessage.Trim.Length > 0 Then
							btnSaveAppointment.Visible = False
							RunScript("$('#divPMessage').text('" & HttpUtility.JavaScriptStringEncode(StrConv(sPatientMessage, VbStrConv.ProperCase)) & "');")
							RunScript("$('#divPatientMessage').show();")
							RunScript("$('#btnMsgOK').hide();")
							RunScript("$('#btnMsgClose').show();")
							RunScript("$('#btnMsgClose').focus();")

						End If
					Else
						If sPatientMessage.Trim.Length > 0 Then
							btnSaveAppointment.Visible = True
							RunScript("$('#divPMessage').text('" & HttpUtility.JavaScriptStringEncode(StrConv(sPatientMessage, VbStrConv.ProperCase)) & "').show();")
							RunScript("$('#divPatientMessage').show();")
							RunScript("$('#btnMsgOK').show();")
							RunScript("$('#btnMsgClose').hide();")
							RunScript("$('#btnMsgOK').focus();")

						End If

					End If
				End If


			End If
		End If
	End Sub

	Private Sub SearchPatient()
		Dim _PatientBll As New PatientBLL
		Dim _Criteria As New Criteria
		Dim _dt As New DataTable
		Dim _GenFun As New GenFunction
		Try
			_Criteria.Clear()
			If txtSearchPatientID.Value.Trim.Length > 0 Then
				Dim _PatientBllNew As New PatientBLL
				' Patient numbers are matched in capitals. The converted number is written back to
				' the box on the client as well.
				txtSearchPatientID.Value = _PatientBllNew.PatientNumberConvert(txtSearchPatientID.Value.Trim)
				RunScript("$('#txtSearchPatientID').val('" & HttpUtility.JavaScriptStringEncode(txtSearchPatientID.Value) & "')")
				_Criteria.Add("PtNo", "=", txtSearchPatientID.Value.Trim, "AND")
			End If
			If txtSearchMobile.Value.Trim.Length > 0 Then
				_Criteria.Add("PtMobile", "LIKE", txtSearchMobile.Value.Trim, "AND")
			End If
			If txtSearchFullName.Value.Trim.Length > 0 Then
				_Criteria.Add("PtFullName", "LIKE", txtSearchFullName.Value.Trim, "AND")
			End If
			If txtSearchGender.Value.Trim.Length > 0 Then
				_Criteria.Add("PtGender", "=", txtSearchGender.Value.Trim.ToUpper, "AND")
			End If
			If txtSearchDOB.Value.Trim.Length > 0 Then
				Dim dDate As Date
				' A birth date that is not in dd/MM/yyyy form shows a message, and the search
				' continues without it.
				If _GenFun.ConvertToDate(txtSearchDOB.Value, dDate, "dd/MM/yyyy") Then
					_Criteria.Add("PtDOB", "=", dDate, "AND")
				Else
					ShowMessage("Invalid Date Format")
				End If
			End If
			If txtSearchEmail.Value.Trim.Length > 0 Then
				_Criteria.Add("PtEmail", "LIKE", txtSearchEmail.Value.Trim, "AND")
			End If
			If txtSearchNationality.Value.Trim.Length > 0 Then
				_Criteria.Add("PtNationality", "LIKE", txtSearchNationality.Value.Trim, "AND")
			End If
			' With no criteria, no query is run, since ToSql would add no WHERE and every patient
			' would be listed.
			If _Criteria.Count() = 0 Then
				AppContentDiv.Visible = False
				AppContentDiv.Style.Item("Display") = "none"
				SearchListDiv.Visible = True
				SearchListDiv.Style.Item("Display") = "block"
				ShowMessage("Give atleast one criteria")
				txtSearchPatientID.Focus()
				Exit Sub
			End If
			_dt = _PatientBll.RetrieveAsDt(_Criteria, "", "")
			grdPatients.DataSource = _dt
			grdPatients.DataBind()
			If _dt.Rows.Count = 0 Then
				' The "no patient found" message stays on screen and does not fade.
				ShowMessage("No patient found in given criteria", False)
			End If

			AppContentDiv.Visible = False
			AppContentDiv.Style.Item("Display") = "none"
			SearchListDiv.Visible = True
			SearchListDiv.Style.Item("Display") = "block"
			AppSearch.Visible = True
			AppSearch.Style.Item("Display") = "block"
		Catch ex As Exception
			_dt.Dispose()
			_genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
		End Try
	End Sub
	''' <summary>
	''' Fills cmbSlotTimeTo with the possible end times for a booking that starts at sStartTime.
	''' Each schedule row is walked from FromTime in steps of SlotDuation minutes. Busy steps before
	''' the first free step at or after the start are skipped. After that step, each later free step
	''' is offered as an end time, and the first busy step stops the walk. A step is busy when it
	''' falls in the break, in a live block, or in a live booking.
	''' </summary>
	Private Function FillFreeSlots(sDate As String, sMachines As String, sStartTime As String, sMode As String, Optional nAppSerial As Long = 0) As IEnumerable
		Dim _GenFun As New GenFunction
		Dim _PhysioBLL As New PhysioBLL
		Dim dataTableSchedules As New DataTable
		Dim dataTableAppointments As New DataTable
		Dim dataTableAppBlock As New DataTable
		Dim hashPrivilegeAppCheck As New List(Of String)
		Dim sCheckingTime As Date

		Try
			' Keeps "HH:mm" and drops the "-N" duration from Time.
			sStartTime = sStartTime.Substring(0, 5)
			Dim dateToCheck As Date
			' A missing date, or one not in dd/MM/yyyy form, falls back to today.
			If sDate = "" Then
				dateToCheck = Date.Today
			Else
				If _GenFun.ConvertToDate(sDate, dateToCheck, "dd/MM/yyyy") = False Then
					dateToCheck = Date.Today
				End If
			End If
			cmbSlotTimeTo.Items.Clear()

			dataTableSchedules = _PhysioBLL.GetScheduleForMachine(sMachines, dateToCheck, dateToCheck)
			dataTableAppointments = _PhysioBLL.GetAppointmentForMachine(sMachines, dateToCheck, dateToCheck)
			dataTableAppBlock = _PhysioBLL.GetAppSlotBlockingForMachine(sMachines, dateToCheck, dateToCheck)
			Dim Flag As Boolean
			Dim isFirstDone As Boolean
			Dim nDuration As Integer
			For Each dr As DataRow In dataTableSchedules.Rows
				sCheckingTime = dr("FromTime")
				Do While sCheckingTime <= dr("ToTime")
					Dim sCond As String = ""
					' A break of no length has BreakStartTime = BreakEndTime, so no step can fall
					' inside it.
					If sCheckingTime >= dr("BreakStartTime") And sCheckingTime < dr("BreakEndTime") Then
						If isFirstDone Then
							Flag = True
							Exit Do
						End If
					Else

						' A step is inside a range when From <= step < To. For example, the step
						' 09:30 gives "930 >= [ApBk_AppNFrom] and 930 < [ApBk_AppNTo]", which
						' matches a range of 900 to 945 but not one that starts at 930 and ends at
						' 900.
						sCond = Val(sCheckingTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
						sCond = sCond & Val(sCheckingTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
						sCond = sCond & " and [BLOCK_CANCEL]='N' "
						Dim app_block() As DataRow = dataTableAppBlock.Select(sCond)
						If app_block.Count > 0 Then
							If isFirstDone Then
								Flag = True
								Exit Do
							End If
						Else
							' Single quotes in the machine code are doubled so the code stays
							' inside the quoted literal of the Select expression.
							sCond = "[EQ_CODE]='" & Replace(sMachines, "'", "''") & "' and "
							sCond = sCond & Val(sCheckingTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
							sCond = sCond & Val(sCheckingTime.ToString("HHmm", CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
							sCond = sCond & " and [BOOK_CANCEL]='N' "
							' In edit mode, the booking's own serial is excluded, so its own time
							' counts as free.
							If sMode = "E" Then
								If nAppSerial > 0 Then
									sCond = sCond & " and [BK_SLNO]<>" & nAppSerial
								End If
							End If
							Dim apps() As DataRow = dataTableAppointments.Select(sCond)

							If apps.Count > 0 Then
								If isFirstDone Then
									Flag = True
									Exit Do
								End If
							Else
								' The start "09:30" becomes 930 and is compared with the step's
								' HHmm value. The first free step at or after the start sets
								' isFirstDone.
								If Val(Replace(sStartTime, ":", "")) <= Val(sCheckingTime.ToString("HHmm", CultureInfo.InvariantCulture)) Then
									isFirstDone = True
								End If
								' The start step itself is never offered, because a booking cannot
								' end where it begins. For example, with start 09:30 and a
								' 15-minute step, the offers are 09:45, then 10:00, and so on.
								If isFirstDone AndAlso Val(Replace(sStartTime, ":", "")) < Val(sCheckingTime.ToString("HHmm", CultureInfo.InvariantCulture)) Then
									cmbSlotTimeTo.Items.Add(sCheckingTime.ToString("HH:mm", CultureInfo.InvariantCulture))
								End If

							End If
						End If
					End If
					' Each schedule row carries its own step length in minutes.
					nDuration = dr("SlotDuation")
					sCheckingTime = sCheckingTime.AddMinutes(nDuration)
				Loop

				' After the walk, sCheckingTime equals ToTime only when the walk stopped on a busy
				' step exactly at closing time. That closing time is then offered as an end.
				If sCheckingTime = dr("ToTime") Then
					cmbSlotTimeTo.Items.Add(sCheckingTime.ToString("HH:mm", CultureInfo.InvariantCulture))
				End If
				' After a stop, the remaining schedule rows are not walked. If nothing was
				' offered, the stopping time is offered. For example, start 09:30 with 09:45
				' booked gives the single choice 09:45.
				If Flag Then
					If cmbSlotTimeTo.Items.Count = 0 Then
						cmbSlotTimeTo.Items.Add(sCheckingTime.ToString("HH:mm", CultureInfo.InvariantCulture))
					End If
					Exit For
				End If
			Next

			Return hashPrivilegeAppCheck
		Catch ex As Exception

			_GenFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
			Return ("Failed to Display FillFreeSlots.")

		End Try

	End Function
	''' <summary>
	''' Registers the script as a client block. The key joins the current second and a Rnd value, so
	''' that several scripts in one request get separate keys.
	''' </summary>
	Private Sub RunScript(Script As String)
		ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
	End Sub
	''' <summary>
	''' An empty message hides the box. Any other message is shown and, unless bAutoHide is False,
	''' fades after 6000 ms. The text goes into a single-quoted script string as it is, so it must
	''' not contain a quote; every call here passes a fixed text.
	''' </summary>
	Private Sub ShowMessage(sMessage As String, Optional bAutoHide As Boolean = True)

		Dim sScript As String
		If sMessage = "" Then
			sScript = "$('#divMessage').html('').hide();"
		Else
			sScript = "$('#divMessage').html('" & sMessage & "');$('#divMessage').show();"
			If bAutoHide Then
				sScript = sScript & "$('#divMessage').delay(6000).fadeOut('slow');"
			End If
		End If
		ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(500), sScript, True)
	End Sub

	''' <summary>
	''' The server DropDownList is switched through Enabled, and the HTML inputs through Disabled,
	''' with the flag reversed.
	''' </summary>
	Private Sub ControlLock(Disabled As Boolean)
		cmbSalutation.Enabled = Not Disabled
		txtFirstName.Disabled = Disabled
		txtAddress.Disabled = Disabled
	End Sub

	''' <summary>
	''' Matching ignores case. The address must contain an @ and end in a final run of 2 to 4
	''' letters. Static keeps one Regex per page instance.
	''' </summary>
	Public Function IsEmail(ByVal email As String) As Boolean
		Static emailRegex As New System.Text.RegularExpressions.Regex("^[_a-z0-9-]+(.[a-z0-9-]+)@[a-z0-9-]+(.[a-z0-9-]+)*(.[a-z]{2,4})$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		Return emailRegex.IsMatch(email)
	End Function
	Protected Function SetRowColor(sRowType As String) As Color
		' Light yellow for row type "R", and white for any other.
		Return IIf(sRowType = "R", Color.LightYellow, Color.White)
	End Function
	''' <summary>
	''' Must run after AppHistoryGrid.DataBind, because it reads the bound rows. A row whose fifth
	''' cell reads "Reserved" gets its first five cells shaded. HeaderRow is touched only when rows
	''' exist.
	''' </summary>
	Public Sub BindGridColor()
		Try

			For intClr As Integer = 0 To AppHistoryGrid.Rows.Count - 1
				If AppHistoryGrid.Rows(intClr).Cells(4).Text.Trim = "Reserved" Then
					AppHistoryGrid.Rows(intClr).Cells(0).BackColor = Color.LightGoldenrodYellow
					AppHistoryGrid.Rows(intClr).Cells(1).BackColor = Color.LightGoldenrodYellow
					AppHistoryGrid.Rows(intClr).Cells(2).BackColor = Color.LightGoldenrodYellow
					AppHistoryGrid.Rows(intClr).Cells(3).BackColor = Color.LightGoldenrodYellow
					AppHistoryGrid.Rows(intClr).Cells(4).BackColor = Color.LightGoldenrodYellow
				End If
				AppHistoryGrid.Rows(intClr).Cells(4).Visible = True

			Next
			If AppHistoryGrid.Rows.Count > 0 Then
				AppHistoryGrid.HeaderRow.Cells(4).Visible = True
			End If

		Catch ex As Exception

			_genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
		End Try
	End Sub
	''' <summary>
	''' MachineCode plays no part in the query. The blank "0" entry at index 0 is what ValidatePage
	''' rejects.
	''' </summary>
	Private Sub LoadProcedures(ByVal MachineCode As String, ByVal EquipmenttypeCode As String)

		Dim dt As New DataTable


		dt = _PhyBLL.GetProceduresOfEquipment(MachineCode, EquipmenttypeCode)

		cmbProcedure.DataSource = dt
		cmbProcedure.DataTextField = "PDC_DESC"
		cmbProcedure.DataValueField = "PD_CODE"
		cmbProcedure.DataBind()
		cmbProcedure.Items.Insert(0, New ListItem("", "0"))
	End Sub
	''' <summary>
	''' Doctors are limited to the session's HoCode. Each list starts with a blank "0" entry, which
	''' SaveAppoinment turns into an empty code.
	''' </summary>
	Private Sub LoadComboboxes()

		Dim dt As New DataTable

		dt = _PhyBLL.GetDoctorsForPhysio(HttpContext.Current.Session("HoCode"))

		cmbDoctor.DataSource = dt
		cmbDoctor.DataTextField = "DOC_NAME"
		cmbDoctor.DataValueField = "DO_CODE"
		cmbDoctor.DataBind()
		cmbDoctor.Items.Insert(0, New ListItem("", "0"))
		dt = _PhyBLL.GetReferenceHospitals()

		cmbRefHospital.DataSource = dt
		cmbRefHospital.DataTextField = "RHC_DESC"
		cmbRefHospital.DataValueField = "RH_CODE"
		cmbRefHospital.DataBind()
		cmbRefHospital.Items.Insert(0, New ListItem("", "0"))
		dt = _PhyBLL.GetReferenceDoctors()

		cmbRefDoctor.DataSource = dt
		cmbRefDoctor.DataTextField = "DOC_NAME"
		cmbRefDoctor.DataValueField = "DO_CODE"
		cmbRefDoctor.DataBind()

		cmbRefDoctor.Items.Insert(0, New ListItem("", "0"))
	End Sub
	''' <summary>
	''' The steps run in order: validate, look up the patient, copy the controls into _PhyDTO, check
	''' for another machine at the same time, save, and for a cut also cancel the original. Any
	''' failure after validation is logged, and no message is shown.
	''' </summary>
	Public Sub SaveAppoinment()
		Dim PatientDTo As New PatientDto
		Dim _Criteria As New Criteria
		Dim _PPT As New PatientBLL
		If Not ValidatePage() Then
			Exit Sub
		End If
		Try

			'patient information
			If txtPatientId.Value <> "" Then
				' When the hidden patient number is empty, PatientNo stays "" and the lookup uses
				' an empty number.
				_PhyDTO.PatientNo = txtPatientId.Value
			End If
			'finding PT-NO
			_Criteria.Add("PtNo", "=", _PhyDTO.PatientNo.Trim, "")
			' Item 0 is Nothing when no patient has the number. In that case the address comes
			' from the form instead.
			PatientDTo = _PPT.Retrieve(_Criteria)(0)
			_PhyDTO.EquipmentCode = hdnMachineCode.Value
			_PhyDTO.EquipmentTypeCode = hdnEqTypeCode.Value

			' Val gives 0 when PhyCode is missing or not numeric.
			_PhyDTO.PhysioCode = Val(Request("PhyCode"))
			If cmbRefDoctor.SelectedValue = "0" Then
				_PhyDTO.RefDoctorCode = String.Empty
			Else
				_PhyDTO.RefDoctorCode = cmbRefDoctor.SelectedValue
			End If
			If cmbRefHospital.SelectedValue = "0" Then
				_PhyDTO.RefHospCode = String.Empty
			Else
				_PhyDTO.RefHospCode = cmbRefHospital.SelectedValue
			End If
			_PhyDTO.PatientName = txtFirstName.Value
			' Splits on commas without trimming. For example, "A, B, C" gives Address1 "A" and
			' Address2 " B", and the rest is dropped.
			Dim sAdd() As String = txtAddress.Value.Split(",")
			If Not PatientDTo Is Nothing Then
				_PhyDTO.Address1 = PatientDTo.PtAddress1
				_PhyDTO.Address2 = PatientDTo.PtAddress2

			ElseIf Not sAdd Is Nothing And sAdd.Count >= 1 Then
				_PhyDTO.Address1 = sAdd(0)
				If sAdd.Count >= 2 Then _PhyDTO.Address2 = sAdd(1)

			End If
			' If the birth date does not parse, DOB keeps its default value.
			_genFun.ConvertToDate(txtDOB.Value, _PhyDTO.DOB, "dd/MM/yyyy")
			' CInt needs a number in each age box. Empty text throws, and the catch below logs it.
			_PhyDTO.DayAge = CInt(txtAgeDays.Value)
			_PhyDTO.MonthAge = CInt(txtAgeMonths.Value)
			_PhyDTO.YearAge = CInt(txtAgeYears.Value)
			_PhyDTO.Gender = CChar(DdlGender.SelectedValue)
			_PhyDTO.Mobile = txtMobile.Value
			_PhyDTO.Email = txtEmail.Value

			' An empty doctor code is sent as NULL by SavePhysioBooking.
			If cmbDoctor.SelectedValue = "0" Then
				_PhyDTO.DoCode = String.Empty
			Else
				_PhyDTO.DoCode = cmbDoctor.SelectedValue
			End If

			_PhyDTO.ProcCode = cmbProcedure.SelectedValue

			_PhyDTO.Remarks = txtRemarks.Value
			_PhyDTO.Salutation = cmbSalutation.SelectedItem.Text : _PhyDTO.SalutationCode = cmbSalutation.SelectedValue
			' When the box is unchecked, PTC_CONFIRM keeps its default 'N', because _PhyDTO is new
			' on every request.
			If chkConfirm.Checked = True Then
				_PhyDTO.PTC_CONFIRM = "Y"
				_PhyDTO.ConfirmationRemarks = txtconfirmationremarks.Value
			Else
				_PhyDTO.ConfirmationRemarks = String.Empty
			End If


			' When the box is unchecked, Reference stays "".
			If chkreference.Checked = True Then
				_PhyDTO.Reference = "Y"
			End If


			' Both texts take the form "dd/MM/yyyy HH:mm", joining the shown date with the start
			' time or the chosen end, such as "09:30".
			Dim sStartDate = lblAppDate.InnerText & " " & lblAppStartTime.InnerText
			Dim sEndDateTime = lblAppDate.InnerText & " " & cmbSlotTimeTo.SelectedItem.Text

			_genFun.ConvertToDate(lblAppDate.InnerText, _PhyDTO.BookDate, "dd/MM/yyyy")
			_genFun.ConvertToDate(sStartDate, _PhyDTO.FromTime, "dd/MM/yyyy HH:mm")
			_genFun.ConvertToTime(sEndDateTime, _PhyDTO.ToTime, "dd/MM/yyyy HH:mm")

			_PhyDTO.OutletCode = Session("OutletCode")
			_PhyDTO.BillCounterCode = Session("BillCounterCode")
			_PhyDTO.UserCode = Session("UserCode")
			' hdnMode holds "E" only for an edit loaded without CopyMode. Otherwise the save
			' inserts.
			_PhyDTO.EditMode = hdnMode.Value
			'MultiHospital Support

			_PhyDTO.MultiHospitalCode = Session("HoCode").ToString

			' Read back from hidoldtotime but not used by the save.
			Dim sEndDateTimeold = lblAppDate.InnerText & " " & hidoldtotime.Value
			_genFun.ConvertToDate(sEndDateTimeold, _PhyDTO.OldToTime, "dd/MM/yyyy HH:mm")
			If Request("AppSerial") <> "" Then
				If Not Request("AppSerial") Is Nothing Then
					' The serial text is converted to Long, and non-numeric text throws.
					_PhyDTO.BK_SlNo = Request("AppSerial").Trim
				End If
			End If
			Dim IsMultiDevice As Boolean = _PhyBLL.CheckMultiDevice(_PhyDTO)
			' The first save that finds an overlap on another machine shows a warning and stops.
			' It passes True to RunScript, which sets the hidden field to 'true', so the next save
			' skips the warning and books. Or evaluates both comparisons; the second compares the
			' field's text with the Boolean False.
			If IsMultiDevice = True AndAlso (HdnisMultiDevice.Value = "false" Or HdnisMultiDevice.Value = False) Then
				_genFun.RunScript(Me, "ShowError('Warning','Patient Is Already Taken Appointment On Another Machine In The Same Time')", True)
				Exit Sub
			Else
				Dim sRes As Object = _PhyBLL.SavePhysioBooking(_PhyDTO)
				If sRes = "Success" Then
					' CopyMode "X" moves a booking: the new one is inserted, because hdnMode is
					' not "E", and then the original AppSerial is cancelled with a fixed remark.
					If Not Request("CopyMode") Is Nothing Then
						If Request("CopyMode") = "X" Then
							_PhyDTO.Cancelled = True
							_PhyDTO.BK_SlNo = Request("AppSerial").Trim
							_PhyDTO.Remarks = "Cancelled From Cut operation"
							_PhyBLL.CancelAppoinment(_PhyDTO)
						End If
					End If
					_genFun.RunScript(Me, "ShowError('Warning','Data Saved Successfully')", False)
					' Closes the dialog in the parent page that holds this page.
					_genFun.RunScript(Me, "window.parent.$('#AppointmentDiv').dialog('close');", False)
				Else
					' The refusal text from SavePhysioBooking is put into the script string as it
					' is.
					_genFun.RunScript(Me, "ShowError('Error','" & sRes & "')", False)
				End If
			End If

		Catch ex As Exception
			_genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
		End Try

	End Sub
	''' <summary>
	''' The checks run in order, and the first failure shows its warning, focuses its field, sets up
	''' the date picker again, and returns False.
	''' </summary>
	Public Function ValidatePage() As Boolean

		If cmbSalutation.SelectedIndex = 0 Then
			_genFun.RunScript(Me, "ShowError('Warning','Please Select Title')", False)
			' Re-enabled because ControlLock may have disabled it, and a disabled list cannot be
			' changed.
			cmbSalutation.Enabled = True
			cmbSalutation.Focus()
			_genFun.RunScript(Me, "DatePick();", False)
			Return False
		End If

		If txtFirstName.Value.Trim.ToUpper.Length = 0 Then
			_genFun.RunScript(Me, "ShowError('Warning','Please Enter Patient Name')", False)
			txtFirstName.Focus()
			_genFun.RunScript(Me, "DatePick();", False)
			Return False
		End If

		If txtMobile.Value.Trim.ToUpper.Length = 0 Then
			_genFun.RunScript(Me, "ShowError('Warning','Please Enter Mobile Number')", False)
			txtMobile.Focus()
			_genFun.RunScript(Me, "DatePick();", False)
			Return False
		End If

		If txtEmail.Value.Trim <> "" Then
			' The address format is checked only when an email address was entered.
			If Not IsEmail(txtEmail.Value) Then
				_genFun.RunScript(Me, "ShowError('Warning','Please Enter a Valid Email ID')", False)
				txtEmail.Focus()
				_genFun.RunScript(Me, "DatePick();", False)
				Return False
			End If
		End If

		' Only checks that a birth date is present. Its format is parsed later in SaveAppoinment.
		If txtDOB.Value.Length = 0 Then
			_genFun.RunScript(Me, "ShowError('Warning','Please Enter DOB')", False)
			txtDOB.Focus()
			_genFun.RunScript(Me, "DatePick();", False)
			Return False
		End If
		' Index 0 is the blank "0" entry that LoadProcedures inserts.
		If cmbProcedure.SelectedIndex = 0 Then
			_genFun.RunScript(Me, "ShowError('Warning','Please Select a Procedure')", False)
			cmbProcedure.Focus()
			_genFun.RunScript(Me, "DatePick();", False)
			Return False
		End If
		Return True
	End Function
End Class
