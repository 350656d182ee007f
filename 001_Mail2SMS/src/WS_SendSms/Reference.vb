Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WS_SendSms
    
    ''' <summary>
    ''' SOAP client proxy for a single SendSms operation. Its default Url comes from My.Settings,
    ''' and Srvc_Mail2SMS overwrites it before each call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="sendSmsSoap", [Namespace]:="http://FreebieSMS.co.uk")>  _
    Public Class sendSms
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private SendSmsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen explicitly, so the Url setter knows
        ''' whether it may change that choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.Mail2SMS_WS_SendSms_sendSms
            ' A localhost URL on port 1024 or higher turns on default credentials without marking
            ' them as explicitly chosen.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are turned off only when moving from a local URL to a
                ' non-local one while they were never set explicitly. This keeps the Windows
                ' identity from being sent to the new host.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any explicit assignment marks the choice, so later Url changes leave it alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event SendSmsCompleted As SendSmsCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://FreebieSMS.co.uk/SendSms", RequestNamespace:="http://FreebieSMS.co.uk", ResponseNamespace:="http://FreebieSMS.co.uk", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SendSms(ByVal FromName As String, ByVal FromNumber As String, ByVal ToNumber As String, ByVal Message As String, ByVal locale As String)
            ' Synchronous call; a SOAP fault or HTTP error is raised as an exception, which the
            ' service's Try around SendSms catches.
            Me.Invoke("SendSms", New Object() {FromName, FromNumber, ToNumber, Message, locale})
        End Sub
        
        Public Overloads Sub SendSmsAsync(ByVal FromName As String, ByVal FromNumber As String, ByVal ToNumber As String, ByVal Message As String, ByVal locale As String)
            Me.SendSmsAsync(FromName, FromNumber, ToNumber, Message, locale, Nothing)
        End Sub
        
        Public Overloads Sub SendSmsAsync(ByVal FromName As String, ByVal FromNumber As String, ByVal ToNumber As String, ByVal Message As String, ByVal locale As String, ByVal userState As Object)
            ' The completion callback is created once and reused by every later asynchronous call.
            If (Me.SendSmsOperationCompleted Is Nothing) Then
                Me.SendSmsOperationCompleted = AddressOf Me.OnSendSmsOperationCompleted
            End If
            Me.InvokeAsync("SendSms", New Object() {FromName, FromNumber, ToNumber, Message, locale}, Me.SendSmsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendSmsOperationCompleted(ByVal arg As Object)
            ' SendSmsCompletedEvent is the hidden field behind the event, so the event is raised
            ' only when a handler is attached.
            If (Not (Me.SendSmsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendSmsCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for host "localhost" in any case on port 1024 or higher. Nothing or an
        ''' empty string returns False, and any other string must parse as a Uri.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub SendSmsCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
