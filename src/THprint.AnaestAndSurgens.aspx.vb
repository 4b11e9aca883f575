' Fills the staff and equipment placeholders of a theatre print template for one booking.
' FillAnaestAndSurgens loads every staff and equipment row for the booking once. It then filters
' those rows in memory by EmpType and SurgenType. For each section it builds a heading and a
' numbered HTML table, and swaps that markup into the template string passed by reference in place
' of the section's bracketed token. GetTypeDescription turns a role code into the bracketed label
' printed after surgeon and anaesthesiologist names.
Imports Microservices.Web.Types
Imports System.Web.Services
Imports Telerik.Web.UI
Imports System.Drawing
Imports System.Data
Imports System
Imports System.Web
Imports System.Reflection
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports Newtonsoft.Json
Imports Cylaza.Mediware.CAS.Core.Data
Imports Cylaza.Sysatro.CAS.Domain

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Rewrites _FileData in place, replacing the tokens [Surgeons], [Anaesthesiologist],
    ''' [ScrupNurses], [CirculatingNurses] and [Equipments] in that order. Because each replacement
    ''' is assigned straight back to _FileData, an exception part way through leaves the earlier
    ''' sections filled and the later tokens still in the text.
    ''' </summary>
    Sub FillAnaestAndSurgens(ByRef _FileData As String, ByVal TBslno As String)
        Try
            Dim dtDetails As DataTable
            Dim DtTempAnesth As New DataTable
            ' Running row number for the current section. Within the surgeon section it is not
            ' reset between role groups, so one chief and two assistant surgeons print as 1, 2 and
            ' 3. It is reset to zero before each later section.
            Dim AnesthDocCount As Integer = 0
            Dim sb As New StringBuilder
            ' TBslno is wrapped in single quotes, and any embedded quote is doubled before the
            ' business layer receives it. Nothing receives a null TBslno, because it becomes an
            ' empty quoted value. The hospital code comes from the session and is trimmed.
            dtDetails = New Cylaza.Sysatro.CAS.Domain.TheaterBLL().GetAnaestAndSurgensForBookingInfo(Trim(Session("HoCode")), "'" & If(TBslno, "").Replace("'", "''") & "'")
            ' With no rows at all, the Else branch below blanks every token and hides the booking
            ' block instead of building empty tables.
            If dtDetails.Rows.Count > 0 Then


                sb.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Surgeon(s)</h2>")
                sb.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' Select is run once to test for matches before CopyToDataTable, because
                ' CopyToDataTable throws on an empty row sequence.
                If dtDetails.Select("EmpType='SR' and SurgenType='CHEIFSURG'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='SR' and SurgenType='CHEIFSURG'").CopyToDataTable
                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        ' The counter rises even when the name is DBNull. Such a row still
                        ' produces an empty numbered cell and counts toward showing the section.
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenName")) Then
                            ' StrConv with ProperCase capitalises each word, so a name stored in
                            ' upper case prints as "Jane Doe" style text.
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("SurgenName"), VbStrConv.ProperCase))
                        End If
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenType")) Then
                            ' The role label comes from GetTypeDescription. An unrecognised code
                            ' yields an empty label and prints as "()".
                            sb.AppendLine("(" + StrConv(GetTypeDescription(DtTempAnesth.Rows(DocIndex)("SurgenType")), VbStrConv.ProperCase) + ")")
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next
                End If

                ' The LIKE pattern catches every numbered assistant code, such as ASTSURG01 and
                ' ASTSURG02, in one group printed after the chief surgeons.
                If dtDetails.Select("EmpType='SR' and SurgenType like '%ASTSURG%'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='SR' and SurgenType like '%ASTSURG%'").CopyToDataTable
                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("SurgenName"), VbStrConv.ProperCase))
                        End If
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenType")) Then
                            sb.AppendLine("(" + StrConv(GetTypeDescription(DtTempAnesth.Rows(DocIndex)("SurgenType")), VbStrConv.ProperCase) + ")")
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next

                End If

                ' Guest surgeons follow the assistants, continuing the same numbering.
                If dtDetails.Select("EmpType='SR' and SurgenType like '%GUSTSURG%'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='SR' and SurgenType like '%GUSTSURG%'").CopyToDataTable

                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("SurgenName"), VbStrConv.ProperCase))
                        End If
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenType")) Then
                            sb.AppendLine("(" + StrConv(GetTypeDescription(DtTempAnesth.Rows(DocIndex)("SurgenType")), VbStrConv.ProperCase) + ")")
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next

                End If

                ' Rows whose role contains NONE are listed last, with the name only and no
                ' bracketed role label.
                If dtDetails.Select("EmpType='SR' and SurgenType like '%NONE%'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='SR' and SurgenType like '%NONE%'").CopyToDataTable
                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("SurgenName"), VbStrConv.ProperCase))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next

                End If

                sb.AppendLine("</table>")
                ' The heading and table opening are always written into sb, but they reach the
                ' output only when at least one row was counted. Otherwise the token is simply
                ' removed.
                If AnesthDocCount > 0 Then
                    _FileData = _FileData.Replace("[Surgeons]", sb.ToString)
                Else
                    _FileData = _FileData.Replace("[Surgeons]", "")
                End If
                ' Starts a fresh counter and builder, so the anaesthesiologist list numbers from 1
                ' and carries no surgeon markup.
                AnesthDocCount = 0
                sb = New StringBuilder
                sb.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Anesthesiologist(s)</h2>")
                sb.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' Matches codes containing ANAS, such as FIRSTANAS and SECONDANAS, whose labels
                ' GetTypeDescription supplies.
                If dtDetails.Select("EmpType='AN' and SurgenType like '%ANAS%'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='AN' and SurgenType like '%ANAS%'").CopyToDataTable
                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("SurgenName"), VbStrConv.ProperCase))
                        End If
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenType")) Then
                            sb.AppendLine("(" + StrConv(GetTypeDescription(DtTempAnesth.Rows(DocIndex)("SurgenType")), VbStrConv.ProperCase) + ")")
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next
                End If
                ' Anaesthesiologists with a NONE role are listed after the coded ones, name only.
                If dtDetails.Select("EmpType='AN' and SurgenType like '%NONE%'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='AN' and SurgenType like '%NONE%'").CopyToDataTable
                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("SurgenName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("SurgenName"), VbStrConv.ProperCase))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next
                End If
                sb.AppendLine("</table>")
                If AnesthDocCount > 0 Then
                    _FileData = _FileData.Replace("[Anaesthesiologist]", sb.ToString)
                Else
                    _FileData = _FileData.Replace("[Anaesthesiologist]", "")
                End If

                AnesthDocCount = 0
                sb = New StringBuilder
                sb.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Scrub Nurse(s)</h2>")
                sb.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' Nurse sections filter on EmpType alone and read NurseName rather than
                ' SurgenName.
                If dtDetails.Select("EmpType='SN'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='SN'").CopyToDataTable

                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        ' A DBNull nurse name leaves the numbered cell empty but still counts the
                        ' row.
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("NurseName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("NurseName"), VbStrConv.ProperCase))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")

                    Next

                End If


                sb.AppendLine("</table>")
                If AnesthDocCount > 0 Then
                    _FileData = _FileData.Replace("[ScrupNurses]", sb.ToString)
                Else
                    _FileData = _FileData.Replace("[ScrupNurses]", "")
                End If

                AnesthDocCount = 0
                sb = New StringBuilder
                sb.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Circulating Nurse(s)</h2>")
                sb.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' Circulating nurses follow the same pattern as scrub nurses, with their own count
                ' starting at 1.
                If dtDetails.Select("EmpType='CN'").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='CN'").CopyToDataTable

                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("NurseName")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("NurseName"), VbStrConv.ProperCase))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next
                End If

                sb.AppendLine("</table>")
                If AnesthDocCount > 0 Then
                    _FileData = _FileData.Replace("[CirculatingNurses]", sb.ToString)
                Else
                    _FileData = _FileData.Replace("[CirculatingNurses]", "")
                End If

                AnesthDocCount = 0
                sb = New StringBuilder
                sb.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Equipment(s)</h2>")
                sb.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' The OR means any row carrying an EquipmentCode is listed here, whatever its
                ' EmpType. A surgeon row with an equipment code therefore also appears as
                ' equipment.
                If dtDetails.Select("EmpType='EQ' or (EquipmentCode IS NOT NULL)").Count > 0 Then
                    DtTempAnesth = dtDetails.Select("EmpType='EQ' or (EquipmentCode IS NOT NULL)").CopyToDataTable

                    For DocIndex As Integer = 0 To DtTempAnesth.Rows.Count - 1
                        AnesthDocCount = AnesthDocCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        ' Equipment rows are labelled from the EQUIPMENTNAME column.
                        If Not IsDBNull(DtTempAnesth.Rows(DocIndex)("EQUIPMENTNAME")) Then
                            sb.AppendLine(AnesthDocCount.ToString + ". " + StrConv(DtTempAnesth.Rows(DocIndex)("EQUIPMENTNAME"), VbStrConv.ProperCase))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next
                End If
                sb.AppendLine("</table>")
                If AnesthDocCount > 0 Then
                    _FileData = _FileData.Replace("[Equipments]", sb.ToString)
                Else
                    _FileData = _FileData.Replace("[Equipments]", "")
                End If

            Else
                ' Every token is still blanked, so the printed page never shows raw bracketed
                ' placeholders for a booking with no rows.
                _FileData = _FileData.Replace("[Surgeons]", "")
                _FileData = _FileData.Replace("[Anaesthesiologist]", "")
                _FileData = _FileData.Replace("[ScrupNurses]", "")
                _FileData = _FileData.Replace("[CirculatingNurses]", "")
                _FileData = _FileData.Replace("[Equipments]", "")
                ' Sends client script that hides the element with id trBooking, the booking block
                ' that would otherwise stay empty.
                objGenFun.RunScript(Me, "$('#trBooking').css('display','none');", True)
            End If

        Catch ex As Exception
            ' Logs the method name, message and request URL. The user sees only a generic
            ' print-failed message, and _FileData keeps whatever replacements were already made.
            objGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a role code to its display label. The match ignores case, so "cheifsurg" gives "Chief
    ''' Surgeon". Any code not listed, such as ASTSURG04, returns an empty string.
    ''' </summary>
    Public Function GetTypeDescription(ByVal SurType As String) As String
        Dim TypeDesc As String = ""
        ' UCase of a null argument gives an empty string, which matches no case and returns the
        ' empty label.
        Select Case UCase(SurType)
            Case "CHEIFSURG"
                TypeDesc = "Chief Surgeon"
            Case "ASTSURG01"
                TypeDesc = "Assistant Surgeon01"
            Case "ASTSURG02"
                TypeDesc = "Assistant Surgeon02"
            Case "ASTSURG03"
                TypeDesc = "Assistant Surgeon03"
            Case "ASTSURG03"
                TypeDesc = "Assistant Surgeon03"
            Case "GUSTSURG"
                TypeDesc = "Guest Surgeon"
            Case "FIRSTANAS"
                TypeDesc = "First Anaesthesiologist"
            Case "SECONDANAS"
                TypeDesc = "Second Anaesthesiologist"
        End Select
        ' Callers apply ProperCase to this result, so "Assistant Surgeon01" prints unchanged and
        ' an empty result prints as "()".
        Return TypeDesc
    End Function
End Class
