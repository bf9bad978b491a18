' Builds the fixed control tree of the page at ~/index.aspx on top of the index code-behind class
' and runs it through the standard page pipeline. FrameworkInitialize drives the work.
' __BuildControlTree asks a separate builder for each of the doctype literal, the head, the
' body-opening literal, the form and the closing literal, then appends them to the page in render
' order. Each builder reports its control to an optional trace helper. That helper is looked up
' once by reflection into a shared MethodInfo and skipped when it cannot be loaded. The file
' dependency list is also built into shared state and attached to every instance.
Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class index_aspx
        Inherits Global.index

        ''' <summary>
        ''' The first constructed instance fills __fileDependencies and sets this flag, so later
        ''' instances skip rebuilding the list.
        ''' </summary>
        Private Shared __initialized As Boolean

        Private Shared __fileDependencies As Object

        ''' <summary>
        ''' Resolved when the type is initialised. It stays Nothing when the helper type cannot be
        ''' loaded, and then every trace call does nothing.
        ''' </summary>
        Private Shared __PageInspector_SetTraceDataMethod As System.Reflection.MethodInfo = __PageInspector_LoadHelper("SetTraceData")

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            ' The two paths below are the markup and its code-behind. The wrapped list is passed
            ' to AddWrappedFileDependencies on every instance in FrameworkInitialize.
            Me.AppRelativeVirtualPath = "~/index.aspx"
            If Not __initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/index.aspx"
                dependencies(1) = "~/index.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds, so this lets a request run far past the
            ' default limit.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' Returning False means handlers are not bound by method name. The code-behind
                ' must attach them with Handles clauses, as index_Init does for Init.
                Return False
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 91, 68, True})
            Return literal
        End Function

        Private Shared Function __PageInspector_LoadHelper(ByVal helperName As String) As System.Reflection.MethodInfo
            ' Both throwOnError and ignoreCase are False, so a missing assembly or type yields
            ' Nothing instead of an exception.
            Dim helperType As Type = Type.GetType("Microsoft.WebTools.BrowserLink.Runtime.WebForms.TraceHelpers, Microsoft.WebTools.BrowserLink.Tracing, Version=16.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False, False)
            If helperType IsNot Nothing Then
                Return helperType.GetMethod(helperName)
            Else
                Return Nothing
            End If
        End Function

        Private Sub __PageInspector_SetTraceData(ByVal parameters As Object())
            If __PageInspector_SetTraceDataMethod IsNot Nothing Then
                ' The target is a shared method, hence the Nothing instance; the array becomes its
                ' argument list.
                __PageInspector_SetTraceDataMethod.Invoke(Nothing, parameters)
            End If
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlTitle
            Dim title As New HtmlTitle()
            Me.__PageInspector_SetTraceData(New Object() {title, Nothing, 186, 15, False})
            Return title
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim title As HtmlTitle = Me.__BuildControl__control4()
            Dim parser As IParserAccessor = head
            ' Adding the title through IParserAccessor nests it inside the head element, so it
            ' renders within <head>.
            parser.AddParsedSubObject(title)
            Me.__PageInspector_SetTraceData(New Object() {head, Nothing, 159, 51, False})
            Return head
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 210, 14, True})
            Return literal
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        <div>" & vbCrLf & "        </div>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 256, 37, True})
            Return literal
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim form As New HtmlForm()
            ' The form is stored on the page's form1 member before its child literal is added, so
            ' page code can reach it by that name.
            Me.form1 = form
            form.ID = "form1"
            Dim literal As LiteralControl = Me.__BuildControl__control6()
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(literal)
            Me.__PageInspector_SetTraceData(New Object() {form, Nothing, 224, 76, False})
            Return form
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 300, 20, True})
            Return literal
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As index_aspx)
            Me.InitializeCulture()
            Dim docType As LiteralControl = Me.__BuildControl__control2()
            ' Children render in the order they are appended: doctype, head, body start, form,
            ' body end.
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(docType)
            Dim head As HtmlHead = Me.__BuildControl__control3()
            parser.AddParsedSubObject(head)
            Dim bodyStart As LiteralControl = Me.__BuildControl__control5()
            parser.AddParsedSubObject(bodyStart)
            Dim form As HtmlForm = Me.__BuildControlform1()
            parser.AddParsedSubObject(form)
            Dim bodyEnd As LiteralControl = Me.__BuildControl__control7()
            parser.AddParsedSubObject(bodyEnd)
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation for the form, query string and cookie collections; the
            ' check is applied when those collections are read.
            Me.Request.ValidateInput()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a constant, so every instance of this page type reports the same hash.
            Return -1616687229
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace

Namespace __ASP
Partial Class FastObjectFactory_app_web_zoohghlq
    ''' <summary>
    ''' Returns a fresh page instance on each call, typed as Object.
    ''' </summary>
    Public Shared Function Create_ASP_index_aspx() As System.Object
        Return New ASP.index_aspx()
    End Function
End Class
End Namespace
