' Builds the printable surgery-request sheet. It reads an HTML template from the site's html
' folder and fills its header placeholders with the print time, the patient's name and age, and
' the admission and bed data. It then builds HTML tables for the request details and for the
' surgeon and anaesthesiologist lists, and swaps them into their placeholders. All output collects
' in one string, content, which ends up in PrintAreaDiv. HtmlText encodes database text before it
' enters the markup. Any exception is logged and an error script is registered, so a failed print
' leaves the div untouched.
#Region " Imports "

Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core.CommonDTO

#End Region

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page

#Region " Printer Format "

    ''' <summary>
    ''' Fills PrintAreaDiv instead of returning anything. slnos selects the request rows through
    ''' GetSurgerRequestDetails, and PT_NO and IPNO drive the two header lookups. When either
    ''' optional id is blank, the header fields it feeds are printed empty and no lookup is made for
    ''' it.
    ''' </summary>
    Sub SurgeryReqDetails(ByVal slnos As String, ByVal Unirslno As String, Optional ByVal PT_NO As String = "", Optional ByVal IPNO As String = "")
        Try
            ' Reused for each staff group in turn: every CopyToDataTable below replaces it with
            ' that group's filtered rows.
            Dim dtSurgenSrno As New DataTable
            ' Running serial number shared by all four surgeon groups, so numbering carries on
            ' from chiefs to assistants, guests and the rest. For example, one chief and two
            ' assistants print as 1., 2. and 3. It is reset to zero before the anaesthesiologist
            ' list, and its final value decides whether each list is printed at all.
            Dim intSurgMainCHieftotal As Integer = 0
            ' Collects the gender text followed by the age parts. For example, gender text G with
            ' ages 34, 2 and 0 becomes "G / 34Y 2M".
            Dim Gender As String = ""
            Dim dtPatient As New DataTable

            Dim strBuilder As New Text.StringBuilder
            Dim objGenFunction As New GenFunction
            Dim objPatBLL As New PatientBLL
            Dim objInPatientBLL As New InPatientBLL
            Dim dtIP As DataTable
            Dim dtPatSgrReqInfo As DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim content As String = ""
            ' Server.MapPath("~") gives the physical path of the application root, so the template
            ' must sit in its html subfolder.
            Dim spath As String = Server.MapPath("~") + "/html/"
            Dim reader As StreamReader

            Dim fs As FileInfo = New FileInfo(spath + "THSurgeryReqDetails.htm")
            reader = fs.OpenText()
            ' The template is HTML-decoded as it is read, so entities in the file become plain
            ' characters before any placeholder is replaced.
            content = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()
            HospitalInformationIncReport(content, "")

            ' Uses the server clock in a 12-hour format with an AM/PM marker.
            content = content.Replace("[PrintDate]", objGenFunction.GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm tt"))
            ' Both ids are written as given, HTML-encoded. A blank optional argument leaves the
            ' field empty.
            content = content.Replace("[PatientID]", If(IsDBNull(PT_NO), "", HtmlText(PT_NO)))
            content = content.Replace("[IPNO]", If(IsDBNull(IPNO), "", HtmlText(IPNO)))

            ' The patient is looked up only for a non-blank id. Otherwise dtPatient stays an empty
            ' table and the name and age placeholders are blanked.
            If PT_NO.Trim.Length > 0 Then
                dtPatient = objPatBLL.GetPatientById(PT_NO, "", "", "", "")
            End If

            ' Only the first matching patient row is read.
            If dtPatient.Rows.Count > 0 Then
                content = content.Replace("[PatientName]", HtmlText(dtPatient.Rows(0)("PTC_PTNAME")))

                Gender = GetGender(dtPatient.Rows(0)("PTC_SEX"))
                ' Each age part is added only when it is above zero. " / " separates the gender
                ' from the first age part, and single spaces separate the later parts. For
                ' example, years 0, months 3 and days 12 with gender G give "G / 3M 12D". With no
                ' gender text, 5 years alone gives "5Y".
                If dtPatient.Rows(0)("PTN_YEARAGE") > 0 Then
                    If Gender <> "" Then
                        Gender = Gender & " / "
                    End If
                    Gender = Gender & dtPatient.Rows(0)("PTN_YEARAGE") & "Y"
                End If
                If dtPatient.Rows(0)("PTN_MONTHAGE") > 0 Then
                    If Gender <> "" Then
                        Gender = Gender & " "
                    End If
                    Gender = Gender & dtPatient.Rows(0)("PTN_MONTHAGE") & "M"
                End If
                If dtPatient.Rows(0)("PTN_DAYAGE") > 0 Then
                    If Gender <> "" Then
                        Gender = Gender & " "
                    End If
                    Gender = Gender & dtPatient.Rows(0)("PTN_DAYAGE") & "D"
                End If
                ' Encoded once, after the whole gender and age string is assembled.
                content = content.Replace("[AgeGender]", If(IsDBNull(Gender), "", HtmlText(Gender)))
            Else
                content = content.Replace("[PatientName]", "")
                content = content.Replace("[AgeGender]", "")
            End If

            ' Unlike the patient check above, this length test does not trim, so an IPNO made only
            ' of spaces still runs the bed lookup.
            If IPNO.Length > 0 Then
                ' Only row 0 of the bed information is used.
                dtIP = objInPatientBLL.GetPatientBedInfoById(IPNO, "")
                If dtIP.Rows.Count > 0 Then

                    ' Each bed column is null-checked on its own, so a missing room type blanks
                    ' only that field.
                    content = content.Replace("[NS]", If(IsDBNull(dtIP.Rows(0)("Nursing_Station")), "", HtmlText(dtIP.Rows(0)("Nursing_Station"))))
                    content = content.Replace("[Bed]", If(IsDBNull(dtIP.Rows(0)("Bed_Number")), "", HtmlText(dtIP.Rows(0)("Bed_Number"))))
                    content = content.Replace("[RMType]", If(IsDBNull(dtIP.Rows(0)("Room_Type")), "", HtmlText(dtIP.Rows(0)("Room_Type"))))
                    content = content.Replace("[ADMReason]", If(IsDBNull(dtIP.Rows(0)("AdmissionReason")), "", HtmlText(dtIP.Rows(0)("AdmissionReason"))))
                    ' The admission date includes seconds, unlike the print and schedule dates.
                    content = content.Replace("[AdmDate]", If(IsDBNull(dtIP.Rows(0)("Admission_Date")), "", objGenFunction.GetDateString(dtIP.Rows(0)("Admission_Date"), "dd/MM/yyyy hh:mm:ss tt")))
                Else
                    ' Whenever the bed lookup returns nothing, the same five placeholders are
                    ' cleared, so no bracketed token reaches the printout.
                    content = content.Replace("[NS]", "")
                    content = content.Replace("[Bed]", "")
                    content = content.Replace("[RMType]", "")
                    content = content.Replace("[ADMReason]", "")
                    content = content.Replace("[AdmDate]", "")
                End If
            Else
                ' No in-patient number, so the admission block is cleared the same way as when no
                ' bed row is found.
                content = content.Replace("[NS]", "")
                content = content.Replace("[Bed]", "")
                content = content.Replace("[RMType]", "")
                content = content.Replace("[ADMReason]", "")
                content = content.Replace("[AdmDate]", "")
            End If

            ' This one table feeds two parts of the page. The request fields are read from row 0,
            ' and the staff lists later come from filtering all of its rows by SRC_TYPE and
            ' SRC_RESOURCETYPE.
            dtPatSgrReqInfo = objTheaterBLL.GetSurgerRequestDetails(slnos)
            If dtPatSgrReqInfo.Rows.Count > 0 Then
                ' Each main row has six cells: label, value, spacer, label, value, spacer. Later
                ' full-width rows use one label plus a value cell with colspan 5 to cover the same
                ' width.
                strBuilder.AppendLine("<table style='width: 100%;margin-top: -14px;' cellspacing='0' class='CommonTable'>")

                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                strBuilder.AppendLine("Type</td>")
                strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;border-top: 0px solid #e5e5e5;font-weight: 600;'>")
                ' Encode after StrConv, not before. ProperCase would turn an entity such as &amp;
                ' into &Amp;, which is no longer a valid entity. Every value in this method
                ' follows that order.
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("STC_DESC")) Then strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("STC_DESC"), VbStrConv.ProperCase)))
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                strBuilder.AppendLine("Scheduled Time</td>")
                strBuilder.AppendLine("<td style='border-top: 0px solid #e5e5e5;font-weight: 600;'>")
                ' Dates go through GetDateString and are not passed through HtmlText, unlike the
                ' text fields.
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("RQ_SURDATE")) Then strBuilder.AppendLine(objGenFun.GetDateString(dtPatSgrReqInfo.Rows(0)("RQ_SURDATE"), "dd/MM/yyyy hh:mm tt"))
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")

                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Surgery</td>")
                strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_DESC")) Then strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRC_DESC"), VbStrConv.ProperCase)))
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Wound Level</td>")
                strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                ' A null value appends an empty line, which keeps the cell present but blank.
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("Wound_level")) Then
                    strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("Wound_level"), VbStrConv.ProperCase)))
                Else
                    strBuilder.AppendLine("")
                End If
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")

                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Requested on</td>")
                strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("RQ_DATE")) Then
                    strBuilder.AppendLine(objGenFun.GetDateString(dtPatSgrReqInfo.Rows(0)("RQ_DATE"), "dd/MM/yyyy hh:mm tt"))
                Else
                    strBuilder.AppendLine("")
                End If
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Requested by</td>")
                strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("Reqdoc_Name")) Then
                    strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("Reqdoc_Name"), VbStrConv.ProperCase)))
                Else
                    strBuilder.AppendLine("")
                End If
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")

                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Surgery Duration</td>")
                strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRN_HOURS")) Then
                    ' Hours are printed as stored with " hrs" appended. They are not passed
                    ' through ProperCase because the value is numeric.
                    strBuilder.AppendLine(HtmlText(dtPatSgrReqInfo.Rows(0)("SRN_HOURS")) & " hrs")
                Else
                    strBuilder.AppendLine("")
                End If
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Anaesthesia Type</td>")
                strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("Anaes_type")) Then
                    strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("Anaes_type"), VbStrConv.ProperCase)))
                Else
                    strBuilder.AppendLine("")
                End If

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")

                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Payment Type</td>")
                strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("Payment_type")) Then
                    strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("Payment_type"), VbStrConv.ProperCase)))
                Else
                    strBuilder.AppendLine("")
                End If
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")
                strBuilder.AppendLine("Priority </td>")
                strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                ' Only the exact code "H" prints Urgent. Every other value prints Normal.
                If dtPatSgrReqInfo.Rows(0)("SRC_PRIORITY") = "H" Then
                    strBuilder.AppendLine("Urgent")
                Else
                    strBuilder.AppendLine("Normal")
                End If

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("<td style=''>")

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")

                strBuilder.AppendLine("<tr>")

                strBuilder.AppendLine("</tr>")

                ' Remarks are read here but written after the optional equipment row. The sheet
                ' therefore shows accommodation, then equipments, then remarks.
                Dim strRemarks As String = ""
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_REMARKS")) Then
                    strRemarks = dtPatSgrReqInfo.Rows(0)("SRC_REMARKS")
                Else
                    strRemarks = ""
                End If

                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td>")
                strBuilder.AppendLine("Accommodation Type</td>")
                strBuilder.AppendLine("<td style='font-weight: 600;white-space:normal;' colspan='5'>")
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_ACCOMODATIONTYPE")) Then
                    ' Four accommodation codes map to labels. Any other code, or a null, leaves
                    ' the cell empty.
                    If dtPatSgrReqInfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "WD" Then
                        strBuilder.AppendLine("Ward")
                    ElseIf dtPatSgrReqInfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "VI" Then
                        strBuilder.AppendLine("VIP")
                    ElseIf dtPatSgrReqInfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "IN" Then
                        strBuilder.AppendLine("ICU/NICU")
                    ElseIf dtPatSgrReqInfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "SS" Then
                        strBuilder.AppendLine("Short Stay")
                    End If
                End If
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")


                Dim strEquipments As String = ""
                Dim dtEquipments As DataTable
                ' The equipment list is keyed by the session's HoCode and the request value
                ' SrSlno, not by the slnos argument. Request(...) searches the query string, form,
                ' cookies and server variables in turn.
                dtEquipments = New TheaterBLL().GetEquipmentAssignmentsBySrNo(Session("HoCode"), Request("SrSlno"))
                If dtEquipments.Rows.Count > 0 Then
                    For Each drEquipments As DataRow In dtEquipments.Rows
                        ' Names are joined with a bare comma, so A and B become "A,B". The joined
                        ' string is encoded once when it is written.
                        If strEquipments <> "" Then strEquipments = strEquipments + ","
                        strEquipments = strEquipments & drEquipments("EQ_NAME")
                    Next
                End If


                ' The equipment row is left out entirely when no equipment is assigned.
                If strEquipments <> "" Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>")
                    strBuilder.AppendLine("Surgery Equipments</td>")
                    strBuilder.AppendLine("<td style='font-weight: 600;white-space:normal;' colspan='5'>")
                    strBuilder.AppendLine(HtmlText(strEquipments))
                    strBuilder.AppendLine("</td>")
                    strBuilder.AppendLine("</tr>")
                End If


                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td>")
                strBuilder.AppendLine("Remarks</td>")
                strBuilder.AppendLine("<td style='font-weight: 600;white-space:normal;' colspan='5'>")
                strBuilder.AppendLine(HtmlText(strRemarks))
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")

                Dim dtPatParamInfo As DataTable
                ' Hospital-level settings for the trimmed session code. Two flags in the first row
                ' switch the admission-type block and the other-details block on independently, so
                ' either, both or neither may appear.
                dtPatParamInfo = objTheaterBLL.GetsurgreqparmList(Trim(Session("HoCode")))
                If Not IsNothing(dtPatParamInfo) And dtPatParamInfo.Rows.Count > 0 Then
                    ' The admission-type block is a nested table inside a single colspan 6 cell.
                    ' It holds four label and value pairs at 6% and 8% widths.
                    If dtPatParamInfo.Rows(0)("MHC_THSREQADMNTYPE") = "Y" Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td colspan='6' style='width:100%;font-weight: 800;'>")
                        strBuilder.AppendLine("Admission Type</td>")
                        strBuilder.AppendLine("</tr>")

                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td colspan='6' style='width:100%'>")

                        strBuilder.AppendLine("<table style='width: 100%;padding-bottom: 0px; margin-bottom: -3px;' cellspacing='0' class='CommonTable'>")
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Medical</td>")
                        strBuilder.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                        ' Prints Yes only when the column is non-null and its text equals "Y".
                        ' Null and any other value print No. The same rule applies to every Yes/No
                        ' flag below.
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_MEDICAL")) And dtPatSgrReqInfo.Rows(0)("SRC_MEDICAL").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Surgical</td>")
                        strBuilder.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_SURGICAL")) And dtPatSgrReqInfo.Rows(0)("SRC_SURGICAL").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("OBS/GYN </td>")
                        strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_OBS")) And dtPatSgrReqInfo.Rows(0)("SRC_OBS").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Other details</td>")
                        strBuilder.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_OTHERDETAILS")) Then
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRC_OTHERDETAILS"), VbStrConv.ProperCase)))

                        Else
                            ' Missing text in the optional blocks prints "--", whereas the main
                            ' table above leaves empty cells.
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")



                        strBuilder.AppendLine("</tr>")


                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("</table>")

                    End If

                    If dtPatParamInfo.Rows(0)("MHC_THSREQOTHERDETAILS") = "Y" Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td colspan='6' style='width:100%;font-weight: 800;'>")
                        strBuilder.AppendLine("Other Details</td>")
                        strBuilder.AppendLine("</tr>")

                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td colspan='6' style='width:100%'>")

                        ' Same nested layout as the admission block: four label and value pairs,
                        ' so eight cells per row, across several rows.
                        strBuilder.AppendLine("<table style='width: 100%;padding-bottom: 0px; margin-bottom: -3px;' cellspacing='0' class='CommonTable'>")
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Site</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_SITE")) Then
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRC_SITE"), VbStrConv.ProperCase)))
                        Else
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Side</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_SIDE")) Then
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRC_SIDE"), VbStrConv.ProperCase)))
                        Else
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")


                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Surgery Position</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SSC_DESC")) Then
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SSC_DESC"), VbStrConv.ProperCase)))
                        Else
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Surgical Assistant Required</td>")
                        strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_ASSTREQUIRED")) And dtPatSgrReqInfo.Rows(0)("SRC_ASSTREQUIRED").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Isolation Room</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;text-align:left;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_ISOLATIONROOM")) And dtPatSgrReqInfo.Rows(0)("SRC_ISOLATIONROOM").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Pre Anaesthesia Appointment</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;text-align:left;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_PREANAESTHAPP")) And dtPatSgrReqInfo.Rows(0)("SRC_PREANAESTHAPP").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Blood Investigation</td>")
                        strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_BLOODINVESTIGATION")) And dtPatSgrReqInfo.Rows(0)("SRC_BLOODINVESTIGATION").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")
                        ' An empty label and value pair pads this row to eight cells so the
                        ' columns stay aligned.
                        strBuilder.AppendLine("<td style='width:6%'>")

                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")

                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Blood Required</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;text-align:left;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_BLOODREQUIRED")) And dtPatSgrReqInfo.Rows(0)("SRC_BLOODREQUIRED").ToString() = "Y" Then
                            strBuilder.AppendLine("Yes")
                        Else
                            strBuilder.AppendLine("No")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("No of Units</td>")
                        strBuilder.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRN_BLOODREQUNITS")) Then
                            ' StrConv turns the unit count into text, and ProperCase leaves digits
                            ' unchanged.
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRN_BLOODREQUNITS"), VbStrConv.ProperCase)))
                        Else
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Type</td>")
                        strBuilder.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_BLOODREQTYPE")) Then
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRC_BLOODREQTYPE"), VbStrConv.ProperCase)))
                        Else
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")

                        strBuilder.AppendLine("<td style='width:6%'>")

                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")

                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr>")

                        strBuilder.AppendLine("<td style='width:6%'>")
                        strBuilder.AppendLine("Significant Medical Problems</td>")
                        ' Colspan 7 lets the problem text fill the rest of the eight-cell row.
                        strBuilder.AppendLine("<td colspan='7' style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                        If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SRC_SIGMEDICALPROB")) Then
                            strBuilder.AppendLine(HtmlText(StrConv(dtPatSgrReqInfo.Rows(0)("SRC_SIGMEDICALPROB"), VbStrConv.ProperCase)))
                        Else
                            strBuilder.AppendLine("--")
                        End If
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("</tr>")


                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("</table>")

                    End If
                End If
                ' Closes the outer detail table opened before the first row.
                strBuilder.AppendLine("</table>")

                ' The detail markup is placed now because strBuilder is cleared and reused for the
                ' staff lists that follow.
                content = content.Replace("[SurgeryDetails]", strBuilder.ToString)
                ' Both staff lists are written only when the first row has a surgeon name, that is
                ' when the request has a team; without one they print empty.
                If Not IsDBNull(dtPatSgrReqInfo.Rows(0)("SurgenName")) Then
                    ' [SurgeryHead] is filled only on this path.
                    content = content.Replace("[SurgeryHead]", "Surgery")

                    strBuilder.Clear()
                    strBuilder.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Surgeon(s)</h2>")
                    strBuilder.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                    ' Each filter runs twice, once to count and once to copy. The count check is
                    ' needed because CopyToDataTable throws when it gets no rows. Chief surgeons
                    ' need an exact resource-type match, while the other groups use LIKE with % on
                    ' both sides, so the code may appear anywhere in the value.
                    If dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE='CHEIFSURG'").Count > 0 Then
                        dtSurgenSrno = dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE='CHEIFSURG'").CopyToDataTable()
                        Dim i As Integer = 0
                        Dim strsurg As String
                        For i = 0 To dtSurgenSrno.Rows.Count - 1
                            intSurgMainCHieftotal = intSurgMainCHieftotal + 1
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td  style='border:none !important;' colspan='6'>")
                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SurgenName")) Then
                                ' Builds "n. Name(Type)", with no space before the parenthesis,
                                ' and encodes the whole label at once. For example, counter 2 with
                                ' a capitalised name gives "2. " plus the name in proper case,
                                ' followed by the type description in parentheses.
                                strsurg = intSurgMainCHieftotal.ToString + ". " + StrConv(dtSurgenSrno.Rows(i)("SurgenName"), VbStrConv.ProperCase)
                                If Not IsDBNull(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")) Then
                                    strsurg = strsurg + "(" + StrConv(GetTypeDescription(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")), VbStrConv.ProperCase) + ")"
                                End If
                                strBuilder.AppendLine(HtmlText(strsurg))
                            End If
                            strBuilder.AppendLine("</td>")
                            strBuilder.AppendLine("</tr>")
                        Next

                    End If

                    If dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%ASTSURG%'").Count > 0 Then
                        dtSurgenSrno = dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%ASTSURG%'").CopyToDataTable()
                        Dim i As Integer = 0
                        Dim strsurg As String
                        For i = 0 To dtSurgenSrno.Rows.Count - 1
                            ' The counter advances even when the name is null. A nameless row
                            ' leaves an empty numbered slot, and the next person's number skips
                            ' one.
                            intSurgMainCHieftotal = intSurgMainCHieftotal + 1
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td  style='border:none !important;' colspan='6'>")
                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SurgenName")) Then
                                strsurg = intSurgMainCHieftotal.ToString + ". " + StrConv(dtSurgenSrno.Rows(i)("SurgenName"), VbStrConv.ProperCase)
                                If Not IsDBNull(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")) Then
                                    strsurg = strsurg + "(" + StrConv(GetTypeDescription(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")), VbStrConv.ProperCase) + ")"
                                End If
                                strBuilder.AppendLine(HtmlText(strsurg))
                            End If
                            strBuilder.AppendLine("</td>")
                            strBuilder.AppendLine("</tr>")
                        Next

                    End If
                    ' Guest surgeons get the name and the type description on separate appended
                    ' lines, with each part encoded on its own.
                    If dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%GUSTSURG%'").Count > 0 Then
                        dtSurgenSrno = dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%GUSTSURG%'").CopyToDataTable()
                        Dim i As Integer = 0
                        Dim strsurg As String
                        For i = 0 To dtSurgenSrno.Rows.Count - 1
                            intSurgMainCHieftotal = intSurgMainCHieftotal + 1
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td  style='border:none !important;' colspan='6'>")
                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SurgenName")) Then
                                strsurg = intSurgMainCHieftotal.ToString + ". " + StrConv(dtSurgenSrno.Rows(i)("SurgenName"), VbStrConv.ProperCase)
                                strBuilder.AppendLine(HtmlText(strsurg))
                            End If
                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")) Then
                                strBuilder.AppendLine("(" + HtmlText(StrConv(GetTypeDescription(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")), VbStrConv.ProperCase)) + ")")
                            End If
                            strBuilder.AppendLine("</td>")
                            strBuilder.AppendLine("</tr>")
                        Next

                    End If

                    ' Surgeons whose resource type contains NONE are listed with a number and name
                    ' only, with no type suffix.
                    If dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%NONE%'").Count > 0 Then
                        dtSurgenSrno = dtPatSgrReqInfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%NONE%'").CopyToDataTable()
                        Dim i As Integer = 0
                        Dim strsurg As String
                        For i = 0 To dtSurgenSrno.Rows.Count - 1
                            intSurgMainCHieftotal = intSurgMainCHieftotal + 1
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td  style='border:none !important;' colspan='6'>")
                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SurgenName")) Then
                                strsurg = intSurgMainCHieftotal.ToString + ". " + StrConv(dtSurgenSrno.Rows(i)("SurgenName"), VbStrConv.ProperCase)
                                strBuilder.AppendLine(HtmlText(strsurg))
                            End If

                            strBuilder.AppendLine("</td>")
                            strBuilder.AppendLine("</tr>")
                        Next

                    End If

                    strBuilder.AppendLine("</table>")
                    ' Any surgeon counted prints the heading and table. Otherwise the placeholder
                    ' is emptied, so an empty heading never appears.
                    If intSurgMainCHieftotal > 0 Then
                        content = content.Replace("[Surgeons]", strBuilder.ToString)
                    Else
                        content = content.Replace("[Surgeons]", "")
                    End If

                    ' Restarts numbering so the anaesthesiologist list begins at 1.
                    intSurgMainCHieftotal = 0

                    strBuilder = New Text.StringBuilder
                    strBuilder.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Anesthesiologist(s)</h2>")
                    strBuilder.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")


                    If dtPatSgrReqInfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%ANAS%'").Count > 0 Then
                        dtSurgenSrno = dtPatSgrReqInfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%ANAS%'").CopyToDataTable()
                        Dim i As Integer = 0
                        For i = 0 To dtSurgenSrno.Rows.Count - 1
                            intSurgMainCHieftotal = intSurgMainCHieftotal + 1
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td  style='border:none !important;' colspan='6'>")

                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SurgenName")) Then
                                ' Only the name is encoded here. The numeric prefix is added
                                ' outside HtmlText.
                                strBuilder.AppendLine(intSurgMainCHieftotal.ToString + ". " + HtmlText(StrConv(dtSurgenSrno.Rows(i)("SurgenName"), VbStrConv.ProperCase)))
                            End If
                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")) Then
                                strBuilder.AppendLine("(" + HtmlText(StrConv(GetTypeDescription(dtSurgenSrno.Rows(i)("SRC_RESOURCETYPE")), VbStrConv.ProperCase)) + ")")
                            End If
                            strBuilder.AppendLine("</td>")
                            strBuilder.AppendLine("</tr>")
                        Next

                    End If

                    If dtPatSgrReqInfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%NONE%'").Count > 0 Then
                        dtSurgenSrno = dtPatSgrReqInfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%NONE%'").CopyToDataTable()
                        Dim i As Integer = 0
                        For i = 0 To dtSurgenSrno.Rows.Count - 1
                            intSurgMainCHieftotal = intSurgMainCHieftotal + 1
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td  style='border:none !important;' colspan='6'>")

                            If Not IsDBNull(dtSurgenSrno.Rows(i)("SurgenName")) Then
                                strBuilder.AppendLine(intSurgMainCHieftotal.ToString + ". " + HtmlText(StrConv(dtSurgenSrno.Rows(i)("SurgenName"), VbStrConv.ProperCase)))
                            End If
                            strBuilder.AppendLine("</td>")
                            strBuilder.AppendLine("</tr>")
                        Next

                    End If

                    strBuilder.AppendLine("</table>")
                    ' Same rule as the surgeon list: the anaesthesiologist heading prints only
                    ' when at least one row was counted.
                    If intSurgMainCHieftotal > 0 Then
                        content = content.Replace("[Anaesthesiologist]", strBuilder.ToString)
                    Else
                        content = content.Replace("[Anaesthesiologist]", "")
                    End If

                Else
                    ' The first request row has no surgeon name, so both staff placeholders are
                    ' emptied.
                    content = content.Replace("[Surgeons]", "")
                    content = content.Replace("[Anaesthesiologist]", "")
                End If


            Else
                ' No request rows: all three body placeholders are emptied, while the patient
                ' header filled above still prints.
                content = content.Replace("[SurgeryDetails]", "")
                content = content.Replace("[Surgeons]", "")
                content = content.Replace("[Anaesthesiologist]", "")
            End If

            ' The finished page is assigned in one step, so an exception anywhere above leaves the
            ' div unchanged.
            PrintAreaDiv.InnerHtml = content
        Catch ex As Exception
            ' The log entry records the current method name through reflection, the exception
            ' message and the raw request URL.
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Shows a client-side error and reveals the close button.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
            objGenFun.RunScript(Me, "$('#imgbtnclose').show();", True)
        End Try

        ' Runs after the Try block, so the close button is shown on success as well as failure. On
        ' failure this script is registered a second time.
        objGenFun.RunScript(Me, "$('#imgbtnclose').show();", True)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull.Value into an empty string and formats other
    ''' values with the current culture. HtmlEncode then escapes characters such as &lt;, &gt; and
    ''' &amp; so database text cannot change the markup.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function
#End Region

End Class
