' Client proxy for a SOAP web service that reports, as a Boolean, whether an update is available
' for a given version string. The constructor sets the endpoint Url, and both the blocking method
' and the Begin/End pair send the same UpdateAvailiable operation through the inherited Invoke
' machinery.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.www
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ALTALIOStockSoap", [Namespace]:="http://www.stockservice.example/")>  _
    Public Class ALTALIOStock
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            Me.Url = "http://www.stockservice.example/webservices/stock.asmx"
        End Sub
        
        ''' <summary>
        ''' The SOAPAction and the wrapped literal style decide how the request element and its
        ''' namespace are serialized.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.stockservice.example/UpdateAvailiable", RequestNamespace:="http://www.stockservice.example/", ResponseNamespace:="http://www.stockservice.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateAvailiable(ByVal currentVersion As String) As Boolean
            ' Invoke finds this method by the name passed in, so that string must stay equal to
            ' the method name; results(0) holds the unwrapped return value.
            Dim results() As Object = Me.Invoke("UpdateAvailiable", New Object() {currentVersion})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginUpdateAvailiable(ByVal currentVersion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateAvailiable", New Object() {currentVersion}, callback, asyncState)
        End Function
        
        Public Function EndUpdateAvailiable(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke takes the IAsyncResult returned by BeginUpdateAvailiable and rethrows any
            ' failure from the call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
    End Class
    
End Namespace
