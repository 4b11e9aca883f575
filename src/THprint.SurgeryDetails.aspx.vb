' Builds the surgery section of a theatre booking printout as HTML and writes it into a template
' string that the caller passes by reference. FillSurgeryDetails reads the booking row, its
' surgery rows, other booking info, master data and payment types through TheaterBLL. It assembles
' a six-column details table and puts it in place of "[SurgeryDetails]". It then reads the time
' path for the same serial number and puts a stage table in place of "[TimeWiseStatusDetails]".
' Any exception is logged and a client-side error script is registered. Replacements already made
' stay in the caller's string, because the parameter is ByRef.
#Region "Imports"
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Security
Imports System.IO
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Drawing
Imports System.Text
#End Region
Partial Class Theatre_THprint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Works on the caller's template in place through the ByRef parameter. The first placeholder
    ''' is always handled before the second. If no booking row is found, the details placeholder is
    ''' emptied, but the time path section is still built.
    ''' </summary>
    Public Sub FillSurgeryDetails(ByRef _FileData As String, ByVal TBslno As String)
        Try
            Dim strDesc As String
            Dim _tableT As DataTable
            Dim _tableO As DataTable
            Dim sbDetails As New StringBuilder()
            ' Builds a filter fragment for GetBookingList. The serial is trimmed and each single
            ' quote is doubled, so an input of " AB'1 " becomes THEATBOOK.TB_SLNO='AB''1' and .
            ' The fragment ends in " and ", which the receiving method is expected to extend.
            strDesc = "  THEATBOOK.TB_SLNO='" & Trim(TBslno).Replace("'", "''") & "' and "
            ' Only the first row of this result is read below, together with the hospital code
            ' taken from Session("HoCode").
            _tableT = New TheaterBLL().GetBookingList(Date.MinValue, Date.MinValue, strDesc, Trim(Session("HoCode")))
            ' This table supplies only the room category (RCC_DESC), read from its first row when
            ' it has one.
            _tableO = New TheaterBLL().GetOtherBookingInfoDetails(Trim(TBslno))
            ' The details table uses a six-column grid: label, value, spacer, label, value,
            ' spacer. Single-value rows span the last five cells with colspan='5'.
            If (_tableT.Rows.Count > 0) Then
                sbDetails.AppendLine("<table style='width: 100%;margin-top: -14px;' cellspacing='0' class='CommonTable'>")
                sbDetails.AppendLine("<tr>")
                sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                sbDetails.AppendLine("Type</td>")
                sbDetails.AppendLine("<td style='border-right: 1px solid #e5e5e5;border-top: 0px solid #e5e5e5;font-weight: 600;'>")
                If Not IsDBNull(_tableT.Rows(0).Item("SurgeryType")) Then
                    ' ProperCase capitalises each word, so "MAJOR CASE" prints as "Major Case". A
                    ' null value leaves the cell empty.
                    sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("SurgeryType"), VbStrConv.ProperCase))
                End If
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                sbDetails.AppendLine("Time</td>")
                sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;font-weight: 600;'>")
                If Not IsDBNull(_tableT.Rows(0).Item("ScheduledTime")) Then
                    ' Booking times are formatted without seconds, in a 12-hour clock with an
                    ' AM/PM marker. The time path further down adds seconds.
                    sbDetails.AppendLine(objGenFun.GetDateString(_tableT.Rows(0).Item("ScheduledTime"), "dd/MM/yyyy hh:mm tt"))
                End If
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>")
                sbDetails.AppendLine("</td>")

                sbDetails.AppendLine("</tr>")
                sbDetails.AppendLine("<tr>")
                sbDetails.AppendLine("<td>")
                sbDetails.AppendLine("Booking Time</td>")
                sbDetails.AppendLine("<td style='font-weight: 600;' colspan='5'>")
                If Not IsDBNull(_tableT.Rows(0).Item("BookedDate")) Then
                    sbDetails.AppendLine(objGenFun.GetDateString(_tableT.Rows(0).Item("BookedDate"), "dd/MM/yyyy hh:mm tt"))
                End If
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("</tr>")
                ' 1-based serial number shown in the first column of the multi-surgery table.
                Dim count As Integer = 0
                Dim sbSurgery As New StringBuilder()
                ' The serial is passed as a quoted literal with embedded quotes doubled. Each
                ' returned row is shown as one surgery line when there is more than one.
                Dim _tableMul As DataTable = New TheaterBLL().GetBookingDetailsWithTbslno_Multiple("'" & Replace(TBslno, "'", "''") & "'", Session("HoCode"))
                Dim tblmedcation As New DataTable()
                ' CopyToDataTable throws when the filter matches no rows, so the match count is
                ' checked first. Without a match the table stays empty and the anticoagulant row
                ' is left out.
                If _tableMul.Select("Prc_Anticoagmedication='Y'", "").Length > 0 Then

                    tblmedcation = _tableMul.Select("Prc_Anticoagmedication='Y'", "").CopyToDataTable
                End If

                ' Only the first flagged surgery row is shown, even when several rows carry the
                ' flag.
                If (tblmedcation.Rows.Count > 0) Then
                    If tblmedcation.Rows(0).Item("Prc_Anticoagmedication") = "Y" Then
                        sbDetails.AppendLine("<tr>")
                        sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>Anticoagulant : Yes")
                        sbDetails.AppendLine("</td>")
                        sbDetails.AppendLine("<td colspan='3' style='border-top: 0px solid #e5e5e5;'>" & "Medicine : " & If(IsDBNull(tblmedcation.Rows(0).Item("Prc_Medicines")), "", HttpUtility.HtmlEncode(tblmedcation.Rows(0).Item("Prc_Medicines").ToString())))
                        sbDetails.AppendLine("</td>")

                        ' A null stop-days value still prints the " days" suffix, giving "Stop
                        ' medicine before surgery :  days".
                        sbDetails.AppendLine("<td style='border-top: 0px solid #e5e5e5;'>Stop medicine before surgery : " & If(IsDBNull(tblmedcation.Rows(0).Item("Prn_Stopmedicinedays")), "", HttpUtility.HtmlEncode(tblmedcation.Rows(0).Item("Prn_Stopmedicinedays").ToString())) & " days")
                        sbDetails.AppendLine("</td>")
                        sbDetails.AppendLine("</tr>")
                    End If

                End If


                ' With two or more surgery rows, a nested table lists each one. With zero or one
                ' row, the single-surgery fields from the booking row are used instead.
                If (_tableMul.Rows.Count > 1) Then
                    sbSurgery.AppendLine("<table style='width:70%;'>")
                    sbSurgery.AppendLine("<tr>")
                    sbSurgery.AppendLine("<td>Sl#</td>")
                    sbSurgery.AppendLine("<td>Requested Surgery</td>")
                    sbSurgery.AppendLine("<td>Booked Surgery</td>")
                    sbSurgery.AppendLine("<td>Duration</td>")
                    sbSurgery.AppendLine("</tr>")
                    Dim rowid As Integer

                    ' Walks every surgery row in table order. count supplies the Sl# shown, so the
                    ' rows read 1, 2, 3 and so on.
                    For rowid = 0 To _tableMul.Rows.Count - 1
                        count += 1
                        sbSurgery.AppendLine("<tr>")
                        sbSurgery.AppendLine("<td>" & count)
                        sbSurgery.AppendLine("</td>")
                        sbSurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;color:#f44336'>")
                        ' The requested name is shown in red and the booked name (column
                        ' SugeryName) beside it in normal colour, so the two can be compared.
                        If Not IsDBNull(_tableMul.Rows(rowid).Item("PRC_SURGERYNAME")) Then
                            sbSurgery.AppendLine(HttpUtility.HtmlEncode(StrConv(_tableMul.Rows(rowid).Item("PRC_SURGERYNAME"), VbStrConv.ProperCase)))
                        End If
                        sbSurgery.AppendLine("</td>")
                        sbSurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                        If Not IsDBNull(_tableMul.Rows(rowid).Item("SugeryName")) Then
                            sbSurgery.AppendLine(StrConv(_tableMul.Rows(rowid).Item("SugeryName"), VbStrConv.ProperCase))
                        End If
                        sbSurgery.AppendLine("</td>")
                        sbSurgery.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                        If Not IsDBNull(_tableMul.Rows(rowid).Item("Duration")) Then
                            ' StrConv turns a numeric duration into its string form. Each row
                            ' shows its own duration, so the overall Surgery Duration cell below
                            ' is left out in this case.
                            sbSurgery.AppendLine(StrConv(_tableMul.Rows(rowid).Item("Duration"), VbStrConv.ProperCase))
                        End If
                        sbSurgery.AppendLine("</td>")
                        sbSurgery.AppendLine("</tr>")
                    Next
                    sbSurgery.AppendLine("</table>")
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Surgery</td>")
                    sbDetails.AppendLine("<td colspan='5'>")
                    ' The nested surgery table sits inside one cell that spans the five value
                    ' columns of the outer grid.
                    sbDetails.AppendLine("" & sbSurgery.ToString & "</td>")
                    sbDetails.AppendLine("</tr>")
                Else
                    ' In the single-surgery case, the requested surgery comes from the booking
                    ' row's free text. The row is omitted when that text is null.
                    If Not IsDBNull(_tableT.Rows(0).Item("SurgeryFreeText")) Then
                        sbDetails.AppendLine("<tr>")
                        sbDetails.AppendLine("<td>")
                        sbDetails.AppendLine("Requested Surgery</td>")
                        sbDetails.AppendLine("<td style='font-weight: 600;color:#f44336;' colspan='5'>")
                        sbDetails.AppendLine(HttpUtility.HtmlEncode(StrConv(_tableT.Rows(0).Item("SurgeryFreeText"), VbStrConv.ProperCase)))
                        sbDetails.AppendLine("</td>")
                        sbDetails.AppendLine("</tr>")
                    End If
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Surgery</td>")
                    sbDetails.AppendLine("<td style='font-weight: 600;' colspan='5'>")
                    Dim sname As String
                    ' A non-empty result from GetMultipleSurName takes priority over the booking
                    ' row's Surgery column. In VB a Nothing result also compares equal to "", so
                    ' it falls back the same way.
                    sname = New TheaterBLL().GetMultipleSurName(_tableT.Rows(0).Item("tb_slno").ToString())
                    If (sname <> "") Then
                        sbDetails.AppendLine(StrConv(sname, VbStrConv.ProperCase))
                    Else
                        If Not IsDBNull(_tableT.Rows(0).Item("Surgery")) Then
                            sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("Surgery"), VbStrConv.ProperCase))
                        End If
                    End If

                    sbDetails.AppendLine("</td>")

                    sbDetails.AppendLine("</tr>")
                End If
                sbDetails.AppendLine("<tr>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("Requested on</td>")
                sbDetails.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                ' A null request date prints "No request" rather than an empty cell.
                If Not IsDBNull(_tableT.Rows(0).Item("ReqDate")) Then
                    sbDetails.AppendLine(objGenFun.GetDateString(_tableT.Rows(0).Item("ReqDate"), "dd/MM/yyyy hh:mm tt"))
                Else
                    sbDetails.AppendLine("No request")
                End If


                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("Requested by</td>")
                sbDetails.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                If Not IsDBNull(_tableT.Rows(0).Item("Surgon")) Then
                    sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("Surgon"), VbStrConv.ProperCase))
                End If
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("</tr>")
                ' ToString on DBNull yields "", so a null value and text made only of whitespace
                ' both skip this row.
                If Not _tableT.Rows(0).Item("PreOperativeInstruct").ToString().Trim() = "" Then
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Pre Operative Instructions</td>")
                    sbDetails.AppendLine("<td colspan='5' style='font-weight: 600;'>")
                    ' The text is encoded before the line breaks are inserted, so the added <br />
                    ' tags are not escaped. CRLF pairs are replaced first so that each pair
                    ' becomes one break. With that order, "a" CRLF "b" LF "c" becomes "a<br />b<br
                    ' />c".
                    sbDetails.AppendLine(HttpUtility.HtmlEncode(_tableT.Rows(0).Item("PreOperativeInstruct").ToString()).Replace(vbNewLine, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If



                ' Opens the row for duration and room category, which is closed after the room
                ' category cell.
                sbDetails.AppendLine("<tr>")

                ' The serial taken from the booking row is reused as the key for the duration and
                ' request lookups.
                Dim objTbSlNo As Object = _tableT.Rows(0).Item("TB_SLNO")

                ' Each value starts empty, so its cell prints blank when a lookup below finds
                ' nothing.
                Dim Duration As String = ""
                Dim StrAnsType As String = ""
                Dim Remarks As String = ""
                Dim StrPayType As String = ""
                Dim PayType_Desc As String = ""
                Dim StrReqNo As String = ""
                ' Only the first row is used, for the duration, the request number (SR_SLNO) and
                ' the remarks.
                Dim tblDuration As DataTable = New TheaterBLL().GetBookingDetailsWithTbslno("'" & objTbSlNo & "'", Session("HoCode"), "", "", "")
                If (tblDuration.Rows.Count > 0) Then
                    ' ToString on DBNull gives "", so a missing duration prints as " hrs".
                    Duration = tblDuration.Rows(0).Item("Duration").ToString()
                    If Not IsDBNull(tblDuration.Rows(0).Item("SR_SLNO")) Then
                        StrReqNo = tblDuration.Rows(0).Item("SR_SLNO")
                    Else
                        StrReqNo = ""
                    End If

                    If Not IsDBNull(tblDuration.Rows(0).Item("Remarks")) Then
                        Remarks = tblDuration.Rows(0).Item("Remarks")
                    Else
                        Remarks = ""
                    End If
                    Dim DT_AnsType As DataTable
                    ' Master data is looked up by the booking row's patient number and the request
                    ' number. Its rows are then matched on ReqNo.
                    DT_AnsType = New TheaterBLL().GetMasterData("", _tableT.Rows(0).Item("PATIENTNO"), "", "", StrReqNo)
                    ' The anaesthesia and payment values are read only when a request number is
                    ' present and master data came back. Otherwise both stay empty.
                    If (DT_AnsType.Rows.Count > 0 AndAlso StrReqNo.Trim.Length > 0) Then

                        If Not IsDBNull(DT_AnsType.Select("[ReqNo]='" & StrReqNo & "'")(0).Item("PaymentType")) Then
                            StrPayType = DT_AnsType.Select("[ReqNo]='" & StrReqNo & "'")(0).Item("PaymentType")
                        Else
                            StrPayType = ""
                        End If
                        If Not IsDBNull(DT_AnsType.Select("[ReqNo]='" & StrReqNo & "'")(0).Item("AnsType")) Then
                            StrAnsType = DT_AnsType.Select("[ReqNo]='" & StrReqNo & "'")(0).Item("AnsType")
                        Else
                            StrAnsType = ""
                        End If
                    End If
                    ' Turns the payment type code into its description by matching SP_PTCODE in
                    ' the payment type list. An unmatched code leaves the Payment Type cell blank.
                    If (StrPayType <> "") Then
                        Dim ROWS As DataRow() = New TheaterBLL().GetSurgeryPaymentTypes().Select("[SP_PTCODE]='" & StrPayType & "'")
                        If (ROWS.Count > 0) Then
                            PayType_Desc = ROWS(0).Item("SPC_DESC")
                        End If
                    End If
                End If

                ' With fewer than two surgery rows, one overall duration is shown. For example, a
                ' Duration of "2" prints "2 hrs".
                If (_tableMul.Rows.Count < 2) Then
                    sbDetails.AppendLine("<td style=''>")
                    sbDetails.AppendLine("Surgery Duration</td>")
                    sbDetails.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                    sbDetails.AppendLine(Duration + " " + "hrs")
                    sbDetails.AppendLine("</td>")
                Else
                    ' Two empty cells keep the six-column grid aligned when the duration is
                    ' already listed per surgery.
                    sbDetails.AppendLine("<td style=''>")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td style=''>")
                    sbDetails.AppendLine("</td>")
                End If

                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("Room Category</td>")
                sbDetails.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                ' The room category comes from the other-info table. It stays empty when that
                ' table has no rows or the value is null.
                If (_tableO.Rows.Count > 0) Then
                    If Not IsDBNull(_tableO.Rows(0).Item("RCC_DESC")) Then

                        sbDetails.AppendLine(StrConv(_tableO.Rows(0).Item("RCC_DESC"), VbStrConv.ProperCase))

                    End If
                End If
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("</tr>")
                sbDetails.AppendLine("<tr>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("Anaesthesia Type</td>")
                sbDetails.AppendLine("<td style='border-right: 1px solid #e5e5e5;font-weight: 600;'>")
                ' The anaesthesia type and payment description were worked out above. They are
                ' written as empty strings when they were not found.
                sbDetails.AppendLine(StrAnsType)
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("</td>")

                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("Payment Type </td>")
                sbDetails.AppendLine("<td style='text-align:left;font-weight: 600;'>")
                sbDetails.AppendLine(PayType_Desc)
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("<td style=''>")
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("</tr>")

                sbDetails.AppendLine("<tr>")
                sbDetails.AppendLine("<td>")
                sbDetails.AppendLine("Remarks</td>")

                ' break-word lets long unbroken remarks wrap inside the five spanned columns
                ' instead of widening the printed table.
                sbDetails.AppendLine("<td style='font-weight: 600;white-space:normal;word-break: break-word;' colspan='5'>")
                sbDetails.AppendLine(HttpUtility.HtmlEncode(Remarks))
                sbDetails.AppendLine("</td>")
                sbDetails.AppendLine("</tr>")
                sbDetails.AppendLine("</table>")
                ' String.Replace substitutes every occurrence of the placeholder in the template.
                _FileData = _FileData.Replace("[SurgeryDetails]", sbDetails.ToString)
            Else
                _FileData = _FileData.Replace("[SurgeryDetails]", "")
            End If
            ' A fresh builder and the reused _tableT variable start the time path section. The
            ' booking data is no longer needed by this point.
            sbDetails = New StringBuilder()
            _tableT = New TheaterBLL().LoadTimePath(Trim(TBslno))
            ' _Count counts the stages that have a timestamp. The header is built regardless, but
            ' it is only output when _Count ends above zero.
            Dim _Count As Integer = 0
            sbDetails.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Time Path</h2>")
            sbDetails.AppendLine("<table style='width: 60%;' cellspacing='0' class='CommonTable'>")
            sbDetails.AppendLine("<tr>")
            sbDetails.AppendLine("<th style='width:40%;'>")
            sbDetails.AppendLine("Status")
            sbDetails.AppendLine("</th>")
            sbDetails.AppendLine("<th style='width:35%;'>")
            sbDetails.AppendLine("Time")
            sbDetails.AppendLine("</th>")
            sbDetails.AppendLine("<th>")
            sbDetails.AppendLine("By")
            sbDetails.AppendLine("</th>")
            sbDetails.AppendLine("</tr>")
            ' Only the first time path row is read. Each stage below follows the same pattern: a
            ' non-null timestamp adds a row with the label, the time including seconds, and the
            ' proper-cased user name, or a blank when that user is null.
            If (_tableT.Rows.Count > 0) Then
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_ARRIVEDON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Arrival")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    ' A new GenFunction instance formats each timestamp, with seconds included
                    ' ("hh:mm:ss tt").
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_ARRIVEDON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("ARRIVEDBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("ARRIVEDBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_PREOPENTRY")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Preoperative Room")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_PREOPENTRY"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("PREOPENTRYBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("PREOPENTRYBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_ANAESTARTEDON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Anaesthesia Start")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_ANAESTARTEDON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("ANAESSTARTEDBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("ANAESSTARTEDBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_FULLYANAESON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Fully Anaesthesia")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_FULLYANAESON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("FULLYANAESBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("FULLYANAESBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                ' The surgery start and completion stages read no user column, so their By cell is
                ' always blank.
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_SURGSTARTEDON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Surgery Started")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_SURGSTARTEDON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_SURGCOMPLETEDON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Surgery Completed")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_SURGCOMPLETEDON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_POSTOPENTRY")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Postoperative Room Admit")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_POSTOPENTRY"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("POSTOPENTRYBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("POSTOPENTRYBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                ' The user column is read under the name AWKDANEAESBY as it stands.
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_ANAESAWAKEDON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Awaked from Anaesthesia")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_ANAESAWAKEDON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("AWKDANEAESBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("AWKDANEAESBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If
                ' The exit timestamp is the one labelled as discharge from the postoperative room.
                If Not IsDBNull(_tableT.Rows(0).Item("TBD_EXITEDON")) Then
                    _Count = _Count + 1
                    sbDetails.AppendLine("<tr>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine("Postoperative Room Discharge")
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    sbDetails.AppendLine((New GenFunction).GetDateString(_tableT.Rows(0).Item("TBD_EXITEDON"), "dd/MM/yyyy hh:mm:ss tt"))
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("<td>")
                    If (IsDBNull(_tableT.Rows(0).Item("EXITBY"))) Then
                        sbDetails.AppendLine("")
                    Else
                        sbDetails.AppendLine(StrConv(_tableT.Rows(0).Item("EXITBY"), VbStrConv.ProperCase))
                    End If
                    sbDetails.AppendLine("</td>")
                    sbDetails.AppendLine("</tr>")
                End If

            End If
            sbDetails.AppendLine("</table>")
            ' When no stage had a timestamp, the whole section, heading included, is removed from
            ' the template. This also happens when a time path row exists but every stage
            ' timestamp on it is null.
            If (_Count > 0) Then
                _FileData = _FileData.Replace("[TimeWiseStatusDetails]", sbDetails.ToString)
            Else
                _FileData = _FileData.Replace("[TimeWiseStatusDetails]", "")
            End If

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. Any placeholder not yet replaced when the exception was thrown stays in the
            ' caller's template as it was.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Registers a client script that calls ShowError, so the user sees a print failure
            ' message instead of an error page.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

End Class
