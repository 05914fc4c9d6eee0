' Answers sync requests posted to ~/srv.aspx. At Init it reads the license object from application
' state and asks HelpersAutoprov.Service.GetServiceType which service the request targets. For
' MasterSync it hands the license and the raw request body to MasterSync.ReceiveSyncRequest, then
' streams the resulting response back using the license's saltKey. The ASP.srv_aspx subclass binds
' the class to its path, builds a fixed, empty HTML document as the control tree, turns off
' name-based event wiring and raises the request timeout.
Partial Class ServerSyncPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Hooked up by a Handles clause, which matters because SupportAutoEvents returns False in the
    ''' subclass. Init fires after FrameworkInitialize has built the control tree, so sync handling
    ''' runs before any rendering.
    ''' </summary>
    Private Sub ServerSyncPage_Init(sender As Object, e As EventArgs) Handles Me.Init

        '---------------------------------------
        'DÉTECTION SI LA LICENCE SERVEUR EST PRÉSENTE
        '---------------------------------------
        ' Application state is shared by all users, not kept per session. If nothing is stored
        ' under this key, the cast gives Nothing, and reading saltKey below then throws.
        Dim xLicense = CType(Application.Item("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)

        '---------------------------------------
        'GESTION DE LA REQUETE
        '---------------------------------------
        Select Case HelpersAutoprov.Service.GetServiceType()

            ' Only MasterSync is handled here. For any other service type the handler does
            ' nothing, and the page goes on to render its static empty markup.
            Case AutoprovSharedLibs.Enums.Services.ServiceType.MasterSync
                ManageMasterSync(xLicense, Request.InputStream)

        End Select
    End Sub

#Region "MasterSync"

    ''' <summary>
    ''' The body is consumed and turned into a SyncResponse first, and only then is that response
    ''' written out. The same license goes to both calls, and its saltKey is used only for the
    ''' outgoing response.
    ''' </summary>
    Private Sub ManageMasterSync(xLicense As AutoprovLibs.ServerLicense.Lic, requestInputStream As IO.Stream)
        Dim localResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse
        localResponse = MasterSync.ReceiveSyncRequest(xLicense, requestInputStream)

        'SYNCED
        MasterSync.StreamSyncResponse(localResponse, xLicense.saltKey)
    End Sub
#End Region

End Class

Namespace ASP
    ''' <summary>
    ''' Inherits ServerSyncPage, so the Init handler above runs for every request to ~/srv.aspx.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope>
    Public Class srv_aspx
        Inherits Global.ServerSyncPage

        <DebuggerNonUserCode>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/srv.aspx"
            ' ScriptTimeout is counted in seconds, so this limit lies far beyond any ordinary
            ' request length.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' With False, handlers named like Page_Load are not hooked up automatically. Only Handles
        ''' clauses, as on ServerSyncPage_Init, take effect.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode>
        Private Function BuildDocumentStart() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            Return literal
        End Function

        <DebuggerNonUserCode>
        Private Function BuildTitle() As System.Web.UI.HtmlControls.HtmlTitle
            Dim title As New System.Web.UI.HtmlControls.HtmlTitle()
            Return title
        End Function

        <DebuggerNonUserCode>
        Private Function BuildHead() As System.Web.UI.HtmlControls.HtmlHead
            ' "head" becomes the control's ID. The empty HtmlTitle is its only child, so a title
            ' element with no text is rendered.
            Dim head As New System.Web.UI.HtmlControls.HtmlHead("head")
            Dim title As System.Web.UI.HtmlControls.HtmlTitle = BuildTitle()
            Dim parser As System.Web.UI.IParserAccessor = head
            parser.AddParsedSubObject(title)
            Return head
        End Function

        <DebuggerNonUserCode>
        Private Function BuildBodyStart() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
            Return literal
        End Function

        <DebuggerNonUserCode>
        Private Function BuildFormContent() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & "        <div>" & vbCrLf & "        </div>" & vbCrLf & "    ")
            Return literal
        End Function

        <DebuggerNonUserCode>
        Private Function BuildForm() As System.Web.UI.HtmlControls.HtmlForm
            Dim form As New System.Web.UI.HtmlControls.HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim content As System.Web.UI.LiteralControl = BuildFormContent()
            Dim parser As System.Web.UI.IParserAccessor = form
            parser.AddParsedSubObject(content)
            Return form
        End Function

        <DebuggerNonUserCode>
        Private Function BuildDocumentEnd() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Return literal
        End Function

        <DebuggerNonUserCode>
        Private Sub BuildControlTree(ctrl As srv_aspx)
            ' Culture is set before any child exists. Children are then added in output order:
            ' doctype and html open, head, body open, form, closing tags.
            InitializeCulture()
            Dim documentStart As System.Web.UI.LiteralControl = BuildDocumentStart()
            Dim parser As System.Web.UI.IParserAccessor = ctrl
            parser.AddParsedSubObject(documentStart)
            Dim head As System.Web.UI.HtmlControls.HtmlHead = BuildHead()
            parser.AddParsedSubObject(head)
            Dim bodyStart As System.Web.UI.LiteralControl = BuildBodyStart()
            parser.AddParsedSubObject(bodyStart)
            Dim form As System.Web.UI.HtmlControls.HtmlForm = BuildForm()
            parser.AddParsedSubObject(form)
            Dim documentEnd As System.Web.UI.LiteralControl = BuildDocumentEnd()
            parser.AddParsedSubObject(documentEnd)
        End Sub

        <DebuggerNonUserCode>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            ' Marks Form, QueryString and Cookies for validation when they are first read. The
            ' body read through Request.InputStream is not one of those collections.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -1616687229
        End Function

        <DebuggerNonUserCode>
        Public Overrides Sub ProcessRequest(context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
