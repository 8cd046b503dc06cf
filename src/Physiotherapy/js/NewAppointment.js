// The booking page's own scripts: key filters, the "Care Of" and confirmation boxes, the date of
// birth picker, messages, and picking a patient from the search grid.
function KeyFilter(e, allowed) {
    var code = e.which || e.keyCode;
    return code < 32 || e.ctrlKey || allowed.test(String.fromCharCode(code));
}
// Free text, but for the characters that break the page's markup and scripts.
function ValidAlphabet(e) { return KeyFilter(e, /[^<>'"\\]/); }
function alphabetOnly(e) { return KeyFilter(e, /[A-Za-z ]/); }
function NumbersOnly(e) { return KeyFilter(e, /[0-9]/); }
function numPlusOnly(e) { return KeyFilter(e, /[0-9+]/); }

// The "Care Of" lists are enabled, and so posted, while chkreference is ticked.
function ChangeDisable(chk) {
    $('#cmbRefDoctor, #cmbRefHospital').prop('disabled', !$(chk).is(':checked'));
}

function ShowRemarksPopup(chk) {
    showreftxt();
    if ($(chk).is(':checked')) $('#txtconfirmationremarks').focus();
}

// The confirmation remarks show while chkConfirm is ticked.
function showreftxt() {
    $('#txtconfirmationremarks').toggle($('#chkConfirm').is(':checked'));
}

function DatePick() {
    $('#txtDOB').datepicker('destroy').datepicker({
        dateFormat: 'dd/mm/yy', maxDate: 0, changeMonth: true, changeYear: true, yearRange: '-120:+0',
        onSelect: function () { SetAge($(this).datepicker('getDate')); }
    });
}

function SetAge(dob) {
    var today = new Date();
    var years = today.getFullYear() - dob.getFullYear(), months = today.getMonth() - dob.getMonth(), days = today.getDate() - dob.getDate();
    if (days < 0) { months--; days += new Date(today.getFullYear(), today.getMonth(), 0).getDate(); }
    if (months < 0) { years--; months += 12; }
    $('#txtAgeYears').val(years);
    $('#txtAgeMonths').val(months);
    $('#txtAgeDays').val(days);
}

// type is Warning or Error.
function ShowError(type, message) {
    $('#divMessage').removeClass('Warning Error').addClass(type).text(message).show();
}

$(function () {
    DatePick();
    ChangeDisable($('#chkreference'));
    showreftxt();
    $(document).on('click', '#grdPatients tr', function () {
        var patientNo = $(this).find('.imgEdit').attr('data-Ptno');
        if (patientNo) {
            $('#hidptno').val(patientNo);
            $('#grdclick').click();
        }
    });
    $(document).on('click', '#btnMsgOK, #btnMsgClose', function () { $('#divPatientMessage').hide(); });
    // A submit button that posts back from its onclick must not submit the form a second time.
    $(document).on('click', 'button[type=submit][onclick*="__doPostBack"]', function (e) { e.preventDefault(); });
});
