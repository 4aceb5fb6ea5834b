' Builds the page's controls in code and renders an XHTML document. Its head holds a title, a
' literal the code-behind fills, and a script that opens a GetScreenWidth function seeded with the
' session's PasswordListID; the body's onload calls that function. The constructor loads the
' shared string resource and the file dependencies once. FrameworkInitialize then points the page
' at that resource before building the tree, because the head's custom render delegate writes the
' rest of the script from it after rendering its two child controls.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class passwords_shared_default_getscreenwidth_aspx
        Inherits Global.passwords_shared_default_getscreenwidth

        ''' <summary>
        ''' These fields are shared by every instance of the page, so only the first constructor
        ''' call in the application domain reads the resource and builds the dependency list.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/passwords/shared/default_getscreenwidth.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' dependencies(1) declares two elements, indexes 0 and 1: the markup file and its
                ' code-behind, so a change to either one invalidates the page.
                Dim dependencies(1) As String
                dependencies(0) = "~/passwords/shared/default_getscreenwidth.aspx"
                dependencies(1) = "~/passwords/shared/default_getscreenwidth.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds, so 30000000 allows roughly 347 days per
            ' request.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' Page_Load is attached through a Handles clause in the code-behind, so name-based
                ' automatic event wiring is not needed.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlTitle
            Dim ctrl As New HtmlTitle()
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControllitHead() As Literal
            Dim ctrl As New Literal()
            ' The new literal is stored in the page's litHead field so that Page_Load can assign
            ' its Text before rendering.
            litHead = ctrl
            ctrl.ID = "litHead"
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlHead
            Dim ctrl As New HtmlHead("head")
            Dim title As HtmlTitle = __BuildControl__control4()
            Dim head As Literal
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(title)
            head = __BuildControllitHead()
            parser.AddParsedSubObject(head)
            ' The head's normal rendering is replaced by __Render__control3, which depends on the
            ' title and litHead being added in exactly this order.
            ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf __Render__control3))
            Return ctrl
        End Function

        Private Sub __Render__control3(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            ' Index 0 is the title and index 1 is litHead, matching the order in which
            ' __BuildControl__control3 added them.
            parameterContainer.Controls(0).RenderControl(__w)
            parameterContainer.Controls(1).RenderControl(__w)
            __w.Write(vbCrLf & "    <script type=""text/javascript"" language=""javascript"">" & vbCrLf & vbCrLf & "        function GetScreenWidth() {" & vbCrLf & "            var PasswordListID = '")
            ' The list id is escaped for use inside the single-quoted JavaScript literal, and
            ' Convert.ToString turns a missing session value into an empty string.
            __w.Write(HttpUtility.JavaScriptStringEncode(Convert.ToString(Session("PasswordListID"))))
            ' The remaining 606 bytes of the script are written from the page's string resource,
            ' starting at offset 0; this works only after FrameworkInitialize has set the resource
            ' pointer.
            Me.WriteUTF8ResourceString(__w, 0, 606, True)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As LiteralControl
            ' The onload handler calls the function whose opening lines the head's render delegate
            ' wrote.
            Dim ctrl As New LiteralControl(vbCrLf & "<body onload=""GetScreenWidth()"">" & vbCrLf & "    ")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "    <div>" & vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    ")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim ctrl As New HtmlForm()
            form1 = ctrl
            ctrl.ID = "form1"
            Dim content As LiteralControl = __BuildControl__control6()
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(content)
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As passwords_shared_default_getscreenwidth_aspx)
            __ctrl.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            InitializeCulture()
            Dim header As LiteralControl = __BuildControl__control2()
            Dim head As HtmlHead
            Dim body As LiteralControl
            Dim form As HtmlForm
            Dim footer As LiteralControl
            Dim parser As IParserAccessor = __ctrl
            ' Children are added in document order: doctype and html opening, head, body opening,
            ' form, then closing tags. The page renders them in that same order.
            parser.AddParsedSubObject(header)
            head = __BuildControl__control3()
            parser.AddParsedSubObject(head)
            body = __BuildControl__control5()
            parser.AddParsedSubObject(body)
            form = __BuildControlform1()
            parser.AddParsedSubObject(form)
            footer = __BuildControl__control7()
            parser.AddParsedSubObject(footer)
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' This call must come before the tree is built, since the head's render delegate reads
            ' from this resource.
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Validation is switched on for query string, form and cookie values when they are
            ' later read, such as the SortSeed value read in Page_Load.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' A fixed value identifying this page type.
            Return 1212174013
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
