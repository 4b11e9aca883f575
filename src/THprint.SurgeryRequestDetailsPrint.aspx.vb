' Builds the HTML block that fills the [SurgeryDetails] placeholder of a print template for one or
' more theatre surgery requests, on a page class that runs with session state. The request numbers
' come from the hdnSrSlno hidden field. For each one, TheaterBLL.GetSurgerRequestDetails returns a
' table: its first row supplies the request fields, and its rows, filtered by SRC_TYPE and
' SRC_RESOURCETYPE, supply numbered surgeon and anaesthesiologist lists. Two optional sections
' depend on switches in the hospital parameters looked up by the session's HoCode. The template
' string is passed ByRef, and [SurgeryDetails] is only filled after every request has been
' rendered, so an exception leaves it unreplaced and shows an error on the page instead.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Web.Services
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Math
Imports System.Reflection
Imports System.Security.Cryptography

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''''''Surgery Request Details
    Sub SurgeryRequestDetailsPrint(ByRef _FileData As String, ByVal slnos As String, ByVal Unirslno As String, Optional ByVal PT_NO As String = "", Optional ByVal IPNO As String = "")

        ' Everything, including the final placeholder replacements, sits inside this Try. A
        ' failure on any request therefore jumps to the Catch with [SurgeryDetails] still
        ' unreplaced in _FileData, rather than leaving half-built markup in the template.
        Try

            ' Running number printed before each staff name. It is reset at the start of each
            ' request's staff listing and shared by every surgeon and anaesthesiologist group, so
            ' one request's names are numbered 1, 2, 3 and so on straight through.
            Dim intIdex As Integer = 0

            ' Collects the markup for all requests in order; it is written into the template only
            ' once, after the loop.
            Dim strsurgery As New StringBuilder
            ' Reassigned for each request. Request-level fields are read from Rows(0) only, while
            ' the staff lists filter across every row.
            Dim dtsurgreqinfo As New DataTable
            ' One business-layer object serves both the per-request detail query and the hospital
            ' parameter lookup.
            Dim objTheatreBll As New TheaterBLL

            ' Split on commas. The list is expected to end with a comma, e.g. "12,15," gives "12",
            ' "15" and a trailing empty element.
            Dim sr() As String = hdnSrSlno.Value.Split(",")

            Dim SCount As Integer = 0
            ' Stops at Length - 2 so the trailing empty element is never queried: for "12,15,"
            ' only indexes 0 and 1 run. An empty field splits into one element, so the body does
            ' not run at all.
            For SCount = 0 To sr.Length - 2

                ' Trim removes spaces around each number, so "12, 15," still queries "15".
                dtsurgreqinfo = objTheatreBll.GetSurgerRequestDetails(sr(SCount).Trim())
                ' With zero rows the request adds no markup; otherwise every scalar field below is
                ' read from the first row.
                If dtsurgreqinfo.Rows.Count > 0 Then
                    'added scheduled time
                    strsurgery.AppendLine("<table style='width: 100%;margin-top: -14px;' cellspacing='0' class='CommonTable'>")
                    strsurgery.AppendLine("<tr><td colspan='6'></td></tr>")
                    ' Each row of this table is laid out as six cells: label, value, spacer,
                    ' label, value, spacer. Rows that need the full width use colspan 6.
                    strsurgery.AppendLine("<tr>")

                    strsurgery.AppendLine("<td style='border-top: 0px solid #e5e5e5; background-color: #EFEDED;width:10%;'>")
                    strsurgery.AppendLine("Type</td>")

                    ' The value cell carries the right border that separates the two label/value
                    ' halves of the row.
                    strsurgery.AppendLine("<td style='width:60%;;border-right: 1px solid #e5e5e5;border-top: 0px solid #e5e5e5;font-weight: 600;background-color: #EFEDED;'>")
                    If IsDBNull(dtsurgreqinfo.Rows(0)("STC_DESC")) = False Then
                        ' StrConv ProperCase runs before HtmlEncode, so "LAPAROSCOPIC REPAIR"
                        ' prints as "Laparoscopic Repair" and any markup characters in the text
                        ' are escaped.
                        strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("STC_DESC"), VbStrConv.ProperCase)))
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:2%;border-top: 0px solid #e5e5e5;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("</td>")
                    strsurgery.AppendLine("<td style='width:7%;border-top: 0px solid #e5e5e5;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("Scheduled Time</td>")

                    strsurgery.AppendLine("<td style='width:10%;border-top: 0px solid #e5e5e5;font-weight: 600;background-color: #EFEDED;'>")
                    ' A null scheduled date leaves the cell empty instead of reaching the DateTime
                    ' cast, which would fail on DBNull.
                    If IsDBNull(dtsurgreqinfo.Rows(0)("RQ_SURDATE")) = False Then
                        ' The stored value is cast to DateTime and handed to
                        ' objGenFun.GetDateString with a day-first, 12-hour pattern with an AM/PM
                        ' designator.
                        strsurgery.AppendLine(objGenFun.GetDateString(CType(dtsurgreqinfo.Rows(0)("RQ_SURDATE"), DateTime), "dd/MM/yyyy hh:mm tt"))
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:1%;border-top: 0px solid #e5e5e5;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("</tr>")
                    strsurgery.AppendLine("<tr>")

                    ' The first two rows share the grey #EFEDED background; the rows after them
                    ' have none.
                    strsurgery.AppendLine("<td style='width:10%;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("Surgery</td>")

                    strsurgery.AppendLine("<td style='width:60%;border-right: 1px solid #e5e5e5;font-weight: 600;background-color: #EFEDED;'>")
                    If IsDBNull(dtsurgreqinfo.Rows(0)("SRC_DESC")) = False Then
                        strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRC_DESC"), VbStrConv.ProperCase)))
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:2%;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:7%;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("Wound Level</td>")

                    strsurgery.AppendLine("<td style='width:10%;text-align:left;font-weight: 600;background-color: #EFEDED;'>")
                    ' A null wound level leaves the cell empty; the Else branch only appends a
                    ' blank line.
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("Wound_level")) = False) Then
                        strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("Wound_level"), VbStrConv.ProperCase)))
                    Else
                        strsurgery.AppendLine("")
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:1%;background-color: #EFEDED;'>")
                    strsurgery.AppendLine("</td>")
                    strsurgery.AppendLine("</tr>")


                    strsurgery.AppendLine("<tr>")

                    strsurgery.AppendLine("<td style='width:10%;'>")
                    strsurgery.AppendLine("Requested on</td>")

                    strsurgery.AppendLine("<td style='width:60%;border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                    ' The request date follows the same null check and date pattern as the
                    ' scheduled time.
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("RQ_DATE")) = False) Then
                        strsurgery.AppendLine(objGenFun.GetDateString(CType(dtsurgreqinfo.Rows(0)("RQ_DATE"), DateTime), "dd/MM/yyyy hh:mm tt"))
                    Else
                        strsurgery.AppendLine("")
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:2%;'>")
                    strsurgery.AppendLine("</td>")


                    strsurgery.AppendLine("<td style='width:7%;'>")
                    strsurgery.AppendLine("Requested by</td>")

                    strsurgery.AppendLine("<td style='width:10%;text-align:left;font-weight: 600;'>")
                    ' The requesting doctor's name is title-cased and encoded in the same way as
                    ' the descriptions above.
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("Reqdoc_Name")) = False) Then
                        strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("Reqdoc_Name"), VbStrConv.ProperCase)))
                    Else
                        strsurgery.AppendLine("")
                    End If

                    strsurgery.AppendLine("</td>")
                    strsurgery.AppendLine("<td style='width:1%;'>")
                    strsurgery.AppendLine("</td>")
                    strsurgery.AppendLine("</tr>")
                    '''''''''''''''''added 11 Oct 2022
                    strsurgery.AppendLine("<tr>")

                    strsurgery.AppendLine("<td style='width:10%;'>")
                    strsurgery.AppendLine("Surgery Duration</td>")
                    strsurgery.AppendLine("<td style='width:60%;border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                    ' The duration is not title-cased. The raw value is joined to " hrs" and then
                    ' encoded, so 2.5 prints as "2.5 hrs".
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("SRN_HOURS")) = False) Then

                        strsurgery.AppendLine(HttpUtility.HtmlEncode(dtsurgreqinfo.Rows(0)("SRN_HOURS") & " hrs"))
                    Else
                        strsurgery.AppendLine("")
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:2%;'>")
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:7%;'>")
                    strsurgery.AppendLine("Anaesthesia Type</td>")

                    strsurgery.AppendLine("<td style='width:10%;text-align:left;font-weight: 600;'>")
                    ' The anaesthesia type, like the payment type below, is title-cased and
                    ' encoded; a null leaves the cell blank.
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("Anaes_type")) = False) Then
                        strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("Anaes_type"), VbStrConv.ProperCase)))

                    Else
                        strsurgery.AppendLine("")
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:1%;'>")
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("</tr>")
                    '''''''''''''''11 Oct 2022
                    strsurgery.AppendLine("<tr>")

                    strsurgery.AppendLine("<td style='width:10%;'>")
                    strsurgery.AppendLine("Payment Type</td>")
                    strsurgery.AppendLine("<td style='width:60%;border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("Payment_type")) = False) Then

                        strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("Payment_type"), VbStrConv.ProperCase)))

                    Else
                        strsurgery.AppendLine("")
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:2%;'>")
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:7%;'>")
                    strsurgery.AppendLine("Priority </td>")
                    strsurgery.AppendLine("<td style='width:10%;text-align:left;font-weight: 600;'>")
                    ' Only H, L and E have their own wording. Every other code prints as
                    ' Emergency, and so does a request without one.
                    If (dtsurgreqinfo.Rows(0)("SRC_PRIORITY").ToString()) = "H" Then
                        strsurgery.AppendLine("Urgent")
                    ElseIf (dtsurgreqinfo.Rows(0)("SRC_PRIORITY").ToString()) = "L" Then
                        strsurgery.AppendLine("Normal")
                    ElseIf (dtsurgreqinfo.Rows(0)("SRC_PRIORITY").ToString()) = "E" Then
                        strsurgery.AppendLine("Elective")
                    Else
                        strsurgery.AppendLine("Emergency")
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("<td style='width:1%;'>")
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("</tr>")
                    strsurgery.AppendLine("<tr>")
                    strsurgery.AppendLine("</tr>")

                    ' The remark is read here but written only in the Remarks row after
                    ' Accommodation Type. A null becomes an empty string, so HtmlEncode always
                    ' receives text.
                    Dim strRemark As String = ""
                    If IsDBNull(dtsurgreqinfo.Rows(0)("SRC_REMARKS")) = False Then
                        strRemark = dtsurgreqinfo.Rows(0)("SRC_REMARKS")
                    Else
                        strRemark = ""
                    End If

                    strsurgery.AppendLine("<tr>")
                    strsurgery.AppendLine("<td width:10%;>")
                    strsurgery.AppendLine("Accommodation Type</td>")
                    ' colspan 5 lets the value take the remaining five columns of the six-column
                    ' grid.
                    strsurgery.AppendLine("<td style='font-weight: 600;white-space:normal;' colspan='5'>")
                    ' Four codes have wording (WD Ward, VI VIP, IN ICU/NICU, SS Short Stay). Any
                    ' other code, or null, leaves the cell empty. The match is exact, so a
                    ' lower-case "wd" prints nothing.
                    If IsDBNull(dtsurgreqinfo.Rows(0)("SRC_ACCOMODATIONTYPE")) = False Then
                        If dtsurgreqinfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "WD" Then
                            strsurgery.AppendLine("Ward")
                        ElseIf dtsurgreqinfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "VI" Then
                            strsurgery.AppendLine("VIP")
                        ElseIf dtsurgreqinfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "IN" Then
                            strsurgery.AppendLine("ICU/NICU")
                        ElseIf dtsurgreqinfo.Rows(0)("SRC_ACCOMODATIONTYPE").ToString() = "SS" Then
                            strsurgery.AppendLine("Short Stay")
                        End If
                    End If
                    strsurgery.AppendLine("</td>")

                    strsurgery.AppendLine("</tr>")

                    strsurgery.AppendLine("<tr>")
                    strsurgery.AppendLine("<td>")
                    strsurgery.AppendLine("Remarks</td>")
                    strsurgery.AppendLine("<td style='font-weight: 600;white-space:normal;' colspan='5'>")

                    ' Remarks are encoded but not title-cased, so their original capitalisation is
                    ' kept.
                    strsurgery.AppendLine(HttpUtility.HtmlEncode(strRemark))
                    strsurgery.AppendLine("</td>")
                    strsurgery.AppendLine("</tr>")
                    Dim objparm As DataTable

                    ' The parameters for the session's HoCode decide which optional sections
                    ' print. The lookup runs again for every request in the loop, each time with
                    ' the same HoCode.
                    objparm = objTheatreBll.GetsurgreqparmList(Trim(Session("HoCode")))


                    ' Both optional sections read their switches from the first parameter row.
                    If Not IsNothing(objparm) And objparm.Rows.Count > 0 Then

                        ' Only an exact "Y" turns on the Admission Type section.
                        If objparm.Rows(0)("MHC_THSREQADMNTYPE") = "Y" Then

                            strsurgery.AppendLine("<tr>")
                            strsurgery.AppendLine("<td colspan='6' style='width:100%;font-weight: 800;'>")

                            strsurgery.AppendLine("Admission Type</td>")
                            strsurgery.AppendLine("</tr>")


                            strsurgery.AppendLine("<tr>")


                            ' The section is a nested table inside one full-width cell, so its own
                            ' eight cells (four label/value pairs) do not change the six-column
                            ' outer grid.
                            strsurgery.AppendLine("<td colspan='6' style='width:100%'>")
                            strsurgery.AppendLine("<table style='width: 100%;padding-bottom: 0px; margin-bottom: -3px;' cellspacing='0' class='CommonTable'>")

                            strsurgery.AppendLine("<tr>")
                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Medical</td>")
                            strsurgery.AppendLine("<td style='font-weight: 600;width: 8%;'>")

                            ' VB's And evaluates both sides. The right side still works on a null,
                            ' because DBNull's ToString gives an empty string. A null flag, or any
                            ' value other than "Y", prints "No".
                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_MEDICAL"))) And (dtsurgreqinfo.Rows(0)("SRC_MEDICAL")).ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If

                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Surgical</td>")
                            strsurgery.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_SURGICAL"))) And dtsurgreqinfo.Rows(0)("SRC_SURGICAL").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If
                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("OBS/GYN </td>")
                            strsurgery.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")
                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_OBS"))) And dtsurgreqinfo.Rows(0)("SRC_OBS").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If
                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Other details</td>")
                            strsurgery.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                            ' Missing free-text values in these sections print "--", whereas the
                            ' header rows above leave missing values blank.
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SRC_OTHERDETAILS")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRC_OTHERDETAILS"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If
                            strsurgery.AppendLine("</td>")


                            strsurgery.AppendLine("</tr>")

                            strsurgery.AppendLine("</tr>")

                            strsurgery.AppendLine("</table>")
                        End If
                        ' Checked independently of the admission switch, so either section, both
                        ' or neither can appear. When both print, Other Details follows Admission
                        ' Type.
                        If objparm.Rows(0)("MHC_THSREQOTHERDETAILS") = "Y" Then

                            strsurgery.AppendLine("<tr>")
                            strsurgery.AppendLine("<td colspan='6' style='width:100%;font-weight: 800;'>")

                            strsurgery.AppendLine("Other Details</td>")
                            strsurgery.AppendLine("</tr>")


                            strsurgery.AppendLine("<tr>")


                            ' Another nested full-width table, laid out as four label/value pairs
                            ' per row like the admission section.
                            strsurgery.AppendLine("<td colspan='6' style='width:100%'>")
                            strsurgery.AppendLine("<table style='width: 100%;padding-bottom: 0px; margin-bottom: -3px;' cellspacing='0' class='CommonTable'>")
                            strsurgery.AppendLine("<tr>")


                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Site</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")


                            ' Site, side and surgery position each show "--" when null and are
                            ' otherwise title-cased and encoded.
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SRC_SITE")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRC_SITE"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If
                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Side</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SRC_SIDE")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRC_SIDE"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If
                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Surgery Position</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SSC_DESC")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SSC_DESC"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If
                            strsurgery.AppendLine("</td>")
                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Surgical Assistant Required</td>")
                            strsurgery.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")
                            ' Yes/No flags in this section follow the same rule as the admission
                            ' flags: only "Y" prints "Yes".
                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_ASSTREQUIRED"))) And dtsurgreqinfo.Rows(0)("SRC_ASSTREQUIRED").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If

                            strsurgery.AppendLine("</td>")


                            strsurgery.AppendLine("</tr>")
                            strsurgery.AppendLine("<tr>")


                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Isolation Room</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;text-align:left;font-weight: 600;width: 8%;'>")


                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_ISOLATIONROOM"))) And dtsurgreqinfo.Rows(0)("SRC_ISOLATIONROOM").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If

                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Pre Anaesthesia Appointment</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;text-align:left;font-weight: 600;width: 8%;'>")


                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_PREANAESTHAPP"))) And dtsurgreqinfo.Rows(0)("SRC_PREANAESTHAPP").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If
                            strsurgery.AppendLine("</td>")


                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Blood Investigation</td>")
                            strsurgery.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")
                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_BLOODINVESTIGATION"))) And dtsurgreqinfo.Rows(0)("SRC_BLOODINVESTIGATION").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If
                            strsurgery.AppendLine("</td>")
                            ' An empty label/value pair pads this row to the same eight cells as
                            ' the first row of the section.
                            strsurgery.AppendLine("<td style='width:6%'>")

                            strsurgery.AppendLine("</td>")
                            strsurgery.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")

                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("</tr>")

                            strsurgery.AppendLine("<tr>")


                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Blood Required</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;text-align:left;font-weight: 600;width: 8%;'>")


                            If (Not IsDBNull(dtsurgreqinfo.Rows(0)("SRC_BLOODREQUIRED"))) And dtsurgreqinfo.Rows(0)("SRC_BLOODREQUIRED").ToString() = "Y" Then
                                strsurgery.AppendLine("Yes")
                            Else
                                strsurgery.AppendLine("No")
                            End If
                            strsurgery.AppendLine("</td>")


                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("No of Units</td>")
                            strsurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;width: 8%;'>")
                            ' StrConv works on text, so the unit count is turned into a string
                            ' first. ProperCase leaves digits unchanged, so 2 prints as "2".
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SRN_BLOODREQUNITS")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRN_BLOODREQUNITS"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If
                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Type</td>")
                            strsurgery.AppendLine("<td style='font-weight: 600;width: 8%;'>")
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SRC_BLOODREQTYPE")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRC_BLOODREQTYPE"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If
                            strsurgery.AppendLine("</td>")

                            ' Same padding as the row above, keeping every row of the section at
                            ' eight cells.
                            strsurgery.AppendLine("<td style='width:6%'>")

                            strsurgery.AppendLine("</td>")
                            strsurgery.AppendLine("<td style='text-align:left;font-weight: 600;width: 8%;'>")

                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("</tr>")
                            strsurgery.AppendLine("<tr>")


                            strsurgery.AppendLine("<td style='width:6%'>")
                            strsurgery.AppendLine("Significant Medical Problems</td>")

                            ' The label cell plus colspan 7 fills all eight columns, giving the
                            ' free text the whole row.
                            strsurgery.AppendLine("<td colspan='7' style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                            If (IsDBNull(dtsurgreqinfo.Rows(0)("SRC_SIGMEDICALPROB")) = False) Then
                                strsurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(dtsurgreqinfo.Rows(0)("SRC_SIGMEDICALPROB"), VbStrConv.ProperCase)))
                            Else
                                strsurgery.AppendLine("--")
                            End If

                            strsurgery.AppendLine("</td>")

                            strsurgery.AppendLine("</tr>")

                            strsurgery.AppendLine("</tr>")

                            strsurgery.AppendLine("</table>")

                        End If
                    End If
                    ' The whole staff listing depends on the first row having a name. If Rows(0)
                    ' has a null SurgenName, no surgeon or anaesthesiologist lines print for this
                    ' request, even when later rows have names.
                    If (IsDBNull(dtsurgreqinfo.Rows(0)("SurgenName")) = False) Then

                        Dim dtsrgType As DataTable
                        ' Numbering restarts at 1 for each request's staff listing.
                        intIdex = 0

                        strsurgery.AppendLine("<tr>")
                        strsurgery.AppendLine("<td colspan='6' style='width:100%'>")

                        strsurgery.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                        ' Groups print in a fixed order (chief, assistant, guest, then NONE),
                        ' whatever the row order of the query result. The chief filter is an exact
                        ' match on the code as spelled here. The later filters use LIKE with % on
                        ' both sides, so they match the code anywhere inside SRC_RESOURCETYPE.
                        If dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE='CHEIFSURG'").Count > 0 Then

                            ' Select runs a second time for the copy because CopyToDataTable
                            ' throws on an empty set of rows; the Count check above keeps that
                            ' from happening.
                            dtsrgType = dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE='CHEIFSURG'").CopyToDataTable()
                            Dim LoopY As Integer

                            For LoopY = 0 To dtsrgType.Rows.Count - 1


                                ' The counter advances even when the name is null, so a nameless
                                ' row uses up a number: named, null and named rows print as 1 and
                                ' 3.
                                intIdex = intIdex + 1
                                strsurgery.AppendLine("<tr>")

                                strsurgery.AppendLine("<td  style='border:none !important;' colspan='6'>")

                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SurgenName")) = False) Then
                                    ' The role text from GetTypeDescription is title-cased and
                                    ' joined to the name with no space, as "1. Name(Role)". It is
                                    ' only added when a name exists.
                                    Dim strImg As String = intIdex.ToString() + ". " + HttpUtility.HtmlEncode(StrConv(dtsrgType.Rows(LoopY).Item("SurgenName"), VbStrConv.ProperCase))
                                    If (IsDBNull(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")) = False) Then
                                        strImg = strImg + "(" + StrConv(GetTypeDescription(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")), VbStrConv.ProperCase) + ")"
                                    End If

                                    strsurgery.AppendLine(strImg)
                                End If
                                strsurgery.AppendLine("</td>")
                                strsurgery.AppendLine("</tr>")
                            Next
                        End If
                        If dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%ASTSURG%'").Count > 0 Then

                            dtsrgType = dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%ASTSURG%'").CopyToDataTable()
                            Dim LoopY As Integer

                            For LoopY = 0 To dtsrgType.Rows.Count - 1


                                ' Assistants continue the chief's numbering; with one chief, the
                                ' first assistant is 2.
                                intIdex = intIdex + 1
                                strsurgery.AppendLine("<tr>")

                                strsurgery.AppendLine("<td  style='border:none !important;' colspan='6'>")

                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SurgenName")) = False) Then
                                    Dim strImg As String = intIdex.ToString() + ". " + HttpUtility.HtmlEncode(StrConv(dtsrgType.Rows(LoopY).Item("SurgenName"), VbStrConv.ProperCase))
                                    If (IsDBNull(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")) = False) Then
                                        strImg = strImg + "(" + StrConv(GetTypeDescription(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")), VbStrConv.ProperCase) + ")"
                                    End If

                                    strsurgery.AppendLine(strImg)
                                End If
                                strsurgery.AppendLine("</td>")
                                strsurgery.AppendLine("</tr>")
                            Next
                        End If

                        If dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%GUSTSURG%'").Count > 0 Then

                            dtsrgType = dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%GUSTSURG%'").CopyToDataTable()
                            Dim LoopY As Integer

                            For LoopY = 0 To dtsrgType.Rows.Count - 1

                                intIdex = intIdex + 1
                                strsurgery.AppendLine("<tr>")

                                strsurgery.AppendLine("<td  style='border:none !important;' colspan='6'>")

                                ' Unlike the chief and assistant blocks, the guest role text is
                                ' appended on its own. It therefore still prints in parentheses,
                                ' with no number, when the name is null.
                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SurgenName")) = False) Then
                                    Dim strImg As String = intIdex.ToString() + ". " + HttpUtility.HtmlEncode(StrConv(dtsrgType.Rows(LoopY).Item("SurgenName"), VbStrConv.ProperCase))

                                    strsurgery.AppendLine(strImg)
                                End If
                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")) = False) Then
                                    strsurgery.AppendLine("(" + StrConv(GetTypeDescription(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")), VbStrConv.ProperCase) + ")")
                                End If
                                strsurgery.AppendLine("</td>")

                                strsurgery.AppendLine("</tr>")
                            Next
                        End If

                        If dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%NONE%'").Count > 0 Then

                            dtsrgType = dtsurgreqinfo.Select("SRC_TYPE='Surgeon' and SRC_RESOURCETYPE like '%NONE%'").CopyToDataTable()
                            Dim LoopY As Integer

                            For LoopY = 0 To dtsrgType.Rows.Count - 1


                                intIdex = intIdex + 1
                                strsurgery.AppendLine("<tr>")

                                strsurgery.AppendLine("<td  style='border:none !important;' colspan='6'>")

                                ' Surgeons whose resource type contains NONE are listed by name
                                ' only, with no role text.
                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SurgenName")) = False) Then
                                    Dim strImg As String = intIdex.ToString() + ". " + HttpUtility.HtmlEncode(StrConv(dtsrgType.Rows(LoopY).Item("SurgenName"), VbStrConv.ProperCase))

                                    strsurgery.AppendLine(strImg)
                                End If
                                strsurgery.AppendLine("</td>")

                                strsurgery.AppendLine("</tr>")
                            Next

                        End If
                        ' Closes the surgeon table and its full-width cell before the
                        ' anaesthesiologist section starts.
                        strsurgery.AppendLine("</table>")
                        strsurgery.AppendLine("</td>")
                        strsurgery.AppendLine("</tr>")

                        'Anaesthesiologist

                        strsurgery.AppendLine("<tr>")
                        ' This table is written whenever the first row has a name, so it stays
                        ' empty when no anaesthesiologist rows match.
                        strsurgery.AppendLine("<td colspan='6' style='width:100%'>")

                        strsurgery.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                        If dtsurgreqinfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%ANAS%'").Count > 0 Then

                            dtsrgType = dtsurgreqinfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%ANAS%'").CopyToDataTable()
                            Dim LoopY As Integer
                            For LoopY = 0 To dtsrgType.Rows.Count - 1
                                ' Continues the surgeons' numbering: after three surgeons, the
                                ' first anaesthesiologist is 4.
                                intIdex = intIdex + 1

                                strsurgery.AppendLine("<tr>")

                                strsurgery.AppendLine("<td  style='border:none !important;' colspan='6'>")

                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SurgenName")) = False) Then
                                    strsurgery.AppendLine(intIdex.ToString() + ". " + HttpUtility.HtmlEncode(StrConv(dtsrgType.Rows(LoopY).Item("SurgenName"), VbStrConv.ProperCase)))
                                End If
                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")) = False) Then
                                    ' As with guests, the role text is appended separately from
                                    ' the name, so it can appear without a numbered name.
                                    strsurgery.AppendLine("(" + StrConv(GetTypeDescription(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")), VbStrConv.ProperCase) + ")")
                                End If
                                strsurgery.AppendLine("</td>")
                                strsurgery.AppendLine("</tr>")
                            Next
                        End If

                        If dtsurgreqinfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%NONE%'").Count > 0 Then

                            dtsrgType = dtsurgreqinfo.Select("SRC_TYPE='Anaesthesiologist' and SRC_RESOURCETYPE like '%NONE%'").CopyToDataTable()
                            Dim LoopY As Integer
                            For LoopY = 0 To dtsrgType.Rows.Count - 1
                                intIdex = intIdex + 1
                                strsurgery.AppendLine("<tr>")

                                strsurgery.AppendLine("<td  style='border:none !important;' colspan='6'>")

                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SurgenName")) = False) Then
                                    strsurgery.AppendLine(intIdex.ToString() + ". " + HttpUtility.HtmlEncode(StrConv(dtsrgType.Rows(LoopY).Item("SurgenName"), VbStrConv.ProperCase)))
                                End If
                                If (IsDBNull(dtsrgType.Rows(LoopY).Item("SRC_RESOURCETYPE")) = False) Then
                                    ' For NONE rows the role text is the fixed word
                                    ' "(Anaesthesiologist)" instead of a GetTypeDescription
                                    ' lookup. It prints only when SRC_RESOURCETYPE is not null.
                                    strsurgery.AppendLine("(Anaesthesiologist)")
                                End If
                                strsurgery.AppendLine("</td>")
                                strsurgery.AppendLine("</tr>")
                            Next

                        End If
                        strsurgery.AppendLine("</table>")
                        strsurgery.AppendLine("</td>")
                        strsurgery.AppendLine("</tr>")
                    End If
                Else
                    ' A selected request that returns no rows adds nothing; the details of the
                    ' others still go into [SurgeryDetails] below.
                    _FileData = _FileData.Replace("[Surgeons]", "")
                    _FileData = _FileData.Replace("[Anaesthesiologist]", "")
                End If

            Next

            ' One closing tag is appended after all requests. When no request rendered, it is the
            ' only markup, and [SurgeryDetails] is replaced by just "</table>".
            strsurgery.AppendLine("</table>")

            ' The staff lists are built into this same block, so the placeholders below are
            ' cleared rather than filled. This happens on every successful run, whether or not any
            ' request returned rows.
            _FileData = _FileData.Replace("[SurgeryDetails]", strsurgery.ToString())
            _FileData = _FileData.Replace("[Surgeons]", "")
            _FileData = _FileData.Replace("[Anaesthesiologist]", "")

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the requested raw
            ' URL, and passes the exception object itself.
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl,
                                           ex, "", "")
            ' Two client scripts are registered in order: the "Print Failed" error message, then
            ' showing the close button so the user can leave the failed print.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
            objGenFun.RunScript(Me, "$('#imgbtnclose').show();", True)
        End Try
    End Sub
End Class
