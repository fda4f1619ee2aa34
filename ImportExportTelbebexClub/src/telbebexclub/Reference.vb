' SOAP client proxy that calls two RPC operations, setOrder and getCardInfo, each sending one
' string and receiving one string. Each operation has a blocking form built on Invoke and an async
' form built on InvokeAsync. The async form routes completion through a lazily cached callback to
' a private handler, which raises a typed Completed event. The event args' Result rethrows any
' failure. The constructor reads the endpoint from application settings. The shadowed Url and
' UseDefaultCredentials properties share a flag, so that credentials switched on automatically for
' a local endpoint are turned off when the URL moves to a non-local host.
Namespace telbebexclub
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TelbebexClubBinding", [Namespace]:="urn:TelbebexClub")>  _
    Public Class TelbebexClub
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async setOrder call and reused by every later one.
        ''' </summary>
        Private setOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getCardInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on automatically for a local
        ''' endpoint; becomes true once the caller sets UseDefaultCredentials or when the initial
        ''' URL is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter; the base URL is not local yet, so no
            ' credentials change happens here.
            Me.Url = Global.ImportExportTelbebexClub.My.MySettings.Default.ImportExportTelbebexClub_telbebexclub_TelbebexClub
            ' Local means host "localhost" with port 1024 or higher; such endpoints get the
            ' current user's credentials without the caller asking.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Marking the choice as explicit keeps a later Url change from clearing
                ' credentials the caller sets.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the old URL is localhost on port 8080, the flag is false and the new
                ' URL is on a remote host, so credentials are cleared before switching. If the
                ' caller set UseDefaultCredentials itself, the flag is true and that choice
                ' survives the move.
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
                ' Any assignment, even of the current value, marks the setting as the caller's
                ' from then on.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event setOrderCompleted As setOrderCompletedEventHandler
        
        '''<remarks/>
        Public Event getCardInfoCompleted As getCardInfoCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:TelbebexClub#setOrder", RequestNamespace:="urn:TelbebexClub", ResponseNamespace:="urn:TelbebexClub")>  _
        Public Function setOrder(ByVal data As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' The data string is the only RPC parameter; element 0 of the response holds the part
            ' named "return".
            Dim results() As Object = Me.Invoke("setOrder", New Object() {data})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setOrderAsync(ByVal data As String)
            Me.setOrderAsync(data, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setOrderAsync(ByVal data As String, ByVal userState As Object)
            ' Caching the delegate avoids building a new one on each call.
            If (Me.setOrderOperationCompleted Is Nothing) Then
                Me.setOrderOperationCompleted = AddressOf Me.OnsetOrderOperationCompleted
            End If
            ' userState is handed back in the completion event and is the key CancelAsync uses to
            ' find this call.
            Me.InvokeAsync("setOrder", New Object() {data}, Me.setOrderOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetOrderOperationCompleted(ByVal arg As Object)
            ' With no subscriber the completion is dropped, including any error it carried.
            If (Not (Me.setOrderCompletedEvent) Is Nothing) Then
                ' InvokeAsync passes its callback an InvokeCompletedEventArgs carrying results,
                ' error, cancel flag and userState.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setOrderCompleted(Me, New setOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:TelbebexClub#getCardInfo", RequestNamespace:="urn:TelbebexClub", ResponseNamespace:="urn:TelbebexClub")>  _
        Public Function getCardInfo(ByVal data As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Same request shape as setOrder; only the operation name differs.
            Dim results() As Object = Me.Invoke("getCardInfo", New Object() {data})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getCardInfoAsync(ByVal data As String)
            Me.getCardInfoAsync(data, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getCardInfoAsync(ByVal data As String, ByVal userState As Object)
            ' Lazily cached like the setOrder callback.
            If (Me.getCardInfoOperationCompleted Is Nothing) Then
                Me.getCardInfoOperationCompleted = AddressOf Me.OngetCardInfoOperationCompleted
            End If
            Me.InvokeAsync("getCardInfo", New Object() {data}, Me.getCardInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetCardInfoOperationCompleted(ByVal arg As Object)
            ' Unsubscribed completions are discarded here too.
            If (Not (Me.getCardInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getCardInfoCompleted(Me, New getCardInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Affects only the pending async call started with this same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A null or empty URL counts as non-local, so the Uri constructor below never sees it;
            ' a relative or malformed URL would still make that constructor throw.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 8080 is local, while localhost on port 80 or a loopback
            ' IP address is not; the host match ignores letter case.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class setOrderCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Response parts as received from the completed call; only element 0 is read.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Rethrows the call's error wrapped in TargetInvocationException, or throws
                ' InvalidOperationException if the call was cancelled, so the results are never
                ' read after a failure.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class getCardInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Same failure and cancel checks as the setOrder result.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub setOrderCompletedEventHandler(ByVal sender As Object, ByVal e As setOrderCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub getCardInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getCardInfoCompletedEventArgs)
    
End Namespace
