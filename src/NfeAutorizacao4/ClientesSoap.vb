' Wraps two SOAP endpoints as client classes: NFeAutorizacao4 posts either an XmlNode to
' nfeAutorizacaoLote or a string to nfeAutorizacaoLoteZip, and NFeRetAutorizacao4 posts an XmlNode
' to nfeRetAutorizacaoLote; each call returns the nfeResultMsg element as an XmlNode. Synchronous
' methods go through Invoke and block, while the Async overloads go through InvokeAsync with a
' cached callback that wraps InvokeCompletedEventArgs in a per-operation args class and raises the
' matching Completed event. Each client reads its starting URL from My.MySettings and records
' whether UseDefaultCredentials came from a caller, so a later Url change can turn credentials off
' only when the constructor turned them on. nfeMonitoria is the header type that the first
' client's two operations read back from responses.
Namespace NfeAutorizacao4
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     Global.System.Diagnostics.DebuggerStepThrough(),  _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Web.Services.WebServiceBindingAttribute(Name:="NFeAutorizacao4Soap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAut"& _ 
        "orizacao4")>  _
    Public Class NFeAutorizacao4
        Inherits Global.System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing store for the nfeMonitoria header; both operations declare it with direction
        ''' Out, so the framework fills it from each response, and it is meant to be read after a
        ''' call returns, not set before one.
        ''' </summary>
        Private nfeMonitoriaValueField As nfeMonitoria
        
        ''' <summary>
        ''' Created on the first async call and reused by every later one, so repeated calls share
        ''' one delegate instead of building a new one each time.
        ''' </summary>
        Private nfeAutorizacaoLoteOperationCompleted As Global.System.Threading.SendOrPostCallback
        
        Private nfeAutorizacaoLoteZipOperationCompleted As Global.System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor itself switched on default credentials for a local URL;
        ''' any assignment through the shadowed UseDefaultCredentials property sets it True, after
        ''' which the Url setter never touches credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter rather than MyBase.Url, so the credential check
            ' in that setter runs on the settings value too.
            Me.Url = My.MySettings.Default.nServerApp_NfeAutorizacao4_NFeAutorizacao4
            ' Example: a settings URL with host localhost and port 8080 passes the check (8080 >=
            ' 1024), so default credentials are turned on but left marked as not explicit; any
            ' other URL leaves credentials as they are and marks them explicit so later Url
            ' changes won't reset them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Property nfeMonitoriaValue() As nfeMonitoria
            Get
                Return Me.nfeMonitoriaValueField
            End Get
            Set
                Me.nfeMonitoriaValueField = value
            End Set
        End Property
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are switched off only when all three hold: the current URL is local,
                ' the constructor rather than a caller enabled credentials, and the new URL is not
                ' local. Example: moving from localhost port 8080 to a remote host clears
                ' UseDefaultCredentials; moving to localhost port 9000 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, because the shadowed setter would mark
                    ' the value as explicit and stop this check from applying again.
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
                ' Any caller assignment counts as explicit, even one that repeats the current
                ' value, so from here on the Url setter leaves credentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeAutorizacaoLoteCompleted As nfeAutorizacaoLoteCompletedEventHandler
        
        Public Event nfeAutorizacaoLoteZipCompleted As nfeAutorizacaoLoteZipCompletedEventHandler
        
        ''' <summary>
        ''' Sends nfeDadosMsg as the bare body element and blocks until the reply arrives; Invoke
        ''' returns the reply's values as an array whose first item is the nfeResultMsg node, which
        ''' can be Nothing because the element is declared nullable. SOAP faults come back as
        ''' exceptions thrown from Invoke.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapHeaderAttribute("nfeMonitoriaValue", Direction:=Global.System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4/nfeAutorizacaoLote", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeAutorizacaoLote(<Global.System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4")> ByVal nfeDadosMsg As Global.System.Xml.XmlNode) As <Global.System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4", IsNullable:=true)> Global.System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("nfeAutorizacaoLote", New Object() {nfeDadosMsg})
            Return CType(results(0),Global.System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeAutorizacaoLoteAsync(ByVal nfeDadosMsg As Global.System.Xml.XmlNode)
            Me.nfeAutorizacaoLoteAsync(nfeDadosMsg, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once; the outcome arrives later through nfeAutorizacaoLoteCompleted, carrying
        ''' userState back unchanged so a handler can tell concurrent calls apart and CancelAsync
        ''' can target this one.
        ''' </summary>
        Public Overloads Sub nfeAutorizacaoLoteAsync(ByVal nfeDadosMsg As Global.System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeAutorizacaoLoteOperationCompleted Is Nothing) Then
                Me.nfeAutorizacaoLoteOperationCompleted = AddressOf Me.OnnfeAutorizacaoLoteOperationCompleted
            End If
            Me.InvokeAsync("nfeAutorizacaoLote", New Object() {nfeDadosMsg}, Me.nfeAutorizacaoLoteOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once per finished async call; when no handler is attached the result is dropped,
        ''' otherwise the untyped framework args are rewrapped so handlers get a typed Result.
        ''' </summary>
        Private Sub OnnfeAutorizacaoLoteOperationCompleted(ByVal arg As Object)
            ' nfeAutorizacaoLoteCompletedEvent is the backing field VB declares for the event;
            ' checking it avoids building args that no handler would read.
            If (Not (Me.nfeAutorizacaoLoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As Global.System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,Global.System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeAutorizacaoLoteCompleted(Me, New nfeAutorizacaoLoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same flow as nfeAutorizacaoLote, but the body element nfeDadosMsgZip is a string rather
        ''' than an XmlNode; the reply element and the Out header are the same.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapHeaderAttribute("nfeMonitoriaValue", Direction:=Global.System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4/nfeAutorizacaoLoteZip", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeAutorizacaoLoteZip(<Global.System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4")> ByVal nfeDadosMsgZip As String) As <Global.System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4", IsNullable:=true)> Global.System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("nfeAutorizacaoLoteZip", New Object() {nfeDadosMsgZip})
            Return CType(results(0),Global.System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeAutorizacaoLoteZipAsync(ByVal nfeDadosMsgZip As String)
            Me.nfeAutorizacaoLoteZipAsync(nfeDadosMsgZip, Nothing)
        End Sub
        
        ''' <summary>
        ''' Shares the lazily created callback pattern of nfeAutorizacaoLoteAsync and reports
        ''' through nfeAutorizacaoLoteZipCompleted.
        ''' </summary>
        Public Overloads Sub nfeAutorizacaoLoteZipAsync(ByVal nfeDadosMsgZip As String, ByVal userState As Object)
            If (Me.nfeAutorizacaoLoteZipOperationCompleted Is Nothing) Then
                Me.nfeAutorizacaoLoteZipOperationCompleted = AddressOf Me.OnnfeAutorizacaoLoteZipOperationCompleted
            End If
            Me.InvokeAsync("nfeAutorizacaoLoteZip", New Object() {nfeDadosMsgZip}, Me.nfeAutorizacaoLoteZipOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeAutorizacaoLoteZipOperationCompleted(ByVal arg As Object)
            If (Not (Me.nfeAutorizacaoLoteZipCompletedEvent) Is Nothing) Then
                Dim invokeArgs As Global.System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,Global.System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeAutorizacaoLoteZipCompleted(Me, New nfeAutorizacaoLoteZipCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call started with this userState; its Completed event then
        ''' reports Cancelled, and reading Result on those args throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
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
    
    ''' <summary>
    ''' Filled from the response header by XML deserialization; nomeServidor and dhServidor map to
    ''' child elements of the same names in the declared namespace.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     Global.System.SerializableAttribute(),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4"),  _
     Global.System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4", IsNullable:=false)>  _
    Public Class nfeMonitoria
        Inherits Global.System.Web.Services.Protocols.SoapHeader
        
        Private nomeServidorField As String
        
        Private dhServidorField As String
        
        ''' <summary>
        ''' Receives any attributes on the header element that match no property, so unexpected
        ''' attributes are kept rather than discarded during deserialization.
        ''' </summary>
        Private anyAttrField() As Global.System.Xml.XmlAttribute
        
        Public Property nomeServidor() As String
            Get
                Return Me.nomeServidorField
            End Get
            Set
                Me.nomeServidorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept as raw text; nothing in this class parses or checks it as a date.
        ''' </summary>
        Public Property dhServidor() As String
            Get
                Return Me.dhServidorField
            End Get
            Set
                Me.dhServidorField = value
            End Set
        End Property
        
        <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As Global.System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub nfeAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteCompletedEventArgs)
    
    ''' <summary>
    ''' Typed wrapper over AsyncCompletedEventArgs that keeps the raw results array handed over by
    ''' InvokeAsync.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeAutorizacaoLoteCompletedEventArgs
        Inherits Global.System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As Global.System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws when the call failed or was cancelled, so handlers
        ''' should check Error and Cancelled before reading this; otherwise the first results item
        ''' is the nfeResultMsg node.
        ''' </summary>
        Public ReadOnly Property Result() As Global.System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Global.System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub nfeAutorizacaoLoteZipCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteZipCompletedEventArgs)
    
    ''' <summary>
    ''' Same shape as nfeAutorizacaoLoteCompletedEventArgs, for the zip operation's results.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeAutorizacaoLoteZipCompletedEventArgs
        Inherits Global.System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As Global.System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Global.System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Global.System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace

Namespace NfeRetAutorizacao4
    
    ''' <summary>
    ''' Mirrors NFeAutorizacao4 for the single nfeRetAutorizacaoLote operation, with its own
    ''' settings entry and no SOAP header member.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     Global.System.Diagnostics.DebuggerStepThrough(),  _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Web.Services.WebServiceBindingAttribute(Name:="NFeRetAutorizacao4Soap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAut"& _ 
        "orizacao4")>  _
    Public Class NFeRetAutorizacao4
        Inherits Global.System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private nfeRetAutorizacaoLoteOperationCompleted As Global.System.Threading.SendOrPostCallback
        
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Same constructor logic as NFeAutorizacao4: a local URL turns on default credentials
            ' without marking them explicit, anything else marks them explicit.
            Me.Url = My.MySettings.Default.nServerApp_NfeRetAutorizacao4_NFeRetAutorizacao4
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
                ' Same three-part rule as NFeAutorizacao4.Url: credentials are dropped only when
                ' leaving a local URL whose credentials the constructor set.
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
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeRetAutorizacaoLoteCompleted As nfeRetAutorizacaoLoteCompletedEventHandler
        
        ''' <summary>
        ''' Unlike the first client's operations there is no SoapHeader attribute here, so no
        ''' response header is read back.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4/nfeRetAutorizacaoL"& _ 
            "ote", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRetAutorizacaoLote(<Global.System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4")> ByVal nfeDadosMsg As Global.System.Xml.XmlNode) As <Global.System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4", IsNullable:=true)> Global.System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("nfeRetAutorizacaoLote", New Object() {nfeDadosMsg})
            Return CType(results(0),Global.System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeRetAutorizacaoLoteAsync(ByVal nfeDadosMsg As Global.System.Xml.XmlNode)
            Me.nfeRetAutorizacaoLoteAsync(nfeDadosMsg, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion is reported through nfeRetAutorizacaoLoteCompleted, with userState returned
        ''' as given.
        ''' </summary>
        Public Overloads Sub nfeRetAutorizacaoLoteAsync(ByVal nfeDadosMsg As Global.System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeRetAutorizacaoLoteOperationCompleted Is Nothing) Then
                Me.nfeRetAutorizacaoLoteOperationCompleted = AddressOf Me.OnnfeRetAutorizacaoLoteOperationCompleted
            End If
            Me.InvokeAsync("nfeRetAutorizacaoLote", New Object() {nfeDadosMsg}, Me.nfeRetAutorizacaoLoteOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRetAutorizacaoLoteOperationCompleted(ByVal arg As Object)
            If (Not (Me.nfeRetAutorizacaoLoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As Global.System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,Global.System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeRetAutorizacaoLoteCompleted(Me, New nfeRetAutorizacaoLoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Identical rule to NFeAutorizacao4.IsLocalFileSystemWebService: True only for host
        ''' localhost on port 1024 or above.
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
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub nfeRetAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoLoteCompletedEventArgs)
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeRetAutorizacaoLoteCompletedEventArgs
        Inherits Global.System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As Global.System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on failure or cancellation before indexing the results, as in the other Completed
        ''' args classes.
        ''' </summary>
        Public ReadOnly Property Result() As Global.System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Global.System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
