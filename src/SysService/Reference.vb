Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Configuration

Namespace SysService
    
    ''' <summary>
    ''' A SOAP client for the acc.systemService namespace: each method sends a document/literal
    ''' wrapped request with no parameters and reads back one integer.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SystemServiceSoap", [Namespace]:="acc.systemService")>  _
    Public Class SystemService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New

            ' A ZenleVio.SysService.SystemService entry in the application settings overrides the
            ' built-in localhost address; Url can still be set after construction.
            Dim URLSetting As String = ConfigurationSettings.AppSettings("ZenleVio.SysService.SystemService")

            If Not (URLSetting Is Nothing) Then
                Me.Url = String.Concat(URLSetting, "")
            Else
                Me.Url = "http://localhost/wssystemservice/systemservice.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.systemService/Get_NewCall", RequestNamespace:="acc.systemService", ResponseNamespace:="acc.systemService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_NewCall() As Integer
            ' New Object(-1) {} is an empty array, so no arguments are sent; Invoke returns the
            ' reply's return value first, then any out values.
            Dim results() As Object = Me.Invoke("Get_NewCall", New Object(-1) {})
            ' The reply's value arrives as Object and is converted to Integer here.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.systemService/Get_NewActionCount", RequestNamespace:="acc.systemService", ResponseNamespace:="acc.systemService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_NewActionCount() As Integer
            ' Same shape as Get_NewCall, under the Get_NewActionCount SOAP action; only the action
            ' name differs.
            Dim results() As Object = Me.Invoke("Get_NewActionCount", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.systemService/Get_NewCallAction", RequestNamespace:="acc.systemService", ResponseNamespace:="acc.systemService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_NewCallAction() As Integer
            ' Same shape again, under the Get_NewCallAction SOAP action.
            Dim results() As Object = Me.Invoke("Get_NewCallAction", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
    End Class
End Namespace
