Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Covers three surgery request pages: the details print of one request, the list from which
''' requests sharing a unique number are ticked and printed through a form post, and the request
''' report with doctor and signature. The shared Surgeon is inserted once and is the requesting
''' doctor of every request that AddRequest builds. DetailsUrl and Report build the two query forms.
''' PressOk replays the list page's form as a browser would after OK is pressed. Most cases assert
''' on the flattened print area, including that no bracketed placeholder word is left in it.
''' </summary>
Public Class SurgeryRequestTests

    ''' <summary>
    ''' Qualification and speciality are set because the report prints them in the doctor row.
    ''' </summary>
    Private Shared ReadOnly Surgeon As String = Add("doctor", "do_code, doc_name, doc_qualification, doc_speciality", "dr asha", "MS Ortho", "orthopaedics")

    ''' <summary>A request of the patient, its primary surgery surgeryName; the other values by column.</summary>
    Private Shared Function AddRequest(ByVal patient As String, ByVal uniqueNo As String, ByVal surgeryName As String, ByVal columns As String, ByVal ParamArray values() As Object) As String
        ' columns must begin with a comma because it is appended to the fixed list. Its values
        ' follow the six fixed ones in the same order, after the key that Add generates.
        Dim request As String = Add("surgreq", "sr_slno, sr_uniqueno, ho_code, pt_no, rq_docode, rq_date, rq_surdate" & columns,
                                    New Object() {uniqueNo, "H1", patient, Surgeon, New Date(2033, 4, 1, 9, 0, 0), New Date(2033, 4, 8, 14, 30, 0)}.Concat(values).ToArray())
        ' Each request gets one primary surgery of 1.5 hours, which is the source of the 1.5 hrs
        ' on both pages.
        Insert("surgreqsurgery", "sr_slno, sr_code, srl_primary, srn_hours", request, Add("surgery", "sr_code, src_desc", surgeryName), "Y", 1.5D)
        Return request
    End Function

    Private Shared Function DetailsUrl(ByVal request As String, ByVal uniqueNo As String, ByVal patient As String, ByVal ipNo As String) As String
        ' IP_NO is always in the query, and it is empty for a request with no admission.
        Return Page & "Page=SurgeryReqDetails&SrSlno=" & request & "&UniSrSlno=" & uniqueNo & "&PT_NO=" & patient & "&IP_NO=" & ipNo
    End Function

    <Fact>
    Public Sub DetailsOfOneRequestPrintPatientBedRequestAndTeam()
        Dim patient As String = AddPatient("sara thomas", "F")
        Dim admission As String = Add("admission", "ip_no, pt_no, ipd_date, ipc_reason, ipc_nursingstation, ipc_bed, ipc_roomtype", patient, New Date(2033, 3, 30, 16, 20, 5), "knee pain", "North Wing", "B-12", "Private")
        Dim uniqueNo As String = NewKey("U")
        ' Codes are stored short: priority H prints as Urgent and accommodation VI as VIP.
        Dim request As String = AddRequest(patient, uniqueNo, "total knee replacement", ", ip_no, st_code, src_woundlevel, an_code, sp_ptcode, src_priority, src_accomodationtype, src_remarks, src_medical, src_site",
                                           admission, Add("surgerytype", "st_code, stc_desc", "major"), "clean", Add("anaesthesia", "an_code, anc_desc", "general"),
                                           Add("paymenttype", "sp_ptcode, spc_desc", "insurance"), "H", "VI", "needs walker", "Y", "left knee")
        Insert("surgreqequipment", "sr_slno, eq_code", request, Add("equipment", "eq_code, eq_name", "C-Arm"))
        Insert("surgreqequipment", "sr_slno, eq_code", request, Add("equipment", "eq_code, eq_name", "Drill"))
        ' Resources print in two numbered lists by src_type, with no space before the role for
        ' surgeons and one space for anaesthesiologists.
        Insert("surgreqresource", "sr_slno, do_code, src_type, src_resourcetype", request, Surgeon, "Surgeon", "CHEIFSURG")
        Insert("surgreqresource", "sr_slno, do_code, src_type, src_resourcetype", request, Add("doctor", "do_code, doc_name", "dr ben"), "Surgeon", "ASTSURG01")
        Insert("surgreqresource", "sr_slno, do_code, src_type, src_resourcetype", request, Add("doctor", "do_code, doc_name", "dr cole"), "Anaesthesiologist", "FIRSTANAS")

        Dim html As String = GetText(SignIn(), DetailsUrl(request, uniqueNo, patient, admission))
        Dim printed As String = Flat(html)

        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        Assert.DoesNotContain("ShowError('Error'", html)
        ' The name in the heading is printed as stored, while the sex is spelled out in full
        ' beside the age.
        Assert.Contains("<b>sara thomas</b>", printed)
        Assert.Contains("Female / 34Y 2M 5D", printed)
        Assert.Contains("<td>North Wing</td><td>Bed</td><td>B-12</td><td>Room Type</td><td>Private</td>", printed)
        Assert.Contains("knee pain", printed)
        Assert.Contains("30/03/2033 04:20:05 PM", printed)
        Assert.Contains("Major", printed)
        Assert.Contains("08/04/2033 02:30 PM", printed)
        Assert.Contains("Total Knee Replacement", printed)
        Assert.Contains("Clean", printed)
        Assert.Contains("01/04/2033 09:00 AM", printed)
        Assert.Contains("1.5 hrs", printed)
        Assert.Contains("General", printed)
        Assert.Contains("Insurance", printed)
        Assert.Contains("> Urgent <", printed)
        Assert.Contains("> VIP <", printed)
        ' Equipment names are joined with a bare comma, in insertion order.
        Assert.Contains("C-Arm,Drill", printed)
        Assert.Contains("needs walker", printed)
        ' With src_medical and src_site set, both optional sections print for H1.
        Assert.Contains("Admission Type", printed)
        Assert.Contains("Other Details", printed)
        Assert.Contains("Left Knee", printed)
        Assert.Contains("1. Dr Asha(Chief Surgeon)", printed)
        Assert.Contains("2. Dr Ben(Assistant Surgeon01)", printed)
        Assert.Contains("1. Dr Cole (First Anaesthesiologist)", printed)
    End Sub

    ''' <summary>
    ''' A request without a team, of a hospital whose settings leave both optional sections out.
    ''' </summary>
    <Fact>
    Public Sub DetailsOfARequestWithoutTeamOrOptionalSections()
        Dim hospital As String = AddHospital()
        Dim patient As String = AddPatient("tom hardy")
        Dim uniqueNo As String = NewKey("U")
        Dim request As String = AddRequest(patient, uniqueNo, "hernia repair", ", src_priority, src_accomodationtype", "R", "IN")
        ' AddRequest always writes H1, so the request is moved to the new hospital afterwards, and
        ' the sign-in below uses that hospital too.
        Execute("update surgreq set ho_code = @p1 where sr_slno = @p0", request, hospital)

        Dim printed As String = Flat(GetText(SignIn(hospital), DetailsUrl(request, uniqueNo, patient, "")))

        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        Assert.Contains("Hernia Repair", printed)
        ' On this page priority R prints as Normal and accommodation IN as ICU/NICU.
        Assert.Contains("> Normal <", printed)
        Assert.Contains("> ICU/NICU <", printed)
        ' With no resource rows, the whole surgeon section is left out.
        Assert.DoesNotContain("Surgeon(s)", printed)
        Assert.DoesNotContain("Admission Type", printed)
        Assert.DoesNotContain("Other Details", printed)
    End Sub

    ''' <summary>The form as the browser posts it after OK, with the given rows ticked.</summary>
    Private Shared Function PressOk(ByVal client As HttpClient, ByVal url As String, ByVal html As String, ByVal ParamArray ticked() As Integer) As String
        Dim fields As New List(Of KeyValuePair(Of String, String))
        ' Each input tag is matched, and name and value are read only from double-quoted
        ' attributes.
        For Each input As Match In Regex.Matches(html, "<input[^>]*>")
            Dim name As String = Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value
            ' Values are HTML-decoded so the post carries the text the page encoded, such as its
            ' hidden state fields.
            Dim value As String = System.Net.WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
            If input.Value.Contains("type=""checkbox""") Then
                ' Row n is the checkbox whose name ends in ctl followed by n + 1 in two digits, so
                ' row 0 ends in ctl01$chkAddSurgery. Unticked boxes are left out, as a browser
                ' leaves them out.
                If Not ticked.Any(Function(row) name.EndsWith("ctl" & (row + 1).ToString("00") & "$chkAddSurgery")) Then Continue For
                value = "on"
            ElseIf name = "__EVENTTARGET" Then
                ' Setting __EVENTTARGET to btnOk makes the post act as a press of OK.
                value = "btnOk"
            ElseIf Not input.Value.Contains("type=""hidden""") Then
                ' Visible inputs other than checkboxes are not posted, while every hidden input
                ' is.
                Continue For
            End If
            fields.Add(New KeyValuePair(Of String, String)(name, value))
        Next
        Return client.PostAsync(url, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub SeveralRequestsAreChosenInTheListAndTheTickedOnesPrinted()
        Dim patient As String = AddPatient("uma devi", "F")
        Dim uniqueNo As String = NewKey("U")
        ' Both requests share one unique number, which puts them together in one list on the
        ' details page.
        Dim first As String = AddRequest(patient, uniqueNo, "cataract surgery", ", src_priority, src_accomodationtype", "E", "SS")
        Dim second As String = AddRequest(patient, uniqueNo, "lens implant", ", src_priority, src_accomodationtype", "R", "WD")
        Dim client As HttpClient = SignIn()
        ' The URL names the second request, which is why only its checkbox comes ticked.
        Dim url As String = DetailsUrl(second, uniqueNo, patient, "")

        Dim list As String = GetText(client, url)

        Assert.Contains("SetDialog();", list)
        Assert.Contains("<th>Requested on</th>", list)
        Dim rows As String = Regex.Replace(list.Substring(list.IndexOf("tblSurgeryList")), "\s+", " ")
        ' The list shows times with seconds and cuts the surgery name to 15 characters plus two
        ' dots. The full name, with a leading space, stays in the title.
        Assert.Contains("01/04/2033 09:00:00 AM </td> <td title=' cataract surgery'> cataract surger.. </td> <td> 08/04/2033 02:30:00 PM </td> <td> dr asha", rows)
        ' The pattern cannot cross a row end, so the unticked checkbox must belong to the first
        ' request's row.
        Assert.Matches("value=""" & first & """(?:(?!</tr>).)*type=""checkbox"" />", rows)
        Assert.Matches("value=""" & second & """(?:(?!</tr>).)*type=""checkbox"" checked=""checked""", rows)

        Dim printed As String = Flat(PressOk(client, url, list, 0, 1))
        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        ' AddPatient always stores the title Mr., whatever the sex.
        Assert.Contains("<b>Mr. Uma Devi</b>", printed)
        Assert.Contains("Cataract Surgery", printed)
        Assert.Contains("Lens Implant", printed)
        Assert.Contains("Elective", printed)
        Assert.Contains("Emergency", printed)
        Assert.Contains("Short Stay", printed)
        Assert.Contains("Ward", printed)

        ' A post with no box ticked brings back a warning and prints no request.
        Dim none As String = PressOk(client, url, GetText(client, url))
        Assert.Contains("ShowError('Warning','Please select atleast one ');", none)
        Assert.DoesNotContain("Cataract Surgery", Flat(none))

        ' The list is fetched before the first request is deleted, with its surgery rows removed
        ' before the request itself. The post then ticks a row whose request no longer exists.
        Dim listed As String = GetText(client, url)
        Execute("delete from surgreqsurgery where sr_slno = @p0", first)
        Execute("delete from surgreq where sr_slno = @p0", first)
        ' The page must drop the missing request and still print the remaining one with no
        ' placeholders left.
        Dim withdrawn As String = Flat(PressOk(client, url, listed, 0, 1))
        Assert.DoesNotMatch("\[[A-Za-z]+\]", withdrawn)
        Assert.DoesNotContain("Cataract Surgery", withdrawn)
        Assert.Contains("Lens Implant", withdrawn)
    End Sub

    Private Shared Function Report(ByVal patient As String, ByVal doctor As String, ByVal request As String) As String
        ' srCode is always sent empty, and DoCode may be empty too, which leaves out the doctor
        ' and signature.
        Return Flat(GetText(SignIn(), Page & "Page=SURGERYREQUESTDETAILS&PT_NO=" & patient & "&DoCode=" & doctor & "&SrSlno=" & request & "&srCode="))
    End Function

    <Fact>
    Public Sub ReportPrintsPatientDoctorAllergiesPrimarySurgeryAndSignature()
        ' The title is stored as Ms with no dot and prints as Ms. in the heading.
        Dim patient As String = Add("patient", "pt_no, ptc_title, ptc_ptname, ptc_sex, ptd_dob, ptd_date, ptc_loadd1, ptc_loadd2, ptc_mobile, ptc_nationality, ptc_nextofkin, ptc_kinrelation",
                                    "Ms", "nina paul", "F", New Date(1990, 7, 2), New Date(2020, 1, 15), "7 hill road", "pune", "90000 1", "Indian", "raj paul", "husband")
        ' Allergy kind D prints as a numbered generic name with the medicine in brackets; kind X
        ' prints the type with the other text in brackets.
        Insert("allergy", "pt_no, al_kind, al_generic, al_medicine", patient, "D", "penicillin", "amoxil")
        Insert("allergy", "pt_no, al_kind, al_type, al_other", patient, "X", "food", "peanuts")
        Dim request As String = AddRequest(patient, NewKey("U"), "mastectomy", ", an_code, sp_ptcode, ss_code, src_priority, src_accomodationtype, src_medical, src_site, src_remarks, " &
                                           "src_bloodrequired, srn_bloodrequnits, src_bloodreqtype",
                                           Add("anaesthesia", "an_code, anc_desc", "general"), Add("paymenttype", "sp_ptcode, spc_desc", "self pay"), Add("surgeryposition", "ss_code, ssc_desc", "supine"),
                                           "E", "SS", "Y", "right breast", "two units ready", "Y", 2, "O+")
        ' A second, non-primary surgery with its own hours shows that the report prints only the
        ' primary surgery and its 1.5 hours.
        Insert("surgreqsurgery", "sr_slno, sr_code, srn_hours", request, Add("surgery", "sr_code, src_desc", "lymph node biopsy"), 0.5D)
        Insert("surgreqequipment", "sr_slno, eq_code", request, Add("equipment", "eq_code, eq_name", "Cautery"))
        ' Both diagnoses print in insertion order, title-cased and joined with a comma.
        Insert("surgreqdiagnosis", "sr_slno, ic_code", request, Add("icd", "ic_code, icc_desc", "breast carcinoma"))
        Insert("surgreqdiagnosis", "sr_slno, ic_code", request, Add("icd", "ic_code, icc_desc", "anaemia"))
        Dim signature As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAAAAAA6fptVAAAACklEQVR4nGNgAAAAAgABSK+kcQAAAABJRU5ErkJggg==")
        ' The signature row is keyed by kind D and the surgeon's code. The report embeds its bytes
        ' as base64, which the assertion below compares.
        Insert("signature", "sg_kind, sg_code, sg_image", "D", Surgeon, signature)

        Dim printed As String = Report(patient, Surgeon, request)

        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        Assert.Contains("SURGERY REQUEST REPORT", printed)
        Assert.Contains("<b>Ms. Nina Paul</b>", printed)
        Assert.Contains("7 hill road,pune", printed)
        Assert.Contains("Female", printed)
        Assert.Contains("02/07/1990", printed)
        Assert.Contains("15/01/2020", printed)
        Assert.Contains("raj paul", printed)
        Assert.Contains("<td>dr asha</td><td>Qualification</td><td>MS Ortho</td><td>Speciality</td><td>orthopaedics</td>", printed)
        Assert.Contains("1. Penicillin (Amoxil)", printed)
        Assert.Contains("Food (Peanuts)", printed)
        Assert.Contains("<td>Diagnosis</td><td colspan=""3"">Breast Carcinoma, Anaemia</td>", printed)
        Assert.Contains("<b>mastectomy</b>", printed)
        Assert.DoesNotContain("lymph node biopsy", printed)
        ' Nothing here confirms the request, and the report shows it as Non-Confirmed.
        Assert.Contains("Non-Confirmed", printed)
        Assert.Contains("1.5Hrs", printed)
        Assert.Contains("<td>Medical</td><td><img src='../img/checkmark.png' /></td>", printed)
        Assert.Contains("right breast", printed)
        Assert.Contains("supine", printed)
        Assert.Contains("Cautery", printed)
        Assert.Contains("<td>Priority</td><td>Elective</td><td>Accommodation</td><td>Short Stay</td><td>Anaesthesia</td><td>general</td>", printed)
        Assert.Contains("self pay", printed)
        ' With blood required, the units and type span is visible; otherwise it is hidden but
        ' still present, as the last test shows.
        Assert.Contains("<span style='display:inline-grid;'>Units: 2 Type: O+</span>", printed)
        Assert.Contains("<td>Anticoagulant</td><td>No</td><td colspan=""4""><span style='display:none;'>", printed)
        Assert.Contains("Special Requests", printed)
        Assert.Contains("two units ready", printed)
        Assert.Contains(Convert.ToBase64String(signature), printed)
        ' The printed user is the UserName from SignIn, title-cased.
        Assert.Contains("Theatre Clerk", printed)
    End Sub

    <Fact>
    Public Sub ReportWithoutDoctorLeavesDoctorAndSignatureOut()
        Dim patient As String = AddPatient("omar ali")
        Dim request As String = AddRequest(patient, NewKey("U"), "hip replacement", ", src_priority, src_accomodationtype, prc_anticoagmedication, prc_medicines, prn_stopmedicinedays",
                                           "R", "WD", "Y", "aspirin", 7)

        ' An empty DoCode gives an empty doctor cell and no base64 image anywhere.
        Dim printed As String = Report(patient, "", request)

        Assert.DoesNotMatch("\[[A-Za-z]+\]", printed)
        Assert.Contains("<td>Doctor</td><td></td>", printed)
        Assert.DoesNotContain("base64", printed)
        ' On this page R prints as Emergency, while the details page printed it as Normal.
        Assert.Contains("<td>Priority</td><td>Emergency</td><td>Accommodation</td><td>Ward</td>", printed)
        Assert.Contains("<td>Site</td><td></td><td>Side</td><td></td>", printed)
        Assert.Contains("<span style='display:none;'>Units:", printed)
        ' The anticoagulant span becomes visible and shows the medicine and the days.
        Assert.Contains("<td>Anticoagulant</td><td>Yes</td><td colspan=""4""><span style='display:inline-grid;'>Medicine: aspirin Stop before surgery (days): 7</span>", printed)
        ' With no remarks, the special requests heading is left out.
        Assert.DoesNotContain("Special Requests", printed)
    End Sub

End Class
