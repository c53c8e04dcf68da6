' Client proxy that sends 23 SOAP operations to one remote service over HTTP, with every operation
' carrying an authorization code string. Each operation can be called three ways: a blocking
' method that calls Invoke and casts element 0 of the reply; an Async overload without userState
' that forwards to the overload with userState; and that overload, which calls InvokeAsync with a
' per-operation callback created on first use. When an asynchronous call ends, its private
' On...OperationCompleted handler wraps the InvokeCompletedEventArgs in an operation-specific args
' object and raises the matching Completed event, but only if a handler is attached. The
' constructor and the shadowed Url and UseDefaultCredentials properties share one private flag
' that decides whether default credentials may be turned off again when the address changes.
Option Strict On
Option Explicit On


Namespace WelreZoLicenseService
    
    ''' <summary>
    ''' WebServiceBinding names the binding that the SOAP method attributes below belong to, and its
    ''' Namespace is the one every action, request namespace and response namespace in this class is
    ''' built on. XmlInclude of Object() registers object arrays with the XML serializer, so
    ''' Object() parameters and results can carry nested object arrays as elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/WelreZoLicense/Service1"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Object()))>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One completion callback per operation. Each is created the first time its Async overload
        ''' runs and is reused after that, so every asynchronous call of that operation, concurrent
        ''' or not, reports through the same delegate. InvokeAsync receives it and calls it back
        ''' with InvokeCompletedEventArgs when the request ends.
        ''' </summary>
        Private AddSerialNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddCompanyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CSVImportSerialNumbersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CSVImportCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CSVDeleteSerialNumbersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CSVDeleteCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ModifySerialNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMasterInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ModifyCompanyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteSerialNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteCompanyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSerialNumbersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSerialNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCompanyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ManualActivationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CSVImportActivationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportActivationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportSerialNumbersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLicenseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLicenseWithCodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMaintenanceDateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor itself switched default credentials on because the
        ''' address was local. It becomes true as soon as anything assigns UseDefaultCredentials
        ''' through this class, or when the constructor finds a non-local address. The Url setter
        ''' reads it to decide whether it may switch those credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowed Url property below, so its setter runs here too. The
            ' setter checks the current base address before storing the new one.
            Me.Url = "http://www.licensing-server.example/License/Service1.asmx"
            ' The fixed address has a host other than localhost and no explicit port, so the test
            ' is false and the Else branch runs. The If branch matters only if that address
            ' becomes a localhost one on port 1024 or higher.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Goes through the shadowed setter, which sets the flag to true. The next line
                ' must come after this one, so that the flag ends up false and marks these
                ' credentials as chosen automatically rather than by the caller.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local address counts as an explicit choice. Later Url changes therefore
                ' never alter UseDefaultCredentials, which keeps the base class's current value.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows rather than Overrides, so only code holding a Service1 reference gets this
        ''' behaviour. Setting Url through a base-class reference skips the credential adjustment
        ''' below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Turns automatically enabled default credentials off when moving from a local
                ' address to a non-local one. Example: if the object was built for localhost on
                ' port 8080, UseDefaultCredentials is true and the flag is false, so assigning a
                ' remote address switches credentials off. If the caller had ever set
                ' UseDefaultCredentials, the flag is true and the value stays. AndAlso
                ' short-circuits, so the new value is parsed only when the first two tests pass.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the explicit flag stays false. Using
                    ' Me.UseDefaultCredentials here would mark the choice as the caller's.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the test, because the test must see the old address in
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed like Url, so that every assignment made through Service1, whether true or
        ''' false, records that the caller made the choice. An assignment through a base-class
        ''' reference is not recorded.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Set after the base write. From here on, the Url setter leaves default
                ' credentials exactly as they are.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Completion events, one per operation, each raised only by its On...OperationCompleted
        ''' handler. For each event, Visual Basic keeps the attached handlers in a hidden field
        ''' named after the event plus the suffix Event, and those handlers test that field before
        ''' building event arguments.
        ''' </summary>
        Public Event AddSerialNumberCompleted As AddSerialNumberCompletedEventHandler
        
        Public Event AddCompanyCompleted As AddCompanyCompletedEventHandler
        
        Public Event CSVImportSerialNumbersCompleted As CSVImportSerialNumbersCompletedEventHandler
        
        Public Event CSVImportCompaniesCompleted As CSVImportCompaniesCompletedEventHandler
        
        Public Event CSVDeleteSerialNumbersCompleted As CSVDeleteSerialNumbersCompletedEventHandler
        
        Public Event CSVDeleteCompaniesCompleted As CSVDeleteCompaniesCompletedEventHandler
        
        Public Event ModifySerialNumberCompleted As ModifySerialNumberCompletedEventHandler
        
        Public Event GetMasterInfoCompleted As GetMasterInfoCompletedEventHandler
        
        Public Event ModifyCompanyCompleted As ModifyCompanyCompletedEventHandler
        
        Public Event DeleteSerialNumberCompleted As DeleteSerialNumberCompletedEventHandler
        
        Public Event DeleteCompanyCompleted As DeleteCompanyCompletedEventHandler
        
        Public Event GetSerialNumbersCompleted As GetSerialNumbersCompletedEventHandler
        
        Public Event GetSerialNumberCompleted As GetSerialNumberCompletedEventHandler
        
        Public Event GetCompaniesCompleted As GetCompaniesCompletedEventHandler
        
        Public Event GetCompanyCompleted As GetCompanyCompletedEventHandler
        
        Public Event ManualActivationsCompleted As ManualActivationsCompletedEventHandler
        
        Public Event CSVImportActivationsCompleted As CSVImportActivationsCompletedEventHandler
        
        Public Event ExportActivationsCompleted As ExportActivationsCompletedEventHandler
        
        Public Event ExportSerialNumbersCompleted As ExportSerialNumbersCompletedEventHandler
        
        Public Event ExportCompaniesCompleted As ExportCompaniesCompletedEventHandler
        
        Public Event GetLicenseCompleted As GetLicenseCompletedEventHandler
        
        Public Event GetLicenseWithCodeCompleted As GetLicenseWithCodeCompletedEventHandler
        
        Public Event GetMaintenanceDateCompleted As GetMaintenanceDateCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal with wrapped parameters: the arguments are written as child elements of
        ''' a single element named after the operation, in the request namespace, and the reply is
        ''' read from the matching response element. The action string is sent as the SOAPAction
        ''' header of the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/AddSerialNumber", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddSerialNumber(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String) As String
            ' Invoke looks up the method of this class whose name is passed, reads its SOAP
            ' attribute and parameter list by reflection, and serializes the array values in
            ' parameter order. So the string must equal the method's name, and the array must list
            ' the arguments in declaration order. It blocks until the reply arrives, and throws on
            ' transport failures and SOAP faults.
            Dim results() As Object = Me.Invoke("AddSerialNumber", New Object() {SerialNumberValues, AuthorizationCode})
            ' Element 0 of the results holds the operation's return value. CType throws
            ' InvalidCastException if that value is not a String, while a Nothing value is
            ' returned as Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the call with no caller token. The completion event's UserState is then Nothing,
        ''' so handlers cannot tell two such calls apart.
        ''' </summary>
        Public Overloads Sub AddSerialNumberAsync(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String)
            Me.AddSerialNumberAsync(SerialNumberValues, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub AddSerialNumberAsync(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String, ByVal userState As Object)
            ' The callback is created on the first asynchronous AddSerialNumber call and kept in
            ' its field. Because every call of this operation shares that one callback, only
            ' userState distinguishes concurrent calls when they complete.
            If (Me.AddSerialNumberOperationCompleted Is Nothing) Then
                Me.AddSerialNumberOperationCompleted = AddressOf Me.OnAddSerialNumberOperationCompleted
            End If
            ' Returns at once. The same name and parameter-order rules as Invoke apply. The
            ' result, error or cancellation later arrives in OnAddSerialNumberOperationCompleted,
            ' posted through the synchronization context captured when the call started.
            Me.InvokeAsync("AddSerialNumber", New Object() {SerialNumberValues, AuthorizationCode}, Me.AddSerialNumberOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is the InvokeCompletedEventArgs built by the base class. A failed or cancelled call
        ''' also comes here, with Error or Cancelled set instead of usable Results.
        ''' </summary>
        Private Sub OnAddSerialNumberOperationCompleted(ByVal arg As Object)
            ' The hidden handler field is Nothing when no one has subscribed. In that case the
            ' completion is dropped and no event arguments are built.
            If (Not (Me.AddSerialNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies Results, Error, Cancelled and UserState into the operation-specific args
                ' object, which is the only way a subscriber sees the outcome.
                RaiseEvent AddSerialNumberCompleted(Me, New AddSerialNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as AddSerialNumber, with company values in place of serial number values. The
        ''' Object() argument is serialized element by element, so every element must be of a type
        ''' the XML serializer can write.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/AddCompany", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddCompany(ByVal CompanyValues() As Object, ByVal AuthorizationCode As String) As String
            ' Values first, then the authorization code, matching the parameter list.
            Dim results() As Object = Me.Invoke("AddCompany", New Object() {CompanyValues, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub AddCompanyAsync(ByVal CompanyValues() As Object, ByVal AuthorizationCode As String)
            Me.AddCompanyAsync(CompanyValues, AuthorizationCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Overload that carries userState through to AddCompanyCompleted. Passing that same object
        ''' to CancelAsync cancels this call while it is still pending.
        ''' </summary>
        Public Overloads Sub AddCompanyAsync(ByVal CompanyValues() As Object, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.AddCompanyOperationCompleted Is Nothing) Then
                Me.AddCompanyOperationCompleted = AddressOf Me.OnAddCompanyOperationCompleted
            End If
            Me.InvokeAsync("AddCompany", New Object() {CompanyValues, AuthorizationCode}, Me.AddCompanyOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddCompanyOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddCompanyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised on the context captured when InvokeAsync started the call. When that call
                ' was started on a thread with a UI synchronization context, the handler runs back
                ' on that thread.
                RaiseEvent AddCompanyCompleted(Me, New AddCompanyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes a String() rather than an Object(). Each entry is sent as its own string element
        ''' inside the wrapped request, and this proxy does not split, quote or check the CSV text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/CSVImportSerialNumbers", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CSVImportSerialNumbers(ByVal CSVStrings() As String, ByVal AuthorizationCode As String) As String
            Dim results() As Object = Me.Invoke("CSVImportSerialNumbers", New Object() {CSVStrings, AuthorizationCode})
            ' The String reply is returned exactly as the service sent it; this class does not
            ' interpret it.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CSVImportSerialNumbersAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String)
            Me.CSVImportSerialNumbersAsync(CSVStrings, AuthorizationCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' The two-argument overload forwards here with Nothing as userState. Keep both in step if
        ''' a parameter is added.
        ''' </summary>
        Public Overloads Sub CSVImportSerialNumbersAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.CSVImportSerialNumbersOperationCompleted Is Nothing) Then
                Me.CSVImportSerialNumbersOperationCompleted = AddressOf Me.OnCSVImportSerialNumbersOperationCompleted
            End If
            Me.InvokeAsync("CSVImportSerialNumbers", New Object() {CSVStrings, AuthorizationCode}, Me.CSVImportSerialNumbersOperationCompleted, userState)
        End Sub
        
        Private Sub OnCSVImportSerialNumbersOperationCompleted(ByVal arg As Object)
            If (Not (Me.CSVImportSerialNumbersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The args object receives the raw Results array, whose element 0 would hold the
                ' same String reply that the blocking method returns.
                RaiseEvent CSVImportSerialNumbersCompleted(Me, New CSVImportSerialNumbersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Mirror of CSVImportSerialNumbers for companies: same argument layout and String reply.
        ''' Only the action, namespaces and operation name differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/CSVImportCompanies", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CSVImportCompanies(ByVal CSVStrings() As String, ByVal AuthorizationCode As String) As String
            ' Only this name string separates the call from the serial-number import. Because both
            ' methods have the same parameter list, putting the other name here would send the
            ' data to the other operation without any error.
            Dim results() As Object = Me.Invoke("CSVImportCompanies", New Object() {CSVStrings, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CSVImportCompaniesAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String)
            Me.CSVImportCompaniesAsync(CSVStrings, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub CSVImportCompaniesAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.CSVImportCompaniesOperationCompleted Is Nothing) Then
                Me.CSVImportCompaniesOperationCompleted = AddressOf Me.OnCSVImportCompaniesOperationCompleted
            End If
            ' The same name-string rule applies to InvokeAsync, which also resolves the method by
            ' this name.
            Me.InvokeAsync("CSVImportCompanies", New Object() {CSVStrings, AuthorizationCode}, Me.CSVImportCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnCSVImportCompaniesOperationCompleted(ByVal arg As Object)
            ' Checked before the cast, so nothing is allocated when no handler is attached.
            If (Not (Me.CSVImportCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CSVImportCompaniesCompleted(Me, New CSVImportCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Bulk delete with the same String() layout as the imports. The reply is a single String,
        ''' returned unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/CSVDeleteSerialNumbers", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CSVDeleteSerialNumbers(ByVal CSVStrings() As String, ByVal AuthorizationCode As String) As String
            ' Blocking call. On a UI thread, it freezes the interface until the service replies or
            ' the Timeout inherited from the base protocol class runs out, so the Async overloads
            ' below suit interactive callers.
            Dim results() As Object = Me.Invoke("CSVDeleteSerialNumbers", New Object() {CSVStrings, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CSVDeleteSerialNumbersAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String)
            Me.CSVDeleteSerialNumbersAsync(CSVStrings, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub CSVDeleteSerialNumbersAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            ' As with every operation, one callback serves every concurrent call of this
            ' operation.
            If (Me.CSVDeleteSerialNumbersOperationCompleted Is Nothing) Then
                Me.CSVDeleteSerialNumbersOperationCompleted = AddressOf Me.OnCSVDeleteSerialNumbersOperationCompleted
            End If
            Me.InvokeAsync("CSVDeleteSerialNumbers", New Object() {CSVStrings, AuthorizationCode}, Me.CSVDeleteSerialNumbersOperationCompleted, userState)
        End Sub
        
        Private Sub OnCSVDeleteSerialNumbersOperationCompleted(ByVal arg As Object)
            If (Not (Me.CSVDeleteSerialNumbersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Event handlers see Error set, not an exception thrown, when the asynchronous
                ' request fails.
                RaiseEvent CSVDeleteSerialNumbersCompleted(Me, New CSVDeleteSerialNumbersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Company counterpart of CSVDeleteSerialNumbers: a String() of lines plus the
        ''' authorization code in, and one String out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/CSVDeleteCompanies", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CSVDeleteCompanies(ByVal CSVStrings() As String, ByVal AuthorizationCode As String) As String
            Dim results() As Object = Me.Invoke("CSVDeleteCompanies", New Object() {CSVStrings, AuthorizationCode})
            ' A Nothing reply is returned as Nothing, so callers comparing the text should test
            ' for it first.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CSVDeleteCompaniesAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String)
            Me.CSVDeleteCompaniesAsync(CSVStrings, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub CSVDeleteCompaniesAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.CSVDeleteCompaniesOperationCompleted Is Nothing) Then
                Me.CSVDeleteCompaniesOperationCompleted = AddressOf Me.OnCSVDeleteCompaniesOperationCompleted
            End If
            ' The argument array must match the blocking method's parameter order, just as for
            ' Invoke.
            Me.InvokeAsync("CSVDeleteCompanies", New Object() {CSVStrings, AuthorizationCode}, Me.CSVDeleteCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnCSVDeleteCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.CSVDeleteCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Follows the same raise-only-if-subscribed rule as every other completion handler
                ' in this class.
                RaiseEvent CSVDeleteCompaniesCompleted(Me, New CSVDeleteCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same Object() values-plus-code layout as AddSerialNumber, so one values array built by a
        ''' caller fits either call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/ModifySerialNumber", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ModifySerialNumber(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String) As String
            ' Values first, code second, in declaration order.
            Dim results() As Object = Me.Invoke("ModifySerialNumber", New Object() {SerialNumberValues, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ModifySerialNumberAsync(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String)
            Me.ModifySerialNumberAsync(SerialNumberValues, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub ModifySerialNumberAsync(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.ModifySerialNumberOperationCompleted Is Nothing) Then
                Me.ModifySerialNumberOperationCompleted = AddressOf Me.OnModifySerialNumberOperationCompleted
            End If
            ' Results arrive only through ModifySerialNumberCompleted. With no subscriber, the
            ' outcome, including any error, is never seen.
            Me.InvokeAsync("ModifySerialNumber", New Object() {SerialNumberValues, AuthorizationCode}, Me.ModifySerialNumberOperationCompleted, userState)
        End Sub
        
        Private Sub OnModifySerialNumberOperationCompleted(ByVal arg As Object)
            If (Not (Me.ModifySerialNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ModifySerialNumberCompleted(Me, New ModifySerialNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the other value-taking operations, this one returns Object() rather than String.
        ''' The elements are whatever the serializer produced from the reply, so callers must check
        ''' each element's type before using it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetMasterInfo", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMasterInfo(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String) As Object()
            Dim results() As Object = Me.Invoke("GetMasterInfo", New Object() {SerialNumberValues, AuthorizationCode})
            ' CType to Object() fails with InvalidCastException only if the reply value is not an
            ' object array. A Nothing reply is returned as Nothing, so callers should test for it
            ' before indexing.
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetMasterInfoAsync(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String)
            Me.GetMasterInfoAsync(SerialNumberValues, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub GetMasterInfoAsync(ByVal SerialNumberValues() As Object, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.GetMasterInfoOperationCompleted Is Nothing) Then
                Me.GetMasterInfoOperationCompleted = AddressOf Me.OnGetMasterInfoOperationCompleted
            End If
            Me.InvokeAsync("GetMasterInfo", New Object() {SerialNumberValues, AuthorizationCode}, Me.GetMasterInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMasterInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMasterInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The args object receives the raw Results, with the Object() reply at element 0.
                RaiseEvent GetMasterInfoCompleted(Me, New GetMasterInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Company counterpart of ModifySerialNumber: an Object() of values plus the code, and a
        ''' String reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/ModifyCompany", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ModifyCompany(ByVal CompanyValues() As Object, ByVal AuthorizationCode As String) As String
            ' The elements of CompanyValues must be types the XML serializer can write, as for
            ' AddCompany.
            Dim results() As Object = Me.Invoke("ModifyCompany", New Object() {CompanyValues, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ModifyCompanyAsync(ByVal CompanyValues() As Object, ByVal AuthorizationCode As String)
            Me.ModifyCompanyAsync(CompanyValues, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub ModifyCompanyAsync(ByVal CompanyValues() As Object, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.ModifyCompanyOperationCompleted Is Nothing) Then
                Me.ModifyCompanyOperationCompleted = AddressOf Me.OnModifyCompanyOperationCompleted
            End If
            ' A distinct userState per call lets a handler match each reply to its request when
            ' several modifications run at once.
            Me.InvokeAsync("ModifyCompany", New Object() {CompanyValues, AuthorizationCode}, Me.ModifyCompanyOperationCompleted, userState)
        End Sub
        
        Private Sub OnModifyCompanyOperationCompleted(ByVal arg As Object)
            If (Not (Me.ModifyCompanyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ModifyCompanyCompleted(Me, New ModifyCompanyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes a single String serial number instead of an array. The serial number comes first
        ''' and the code second.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/DeleteSerialNumber", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteSerialNumber(ByVal SerialNumber As String, ByVal AuthorizationCode As String) As String
            ' Two plain strings, sent in declaration order.
            Dim results() As Object = Me.Invoke("DeleteSerialNumber", New Object() {SerialNumber, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub DeleteSerialNumberAsync(ByVal SerialNumber As String, ByVal AuthorizationCode As String)
            Me.DeleteSerialNumberAsync(SerialNumber, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub DeleteSerialNumberAsync(ByVal SerialNumber As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.DeleteSerialNumberOperationCompleted Is Nothing) Then
                Me.DeleteSerialNumberOperationCompleted = AddressOf Me.OnDeleteSerialNumberOperationCompleted
            End If
            ' The asynchronous form uses the same argument order as the blocking one.
            Me.InvokeAsync("DeleteSerialNumber", New Object() {SerialNumber, AuthorizationCode}, Me.DeleteSerialNumberOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteSerialNumberOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteSerialNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteSerialNumberCompleted(Me, New DeleteSerialNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Single-key delete for companies, in the same order as DeleteSerialNumber: key first,
        ''' code second.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/DeleteCompany", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteCompany(ByVal Company As String, ByVal AuthorizationCode As String) As String
            Dim results() As Object = Me.Invoke("DeleteCompany", New Object() {Company, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub DeleteCompanyAsync(ByVal Company As String, ByVal AuthorizationCode As String)
            Me.DeleteCompanyAsync(Company, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub DeleteCompanyAsync(ByVal Company As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.DeleteCompanyOperationCompleted Is Nothing) Then
                Me.DeleteCompanyOperationCompleted = AddressOf Me.OnDeleteCompanyOperationCompleted
            End If
            ' Starts the request and returns. The result comes back through
            ' DeleteCompanyCompleted.
            Me.InvokeAsync("DeleteCompany", New Object() {Company, AuthorizationCode}, Me.DeleteCompanyOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteCompanyOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteCompanyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteCompanyCompleted(Me, New DeleteCompanyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Only the authorization code is sent, so the argument array has one element, and the
        ''' Async overloads likewise pass a one-element array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetSerialNumbers", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSerialNumbers(ByVal AuthorizationCode As String) As Object()
            Dim results() As Object = Me.Invoke("GetSerialNumbers", New Object() {AuthorizationCode})
            ' The returned Object() is not checked here. Its elements must be cast by the caller.
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetSerialNumbersAsync(ByVal AuthorizationCode As String)
            Me.GetSerialNumbersAsync(AuthorizationCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' The overload that has no other inputs still needs userState, so that CancelAsync can
        ''' pick out this call.
        ''' </summary>
        Public Overloads Sub GetSerialNumbersAsync(ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.GetSerialNumbersOperationCompleted Is Nothing) Then
                Me.GetSerialNumbersOperationCompleted = AddressOf Me.OnGetSerialNumbersOperationCompleted
            End If
            Me.InvokeAsync("GetSerialNumbers", New Object() {AuthorizationCode}, Me.GetSerialNumbersOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSerialNumbersOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSerialNumbersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSerialNumbersCompleted(Me, New GetSerialNumbersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter order is the reverse of DeleteSerialNumber: the authorization code comes
        ''' first here. The argument array follows this order, so positional arguments must not be
        ''' copied over from the delete call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetSerialNumber", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSerialNumber(ByVal AuthorizationCode As String, ByVal SerialNumber As String) As Object()
            ' Code first, serial number second, exactly as declared.
            Dim results() As Object = Me.Invoke("GetSerialNumber", New Object() {AuthorizationCode, SerialNumber})
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetSerialNumberAsync(ByVal AuthorizationCode As String, ByVal SerialNumber As String)
            Me.GetSerialNumberAsync(AuthorizationCode, SerialNumber, Nothing)
        End Sub
        
        Public Overloads Sub GetSerialNumberAsync(ByVal AuthorizationCode As String, ByVal SerialNumber As String, ByVal userState As Object)
            If (Me.GetSerialNumberOperationCompleted Is Nothing) Then
                Me.GetSerialNumberOperationCompleted = AddressOf Me.OnGetSerialNumberOperationCompleted
            End If
            ' The same reversed order holds for the asynchronous call.
            Me.InvokeAsync("GetSerialNumber", New Object() {AuthorizationCode, SerialNumber}, Me.GetSerialNumberOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSerialNumberOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSerialNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSerialNumberCompleted(Me, New GetSerialNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like GetSerialNumbers, this sends only the authorization code and returns an untyped
        ''' Object().
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetCompanies", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompanies(ByVal AuthorizationCode As String) As Object()
            Dim results() As Object = Me.Invoke("GetCompanies", New Object() {AuthorizationCode})
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetCompaniesAsync(ByVal AuthorizationCode As String)
            Me.GetCompaniesAsync(AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub GetCompaniesAsync(ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.GetCompaniesOperationCompleted Is Nothing) Then
                Me.GetCompaniesOperationCompleted = AddressOf Me.OnGetCompaniesOperationCompleted
            End If
            ' One-element argument array, matching the single parameter.
            Me.InvokeAsync("GetCompanies", New Object() {AuthorizationCode}, Me.GetCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCompaniesCompleted(Me, New GetCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Code first, company second, the reverse of DeleteCompany's order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetCompany", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompany(ByVal AuthorizationCode As String, ByVal Company As String) As Object()
            ' The array follows the declaration order, so swapping the two strings here would send
            ' each value under the wrong element name.
            Dim results() As Object = Me.Invoke("GetCompany", New Object() {AuthorizationCode, Company})
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetCompanyAsync(ByVal AuthorizationCode As String, ByVal Company As String)
            Me.GetCompanyAsync(AuthorizationCode, Company, Nothing)
        End Sub
        
        Public Overloads Sub GetCompanyAsync(ByVal AuthorizationCode As String, ByVal Company As String, ByVal userState As Object)
            If (Me.GetCompanyOperationCompleted Is Nothing) Then
                Me.GetCompanyOperationCompleted = AddressOf Me.OnGetCompanyOperationCompleted
            End If
            Me.InvokeAsync("GetCompany", New Object() {AuthorizationCode, Company}, Me.GetCompanyOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompanyOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCompanyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCompanyCompleted(Me, New GetCompanyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes an Object() of activations plus the code, and returns one String. The elements
        ''' must be serializable types, as for the other Object() inputs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/ManualActivations", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ManualActivations(ByVal Activations() As Object, ByVal AuthorizationCode As String) As String
            Dim results() As Object = Me.Invoke("ManualActivations", New Object() {Activations, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ManualActivationsAsync(ByVal Activations() As Object, ByVal AuthorizationCode As String)
            Me.ManualActivationsAsync(Activations, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub ManualActivationsAsync(ByVal Activations() As Object, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.ManualActivationsOperationCompleted Is Nothing) Then
                Me.ManualActivationsOperationCompleted = AddressOf Me.OnManualActivationsOperationCompleted
            End If
            ' The reply String reaches subscribers only through ManualActivationsCompleted.
            Me.InvokeAsync("ManualActivations", New Object() {Activations, AuthorizationCode}, Me.ManualActivationsOperationCompleted, userState)
        End Sub
        
        Private Sub OnManualActivationsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ManualActivationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ManualActivationsCompleted(Me, New ManualActivationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CSV form of the activation input: a String() of lines plus the code, with a String
        ''' reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/CSVImportActivations", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CSVImportActivations(ByVal CSVStrings() As String, ByVal AuthorizationCode As String) As String
            Dim results() As Object = Me.Invoke("CSVImportActivations", New Object() {CSVStrings, AuthorizationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CSVImportActivationsAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String)
            Me.CSVImportActivationsAsync(CSVStrings, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub CSVImportActivationsAsync(ByVal CSVStrings() As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.CSVImportActivationsOperationCompleted Is Nothing) Then
                Me.CSVImportActivationsOperationCompleted = AddressOf Me.OnCSVImportActivationsOperationCompleted
            End If
            ' Same layout as the other CSV imports. Only the operation name string differs.
            Me.InvokeAsync("CSVImportActivations", New Object() {CSVStrings, AuthorizationCode}, Me.CSVImportActivationsOperationCompleted, userState)
        End Sub
        
        Private Sub OnCSVImportActivationsOperationCompleted(ByVal arg As Object)
            If (Not (Me.CSVImportActivationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CSVImportActivationsCompleted(Me, New CSVImportActivationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns String(). This is one of the three export operations, each taking only the
        ''' authorization code.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/ExportActivations", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExportActivations(ByVal AuthorizationCode As String) As String()
            Dim results() As Object = Me.Invoke("ExportActivations", New Object() {AuthorizationCode})
            ' If the reply carries no array, element 0 is Nothing and so is the return value, so
            ' callers should check before looping.
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub ExportActivationsAsync(ByVal AuthorizationCode As String)
            Me.ExportActivationsAsync(AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub ExportActivationsAsync(ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.ExportActivationsOperationCompleted Is Nothing) Then
                Me.ExportActivationsOperationCompleted = AddressOf Me.OnExportActivationsOperationCompleted
            End If
            ' The exported lines later appear in the Results that ExportActivationsCompleted
            ' receives.
            Me.InvokeAsync("ExportActivations", New Object() {AuthorizationCode}, Me.ExportActivationsOperationCompleted, userState)
        End Sub
        
        Private Sub OnExportActivationsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExportActivationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExportActivationsCompleted(Me, New ExportActivationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as ExportActivations: the code in, a String() out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/ExportSerialNumbers", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExportSerialNumbers(ByVal AuthorizationCode As String) As String()
            Dim results() As Object = Me.Invoke("ExportSerialNumbers", New Object() {AuthorizationCode})
            ' CType throws InvalidCastException if the reply is not a string array.
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub ExportSerialNumbersAsync(ByVal AuthorizationCode As String)
            Me.ExportSerialNumbersAsync(AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub ExportSerialNumbersAsync(ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.ExportSerialNumbersOperationCompleted Is Nothing) Then
                Me.ExportSerialNumbersOperationCompleted = AddressOf Me.OnExportSerialNumbersOperationCompleted
            End If
            ' Returns at once. The exported strings come back through
            ' ExportSerialNumbersCompleted.
            Me.InvokeAsync("ExportSerialNumbers", New Object() {AuthorizationCode}, Me.ExportSerialNumbersOperationCompleted, userState)
        End Sub
        
        Private Sub OnExportSerialNumbersOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExportSerialNumbersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExportSerialNumbersCompleted(Me, New ExportSerialNumbersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Company export, the same String() shape as the other two export operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/ExportCompanies", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExportCompanies(ByVal AuthorizationCode As String) As String()
            Dim results() As Object = Me.Invoke("ExportCompanies", New Object() {AuthorizationCode})
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub ExportCompaniesAsync(ByVal AuthorizationCode As String)
            Me.ExportCompaniesAsync(AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub ExportCompaniesAsync(ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.ExportCompaniesOperationCompleted Is Nothing) Then
                Me.ExportCompaniesOperationCompleted = AddressOf Me.OnExportCompaniesOperationCompleted
            End If
            ' Uses its own callback field, so its completions never mix with the other exports.
            Me.InvokeAsync("ExportCompanies", New Object() {AuthorizationCode}, Me.ExportCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnExportCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExportCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExportCompaniesCompleted(Me, New ExportCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Serial number first, then the code. The Object() reply is passed back without any
        ''' inspection.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetLicense", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLicense(ByVal SerialNumber As String, ByVal AuthorizationCode As String) As Object()
            Dim results() As Object = Me.Invoke("GetLicense", New Object() {SerialNumber, AuthorizationCode})
            ' Callers must check for Nothing and for the element types they need.
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetLicenseAsync(ByVal SerialNumber As String, ByVal AuthorizationCode As String)
            Me.GetLicenseAsync(SerialNumber, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub GetLicenseAsync(ByVal SerialNumber As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.GetLicenseOperationCompleted Is Nothing) Then
                Me.GetLicenseOperationCompleted = AddressOf Me.OnGetLicenseOperationCompleted
            End If
            ' The same argument order as the blocking call.
            Me.InvokeAsync("GetLicense", New Object() {SerialNumber, AuthorizationCode}, Me.GetLicenseOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLicenseOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLicenseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLicenseCompleted(Me, New GetLicenseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation with three inputs. All three are sent in declaration order, and the
        ''' four-argument Async overload adds userState after LicenseCode.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetLicenseWithCode", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLicenseWithCode(ByVal SerialNumber As String, ByVal AuthorizationCode As String, ByVal LicenseCode As String) As Object()
            ' The three-element array must follow SerialNumber, AuthorizationCode, LicenseCode, or
            ' the values are sent under the wrong element names.
            Dim results() As Object = Me.Invoke("GetLicenseWithCode", New Object() {SerialNumber, AuthorizationCode, LicenseCode})
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetLicenseWithCodeAsync(ByVal SerialNumber As String, ByVal AuthorizationCode As String, ByVal LicenseCode As String)
            Me.GetLicenseWithCodeAsync(SerialNumber, AuthorizationCode, LicenseCode, Nothing)
        End Sub
        
        Public Overloads Sub GetLicenseWithCodeAsync(ByVal SerialNumber As String, ByVal AuthorizationCode As String, ByVal LicenseCode As String, ByVal userState As Object)
            If (Me.GetLicenseWithCodeOperationCompleted Is Nothing) Then
                Me.GetLicenseWithCodeOperationCompleted = AddressOf Me.OnGetLicenseWithCodeOperationCompleted
            End If
            ' The argument array matches the synchronous call element for element.
            Me.InvokeAsync("GetLicenseWithCode", New Object() {SerialNumber, AuthorizationCode, LicenseCode}, Me.GetLicenseWithCodeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLicenseWithCodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLicenseWithCodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLicenseWithCodeCompleted(Me, New GetLicenseWithCodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' LicenseCode comes first here, while GetLicenseWithCode takes it last. The reply is an
        ''' Object(), so callers must inspect its elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WelreZoLicense/Service1/GetMaintenanceDate", RequestNamespace:="http://tempuri.org/WelreZoLicense/Service1", ResponseNamespace:="http://tempuri.org/WelreZoLicense/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMaintenanceDate(ByVal LicenseCode As String, ByVal AuthorizationCode As String) As Object()
            Dim results() As Object = Me.Invoke("GetMaintenanceDate", New Object() {LicenseCode, AuthorizationCode})
            ' A Nothing reply is returned as Nothing.
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub GetMaintenanceDateAsync(ByVal LicenseCode As String, ByVal AuthorizationCode As String)
            Me.GetMaintenanceDateAsync(LicenseCode, AuthorizationCode, Nothing)
        End Sub
        
        Public Overloads Sub GetMaintenanceDateAsync(ByVal LicenseCode As String, ByVal AuthorizationCode As String, ByVal userState As Object)
            If (Me.GetMaintenanceDateOperationCompleted Is Nothing) Then
                Me.GetMaintenanceDateOperationCompleted = AddressOf Me.OnGetMaintenanceDateOperationCompleted
            End If
            ' The code pair is sent in the same order as in the blocking method.
            Me.InvokeAsync("GetMaintenanceDate", New Object() {LicenseCode, AuthorizationCode}, Me.GetMaintenanceDateOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMaintenanceDateOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMaintenanceDateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This is the last completion handler. Like the others, it raises its event only
                ' when someone has subscribed.
                RaiseEvent GetMaintenanceDateCompleted(Me, New GetMaintenanceDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The base CancelAsync is not public, and this wrapper exposes it. It cancels the pending
        ''' asynchronous call started with the same userState, whose completion event then arrives
        ''' with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Returns false for Nothing, or for the String.Empty reference, without parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Throws UriFormatException for relative or malformed addresses, which reaches the Url
            ' setter or the constructor that called this function.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Port is the URI's effective port, so a scheme default counts when no port is
            ' written.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
