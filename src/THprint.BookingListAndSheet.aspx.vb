' Builds printable theatre pages by loading an HTML template from the site's html folder and
' replacing bracketed placeholders such as [HospitalName], [OTData] or [PatientName] with values
' read through the domain BLL classes. BookListPrint renders a booking table for a date range into
' the OTBookingStatus template. THbookingInfo fills the TheatreBookingInfo template through a
' chain of Fill methods, each taking the template string ByRef and replacing its own placeholders
' in turn. Both paths call HospitalInformationIncReport first for the hospital header.
' PrintAreaDiv is assigned only at the end of each Try, so an exception before that leaves the div
' as it was.
Imports System.Text
Imports System.Web

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Renders the booking list for bookings between two dd/MM/yyyy dates, optionally limited to a
    ''' comma-separated list of booking serials in slnos.
    ''' </summary>
    Public Sub BookListPrint(ByVal slnos As String, ByVal frmdtstr As String, ByVal todtstr As String, ByVal toname As String)
        Dim dt As DataTable
        Dim sbuilderBookingList As New StringBuilder
        Dim objGenFunction As New GenFunction

        Try
            Dim objBlltheatre As New Cylaza.Sysatro.CAS.Domain.TheaterBLL
            ' Only one trailing comma is dropped, so "12,15," becomes "12,15" and the split below
            ' yields no empty item.
            If Microsoft.VisualBasic.Right(Trim(slnos), 1) = "," Then
                slnos = Microsoft.VisualBasic.Left(Trim(slnos), Len(Trim(slnos)) - 1)
            End If
            Dim strdsl As String = ""
            If Len(Trim(slnos)) > 0 Then
                ' Quotes are doubled before commas become "', '", so any quote typed inside a
                ' serial stays inside its literal. For example, "12,15" gives " THEATBOOK.TB_SLNO
                ' in ('12', '15') and ". When slnos is blank, strdsl stays empty and no serial
                ' filter is passed.
                slnos = slnos.Replace("'", "''")
                slnos = slnos.Replace(",", "', '")
                strdsl = strdsl & " THEATBOOK.TB_SLNO in ('" & Trim(slnos) & "') and "
            End If
            Dim dtfrom As Date
            Dim dtto As Date
            ' Either date failing to parse throws, so the Catch only logs and no table is
            ' rendered.
            If Not objGenFun.ConvertToDate(Trim(frmdtstr), dtfrom, "dd/MM/yyyy") Then
                Throw New Exception("Invalid from date")
            End If
            If Not objGenFun.ConvertToDate(Trim(todtstr), dtto, "dd/MM/yyyy") Then
                Throw New Exception("Invalid to date")
            End If
            ' The booking list is scoped to the HoCode held in session.
            dt = objBlltheatre.GetBookingList(dtfrom, dtto, strdsl, Trim(Session("HoCode")))

            ' The title row and the empty-result row both use colspan 9 to match the nine header
            ' cells, so adding a column means changing all three.
            sbuilderBookingList.AppendLine("    <table width='100%' border='0' cellspacing='1' cellpadding='5' class='RulledTable'   id='tblList' >")
            sbuilderBookingList.AppendLine("    <thead>")
            sbuilderBookingList.AppendLine("<tr>")
            sbuilderBookingList.AppendLine("<td  class='TAL' colspan='9' style='text-align:center;'> <b> THEATRE BOOKING LIST  </b></td>")
            sbuilderBookingList.AppendLine("</tr>")
            sbuilderBookingList.AppendLine("    <tr role='row' >")
            sbuilderBookingList.AppendLine("    <th > Sl# </th>")
            sbuilderBookingList.AppendLine("    <th > Patient# </th>")

            sbuilderBookingList.AppendLine("    <th> IP No </th>")

            sbuilderBookingList.AppendLine("    <th>  Gender/Age </th>")

            sbuilderBookingList.AppendLine("    <th > Theatre </th>")
            sbuilderBookingList.AppendLine("    <th> Scheduled Time </th>")
            sbuilderBookingList.AppendLine("    <th> Surgeon </th>")
            sbuilderBookingList.AppendLine("    <th > Surgery </th>")
            sbuilderBookingList.AppendLine("    <th > Aneasthesia </th>")
            sbuilderBookingList.AppendLine("   </tr>")
            sbuilderBookingList.AppendLine("     </thead>")
            sbuilderBookingList.AppendLine("     <tbody >")


            Dim i As Integer = 0

            If dt.Rows.Count > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    sbuilderBookingList.AppendLine("<tr>")
                    ' The first column is a 1-based running number, not a value from the row.
                    sbuilderBookingList.AppendLine("<td width='2%'>" & i + 1 & "</td>")

                    sbuilderBookingList.AppendLine("<td width='5%'>" & HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(i)("PatientNo"))) & "</td>")

                    sbuilderBookingList.AppendLine("<td width='5%'>" & HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(i)("IPNO"))) & "</td>")

                    ' Age is shown as years, months and days, so 34, 2 and 5 print as "34Y 2M 5D"
                    ' after the gender.
                    sbuilderBookingList.AppendLine("<td width='8%'>" & HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(i)("Gender"))) & " / " & dt.Rows(i)("PTN_YEARAGE") & "Y " & dt.Rows(i)("PTN_MONTHAGE") & "M " & dt.Rows(i)("PTN_DAYAGE") & "D" & "</td>")

                    sbuilderBookingList.AppendLine("<td style='white-space: normal;word-break: break-all;' width='15%'>" & HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(i)("TheatreName"))) & "</td>")
                    ' ScheduledTime is printed through GetDateString on a 12-hour clock.
                    sbuilderBookingList.AppendLine("<td style='white-space: normal;word-break: break-all;' width='10%'>" & objGenFunction.GetDateString(dt.Rows(i)("ScheduledTime").ToString, "dd/MM/yyyy hh:mm tt") & "</td>")
                    ' Surgeon names are encoded first and only then have their commas turned into
                    ' <br /> tags. The reverse order would escape the tags, and each surgeon would
                    ' not get its own line.
                    sbuilderBookingList.AppendLine("<td style='white-space: normal;word-break: break-all;' width='15%'>" & HttpUtility.HtmlEncode(dt.Rows(i)("Surgon").ToString).Replace(",", "<br />") & "</td>")
                    sbuilderBookingList.AppendLine("<td style='white-space: normal;word-break: break-all;' width='25%'>" & HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(i)("Surgery"))) & "</td>")
                    sbuilderBookingList.AppendLine("<td style='white-space: normal;word-break: break-all;' width='25%'>" & HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(i)("Anc_Desc"))) & "</td>")
                    sbuilderBookingList.AppendLine("</tr>")
                Next
            End If

            ' The For counter ends at Rows.Count, so three rows leave i at 3. It stays 0 only when
            ' the loop never ran, which is when this placeholder row is shown.
            If i = 0 Then
                sbuilderBookingList.AppendLine("<tr>")
                sbuilderBookingList.AppendLine("<td colspan='9' style='text-align:center'>No Booking Status Report !</td>")
                sbuilderBookingList.AppendLine("</tr>")

            End If
            sbuilderBookingList.AppendLine("  </tbody></table>")


            Dim _FileData As String = ""
            ' The whole template is HtmlDecoded before any substitution. Entities in the template
            ' become literal characters, while the encoded values inserted afterwards stay
            ' encoded.
            Dim sHtmlFilePath As String = Server.MapPath("~") & "/html/"
            Dim htmlFile As New System.IO.FileInfo(sHtmlFilePath & "OTBookingStatus.htm")
            Dim objreader As System.IO.StreamReader = htmlFile.OpenText()
            _FileData = Server.HtmlDecode(objreader.ReadToEnd())
            objreader.Close()
            ' "P" blanks [BHospitalName]. The header is filled before [OTData] is replaced, so
            ' bracketed text inside booking rows is never treated as a hospital placeholder.
            HospitalInformationIncReport(_FileData, "P")
            _FileData = _FileData.Replace("[OTData]", sbuilderBookingList.ToString())
            PrintAreaDiv.InnerHtml = _FileData

        Catch ex As Exception
            ' This method only logs failures. Unlike THbookingInfo, it runs no client-side error
            ' script.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills hospital placeholders from the first hospital row; Rows(0) throws when there is none,
    ''' and the caller's Catch handles that. "M" copies the name into [BHospitalName], "P" blanks
    ''' it, and any other value leaves that placeholder untouched. It always returns True, and
    ''' failures surface as exceptions.
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String, ByVal processType As String) As Boolean
        Dim hospitalDt As DataTable
        Dim objhosbll As New Cylaza.Sysatro.CAS.Domain.HospitalBLL
        hospitalDt = objhosbll.RetrieveAsDt()

        Dim Address As String = ""
        _FileData = _FileData.Replace("[HospitalName]", hospitalDt.Rows(0)("HospitalName"))
        If processType = "M" Then
            _FileData = _FileData.Replace("[BHospitalName]", hospitalDt.Rows(0)("HospitalName"))
        ElseIf processType = "P" Then
            _FileData = _FileData.Replace("[BHospitalName]", "")
        End If

        If Not IsDBNull(hospitalDt.Rows(0)("HospitalAddress1")) Then
            Address = hospitalDt.Rows(0)("HospitalAddress1")
        End If
        If Not IsDBNull(hospitalDt.Rows(0)("HospitalAddress2")) Then
            ' Lines are joined with "<br/> " only when something non-blank precedes them. When
            ' Address1 is null, Address2 starts the text with no leading break.
            If Address.Trim.Length > 0 Then
                Address = Address & "<br/> " & hospitalDt.Rows(0)("HospitalAddress2")

            Else
                Address = hospitalDt.Rows(0)("HospitalAddress2")
            End If
        End If
        If processType.Length > 0 Then
            If Not IsDBNull(hospitalDt.Rows(0)("HospitalAddress3")) Then
                If Address.Trim.Length > 0 Then
                    Address = Address & "<br/> " & hospitalDt.Rows(0)("HospitalAddress3")

                Else
                    Address = hospitalDt.Rows(0)("HospitalAddress3")
                End If
            End If
            If Not IsDBNull(hospitalDt.Rows(0)("HospitalAddress4")) Then
                If Address.Trim.Length > 0 Then
                    Address = Address & "<br/> " & hospitalDt.Rows(0)("HospitalAddress4")

                Else
                    Address = hospitalDt.Rows(0)("HospitalAddress4")
                End If
            End If
        End If

        ' The label text differs by branch: after an address, phone is "<br/>Phone : ". With no
        ' address it is "<br/>Phone: ", and email is "Email : " with no break.
        If Not IsDBNull(hospitalDt.Rows(0)("HospitalPhone")) Then
            If Address.Trim.Length > 0 Then
                Address = Address & "<br/>Phone : " & hospitalDt.Rows(0)("HospitalPhone")
            Else
                Address = "<br/>Phone: " & hospitalDt.Rows(0)("HospitalPhone")
            End If
        End If
        If Not IsDBNull(hospitalDt.Rows(0)("HospitalEmail")) Then
            If Address.Trim.Length > 0 Then
                Address = Address & "<br/> Email : " & hospitalDt.Rows(0)("HospitalEmail")
            Else
                Address = "Email : " & hospitalDt.Rows(0)("HospitalEmail")
            End If
        End If
        ' Address goes in as markup so that its <br/> separators render as line breaks.
        _FileData = _FileData.Replace("[Address]", Address)
        HospitalInformationIncReport = True
    End Function

    ''' <summary>
    ''' Builds the booking information sheet for one patient and booking. The Fill calls run in
    ''' sequence on the same template string, each replacing the placeholders it knows.
    ''' </summary>
    Public Sub THbookingInfo(ByVal PatientNo As String, ByVal TBslno As String, ByVal MHcode As String)
        Try


            Dim _FileData As String = ""
            Dim sHtmlFilePath As String = Server.MapPath("~") & "/html/"
            Dim htmlFile As New System.IO.FileInfo(sHtmlFilePath & "TheatreBookingInfo.htm")
            Dim objreader As System.IO.StreamReader = htmlFile.OpenText()

            _FileData = Server.HtmlDecode(objreader.ReadToEnd())
            objreader.Close()
            HospitalInformationIncReport(_FileData, "")


            ' PatientNo comes from the caller, so it is encoded before insertion.
            _FileData = _FileData.Replace("[PatientID]", HttpUtility.HtmlEncode(PatientNo))
            ' The print time is the server clock at render time, on a 12-hour clock.
            _FileData = _FileData.Replace("[PrintDate]", Format(DateTime.Now, "dd/MM/yyyy hh:mm tt"))
            ' FillPatientInfo catches its own exceptions, so a failure there does not stop the
            ' later Fill calls. It also reads IpNo and Tbslno from the request rather than using
            ' TBslno.
            FillPatientInfo(_FileData, PatientNo)
            FillSurgeryDetails(_FileData, TBslno)
            FillAnaestAndSurgens(_FileData, TBslno)
            FillPostSurgeryAnaestAndSurgens(_FileData, TBslno)
            GetDiagnosisDetails(_FileData, TBslno)

            PrintAreaDiv.InnerHtml = _FileData

            ' These scripts reveal the main page and hide the loader in the parent window. They
            ' run only on success; the Catch shows an error instead.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)

            If Request("Module") = "TH" Then
                objGenFun.RunScript(Me, "$('#imgbtnclose').css('display','none');", True)
            End If
            ' The close button is hidden server-side on every successful run, whatever the Module
            ' value.
            imgbtnclose.Visible = False

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub


    ''' <summary>
    ''' Fills patient placeholders for the given patient number. When the lookup returns no row,
    ''' nothing is replaced and the patient placeholders stay in the template.
    ''' </summary>
    Public Sub FillPatientInfo(ByRef _FileData As String, ByVal PatientNo As String)
        Try
            Dim sbRemarks As New StringBuilder
            Dim dtpatinfo As DataTable

            Dim StrMode As String = ""
            Dim SerialNo As String = ""
            Dim patientInfo As String = ""
            ' In VB a missing request value compares equal to "", so an absent IpNo also selects
            ' the OP lookup.
            If Request("IpNo") <> "" Then
                patientInfo = "IP"
            Else
                patientInfo = "OP"
            End If

            dtpatinfo = New Cylaza.Sysatro.CAS.Domain.PatientBLL().GetPatientById(PatientNo, patientInfo, Request("IpNo"), "", "")
            If dtpatinfo.Rows.Count > 0 Then
                '' Getting visit slno & details
                If patientInfo = "OP" Then
                    StrMode = "OP"
                    ' SerialNo is the visit serial for OP patients and the IP number for IP
                    ' patients. It is empty when the column is null.
                    SerialNo = If(Not IsDBNull(dtpatinfo.Rows(0)("VSC_SLNO")), dtpatinfo.Rows(0)("VSC_SLNO"), "")
                Else
                    StrMode = "IP"
                    SerialNo = If(Not IsDBNull(dtpatinfo.Rows(0)("ip_no")), dtpatinfo.Rows(0)("ip_no"), "")
                End If
                '' fill insurance details
                fillInsuranceDetails(_FileData, PatientNo, StrMode, SerialNo)


                Dim surgerDT As DataTable
                Dim Insurance As String
                Dim PTAddress As String = ""
                '' assigning values from dt to control
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_PTNAME")) Then
                    ' Proper-casing runs before encoding so entities such as &amp; keep their
                    ' lowercase form.
                    _FileData = _FileData.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase)))
                Else
                    _FileData = _FileData.Replace("[PatientName]", "")
                End If

                ' Up to four address lines are proper-cased, encoded and joined with "<br/> ". The
                ' PIN is added as " - PIN" only when some address line exists, giving "Line1<br/>
                ' Line2 - PIN".
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_LOADD1")) Then
                    PTAddress = HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD1"), VbStrConv.ProperCase))
                End If

                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_LOADD2")) Then
                    If PTAddress.Trim.Length > 0 Then
                        PTAddress = PTAddress & "<br/> " & HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD2"), VbStrConv.ProperCase))
                    Else
                        PTAddress = HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD2"), VbStrConv.ProperCase))
                    End If
                End If
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_LOADD3")) Then
                    If PTAddress.Trim.Length > 0 Then
                        PTAddress = PTAddress & "<br/> " & HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD3"), VbStrConv.ProperCase))
                    Else
                        PTAddress = HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD3"), VbStrConv.ProperCase))
                    End If
                End If
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_LOADD4")) Then
                    If PTAddress.Trim.Length > 0 Then
                        PTAddress = PTAddress & "<br/> " & HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD4"), VbStrConv.ProperCase))
                    Else
                        PTAddress = HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOADD4"), VbStrConv.ProperCase))
                    End If
                End If
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_LOPIN")) Then
                    If PTAddress.Trim.Length > 0 Then
                        PTAddress = PTAddress & " - " & HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_LOPIN"), VbStrConv.ProperCase))
                    End If
                End If
                _FileData = _FileData.Replace("[PTAddress]", PTAddress)

                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_SEX")) Then
                    ' Sex is printed upper-cased, while name and address are proper-cased.
                    _FileData = _FileData.Replace("[Sex]", HttpUtility.HtmlEncode(StrConv(dtpatinfo.Rows(0)("PTC_SEX"), VbStrConv.Uppercase)))
                Else
                    _FileData = _FileData.Replace("[Sex]", "")
                End If
                If Not IsDBNull(dtpatinfo.Rows(0)("PtAge")) Then
                    _FileData = _FileData.Replace("[Age]", HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("PtAge"))))
                Else
                    _FileData = _FileData.Replace("[Age]", "")
                End If
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_MOBILE")) Then
                    _FileData = _FileData.Replace("[Mobile]", HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("PTC_MOBILE"))))
                Else
                    _FileData = _FileData.Replace("[Mobile]", "")
                End If
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_LOPHONE")) Then
                    _FileData = _FileData.Replace("[Home]", HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("PTC_LOPHONE"))))
                Else
                    _FileData = _FileData.Replace("[Home]", "")
                End If

                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_EMAIL")) Then
                    _FileData = _FileData.Replace("[Email]", HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("PTC_EMAIL"))))
                Else
                    _FileData = _FileData.Replace("[Email]", "")
                End If


                If Not IsDBNull(dtpatinfo.Rows(0)("PTD_DOB")) Then
                    ' DOB is printed as dd/MM/yyyy through GetDateString.
                    _FileData = _FileData.Replace("[DOB]", New GenFunction().GetDateString(dtpatinfo.Rows(0)("PTD_DOB"), "dd/MM/yyyy"))
                Else
                    _FileData = _FileData.Replace("[DOB]", "")
                End If


                If Not IsDBNull(dtpatinfo.Rows(0)("BLGROUP")) Then
                    _FileData = _FileData.Replace("[BloodGroup]", HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("BLGROUP"))))
                Else
                    _FileData = _FileData.Replace("[BloodGroup]", "")
                End If

                Insurance = ""
                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_INSURANCE")) Then
                    ' The flag "Y" prints "Yes" and any other non-null value prints "No". A
                    ' company name, when present, is appended as "Yes(X)".
                    Insurance = Insurance & If(dtpatinfo.Rows(0)("PTC_INSURANCE") = "Y", "Yes", "No")
                    If Not IsDBNull(dtpatinfo.Rows(0)("PTC_INSURANCECOMPANY")) Then
                        Insurance = Insurance & "(" & HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("PTC_INSURANCECOMPANY"))) & ")"
                    End If
                Else
                    ' When the patient has no insurance flag, the booking-level insurance for the
                    ' request's Tbslno is used.
                    ' It comes as markup whose values are encoded already.
                    Dim Insur = getInsuranceIfExists(Request("Tbslno"))
                    If Len(Trim(Insur.ToString)) > 0 Then
                        Insurance = Insurance & Trim(Insur.ToString)
                    End If
                End If

                ' String.Replace substitutes every [Insurance] occurrence in the template at once.
                _FileData = _FileData.Replace("[Insurance]", Trim(Insurance))

                If Not IsDBNull(dtpatinfo.Rows(0)("PTC_INSURANCECOMPANY")) Then
                    _FileData = _FileData.Replace("[Insurance]", "(" & HttpUtility.HtmlEncode(Convert.ToString(dtpatinfo.Rows(0)("PTC_INSURANCECOMPANY"))) & ")")
                Else
                    Dim Insur = getInsuranceIfExists(Request("Tbslno"))
                    If Len(Trim(Insur.ToString)) > 0 Then
                        _FileData = _FileData.Replace("[Insurance]", HttpUtility.HtmlEncode(Trim(Insur.ToString)))
                    Else

                        _FileData = _FileData.Replace("[Insurance]", "")

                    End If
                End If

                ' Remarks come from the surgery entry master for the request's Tbslno under the
                ' session HoCode.
                surgerDT = New Cylaza.Sysatro.CAS.Domain.TheaterBLL().GetSurgeoryEntryMastreDetails(Request("Tbslno"), Session("HoCode"), "", "N"c)
                If Not IsNothing(surgerDT) And surgerDT.Rows.Count > 0 Then
                    ' The remarks section is a heading plus a one-row table holding the
                    ' proper-cased, encoded PSC_REMARKS. A null remark leaves the cell empty while
                    ' the heading still prints.
                    sbRemarks.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Remarks</h2>")
                    sbRemarks.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")

                    sbRemarks.AppendLine("<tr>")
                    sbRemarks.AppendLine("<td  style='border:none !important;' colspan='6'>")
                    If Not IsDBNull(surgerDT.Rows(0)("PSC_REMARKS")) Then

                        sbRemarks.AppendLine(HttpUtility.HtmlEncode(StrConv(surgerDT.Rows(0)("PSC_REMARKS"), VbStrConv.ProperCase)))
                    End If
                    sbRemarks.AppendLine("</td>")
                    sbRemarks.AppendLine("</tr>")
                Else
                    ' Clearing [SRemarks] here means the Replace below finds no placeholder. The
                    ' lone closing tag built afterwards is therefore never inserted.
                    _FileData = _FileData.Replace("[SRemarks]", "")
                End If
                sbRemarks.AppendLine("</table>")
                _FileData = _FileData.Replace("[SRemarks]", sbRemarks.ToString())

            End If

        Catch ex As Exception
            ' The error is logged and a client-side "Print Failed" message is shown. Control then
            ' returns to THbookingInfo, which carries on with the remaining Fill calls.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

End Class
