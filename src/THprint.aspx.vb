' Handles the theatre print page, where the "Page" request value picks which printout to build.
' Page_Load runs a session check first and then calls one print routine with values taken from the
' request. For surgery request details, on first load it reads an HTML template from the site's
' html folder. It then either shows that template in PrintAreaDiv or passes the request
' identifiers to SurgeryReqDetails.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Services
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic

Partial Class Theatre_THprint
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents imgbtnclose As Global.System.Web.UI.HtmlControls.HtmlImage

    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents rptSurgeryList As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents btnOk As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents hdnSrSlno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnCheckCount As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Created with each page instance and used both for the session check and for sending client
    ''' script.
    ''' </summary>
    Dim objGenFun As New GenFunction

    Public Sub New()
    End Sub

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sHTMLTemplate As String
        Dim fiData As FileInfo
        Dim strPath As String
        Dim templateReader As StreamReader

        ' Runs before the dispatch, so every print branch comes after this check.
        objGenFun.CheckSession()
        imgbtnclose.Visible = True

        ' Request looks the key up across query string, form, cookies and server variables; a
        ' missing or unmatched value matches no case, so nothing is printed.
        Select Case Request("Page")
            Case "BookListPrint"
                BookListPrint(Request("slnos"), Request("frmdt"), Request("todt"), Request("toName"))
            Case "THbookingInfo"
                THbookingInfo(Request("Pt_No"), Request("Tbslno"), Trim(Session("HoCode")))
            Case "OTBookingStatus"
                THBookingStatusDetails(Request("From"), Request("To"), Request("Theatre"), Request("Checked"))
            Case "SurgeryReqDetails"
                ' Postbacks skip this branch, so the template is read and chosen only on first
                ' load.
                If Not IsPostBack Then
                    sHTMLTemplate = ""

                    strPath = Server.MapPath("~") & "/html/"
                    fiData = New FileInfo(strPath + "THSurgeryReqDetails.htm")
                    templateReader = fiData.OpenText()
                    ' Entity-encoded markup in the file is decoded into literal HTML before use.
                    sHTMLTemplate = Server.HtmlDecode(templateReader.ReadToEnd)
                    templateReader.Close()

                    ' When this returns True the decoded template is shown as is; otherwise
                    ' SurgeryReqDetails builds the output from the four request values.
                    If LoadMutipleSurSelection(Request("UniSrSlno")) = True Then
                        PrintAreaDiv.InnerHtml = sHTMLTemplate
                    Else
                        Call SurgeryReqDetails(Request("SrSlno"), Request("UniSrSlno"), Request("PT_NO"), Request("IP_NO"))
                    End If
                End If
            Case "SURGERYREQUESTDETAILS"
                ' Shows the close image on the client through script, not through the server
                ' control.
                objGenFun.RunScript(Me, "$('#imgbtnclose').show();", True)
                SurgeryRequestPrint()
        End Select
    End Sub

End Class
