' Page code for a theatre print page that turns a user's surgery choices and a patient's insurance
' rows into printable content. The OK handler walks the surgery repeater, joins the serial numbers
' of checked rows into a hidden field and passes the request's query values to SurgeryRequestInfo.
' Data binding pre-checks the row whose serial number came in the query string.
' fillInsuranceDetails builds an HTML table and puts it into a template string passed by
' reference, hiding the insurance section when no rows come back. Warnings and errors reach the
' user through scripts sent by objGenFun.RunScript.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on OK and needs at least one checked repeater row; otherwise it warns and returns
    ''' without setting the hidden fields.
    ''' </summary>
    Protected Sub btnOk_ServerClick(sender As Object, e As EventArgs) Handles btnOk.ServerClick
        Dim count As Integer = 0
        Dim SrSlno As String = ""
        For itemIndex As Integer = 0 To rptSurgeryList.Items.Count - 1

            If CType(rptSurgeryList.Items(itemIndex).FindControl("chkAddSurgery"), HtmlInputCheckBox).Checked = True Then
                ' Every value is followed by a comma, so checked rows with serials 11 and 14 give
                ' "11,14," and anything reading hdnSrSlno must allow for the trailing comma.
                SrSlno = SrSlno + CType(rptSurgeryList.Items(itemIndex).FindControl("hidSrSlno"), HtmlInputHidden).Value & ","
                count = count + 1
            End If
        Next
        If count <> 0 Then
            hdnSrSlno.Value = SrSlno
            ' The integer count is stored as text in the hidden field.
            hdnCheckCount.Value = count
            ' The arguments come from the query string, not from the selection; the selection
            ' travels only through the hidden fields set just above.
            SurgeryRequestInfo(Request("SrSlno"), Request("UniSrSlno"), Request("PT_NO"), Request("IP_NO"))
        Else
            objGenFun.RunScript(Me, "ShowError('Warning','Please select atleast one ');", True)
            Return
        End If
    End Sub
    Protected Sub rptSurgeryList_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptSurgeryList.ItemDataBound
        ' Header, footer and separator items hold no row controls, so only data items are
        ' inspected.
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            ' Pre-selects the surgery the page was opened for, by exact string match against the
            ' SrSlno query value.
            If (CType(e.Item.FindControl("hidSrSlno"), HtmlInputHidden).Value = Request("SrSlno")) Then
                CType(e.Item.FindControl("chkAddSurgery"), HtmlInputCheckBox).Checked = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns "" for DBNull; otherwise cuts text longer than Len and marks the cut with "..". The
    ''' length test uses the trimmed text but the cut uses the untrimmed text, so with Len 4,
    ''' "abcdef" becomes "abcd.." while "abc   " passes unchanged at six characters.
    ''' </summary>
    Protected Function TrimString(ByVal obj As Object, ByVal Len As Integer) As String
        Dim strval As String
        If IsDBNull(obj) Then
            strval = ""
        Else
            If obj.ToString.Trim.Length > Len Then
                strval = obj.ToString.Substring(0, Len) & ".."
            Else
                strval = obj.ToString
            End If
        End If
        Return strval
    End Function
    ''' <summary>
    ''' _FileData is a template passed by reference; its [InsuranceDetals] placeholder is replaced
    ''' with the table or with nothing. ipop and vscslno default to empty strings and go unchanged
    ''' to the query.
    ''' </summary>
    Public Sub fillInsuranceDetails(ByRef _FileData As String, ByVal ptno As String, Optional ByVal ipop As String = "", Optional ByVal vscslno As String = "")
        Try

            Dim dtInsurance As DataTable
            Dim sbInsurance As New StringBuilder
            dtInsurance = New TheaterBLL().GetInsurancePatient(ptno, ipop, vscslno)
            Dim count As Integer = 0
            ' The table and its header row are built before it is known whether any rows exist;
            ' they are discarded when count stays zero.
            sbInsurance.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
            sbInsurance.AppendLine("<tr>")

            sbInsurance.AppendLine("</tr>")
            sbInsurance.AppendLine("<tr>")
            sbInsurance.AppendLine("<th style='width:5%;height:3%;'>")
            sbInsurance.AppendLine("Sl No")
            sbInsurance.AppendLine("</th>")
            sbInsurance.AppendLine("<th style='width:15%;font-size: 12px;'>")
            sbInsurance.AppendLine("TPA")
            sbInsurance.AppendLine("</th>")
            sbInsurance.AppendLine("<th style='width:25%;font-size: 12px;'>")
            sbInsurance.AppendLine("Insurance")
            sbInsurance.AppendLine("</th>")
            sbInsurance.AppendLine("<th style='width:15%;font-size: 12px;'>")
            sbInsurance.AppendLine("Policy")
            sbInsurance.AppendLine("</th>")
            sbInsurance.AppendLine("<th style='width:15%;font-size: 12px;'>")
            sbInsurance.AppendLine("Policy Number")
            sbInsurance.AppendLine("</th>")
            sbInsurance.AppendLine("<th style='width:15%;font-size: 12px;'>")
            sbInsurance.AppendLine("Expiry date")
            sbInsurance.AppendLine("</th>")
            sbInsurance.AppendLine("</tr>")
            If dtInsurance.Rows.Count > 0 Then
                For i As Integer = 0 To dtInsurance.Rows.Count - 1
                    count = count + 1
                    sbInsurance.AppendLine("<tr>")
                    sbInsurance.AppendLine("<td style='width:5%;height:3%;'>")
                    ' count doubles as the 1-based serial number shown in the first column.
                    sbInsurance.AppendLine("" & count & "")
                    sbInsurance.AppendLine("</td>")
                    If Not IsDBNull(dtInsurance.Rows(i)("TPANAME")) Then
                        ' StrConv converts the field to text and applies proper case. This is done
                        ' to every column but the policy number, which prints as it is.
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'>" & StrConv(dtInsurance.Rows(i)("TPANAME"), VbStrConv.ProperCase) & " </td>")
                    Else
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'></td>")
                    End If
                    If Not IsDBNull(dtInsurance.Rows(i)("INSCOMPANY")) Then
                        sbInsurance.AppendLine("<td style='width:25%;height:3%;'>" & StrConv(dtInsurance.Rows(i)("INSCOMPANY"), VbStrConv.ProperCase) & " </td>")
                    Else
                        sbInsurance.AppendLine("<td style='width:25%;height:3%;'></td>")
                    End If
                    If Not IsDBNull(dtInsurance.Rows(i)("POLICYNAME")) Then
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'>" & StrConv(dtInsurance.Rows(i)("POLICYNAME"), VbStrConv.ProperCase) & " </td>")
                    Else
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'></td>")
                    End If
                    ' The policy number is written as stored, so its letter case is kept.
                    If Not IsDBNull(dtInsurance.Rows(i)("INS_POLICYNO")) Then
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'>" & dtInsurance.Rows(i)("INS_POLICYNO") & " </td>")
                    Else
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'></td>")
                    End If
                    ' IND_PTO fills the column headed Expiry date.
                    If Not IsDBNull(dtInsurance.Rows(i)("IND_PTO")) Then
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'>" & StrConv(dtInsurance.Rows(i)("IND_PTO"), VbStrConv.ProperCase) & " </td>")
                    Else
                        sbInsurance.AppendLine("<td style='width:15%;height:3%;'></td>")
                    End If
                    sbInsurance.AppendLine("</tr>")
                Next
            End If
            sbInsurance.AppendLine("</table>")
            ' count is raised only inside the row loop, so zero means the query returned no rows.
            If count > 0 Then
                _FileData = _FileData.Replace("[InsuranceDetals]", sbInsurance.ToString())
            Else
                _FileData = _FileData.Replace("[InsuranceDetals]", "")
                ' Besides blanking the placeholder, this hides the insurance row of the printed
                ' page in the browser.
                objGenFun.RunScript(Me, "$('#trinsurance').css('display','none');", True)
            End If
        Catch ex As Exception
            ' Any failure, including a null table from the query, is logged with the method name
            ' and request URL. _FileData then keeps its earlier value unless the replacement had
            ' already run.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Matches single-letter codes case-sensitively; lowercase "m", Nothing and unknown codes all
    ''' give "Other", the same as "O".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function


End Class
