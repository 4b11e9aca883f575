' Builds a printable operating-theatre booking status report as an HTML table and places it in the
' page's print area. The date range and theatre go to TheaterBLL for the bookings; the rows are
' grouped by theatre, and each group fetches its staff, equipment and diagnosis rows in one more
' TheaterBLL call. When the checked flag is "1", each booking row gets a second row with five
' nested lists drawn from those staff rows. The finished table is put into an HTML template file,
' which then becomes the inner HTML of PrintAreaDiv. Any exception is logged and not rethrown.
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.UI.WebControls
Imports System.Text


Partial Class Theatre_THprint
    Inherits System.Web.UI.Page


#Region " Methods "

#Region " Theatre Appointment Schedule (Date Wise) "

    ''' <summary>
    ''' fromDate and ToDate are expected as dd/MM/yyyy text, and Theatre is passed to the data layer
    ''' unchanged. Only the exact string "1" for checked adds the staff, equipment and diagnosis
    ''' detail rows. Every piece of markup goes into sb, and the page is touched only at the end, so
    ''' a failure part way leaves PrintAreaDiv as it was.
    ''' </summary>
    Public Sub THBookingStatusDetails(ByVal fromDate As String, ByVal ToDate As String, ByVal Theatre As String, ByVal checked As String)
        Dim objGenFunction As GenFunction
        Dim sb As StringBuilder
        Dim fDate As Date
        Dim tDate As Date
        Dim dtCommon As DataTable
        sb = New StringBuilder
        objGenFunction = New GenFunction

        Try
            ' Both strings are parsed with the same fixed day-first pattern, so "05/03/..." is
            ' read as day 5 of month 3. The parsed values in fDate and tDate are the range sent to
            ' the booking query.
            objGenFunction.ConvertToDate(fromDate, fDate, "dd/MM/yyyy")
            objGenFunction.ConvertToDate(ToDate, tDate, "dd/MM/yyyy")

            ' dtCommon holds one row per booking, with the TheatreDesc, TbSlno and patient and
            ' surgery columns read below.
            dtCommon = New Cylaza.Sysatro.CAS.Domain.TheaterBLL().GetOTBookingStatusMainDetails(Theatre, fDate, tDate)

            Dim myFileInfo As System.IO.FileInfo
            Dim templPath As String
            Dim sr As StreamReader
            Dim sContent As String
            Dim dvLocation As DataView
            Dim LocationDt As DataTable
            Dim bookingNumbers As String
            Dim dtAnaestAndSurgens As DataTable
            Dim dRw As DataRow
            Dim dr As DataRow()
            Dim i As Integer
            Dim dtSurgen As DataTable
            Dim cnt As Integer

            ' The header has nine columns, so every colspan='9' row below spans the full width.
            sb.AppendLine("    <table width='100%' border='0' cellspacing='1' cellpadding='5' class='RulledTable'   id='tblList' >")
            sb.AppendLine("    <thead>")
            sb.AppendLine("    <tr role='row' >")
            sb.AppendLine("    <th > Sl# </th>")
            sb.AppendLine("    <th > Date </th>")
            sb.AppendLine("    <th> Duration </th>")
            sb.AppendLine("    <th>  Patient# </th>")
            sb.AppendLine("    <th> Patient </th>")
            sb.AppendLine("    <th > Surgery </th>")
            sb.AppendLine("    <th> Anesthesia </th>")
            sb.AppendLine("    <th> Remarks </th>")

            sb.AppendLine("    <th > Surgery Type </th>")
            sb.AppendLine("   </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody >")
            ' i numbers bookings across all theatres, so the numbering runs on from one theatre
            ' group to the next and never restarts. Its final value also decides whether the
            ' empty-report row is written.
            i = 0
            Dim ctr As Integer
            ctr = 0
            Dim dv As DataView = New DataView(dtCommon)
            If Not IsNothing(dv) Then
                dvLocation = dv
                ' ToTable with distinct=True keeps one row per TheatreDesc value, in the order of
                ' first appearance. This is the list of group headings.
                LocationDt = dvLocation.ToTable(True, "TheatreDesc")

                bookingNumbers = ""
                ctr = 0

                For Each dRw In LocationDt.Rows

                    ' Single quotes are doubled so the name is a valid DataTable filter literal: a
                    ' theatre named St John's becomes 'St John''s'.
                    dr = dtCommon.Select("TheatreDesc = '" & dRw("TheatreDesc").ToString().Replace("'", "''") & "'")
                    sb.AppendLine("<tr>")
                    ' One heading row spans all nine columns before the theatre's bookings.
                    sb.AppendLine("<td  class='TAL' colspan='9'> <b>" & HtmlText(dRw("TheatreDesc")) & "</b></td>")
                    sb.AppendLine("</tr>")



                    cnt = 0
                    ' This joins the TbSlno values into a comma-separated list of quoted values,
                    ' for example 'B1','B2','B3'. The first value is written without a leading
                    ' comma only while ctr is 0, and ctr is also the loop counter in the staff
                    ' loops further down.
                    For Each dr1 As DataRow In dr
                        If ctr = 0 Then
                            bookingNumbers = "'" + dr1("TbSlno") + "'"
                            ctr = ctr + 1
                        Else
                            bookingNumbers = bookingNumbers + "," + "'" + dr1("TbSlno") + "'"
                        End If
                    Next
                    ' One call per theatre group brings back all the staff, equipment and
                    ' diagnosis rows for the listed bookings. The loops below then split them by
                    ' TB_SLNO, so the database is not queried once per booking.
                    dtAnaestAndSurgens = New Cylaza.Sysatro.CAS.Domain.TheaterBLL().GetAnaestAndSurgensForBookingInfo(Trim(Session("HoCode")), bookingNumbers)


                    ' Each booking gives one data row, followed by an optional detail row.
                    For Each dr1 As DataRow In dr
                        i = i + 1
                        sb.AppendLine("<tr>")

                        sb.AppendLine("<td width='5%'>" & i & "</td>")
                        ' The 12-hour pattern with tt means a 14:30 booking prints as 02:30 PM.
                        sb.AppendLine("<td width='5%'>" & objGenFun.GetDateString(CDate(dr1("BookDate")), "dd/MM/yyyy hh:mm tt") & "</td>")


                        ' The duration text gets the fixed suffix "Hrs" with no space, so a Hours
                        ' value of 2 prints as 2Hrs.
                        sb.AppendLine("<td width='5%'>" & HtmlText(dr1("Hours")) & "Hrs" & "</td>")
                        sb.AppendLine("<td width='5%'>" & HtmlText(dr1("PatientNo")) & "</td>")
                        ' Name, sex and age share one cell as "Name Sex/Age", and word-break lets
                        ' long names wrap inside the 20% column.
                        sb.AppendLine("<td style='white-space: normal;word-break: break-all;' width='20%'>" & HtmlText(dr1("PatientName")) & " " & HtmlText(dr1("Sex")) & "/" & HtmlText(dr1("Age")) & "</td>")

                        sb.AppendLine("<td style='white-space: normal;word-break: break-all;' width='15%'>" & HtmlText(dr1("Surgery")) & "</td>")
                        sb.AppendLine("<td style='white-space: normal;word-break: break-all;' width='15%'>" & HtmlText(dr1("AnesthesiaType")) & "</td>")
                        sb.AppendLine("<td style='white-space: normal;word-break: break-all;' width='15%'>" & HtmlText(dr1("Remarks")) & "</td>")

                        sb.AppendLine("<td style='white-space: normal;word-break: break-all;' width='15%'>" & HtmlText(dr1("SurgeryType")) & "</td>")
                        sb.AppendLine("</tr>")


                        ' The detail row is added only when the staff table exists and checked is
                        ' "1". Without it, the report holds only the one-line booking rows.
                        If Not IsNothing(dtAnaestAndSurgens) And checked = "1" Then
                            sb.AppendLine("<tr>")
                            ' The detail row holds five cells: surgeons, anaesthesiologists,
                            ' nurses and staff, equipment, and diagnosis. Each cell wraps its own
                            ' nested table.
                            sb.AppendLine("<td style='vertical-align:top;width:20%;white-space normal;word-break:break-all;'><table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                            sb.AppendLine("<tr><td class='subheads''>Surgeon(s)</td></tr>")
                            ' cnt is reset here but not between the four surgeon groups, so
                            ' numbering runs straight through them. One chief surgeon and two
                            ' assistants print as 1., 2. and 3.
                            cnt = 0

                            ' Chief surgeons are matched by the exact code CHEIFSURG. The other
                            ' surgeon groups use LIKE with wildcards, so they match any code that
                            ' contains their token.
                            If dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType='CHEIFSURG' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType='CHEIFSURG' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()

                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenName")) Then
                                        ' ProperCase turns a name such as JOHN SMITH into John
                                        ' Smith. The same number and name format repeats in every
                                        ' group below.
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("SurgenName"), VbStrConv.ProperCase)))
                                    End If
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenType")) Then
                                        ' The stored SurgenType code is passed through
                                        ' GetTypeDescription before proper-casing and is shown in
                                        ' brackets after the name.
                                        sb.AppendLine("(" & HtmlText(StrConv(GetTypeDescription(dtSurgen.Rows(ctr).Item("SurgenType")), VbStrConv.ProperCase)) & ")")
                                    End If

                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If

                            ' Assistant surgeons come next in the cell, after all chief surgeons.
                            If dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%ASTSURG%' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%ASTSURG%' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()

                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("SurgenName"), VbStrConv.ProperCase)))
                                    End If
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenType")) Then
                                        sb.AppendLine("(" & HtmlText(StrConv(GetTypeDescription(dtSurgen.Rows(ctr).Item("SurgenType")), VbStrConv.ProperCase)) & ")")
                                    End If

                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If

                            ' Guest surgeons follow, and their numbering continues from the
                            ' assistants.
                            If dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%GUSTSURG%' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%GUSTSURG%' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()


                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("SurgenName"), VbStrConv.ProperCase)))
                                    End If
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenType")) Then
                                        sb.AppendLine("(" & HtmlText(StrConv(GetTypeDescription(dtSurgen.Rows(ctr).Item("SurgenType")), VbStrConv.ProperCase)) & ")")
                                    End If

                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If

                            ' Surgeon rows with a NONE type come last and show only the name, with
                            ' no type in brackets.
                            If dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%NONE%' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%NONE%' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()

                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;' >")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("SurgenName"), VbStrConv.ProperCase)))
                                    End If

                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If


                            ' This closes the surgeons' nested table and its outer cell.
                            sb.AppendLine("</table></td>")

                            sb.AppendLine("<td  style='vertical-align:top;width:20%;white-space normal;word-break:break-all;'><table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                            sb.AppendLine("<tr><td class='subheads'>Anaesthesiologist(s)</td></tr>")
                            ' Numbering starts again at 1 for the anaesthesiologists' cell.
                            cnt = 0

                            ' Anaesthesiologists are rows with EmpType AN whose type contains
                            ' ANAS, and each is shown with its type description.
                            If dtAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%ANAS%' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%ANAS%' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()
                                cnt = 0
                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("SurgenName"), VbStrConv.ProperCase)))
                                    End If
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenType")) Then
                                        sb.AppendLine("(" & HtmlText(StrConv(GetTypeDescription(dtSurgen.Rows(ctr).Item("SurgenType")), VbStrConv.ProperCase)) & ")")
                                    End If


                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If
                            ' AN rows typed NONE carry on the numbering after the ANAS rows and
                            ' show only the name.
                            If dtAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%NONE%' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%NONE%' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()

                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("SurgenName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("SurgenName"), VbStrConv.ProperCase)))
                                    End If

                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If

                            sb.AppendLine("</table></td>")


                            ' Scrub nurses, circulating nurses and other staff share one cell,
                            ' with one running number across all three groups.
                            sb.AppendLine("<td style='vertical-align:top;width:20%;white-space normal;word-break:break-all;'><table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                            sb.AppendLine("<tr><td class='subheads'>Nurse(s)</td></tr>")
                            cnt = 0

                            ' For scrub nurses, the label is added before ProperCase, so the whole
                            ' string, label included, is proper-cased.
                            If dtAnaestAndSurgens.Select("EmpType='SN' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='SN' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()
                                cnt = 0
                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("NurseName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("NurseName") & " (Scrub Nurse)", VbStrConv.ProperCase)))
                                    End If
                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If

                            ' Circulating nurses (CN) continue the numbering after the scrub
                            ' nurses (SN).
                            If dtAnaestAndSurgens.Select("EmpType='CN' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='CN' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()

                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("NurseName")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("NurseName") & " (Circulating Nurse)", VbStrConv.ProperCase)))
                                    End If
                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If

                            ' Other staff (OT) read the OtherStaff column, not NurseName. Their
                            ' label is added after ProperCase, so only the name is recased.
                            If dtAnaestAndSurgens.Select("EmpType='OT' AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("EmpType='OT' AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()

                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("OtherStaff")) Then
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("OtherStaff"), VbStrConv.ProperCase)) & " (Other Staff)")
                                    End If
                                    sb.AppendLine("</td>")
                                    sb.AppendLine("</tr>")
                                Next
                            End If


                            sb.AppendLine("</table></td>")


                            ' The equipment cell lists items for the booking.
                            sb.AppendLine("<td  style='vertical-align:top;width:20%;white-space normal;word-break:break-all;'><table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                            sb.AppendLine("<tr><td class='subheads'>Equipment(s)</td></tr>")


                            ' A row counts as equipment if its EmpType is EQ or it has any
                            ' EquipmentCode, so an equipment code on a staff row also puts that
                            ' row here.
                            If dtAnaestAndSurgens.Select("(EmpType='EQ' or (EquipmentCode IS NOT NULL)) AND TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select("(EmpType='EQ' or (EquipmentCode IS NOT NULL))  AND TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()
                                cnt = 0
                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("EQUIPMENTNAME")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td  style='border:none !important;vertical-align:top;width:20%;white-space normal;word-break:break-all;'>")
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("EQUIPMENTNAME"), VbStrConv.ProperCase)))
                                        sb.AppendLine("</td>")
                                        sb.AppendLine("</tr>")
                                    End If


                                Next
                            End If

                            sb.AppendLine("</table></td>")

                            ' The diagnosis cell is the last of the five cells in the detail row.
                            sb.AppendLine("<td  style='vertical-align:top;width:20%;white-space normal;word-break:break-all;' style='align:top;vertical-align:top;width:20%;white-space normal;word-break:break-all;'><table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                            sb.AppendLine("<tr><td class='subheads'>Diagnosis</td></tr>")

                            ' This filter uses only the booking number, so every staff or
                            ' equipment row of the booking is checked, and only rows with an
                            ' ICC_DESC are printed.
                            If dtAnaestAndSurgens.Select(" TB_SLNO ='" + dr1("TbSlno") + "'").Count > 0 Then
                                dtSurgen = dtAnaestAndSurgens.Select(" TB_SLNO ='" + dr1("TbSlno") + "'").CopyToDataTable()
                                cnt = 0
                                For ctr = 0 To dtSurgen.Rows.Count - 1
                                    cnt = cnt + 1
                                    If Not IsDBNull(dtSurgen.Rows(ctr).Item("ICC_DESC")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td  style='border:none !important;vertical-align:top;white-space normal;word-break:break-all;'>")
                                        ' The level and type are added only when present, giving
                                        ' "Desc", "Desc - Level", "Desc - Type" or "Desc - Level -
                                        ' Type", each part proper-cased.
                                        sb.AppendLine(cnt.ToString() & ". " & HtmlText(StrConv(dtSurgen.Rows(ctr).Item("ICC_DESC"), VbStrConv.ProperCase) & If(IsDBNull(dtSurgen.Rows(ctr).Item("DIAGLEVEL")), "", " - " & StrConv(dtSurgen.Rows(ctr).Item("DIAGLEVEL"), VbStrConv.ProperCase)) & _
                                                        If(IsDBNull(dtSurgen.Rows(ctr).Item("DIAGTYPE")), "", " - " & StrConv(dtSurgen.Rows(ctr).Item("DIAGTYPE"), VbStrConv.ProperCase))))
                                        sb.AppendLine("</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                Next
                            End If
                            sb.AppendLine("</table></td>")
                            ' This closes the detail row that began before the surgeons' cell.
                            sb.AppendLine("</tr>")

                        End If

                    Next

                Next
            End If

            ' i stays 0 when no theatre group produced a booking, so an empty result still shows a
            ' full-width notice row in place of a blank table body.
            If i = 0 Then
                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='9' style='text-align:center'>No Booking Status Report !</td>")
                sb.AppendLine("</tr>")
            End If
            sb.AppendLine("  </tbody></table>")
            sContent = ""


            ' The template is read from the html folder under the application root.
            templPath = Server.MapPath("~") + "/html/"
            myFileInfo = New FileInfo(templPath + "OTBookingStatus.htm")
            sr = myFileInfo.OpenText()
            ' The template text is HTML-decoded before use, so encoded entities in the file become
            ' literal markup.
            sContent = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            ' HospitalInformationIncReport receives the template text with the flag "P" before the
            ' booking table is inserted.
            HospitalInformationIncReport(sContent, "P")


            ' The whole table replaces the [OTData] marker. If the template has no marker, the
            ' table does not appear.
            sContent = sContent.Replace("[OTData]", sb.ToString)


            ' PrintAreaDiv is set only after every step above has succeeded.
            PrintAreaDiv.InnerHtml = sContent
        Catch ex As Exception
            ' The log line records the method name, the exception message and the raw request URL,
            ' and the exception object itself is passed along as well.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region


#End Region

End Class
