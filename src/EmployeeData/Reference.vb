Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Data
Imports System.Configuration

Namespace EmployeeData
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EmployeeDataSoap", [Namespace]:="acc.employeeData")>  _
    Public Class EmployeeData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New

            Dim URLSetting As String = ConfigurationSettings.AppSettings("ZenleVio.EmployeeData.EmployeeData")

            If Not (URLSetting Is Nothing) Then
                Me.Url = String.Concat(URLSetting, "")
            Else
                Me.Url = "http://localhost/wsgetemployeedata_2_1/getemployeedata.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetSimpleEmployeeList", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSimpleEmployeeList() As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetSimpleEmployeeList", New Object(-1) {})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetSimpleEmployeeList(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetSimpleEmployeeList", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the call finishes, if it has not already, and rethrows any fault or
        ''' transport error raised during the asynchronous request, so failures surface here rather
        ''' than in the Begin method.
        ''' </summary>
        Public Function EndGetSimpleEmployeeList(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Two strings go out as positional arguments: DutyType first, then FilterString. The
        ''' object array must keep the same order as the parameter list declared here, because
        ''' values are matched to parameters by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetSimpleEmployeeListWithDuty", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSimpleEmployeeListWithDuty(ByVal DutyType As String, ByVal FilterString As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetSimpleEmployeeListWithDuty", New Object() {DutyType, FilterString})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Repeats the same array order as the synchronous method. Changing the parameter list
        ''' means updating this signature, the synchronous one and both arrays together.
        ''' </summary>
        Public Function BeginGetSimpleEmployeeListWithDuty(ByVal DutyType As String, ByVal FilterString As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetSimpleEmployeeListWithDuty", New Object() {DutyType, FilterString}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Uses the same index-0 unpacking as the synchronous call. A response that is not a
        ''' DataSet makes CType throw an InvalidCastException here.
        ''' </summary>
        Public Function EndGetSimpleEmployeeListWithDuty(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' A Sub with a ByRef parameter: the contact goes out in the request and the service's
        ''' returned copy comes back as an out value. Because there is no function result,
        ''' results(0) holds that returned contact.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetManagedDefaults", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub GetManagedDefaults(ByRef objContact As ContactDetails)
            Dim results() As Object = Me.Invoke("GetManagedDefaults", New Object() {objContact})
            ' Replaces the caller's variable with the deserialized response object. Any other
            ' references to the object that was passed in keep its old field values.
            objContact = CType(results(0),ContactDetails)
        End Sub
        
        ''' <summary>
        ''' The contact is ByVal here because nothing can be written back until the call completes.
        ''' The updated contact is delivered only through the ByRef argument of
        ''' EndGetManagedDefaults.
        ''' </summary>
        Public Function BeginGetManagedDefaults(ByVal objContact As ContactDetails, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetManagedDefaults", New Object() {objContact}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Whatever objContact holds on entry is ignored and overwritten with the contact from the
        ''' response.
        ''' </summary>
        Public Sub EndGetManagedDefaults(ByVal asyncResult As System.IAsyncResult, ByRef objContact As ContactDetails)
            Dim results() As Object = Me.EndInvoke(asyncResult)
            objContact = CType(results(0),ContactDetails)
        End Sub
        
        ''' <summary>
        ''' Returns a ContactDetails built from the response. Edits to it do not reach the service
        ''' unless the object is sent back in another call, such as SaveContact.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetContact", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetContact(ByVal ContactID As Integer) As ContactDetails
            Dim results() As Object = Me.Invoke("GetContact", New Object() {ContactID})
            Return CType(results(0),ContactDetails)
        End Function
        
        Public Function BeginGetContact(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetContact", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndGetContact(ByVal asyncResult As System.IAsyncResult) As ContactDetails
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContactDetails)
        End Function
        
        ''' <summary>
        ''' Sends the whole ContactDetails, with each public field serialized as an element, and
        ''' returns the Integer the service answers with.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/SaveContact", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveContact(ByVal objContact As ContactDetails) As Integer
            Dim results() As Object = Me.Invoke("SaveContact", New Object() {objContact})
            ' If results(0) were Nothing, CType to Integer would give 0 rather than throw, so a
            ' zero here is not by itself proof of a response value.
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginSaveContact(ByVal objContact As ContactDetails, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SaveContact", New Object() {objContact}, callback, asyncState)
        End Function
        
        Public Function EndSaveContact(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Both this read and SavePDPContact use the ContactPDPDetails type declared below, whose
        ''' fields fix the wire format in both directions.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetContactPDPDetails", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetContactPDPDetails(ByVal ContactID As Integer) As ContactPDPDetails
            Dim results() As Object = Me.Invoke("GetContactPDPDetails", New Object() {ContactID})
            Return CType(results(0),ContactPDPDetails)
        End Function
        
        Public Function BeginGetContactPDPDetails(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetContactPDPDetails", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndGetContactPDPDetails(ByVal asyncResult As System.IAsyncResult) As ContactPDPDetails
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContactPDPDetails)
        End Function
        
        ''' <summary>
        ''' The details object is sent first and the Boolean flag second; the positions in the
        ''' object array set that order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/SavePDPContact", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SavePDPContact(ByVal objContactPDP As ContactPDPDetails, ByVal ManagedContact As Boolean) As Boolean
            Dim results() As Object = Me.Invoke("SavePDPContact", New Object() {objContactPDP, ManagedContact})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginSavePDPContact(ByVal objContactPDP As ContactPDPDetails, ByVal ManagedContact As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SavePDPContact", New Object() {objContactPDP, ManagedContact}, callback, asyncState)
        End Function
        
        Public Function EndSavePDPContact(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Returns a Boolean result. As with the Integer results, CType would turn a Nothing value
        ''' into False rather than fail.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/IsImage", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsImage(ByVal ContactID As Integer) As Boolean
            Dim results() As Object = Me.Invoke("IsImage", New Object() {ContactID})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginIsImage(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("IsImage", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndIsImage(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Returns the same ContactDetails type as GetContact, but keyed by a string user name
        ''' instead of an Integer ID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetContactByUserName", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetContactByUserName(ByVal UserName As String) As ContactDetails
            Dim results() As Object = Me.Invoke("GetContactByUserName", New Object() {UserName})
            Return CType(results(0),ContactDetails)
        End Function
        
        Public Function BeginGetContactByUserName(ByVal UserName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetContactByUserName", New Object() {UserName}, callback, asyncState)
        End Function
        
        Public Function EndGetContactByUserName(ByVal asyncResult As System.IAsyncResult) As ContactDetails
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContactDetails)
        End Function
        
        ''' <summary>
        ''' Unlike GetContact, these employee lookups return an untyped DataSet. Its tables and
        ''' columns are defined only by the service response, so callers must read them by name or
        ''' position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetEmployeeByID", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployeeByID(ByVal ContactID As Integer) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetEmployeeByID", New Object() {ContactID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetEmployeeByID(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployeeByID", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployeeByID(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' EmpID is a String, the same type as ContactDetails.EmployeeID, while the ContactID-based
        ''' calls take an Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetEmployeeByEmpID", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployeeByEmpID(ByVal EmpID As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetEmployeeByEmpID", New Object() {EmpID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetEmployeeByEmpID(ByVal EmpID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployeeByEmpID", New Object() {EmpID}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployeeByEmpID(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetEmployeeByUserName", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployeeByUserName(ByVal UserName As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetEmployeeByUserName", New Object() {UserName})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetEmployeeByUserName(ByVal UserName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployeeByUserName", New Object() {UserName}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployeeByUserName(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Sends three positional arguments in the order ContactID, DutyID, Value. Swapping the two
        ''' Integers still compiles and still produces a valid request, so the order has to be kept
        ''' by hand.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/SetEmployeeDuty", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetEmployeeDuty(ByVal ContactID As Integer, ByVal DutyID As Integer, ByVal Value As Boolean) As Boolean
            Dim results() As Object = Me.Invoke("SetEmployeeDuty", New Object() {ContactID, DutyID, Value})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginSetEmployeeDuty(ByVal ContactID As Integer, ByVal DutyID As Integer, ByVal Value As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetEmployeeDuty", New Object() {ContactID, DutyID, Value}, callback, asyncState)
        End Function
        
        Public Function EndSetEmployeeDuty(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Returns a single String rather than a DataSet, and any structure inside it is left for
        ''' the caller to interpret.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetOrgTree", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOrgTree() As String
            Dim results() As Object = Me.Invoke("GetOrgTree", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetOrgTree(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetOrgTree", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetOrgTree(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Parent comes before Level here, while GetOrgUnitName below takes Level first, so the two
        ''' signatures are easy to cross.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetOrgUnit", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOrgUnit(ByVal Parent As String, ByVal Level As Integer) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetOrgUnit", New Object() {Parent, Level})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetOrgUnit(ByVal Parent As String, ByVal Level As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetOrgUnit", New Object() {Parent, Level}, callback, asyncState)
        End Function
        
        Public Function EndGetOrgUnit(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' The argument order is Level, then OrgUnit, which is the reverse of GetOrgUnit's order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetOrgUnitName", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOrgUnitName(ByVal Level As Integer, ByVal OrgUnit As String) As String
            Dim results() As Object = Me.Invoke("GetOrgUnitName", New Object() {Level, OrgUnit})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetOrgUnitName(ByVal Level As Integer, ByVal OrgUnit As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetOrgUnitName", New Object() {Level, OrgUnit}, callback, asyncState)
        End Function
        
        Public Function EndGetOrgUnitName(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Level is a String in this call, unlike the Integer Level of GetOrgUnit and
        ''' GetOrgUnitName. Callers must convert to match this signature.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetPersonReport", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPersonReport(ByVal ContactID As Integer, ByVal Level As String) As Integer
            Dim results() As Object = Me.Invoke("GetPersonReport", New Object() {ContactID, Level})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginGetPersonReport(ByVal ContactID As Integer, ByVal Level As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetPersonReport", New Object() {ContactID, Level}, callback, asyncState)
        End Function
        
        Public Function EndGetPersonReport(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Takes only ContactID and returns the Integer sent back by the service, unpacked the same
        ''' way as in GetPersonReport.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetHRReport", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetHRReport(ByVal ContactID As Integer) As Integer
            Dim results() As Object = Me.Invoke("GetHRReport", New Object() {ContactID})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginGetHRReport(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetHRReport", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndGetHRReport(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' The string is sent unchanged as the only request parameter, so the shape of the returned
        ''' DataSet depends entirely on the text supplied.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/SelectSQL", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SelectSQL(ByVal strSelect As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("SelectSQL", New Object() {strSelect})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginSelectSQL(ByVal strSelect As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SelectSQL", New Object() {strSelect}, callback, asyncState)
        End Function
        
        Public Function EndSelectSQL(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Takes no parameters and sends an empty argument array, like GetSimpleEmployeeList.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetCalendarIntegrationUsers", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCalendarIntegrationUsers() As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetCalendarIntegrationUsers", New Object(-1) {})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetCalendarIntegrationUsers(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetCalendarIntegrationUsers", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetCalendarIntegrationUsers(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Also takes no parameters; only the operation name sets it apart from
        ''' GetCalendarIntegrationUsers.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetContactsIntegrationUsers", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetContactsIntegrationUsers() As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetContactsIntegrationUsers", New Object(-1) {})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetContactsIntegrationUsers(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetContactsIntegrationUsers", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetContactsIntegrationUsers(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' ContactIDOnly is the only request element, and the columns of the returned DataSet are
        ''' whatever the service produces for that flag.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("acc.employeeData/GetExportableContacts", RequestNamespace:="acc.employeeData", ResponseNamespace:="acc.employeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetExportableContacts(ByVal ContactIDOnly As Boolean) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetExportableContacts", New Object() {ContactIDOnly})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetExportableContacts(ByVal ContactIDOnly As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetExportableContacts", New Object() {ContactIDOnly}, callback, asyncState)
        End Function
        
        Public Function EndGetExportableContacts(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
    End Class
    
    ''' <summary>
    ''' A data contract for a contact. XmlSerializer maps each public field to a child element of
    ''' the same name in the service namespace, so renaming, retyping or removing a field changes
    ''' the wire format. The implicit public parameterless constructor is required for
    ''' deserialization.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="acc.employeeData")>  _
    Public Class ContactDetails
        
        ''' <summary>
        ''' Value-type fields such as this Boolean cannot be Nothing. They are always written into
        ''' requests and keep their default when a response omits the element.
        ''' </summary>
        Public Status As Boolean
        
        Public Notes As String
        
        Public Email As String
        
        Public Fax As String
        
        Public JobFunctions As String
        
        Public Pager As String
        
        Public Mobile As String
        
        Public Phone As String
        
        Public Alt As String
        
        Public Title As String
        
        Public DisplayName As String
        
        Public FirstName As String
        
        Public MiddleName As String
        
        Public Surname As String
        
        Public KnownAs As String
        
        Public UserName As String
        
        Public Position As String
        
        Public Location As String
        
        Public Department As String
        
        Public Division As String
        
        Public Team As String
        
        Public DepNode As String
        
        Public DivNode As String
        
        Public TeamNode As String
        
        Public ID As Integer
        
        Public CompanyID As Integer
        
        ''' <summary>
        ''' EmployeeID is a String, the same type that GetEmployeeByEmpID takes.
        ''' </summary>
        Public EmployeeID As String
        
        Public Directory As Boolean
        
        Public PABX As Boolean
        
        Public CADS_EXT As String
        
        Public CADS_Initial As String
        
        Public CADS_Name As String
        
        ''' <summary>
        ''' Date is not nullable, so an unset EntryDate or LastModified still serializes as the
        ''' default Date value rather than being left out.
        ''' </summary>
        Public EntryDate As Date
        
        Public LastModified As Date
        
        Public DisplayName2 As String
        
        Public Site As Integer
        
        Public EntryType As Integer
        
        Public IsManaged As Boolean
        
        Public LocationID As Integer
        
        Public HasPhoto As Boolean
        
        Public HasPDP As Boolean
        
        Public PositionLevel As Integer
    End Class
    
    ''' <summary>
    ''' A data contract for GetContactPDPDetails and SavePDPContact, following the same
    ''' field-to-element rules as ContactDetails.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="acc.employeeData")>  _
    Public Class ContactPDPDetails
        
        Public HasPDP As Boolean
        
        Public ContactID As Integer
        
        ''' <summary>
        ''' Both report fields are Integers and read as 0 when the element is missing from a
        ''' response.
        ''' </summary>
        Public PDPReport1 As Integer
        
        Public PDPReport2 As Integer
        
        Public ManualEntry As Boolean
        
        Public EmployeeID As String
    End Class
End Namespace
