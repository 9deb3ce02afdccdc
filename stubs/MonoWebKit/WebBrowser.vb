' A stand-in for the browser engine, not a renderer: Mono's WebBrowser control loads it through its plug point
' (MONO_BROWSER_ENGINE=webkit loads assembly mono-webkit and creates Mono.WebKit.WebBrowser). AngleSharp parses
' the page and AngleSharp.Js (Jint) runs its scripts; nothing is painted. Only what the control and the program
' call works; every other member throws NotSupportedException.
' Mono.WebBrowser.IWebBrowser has an event whose delegate returns a value, which Visual Basic cannot declare, so
' each engine object is handed out behind a proxy that answers for its interface and calls the member of the same
' name and parameters on the object.
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports AngleSharp
Imports AngleSharp.Scripting
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Global.Mono.WebKit

    <EngineProxyAttribute>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class EngineProxyAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return CType(Engine.Proxy(New Engine(), GetType(IWebBrowser)), MarshalByRefObject)
        End Function
    End Class

    'answers for one interface and calls the member of the same name and parameters on its target
    Public Class EngineProxy
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly target As Object
        Private ReadOnly interfaceType As Type

        Public Sub New(target As Object, interfaceType As Type)
            MyBase.New(GetType(WebBrowser))
            Me.target = target
            Me.interfaceType = interfaceType
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim methodCall As IMethodCallMessage = CType(msg, IMethodCallMessage)
            If TypeOf msg Is IConstructionCallMessage Then
                'the engine is made already; the proxy stands for it
                Return New ConstructionReturn()
            End If
            Dim method As MethodInfo = target.GetType().GetMethod(methodCall.MethodName, CType(methodCall.MethodSignature, Type()))
            If method Is Nothing Then
                Return New ReturnMessage(New NotSupportedException(interfaceType.Name & "." & methodCall.MethodName), methodCall)
            End If
            Try
                Return New ReturnMessage(method.Invoke(target, methodCall.Args), Nothing, 0, methodCall.LogicalCallContext, methodCall)
            Catch ex As TargetInvocationException
                'the call returns through remoting, which carries only serializable exceptions
                Dim inner As Exception = ex.InnerException
                Return New ReturnMessage(If(inner.GetType().IsSerializable, inner, New InvalidOperationException(inner.Message)), methodCall)
            End Try
        End Function

        Private Class ConstructionReturn
            Inherits ReturnMessage
            Implements IConstructionReturnMessage, IMethodReturnMessage

            Public Sub New()
                MyBase.New(Nothing, Nothing, 0, Nothing, Nothing)
            End Sub

            Public ReadOnly Property NoOutArgs As Object() Implements IMethodReturnMessage.OutArgs
                Get
                    Return New Object() {}
                End Get
            End Property
        End Class

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return fromType.IsAssignableFrom(interfaceType)
        End Function

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName
            Get
                Return interfaceType.FullName
            End Get
            Set(value As String)
            End Set
        End Property
    End Class

    Public Class Engine
        Private control As System.Windows.Forms.WebBrowser
        Friend ReadOnly scripting As New JsScriptingService()
        Private page As IDocument

        Public Event LoadStarted As LoadStartedEventHandler
        Public Event LoadCommited As LoadCommitedEventHandler
        Public Event LoadFinished As LoadFinishedEventHandler
        'the control listens to these; the stand-in never raises them
        Public Event Alert As AlertEventHandler
        Public Event ContextMenuShown As ContextMenuEventHandler
        Public Event Focus As EventHandler
        Public Event MouseClick As NodeEventHandler
        Public Event ProgressChanged As ProgressChangedEventHandler
        Public Event SecurityChanged As SecurityChangedEventHandler
        Public Event StatusChanged As StatusChangedEventHandler

        Public Sub add_CreateNewWindow(value As CreateNewWindowEventHandler)
        End Sub

        Friend Shared Function Proxy(target As Object, interfaceType As Type) As Object
            Return New EngineProxy(target, interfaceType).GetTransparentProxy()
        End Function

        Public Function Load(handle As IntPtr, width As Integer, height As Integer) As Boolean
            control = CType(System.Windows.Forms.Control.FromHandle(handle), System.Windows.Forms.WebBrowser)
            Return True
        End Function

        Public ReadOnly Property Navigation As INavigation
            Get
                Return CType(Proxy(Me, GetType(INavigation)), INavigation)
            End Get
        End Property

        Public Sub Go(url As String)
            Dim address As String = New Uri(url.Replace("\", "/")).AbsoluteUri
            'the page loads from the message loop, as a real engine's does
            control.BeginInvoke(New Action(Sub() Open(address)))
        End Sub

        Private Sub Open(address As String)
            RaiseEvent LoadStarted(Me, New LoadStartedEventArgs(address, Nothing))
            RaiseEvent LoadCommited(Me, New LoadCommitedEventArgs(address))
            Dim html As String = System.IO.File.ReadAllText(New Uri(address).LocalPath)
            Dim context As IBrowsingContext = BrowsingContext.[New](Configuration.Default.With(scripting))
            page = CType(Proxy(New Document(Me, context.OpenAsync(Function(response) response.Content(html).Address(address)).Result), GetType(IDocument)), IDocument)
            RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(address))
        End Sub

        Public ReadOnly Property Document As IDocument
            Get
                Return page
            End Get
        End Property

        'window.external is the control's ObjectForScripting at the time of the call
        Friend Sub SetExternal(document As AngleSharp.Dom.IDocument)
            scripting.GetOrCreateJint(document).SetValue("external", control.ObjectForScripting)
        End Sub

        'the control reloads when its form is enabled or disabled; the page keeps its state instead
        Public Sub Reload([option] As ReloadOption)
        End Sub

        Public Sub Shutdown()
        End Sub

        Public Sub Activate()
        End Sub

        Public Sub Deactivate()
        End Sub

        Public Sub FocusOut()
        End Sub

        Public Sub Resize(width As Integer, height As Integer)
        End Sub
    End Class

    Public Class Node
        Protected ReadOnly engine As Engine
        Private ReadOnly target As AngleSharp.Dom.INode

        Public Sub New(engine As Engine, target As AngleSharp.Dom.INode)
            Me.engine = engine
            Me.target = target
        End Sub

        Public Sub AttachEventHandler(eventName As String, handler As EventHandler)
            target.AddEventListener(eventName.Substring(2), Sub(sender, e) handler(Me, EventArgs.Empty))
        End Sub

        Public Sub FireEvent(eventName As String)
            engine.SetExternal(target.Owner)
            target.Dispatch(New AngleSharp.Dom.Events.Event(eventName.Substring(2), True, True))
        End Sub
    End Class

    Public Class Document
        Inherits Node

        Private ReadOnly page As AngleSharp.Dom.IDocument

        Public Sub New(engine As Engine, page As AngleSharp.Dom.IDocument)
            MyBase.New(engine, page)
            Me.page = page
        End Sub

        Public Function GetElementById(id As String) As IElement
            Dim found As AngleSharp.Dom.IElement = page.GetElementById(id)
            Return If(found Is Nothing, Nothing, CType(Engine.Proxy(New Element(engine, found), GetType(IElement)), IElement))
        End Function

        Public Function InvokeScript(script As String) As String
            engine.SetExternal(page)
            Return Convert.ToString(engine.scripting.EvaluateScript(page, script, "text/javascript", page.Url))
        End Function
    End Class

    Public Class Element
        Inherits Node

        Private ReadOnly element As AngleSharp.Dom.IElement

        Public Sub New(engine As Engine, element As AngleSharp.Dom.IElement)
            MyBase.New(engine, element)
            Me.element = element
        End Sub

        'as in Internet Explorer, "value" is the field's current value
        Public Function GetAttribute(name As String) As String
            Return If(name = "value", CObj(element).Value, element.GetAttribute(name))
        End Function

        Public Sub SetAttribute(name As String, value As String)
            If name = "value" Then
                CObj(element).Value = value
            Else
                element.SetAttribute(name, value)
            End If
        End Sub

        Public ReadOnly Property InnerText As String
            Get
                Return element.TextContent
            End Get
        End Property
    End Class

End Namespace
