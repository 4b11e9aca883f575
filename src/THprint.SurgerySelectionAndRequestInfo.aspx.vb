' Builds the theatre print screens for a surgery request. LoadMutipleSurSelection fetches the
' pending surgeries for a unique request serial number and shows a selection dialog only when
' there is more than one. SurgeryRequestInfo reads an HTML template and fills its bracketed
' placeholders with patient, bed and surgery details. It then puts the finished HTML into the
' print area and runs client script that switches the parent window from its loading state to the
' main page.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.HttpContext
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain

Partial Public Class Theatre_THprint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region " MULTIPLE SURGERY SELECTION "
    ''' <summary>
    ''' Returns True only when more than one surgery row comes back. With zero or one row nothing is
    ''' bound, no dialog opens and False is returned. On an exception the Catch has no Return, so
    ''' the function returns False.
    ''' </summary>
    Public Function LoadMutipleSurSelection(ByVal uniqSrSlno As String) As Boolean
        Dim objTh As New TheaterBLL
        Dim objDt As New DataTable, ObjgenFunc As New GenFunction
        Dim Isshow As Boolean = False
        Try
            objDt = objTh.GetSurgeryDetailsFromPendingList(uniqSrSlno)
            ' The two extra columns are added to a copy, so the table returned by the BLL keeps
            ' its original shape. They start empty for every row.
            Dim Tbldt As DataTable = objDt.Copy
            Tbldt.Columns.Add("Remarks")
            Tbldt.Columns.Add("SRC_RESCHEDULE")
            ' For example, 3 pending rows bind all 3 to the repeater and call SetDialog(). A
            ' single row falls through with Isshow still False.
            If objDt.Rows.Count > 1 Then
                Isshow = True

                rptSurgeryList.DataSource = Tbldt
                rptSurgeryList.DataBind()
                ObjgenFunc.RunScript(Me, "SetDialog();", True)
            End If
            Return Isshow
        Catch ex As Exception
            ' Logs the method name, message and raw request URL, then shows a generic client-side
            ' error.
            ObjgenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ObjgenFunc.RunScript(Me, "ShowError('Error','Error  ');", True)

        End Try
    End Function


#End Region
    ''' <summary>
    ''' PT_NO and IPNO are optional. Each block that needs one of them is skipped when it is empty,
    ''' and that block's placeholders are replaced with empty text so no bracketed tokens reach the
    ''' printout.
    ''' </summary>
    Public Sub SurgeryRequestInfo(ByVal slnos As String, ByVal Unirslno As String, Optional ByVal PT_NO As String = "", Optional ByVal IPNO As String = "")
        Try
            Dim Gender As String, DtPatDetails As New DataTable
            Dim path As String, str_header As String
            Dim objGenFunction As New GenFunction, objPatient As New PatientBLL, objInpatientBll As New InPatientBLL

            Dim DtPatInfo As DataTable
            Gender = ""
            str_header = ""
            path = Server.MapPath("~") & "/html/"
            Dim templateFile As New IO.FileInfo(path & "THSurgeryReqDetails.htm")
            Dim objStreamReader As StreamReader = templateFile.OpenText
            ' The template is HTML-decoded once after reading, before any placeholder is replaced.
            str_header = Server.HtmlDecode(objStreamReader.ReadToEnd)
            objStreamReader.Close()
            HospitalInformationIncReport(str_header, "") 'for Hospital Address
            str_header = str_header.Replace("[PrintDate]", objGenFunction.GetDateString(DateTime.Now(), "dd/MM/yyyy hh:mm tt"))
            ' Inserted values are HTML-encoded because the finished string is assigned as raw
            ' InnerHtml.
            str_header = str_header.Replace("[PatientID]", Server.HtmlEncode(If(IsDBNull(PT_NO), "", PT_NO)))

            str_header = str_header.Replace("[IPNO]", Server.HtmlEncode(If(IsDBNull(IPNO), "", IPNO)))
            ' With a blank PT_NO no lookup runs. DtPatDetails stays the empty table created above,
            ' so the Else branch blanks the name and age fields.
            If PT_NO.Trim.Length > 0 Then
                DtPatDetails = objPatient.GetPatientById(PT_NO, "", "", "", "")
            End If
            ' [PatientName] and [AgeGender] are filled when a patient row is found, else blanked.
            If DtPatDetails.Rows.Count > 0 Then
                ' The title loses its dots and gets ". " appended before the name, then the whole
                ' string is proper-cased. For example, "MR." and "ABC DEF" become "Mr. Abc Def".
                str_header = str_header.Replace("[PatientName]", Server.HtmlEncode(StrConv((DtPatDetails.Rows(0).Item("PTC_TITLE").ToString.Replace(".", "") + ". " & DtPatDetails.Rows(0).Item("PTC_PTNAME")), VbStrConv.ProperCase)))
                Gender = GetGender(DtPatDetails.Rows(0).Item("PTC_SEX"))
                ' Year, month and day parts are appended only when greater than zero. " / "
                ' follows the gender and a space goes between age parts. For example, if GetGender
                ' returns "M" with 34 years, 0 months and 5 days, the result is "M / 34Y 5D". With
                ' no gender and only 2 months it is just "2M".
                If DtPatDetails.Rows(0).Item("PTN_YEARAGE") > 0 Then
                    If Gender <> "" Then
                        Gender += " / "
                    End If
                    Gender = Gender & DtPatDetails.Rows(0).Item("PTN_YEARAGE") & "Y"
                End If
                If DtPatDetails.Rows(0).Item("PTN_MONTHAGE") > 0 Then
                    If Gender <> "" Then
                        Gender += " "
                    End If
                    Gender = Gender & DtPatDetails.Rows(0).Item("PTN_MONTHAGE") & "M"
                End If
                If DtPatDetails.Rows(0).Item("PTN_DAYAGE") > 0 Then
                    If Gender <> "" Then
                        Gender += " "
                    End If
                    Gender = Gender & DtPatDetails.Rows(0).Item("PTN_DAYAGE") & "D"
                End If
                str_header = str_header.Replace("[AgeGender]", Server.HtmlEncode(If(IsDBNull(Gender), "", Gender)))
            Else
                str_header = str_header.Replace("[PatientName]", "")
                str_header = str_header.Replace("[AgeGender]", "")
            End If
            If IPNO.Length > 0 Then
                ' Bed information comes only from the first returned row. Each DBNull column
                ' becomes an empty string before encoding.
                DtPatInfo = objInpatientBll.GetPatientBedInfoById(IPNO, "")
                If DtPatInfo.Rows.Count > 0 Then
                    str_header = str_header.Replace("[NS]", Server.HtmlEncode(Convert.ToString(If(IsDBNull(DtPatInfo.Rows(0).Item("Nursing_Station")), "", DtPatInfo.Rows(0).Item("Nursing_Station")))))
                    str_header = str_header.Replace("[Bed]", Server.HtmlEncode(Convert.ToString(If(IsDBNull(DtPatInfo.Rows(0).Item("Bed_Number")), "", DtPatInfo.Rows(0).Item("Bed_Number")))))
                    str_header = str_header.Replace("[RMType]", Server.HtmlEncode(Convert.ToString(If(IsDBNull(DtPatInfo.Rows(0).Item("Room_Type")), "", DtPatInfo.Rows(0).Item("Room_Type")))))
                    str_header = str_header.Replace("[ADMReason]", Server.HtmlEncode(Convert.ToString(If(IsDBNull(DtPatInfo.Rows(0).Item("AdmissionReason")), "", DtPatInfo.Rows(0).Item("AdmissionReason")))))
                    ' The admission date is formatted with seconds, unlike the print date, and is
                    ' inserted without HTML encoding.
                    str_header = str_header.Replace("[AdmDate]", If(IsDBNull(DtPatInfo.Rows(0).Item("Admission_Date")), "", objGenFunction.GetDateString(DtPatInfo.Rows(0).Item("Admission_Date"), "dd/MM/yyyy hh:mm:ss tt")))
                Else
                    str_header = str_header.Replace("[NS]", "")
                    str_header = str_header.Replace("[Bed]", "")
                    str_header = str_header.Replace("[RMType]", "")
                    str_header = str_header.Replace("[ADMReason]", "")
                    str_header = str_header.Replace("[AdmDate]", "")
                End If
            Else
                str_header = str_header.Replace("[NS]", "")
                str_header = str_header.Replace("[Bed]", "")
                str_header = str_header.Replace("[RMType]", "")
                str_header = str_header.Replace("[ADMReason]", "")
                str_header = str_header.Replace("[AdmDate]", "")
            End If
            'Surgery Request Details
            SurgeryRequestDetailsPrint(str_header, slnos, Unirslno, PT_NO, IPNO)
            ' By this point every placeholder set here has been replaced or blanked.
            PrintAreaDiv.InnerHtml = str_header
            ' These scripts show the parent's main page, hide its loading indicator and reveal the
            ' close button. They run only on success.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            objGenFun.RunScript(Me, "$('#imgbtnclose').show();", True)
        Catch ex As Exception
            ' When an exception occurs, the three scripts above are skipped, so this method leaves
            ' the parent's loading indicator as it was and only reports "Print Failed".
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

End Class
