Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Script
Imports System.Web.Script.Services
Imports System.IO
Imports System.Text
Imports System.Globalization

Partial Class Theatre_THprint

    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Builds the surgery request sheet from the request values PT_NO, DoCode, SrSlno and srCode.
    ''' It reads an HTML template, replaces its bracketed placeholders with patient, doctor,
    ''' diagnosis, allergy, surgery, equipment and signature data, and puts the result into
    ''' PrintAreaDiv. Any exception is logged and a client-side error message is shown instead.
    ''' </summary>
    Private Sub SurgeryRequestPrint()
        Dim ptBLL As Cylaza.Sysatro.CAS.Domain.PatientBLL = New Cylaza.Sysatro.CAS.Domain.PatientBLL()
        Dim ptNoData As System.Data.DataTable = New System.Data.DataTable()
        Dim allText As String = ""
        Dim admDateString As String
        Dim doData As System.Data.DataTable = New System.Data.DataTable()
        Dim doBll As DoctorBLL = New DoctorBLL()
        Dim gen As GenFunction = New GenFunction()
        Dim srBLL As SurgeryRequestBLL = New SurgeryRequestBLL()
        Try
            spTitle.InnerText = "SURGERY REQUEST REPORT"
            ' The template comes from the html folder under the application root and is decoded
            ' once, before any values go in. Later text values pass through HtmlText, while
            ' tables, checkmark images and the signature are added as raw markup so they render.
            Dim path = String.Concat(Server.MapPath("~"), "/html/")
            Dim file As System.IO.FileInfo = New System.IO.FileInfo(path & "SurgeryRequestReport.html")
            Dim sr As StreamReader = file.OpenText()
            allText = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            ptNoData = ptBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            ' The doctor lookup runs only for a non-empty DoCode. Single quotes are doubled before
            ' the code goes into the filter text, so O'Neil becomes O''Neil. With no code, doData
            ' stays an empty table and the doctor placeholders are blanked below.
            If (Request("DoCode").Length > 0) Then doData = doBll.GetDatatable("A.DO_CODE = '" + Request("DoCode").Replace("'", "''") + "'", "", "", "")
            ' The hospital header and every patient placeholder are filled only when a patient row
            ' exists. Nothing later in this method replaces them, so with no row they stay in the
            ' output as bracketed text.
            If (ptNoData.Rows.Count > 0) Then
                HospitalInformationIncReport(allText, "")
                allText = allText.Replace("[PatientID]", HtmlText(ptNoData.Rows(0).Item("PT_NO")))
                allText = allText.Replace("[PatientName]", HtmlText(StrConv(ptNoData.Rows(0).Item("PTC_TITLE").ToString().Replace(".", "") + ". " & ptNoData.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase, 0)))
                ' The comma between the two address lines is added only when both are non-null. If
                ' either is null, its ToString is an empty string and the parts are joined with no
                ' separator, so "12 Main St" and a null give "12 Main St".
                If Not IsDBNull(ptNoData.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(ptNoData.Rows(0).Item("PTC_LOADD2")) Then
                    allText = allText.Replace("[Address1]", HtmlText(ptNoData.Rows(0).Item("PTC_LOADD1").ToString() + "," + ptNoData.Rows(0).Item("PTC_LOADD2").ToString()))
                Else
                    allText = allText.Replace("[Address1]", HtmlText(ptNoData.Rows(0).Item("PTC_LOADD1").ToString() + ptNoData.Rows(0).Item("PTC_LOADD2").ToString()))
                End If
                If Not IsDBNull(ptNoData.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(ptNoData.Rows(0).Item("PTC_LOADD4")) Then
                    allText = allText.Replace("[Address2]", HtmlText(ptNoData.Rows(0).Item("PTC_LOADD3").ToString() + "," + ptNoData.Rows(0).Item("PTC_LOADD4").ToString()))
                Else
                    allText = allText.Replace("[Address2]", HtmlText(ptNoData.Rows(0).Item("PTC_LOADD3").ToString() + ptNoData.Rows(0).Item("PTC_LOADD4").ToString()))
                End If
                allText = allText.Replace("[Sex]", GetGender(ptNoData.Rows(0).Item("PTC_SEX")))
                ' A null age blanks [Age] rather than passing a DBNull to HtmlText.
                If Not IsDBNull(ptNoData.Rows(0).Item("PtAge")) Then
                    allText = allText.Replace("[Age]", HtmlText(ptNoData.Rows(0).Item("PtAge")))
                Else
                    allText = allText.Replace("[Age]", "")
                End If
                If (IsDBNull(ptNoData.Rows(0).Item("PTD_DOB"))) Then
                    allText = allText.Replace("[DOB]", "")
                Else
                    ' Formatting with the invariant culture keeps the day/month/year order fixed
                    ' whatever the server culture is.
                    allText = allText.Replace("[DOB]", CDate(ptNoData.Rows(0).Item("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                End If
                allText = allText.Replace("[Home]", HtmlText(ptNoData.Rows(0).Item("PTC_LOPHONE").ToString()))
                allText = allText.Replace("[Work]", HtmlText(ptNoData.Rows(0).Item("PT_NO")))
                allText = allText.Replace("[Email]", HtmlText(ptNoData.Rows(0).Item("PTC_EMAIL").ToString()))
                allText = allText.Replace("[Mobile]", HtmlText(ptNoData.Rows(0).Item("PTC_MOBILE").ToString()))

                If (doData.Rows.Count > 0) Then
                    ' [AdmitingPhysician] and [DoctorName] both come from DocName, but only the
                    ' first has a null guard.
                    allText = allText.Replace("[AdmitingPhysician]", If(Not IsDBNull(doData.Rows(0).Item("DocName")), HtmlText(doData.Rows(0).Item("DocName").ToString()), ""))
                    allText = allText.Replace("[DoctorName]", HtmlText(doData.Rows(0).Item("DocName")))
                    allText = allText.Replace("[DocQualification]", HtmlText(doData.Rows(0).Item("DocQualification").ToString()))
                    allText = allText.Replace("[Speciality]", HtmlText(doData.Rows(0).Item("DocSpeciality").ToString()))
                Else
                    allText = allText.Replace("[AdmitingPhysician]", "")
                    allText = allText.Replace("[DoctorName]", "")
                    allText = allText.Replace("[DocQualification]", "")
                    allText = allText.Replace("[Speciality]", "")
                End If
                allText = allText.Replace("[SourceOfInromation]", HtmlText(ptNoData.Rows(0).Item("SOURCEOFINFORMATION").ToString()))
                allText = allText.Replace("[Nationality]", HtmlText(ptNoData.Rows(0).Item("PTC_NATIONALITY").ToString()))
                allText = allText.Replace("[Religion]", HtmlText(ptNoData.Rows(0).Item("RELIGION").ToString()))
                allText = allText.Replace("[Occupation]", HtmlText(ptNoData.Rows(0).Item("OCCUPATION").ToString()))
                allText = allText.Replace("[MStatus]", HtmlText(ptNoData.Rows(0).Item("MARRITALSTATUS").ToString()))
                allText = allText.Replace("[NextKin]", HtmlText(ptNoData.Rows(0).Item("NEXTOFKIN").ToString()))
                allText = allText.Replace("[Relation]", HtmlText(ptNoData.Rows(0).Item("KINRELATION").ToString()))
                ' [PrintDate] is the server's local time on a 12-hour clock, so 14:05:09 prints as
                ' 02:05:09 PM.
                allText = allText.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                ' A null admission date gives an empty [RegDate] instead of a formatting error.
                If IsDBNull(ptNoData.Rows(0).Item("PTD_DATE")) Then
                    admDateString = ""
                Else
                    admDateString = CDate(ptNoData.Rows(0).Item("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If
                allText = allText.Replace("[RegDate]", admDateString)
                allText = allText.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), VbStrConv.ProperCase, 0)))

            End If
            Dim sbDiagText As String = ""
            ' [InsuranceProvider] is blanked whether or not a patient row was found.
            allText = allText.Replace("[InsuranceProvider]", "")

            Dim DiagSb As New System.Text.StringBuilder



            ' Diagnoses are listed only when SrSlno is present and non-empty. Each ICC_DESC is
            ' proper-cased, encoded and joined with ", ", so rows "acute appendicitis" and "fever"
            ' give "Acute Appendicitis, Fever". From here on, ptNoData no longer holds the patient
            ' row.
            If (Not (IsNothing(Request("SrSlno")))) Then
                If Request("SrSlno").Length > 0 Then
                    ptNoData = srBLL.GetSurgeryDiagnosis(Request("SrSlno"), Request("srCode"))
                    For Each dr1 As DataRow In ptNoData.Rows
                        If DiagSb.Length > 0 Then DiagSb.Append(", ")
                        DiagSb.Append(HtmlText(StrConv(dr1("ICC_DESC"), VbStrConv.ProperCase, 0)))
                    Next
                End If
            End If
            allText = allText.Replace("[AdmitingDiagnosis]", DiagSb.ToString())
            Dim allergData As AllergiesBLL = New AllergiesBLL()
            Dim otherAllergyData As System.Data.DataTable
            ' The builder is cleared only after the diagnosis text has been written into the
            ' template, so the allergy markup starts empty.
            DiagSb.Clear()
            ' Two allergy lists are fetched for the same patient with the same count argument and
            ' the type letters "D" and "X". Each non-empty list gets its own table.
            ptNoData = allergData.RetrieveAsDt(Request("PT_NO"), 50, "D")
            otherAllergyData = allergData.RetrieveAsDt(Request("PT_NO"), 50, "X")
            If (ptNoData.Rows.Count > 0) Then
                DiagSb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            ' l2 numbers the rows from 1. Each row shows GenericName with MedicineItem in
            ' parentheses when it is not null, and the whole string is proper-cased, so the first
            ' row reads like "1. Amoxicillin (Amoxil) ".
            Dim l2 As Integer = 1
            For Each dr1 As DataRow In ptNoData.Rows
                DiagSb.AppendLine("    <tr>")
                DiagSb.AppendLine("   <td>" + CStr(l2) + ". " + HtmlText(StrConv((dr1("GenericName") & (If(IsDBNull(dr1("MedicineItem")), "", " (" & dr1("MedicineItem") & ") "))), VbStrConv.ProperCase, 0)) & "</td>")
                DiagSb.AppendLine("   </tr>")
                l2 = l2 + 1
            Next
            If (ptNoData.Rows.Count > 0) Then
                DiagSb.AppendLine(" </table>")
            End If

            If (otherAllergyData.Rows.Count > 0) Then
                DiagSb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            For Each dr1 As DataRow In otherAllergyData.Rows
                DiagSb.AppendLine(" <tr>")
                ' A cell is written only when both ALGYTYPE and OtherAllergy are non-blank.
                ' Otherwise the row is still opened and closed, but with no cell. The text is
                ' wrapped in single quotes.
                If ((dr1("ALGYTYPE").ToString().Trim().Length > 0) And (dr1("OtherAllergy").ToString().Trim().Length > 0)) Then
                    DiagSb.AppendLine(" <td>" + "'" + HtmlText(StrConv((dr1("ALGYTYPE") & " (" & dr1("OtherAllergy") & ") "), VbStrConv.ProperCase, 0)) & "'" + "</td>")
                End If
                DiagSb.AppendLine(" </tr>")
            Next
            If (otherAllergyData.Rows.Count > 0) Then
                DiagSb.AppendLine(" </table>")
            End If

            ' When both lists are empty the builder is empty too, so either branch leaves
            ' [Allergies] blank.
            If ((otherAllergyData.Rows.Count > 0) Or (ptNoData.Rows.Count > 0)) Then
                allText = allText.Replace("[Allergies]", DiagSb.ToString())
            Else
                allText = allText.Replace("[Allergies]", "")
            End If
            Dim areq As System.Data.DataTable
            Dim Accomodation As String = ""

            ' When any detail row has PrimarySurgery 'Y', the table is narrowed to those rows so
            ' row 0 is a primary surgery. The Length check comes first because CopyToDataTable
            ' throws on an empty row set. With no primary row, the first unfiltered row is used.
            areq = srBLL.GetSurgeryRequestDetails(Request("SrSlno"))
            If (areq.Select("PrimarySurgery='Y'", "").Length > 0) Then
                areq = areq.Select("PrimarySurgery='Y'", "").CopyToDataTable
            End If
            ' Every field read below comes from row 0 only. Any further surgeries in the request
            ' do not appear on this sheet.
            If areq.Rows.Count > 0 Then

                ' A checkbox gets the checkmark image only when its column equals "Y". Any other
                ' value gives a single space.
                allText = allText.Replace("[imgMedical]", If(areq.Rows(0).Item("SRC_MEDICAL") = "Y", "<img src='../img/checkmark.png' />", " "))
                allText = allText.Replace("[imgSurg]", If(areq.Rows(0).Item("SRC_SURGICAL") = "Y", "<img src='../img/checkmark.png' />", " "))
                allText = allText.Replace("[imgOBS]", If(areq.Rows(0).Item("SRC_OBS") = "Y", "<img src='../img/checkmark.png' />", " "))
                allText = allText.Replace("[imgOthers]", If(areq.Rows(0).Item("SRC_OTHER") = "Y", "<img src='../img/checkmark.png' />", " "))
                allText = allText.Replace("[OthersRson]", HtmlText(areq.Rows(0).Item("SRC_OTHERDETAILS")))
                sbDiagText = ""
                allText = allText.Replace("[PrimProcSite]", HtmlText(areq.Rows(0).Item("SRC_SITE")))
                allText = allText.Replace("[PrimProcSide]", HtmlText(areq.Rows(0).Item("SRC_SIDE")))
                allText = allText.Replace("[SigMEdProb]", HtmlText(areq.Rows(0).Item("SRC_SIGMEDICALPROB")))
                allText = allText.Replace("[PatientPossition]", HtmlText(If(Not IsDBNull(areq.Rows(0).Item("SSC_DESC")), areq.Rows(0).Item("SSC_DESC"), "")))
                ' Line breaks are converted after encoding. CRLF is replaced first so that each
                ' Windows line break becomes one <br /> and not two.
                allText = allText.Replace("[PreOperativeInstruct]", HtmlText(areq.Rows(0).Item("PreOperativeInstruct").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                ' Equipment is looked up by the session's HoCode and SrSlno. Names are encoded and
                ' joined with a comma and no space, so two rows give "Drill,Monitor".
                Dim drEquipment As System.Data.DataTable = New TheaterBLL().GetEquipmentAssignmentsBySrNo(Session("HoCode"), Request("SrSlno"))
                If drEquipment.Rows.Count > 0 Then
                    Dim equipments = ""
                    For Each dr1 As DataRow In drEquipment.Rows

                        If equipments <> "" Then equipments = equipments + ","
                        equipments = equipments & HtmlText(dr1("EQ_NAME"))
                    Next
                    allText = allText.Replace("[Equipments]", equipments)
                Else
                    allText = allText.Replace("[Equipments]", "")
                End If

                allText = allText.Replace("[SpecialRequirement]", HtmlText(areq.Rows(0).Item("SRC_REMARKS")))
                allText = allText.Replace("[OtherDiagnosis]", HtmlText(areq.Rows(0).Item("OtherDiagnosis") & ""))

                Dim AdmittingCateory As String = ""
                ' Each priority code maps to one label. Any other code leaves [AdmittingCateory]
                ' empty.
                Select Case areq.Rows(0).Item("SRC_PRIORITY")
                    Case "L"
                        AdmittingCateory = "Normal"

                    Case "E"
                        AdmittingCateory = "Elective"

                    Case "H"
                        AdmittingCateory = "Urgent"

                    Case "R"
                        AdmittingCateory = "Emergency"
                End Select
                allText = allText.Replace("[AdmittingCateory]", AdmittingCateory)
                ' An unmatched accommodation code leaves Accomodation empty. It is written outside
                ' this block, so [Accomodation] is also cleared when there is no request row.
                Select Case areq.Rows(0).Item("SRC_ACCOMODATIONTYPE")

                    Case "WD"
                        Accomodation = "Ward"
                    Case "VI"
                        Accomodation = "VIP"
                    Case "IN"
                        Accomodation = "ICU/NICU"
                    Case "SS"
                        Accomodation = "Short Stay"
                End Select

            End If
            allText = allText.Replace("[Accomodation]", Accomodation)
            If areq.Rows.Count > 0 Then
                ' sbDiagText was emptied earlier, so [SurgInfo] holds only the request date and
                ' time, or nothing when there is no row.
                sbDiagText = sbDiagText + gen.GetDateString(areq.Rows(0).Item("ReqDate"), "dd/MM/yyyy hh:mm:ss tt")
            End If
            allText = allText.Replace("[SurgInfo]", sbDiagText)
            sbDiagText = ""
            If areq.Rows.Count > 0 Then
                sbDiagText = sbDiagText & HtmlText(areq.Rows(0).Item("SurgDesc"))
            End If
            allText = allText.Replace("[PrimaryProc]", sbDiagText)
            sbDiagText = ""
            If areq.Rows.Count > 0 Then
                ' A null SchDate prints "Non-Confirmed" in both [ProDate] and [ProTime]. Otherwise
                ' one value is split into dd/MM/yyyy and hh:mm:ss tt.
                sbDiagText = sbDiagText + If(IsDBNull(areq.Rows(0).Item("SchDate")), "Non-Confirmed", gen.GetDateString(areq.Rows(0).Item("SchDate"), "dd/MM/yyyy"))
            End If
            allText = allText.Replace("[ProDate]", sbDiagText)
            sbDiagText = ""
            If areq.Rows.Count > 0 Then sbDiagText = sbDiagText + If(IsDBNull(areq.Rows(0).Item("SchDate")), "Non-Confirmed", gen.GetDateString(areq.Rows(0).Item("SchDate"), "hh:mm:ss tt"))
            allText = allText.Replace("[ProTime]", sbDiagText)
            sbDiagText = ""
            If areq.Rows.Count > 0 Then
                ' "Hrs" is appended with no space, so a duration of 2 prints "2Hrs".
                sbDiagText = sbDiagText & HtmlText(areq.Rows(0).Item("SurgDuration")) & "Hrs"
            End If
            allText = allText.Replace("[Duration]", sbDiagText)
            sbDiagText = ""
            ' When there is no request row, none of the placeholders in this block, including both
            ' [display] markers, are replaced.
            If areq.Rows.Count > 0 Then
                ' These flags print NO only for exactly "N". Any other value prints YES.
                allText = allText.Replace("[SurgAsistantYESNO]", If(areq.Rows(0).Item("SRC_ASSTREQUIRED") = "N", "NO", "YES"))
                allText = allText.Replace("[IsolationRoomYESNO]", If(areq.Rows(0).Item("SRC_ISOLATIONROOM") = "N", "NO", "YES"))
                ' Blood and anticoagulant each show or hide their own part: the first [display] is blood's.
                Dim display As New RegularExpressions.Regex("\[display\]")
                allText = allText.Replace("[BloodRequiredYESNO]", If(areq.Rows(0).Item("SRC_BLOODREQUIRED") = "N", "NO", "YES"))
                If (areq.Rows(0).Item("SRC_BLOODREQUIRED") = "Y") Then
                    ' The count argument of 1 makes the replacement act only on the earliest
                    ' [display] still in the text.
                    allText = display.Replace(allText, "style='display:inline-grid;'", 1)
                    allText = allText.Replace("[NoofUnits]", If(IsDBNull(areq.Rows(0).Item("SRN_BLOODREQUNITS")), "", HtmlText(areq.Rows(0).Item("SRN_BLOODREQUNITS"))))
                    allText = allText.Replace("[Type]", If(IsDBNull(areq.Rows(0).Item("SRC_BLOODREQTYPE")), " ", HtmlText(areq.Rows(0).Item("SRC_BLOODREQTYPE"))))
                Else
                    allText = display.Replace(allText, "style='display:none;'", 1)
                    allText = allText.Replace("[NoofUnits]", "")
                    allText = allText.Replace("[Type]", "")
                End If
                ' By now the blood step has already used up one [display], so this count-1
                ' replacement lands on the next one. Swapping the two steps would swap which part
                ' each flag shows or hides.
                If (areq.Rows(0).Item("Prc_Anticoagmedication") = "Y") Then
                    allText = display.Replace(allText, "style='display:inline-grid;'", 1)
                    allText = allText.Replace("[Anticoagulant]", "Yes")
                    allText = allText.Replace("[MedicineName]", If(IsDBNull(areq.Rows(0).Item("Prc_Medicines")), "", HtmlText(areq.Rows(0).Item("Prc_Medicines"))))
                    allText = allText.Replace("[NoofDays]", If(IsDBNull(areq.Rows(0).Item("Prn_Stopmedicinedays")), " ", HtmlText(areq.Rows(0).Item("Prn_Stopmedicinedays"))))
                Else
                    allText = display.Replace(allText, "style='display:none;'", 1)
                    allText = allText.Replace("[Anticoagulant]", "No")
                    allText = allText.Replace("[MedicineName]", "")
                    allText = allText.Replace("[NoofDays]", "")
                End If
                allText = allText.Replace("[BloodInvestigationYESNO]", If(areq.Rows(0).Item("SRC_BLOODINVESTIGATION") = "N", "NO", "YES"))
                ' [DateOfSig] is the print time, to the minute, not a stored date.
                allText = allText.Replace("[DateOfSig]", gen.GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm tt"))
            End If
            sbDiagText = ""
            If areq.Rows.Count > 0 Then
                ' The Special Requests table is built only when SRC_REMARKS is not null. The same
                ' remarks text also fills [SpecialRequirement] above.
                If (Not IsDBNull(areq.Rows(0).Item("SRC_REMARKS"))) Then
                    sbDiagText = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;margin-left: -3px;    border-top: 1px solid black;'> "
                    sbDiagText += "<tr>"
                    sbDiagText += "<td style='text-align:left;height: 70px;vertical-align: top;    padding-top: 5px;'><b>Special Requests: (Instruments,implants,blood,etc.)</b>"
                    sbDiagText += "</td>"
                    sbDiagText += "</tr>"
                    sbDiagText += "<tr>"
                    sbDiagText += "<td>"
                    sbDiagText = sbDiagText & HtmlText(areq.Rows(0).Item("SRC_REMARKS"))
                    sbDiagText += "</td>"
                    sbDiagText += "</tr>"
                    sbDiagText += "</table>"
                End If
            End If
            allText = allText.Replace("[Special]", sbDiagText)
            sbDiagText = ""
            If areq.Rows.Count > 0 Then
                ' [Payment] takes SPC_DESC and is cleared even without a request row. [Anesthesia]
                ' is replaced only when a row exists.
                If Not IsDBNull(areq.Rows(0).Item("SPC_DESC")) Then
                    sbDiagText = sbDiagText & HtmlText(areq.Rows(0).Item("SPC_DESC"))
                End If
                allText = allText.Replace("[Anesthesia]", If(IsDBNull(areq.Rows(0).Item("AncDesc")), "", HtmlText(areq.Rows(0).Item("AncDesc"))))
            End If
            allText = allText.Replace("[Payment]", sbDiagText)

            ' Signatures are fetched with type 'D' and filtered by the request's DoCode, with
            ' quotes doubled as for the doctor lookup. The first match's SIG bytes are embedded as
            ' a base64 PNG data URI 100 pixels wide. With no match, [Signature] is blanked.
            Dim dt As System.Data.DataTable = New Cylaza.Sysatro.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("D"c)
            Dim sdr As DataRow() = dt.Select("[DO_CODE]='" & Request("DoCode").ToString().Replace("'", "''") & "'")
            Dim img As String = ""
            If Not IsNothing(sdr) AndAlso sdr.Count > 0 Then
                Dim img64() As Byte = CType(sdr(0)("SIG"), Byte())
                Dim bString As String = "data:image/png;base64," + Convert.ToBase64String(img64)
                img = img + "<img src='" & bString & "' width='100' /> <br/>"
            End If
            allText = allText.Replace("[Signature]", img)
            ' The filled markup is assigned only at the end, so a failure at any earlier step
            ' leaves the div untouched by this method.
            PrintAreaDiv.InnerHtml = allText
        Catch ex As Exception
            Dim gencatch As GenFunction = New GenFunction()
            ' The log entry records this method's name, the exception message and the raw URL. The
            ' user sees only the generic "Print Failed" message.
            gencatch.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            gencatch.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#Region " Designer Generated Variable Declarations "
#End Region


End Class
