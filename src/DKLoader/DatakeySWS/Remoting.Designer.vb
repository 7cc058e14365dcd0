Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DatakeySWS
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     WebServiceBindingAttribute(Name:="RemotingSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class Remoting
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = "http://192.168.1.111/sremws/remoting.asmx"
        End Sub
        
        '''<remarks/>
        <SoapDocumentMethodAttribute("http://tempuri.org/Pinger", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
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
        <SoapDocumentMethodAttribute("http://tempuri.org/ExecuteScript", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteScript(ByVal HashCode As String, ByVal ScriptName As String, ByVal ParameterArray As String) As String
            Dim results() As Object = Me.Invoke("ExecuteScript", New Object() {HashCode, ScriptName, ParameterArray})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginExecuteScript(ByVal HashCode As String, ByVal ScriptName As String, ByVal ParameterArray As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteScript", New Object() {HashCode, ScriptName, ParameterArray}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndExecuteScript(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
