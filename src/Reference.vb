' Client proxies for two SOAP web services: dps, which offers retrieve, query and date-to-index
' operations, and dpsauthentication, which requests a token while sending an AuthHdr SOAP header.
' Each operation can be called in three ways. The synchronous call blocks for the answer. The
' Begin/End pair uses the IAsyncResult pattern. The event-based Async call completes through a
' private callback that raises a Completed event, carrying a typed EventArgs whose Result rethrows
' any failure. Both constructors pick a test or live endpoint from IsTest and configure the
' outgoing proxy from settings looked up by USF. DPSdata and DPSdataDPSheader describe the XML
' body that DPSretrieve returns.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="dpsSoap", [Namespace]:="https://tpvs.hmrc.gov.uk/dps"),  _
 System.Runtime.InteropServices.ComVisibleAttribute(false)>  _
Public Class dps
    Inherits Microsoft.Web.Services3.WebServicesClientProtocol
    
    ''' <summary>
    ''' Created lazily by the first DPSretrieveAsync call, then reused by every later async retrieve
    ''' on this instance, so all of them complete through the same handler.
    ''' </summary>
    Private DPSretrieveOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DPSqueryOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DPSdate2indexOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New(ByVal IsTest As Boolean, ByVal USF As String)
        
        ' Every call on this instance goes to the URL chosen here, unless the caller reassigns Url
        ' afterwards.
        If IsTest Then
            Me.Url = "https://www.tpvs.hmrc.gov.uk/dps/dps.jws"
        Else
            Me.Url = "https://dps.ws.hmrc.gov.uk/dps/service"
        End If
        
        Dim PO As VELROLIXProxySet.Settings.ProxyOptions
        ' ProxyOption maps USF to one of the proxy modes below. If it returns a value none of the
        ' three cases matches, Proxy keeps whatever default the base class gives it.
        PO = VELROLIXProxySet.Settings.ProxyOption(USF)
        
        Select Case PO
            
            Case VELROLIXProxySet.Settings.ProxyOptions.NoProxy
                ' NoProxy stores Nothing in Proxy rather than a WebProxy object, so requests carry
                ' no proxy set by this class.
                Dim WP As System.Net.WebProxy = CType(Nothing, System.Net.WebProxy)
                Me.Proxy = CType(WP, System.Net.IWebProxy)
            
            Case VELROLIXProxySet.Settings.ProxyOptions.PCProxy
                ' Machine-wide proxy: the address from Settings.PCProxy is handed to the
                ' WebProxy(String) constructor. A malformed address fails here, at construction,
                ' not at the first call.
                Dim WP As New System.Net.WebProxy(VELROLIXProxySet.Settings.PCProxy)
                Me.Proxy = CType(WP, System.Net.IWebProxy)
            
            Case VELROLIXProxySet.Settings.ProxyOptions.AppPCProxy
                ' Per-USF proxy: same as the PCProxy case, but the address is looked up with the
                ' same USF key that chose the mode.
                Dim WP As New System.Net.WebProxy(VELROLIXProxySet.Settings.AppPCProxy(USF))
                Me.Proxy = CType(WP, System.Net.IWebProxy)
        End Select
        
    End Sub
    
    '''<remarks/>
    Public Event DPSretrieveCompleted As DPSretrieveCompletedEventHandler
    
    '''<remarks/>
    Public Event DPSqueryCompleted As DPSqueryCompletedEventHandler
    
    '''<remarks/>
    Public Event DPSdate2indexCompleted As DPSdate2indexCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://www.tpvs.hmrc.gov.uk/dps/DPSretrieve", RequestNamespace:="https://tpvs.hmrc.gov.uk/dps", ResponseNamespace:="https://tpvs.hmrc.gov.uk/dps", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DPSretrieve(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal entity As String, ByVal dataType As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")> ByVal got As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")> ByVal nItems As String) As <System.Xml.Serialization.XmlElementAttribute("DPSdata", [Namespace]:="http://www.govtalk.gov.uk/taxation/DPSwrapper/1")> DPSdata
        ' The array is matched to the method's parameters by position, so its order must stay
        ' identical to the signature. The framework serializes it, posts the request and returns
        ' the deserialized response parts. A SOAP fault surfaces as an exception thrown from
        ' Invoke, not as a Nothing result.
        Dim results() As Object = Me.Invoke("DPSretrieve", New Object() {version, vendorID, service, entityType, entity, dataType, got, nItems})
        ' The wrapped response has a single part, the DPSdata element, so only index 0 is read.
        Return CType(results(0),DPSdata)
    End Function
    
    '''<remarks/>
    Public Function BeginDPSretrieve(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal got As String, ByVal nItems As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Starts the same request without blocking. The caller must pass the returned IAsyncResult
        ' to EndDPSretrieve to obtain the DPSdata or the exception.
        Return Me.BeginInvoke("DPSretrieve", New Object() {version, vendorID, service, entityType, entity, dataType, got, nItems}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndDPSretrieve(ByVal asyncResult As System.IAsyncResult) As DPSdata
        ' EndInvoke blocks if the request is still running and rethrows any fault raised during
        ' the call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DPSdata)
    End Function
    
    '''<remarks/>
    Public Overloads Sub DPSretrieveAsync(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal got As String, ByVal nItems As String)
        ' Convenience overload that passes Nothing as userState, so this call carries no caller
        ' token.
        Me.DPSretrieveAsync(version, vendorID, service, entityType, entity, dataType, got, nItems, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub DPSretrieveAsync(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal got As String, ByVal nItems As String, ByVal userState As Object)
        ' The delegate is built once per instance. Its check-then-assign is not guarded against
        ' two threads starting the first call together.
        If (Me.DPSretrieveOperationCompleted Is Nothing) Then
            Me.DPSretrieveOperationCompleted = AddressOf Me.OnDPSretrieveOperationCompleted
        End If
        ' The base class runs the request and posts completion through the callback to
        ' OnDPSretrieveOperationCompleted. userState comes back unchanged in the event args and is
        ' the key CancelAsync uses.
        Me.InvokeAsync("DPSretrieve", New Object() {version, vendorID, service, entityType, entity, dataType, got, nItems}, Me.DPSretrieveOperationCompleted, userState)
    End Sub
    
    Private Sub OnDPSretrieveOperationCompleted(ByVal arg As Object)
        ' DPSretrieveCompletedEvent is the backing field VB creates for the DPSretrieveCompleted
        ' event. It is Nothing when no handler is attached, in which case the outcome is silently
        ' dropped.
        If (Not (Me.DPSretrieveCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error and Cancelled are copied as they are. A failure is not thrown here:
            ' it travels in Error and is only rethrown when a handler reads e.Result.
            RaiseEvent DPSretrieveCompleted(Me, New DPSretrieveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://www.tpvs.hmrc.gov.uk/dps/DPSquery", RequestNamespace:="https://tpvs.hmrc.gov.uk/dps", ResponseNamespace:="https://tpvs.hmrc.gov.uk/dps", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DPSquery(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal entity As String, ByVal dataType As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")> ByVal got As String) As Long
        ' The service answers with a single integer part, which is returned as a Long.
        Dim results() As Object = Me.Invoke("DPSquery", New Object() {version, vendorID, service, entityType, entity, dataType, got})
        Return CType(results(0),Long)
    End Function
    
    '''<remarks/>
    Public Function BeginDPSquery(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal got As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same argument order as DPSquery. Finish the call with EndDPSquery.
        Return Me.BeginInvoke("DPSquery", New Object() {version, vendorID, service, entityType, entity, dataType, got}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndDPSquery(ByVal asyncResult As System.IAsyncResult) As Long
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Cast of the single response part, as in the synchronous call.
        Return CType(results(0),Long)
    End Function
    
    '''<remarks/>
    Public Overloads Sub DPSqueryAsync(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal got As String)
        ' Overload without a caller token; it forwards Nothing as userState.
        Me.DPSqueryAsync(version, vendorID, service, entityType, entity, dataType, got, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub DPSqueryAsync(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal got As String, ByVal userState As Object)
        ' Lazily creates the query callback and keeps it for reuse, mirroring the retrieve path.
        If (Me.DPSqueryOperationCompleted Is Nothing) Then
            Me.DPSqueryOperationCompleted = AddressOf Me.OnDPSqueryOperationCompleted
        End If
        ' Completion is routed to OnDPSqueryOperationCompleted, with userState passed through for
        ' cancellation and correlation.
        Me.InvokeAsync("DPSquery", New Object() {version, vendorID, service, entityType, entity, dataType, got}, Me.DPSqueryOperationCompleted, userState)
    End Sub
    
    Private Sub OnDPSqueryOperationCompleted(ByVal arg As Object)
        ' No attached handler means the finished query's result and error are discarded.
        If (Not (Me.DPSqueryCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Any failure is carried in the event args and surfaces when the handler reads Result.
            RaiseEvent DPSqueryCompleted(Me, New DPSqueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://www.tpvs.hmrc.gov.uk/dps/DPSdate2index", RequestNamespace:="https://tpvs.hmrc.gov.uk/dps", ResponseNamespace:="https://tpvs.hmrc.gov.uk/dps", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DPSdate2index(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal entity As String, ByVal dataType As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> ByVal [date] As Date) As Long
        ' The XmlElement DataType "date" attribute on [date] makes only the calendar date go on
        ' the wire; any time-of-day part of the Date value is not sent.
        Dim results() As Object = Me.Invoke("DPSdate2index", New Object() {version, vendorID, service, entityType, entity, dataType, [date]})
        Return CType(results(0),Long)
    End Function
    
    '''<remarks/>
    Public Function BeginDPSdate2index(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal [date] As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same positional argument order as DPSdate2index. Complete with EndDPSdate2index.
        Return Me.BeginInvoke("DPSdate2index", New Object() {version, vendorID, service, entityType, entity, dataType, [date]}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndDPSdate2index(ByVal asyncResult As System.IAsyncResult) As Long
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Long)
    End Function
    
    '''<remarks/>
    Public Overloads Sub DPSdate2indexAsync(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal [date] As Date)
        ' Overload without a caller token; it forwards Nothing as userState.
        Me.DPSdate2indexAsync(version, vendorID, service, entityType, entity, dataType, [date], Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub DPSdate2indexAsync(ByVal version As Integer, ByVal vendorID As String, ByVal service As String, ByVal entityType As String, ByVal entity As String, ByVal dataType As String, ByVal [date] As Date, ByVal userState As Object)
        If (Me.DPSdate2indexOperationCompleted Is Nothing) Then
            ' Built once on first use, like the other operation callbacks.
            Me.DPSdate2indexOperationCompleted = AddressOf Me.OnDPSdate2indexOperationCompleted
        End If
        ' Completion goes to OnDPSdate2indexOperationCompleted.
        Me.InvokeAsync("DPSdate2index", New Object() {version, vendorID, service, entityType, entity, dataType, [date]}, Me.DPSdate2indexOperationCompleted, userState)
    End Sub
    
    Private Sub OnDPSdate2indexOperationCompleted(ByVal arg As Object)
        ' Results are dropped when nothing is subscribed to DPSdate2indexCompleted.
        If (Not (Me.DPSdate2indexCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Wraps the outcome; errors are deferred to Result.
            RaiseEvent DPSdate2indexCompleted(Me, New DPSdate2indexCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Forwards to the base class, which cancels a pending Async call started with the same
        ' userState. It applies to all three operations, since they share one instance.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.govtalk.gov.uk/taxation/DPSwrapper/1")>  _
Public Class DPSdata
    
    ''' <summary>
    ''' Header block of the response. It describes the request echoed back and how far the returned
    ''' data reaches.
    ''' </summary>
    Private dPSheaderField As DPSdataDPSheader
    
    ''' <summary>
    ''' XmlAnyElement gathers every child element of DPSdata other than DPSheader as raw XmlElement
    ''' nodes, so the payload is left for the caller to parse. It is Nothing when no such elements
    ''' arrive.
    ''' </summary>
    Private anyField() As System.Xml.XmlElement
    
    '''<remarks/>
    Public Property DPSheader() As DPSdataDPSheader
        Get
            Return Me.dPSheaderField
        End Get
        Set
            Me.dPSheaderField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()>  _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.govtalk.gov.uk/taxation/DPSwrapper/1")>  _
Public Class DPSdataDPSheader
    
    ''' <summary>
    ''' The header fields below are plain storage for the properties that follow. Numeric ones are
    ''' kept as String, so their digits pass through unchanged without conversion.
    ''' </summary>
    Private serviceField As String
    
    Private entityTypeField As String
    
    Private entityField As String
    
    Private dataTypeField As String
    
    Private gotField As String
    
    Private nItemsField As String
    
    Private vendorIDField As String
    
    ''' <summary>
    ''' Boolean flag read straight from the header. When the element is absent it keeps the default
    ''' False.
    ''' </summary>
    Private moreDataField As Boolean
    
    ''' <summary>
    ''' Kept as text though typed positiveInteger in the XML, so very large values are not truncated
    ''' by a numeric type.
    ''' </summary>
    Private highWaterMarkField As String
    
    Private nItemsReturnedField As String
    
    ''' <summary>
    ''' Deserialized from the header's timestamp element as a Date.
    ''' </summary>
    Private timestampField As Date
    
    '''<remarks/>
    Public Property Service() As String
        Get
            Return Me.serviceField
        End Get
        Set
            Me.serviceField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property EntityType() As String
        Get
            Return Me.entityTypeField
        End Get
        Set
            Me.entityTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Entity() As String
        Get
            Return Me.entityField
        End Get
        Set
            Me.entityField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DataType() As String
        Get
            Return Me.dataTypeField
        End Get
        Set
            Me.dataTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>  _
    Public Property Got() As String
        Get
            ' Typed positiveInteger here, whereas the got argument of DPSretrieve and DPSquery is
            ' sent as nonNegativeInteger. Both are strings, so no range is checked in this class.
            Return Me.gotField
        End Get
        Set
            Me.gotField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>  _
    Public Property NItems() As String
        Get
            ' Also positiveInteger text, read as received.
            Return Me.nItemsField
        End Get
        Set
            Me.nItemsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property VendorID() As String
        Get
            Return Me.vendorIDField
        End Get
        Set
            Me.vendorIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property MoreData() As Boolean
        Get
            Return Me.moreDataField
        End Get
        Set
            Me.moreDataField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>  _
    Public Property HighWaterMark() As String
        Get
            ' Another positiveInteger kept as text. Callers must parse it before comparing it
            ' numerically.
            Return Me.highWaterMarkField
        End Get
        Set
            Me.highWaterMarkField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>  _
    Public Property NItemsReturned() As String
        Get
            ' nonNegativeInteger text, so "0" is a valid value here, unlike the positiveInteger
            ' fields.
            Return Me.nItemsReturnedField
        End Get
        Set
            Me.nItemsReturnedField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Timestamp() As Date
        Get
            Return Me.timestampField
        End Get
        Set
            Me.timestampField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DPSretrieveCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Deserialized response parts handed over from InvokeCompletedEventArgs.Results.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base class stores the exception, the cancelled flag and userState. Those drive
        ' RaiseExceptionIfNecessary.
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As DPSdata
        Get
            ' The inherited check throws an InvalidOperationException if the call was cancelled,
            ' or a TargetInvocationException wrapping Error if it failed. results(0) is therefore
            ' only read after a successful call.
            Me.RaiseExceptionIfNecessary
            ' Single DPSdata part, as in the synchronous DPSretrieve.
            Return CType(Me.results(0),DPSdata)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DPSqueryCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Keeps the response parts for the Result property.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Long
        Get
            ' Throws for a cancelled or failed query before the array is touched.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Long)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DPSdate2indexCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Keeps the response parts for the Result property.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Long
        Get
            ' Same guard as the other Result properties, so a failure is rethrown when the value
            ' is read.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Long)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="dpsauthenticationSoap", [Namespace]:="https://tpvs.hmrc.gov.uk/dpsauthentication")>  _
Public Class dpsauthentication
    Inherits Microsoft.Web.Services3.WebServicesClientProtocol
    
    ''' <summary>
    ''' Lazily built completion callback for DPSrequestTokenAsync, shared by later calls on this
    ''' instance.
    ''' </summary>
    Private DPSrequestTokenOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' SoapHeaderAttribute("AuthHdr") finds this field by its member name, so renaming it breaks
    ''' header binding. The caller must fill Username and Password before requesting a token.
    ''' </summary>
    Public [AuthHdr] As AuthHdr
    '''<remarks/>
    Public Sub New(ByVal IsTest As Boolean, ByVal USF As String)
        
        ' Picks the test or live authentication endpoint, parallel to the dps constructor.
        If IsTest Then
            Me.Url = "https://www.tpvs.hmrc.gov.uk/dpsauthentication/dpsauthentication.jws"
        Else
            Me.Url = "https://dps.ws.hmrc.gov.uk/dpsauthentication/service"
        End If
        
        Dim PO As VELROLIXProxySet.Settings.ProxyOptions
        ' The proxy selection below repeats the dps constructor case for case, so the two classes
        ' must be kept in step when it changes.
        PO = VELROLIXProxySet.Settings.ProxyOption(USF)
        
        Select Case PO
            
            Case VELROLIXProxySet.Settings.ProxyOptions.NoProxy
                Dim WP As System.Net.WebProxy = CType(Nothing, System.Net.WebProxy)
                Me.Proxy = CType(WP, System.Net.IWebProxy)
            
            Case VELROLIXProxySet.Settings.ProxyOptions.PCProxy
                Dim WP As New System.Net.WebProxy(VELROLIXProxySet.Settings.PCProxy)
                Me.Proxy = CType(WP, System.Net.IWebProxy)
            
            Case VELROLIXProxySet.Settings.ProxyOptions.AppPCProxy
                Dim WP As New System.Net.WebProxy(VELROLIXProxySet.Settings.AppPCProxy(USF))
                Me.Proxy = CType(WP, System.Net.IWebProxy)
        End Select
        
    End Sub
    
    '''<remarks/>
    Public Event DPSrequestTokenCompleted As DPSrequestTokenCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://tpvs.hmrc.gov.uk/dpsauthentication/DPSrequestToken", RequestNamespace:="https://tpvs.hmrc.gov.uk/dpsauthentication", ResponseNamespace:="https://tpvs.hmrc.gov.uk/dpsauthentication", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped),  _
     System.Web.Services.Protocols.SoapHeaderAttribute("AuthHdr", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut)>  _
    Public Function DPSrequestToken(ByVal version As Integer, ByVal vendorID As String) As String
        ' The header attribute belongs to the DPSrequestToken method, so Invoke sends AuthHdr with
        ' the request. Because the direction is InOut, a header in the response is written back
        ' into the AuthHdr field. The token is the single string part returned.
        Dim results() As Object = Me.Invoke("DPSrequestToken", New Object() {version, vendorID})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginDPSrequestToken(ByVal version As Integer, ByVal vendorID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Uses the same method metadata as DPSrequestToken, so AuthHdr is also sent on this path.
        ' Finish with EndDPSrequestToken.
        Return Me.BeginInvoke("DPSrequestToken", New Object() {version, vendorID}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndDPSrequestToken(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Returns the token string or rethrows the call's fault.
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub DPSrequestTokenAsync(ByVal version As Integer, ByVal vendorID As String)
        ' Overload without a caller token; it forwards Nothing as userState.
        Me.DPSrequestTokenAsync(version, vendorID, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub DPSrequestTokenAsync(ByVal version As Integer, ByVal vendorID As String, ByVal userState As Object)
        ' Built once on first use and reused afterwards.
        If (Me.DPSrequestTokenOperationCompleted Is Nothing) Then
            Me.DPSrequestTokenOperationCompleted = AddressOf Me.OnDPSrequestTokenOperationCompleted
        End If
        ' The AuthHdr header is applied here too, and completion goes to
        ' OnDPSrequestTokenOperationCompleted.
        Me.InvokeAsync("DPSrequestToken", New Object() {version, vendorID}, Me.DPSrequestTokenOperationCompleted, userState)
    End Sub
    
    Private Sub OnDPSrequestTokenOperationCompleted(ByVal arg As Object)
        ' With no handler attached, the token or error from an async request is lost.
        If (Not (Me.DPSrequestTokenCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The token stays inside the event args until Result is read, and reading it rethrows
            ' any failure.
            RaiseEvent DPSrequestTokenCompleted(Me, New DPSrequestTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Cancels the pending token request started with the matching userState.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DPSrequestTokenCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Keeps the response parts for the Result property.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws on cancellation or error, so results(0) is only cast after a successful token
            ' request.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class


''' <summary>
''' Serialized as the SOAP header element carried by the DPSrequestToken calls. Its public fields
''' become child elements in the order they are declared.
''' </summary>
Public Class AuthHdr
    Inherits System.Web.Services.Protocols.SoapHeader
    
    ''' <summary>
    ''' Sent as written. This class neither encodes nor checks the value.
    ''' </summary>
    Public Username As String
    
    ''' <summary>
    ''' Goes into the header exactly as set, so whatever the caller stores here is transmitted with
    ''' the token request.
    ''' </summary>
    Public Password As String
End Class

'''<remarks/>
Public Delegate Sub DPSretrieveCompletedEventHandler(ByVal sender As Object, ByVal e As DPSretrieveCompletedEventArgs)

'''<remarks/>
Public Delegate Sub DPSqueryCompletedEventHandler(ByVal sender As Object, ByVal e As DPSqueryCompletedEventArgs)

'''<remarks/>
Public Delegate Sub DPSdate2indexCompletedEventHandler(ByVal sender As Object, ByVal e As DPSdate2indexCompletedEventArgs)

'''<remarks/>
Public Delegate Sub DPSrequestTokenCompletedEventHandler(ByVal sender As Object, ByVal e As DPSrequestTokenCompletedEventArgs)
