' Builds and renders the image upload page: a form holding a script manager, an update progress
' indicator and an update panel. The panel places a file upload, buttons, images and hidden inputs
' between slices of static markup. FrameworkInitialize sets the order: it points the page at the
' shared string resource, builds the control tree, registers file dependencies and marks input for
' validation. The shared fields are filled once, on the first constructor call where initialized
' is still False, and every later instance reuses them. RenderPage then writes the static markup
' around the form and inserts two HTML-encoded request values.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    ''' <summary>
    ''' Extends the EMR_ImageUpload class and implements IRequiresSessionState, which gives every
    ''' request to this page read-write access to session state.
    ''' </summary>
    <CompilerGlobalScope()>
    Public Class emr_imageupload_aspx
        Inherits Global.EMR_ImageUpload
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Starts False and is set True after the first constructor loads the shared resource and
        ''' dependency list, so later instances skip that work.
        ''' </summary>
        Private Shared initialized As Boolean
        ''' <summary>
        ''' Holds the page's static markup. The tree builders and RenderPage read slices of it by
        ''' offset and length once FrameworkInitialize has attached it with
        ''' SetStringResourcePointer.
        ''' </summary>
        Private Shared stringResource As Object
        ''' <summary>
        ''' Shadows hides the base member of the same name. It holds the wrapped dependency list for
        ''' the .aspx file and its code file, which each instance registers in FrameworkInitialize.
        ''' </summary>
        Private Shared Shadows fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/EMR/ImageUpload.aspx"
            If Not initialized Then
                stringResource = Me.ReadStringResource()
                ' A VB bound of 1 gives two elements, indexes 0 and 1, one per dependency path.
                Dim dependencies(1) As String
                dependencies(0) = "~/EMR/ImageUpload.aspx"
                dependencies(1) = "~/EMR/ImageUpload.aspx.vb"
                fileDependencies = GetWrappedFileDependencies(dependencies)
                initialized = True
            End If
            ' ScriptTimeout is in seconds, so 30,000,000 allows about 347 days (30,000,000 /
            ' 86,400). It is set on every construction, not only the first.
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' Returning False turns off name-based wiring of page events such as Page_Load.
                ' Handlers in the base class must be attached explicitly, with Handles or
                ' AddHandler, or they will not run.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function BuildControlScriptManager1() As ScriptManager
            Dim manager As New ScriptManager()
            ' Each builder stores its new control in the page field of the same name, so the code
            ' in the EMR_ImageUpload class can reach the control through that field.
            ScriptManager1 = manager
            manager.ID = "ScriptManager1"
            Return manager
        End Function

        <DebuggerNonUserCode()>
        Private Sub BuildProgressTemplate(container As Control)
            ' Children added through IParserAccessor become the container's child controls in the
            ' order added, so the order of these calls is the order in the markup.
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <div class=""divLoadStatus"" style=""top: 40px"">" & vbCrLf & "                Working...Please Wait...</div>" & vbCrLf & "        "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function BuildControlupdateProgress1() As UpdateProgress
            Dim progress As New UpdateProgress()
            updateProgress1 = progress
            ' The template is not built here. BuildProgressTemplate runs each time the progress
            ' control instantiates its template into a container.
            progress.ProgressTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildProgressTemplate))
            progress.ID = "updateProgress1"
            Return progress
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlbtnCanvasCrop() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btnCanvasCrop = button
            button.TemplateControl = Me
            ' Attributes set through IAttributeAccessor are rendered as HTML attributes. With
            ' display:none the button starts hidden.
            DirectCast(button, IAttributeAccessor).SetAttribute("type", "button")
            button.ID = "btnCanvasCrop"
            DirectCast(button, IAttributeAccessor).SetAttribute("class", "NewButton")
            DirectCast(button, IAttributeAccessor).SetAttribute("style", "display:none")
            button.Value = "Crop Photo"
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlFileUpload1() As FileUpload
            Dim upload As New FileUpload()
            FileUpload1 = upload
            upload.TemplateControl = Me
            ' The stylesheet skin is applied before the ID and attributes are set, so any value
            ' assigned afterwards overrides the skin's value for that property.
            upload.ApplyStyleSheetSkin(Me)
            upload.ID = "FileUpload1"
            DirectCast(upload, IAttributeAccessor).SetAttribute("style", "display:none")
            Return upload
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlbtnUploadImage() As Button
            Dim button As New Button()
            btnUploadImage = button
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "btnUploadImage"
            DirectCast(button, IAttributeAccessor).SetAttribute("style", "display:none")
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlbtnCrop() As Button
            Dim button As New Button()
            btnCrop = button
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            DirectCast(button, IAttributeAccessor).SetAttribute("class", "NewButton")
            button.ID = "btnCrop"
            DirectCast(button, IAttributeAccessor).SetAttribute("style", "display:none")
            button.Text = "Crop"
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlimgUpload() As HtmlImage
            Dim image As New HtmlImage()
            imgUpload = image
            image.TemplateControl = Me
            image.ID = "imgUpload"
            Return image
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlbtnSave() As Button
            Dim button As New Button()
            btnSave = button
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "btnSave"
            button.CssClass = "NewButton"
            ' The inline style hides the button at first and offsets it, with margin-left -33px,
            ' from the 50% left position.
            DirectCast(button, IAttributeAccessor).SetAttribute("style", "display:none;margin-left: -33px;left: 50%;margin-top: 3px;")
            button.Text = "Save Photo"
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlx1() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            x1 = hidden
            hidden.TemplateControl = Me
            ' The hidden inputs here and in the following builders render with their IDs as names.
            ' Their posted values are available to the page's code through the matching fields.
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "x1"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlx2() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            x2 = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "x2"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControly1() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            y1 = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "y1"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControly2() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            y2 = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "y2"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlw() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            w = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "w"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlh() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            h = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "h"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControltxtAspectRatioX() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            txtAspectRatioX = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "txtAspectRatioX"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControltxtAspectRatioY() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            txtAspectRatioY = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "txtAspectRatioY"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControltxtCanvasImage() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            txtCanvasImage = hidden
            hidden.TemplateControl = Me
            DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "txtCanvasImage"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlimgPreview() As HtmlImage
            Dim image As New HtmlImage()
            imgPreview = image
            image.TemplateControl = Me
            image.Src = ""
            image.ID = "imgPreview"
            DirectCast(image, IAttributeAccessor).SetAttribute("class", "jcrop-preview")
            image.Alt = "Preview"
            Return image
        End Function

        <DebuggerNonUserCode()>
        Private Sub BuildUpdatePanelContent(container As Control)
            Dim parser As IParserAccessor = container
            ' The resource slices are contiguous: 0+361 ends at 361, where the next slice starts,
            ' and 361+367 = 728, where the form's slice starts. Resizing one slice means shifting
            ' every later offset.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 361, True))
            parser.AddParsedSubObject(BuildControlbtnCanvasCrop())
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(361, 367, True))
            parser.AddParsedSubObject(BuildControlFileUpload1())
            parser.AddParsedSubObject(New LiteralControl("                  " & vbCrLf & "                    "))
            parser.AddParsedSubObject(BuildControlbtnUploadImage())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                      "))
            parser.AddParsedSubObject(BuildControlbtnCrop())
            ' This literal ends the markup before divImageContainer and opens that div, so the
            ' image and save button that follow render inside it.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                   </div>" & vbCrLf & "                   <div id=""divImageContainer"">" & vbCrLf & "                     "))
            parser.AddParsedSubObject(BuildControlimgUpload())
            parser.AddParsedSubObject(New LiteralControl("<br/>" & vbCrLf & "                     "))
            parser.AddParsedSubObject(BuildControlbtnSave())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    </div> " & vbCrLf & "                         "))
            parser.AddParsedSubObject(BuildControlx1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControlx2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControly1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControly2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControlw())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControlh())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControltxtAspectRatioX())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControltxtAspectRatioY())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            parser.AddParsedSubObject(BuildControltxtCanvasImage())
            ' After the last hidden input, the markup closes the container and opens a preview
            ' pane hidden by display:none. The preview image goes inside it.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    " & vbCrLf & "                  </div>" & vbCrLf & "                    <div id=""preview-pane"" style=""display:none"">" & vbCrLf & "                    <div class=""preview-container"">" & vbCrLf & "                      "))
            parser.AddParsedSubObject(BuildControlimgPreview())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    </div>" & vbCrLf & "                  </div>" & vbCrLf & "             "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function BuildCropTrigger() As PostBackTrigger
            Dim trigger As New PostBackTrigger()
            ' A PostBackTrigger makes this button send a full postback instead of a partial
            ' update. File upload contents are not posted in partial updates, so this matters.
            ' ControlID must match the ID set in BuildControlbtnCrop.
            trigger.ControlID = "btnCrop"
            Return trigger
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildUploadTrigger() As PostBackTrigger
            Dim trigger As New PostBackTrigger()
            ' This ID must match btnUploadImage as set in BuildControlbtnUploadImage, or the panel
            ' will not find the trigger control.
            trigger.ControlID = "btnUploadImage"
            Return trigger
        End Function

        <DebuggerNonUserCode()>
        Private Sub BuildUpdatePanelTriggers(triggers As UpdatePanelTriggerCollection)
            triggers.Add(BuildCropTrigger())
            triggers.Add(BuildUploadTrigger())
        End Sub

        <DebuggerNonUserCode()>
        Private Function BuildControlUpdatePanel5() As UpdatePanel
            Dim panel As New UpdatePanel()
            UpdatePanel5 = panel
            ' The content template is also built lazily: the panel calls BuildUpdatePanelContent
            ' when it instantiates its content.
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildUpdatePanelContent))
            panel.ID = "UpdatePanel5"
            ' Triggers are added after the ID is set, and the panel resolves them to controls by
            ' their ControlID strings.
            BuildUpdatePanelTriggers(panel.Triggers)
            Return panel
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildControlform1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(BuildControlScriptManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(BuildControlupdateProgress1())
            ' Offset 728 plus size 793 ends at 1521, exactly where RenderPage's first slice
            ' begins.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(728, 793, True))
            parser.AddParsedSubObject(BuildControlUpdatePanel5())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "      " & vbCrLf & "        </div>   " & vbCrLf & "    "))
            Return form
        End Function

        <DebuggerNonUserCode()>
        Private Sub BuildControlTree(page As emr_imageupload_aspx)
            ' Culture is set before any control is built, so culture-dependent values during
            ' construction use it.
            InitializeCulture()
            Dim parser As IParserAccessor = page
            ' The form is the page's only parsed child, which RenderPage relies on when it renders
            ' Controls(0).
            parser.AddParsedSubObject(BuildControlform1())
            ' The delegate replaces the page's normal child rendering, so RenderPage alone decides
            ' what markup goes around the form and in which order.
            page.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderPage))
        End Sub

        Private Sub RenderPage(writer As HtmlTextWriter, parameterContainer As Control)
            ' Slices continue the chain: 1521+1241 = 2762 and 2762+1368 = 4130, so the two request
            ' values are written at those boundaries.
            Me.WriteUTF8ResourceString(writer, 1521, 1241, True)
            ' Request("DoCode") looks in the query string, form, cookies and server variables in
            ' turn. The value is HTML-encoded before it goes into the markup. A missing value
            ' yields Nothing, and nothing is written.
            writer.Write(HttpUtility.HtmlEncode(Request("DoCode")))
            Me.WriteUTF8ResourceString(writer, 2762, 1368, True)
            ' Same as DoCode: the Popup value is HTML-encoded, and an absent key writes nothing.
            writer.Write(HttpUtility.HtmlEncode(Request("Popup")))
            Me.WriteUTF8ResourceString(writer, 4130, 11241, True)
            ' Controls(0) is the form added in BuildControlTree. Inserting another control ahead
            ' of it would make this line render that control instead.
            parameterContainer.Controls(0).RenderControl(writer)
            ' The closing body and html tags are written after the form, so the resource slice
            ' before it must leave both open.
            writer.Write(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' The resource pointer must be set before BuildControlTree, because the builders'
            ' CreateResourceBasedLiteralControl calls read from it.
            Me.SetStringResourcePointer(stringResource, 0)
            BuildControlTree(Me)
            AddWrappedFileDependencies(fileDependencies)
            ' ValidateInput marks the request collections so that ASP.NET request validation
            ' checks their values when they are first read, including the reads in RenderPage.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -413083652
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
