Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Text.RegularExpressions
<DefaultProperty("Text"), ToolboxData("<{0}:pinEdit runat=server></{0}:pinEdit>"), Designer(GetType(pinEditDesign)), ValidationProperty("Text"), DefaultEvent("Change")> Public Class pinEdit
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.IPostBackDataHandler
    ''' <summary>
    ''' Raised from RaisePostDataChangedEvent, and only after LoadPostData has found posted editor
    ''' content that differs from the current Text.
    ''' </summary>
    Event Change(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Lowest number that checkLicense accepts from the two characters it parses out of the decoded
    ''' key; a smaller number makes the control run in evaluation mode.
    ''' </summary>
    Dim m_iEditVersionIntern As Integer = 40
    ''' <summary>
    ''' Fallback editor content. The Text getter returns it only when ViewState holds no "TEXT"
    ''' entry. LoadPostData overwrites it with the posted hidden-field value, and Render embeds it
    ''' in the hidden textarea.
    ''' </summary>
    Dim m_sText As String = ""
    Dim m_sLanguage As String = "EN"
    Dim m_enStyle As enStyle = enStyle.Style3
    Dim m_sFile As String = ""
    Dim m_sDocdir As String = ""
    Dim m_sImagedir As String = ""
    Dim m_enTextmode As enTextMode = enTextMode.HTMLBody
    Dim m_enHtmlmode As enHtmlMode = enHtmlMode.Body
    Dim m_sIntelliSenseKey As String = ""
    Dim m_sToolbar As String = ""
    Dim m_sToolbar_default As String = "T0102036504056466SE06070861SE0910SE1160121314151617625767SE99;T195620212223242526SE27282930SE31323334SE3536;T59383940414243444563SE4647SE48SE49505152SE3768695818;B535455"
    ''' <summary>
    ''' With the default BR, Render adds "&amp;rm=1" to the editor URL; P adds nothing.
    ''' </summary>
    Dim m_enreturnmode As enReturnMode = enReturnMode.BR
    Dim m_bHasmenu As Boolean = False
    ''' <summary>
    ''' Chooses how the toolbar reaches the editor. Only ToolbarDesigner sends the Toolbar string as
    ''' "&amp;tb", and only pinToolbar adds "&amp;si=1"; Script sends neither.
    ''' </summary>
    Dim m_enToolbarConfig As enToolbarConfiguration = enToolbarConfiguration.Script
    Dim m_sRelativePath As String = ""
    Dim m_sUserCode As String = ""
    Dim m_sRelativePathImage As String = ""
    Dim m_sRelativePathLink As String = ""
    Dim m_sUrlSaveAdapter As String = ""
    ''' <summary>
    ''' Render compares this value against the same literal and sends "&amp;ta" only when the value
    ''' has been changed to something non-empty. The next field follows the same rule with
    ''' "&amp;ia".
    ''' </summary>
    Dim m_sUrlTMAdapter As String = "adapter/textmoduleadapter.aspx"
    Dim m_sUrlIntellisenseAdapter As String = "adapter/intellisenseadapter.aspx"
    Dim m_bAutoFocus As Boolean = True
    Dim m_sEditorPath As String = ""
    ''' <summary>
    ''' Set by LoadPostData when the posted content differs from Text, and cleared by
    ''' RaisePostDataChangedEvent once Change has been raised, so each postback raises the event at
    ''' most once.
    ''' </summary>
    Dim m_bChanged As Boolean = False
    Dim m_bHierarchyBar As Boolean = False
    Dim m_bPrettyHtmlFormat As Boolean = True
    Dim m_bDebugMode As Boolean = False
    Dim m_sDialogFilterImage As String = "gif;jpg;jpeg;png;"
    Dim m_sDialogFilterDocment As String = "htm;html;txt;"
    Dim m_sDialogFilterLink As String = "htm;html;pdf;doc;"
    Dim m_sRelativeBaseImageUrl As String = ""
    Dim m_sRelativeBaseLinkUrl As String = ""
    Dim m_sStyleSheetUrl As String = ""
    Dim m_sAbsoluteImageUrl As String = ""
    Dim m_sAbsoluteImagePath As String = ""
    Dim m_sAbsoluteDocUrl As String = ""
    Dim m_sAbsoluteDocPath As String = ""
    Dim m_sAbsoluteTemplateUrl As String = ""
    Dim m_sAbsoluteTemplatePath As String = ""
    Dim m_bReadOnly As Boolean = False
    Dim m_bDocumentView As Boolean = False
    Dim m_bAttributeArea As Boolean = False
    Dim m_bSyntaxColoring As Boolean = True
    Dim m_bIsFirstTableRowHeader As Boolean = True
    Dim m_sLicenseKey As String = ""
    ''' <summary>
    ''' Declared as Object but only ever holds a Boolean. OnPreRender sets it to the negation of
    ''' checkLicense(), and the script-building code reads it through CBool.
    ''' </summary>
    Dim m_bIsEv As Object = True
    ''' <summary>
    ''' Only All has an effect: Render then adds "&amp;hm=2", while Body adds nothing to the editor
    ''' URL.
    ''' </summary>
    Public enum enHtmlMode
        Body = 1
        All = 2
    End Enum
    Public enum enReturnMode
        BR = 0
        P = 1
    End Enum
    ''' <summary>
    ''' The member values are not in declaration order. GetUpdateCode maps each member to the
    ''' client-side getter (editGetHtml, editGetText and so on) whose result is copied into the
    ''' hidden field on submit, so this choice decides which form of the content is posted back.
    ''' </summary>
    Public enum enTextMode
        Text = 1
        HTML = 0
        HTMLBody = 3
        XHTML = 2
        XHTMLBody = 6
        HTMLRelative = 4
        HTMLBodyRelative = 5
    End Enum
    Public enum enToolbarConfiguration
        'Toolbar designer
        ToolbarDesigner = 0
        Script = 1
        pinToolbar = 2
    End Enum
    ''' <summary>
    ''' Render turns these into style names for the "&amp;style" parameter: Style1 "Office", Style2
    ''' an empty name, Style3 "Office2003", Style4 "Office2003S".
    ''' </summary>
    Public enum enStyle
        Style1 = 0
        Style2 = 1
        Style3 = 2
        Style4 = 3
    End Enum

    ''' <summary>
    ''' Trimmed on assignment. checkLicense reads this key during every OnPreRender to decide
    ''' between licensed and evaluation script.
    ''' </summary>
    <Description("Defines the licence key."), Bindable(False), DefaultValue(1), Category("Behavior")> Public Property LicenseKey() As String
        Get
            Return m_sLicenseKey
        End Get
        Set(ByVal Value As String)
            m_sLicenseKey = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(True), Category("Appearance"), Description("Sets document view.")> Public Property FirstTableRowIsHeader() As Boolean
        Get
            Return m_bIsFirstTableRowHeader
        End Get
        Set(ByVal Value As Boolean)
            m_bIsFirstTableRowHeader = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(True), Category("Appearance"), Description("Sets document view.")> Public Property HTMLSyntaxColoring() As Boolean
        Get
            Return m_bSyntaxColoring
        End Get
        Set(ByVal Value As Boolean)
            m_bSyntaxColoring = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(False), Category("Appearance"), Description("Sets document view.")> Public Property AttributeArea() As Boolean
        Get
            Return m_bAttributeArea
        End Get
        Set(ByVal Value As Boolean)
            m_bAttributeArea = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(False), Category("Appearance"), Description("Sets document view.")> Public Property DocumentView() As Boolean
        Get
            Return m_bDocumentView
        End Get
        Set(ByVal Value As Boolean)
            m_bDocumentView = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(False), Category("Appearance"), Description("Sets read only mode.")> Public Property [ReadOnly]() As Boolean
        Get
            Return m_bReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_bReadOnly = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(False), Category("Appearance"), Description("Turns hierarchy bar on/off.")> Public Property HierarchyBar() As Boolean
        Get
            Return m_bHierarchyBar
        End Get
        Set(ByVal Value As Boolean)
            m_bHierarchyBar = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Appearance"), Description("Turns pretty format in HTML mode on/off.")> Public Property PrettyHtmlFormat() As Boolean
        Get
            Return m_bPrettyHtmlFormat
        End Get
        Set(ByVal Value As Boolean)
            m_bPrettyHtmlFormat = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Turns debug mode on/off. In debug mode the parameter check is on.")> Public Property DebugMode() As Boolean
        Get
            Return m_bDebugMode
        End Get
        Set(ByVal Value As Boolean)
            m_bDebugMode = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the file filter (extensions) for image dialog.")> Public Property DialogFilterImage() As String
        Get
            Return m_sDialogFilterImage
        End Get
        Set(ByVal Value As String)
            m_sDialogFilterImage = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the file filter (extensions) for open dialog.")> Public Property DialogFilterDocument() As String
        Get
            Return m_sDialogFilterDocment
        End Get
        Set(ByVal Value As String)
            m_sDialogFilterDocment = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the file filter (extensions) for link dialog.")> Public Property DialogFilterLink() As String
        Get
            Return m_sDialogFilterLink
        End Get
        Set(ByVal Value As String)
            m_sDialogFilterLink = Trim(Value)
        End Set
    End Property
    ''' <summary>
    ''' Sent to the editor as "&amp;rpi" when not empty. The next property is sent as "&amp;rpl" the
    ''' same way.
    ''' </summary>
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the full base url to which the image url is relative. Only valid in TextMode = HTMLxxxRel")> Public Property RelativeBaseImageUrl() As String
        Get
            Return m_sRelativeBaseImageUrl
        End Get
        Set(ByVal Value As String)
            m_sRelativeBaseImageUrl = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the full base url to which the link url is relative. Only valid in TextMode = HTMLxxxRel.")> Public Property RelativeBaseLinkUrl() As String
        Get
            Return m_sRelativeBaseLinkUrl
        End Get
        Set(ByVal Value As String)
            m_sRelativeBaseLinkUrl = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(""), Category("Action"), Description("Specifies the url of the editors document style sheet like 'http://myapp/mystyles/mystyle.css'.")> Public Property StyleSheetUrl() As String
        Get
            Return m_sStyleSheetUrl
        End Get
        Set(ByVal Value As String)
            m_sStyleSheetUrl = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(""), Category("Action"), Description("Specifies the URL of the 'editor' directory like 'http://myapp/mycomponents/editor/'. Must be in the same domain as the page that contains the editor.")> Public Property EditorDirectory() As String
        Get
            Return m_sEditorPath
        End Get
        Set(ByVal Value As String)
            ' Normalised by CheckStringAddSlash so it ends in "/"; for example "editor" becomes
            ' "editor/". Render appends "pinEdit.html?" directly to this value, and
            ' IsEditorFolderAvailable assigns through this setter when it locates the folder
            ' itself.
            m_sEditorPath = CheckStringAddSlash(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(True), Category("Action"), Description("Specifies if focus is set to editor after loading.")> Public Property Autofocus() As Boolean
        Get
            Return m_bAutoFocus
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoFocus = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the URL of the save adapter page.")> Public Property SaveAdapterUrl() As String
        Get
            Return m_sUrlSaveAdapter
        End Get
        Set(ByVal Value As String)
            m_sUrlSaveAdapter = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the URL of the text snippets adapter page.")> Public Property TextModuleAdapterUrl() As String
        Get
            Return m_sUrlTMAdapter
        End Get
        Set(ByVal Value As String)
            m_sUrlTMAdapter = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the URL of the intellisense adapter page.")> Public Property IntellisenseAdapterUrl() As String
        Get
            Return m_sUrlIntellisenseAdapter
        End Get
        Set(ByVal Value As String)
            m_sUrlIntellisenseAdapter = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Misc"), Description("Specifies the absolute physical path for images(insertion and upload).")> Public Property AbsoluteImagePath() As String
        Get
            Return m_sAbsoluteImagePath
        End Get
        Set(ByVal Value As String)
            ' CheckStringAddSlash also turns backslashes into forward slashes, so "C:\web\img" is
            ' stored as "C:/web/img/" before being sent as "&ipa". The other Absolute* properties
            ' below are normalised the same way.
            m_sAbsoluteImagePath = CheckStringAddSlash(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the absolute URL for images(insertion and upload).")> Public Property AbsoluteImageUrl() As String
        Get
            Return m_sAbsoluteImageUrl
        End Get
        Set(ByVal Value As String)
            m_sAbsoluteImageUrl = CheckStringAddSlash(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the absolute physical path for documents(insertion and upload).")> Public Property AbsoluteDocumentPath() As String
        Get
            Return m_sAbsoluteDocPath
        End Get
        Set(ByVal Value As String)
            m_sAbsoluteDocPath = CheckStringAddSlash(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the absolute URL for documents(insertion and upload).")> Public Property AbsoluteDocumentUrl() As String
        Get
            Return m_sAbsoluteDocUrl
        End Get
        Set(ByVal Value As String)
            m_sAbsoluteDocUrl = CheckStringAddSlash(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the absolute physical path for templates.")> Public Property AbsoluteTemplatePath() As String
        Get
            Return m_sAbsoluteTemplatePath
        End Get
        Set(ByVal Value As String)
            m_sAbsoluteTemplatePath = CheckStringAddSlash(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Specifies the absolute URL for templates.")> Public Property AbsoluteTemplateUrl() As String
        Get
            Return m_sAbsoluteTemplateUrl
        End Get
        Set(ByVal Value As String)
            m_sAbsoluteTemplateUrl = CheckStringAddSlash(Value)
        End Set
    End Property
    ''' <summary>
    ''' Unlike most string properties this value is not trimmed. It is sent unchanged as "&amp;uc"
    ''' when not empty.
    ''' </summary>
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Allows dynamic, external toolbar definition.")> Public Property UserCode() As String
        Get
            Return m_sUserCode
        End Get
        Set(ByVal Value As String)
            m_sUserCode = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Appearance"), Description("Use the built-in toolbar designer or a toolbar script in editor/config/config_toolbar.js or an external toolbar (pinToolbar).")> Public Property ToolbarConfiguration() As enToolbarConfiguration
        Get
            Return m_enToolbarConfig
        End Get
        Set(ByVal Value As enToolbarConfiguration)
            m_enToolbarConfig = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(False), Category("Appearance"), Description("Determines if menu is visible. Only available for built-in toolbar (not pinToolbar)")> Public Property Menu() As Boolean
        Get
            Return m_bHasmenu
        End Get
        Set(ByVal Value As Boolean)
            m_bHasmenu = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Determines if a <br> or a <p> tag is inserted after pressing RETURN.")> Public Property ReturnMode() As enReturnMode
        Get
            Return m_enreturnmode
        End Get
        Set(ByVal Value As enReturnMode)
            m_enreturnmode = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Category("Action"), Description("Sets the Intellisense key (for example --> . ")> Public Property IntellisenseKey() As String
        Get
            Return m_sIntelliSenseKey
        End Get
        Set(ByVal Value As String)
            m_sIntelliSenseKey = Trim(Value)
        End Set
    End Property
    ''' <summary>
    ''' Ignored unless ToolbarConfiguration is ToolbarDesigner; only in that mode does Render pass
    ''' it as "&amp;tb".
    ''' </summary>
    <Bindable(False), DefaultValue(""), Category("Appearance"), Description("Opens toolbar designer for built-in toolbar."), EditorAttribute(GetType(ToolbarEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property Toolbar() As String
        Get
            Return m_sToolbar
        End Get
        Set(ByVal Value As String)
            m_sToolbar = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(""), Description("Specifies file url for editing. Must be in the same domain."), EditorAttribute("System.Web.UI.Design.UrlEditor", GetType(System.Drawing.Design.UITypeEditor)), Category("Action")> Public Property File() As String
        Get
            Return m_sFile
        End Get
        Set(ByVal Value As String)
            m_sFile = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue("files"), Description("Specifies url relative to web application root where documents are accessed when using open/save dialog, i.e. files/user1/"), EditorAttribute("System.Web.UI.Design.UrlEditor", GetType(System.Drawing.Design.UITypeEditor)), Category("Action")> Public Property DocumentDir() As String
        Get
            Return m_sDocdir
        End Get
        Set(ByVal Value As String)
            ' Removes at most one leading and one trailing slash before trimming, so
            ' "/files/user1/" is stored as "files/user1". ImageDir below does the same.
            If Value.StartsWith("/") Then Value = Right(Value, Len(Value) - 1)
            If Value.EndsWith("/") Then Value = Left(Value, Len(Value) - 1)
            m_sDocdir = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue("images"), Description("Specifies url relative to web application root where images are read and uploaded, i.e. images/"), EditorAttribute("System.Web.UI.Design.UrlEditor", GetType(System.Drawing.Design.UITypeEditor)), Category("Action")> Public Property ImageDir() As String
        Get
            Return m_sImagedir
        End Get
        Set(ByVal Value As String)
            If Value.StartsWith("/") Then Value = Right(Value, Len(Value) - 1)
            If Value.EndsWith("/") Then Value = Left(Value, Len(Value) - 1)
            m_sImagedir = Trim(Value)
        End Set
    End Property
    ''' <summary>
    ''' ViewState wins over the field, so content restored from a previous request or written by
    ''' LoadPostData or Render is returned in preference to m_sText.
    ''' </summary>
    <Bindable(True), DefaultValue(""), Description("The editor content."), Category("Action")> Public Property Text() As String
        Get
            If (Not (IsNothing(Me.ViewState("TEXT")))) Then
                Return CType(Me.ViewState("TEXT"), String)
            End If
            Return m_sText
        End Get
        Set(ByVal Value As String)
            ' Stores the value in both places. ViewState is written only when it differs, and any
            ' exception during the ViewState comparison is swallowed, leaving m_sText already
            ' assigned.
            Try
                m_sText = Value
                If Me.ViewState("TEXT") <> m_sText Then
                    Me.ViewState("TEXT") = m_sText
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Description("Sets the language for tooltips, context menus and dialogs for built-in toolbar. Use 'EN' or 'DE' or define your own language."), Category("Action")> Public Property Language() As String
        Get
            Return m_sLanguage
        End Get
        Set(ByVal Value As String)
            m_sLanguage = Trim(Value)
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Description("Sets the toolbar style for built-in toolbar."), Category("Appearance")> Public Property DisplayStyle() As enStyle
        Get
            Return m_enStyle
        End Get
        Set(ByVal Value As enStyle)
            m_enStyle = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Description("Determines what kind of text is read from text property."), Category("Action")> Public Property TextMode() As enTextMode
        Get
            Return m_enTextmode
        End Get
        Set(ByVal Value As enTextMode)
            m_enTextmode = Value
        End Set
    End Property
    <Bindable(False), DefaultValue(0), Description("Determines if the html body or the complete html content is displayed in editors HTML mode"), Category("Appearance")> Public Property HtmlMode() As enHtmlMode
        Get
            Return m_enHtmlmode
        End Get
        Set(ByVal Value As enHtmlMode)
            m_enHtmlmode = Value
        End Set
    End Property

    ''' <summary>
    ''' Registering for postback makes the page call LoadPostData on every postback. This is needed
    ''' because the hidden field that carries the content is named HelperID, not this control's
    ''' UniqueID.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        If (Not (Me.Page) Is Nothing) Then
            Me.Page.RegisterRequiresPostBack(Me)
        End If
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        ' The license result is computed before any script is built, because both the evaluation
        ' script block and editOnEditorLoadedIntern depend on m_bIsEv.
        m_bIsEv = Not (checkLicense())
        If (Not (Me.Page) Is Nothing) Then
            Dim pageScript As String = ""
            Dim command As String = ""
            Dim format As String = Me.Page.GetPostBackClientEvent(Me, "")
            ' EVALUATION JS

            If Not (Me.Page.IsClientScriptBlockRegistered("pinEditEvaluation")) Then
                ' Registered once per page, and only in evaluation mode. The first call schedules
                ' an alert after 600000 ms (10 minutes), and the delayed function calls the
                ' scheduler again, so the alert repeats every 10 minutes.
                If CBool(m_bIsEv) Then
                    pageScript += "<script>" + ControlChars.CrLf
                    pageScript += "function __editShowEvaluationMessage() {"
                    pageScript = pageScript + "  window.setTimeout('__editShowEvaluationMessageDelay()',600000) ;}"
                    pageScript = pageScript + "function __editShowEvaluationMessageDelay(){"
                    pageScript = pageScript + "  alert('Thank you for using pinEdit evaluation !');"
                    pageScript = pageScript + "  __editShowEvaluationMessage();}"
                    pageScript = pageScript + "</script>" + ControlChars.CrLf
                    Me.Page.RegisterClientScriptBlock("pinEditEvaluation", pageScript)
                End If
            End If

            'UPDATE EVENT
            pageScript = "__editEditorUpdate('" + Me.ClientID + "');"
            ' On form submit the browser calls __editEditorUpdate with this control's ClientID,
            ' which copies the editor content into the hidden field before the data is posted.
            Me.Page.RegisterOnSubmitStatement(Me.ClientID, pageScript)
            ' Empty hidden field named "__<ClientID>_State". The update script fills it, and
            ' LoadPostData reads it back on the server.
            Me.Page.RegisterHiddenField(Me.HelperID, "")

            ' UPDATE JS
            If (Not (Me.Page.IsClientScriptBlockRegistered("pinEditUpdateEvent"))) Then

                pageScript = "<script>"
                pageScript = pageScript + "function __editEditorUpdate(id) {"
                pageScript = pageScript + Me.GetUpdateCode
                pageScript = pageScript + "}"
                pageScript = pageScript + "</script>"
                Me.Page.RegisterClientScriptBlock("pinEditUpdateEvent", pageScript)
            End If
            ' Registered on every call under a fixed key. The page keeps a single block per key,
            ' and the function simply forwards to __editEditorUpdate.
            pageScript = "<script>"
            pageScript = pageScript + "function editOnBlur(id) {"
            pageScript = pageScript + "  __editEditorUpdate(id);"
            pageScript = pageScript + "}"
            pageScript = pageScript + "</script>"
            Me.Page.RegisterClientScriptBlock("pinEditBlurEvent", pageScript)


            'Internal OnLoad
            If (((File = "") And (Not (Text = ""))) Or (Not (StyleSheetUrl = ""))) Then
                pageScript = "<script>"
                pageScript = pageScript + "function editOnEditorLoadedIntern(objEditor,id) {"
                ' In evaluation mode the loader starts the repeating alert; otherwise it calls
                ' __editSev on the editor object.
                If CBool(m_bIsEv) Then
                    pageScript = pageScript + "__editShowEvaluationMessage();" + ControlChars.CrLf
                Else
                    pageScript = pageScript + "objEditor.__editSev();" + ControlChars.CrLf
                End If

                pageScript = pageScript + "  objEditor.editWrite(document.getElementById(id + '_data').value);"
                pageScript = pageScript + "}"
                pageScript = pageScript + "</script>"
                Me.Page.RegisterClientScriptBlock("pinEditInitInternEvent", pageScript)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the posted hidden-field value with Text (ViewState first). A different value is
    ''' stored in ViewState and marks a change, and m_sText takes the posted value whenever the
    ''' field is present. It always returns True, so RaisePostDataChangedEvent runs on each postback
    ''' and m_bChanged decides whether Change fires.
    ''' </summary>
    Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
        Try
            'Text changed ?
            If (Not (IsNothing(postCollection.Item(Me.HelperID)))) Then
                If Me.Text <> postCollection.Item(Me.HelperID) Then
                    Me.ViewState("TEXT") = postCollection.Item(Me.HelperID)
                    m_bChanged = True
                End If
            End If
            'Set this in any case
            If (Not (IsNothing(postCollection.Item(Me.HelperID)))) Then
                m_sText = CStr(postCollection.Item(Me.HelperID))
            End If
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Resets the flag after raising, so a second call in the same request does not raise Change
    ''' again.
    ''' </summary>
    Public Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
        If m_bChanged Then
            RaiseEvent Change(Me, System.EventArgs.Empty)
            m_bChanged = False
        End If
    End Sub

    ''' <summary>
    ''' For ClientID "Editor1" this gives "__Editor1_State", the same name the client script builds
    ''' as '__' + id + '_State'.
    ''' </summary>
    Protected ReadOnly Property HelperID() As String
        Get
            Return "__" + Me.ClientID + "_State"
        End Get
    End Property

    ''' <summary>
    ''' Writes either an error message or, when the editor folder is found, an iframe pointing at
    ''' pinEdit.html with settings in the query string, followed by a hidden textarea holding the
    ''' initial content.
    ''' </summary>
    Protected Overrides Sub Render(ByVal ausgabe As System.Web.UI.HtmlTextWriter)
        Dim strHTML As String = ""
        Dim strStyle As String
        Dim strEditor As String = ""
        Dim strBrowserVersion As String
        Dim strTempCode As String
        Dim strBuffer As String

        ' EDITOR EXISTS ???
        If (Me.IsEditorFolderAvailable = False) Then
            strEditor = "<span style='border: 1px solid #c0c0c0; padding: 5px;'>"
            strEditor = strEditor + "<span style='z-index:10000;font-family: arial;font-size: 12px;color: red'>pinEdit error:&nbsp;&nbsp;</span>"
            strEditor = strEditor + "<span style='font-family: arial;font-size: 12px;'>'editor' directory not available in application root or 'EditorDirectory' property at &lt;" & Me.EditorDirectory & "&gt;</span>"
            strEditor = strEditor + "</span>"
            ausgabe.Write(strEditor)
        Else

            ' EDITOR URL
            If (Me.DisplayStyle = enStyle.Style1) Then
                strStyle = "Office"
            ElseIf (Me.DisplayStyle = enStyle.Style2) Then
                strStyle = ""
            ElseIf (Me.DisplayStyle = enStyle.Style3) Then
                strStyle = "Office2003"
            ElseIf (Me.DisplayStyle = enStyle.Style4) Then
                strStyle = "Office2003S"
            End If
            ' Border settings are cleared before AddAttributesToRender so that the control's own
            ' attributes, including id = ClientID, go onto the iframe without a border.
            Me.BorderStyle = System.Web.UI.WebControls.BorderStyle.NotSet
            Me.BorderWidth = 0
            Me.AddAttributesToRender(ausgabe)


            ' Each setting is added as a short query parameter. Optional string settings are
            ' skipped when empty, so the editor receives only what was configured.
            strEditor = Me.EditorDirectory + "pinEdit.html?"
            strEditor += "eu=" + Me.EditorDirectory
            strEditor += "&cu=" + Me.GetContextUrl()
            strEditor = strEditor + "&cp=" + Me.getContextPath
            strEditor = strEditor + "&af=" + IIf(Me.Autofocus, "1", "0")

            strEditor += "&lng=" + Me.Language
            strEditor += "&style=" + strStyle
            If (Not (File = "")) Then
                strEditor += "&url=" + File
            End If
            If (Not (DocumentDir = "")) Then
                strEditor += "&dd=" + DocumentDir
            End If
            If (Not (ImageDir = "")) Then
                strEditor += "&id=" + ImageDir
            End If
            If (Not (m_sToolbar = "") And m_enToolbarConfig = enToolbarConfiguration.ToolbarDesigner) Then
                strEditor += "&tb=" + m_sToolbar
            End If
            If (Not (Me.IntellisenseKey = "")) Then
                strEditor += "&is=" + Me.IntellisenseKey
            End If
            If (Me.HtmlMode = enHtmlMode.All) Then
                strEditor += "&hm=2"
            End If
            If (Me.ReturnMode = enReturnMode.BR) Then
                strEditor += "&rm=1"
            End If

            If (Me.Menu = True) Then
                strEditor += "&me=1"
            Else
                strEditor += "&me=0"
            End If

            If (Not (Me.UserCode = "")) Then
                strEditor += "&uc=" + Me.UserCode
            End If

            If (Not (Me.SaveAdapterUrl = "")) Then
                strEditor += "&sa=" + Me.SaveAdapterUrl
            End If
            ' Both adapter URLs are sent only when they are non-empty and differ from their
            ' default literal; the defaults produce no parameter.
            If (Not (Me.TextModuleAdapterUrl = "adapter/textmoduleadapter.aspx") And Not (Me.TextModuleAdapterUrl = "")) Then
                strEditor += "&ta=" + Me.TextModuleAdapterUrl
            End If
            If (Not (Me.IntellisenseAdapterUrl = "adapter/intellisenseadapter.aspx") And Not (Me.IntellisenseAdapterUrl = "")) Then
                strEditor += "&ia=" + Me.IntellisenseAdapterUrl
            End If
            If (m_enToolbarConfig = enToolbarConfiguration.pinToolbar) Then
                strEditor += "&si=1"
            End If
            If (Not (Me.AbsoluteImageUrl = "")) Then
                strEditor += "&iua=" + Me.AbsoluteImageUrl
            End If
            If (Not (Me.AbsoluteImagePath = "")) Then
                strEditor += "&ipa=" + Me.AbsoluteImagePath
            End If
            If (Not (Me.AbsoluteDocumentUrl = "")) Then
                strEditor += "&dua=" + Me.AbsoluteDocumentUrl
            End If
            If (Not (Me.AbsoluteDocumentPath = "")) Then
                strEditor += "&dpa=" + Me.AbsoluteDocumentPath
            End If
            If (Not (Me.AbsoluteTemplateUrl = "")) Then
                strEditor += "&tua=" + Me.AbsoluteTemplateUrl
            End If
            If (Not (Me.AbsoluteTemplatePath = "")) Then
                strEditor += "&tpa=" + Me.AbsoluteTemplatePath
            End If
            ' Flags are encoded in three ways: hb, pfo and dbm always send 1 or 0; ro, aa and dv
            ' are sent only when true; trh and sc are sent only as 0 when their default of true is
            ' switched off.
            If (Me.HierarchyBar) Then
                strEditor += "&hb=1"
            Else
                strEditor += "&hb=0"
            End If

            If (Not (Me.DialogFilterDocument = "")) Then
                strEditor += "&dfd=" + Me.DialogFilterDocument
            End If
            If (Not (Me.DialogFilterImage = "")) Then
                strEditor += "&dfi=" + Me.DialogFilterImage
            End If
            If (Not (Me.DialogFilterLink = "")) Then
                strEditor += "&dfl=" + Me.DialogFilterLink
            End If
            If (Me.PrettyHtmlFormat) Then
                strEditor += "&pfo=1"
            Else
                strEditor += "&pfo=0"
            End If
            If (Me.DebugMode) Then
                strEditor += "&dbm=1"
            Else
                strEditor += "&dbm=0"
            End If
            If (Not (Me.RelativeBaseImageUrl = "")) Then
                strEditor += "&rpi=" + Me.RelativeBaseImageUrl
            End If
            If (Not (Me.RelativeBaseLinkUrl = "")) Then
                strEditor += "&rpl=" + Me.RelativeBaseLinkUrl
            End If
            If (Me.ReadOnly) Then
                strEditor += "&ro=1"
            End If
            If (Me.AttributeArea) Then
                strEditor += "&aa=1"
            End If
            If (Me.DocumentView) Then
                strEditor += "&dv=1"
            End If
            If (Not (Me.FirstTableRowIsHeader)) Then
                strEditor += "&trh=0"
            End If
            If (Not (Me.HTMLSyntaxColoring)) Then
                strEditor += "&sc=0"
            End If

            ' The id written by AddAttributesToRender is ClientID, which is how the update script
            ' finds this frame with getElementById(id).
            ausgabe.AddAttribute("src", strEditor)
            ausgabe.AddAttribute("name", ClientID)
            ausgabe.AddAttribute("frameborder", "0")
            ausgabe.AddAttribute("value", "Needed")
            ausgabe.AddStyleAttribute("overflow", "hidden")
            ausgabe.AddAttribute("width", Me.Width.ToString)
            ausgabe.AddAttribute("height", Me.Height.ToString)
            ausgabe.RenderBeginTag("iframe")
            ausgabe.RenderEndTag()


            ' CHECK BROWSER - WINDOW FIX ???
            If ((UCase(Left(Me.Page.Request.Browser.Type, 2)) = "IE") And (Me.Page.Request.Browser.MajorVersion = 5) And (Me.Page.Request.Browser.MinorVersion = 0)) Then
                strBrowserVersion = "window"
            Else
                strBrowserVersion = "contentWindow"
            End If

            'GET DATA FROM URL
            strTempCode = ""
            ' The style sheet is fetched on the server and placed as a style block in front of the
            ' content. If the fetch fails or returns nothing, the plain content is used.
            If (Not (Me.m_sStyleSheetUrl = "")) Then
                strBuffer = Me.ReadFileFromUrl(Me.m_sStyleSheetUrl)
                If (Not (strBuffer = "")) Then
                    strTempCode = "<style>" + strBuffer + "</style>" + Me.m_sText
                Else
                    strTempCode = Me.m_sText
                End If
            Else
                strTempCode = Me.m_sText
            End If
            'should trigger update


            If (Me.ViewState("TEXT") <> strTempCode) Then
                Me.ViewState("TEXT") = strTempCode
            End If


            'Replace "</textarea>" with ###TEXTAREA### to prevent error in control
            If (strTempCode.ToLower().IndexOf("</textarea>") <> -1) Then
                strTempCode = Regex.Replace(strTempCode, "</textarea>", "###TEXTAREA###", RegexOptions.IgnoreCase)
                strTempCode = strTempCode.Replace("</TEXTAREA>", "###TEXTAREA###")
            End If
            ' The browser decodes entities inside textarea content, so "a &lt; b" is written as "a
            ' &amp;lt; b" and the textarea value reads "a &lt; b" again instead of "a < b".
            strTempCode = strTempCode.Replace ("&lt;","&amp;lt;")
            strTempCode = strTempCode.Replace ("&gt;","&amp;gt;")


            ' The id "<ClientID>_data" is the one editOnEditorLoadedIntern looks up to load the
            ' content into the editor.
            strHTML = strHTML + "<textarea style='visibility:hidden' id='" + (Me.ClientID + "_data'>") + strTempCode + "</textarea>"

            ausgabe.Write(strHTML)
        End If
    End Sub

    ''' <summary>
    ''' Plain GET with a 10 000 ms (10 second) timeout that reads the whole body as text. Any
    ''' failure, including a timeout or a non-success status, yields an empty string, and callers
    ''' treat that as "not available".
    ''' </summary>
    Private Function ReadFileFromUrl(ByVal sUrl As String) As String
        Dim response As HttpWebResponse
        Dim request As HttpWebRequest
        Dim strResult As String = ""

        Try
            request = CType(WebRequest.Create(sUrl), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 10000
            response = CType(request.GetResponse, HttpWebResponse)
            Dim reader As StreamReader = New StreamReader(response.GetResponseStream)
            strResult = reader.ReadToEnd
            reader.Close()
            response.Close()
            request.Abort()
        Catch ex As Exception
            strResult = ""
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Application path is forced to end in "/", so "/app" becomes "/app/". Without an
    ''' EditorDirectory it probes the disk for bin\editor and then editor, and sets EditorDirectory
    ''' to the first match. With one, it succeeds if pinEdit.html can be fetched over HTTP or read
    ''' from the mapped physical path; any exception returns False.
    ''' </summary>
    Private Function IsEditorFolderAvailable() As Boolean
        Dim sFile As String = ""
        Dim strAppFromPaht As String = ""

        Try
            strAppFromPaht = Me.Page.Request.ApplicationPath
        Catch ex As Exception
            strAppFromPaht = ""
        End Try

        If Not (strAppFromPaht.EndsWith("/")) Then
            strAppFromPaht = strAppFromPaht & "/"
        End If
        Try

            'Editor Directory is empty
            If (Me.EditorDirectory = "") Then

                'Find bin folder
                sFile = Me.Page.Request.PhysicalApplicationPath + "bin\editor\pinEdit.html"
                If System.IO.File.Exists(sFile) Then
                    EditorDirectory = strAppFromPaht + "bin/editor"
                    Return True
                End If

                sFile = Me.Page.Request.PhysicalApplicationPath + "editor\pinEdit.html"
                If System.IO.File.Exists(sFile) Then
                    EditorDirectory = strAppFromPaht + "editor"
                    Return True
                End If

            Else

                'Test URL
                sFile = Me.EditorDirectory + "pinEdit.html"
                ' An empty response counts as not found over HTTP, and the code then falls through
                ' to the file-system check below.
                Dim strbuffer = Me.ReadFileFromUrl(sFile)
                If (strbuffer <> "") Then 'File Exists on web server
                    Return True
                End If

                Dim sPathWithouFile As String
                ' Reading the whole file only proves that it exists and is readable. A missing
                ' file makes MapPath or the StreamReader throw, which the Catch turns into False.
                Dim sPhysicalPathWithFile As String = Me.Page.Server.MapPath(Me.EditorDirectory + "pinEdit.html")
                Dim sr As StreamReader = New StreamReader(sPhysicalPathWithFile)
                sPathWithouFile = sr.ReadToEnd()
                sr.Close()
                Return True


            End If

        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Physical application root with backslashes turned into forward slashes, sent to the editor
    ''' as "&amp;cp".
    ''' </summary>
    Private Function getContextPath()
        Return Me.Page.Request.PhysicalApplicationPath.Replace("\", "/")
    End Function

    Private Function GetContextUrl() As String
        Dim strUrl As String = ""
        Try
            If (Me.Page.Request.IsSecureConnection) Then
                strUrl = "https" + System.Uri.SchemeDelimiter + Me.Page.Request.Url.Host + Me.Page.Request.ApplicationPath
            Else
                strUrl = "http" + System.Uri.SchemeDelimiter + Me.Page.Request.Url.Host + Me.Page.Request.ApplicationPath
            End If
        Catch ex As Exception
            strUrl = ""
        End Try


        If Not (strUrl.EndsWith("/")) Then
            strUrl = strUrl + "/"
        End If
        Return strUrl
    End Function

    ''' <summary>
    ''' Trims, converts double and then single backslashes to "/", and appends "/" unless the result
    ''' is empty. For example, "\\srv\share" becomes "/srv/share/", while "" stays "".
    ''' </summary>
    Private Function CheckStringAddSlash(ByVal value As String) As String
        Dim strTmp As String = ""
        strTmp = Trim(value)
        strTmp = strTmp.Replace("\\", "/")
        strTmp = strTmp.Replace("\", "/")
        If ((Not (strTmp = "")) And (Not (strTmp.EndsWith("/")))) Then
            strTmp = strTmp & "/"
        End If
        Return strTmp
    End Function

    ''' <summary>
    ''' Builds the body of __editEditorUpdate(id), which copies the editor's content, in the form
    ''' chosen by TextMode, into the hidden "__&lt;id&gt;_State" field.
    ''' </summary>
    Private Function GetUpdateCode()
        Dim strDoc As String
        Dim strCode As String = ""
        strDoc = ""
        Dim strBrowserVersion As String = ""

        If (Me.m_enTextmode = enTextMode.HTML) Then
            strDoc = ".editGetHtml()"
        ElseIf (Me.m_enTextmode = enTextMode.Text) Then
            strDoc = ".editGetText()"
        ElseIf (Me.m_enTextmode = enTextMode.XHTML) Then
            strDoc = ".editGetXHtml()"
        ElseIf (Me.m_enTextmode = enTextMode.HTMLBody) Then
            strDoc = ".editGetBodyHtml()"
        ElseIf (Me.m_enTextmode = enTextMode.HTMLRelative) Then
            strDoc = ".editGetHtmlRel()"
        ElseIf (Me.m_enTextmode = enTextMode.HTMLBodyRelative) Then
            strDoc = ".editGetBodyHtmlRel()"
        ElseIf (Me.m_enTextmode = enTextMode.XHTMLBody) Then
            strDoc = ".editGetXHtmlBody()"
        End If

        ' Browsers reported as IE 5.0 reach the frame's document through "window"; all others use
        ' "contentWindow".
        If ((UCase(Left(Me.Page.Request.Browser.Type, 2)) = "IE") And (Me.Page.Request.Browser.MajorVersion = 5) And (Me.Page.Request.Browser.MinorVersion = 0)) Then
            strBrowserVersion = "window"
        Else
            strBrowserVersion = "contentWindow"
        End If

        'UPDATE CODE

        If (UCase(Left(Me.Page.Request.Browser.Type, 2)) = "IE") Then
            ' For IE in HTMLBody mode the result is "document.getElementById('__' + id +
            ' '_State').value = document.getElementById(id).contentWindow.editGetBodyHtml();".
            strCode = "document.getElementById('__' + id + '_State').value = document.getElementById(id)." + strBrowserVersion + strDoc + ";"
        Else
            ' For other browsers the hidden field is reached through the enclosing form. The loop
            ' walks up Parent to the first HtmlForm, and its ClientID is placed in an eval'd
            ' assignment of document.forms['<form>'].__<id>_State.value.
            Dim ctl As System.Web.UI.Control
            ctl = Me
            Do
                ctl = ctl.Parent
            Loop Until ctl.GetType Is GetType(System.Web.UI.HtmlControls.HtmlForm)
            strCode = "eval(""document.forms['" + ctl.ClientID + "'].__"" + id + ""_State.value = document.getElementById('"" + id + ""')." + strBrowserVersion + strDoc + """);"
        End If

        Return strCode
    End Function

    ''' <summary>
    ''' Reads the key as hexadecimal pairs, XORs each byte with 15 and collects the resulting
    ''' characters. The key is accepted only when the first four characters match a fixed tag and
    ''' characters 7–8 parse to a number not below m_iEditVersionIntern.
    ''' </summary>
    Private Function checkLicense() As Boolean
        Dim i As Integer
        Dim lcode As Long
        Dim strBase64_dec As String = ""
        Try
            For i = 0 To Me.m_sLicenseKey.Length - 1 Step 2
                lcode = CLng("&H" & Me.m_sLicenseKey.Substring(i, 2))
                strBase64_dec += Chr(CInt(lcode Xor 15))
            Next
            If (Not (strBase64_dec.Substring(0, 4) = "EDIT")) Then
                Return False
            ElseIf (CInt(strBase64_dec.Substring(6, 2)) < Me.m_iEditVersionIntern) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
End Class
