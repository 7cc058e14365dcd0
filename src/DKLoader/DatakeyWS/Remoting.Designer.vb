Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DatakeyWS
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     WebServiceBindingAttribute(Name:="RemotingSoap", [Namespace]:="http://tempuri.org/remws/Service1")>  _
    Public Class Remoting
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = "http://10.4.2.216/remws/remoting.asmx"
        End Sub
        
        '''<remarks/>
        <SoapDocumentMethodAttribute("http://tempuri.org/remws/Service1/Pinger", RequestNamespace:="http://tempuri.org/remws/Service1", ResponseNamespace:="http://tempuri.org/remws/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Pinger() As String
            Dim results() As Object = Me.Invoke("Pinger", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginPinger(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Pinger", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndPinger(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        <SoapDocumentMethodAttribute("http://tempuri.org/remws/Service1/ExecuteScript", RequestNamespace:="http://tempuri.org/remws/Service1", ResponseNamespace:="http://tempuri.org/remws/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteScript(ByVal ScriptName As String, ByVal ParameterArray As String) As String
            Dim results() As Object = Me.Invoke("ExecuteScript", New Object() {ScriptName, ParameterArray})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginExecuteScript(ByVal ScriptName As String, ByVal ParameterArray As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteScript", New Object() {ScriptName, ParameterArray}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndExecuteScript(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        <SoapDocumentMethodAttribute("http://tempuri.org/remws/Service1/GetData", RequestNamespace:="http://tempuri.org/remws/Service1", ResponseNamespace:="http://tempuri.org/remws/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetData(ByVal SPNAME As String, ByVal DATA As String) As String
            Dim results() As Object = Me.Invoke("GetData", New Object() {SPNAME, DATA})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginGetData(ByVal SPNAME As String, ByVal DATA As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetData", New Object() {SPNAME, DATA}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetData(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
