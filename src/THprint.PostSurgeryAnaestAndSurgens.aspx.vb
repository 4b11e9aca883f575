' Fills a theatre print template held in a string by replacing bracketed tokens such as
' [SSurgeons] and [SProcedures] with HTML tables, and builds a separate insurance summary snippet.
' FillPostSurgeryAnaestAndSurgens loads one staff table for the booking through TheaterBLL, then
' uses DataTable.Select with EmpType and SurgenType filters to write one numbered section each for
' surgeons, anaesthesiologists, scrub nurses, circulating nurses, other staff and equipment. The
' procedures section comes from a second query. Each section replaces its token with the built
' table if it emitted any row, or with an empty string if it did not. getInsuranceIfExists reads
' the insurance serial from the surgery entry, then looks up insurance, policy and TPA details,
' returning HTML or an empty string. Both methods read Session("HoCode"), so both need a live
' session.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Data.Odbc
Imports System.Data.Common
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Partial Class Theatre_THprint
    Inherits System.Web.UI.Page

#Region "Start Common Fields"
#End Region


#Region "Methods"

    'Start Fill Post Surgery Anaest And Surgens
    Public Sub FillPostSurgeryAnaestAndSurgens(ByRef _FileData As String, ByVal TBslno As String)
        ' Any exception is logged and reported to the client, and processing stops there. Tokens
        ' that were not yet replaced stay in _FileData unchanged, because the caller's string is
        ' only ever reassigned one section at a time.
        Try
            Dim dtPostSurgeryAnaestAndSurgens As DataTable
            ' One working table is reused for every filtered group and later for the procedure
            ' query, so each section overwrites the previous contents before it reads them.
            Dim dtCheifSurgAnds As New DataTable
            ' The running row number printed before each name. In the surgeon section it is not
            ' reset between the chief, assistant, guest and none groups, so numbering continues
            ' across them. It also decides whether a section is emitted at all.
            Dim intloopcounter As Integer
            intloopcounter = 0
            Dim PostSurgeryAnaestAndSurgensStringbuild As New StringBuilder

            ' Staff rows are fetched by the trimmed hospital code from the session and the booking
            ' serial. Every later section except procedures filters this one table in memory
            ' instead of querying again.
            dtPostSurgeryAnaestAndSurgens = New TheaterBLL().GetPostSurgeryAnaestAndSurgens(Trim(Session("HoCode")), TBslno)
            ' When no staff rows exist, the else branch blanks every token, including
            ' [SurgeryHead]. In that case the procedures table is not built, even if procedures
            ' exist for the booking.
            If dtPostSurgeryAnaestAndSurgens.Rows.Count > 0 Then
                ' The [SurgeryHead] token gets its "Surgery" caption only when there are staff
                ' rows. Otherwise the else branch clears it.
                _FileData = _FileData.Replace("[SurgeryHead]", "Surgery")

                ' Heading and table opening are written up front. They are thrown away with the
                ' builder if the section ends with a count of zero.
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Surgeon(s)</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")

                'Start Chief Surgeon Surgeon
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType='CHEIFSURG'").Count > 0 Then
                    ' The guard above is required because CopyToDataTable throws when the selected
                    ' row array is empty. The filter is evaluated twice: once for the count and
                    ' once for the copy.
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType='CHEIFSURG'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        ' The counter goes up before the name check. A row whose name is null
                        ' still uses a number and still produces an empty table row. For example,
                        ' with three rows where the second name is null, the output reads "1.", an
                        ' empty cell, then "3.".
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenName")) Then
                            ' Names are proper-cased first and then HTML-encoded, so markup in
                            ' stored data is shown as text. A stored "ABC DEF" prints as "1. Abc
                            ' Def".
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("SurgenName"), VbStrConv.ProperCase))
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenType")) Then
                                ' The type description is appended straight after the name with no
                                ' space, inside parentheses. It is also proper-cased and encoded,
                                ' and it is produced by GetTypeDescription from the raw SurgenType
                                ' value.
                                Surgen = Surgen + "(" + HttpUtility.HtmlEncode(StrConv(GetTypeDescription(dtCheifSurgAnds.Rows(i).Item("SurgenType")), VbStrConv.ProperCase)) + ")"
                            End If
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE")) Then
                                ' The flag is trimmed and upper-cased before comparison, so " y"
                                ' and "Y" both count as set. Any other value, or a null, leaves
                                ' the suffix off.
                                If UCase(Trim(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE"))) = "Y" Then
                                    ' The sternal closure suffix also needs FixSternalVisiblity to
                                    ' return True. All three conditions must hold before the text
                                    ' is added.
                                    If FixSternalVisiblity() Then
                                        ' This suffix is a fixed literal, so it is not encoded. It
                                        ' goes after the type description, for example "1. Abc
                                        ' Def(Type) - Sternal Closure".
                                        Surgen = Surgen + " - " & "Sternal Closure"
                                    End If
                                End If
                            End If
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                'End Chief Surgeon Surgeon

                'Start Assistance Surgeon
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%ASTSURG%'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%ASTSURG%'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenName")) Then
                            ' The numbering continues from the chief surgeon rows. With two chief
                            ' surgeons, the first assistant prints as "3.".
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("SurgenName"), VbStrConv.ProperCase))
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenType")) Then
                                Surgen = Surgen + "(" + HttpUtility.HtmlEncode(StrConv(GetTypeDescription(dtCheifSurgAnds.Rows(i).Item("SurgenType")), VbStrConv.ProperCase)) + ")"
                            End If
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE")) Then
                                If UCase(Trim(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE"))) = "Y" Then
                                    If FixSternalVisiblity() Then
                                        Surgen = Surgen + " - " & "Sternal Closure"
                                    End If
                                End If
                            End If
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                'End Assistance Surgeon

                'Start Guest Surgeon
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%GUSTSURG%'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%GUSTSURG%'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenName")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("SurgenName"), VbStrConv.ProperCase))
                            ' For guest rows the sternal closure suffix comes straight after the
                            ' name, because the type description is written later as a separate
                            ' line.
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE")) Then
                                If UCase(Trim(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE"))) = "Y" Then
                                    If FixSternalVisiblity() Then
                                        Surgen = Surgen + " - " & "Sternal Closure"
                                    End If
                                End If
                            End If
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        ' This runs outside the name check, so a guest row with a null name still
                        ' shows its type in parentheses under its number slot.
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenType")) Then
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine("(" + HttpUtility.HtmlEncode(StrConv(GetTypeDescription(dtCheifSurgAnds.Rows(i).Item("SurgenType")), VbStrConv.ProperCase)) + ")")
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                'End Guest Surgeon 

                'Start None Type
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%NONE%'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='SR' and SurgenType like '%NONE%'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenName")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("SurgenName"), VbStrConv.ProperCase))
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE")) Then
                                If UCase(Trim(dtCheifSurgAnds.Rows(i).Item("SRC_STERNALCLOSURE"))) = "Y" Then
                                    If FixSternalVisiblity() Then
                                        Surgen = Surgen + " - " & "Sternal Closure"
                                    End If
                                End If
                            End If
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                'End None Type

                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                ' Section output depends only on the counter, so the heading and table appear
                ' whenever at least one row matched the filters, even if every name in them was
                ' null.
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SSurgeons]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SSurgeons]", "")
                End If

                'Start Anesthesiologist
                intloopcounter = 0
                PostSurgeryAnaestAndSurgensStringbuild = New System.Text.StringBuilder

                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Anesthesiologist(s)</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                'Start Main Anes Type
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%ANAS%'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%ANAS%'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenName")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("SurgenName"), VbStrConv.ProperCase))
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        ' As with guest surgeons, the type description is written as its own line
                        ' and is written even when the name is null.
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenType")) Then
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine("(" + HttpUtility.HtmlEncode(StrConv(GetTypeDescription(dtCheifSurgAnds.Rows(i).Item("SurgenType")), VbStrConv.ProperCase)) + ")")
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                'End Main Anes Type

                'Start None Type
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%NONE%'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='AN' and SurgenType like '%NONE%'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SurgenName")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("SurgenName"), VbStrConv.ProperCase))
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                'End None Type

                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SAnaesthesiologist]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SAnaesthesiologist]", "")
                End If
                'End Anesthesiologist

                'Start Scrub Nurse
                intloopcounter = 0
                PostSurgeryAnaestAndSurgensStringbuild = New System.Text.StringBuilder
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Scrub Nurse(s)</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' Scrub nurses are selected by EmpType alone, and their names come from the
                ' NurseName column instead of SurgenName.
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='SN'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='SN'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        ' A null nurse name leaves an empty numbered row, just as in the surgeon
                        ' sections.
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("NurseName")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("NurseName"), VbStrConv.ProperCase))
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SScrupNurses]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SScrupNurses]", "")
                End If
                'End Scrub Nurse

                'Start Circulating Nurse
                intloopcounter = 0
                PostSurgeryAnaestAndSurgensStringbuild = New System.Text.StringBuilder
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Circulating Nurse(s)</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                ' Circulating nurses use the same NurseName column, filtered by EmpType CN, and
                ' are numbered from 1 again.
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='CN'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='CN'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("NurseName")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("NurseName"), VbStrConv.ProperCase))
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SCirculatingNurses]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SCirculatingNurses]", "")
                End If
                'End Circulating Nurse

                'Start OtherStaff
                intloopcounter = 0
                PostSurgeryAnaestAndSurgensStringbuild = New System.Text.StringBuilder
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Other Staff</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")

                ' Other staff rows take their display text from the OtherStaff column.
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='OT'").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='OT'").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("OtherStaff")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("OtherStaff"), VbStrConv.ProperCase))
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If

                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SOtherStaff]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SOtherStaff]", "")
                End If
                'End OtherStaff

                'Start Procedure
                intloopcounter = 0
                ' The procedure table has a five-column header. Every data row below must write
                ' exactly five cells to stay aligned: serial, procedure, Qty, HRs and Insurance.
                PostSurgeryAnaestAndSurgensStringbuild = New System.Text.StringBuilder

                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Procedure(s)</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("Sl No")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("Procedure")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("Qty")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("HRs")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("Insurance")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</th>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                ' Procedures come from a separate query keyed only by the trimmed booking serial,
                ' without the hospital code used by the staff query.
                dtCheifSurgAnds = New TheaterBLL().GetProcedureDetailsForBookingInfo(Trim(TBslno))
                ' With no procedure rows the counter stays 0, so the header-only table is
                ' discarded and [SProcedures] is blanked.
                If dtCheifSurgAnds.Rows.Count > 0 Then
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td>")
                        ' The serial number column is the counter itself, so it always runs 1, 2,
                        ' 3 with no gaps.
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine(intloopcounter.ToString)
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td>")
                        ' A null description leaves the procedure cell empty, but the cell is
                        ' still written so the columns stay aligned.
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("PDC_DESC")) Then
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("PDC_DESC"), VbStrConv.ProperCase)))
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("SRN_QTY")) Then
                            ' PDC_HOUR decides which column gets the quantity. For example,
                            ' SRN_QTY 3 with PDC_HOUR "Y" gives an empty Qty cell and 3 under HRs,
                            ' while any other PDC_HOUR puts 3 under Qty. This comparison is not
                            ' trimmed or upper-cased.
                            If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("PDC_HOUR")) AndAlso dtCheifSurgAnds.Rows(i).Item("PDC_HOUR") = "Y" Then
                                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td></td><td>")
                                PostSurgeryAnaestAndSurgensStringbuild.AppendLine(HttpUtility.HtmlEncode(CStr(dtCheifSurgAnds.Rows(i).Item("SRN_QTY"))))
                                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                            Else
                                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td>")
                                PostSurgeryAnaestAndSurgensStringbuild.AppendLine(HttpUtility.HtmlEncode(CStr(dtCheifSurgAnds.Rows(i).Item("SRN_QTY"))))
                                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td><td></td>")
                            End If
                        Else
                            ' With no quantity, both the Qty and HRs cells are written empty to
                            ' keep the five-column layout.
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td></td><td></td>")
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td>")
                        ' The insurance scheme fills the last column and is proper-cased and
                        ' encoded like the other text.
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("RPC_SCHEME")) Then
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("RPC_SCHEME"), VbStrConv.ProperCase)))
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SProcedures]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SProcedures]", "")
                End If
                'End Procedure

                'Start Equipments
                intloopcounter = 0
                PostSurgeryAnaestAndSurgensStringbuild = New System.Text.StringBuilder
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Equipment(s)</h2>")
                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")

                ' The OR filter picks up rows typed EQ and also any row with a non-null
                ' EquipmentCode, whatever its EmpType. So a staff row carrying an equipment code
                ' is listed here as well as in its own staff section.
                If dtPostSurgeryAnaestAndSurgens.Select("EmpType='EQ' or (EquipmentCode IS NOT NULL)").Count > 0 Then
                    dtCheifSurgAnds = dtPostSurgeryAnaestAndSurgens.Select("EmpType='EQ' or (EquipmentCode IS NOT NULL)").CopyToDataTable()
                    For i As Integer = 0 To dtCheifSurgAnds.Rows.Count - 1
                        intloopcounter = intloopcounter + 1
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<tr>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("<td  style='border:none !important;' colspan='6'>")
                        ' Equipment rows display EQUIPMENTNAME. A null name leaves a numbered
                        ' empty row.
                        If Not IsDBNull(dtCheifSurgAnds.Rows(i).Item("EQUIPMENTNAME")) Then
                            Dim Surgen As String = intloopcounter.ToString + ". " + HttpUtility.HtmlEncode(StrConv(dtCheifSurgAnds.Rows(i).Item("EQUIPMENTNAME"), VbStrConv.ProperCase))
                            PostSurgeryAnaestAndSurgensStringbuild.AppendLine(Surgen)
                        End If
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</td>")
                        PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</tr>")
                    Next
                End If

                PostSurgeryAnaestAndSurgensStringbuild.AppendLine("</table>")
                ' Equipment is the last section. After this point every section token, including
                ' [SurgeryHead], has been replaced on the success path.
                If intloopcounter > 0 Then
                    _FileData = _FileData.Replace("[SEquipments]", PostSurgeryAnaestAndSurgensStringbuild.ToString())
                Else
                    _FileData = _FileData.Replace("[SEquipments]", "")
                End If
                'End Equipments

            Else
                ' With no staff rows, every token this method owns is blanked so the printed
                ' template shows no placeholders or empty headings.
                _FileData = _FileData.Replace("[SSurgeons]", "")
                _FileData = _FileData.Replace("[SAnaesthesiologist]", "")
                _FileData = _FileData.Replace("[SScrupNurses]", "")
                _FileData = _FileData.Replace("[SCirculatingNurses]", "")
                _FileData = _FileData.Replace("[SEquipments]", "")
                _FileData = _FileData.Replace("[SOtherStaff]", "")
                _FileData = _FileData.Replace("[SProcedures]", "")
                _FileData = _FileData.Replace("[SurgeryHead]", "")
            End If
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, so a failure can be traced to the booking page that asked for it.
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' A client-side error popup is registered on this page. The caller still receives
            ' whatever partially filled _FileData existed when the exception occurred.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub
    'End Fill Post Surgery Anaest And Surgens

    Public Function getInsuranceIfExists(ByVal TBslno As String)
        ' Has no declared return type, so it returns Object, although the value is always the
        ' string built below. It is empty unless a surgery entry with an insurance serial and a
        ' matching insurance row is found.
        Dim dtGetDetl As New Data.DataTable
        Dim objTheaterBLL As New TheaterBLL
        Dim IpNum As String = ""
        ' The inpatient number comes from the IpNo request value. It stays empty when that value
        ' is missing or blank, and it is trimmed when passed to the insurance lookup.
        If Request("IpNo") <> "" Then
            IpNum = Request("IpNo")
        End If
        Dim Ins_Str As String = ""
        ' The surgery entry is looked up by booking serial and the session hospital code, with an
        ' empty third argument and the character 'N' as the fourth.
        dtGetDetl = objTheaterBLL.GetSurgeoryEntryMastreDetails(TBslno, Session("HoCode"), "", "N"c)
        ' Only the first returned row is used. A missing row or a null INS_SLNO ends the method
        ' with an empty string.
        If dtGetDetl.Rows.Count > 0 AndAlso Not IsDBNull(dtGetDetl.Rows(0)("INS_SLNO")) Then
            Dim insslno As Object = If(IsDBNull(dtGetDetl.Rows(0)("INS_SLNO")), "", dtGetDetl.Rows(0)("INS_SLNO"))
            Dim dtGetInst As New Data.DataTable
            ' The insurance lookup combines the serial from the surgery entry with the hospital
            ' code and the trimmed inpatient number. Only its first row is read below.
            dtGetInst = objTheaterBLL.GetInsuranceDetails(insslno, Session("HoCode"), IpNum.Trim)
            If dtGetInst.Rows.Count > 0 Then
                ' The insurance name and policy are proper-cased and encoded separately, with the
                ' policy in parentheses on the next line. A null value for either becomes an empty
                ' string rather than an error.
                Ins_Str = Ins_Str & "<b></b><span  style='color:#000;'>" & HttpUtility.HtmlEncode(If(IsDBNull(dtGetInst.Rows(0)("insurance")), "", StrConv(dtGetInst.Rows(0)("insurance"), VbStrConv.ProperCase))) & "<br />(" & HttpUtility.HtmlEncode(If(IsDBNull(dtGetInst.Rows(0)("policy")), "", StrConv(dtGetInst.Rows(0)("policy"), VbStrConv.ProperCase))) & ")</span> "
                ' The policy number line is always written when an insurance row exists. A null
                ' INS_POLICYNO gives an empty span after the label.
                Ins_Str &= "<b><br/>Policy No : </b><span style='color:#000;'>" & HttpUtility.HtmlEncode(CStr(If(IsDBNull(dtGetInst.Rows(0)("INS_POLICYNO")), "", dtGetInst.Rows(0)("INS_POLICYNO")))) & "</span>"
                ' The TPA line is added only when a TPA value is present, so an insurance without
                ' one produces two lines instead of three.
                If Not IsDBNull(dtGetInst.Rows(0)("TPA")) Then
                    Ins_Str &= "<b><br/>TPA : </b><span style='color:#000;'>" & HttpUtility.HtmlEncode(CStr(If(IsDBNull(dtGetInst.Rows(0)("TPA")), "", dtGetInst.Rows(0)("TPA")))) & "</span>"
                End If
            End If
        End If
        ' Returns an empty string when any lookup step found nothing. Otherwise it returns the
        ' HTML built above, ready to insert into the print template.
        Return Ins_Str.ToString
    End Function

#End Region

End Class
