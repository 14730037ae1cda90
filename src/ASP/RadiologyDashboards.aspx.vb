' Builds the server control tree for the radiology dashboards page, which renders inside the
' RadiologyMaster master page. The first instance fills shared state: the string resource and the
' wrapped file dependency list. Later instances reuse it. FrameworkInitialize then points the page
' at that resource, builds the tree, registers the dependencies and turns on request validation.
' The tree hands two template builders to the master's head and ContentPlaceHolder1 regions. The
' second holds an UpdateProgress and an UpdatePanel, whose template calls the builders for the
' dashboard divs, the hidden fields and the paging buttons.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    <CompilerGlobalScope()>
    Public Class radiology_radiologydashboards_aspx
        Inherits Global.Radiology_Dashboards

        ''' <summary>
        ''' Becomes True once the first instance has loaded the shared resource and dependency list,
        ''' so the two shared fields below are written only on that pass.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the page's string resource; FrameworkInitialize points at it before building
        ''' controls so the head literal can be cut from it.
        ''' </summary>
        Private Shared __stringResource As Object
        ''' <summary>
        ''' Wrapped form of the eight virtual paths listed in the constructor, added to every
        ''' instance in FrameworkInitialize.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            ' Set on every instance, before the shared check, so each page knows its own virtual
            ' path.
            Me.AppRelativeVirtualPath = "~/Radiology/RadiologyDashboards.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' The bound 7 gives eight slots, indices 0 to 7, one per path below.
                Dim dependencies(7) As String
                dependencies(0) = "~/Radiology/RadiologyDashboards.aspx"
                dependencies(1) = "~/Radiology/RadiologyMaster.master"
                dependencies(2) = "~/Radiology/RadiologyMaster.master.vb"
                dependencies(3) = "~/UIComponents/Alerts.ascx"
                dependencies(4) = "~/UIComponents/Alerts.ascx.vb"
                dependencies(5) = "~/UIComponents/ToolBar.ascx"
                dependencies(6) = "~/UIComponents/ToolBar.ascx.vb"
                dependencies(7) = "~/Radiology/RadiologyDashboards.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is in seconds, so 30000000 allows about 347 days (30000000 / 86400)
            ' before the request times out. It is set on every instance, not only the first.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False means handlers such as Page_Load are not wired up by name; the page's
        ''' code must attach them explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Sub __BuildControlContent1(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            ' The whole head content is one literal read from the string resource at offset 0 with
            ' length 13836. It relies on SetStringResourcePointer having run in
            ' FrameworkInitialize.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 13836, True))
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control2(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            ' Markup shown by the UpdateProgress while an asynchronous postback is running.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <div class=""divNormalMessage"">" & vbCrLf & "                Processing.. Please Wait...</div>" & vbCrLf & "        "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControldivLoadMessage() As UpdateProgress
            Dim progress As New UpdateProgress()
            ' Storing the control in the divLoadMessage field lets the page's code reach it by
            ' name; every builder below does the same for its own control.
            divLoadMessage = progress
            progress.TemplateControl = Me
            ' The progress template is not built here; __BuildControl__control2 runs each time the
            ' progress control instantiates it.
            progress.ProgressTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control2))
            progress.ID = "divLoadMessage"
            Return progress
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivDash() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divDash = div
            div.TemplateControl = Me
            div.ID = "divDash"
            CType(div, IAttributeAccessor).SetAttribute("class", "LeftDiv")
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            " & vbCrLf & "            "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivRightInner() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divRightInner = div
            div.ID = "divRightInner"
            CType(div, IAttributeAccessor).SetAttribute("style", "width: 100%;  background-color: #FDFFEC;")
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    " & vbCrLf & "                    " & vbCrLf & "                "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiDashRight() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            diDashRight = div
            div.TemplateControl = Me
            div.ID = "diDashRight"
            CType(div, IAttributeAccessor).SetAttribute("class", "RightDiv")
            Dim innerDiv As HtmlGenericControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                <h1 title=""Activities of the Day"">" & vbCrLf & "                    At a glance</h1>" & vbCrLf & "                "))
            ' The inner div is built and added between the heading literal and the closing
            ' whitespace, so it renders after the h1 inside diDashRight.
            innerDiv = __BuildControldivRightInner()
            parser.AddParsedSubObject(innerDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhidCurpage() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidCurpage = hidden
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hidCurpage"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtnNext() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btnNext = button
            CType(button, IAttributeAccessor).SetAttribute("type", "button")
            button.Value = "Next"
            CType(button, IAttributeAccessor).SetAttribute("class", "NewButton")
            button.ID = "btnNext"
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtnPrev() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btnPrev = button
            CType(button, IAttributeAccessor).SetAttribute("type", "button")
            button.Value = "Prev"
            CType(button, IAttributeAccessor).SetAttribute("class", "NewButton")
            button.ID = "btnPrev"
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivButtons() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divButtons = div
            div.TemplateControl = Me
            CType(div, IAttributeAccessor).SetAttribute("class", "DivButtonClass")
            div.ID = "divButtons"
            ' The button container starts hidden through an inline display:none; anything that
            ' shows it must change that style.
            CType(div, IAttributeAccessor).SetAttribute("style", "display: none;")
            Dim nextButton, prevButton As HtmlInputButton
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
            ' Next is added before Prev, so the two buttons render in that order.
            nextButton = __BuildControlbtnNext()
            parser.AddParsedSubObject(nextButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
            prevButton = __BuildControlbtnPrev()
            parser.AddParsedSubObject(prevButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control3(ByVal __ctrl As Control)
            Dim dashDiv, dashRightDiv As HtmlGenericControl
            Dim curPageHidden As HtmlInputHidden
            Dim buttonsDiv As HtmlGenericControl
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            dashDiv = __BuildControldivDash()
            parser.AddParsedSubObject(dashDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            dashRightDiv = __BuildControldiDashRight()
            parser.AddParsedSubObject(dashRightDiv)
            ' hidLastCount is plain markup with no name attribute, so it has no page field, is not
            ' posted with the form, and can only be read by client script. It starts at -1.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <input type=""hidden"" id=""hidLastCount"" value=""-1"" />" & vbCrLf & "            "))
            curPageHidden = __BuildControlhidCurpage()
            parser.AddParsedSubObject(curPageHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            buttonsDiv = __BuildControldivButtons()
            parser.AddParsedSubObject(buttonsDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <div id=""DivLegendBar"" style=""height: 20px;"">" & vbCrLf & "                " & vbCrLf & "            </div>" & vbCrLf & "        "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlUpdatePanel1() As UpdatePanel
            Dim panel As New UpdatePanel()
            UpdatePanel1 = panel
            panel.TemplateControl = Me
            ' The dashboard controls are created only when the panel instantiates this template,
            ' so their fields stay unset until then.
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control3))
            panel.ID = "UpdatePanel1"
            Return panel
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlContent2(ByVal __ctrl As Control)
            Dim progress As UpdateProgress
            Dim panel As UpdatePanel
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            ' The progress control is added before the panel, which fixes their order in
            ' ContentPlaceHolder1's output.
            progress = __BuildControldivLoadMessage()
            parser.AddParsedSubObject(progress)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            panel = __BuildControlUpdatePanel1()
            parser.AddParsedSubObject(panel)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As radiology_radiologydashboards_aspx)
            __ctrl.Title = ""
            ' The master page is set before the content templates are registered. The keys "head"
            ' and "ContentPlaceHolder1" must match placeholder IDs in RadiologyMaster.master.
            __ctrl.MasterPageFile = "~/Radiology/RadiologyMaster.master"
            ' Culture is initialized here, before any content template is registered or
            ' instantiated.
            Me.InitializeCulture()
            Me.AddContentTemplate("head", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControlContent1)))
            Me.AddContentTemplate("ContentPlaceHolder1", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControlContent2)))
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' This must run before __BuildControlTree, because resource-based literals read their
            ' text through this pointer.
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation, so form, query string and cookie values are checked
            ' when the page first reads them, and suspicious markup raises an exception.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -632124144
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Only forwards to the base class; the page lifecycle, including FrameworkInitialize,
            ' runs from there.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
