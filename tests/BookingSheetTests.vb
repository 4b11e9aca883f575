Imports System.Text.RegularExpressions

''' <summary>
''' Checks the booking sheet printed for one theatre booking. Each case fills the booking's related
''' tables directly and reads back the print area, with white space folded to single spaces. Sheet
''' signs in as the given hospital and passes the in-patient number only when there is one. The
''' first case fills every section for an in-patient of H1. The second covers an out-patient of
''' another hospital with two surgeries, no booked team and no request. Both first assert that no
''' bracketed placeholder word is left in the printed text.
''' </summary>
Public Class BookingSheetTests

    Private Shared Function Sheet(ByVal hoCode As String, ByVal patient As String, ByVal booking As String, ByVal ipNo As String) As String
        ' IpNo is left out of the query entirely, not sent empty, when the booking has no
        ' admission.
        Return GetText(SignIn(hoCode), Page & "Page=THbookingInfo&Pt_No=" & patient & "&Tbslno=" & booking & If(ipNo = "", "", "&IpNo=" & ipNo))
    End Function

    ''' <summary>A booking whose patient, surgery entry and team are all recorded, with one surgery.</summary>
    <Fact>
    Public Sub SheetOfAnInPatientShowsEverySection()
        ' The birth date is exactly 46 years before today, so the age starts with 46Y. Names and
        ' addresses are stored in lower case to show that the sheet title-cases them but leaves
        ' email and phone numbers as they are.
        Dim patient As String = Add("patient", "pt_no, ptc_title, ptc_ptname, ptc_sex, ptd_dob, ptc_loadd1, ptc_loadd2, ptc_lopin, ptc_lophone, ptc_mobile, ptc_email, ptc_blgroup, ptc_insurance, ptc_insurancecompany",
                                    "Mr.", "ravi kumar", "M", Date.Today.AddYears(-46), "4 lake view", "kochi", "682001", "0484 111", "98470 222", "ravi@example.org", "B+", "Y", "Star Health")
        Dim admission As String = Add("admission", "ip_no, pt_no, ipd_date", patient, New Date(2032, 1, 5, 10, 0, 0))
        Dim policy As String = Add("insurance", "ins_slno, pt_no, ip_no, ins_company, ins_policyname, ins_policyno, ins_tpa, ind_pto", patient, admission, "star health", "family floater", "FH-77", "medi assist", New Date(2033, 3, 31))
        Dim surgeon As String = Add("doctor", "do_code, doc_name", "dr menon")
        Dim request As String = Add("surgreq", "sr_slno, sr_uniqueno, ho_code, pt_no, rq_docode, rq_date, rq_surdate, an_code, sp_ptcode", NewKey("U"), "H1", patient, surgeon,
                                    New Date(2032, 1, 6, 9, 0, 0), New Date(2032, 1, 10, 8, 0, 0), Add("anaesthesia", "an_code, anc_desc", "spinal"), Add("paymenttype", "sp_ptcode, spc_desc", "Cash"))
        Dim booking As String = AddBooking(patient, Add("theatre", "th_code, thc_desc", "Ortho Theatre"), New Date(2032, 1, 10, 8, 0, 0))
        ' One update fills the booking's free texts, links, and arrival and start times. The
        ' pre-op instruction holds a CRLF, which the sheet turns into a line break.
        Execute("update theatbook set ip_no = @p1, st_code = @p2, rc_code = @p3, sr_slno = @p4, tbc_surgeryfreetext = @p5, tbc_preopinstruct = @p6, tbc_remarks = @p7, " &
                "tbd_arrivedon = @p8, tbc_arrivedby = @p9, tbd_surgstartedon = @p10 where tb_slno = @p0", booking, admission, Add("surgerytype", "st_code, stc_desc", "ELECTIVE"),
                Add("roomcategory", "rc_code, rcc_desc", "deluxe room"), request, "arthroscopy of left knee", "nil by mouth" & vbCrLf & "shave site", "bring x-rays",
                New Date(2032, 1, 10, 7, 30, 0), "nurse joy", New Date(2032, 1, 10, 8, 5, 0))
        ' The surgery row carries the anticoagulant flag, the medicine and the days to stop it,
        ' printed as three labelled lines.
        Insert("theatbooksurgery", "tb_slno, sl, sr_code, tbn_hours, prc_anticoagmedication, prc_medicines, prn_stopmedicinedays", booking, 1, Add("surgery", "sr_code, src_desc", "knee arthroscopy"), 2.5D, "Y", "warfarin", 5)
        ' Stage B is the team as booked and stage S the team at surgery entry. The sheet prints
        ' them as separate lists, with a space before the role in the first and none in the
        ' second.
        AddTeam(booking, "B", "SR", "CHEIFSURG", surgeon)
        Insert("surgentry", "tb_slno, psc_remarks, ins_slno", booking, "patient stable", policy)
        AddTeam(booking, "S", "SR", "CHEIFSURG", surgeon)
        ' Only the stage S chief surgeon gets the sternal closure flag, so the suffix appears on
        ' that line alone.
        Execute("update theatbookteam set src_sternalclosure = 'Y' where tb_slno = @p0 and tmc_stage = 'S'", booking)
        AddTeam(booking, "S", "AN", "FIRSTANAS", Add("doctor", "do_code, doc_name", "dr nair"))
        AddTeam(booking, "S", "SN", Nothing, Add("employee", "emp_code, emp_name", "anna"))
        AddTeam(booking, "S", "OT", Nothing, Add("employee", "emp_code, emp_name", "carl"))
        AddTeam(booking, "S", "EQ", Nothing, Add("equipment", "eq_code, eq_name", "arthroscope"))
        Insert("surgentryprocedure", "tb_slno, pd_code, srn_qty, rpc_scheme", booking, Add("theatreprocedure", "pd_code, pdc_desc, pdc_hour", "theatre charges", "Y"), 2, "cghs")
        Dim diagnosis As String = Add("icd", "ic_code, icc_desc", "MENISCUS TEAR")
        Insert("theatbookdiagnosis", "tb_slno, ic_code, diaglevel, diagtype", booking, diagnosis, "primary", "final")

        Dim html As String = Sheet("H1", patient, booking, admission)
        ' Flat folds white space, so the markup strings below are written with single spaces.
        Dim printed As String = Flat(html)

        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        Assert.DoesNotContain("ShowError('Error'", html)
        Assert.Contains("<b>Ravi Kumar</b>", printed)
        Assert.Contains("4 Lake View<br/> Kochi - 682001", printed)
        Assert.Contains("M / 46Y", printed)
        Assert.Contains("<td>98470 222</td><td>Home</td><td>0484 111</td>", printed)
        Assert.Contains("<td>ravi@example.org</td><td>Blood Group</td><td>B+</td>", printed)
        Assert.Contains(Date.Today.AddYears(-46).ToString("dd/MM/yyyy"), printed)
        Assert.Contains("Yes(Star Health)", printed)
        Assert.Contains("Medi Assist", printed)
        Assert.Contains("Family Floater", printed)
        Assert.Contains(">FH-77 </td> <td style='width:15%;height:3%;'>31/03/2033 </td>", printed)
        Assert.Contains("Patient Stable", printed)
        ' The surgery type is stored in upper case and printed title-cased.
        Assert.Contains("Elective </td>", printed)
        Assert.Contains("10/01/2032 08:00 AM", printed)
        ' AddBooking records the booking two days before the scheduled time, which gives this
        ' second timestamp.
        Assert.Contains("08/01/2032 08:00 AM", printed)
        Assert.Contains("Anticoagulant : Yes", printed)
        Assert.Contains("Medicine : warfarin", printed)
        Assert.Contains("Stop medicine before surgery : 5 days", printed)
        Assert.Contains("Arthroscopy Of Left Knee", printed)
        Assert.Contains("Knee Arthroscopy", printed)
        Assert.Contains("06/01/2032 09:00 AM", printed)
        Assert.Contains("Requested by</td> <td style='text-align:left;font-weight: 600;'> Dr Menon", printed)
        Assert.Contains("nil by mouth<br />shave site", printed)
        Assert.Contains("2.5 hrs", printed)
        Assert.Contains("Deluxe Room", printed)
        ' Anaesthesia and payment type are printed as stored, without title-casing.
        Assert.Contains("> spinal <", printed)
        Assert.Contains("> Cash <", printed)
        Assert.Contains("bring x-rays", printed)
        ' Arrival and start times carry seconds, unlike the scheduled and booked times above.
        Assert.Contains("Arrival </td> <td> 10/01/2032 07:30:00 AM </td> <td> Nurse Joy", printed)
        Assert.Contains("Surgery Started </td> <td> 10/01/2032 08:05:00 AM", printed)
        ' No preoperative room is set, and its line is left out rather than printed empty.
        Assert.DoesNotContain("Preoperative Room", printed)
        Assert.Contains("1. Dr Menon (Chief Surgeon)", printed)
        Assert.Contains("1. Dr Menon(Chief Surgeon) - Sternal Closure", printed)
        Assert.Contains("1. Dr Nair (First Anaesthesiologist)", printed)
        Assert.Contains("1. Anna", printed)
        Assert.Contains("1. Carl", printed)
        Assert.Contains("1. Arthroscope", printed)
        Assert.Contains("<td> 1 </td> <td> Theatre Charges </td> <td></td><td> 2 </td> <td> Cghs </td>", printed)
        ' The diagnosis code is printed with all but its first character lower-cased; NewKey gives
        ' it an upper-case prefix letter.
        Assert.Contains("<td> " & diagnosis.Substring(0, 1) & diagnosis.Substring(1).ToLower() & " </td><td> Meniscus Tear </td><td> Primary </td><td> Final", printed)
    End Sub

    ''' <summary>
    ''' An out-patient of another hospital, without the sternal setting, whose booking has two
    ''' surgeries and no planned team; the insurance comes from the surgery entry.
    ''' </summary>
    <Fact>
    Public Sub SheetOfAnOutPatientWithSeveralSurgeries()
        Dim hospital As String = AddHospital()
        Dim patient As String = AddPatient("lena roy", "F")
        Dim visit As String = Add("opvisit", "vsc_slno, pt_no, vsd_date", patient, New Date(2032, 2, 1))
        ' The TPA is passed as Nothing, which Execute sends as DBNull, and the policy is tied to
        ' the visit rather than to an admission.
        Dim policy As String = Add("insurance", "ins_slno, pt_no, vsc_slno, ins_company, ins_policyname, ins_policyno, ins_tpa, ind_pto", patient, visit, "united india", "gold", "UI-9", Nothing, New Date(2032, 12, 31))
        Dim booking As String = AddBooking(patient, Add("theatre", "th_code, thc_desc", "Day Theatre"), New Date(2032, 2, 3, 11, 0, 0), hospital)
        Dim tonsils As String = Add("surgery", "sr_code, src_desc", "tonsillectomy")
        ' Only the first surgery names a requested surgery code, and that row's first cell is
        ' styled red in the assertion below.
        Insert("theatbooksurgery", "tb_slno, sl, sr_code, rq_sr_code, tbn_hours", booking, 1, tonsils, tonsils, 1.5D)
        Insert("theatbooksurgery", "tb_slno, sl, sr_code, tbn_hours", booking, 2, Add("surgery", "sr_code, src_desc", "adenoidectomy"), 1D)
        Insert("surgentry", "tb_slno, ins_slno", booking, policy)
        AddTeam(booking, "S", "SR", "CHEIFSURG", Add("doctor", "do_code, doc_name", "dr paul"))
        ' The flag is set on every team row of the booking, yet this hospital's sheet prints no
        ' sternal closure.
        Execute("update theatbookteam set src_sternalclosure = 'Y' where tb_slno = @p0", booking)

        Dim html As String = Sheet(hospital, patient, booking, "")
        Dim printed As String = Flat(html)

        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        Assert.Contains("United India<br />(Gold)</span> <b><br/>Policy No : </b><span style='color:#000;'>UI-9</span>", printed)
        Assert.Contains(">UI-9 </td> <td style='width:15%;height:3%;'>31/12/2032 </td>", printed)
        ' Hours in the surgery table appear as bare numbers, 1.5 and 1, without the hrs suffix.
        Assert.Contains("<td>1 </td> <td style='border-right: 1px solid #e5e5e5;font-weight: 600;color:#f44336'> Tonsillectomy </td> <td style='border-right: 1px solid #e5e5e5;font-weight: 600;'> Tonsillectomy </td> <td style='border-right: 1px solid #e5e5e5;font-weight: 600;'> 1.5 </td>", printed)
        Assert.Contains("Adenoidectomy </td> <td style='border-right: 1px solid #e5e5e5;font-weight: 600;'> 1 </td>", printed)
        Assert.DoesNotContain("Surgery Duration", printed)
        ' With no linked request the sheet says so, and with no arrival or start times it leaves
        ' out the time path section.
        Assert.Contains("No request", printed)
        Assert.DoesNotContain("Time Path", printed)
        ' Without a stage B team the page emits a script that hides the booked-team row.
        Assert.Contains("$('#trBooking').css('display','none');", html)
        Assert.Contains("1. Dr Paul(Chief Surgeon)", printed)
        Assert.DoesNotContain("Sternal Closure", printed)
    End Sub

End Class
