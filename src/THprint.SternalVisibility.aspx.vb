' Reports whether sternal visibility is switched on by fetching a status text from TheaterBLL for
' the session's trimmed HoCode.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.General
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain


Partial Class Theatre_THprint

    Inherits System.Web.UI.Page

    Public Function FixSternalVisiblity() As Boolean
        Dim sternalVisibleText As Object = New Cylaza.Sysatro.CAS.Domain.TheaterBLL().GetSternalVisibleStatus(Trim(Session("HoCode")))

        ' Only "y" or "Y" returns True; Nothing, empty text or any other value returns False.
        If Not IsNothing(sternalVisibleText) AndAlso Len(sternalVisibleText.ToString) > 0 AndAlso sternalVisibleText.ToString.ToUpper() = "Y" Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
