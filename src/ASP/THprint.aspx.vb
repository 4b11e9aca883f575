' Builds and renders a print preview page whose head loads stylesheets and jQuery scripts and
' whose form holds a hidden title bar, a print area and a hidden surgery list with an OK bar.
' FrameworkInitialize first points the page at a shared string resource and then builds the
' control tree from the top down through the build functions, each of which creates one control
' and adds its children in markup order. The head does not render its children normally: a render
' delegate writes them by position and places script tags and resource slices between them, with
' two query-string values encoded into an inline script. The surgery list is a Repeater whose item
' template creates one table row per data item, and binding handlers fill hidden inputs and table
' cells from that item's columns. The string resource and file dependencies are loaded by the
' first instance constructed and reused by every later one.
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    ''' <summary>
    ''' Inherits from Theatre_THprint; the control fields this class assigns (spTitle,
    ''' rptSurgeryList, btnOk and others) are not declared here, so they come from that base class.
    ''' </summary>
    Public Class theatre_thprint_aspx
        Inherits Global.Theatre_THprint

        ''' <summary>
        ''' Set by the first constructor run; while it is True, later instances skip reading the
        ''' resource and dependencies and reuse the two shared fields below.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the page's string resource; every offset and length pair passed to
        ''' WriteUTF8ResourceString and CreateResourceBasedLiteralControl indexes into it, so those
        ''' numbers must match its contents.
        ''' </summary>
        Private Shared __stringResource As Object
        ''' <summary>
        ''' Wrapped once from the two paths in the constructor and attached on each request in
        ''' FrameworkInitialize.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            ' Set on every instance, before the shared-state check, so each page has its virtual
            ' path even when the one-time setup is skipped.
            Me.AppRelativeVirtualPath = "~/Theatre/THprint.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' An upper bound of 1 gives two elements: the markup file and its code file.
                Dim dependencies(1) As String
                dependencies(0) = "~/Theatre/THprint.aspx"
                dependencies(1) = "~/Theatre/THprint.aspx.vb"
                __fileDependencies = GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
        End Sub

        ''' <summary>
        ''' Returning False stops the framework from attaching handlers by method name, such as
        ''' Page_Load, so any page event handling in the base class has to be attached explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlMeta
            Dim meta As New HtmlMeta()
            ' Declares the response as UTF-8 HTML, which matches the UTF-8 resource slices written
            ' by the head render.
            DirectCast(meta, IAttributeAccessor).SetAttribute("http-equiv", "Content-Type")
            meta.Content = "text/html; charset=utf-8"
            Return meta
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlTitle
            Dim titleCtrl As New HtmlTitle()
            Dim parser As IParserAccessor = titleCtrl
            ' The title text is added as a literal child, so the document title renders as
            ' "Print".
            parser.AddParsedSubObject(New LiteralControl("Print"))
            Return titleCtrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRStyle.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/NSStyle.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/bluestyle.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/StyleReport.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control10() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRPatientRecord.css"
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control11() As HtmlLink
            Dim link As New HtmlLink()
            ' Only rel and href are set here; unlike the stylesheet links, this link gets no type
            ' attribute.
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
            link.Href = "../img/favicon.ico"
            Return link
        End Function

        ''' <summary>
        ''' Adds nine children in a fixed order: meta at index 0, title at 1, the six stylesheet
        ''' links at 2 to 7 and the favicon link at 8; __Render__control2 addresses them by exactly
        ''' these indices.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim meta As HtmlMeta = __BuildControl__control3()
            Dim titleCtrl As HtmlTitle
            Dim link1, link2, link3, link4, link5, link6, link7 As HtmlLink
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(meta)
            titleCtrl = __BuildControl__control4()
            parser.AddParsedSubObject(titleCtrl)
            link1 = __BuildControl__control5()
            parser.AddParsedSubObject(link1)
            link2 = __BuildControl__control6()
            parser.AddParsedSubObject(link2)
            link3 = __BuildControl__control7()
            parser.AddParsedSubObject(link3)
            link4 = __BuildControl__control8()
            parser.AddParsedSubObject(link4)
            link5 = __BuildControl__control9()
            parser.AddParsedSubObject(link5)
            link6 = __BuildControl__control10()
            parser.AddParsedSubObject(link6)
            link7 = __BuildControl__control11()
            parser.AddParsedSubObject(link7)
            ' Replaces normal child rendering with __Render__control2, so inserting, removing or
            ' reordering a child above shifts the indices that method uses and changes which tag
            ' lands between the scripts.
            head.SetRenderMethodDelegate(New RenderMethod(AddressOf __Render__control2))
            Return head
        End Function

        ''' <summary>
        ''' Writes meta, title and the first two stylesheets, then the jQuery and jQuery UI scripts,
        ''' the jQuery UI stylesheet, the DataTables script, the last three links, and finally an
        ''' inline script built from resource slices and two request values.
        ''' </summary>
        Private Sub __Render__control2(__w As HtmlTextWriter, parameterContainer As Control)
            parameterContainer.Controls(0).RenderControl(__w)
            parameterContainer.Controls(1).RenderControl(__w)
            parameterContainer.Controls(2).RenderControl(__w)
            parameterContainer.Controls(3).RenderControl(__w)
            ' jQuery core is emitted before jQuery UI, and both come before the DataTables script
            ' further down, because the later scripts need jQuery already loaded.
            __w.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-ui-1.10.0.custom.js""></script>" & vbCrLf & "    ")
            parameterContainer.Controls(4).RenderControl(__w)
            __w.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery.dataTables.js""></script>" & vbCrLf & "    ")
            parameterContainer.Controls(5).RenderControl(__w)
            parameterContainer.Controls(6).RenderControl(__w)
            parameterContainer.Controls(7).RenderControl(__w)
            parameterContainer.Controls(8).RenderControl(__w)
            ' The head slices are contiguous: offset 0 with length 257 ends at 257, the next
            ' starts there with length 368 and ends at 625, and the last starts at 625.
            Me.WriteUTF8ResourceString(__w, 0, 257, True)
            ' JavaScriptStringEncode escapes quotes, backslashes and control characters in the
            ' Page value, so it cannot end the script string it is written into.
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            Me.WriteUTF8ResourceString(__w, 257, 368, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            ' The literal starts by closing the quote around the Page value, compares it with
            ' 'SurgeryReqDetails' and opens a new quote for flag; for Page=SurgeryReqDetails the
            ' script reads 'SurgeryReqDetails' == 'SurgeryReqDetails' && ' followed by the encoded
            ' flag.
            __w.Write("' == 'SurgeryReqDetails' && '")
            ' This read happens during rendering, after Request.ValidateInput in
            ' FrameworkInitialize, so request validation already covers the flag and Page values.
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("flag")))
            ' The last head slice starts at 625 and has length 3056, so it ends at 3681, the
            ' offset where the repeater header slice begins.
            Me.WriteUTF8ResourceString(__w, 625, 3056, True)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlScriptManager1() As ScriptManager
            Dim manager As New ScriptManager()
            ' Assigns the inherited field so code in the page class can reach this control after
            ' the tree is built.
            ScriptManager1 = manager
            manager.ID = "ScriptManager1"
            Return manager
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlspTitle() As HtmlGenericControl
            Dim span As New HtmlGenericControl("span")
            spTitle = span
            span.ID = "spTitle"
            Dim parser As IParserAccessor = span
            ' The span sits in a div styled display: none, so this title text is in the markup but
            ' not shown unless that style changes.
            parser.AddParsedSubObject(New LiteralControl("Print Preview"))
            Return span
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlimgbtnclose() As HtmlImage
            Dim image As New HtmlImage()
            imgbtnclose = image
            image.ID = "imgbtnclose"
            image.Alt = "Close"
            DirectCast(image, IAttributeAccessor).SetAttribute("title", "Close")
            image.Src = "../img/Icon_Close.jpg"
            DirectCast(image, IAttributeAccessor).SetAttribute("style", "border: none; cursor: pointer; display: inline;")
            DirectCast(image, IAttributeAccessor).SetAttribute("onclick", "")
            Return image
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlPrintAreaDiv() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            PrintAreaDiv = div
            div.ID = "PrintAreaDiv"
            ' The div's only child here is a whitespace literal, so it renders empty.
            DirectCast(div, IAttributeAccessor).SetAttribute("style", "display: block")
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            Return div
        End Function

        ''' <summary>
        ''' Header template: its only content is the resource slice at offset 3681 with length 902;
        ''' the footer template closes tbody and table, so header, rows and footer must together
        ''' form one table.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control12(__ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(3681, 902, True))
        End Sub

        ''' <summary>
        ''' Two static parts around one bound part render as static 0, row number, static 1, which
        ''' opens the row and its first cell.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control14() As DataBoundLiteralControl
            Dim literal As New DataBoundLiteralControl(2, 1)
            literal.TemplateControl = Me
            literal.SetStaticString(0, vbCrLf & "                        <tr>" & vbCrLf & "                            <td>" & vbCrLf & "                                ")
            literal.SetStaticString(1, vbCrLf & "                                ")
            AddHandler literal.DataBinding, AddressOf __DataBind__control14
            Return literal
        End Function

        ''' <summary>
        ''' Each binding handler casts sender back to its control and reads the RepeaterItem it sits
        ''' in; that item exists only after the repeater creates the item template during data
        ''' binding.
        ''' </summary>
        Public Sub __DataBind__control14(sender As Object, e As EventArgs)
            Dim literal As DataBoundLiteralControl = DirectCast(sender, DataBoundLiteralControl)
            Dim container As RepeaterItem = DirectCast(literal.BindingContainer, RepeaterItem)
            ' ItemIndex is zero-based, so the first row shows 1 and the third shows 3.
            literal.SetDataBoundString(0, Convert.ToString(container.ItemIndex + 1, CultureInfo.CurrentCulture))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control15() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidSlno"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control15
            Return hidden
        End Function

        Public Sub __DataBinding__control15(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            ' Holds the same number as the visible row cell; both come from ItemIndex, not from
            ' any data column.
            hidden.Value = Convert.ToString(container.ItemIndex + 1, CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control16() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidSrSlno"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control16
            Return hidden
        End Function

        Public Sub __DataBinding__control16(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            ' DataItem("SR_SLNO") is a late-bound call on an Object, so the data item needs a
            ' string indexer with that column, and a missing column fails during binding;
            ' Convert.ToString turns DBNull into an empty string.
            hidden.Value = Convert.ToString(container.DataItem("SR_SLNO"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control17() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidSirDescription"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control17
            Return hidden
        End Function

        Public Sub __DataBinding__control17(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            ' Keeps the full description; the visible cell shows only the TrimString result.
            hidden.Value = Convert.ToString(container.DataItem("SRC_DESC"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control18() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidSrCode"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control18
            Return hidden
        End Function

        Public Sub __DataBinding__control18(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("SR_CODE"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control19() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidDoctor"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control19
            Return hidden
        End Function

        Public Sub __DataBinding__control19(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("RQ_DOCODE"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control20() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidSrnhrs"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control20
            Return hidden
        End Function

        Public Sub __DataBinding__control20(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("SRN_HOURS"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control21() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidReqDate"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control21
            Return hidden
        End Function

        Public Sub __DataBinding__control21(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            ' CDate throws if RQ_DATE is DBNull or cannot be converted to a date; the invariant
            ' culture with hh and tt gives a 12-hour clock, so 14:07 becomes 02:07 PM, with no
            ' seconds.
            hidden.Value = Convert.ToString(CDate(container.DataItem("RQ_DATE")).ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control22() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidSugDate"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control22
            Return hidden
        End Function

        Public Sub __DataBinding__control22(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            ' Uses the same format as hidReqDate, applied to RQ_SURDATE.
            hidden.Value = Convert.ToString(CDate(container.DataItem("RQ_SURDATE")).ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control23() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidremarks"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control23
            Return hidden
        End Function

        Public Sub __DataBinding__control23(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("Remarks"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control24() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidReschedule"
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf __DataBinding__control24
            Return hidden
        End Function

        Public Sub __DataBinding__control24(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = DirectCast(sender, HtmlInputHidden)
            Dim container As RepeaterItem = DirectCast(hidden.BindingContainer, RepeaterItem)
            ' The hidden inputs hold raw column values, while the cells literal below holds
            ' display text; all of them are filled from the same data item in one bind.
            hidden.Value = Convert.ToString(container.DataItem("SRC_RESCHEDULE"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control25() As DataBoundLiteralControl
            ' Six static parts and five bound parts alternate from static 0 through bound 4 to
            ' static 5. This yields cells for the request date, a description cell whose title
            ' holds the full text and whose body holds the trimmed text, a surgery date cell and a
            ' doctor name cell, and static 5 opens the last cell for the checkbox.
            Dim literal As New DataBoundLiteralControl(6, 5)
            literal.TemplateControl = Me
            literal.SetStaticString(0, vbCrLf & "                            </td>" & vbCrLf & "                            <td>" & vbCrLf & "                                ")
            literal.SetStaticString(1, vbCrLf & "                            </td>" & vbCrLf & "                            <td title=' ")
            literal.SetStaticString(2, "'>" & vbCrLf & "                                ")
            literal.SetStaticString(3, " " & vbCrLf & "                            </td>" & vbCrLf & "                            <td>" & vbCrLf & "                                ")
            literal.SetStaticString(4, vbCrLf & "                            </td>" & vbCrLf & "                            <td>" & vbCrLf & "                                ")
            literal.SetStaticString(5, vbCrLf & "                            </td>" & vbCrLf & "                            <td>" & vbCrLf & "                                ")
            AddHandler literal.DataBinding, AddressOf __DataBind__control25
            Return literal
        End Function

        Public Sub __DataBind__control25(sender As Object, e As EventArgs)
            Dim literal As DataBoundLiteralControl = DirectCast(sender, DataBoundLiteralControl)
            Dim container As RepeaterItem = DirectCast(literal.BindingContainer, RepeaterItem)
            ' The visible date includes seconds, so 14:07:30 shows as 02:07:30 PM, while the
            ' hidden date inputs keep only hours and minutes.
            literal.SetDataBoundString(0, Convert.ToString(CDate(container.DataItem("RQ_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), CultureInfo.CurrentCulture))
            ' Bound part 1 is written between title=' and ', so it becomes the description cell's
            ' title attribute.
            literal.SetDataBoundString(1, Convert.ToString(container.DataItem("SRC_DESC"), CultureInfo.CurrentCulture))
            ' TrimString receives the description and 15, and its result is the cell's visible
            ' text.
            literal.SetDataBoundString(2, Convert.ToString(Me.TrimString(container.DataItem("SRC_DESC"), 15), CultureInfo.CurrentCulture))
            literal.SetDataBoundString(3, Convert.ToString(CDate(container.DataItem("RQ_SURDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), CultureInfo.CurrentCulture))
            literal.SetDataBoundString(4, Convert.ToString(container.DataItem("DOC_NAME"), CultureInfo.CurrentCulture))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control26() As HtmlInputCheckBox
            ' The checkbox has no bound value; the data for its row is in the hidden inputs added
            ' earlier in the same item.
            Dim checkBox As New HtmlInputCheckBox()
            checkBox.TemplateControl = Me
            DirectCast(checkBox, IAttributeAccessor).SetAttribute("type", "checkbox")
            checkBox.ID = "chkAddSurgery"
            Return checkBox
        End Function

        ''' <summary>
        ''' Runs once for each data item and adds the row-start literal, ten hidden inputs separated
        ''' by whitespace literals, the cells literal, the checkbox and the closing tags, in that
        ''' order.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control13(__ctrl As Control)
            Dim rowStart As DataBoundLiteralControl = __BuildControl__control14()
            Dim remarksHidden, rescheduleHidden As HtmlInputHidden
            Dim rowCells As DataBoundLiteralControl
            Dim addCheckBox As HtmlInputCheckBox
            Dim slnoHidden, srSlnoHidden, descriptionHidden, codeHidden, doctorHidden, hoursHidden, reqDateHidden, sugDateHidden As HtmlInputHidden
            Dim parser As IParserAccessor = __ctrl
            ' Comes first because it opens the row and the first cell; the hidden inputs render
            ' inside that cell after the row number.
            parser.AddParsedSubObject(rowStart)
            slnoHidden = __BuildControl__control15()
            parser.AddParsedSubObject(slnoHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            srSlnoHidden = __BuildControl__control16()
            parser.AddParsedSubObject(srSlnoHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            descriptionHidden = __BuildControl__control17()
            parser.AddParsedSubObject(descriptionHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            codeHidden = __BuildControl__control18()
            parser.AddParsedSubObject(codeHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            doctorHidden = __BuildControl__control19()
            parser.AddParsedSubObject(doctorHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            hoursHidden = __BuildControl__control20()
            parser.AddParsedSubObject(hoursHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            reqDateHidden = __BuildControl__control21()
            parser.AddParsedSubObject(reqDateHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            sugDateHidden = __BuildControl__control22()
            parser.AddParsedSubObject(sugDateHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            remarksHidden = __BuildControl__control23()
            parser.AddParsedSubObject(remarksHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                "))
            rescheduleHidden = __BuildControl__control24()
            parser.AddParsedSubObject(rescheduleHidden)
            ' The cells literal begins by closing the first cell, so it must follow the last
            ' hidden input.
            rowCells = __BuildControl__control25()
            parser.AddParsedSubObject(rowCells)
            addCheckBox = __BuildControl__control26()
            parser.AddParsedSubObject(addCheckBox)
            ' Closes the checkbox cell and the row, which leaves every item as one complete tr.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            </td>" & vbCrLf & "                        </tr>" & vbCrLf & "                    "))
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control27(__ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </tbody>" & vbCrLf & "                            </table>" & vbCrLf & "                    "))
        End Sub

        ''' <summary>
        ''' The repeater creates the header once, the item template once per data item and the
        ''' footer once, and only when it is data-bound.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlrptSurgeryList() As Repeater
            Dim list As New Repeater()
            rptSurgeryList = list
            list.HeaderTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control12))
            list.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control13))
            list.FooterTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control27))
            list.ID = "rptSurgeryList"
            Return list
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtnOk() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btnOk = button
            DirectCast(button, IAttributeAccessor).SetAttribute("type", "button")
            button.ID = "btnOk"
            DirectCast(button, IAttributeAccessor).SetAttribute("style", "padding: 4px;margin-top:0px;")
            button.Value = "OK"
            DirectCast(button, IAttributeAccessor).SetAttribute("class", "NewButton")
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhdnSrSlno() As HtmlInputHidden
            ' hdnSrSlno and hdnCheckCount start with no value.
            Dim hidden As New HtmlInputHidden()
            hdnSrSlno = hidden
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnSrSlno"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhdnCheckCount() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdnCheckCount = hidden
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnCheckCount"
            Return hidden
        End Function

        ''' <summary>
        ''' Holds, in order, the script manager, a hidden title bar with the title span, a resource
        ''' slice and the close image, the print area, and a hidden block with the repeater and an
        ''' OK bar that carries two hidden inputs.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlfrmPrintPreview() As HtmlForm
            Dim form As New HtmlForm()
            frmPrintPreview = form
            form.ID = "frmPrintPreview"
            Dim manager As ScriptManager
            Dim titleSpan As HtmlGenericControl
            Dim closeImage As HtmlImage
            Dim printArea As HtmlGenericControl
            Dim surgeryList As Repeater
            Dim okButton As HtmlInputButton
            Dim slnoHidden, countHidden As HtmlInputHidden
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "       "))
            manager = __BuildControlScriptManager1()
            ' ScriptManager has to sit inside a server form, so it is built as one of this form's
            ' children, ahead of the other content.
            parser.AddParsedSubObject(manager)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        <div style=""display: none;"" class=""TitleDisplay"">" & vbCrLf & "            "))
            titleSpan = __BuildControlspTitle()
            parser.AddParsedSubObject(titleSpan)
            ' This slice starts at 4583 with length 435; it follows the header template slice,
            ' which ends at 3681 plus 902, that is 4583.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4583, 435, True))
            closeImage = __BuildControlimgbtnclose()
            parser.AddParsedSubObject(closeImage)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            </div>" & vbCrLf & "            "))
            printArea = __BuildControlPrintAreaDiv()
            parser.AddParsedSubObject(printArea)
            ' The inline display: none keeps the repeater and the OK bar in the markup but hides
            ' them until that style changes.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <div id=""DivListSurgeryDetails"" style=""display: none;"">" & vbCrLf & "                "))
            surgeryList = __BuildControlrptSurgeryList()
            parser.AddParsedSubObject(surgeryList)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                <table style=""width: 100%; background-color: #f5f5f5; padding: 4px;margin-top:3px;"" class=""LGBorder"">" & vbCrLf & "                    <tr>" & vbCrLf & "                        <td align=""right"">" & vbCrLf & "                            "))
            okButton = __BuildControlbtnOk()
            parser.AddParsedSubObject(okButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
            slnoHidden = __BuildControlhdnSrSlno()
            parser.AddParsedSubObject(slnoHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
            countHidden = __BuildControlhdnCheckCount()
            parser.AddParsedSubObject(countHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </td>" & vbCrLf & "                    </tr>" & vbCrLf & "                </table>" & vbCrLf & "            </div>" & vbCrLf & "        </div>" & vbCrLf & "    "))
            Return form
        End Function

        ''' <summary>
        ''' Assembles the whole page: doctype and opening html literal, the head, the body opening,
        ''' the form, and the closing tags.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(__ctrl As theatre_thprint_aspx)
            ' Runs before any control is created, so a culture set by an override applies to the
            ' CurrentCulture conversions in the binding handlers.
            InitializeCulture()
            Dim head As HtmlHead
            Dim form As HtmlForm
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            head = __BuildControl__control2()
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            form = __BuildControlfrmPrintPreview()
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' The resource pointer must be set before __BuildControlTree, because the header
            ' template and form literals read slices from it, and the head render reads it again
            ' when writing output.
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation, so later reads of form, query-string or cookie values
            ' are checked and can throw on input that fails validation.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a fixed constant for this page type that does not depend on any instance
            ' state.
            Return 1869645597
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
