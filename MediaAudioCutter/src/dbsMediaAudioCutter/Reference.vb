Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace dbsMediaAudioCutter
    
    ''' <summary>
    ''' SOAP client for the DM service. Each call sends a document/literal wrapped request, and
    ''' results(0) holds the single return value.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="dbDMService", [Namespace]:="http://tempuri.org/dbsMediaAudioCutter/dbDMService")>  _
    Public Class dbDMService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each instance holds its own Url and connection settings, and DMCreation creates a new
        ''' client for every upload or expiry query rather than reusing one.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The endpoint is fixed here. Callers can assign Url after construction to point at
            ' another server.
            Me.Url = "http://media-service.example/dbsMediaAudioCutter/dbDMService.asmx"
        End Sub
        
        ''' <summary>
        ''' The action URI and the request and response namespaces must match what the service
        ''' expects. Wrapped style puts the parameters inside one element named after the operation,
        ''' and Literal means they are written as plain schema-typed XML.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dbsMediaAudioCutter/dbDMService/GetExpireTimeInMinute", RequestNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbDMService", ResponseNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbDMService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetExpireTimeInMinute() As Integer
            ' New Object(-1) {} is an empty argument array, because the operation takes no
            ' parameters. The first argument to Invoke must match this method's name, since the
            ' SOAP metadata is looked up from it.
            Dim results() As Object = Me.Invoke("GetExpireTimeInMinute", New Object(-1) {})
            ' Invoke sends the request synchronously and returns the deserialized return values. A
            ' SOAP fault from the server arrives as a SoapException and a network failure as a
            ' WebException, and DMCreation turns the latter into its connectivity message.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Begin and End work as a pair. End must get the IAsyncResult returned by Begin, and it
        ''' rethrows any error from the call.
        ''' </summary>
        Public Function BeginGetExpireTimeInMinute(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once. The callback runs when the reply arrives, and asyncState comes back
            ' through the AsyncState property of the returned IAsyncResult.
            Return Me.BeginInvoke("GetExpireTimeInMinute", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetExpireTimeInMinute(ByVal asyncResult As System.IAsyncResult) As Integer
            ' If the call has not finished yet, EndInvoke waits for it before returning the
            ' results.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dbsMediaAudioCutter/dbDMService/GetDMUploadByFileId", RequestNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbDMService", ResponseNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbDMService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDMUploadByFileId(ByVal a_strFileId As String) As dsMediaAudioCutter_DMUpload
            ' The file id is the only child of the wrapped request element and reaches the service
            ' as XML text.
            Dim results() As Object = Me.Invoke("GetDMUploadByFileId", New Object() {a_strFileId})
            ' The XML serializer has already built a dsMediaAudioCutter_DMUpload from the response
            ' element, so the cast only changes the static type.
            Return CType(results(0),dsMediaAudioCutter_DMUpload)
        End Function
        
        Public Function BeginGetDMUploadByFileId(ByVal a_strFileId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetDMUploadByFileId", New Object() {a_strFileId}, callback, asyncState)
        End Function
        
        Public Function EndGetDMUploadByFileId(ByVal asyncResult As System.IAsyncResult) As dsMediaAudioCutter_DMUpload
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),dsMediaAudioCutter_DMUpload)
        End Function
        
        ''' <summary>
        ''' The base64Binary data type sends the byte array as Base64 text, so the request body
        ''' grows by about a third: a 3,000,000-byte package becomes 4,000,000 characters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dbsMediaAudioCutter/dbDMService/AddDMUpload", RequestNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbDMService", ResponseNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbDMService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddDMUpload( _
                    <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal a_arrbyteDMData() As Byte) As String
            Dim results() As Object = Me.Invoke("AddDMUpload", New Object() {a_arrbyteDMData})
            ' UploadDMFile returns this string to its own caller as the identifier of the upload.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginAddDMUpload(ByVal a_arrbyteDMData() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Uses the same one-element argument array as AddDMUpload, so the service receives the
            ' same request whichever method is used.
            Return Me.BeginInvoke("AddDMUpload", New Object() {a_arrbyteDMData}, callback, asyncState)
        End Function
        
        Public Function EndAddDMUpload(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
    ''' <summary>
    ''' SOAP client for the registration service, built the same way as dbDMService.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="dbRegistrationService", [Namespace]:="http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService")>  _
    Public Class dbRegistrationService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Each client class sets its own Url, so pointing one of them at another server leaves
            ' the other unchanged.
            Me.Url = "http://media-service.example/dbsMediaAudioCutter/dbRegistrationService.asmx"
        End Sub
        
        ''' <summary>
        ''' The operation returns no value. Invoke still waits for the response, so a SOAP fault or
        ''' network error is still raised to the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService/SendNewRegistration", RequestNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService", ResponseNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SendNewRegistration(ByVal a_strEmailAddress As String)
            ' The results array is discarded because the response carries no return element.
            Me.Invoke("SendNewRegistration", New Object() {a_strEmailAddress})
        End Sub
        
        Public Function BeginSendNewRegistration(ByVal a_strEmailAddress As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SendNewRegistration", New Object() {a_strEmailAddress}, callback, asyncState)
        End Function
        
        Public Sub EndSendNewRegistration(ByVal asyncResult As System.IAsyncResult)
            ' Called only to finish the exchange and raise any error from it, since there is no
            ' value to return.
            Me.EndInvoke(asyncResult)
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService/GetRegistrationResult", RequestNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService", ResponseNamespace:="http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRegistrationResult(ByVal a_strRegistrationId As String, ByVal a_strMagicKey As String) As dsMediaAudioCutter_RegistrationResult
            ' Arguments are matched to parameters by position, so the registration id must come
            ' before a_strMagicKey here, in the same order as the signature.
            Dim results() As Object = Me.Invoke("GetRegistrationResult", New Object() {a_strRegistrationId, a_strMagicKey})
            Return CType(results(0),dsMediaAudioCutter_RegistrationResult)
        End Function
        
        Public Function BeginGetRegistrationResult(ByVal a_strRegistrationId As String, ByVal a_strMagicKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Keeps the same argument order as GetRegistrationResult so that both calls send the
            ' same request.
            Return Me.BeginInvoke("GetRegistrationResult", New Object() {a_strRegistrationId, a_strMagicKey}, callback, asyncState)
        End Function
        
        Public Function EndGetRegistrationResult(ByVal asyncResult As System.IAsyncResult) As dsMediaAudioCutter_RegistrationResult
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' CType throws an InvalidCastException if the deserialized object is not a
            ' dsMediaAudioCutter_RegistrationResult.
            Return CType(results(0),dsMediaAudioCutter_RegistrationResult)
        End Function
    End Class
    
End Namespace
