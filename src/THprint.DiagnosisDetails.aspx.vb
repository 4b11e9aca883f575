' Fills the [SDiagnosis] placeholder of a print template with an HTML table of diagnoses for one
' theatre record. GetDiagnosisDetails fetches the rows through TheaterBLL using the trimmed
' serial, then builds a heading and a five-column table. The finished markup is written back into
' the caller's template string, which is passed by reference. If no rows are found, the
' placeholder is replaced with an empty string. On an error, the template keeps whatever state it
' had when the exception was raised.
#Region "References"

Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text
Imports System.Web.HttpContext

#End Region

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page

#Region "Page Members"
#End Region

#Region "Print Containers"

    ''' <summary>
    ''' _FileData is the caller's template and is changed in place, so the caller sees the
    ''' substituted markup after the call.
    ''' </summary>
    Public Sub GetDiagnosisDetails(ByRef _FileData As String, ByVal TBslno As String)
        Try
            Dim DiagnosisDet As DataTable
            ' tSNo is a display counter that does not depend on any column, so three rows are
            ' numbered 1, 2 and 3.
            Dim tSNo As Integer = 0
            Dim StrBuilderDiagnosis As New StringBuilder

            DiagnosisDet = New TheaterBLL().GetDiagnosisByTbSlno(Trim(TBslno))

            If DiagnosisDet.Rows.Count > 0 Then
                StrBuilderDiagnosis.AppendLine("<h2 style='text-transform:none;font-weight: 600;' class='PrintSubTitle'>Diagnosis</h2>")
                StrBuilderDiagnosis.AppendLine("<table style='width: 100%;' cellspacing='0' class='CommonTable'>")
                StrBuilderDiagnosis.AppendLine("<tr>")
                StrBuilderDiagnosis.AppendLine("<th>")
                StrBuilderDiagnosis.AppendLine("Sl No")
                StrBuilderDiagnosis.AppendLine("</th>")
                StrBuilderDiagnosis.AppendLine("<th>")
                StrBuilderDiagnosis.AppendLine("ICD Code")
                StrBuilderDiagnosis.AppendLine("</th>")
                StrBuilderDiagnosis.AppendLine("<th>")
                StrBuilderDiagnosis.AppendLine("Diagnosis")
                StrBuilderDiagnosis.AppendLine("</th>")
                StrBuilderDiagnosis.AppendLine("<th>")
                StrBuilderDiagnosis.AppendLine("Level")
                StrBuilderDiagnosis.AppendLine("</th>")
                StrBuilderDiagnosis.AppendLine("<th>")
                StrBuilderDiagnosis.AppendLine("Type")
                StrBuilderDiagnosis.AppendLine("</th>")
                StrBuilderDiagnosis.AppendLine("</tr>")
                For i As Integer = 0 To DiagnosisDet.Rows.Count - 1

                    tSNo = tSNo + 1
                    StrBuilderDiagnosis.AppendLine("<tr>")
                    StrBuilderDiagnosis.AppendLine("<td>")
                    StrBuilderDiagnosis.AppendLine(tSNo.ToString)
                    StrBuilderDiagnosis.AppendLine("</td>")
                    StrBuilderDiagnosis.AppendLine("<td>")
                    ' A null cell leaves an empty td. A non-null value is proper-cased, so "TYPE
                    ' TWO" prints as "Type Two".
                    If Not IsDBNull(DiagnosisDet.Rows(i).Item("IC_CODE")) Then
                        StrBuilderDiagnosis.AppendLine(StrConv(DiagnosisDet.Rows(i).Item("IC_CODE"), VbStrConv.ProperCase))
                    End If
                    ' The close and reopen tags are emitted even when a value was null, which
                    ' keeps every row at five cells.
                    StrBuilderDiagnosis.AppendLine("</td><td>")
                    If Not IsDBNull(DiagnosisDet.Rows(i).Item("ICC_DESC")) Then
                        StrBuilderDiagnosis.AppendLine(StrConv(DiagnosisDet.Rows(i).Item("ICC_DESC"), VbStrConv.ProperCase))
                    End If
                    StrBuilderDiagnosis.AppendLine("</td><td>")

                    If Not IsDBNull(DiagnosisDet.Rows(i).Item("DIAGLEVEL")) Then
                        StrBuilderDiagnosis.AppendLine(StrConv(DiagnosisDet.Rows(i).Item("DIAGLEVEL"), VbStrConv.ProperCase))
                    End If
                    StrBuilderDiagnosis.AppendLine("</td><td>")
                    If Not IsDBNull(DiagnosisDet.Rows(i).Item("DIAGTYPE")) Then
                        StrBuilderDiagnosis.AppendLine(StrConv(DiagnosisDet.Rows(i).Item("DIAGTYPE"), VbStrConv.ProperCase))
                    End If

                    StrBuilderDiagnosis.AppendLine("</td>")

                    StrBuilderDiagnosis.AppendLine("</tr>")
                Next
                StrBuilderDiagnosis.AppendLine("</table>")
                If tSNo > 0 Then
                    ' String.Replace substitutes every occurrence of the placeholder, so the table
                    ' appears wherever the template repeats it.
                    _FileData = _FileData.Replace("[SDiagnosis]", StrBuilderDiagnosis.ToString)
                Else
                    _FileData = _FileData.Replace("[SDiagnosis]", "")
                End If
            Else
                ' With an empty result, removing the placeholder keeps the literal token out of
                ' the printed page.
                _FileData = _FileData.Replace("[SDiagnosis]", "")
            End If
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' current request.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The exception is not rethrown, so the caller carries on with the template as it was
            ' left when the error occurred.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region
End Class
