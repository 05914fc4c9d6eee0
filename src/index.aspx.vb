' Renders a static, empty page and does nothing else, since the index class has no members.
' ASP.index_aspx binds it to ~/index.aspx and builds the same document as the srv page: an empty
' title, a body holding a form with ID form1, and an empty div inside that form.
Partial Class index
    Inherits System.Web.UI.Page

End Class

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope>
    Public Class index_aspx
        Inherits Global.index

        <DebuggerNonUserCode>
        Public Sub New()
            ' Sets the path the page reports for itself. The ~/ prefix resolves against the
            ' application root.
            Me.AppRelativeVirtualPath = "~/index.aspx"
            ' Same timeout in seconds as the srv page. Here it only bounds the rendering of static
            ' markup.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Automatic event wiring is off and index declares no Handles clauses, so no page event
        ''' handler of its own runs.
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
            ' The field and the ID both read form1, so the field and a FindControl("form1") lookup
            ' return the same control.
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
        Private Sub BuildControlTree(ctrl As index_aspx)
            ' Children are appended in the order they appear in the output, so reordering these
            ' calls reorders the rendered HTML.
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
            ' Request validation is armed here, although nothing in this page reads from the
            ' request.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode>
        Public Overrides Function GetTypeHashCode() As Integer
            ' Same constant as srv_aspx returns.
            Return -1616687229
        End Function

        <DebuggerNonUserCode>
        Public Overrides Sub ProcessRequest(context As System.Web.HttpContext)
            ' Passes the request unchanged to the base page lifecycle.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
