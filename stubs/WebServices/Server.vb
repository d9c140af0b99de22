' Stand-in for the two ASP.NET (.asmx) SOAP 1.1 web services the library calls: SystemService
' (namespace acc.systemService: Get_NewCall, Get_NewActionCount, Get_NewCallAction, numbers issued
' from tbl_Counters RecID=1 of the Ixvador Assets database) and EmployeeData (namespace
' acc.employeeData: GetEmployeeByUserName only, a DataSet from a small employee directory file).
' Served with System.Net.HttpListener on http://127.0.0.1:PORT/; any path works, e.g.
' /SystemService.asmx and /EmployeeData.asmx. The method is taken from the SOAP body's first
' element; an unknown method or a failure gives a SOAP fault (HTTP 500).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Namespace WebServicesStandIn

    Public Class Server

        Private Const SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"
        Private Const SYSTEM_NS As String = "acc.systemService"
        Private Const EMPLOYEE_NS As String = "acc.employeeData"

        ' The employee columns the library reads (ManageSMSPCData), all strings.
        Private Shared ReadOnly EmployeeColumns() As String = {"UserName", "FirstName", "Surname", "KnownAs", "Title", "Division", "Department", "Location", "Phone", "Fax", "Mobile", "EmailAddress"}

        Private intPort As Integer
        Private strConnectionString As String
        Private strEmployeeFile As String
        Private objListener As HttpListener
        Private objThread As Thread

        Public Sub New(ByVal intPort As Integer, ByVal strIxvadorAssetsConnectionString As String, ByVal strEmployeeFile As String)
            Me.intPort = intPort
            Me.strConnectionString = strIxvadorAssetsConnectionString
            Me.strEmployeeFile = strEmployeeFile
        End Sub

        ''' <summary>Starts listening on 127.0.0.1:port; requests are served in the background.</summary>
        Public Sub Start()
            objListener = New HttpListener
            objListener.Prefixes.Add("http://127.0.0.1:" & CStr(intPort) & "/")
            objListener.Start()
            objThread = New Thread(AddressOf ListenLoop)
            objThread.IsBackground = True
            objThread.Start()
        End Sub

        Public Sub [Stop]()
            If objListener Is Nothing Then Exit Sub
            Try
                objListener.Stop()
                objListener.Close()
            Catch
            End Try
            objListener = Nothing
        End Sub

        Private Sub ListenLoop()
            Dim objLocal As HttpListener = objListener
            Do While objLocal IsNot Nothing AndAlso objLocal.IsListening
                Dim objContext As HttpListenerContext
                Try
                    objContext = objLocal.GetContext()
                Catch
                    Exit Do
                End Try
                ThreadPool.QueueUserWorkItem(AddressOf HandleRequest, objContext)
            Loop
        End Sub

        Private Sub HandleRequest(ByVal objState As Object)
            Dim objContext As HttpListenerContext = CType(objState, HttpListenerContext)
            Try
                Dim objRequest As New XmlDocument
                ' Any request body is loaded as XML, so a GET such as ?WSDL fails to parse and
                ' comes back as a SOAP fault, whereas an ASP.NET .asmx service answers ?WSDL with
                ' its service description.
                objRequest.Load(objContext.Request.InputStream)
                Dim objNsMgr As New XmlNamespaceManager(objRequest.NameTable)
                objNsMgr.AddNamespace("soap", SOAP_NS)
                Dim objMethod As XmlElement = CType(objRequest.SelectSingleNode("/soap:Envelope/soap:Body/*", objNsMgr), XmlElement)
                Dim strMethod As String = If(objMethod Is Nothing, "", objMethod.LocalName)

                Dim strResponseBody As String
                Select Case strMethod
                    Case "Get_NewCall"
                        strResponseBody = IntegerResponse(strMethod, Get_NextCounter("CallID"))
                    Case "Get_NewActionCount"
                        strResponseBody = IntegerResponse(strMethod, Get_NextCounter("ActionCount"))
                    Case "Get_NewCallAction"
                        strResponseBody = IntegerResponse(strMethod, Get_NextCounter("CallActionID"))
                    Case "GetEmployeeByUserName"
                        Dim objUserName As XmlNode = objMethod.SelectSingleNode("*[local-name()='UserName']")
                        strResponseBody = DataSetResponse(strMethod, GetEmployeeByUserName(If(objUserName Is Nothing, "", objUserName.InnerText)))
                    Case Else
                        WriteFault(objContext, "soap:Client", "Server did not recognize the body element: '" & strMethod & "'.")
                        Exit Sub
                End Select

                WriteResponse(objContext, 200, "text/xml; charset=utf-8", strResponseBody)
            Catch ex As Exception
                Try
                    WriteFault(objContext, "soap:Server", "Server was unable to process request. ---> " & ex.Message)
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Issues the next number of a tbl_Counters column (RecID=1): the column holds the last number
        ''' issued, so one statement adds 1 to it and returns the result, as the library's fallback does.
        ''' </summary>
        Private Function Get_NextCounter(ByVal strColumn As String) As Integer
            ' strColumn is one of three fixed names chosen above, never caller text.
            Using objConnection As New SqlConnection(strConnectionString)
                objConnection.Open()
                Using objCommand As New SqlCommand("UPDATE tbl_Counters SET " & strColumn & " = " & strColumn & " + 1 OUTPUT INSERTED." & strColumn & " WHERE RecID = @RecID", objConnection)
                    objCommand.Parameters.AddWithValue("@RecID", 1)
                    Dim objValue As Object = objCommand.ExecuteScalar()
                    If objValue Is Nothing OrElse IsDBNull(objValue) Then
                        Throw New ApplicationException("tbl_Counters has no RecID=1 row with a " & strColumn & " value.")
                    End If
                    Return CInt(objValue)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The employee whose user name matches, ignoring case and any DOMAIN\ or @domain part on
        ''' either side. Unknown names give the DataSet with an empty Employee table.
        ''' </summary>
        Public Function GetEmployeeByUserName(ByVal strUserName As String) As DataSet
            Dim dsEmployee As New DataSet("EmployeeDataSet")
            Dim dtEmployee As DataTable = dsEmployee.Tables.Add("Employee")
            For Each strColumn As String In EmployeeColumns
                dtEmployee.Columns.Add(strColumn, GetType(String))
            Next

            Dim strWanted As String = BareUserName(strUserName)
            If strWanted <> "" Then
                Dim objDirectory As New XmlDocument
                objDirectory.Load(strEmployeeFile)
                For Each objEmployee As XmlElement In objDirectory.SelectNodes("/Employees/Employee")
                    Dim objUserName As XmlNode = objEmployee.SelectSingleNode("UserName")
                    If objUserName IsNot Nothing AndAlso String.Equals(BareUserName(objUserName.InnerText), strWanted, StringComparison.OrdinalIgnoreCase) Then
                        Dim drEmployee As DataRow = dtEmployee.NewRow()
                        For Each strColumn As String In EmployeeColumns
                            Dim objField As XmlNode = objEmployee.SelectSingleNode(strColumn)
                            If objField IsNot Nothing Then drEmployee(strColumn) = objField.InnerText
                        Next
                        dtEmployee.Rows.Add(drEmployee)
                        Exit For
                    End If
                Next
            End If

            dsEmployee.AcceptChanges()
            Return dsEmployee
        End Function

        Private Shared Function BareUserName(ByVal strUserName As String) As String
            If strUserName Is Nothing Then Return ""
            Dim strName As String = strUserName.Trim()
            If strName.IndexOf("\") <> -1 Then strName = strName.Substring(strName.LastIndexOf("\") + 1)
            If strName.IndexOf("@") <> -1 Then strName = strName.Substring(0, strName.IndexOf("@"))
            Return strName
        End Function

        Private Shared Function IntegerResponse(ByVal strMethod As String, ByVal intValue As Integer) As String
            Return BuildEnvelope(Sub(objWriter)
                                     objWriter.WriteStartElement(strMethod & "Response", SYSTEM_NS)
                                     objWriter.WriteElementString(strMethod & "Result", SYSTEM_NS, CStr(intValue))
                                     objWriter.WriteEndElement()
                                 End Sub)
        End Function

        ' A DataSet goes back as .NET's web services send it: its XML schema, then its diffgram.
        Private Shared Function DataSetResponse(ByVal strMethod As String, ByVal dsResult As DataSet) As String
            Return BuildEnvelope(Sub(objWriter)
                                     objWriter.WriteStartElement(strMethod & "Response", EMPLOYEE_NS)
                                     objWriter.WriteStartElement(strMethod & "Result", EMPLOYEE_NS)
                                     dsResult.WriteXmlSchema(objWriter)
                                     dsResult.WriteXml(objWriter, XmlWriteMode.DiffGram)
                                     objWriter.WriteEndElement()
                                     objWriter.WriteEndElement()
                                 End Sub)
        End Function

        Private Shared Function BuildEnvelope(ByVal objWriteBody As Action(Of XmlWriter)) As String
            Dim objSettings As New XmlWriterSettings
            objSettings.Encoding = New UTF8Encoding(False)
            Using objStream As New MemoryStream
                Using objWriter As XmlWriter = XmlWriter.Create(objStream, objSettings)
                    objWriter.WriteStartDocument()
                    objWriter.WriteStartElement("soap", "Envelope", SOAP_NS)
                    objWriter.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
                    objWriter.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
                    objWriter.WriteStartElement("soap", "Body", SOAP_NS)
                    objWriteBody(objWriter)
                    objWriter.WriteEndElement()
                    objWriter.WriteEndElement()
                    objWriter.WriteEndDocument()
                End Using
                Return Encoding.UTF8.GetString(objStream.ToArray())
            End Using
        End Function

        Private Shared Sub WriteFault(ByVal objContext As HttpListenerContext, ByVal strCode As String, ByVal strMessage As String)
            Dim strFault As String = BuildEnvelope(Sub(objWriter)
                                                       objWriter.WriteStartElement("soap", "Fault", SOAP_NS)
                                                       objWriter.WriteElementString("faultcode", strCode)
                                                       objWriter.WriteElementString("faultstring", strMessage)
                                                       objWriter.WriteElementString("detail", "")
                                                       objWriter.WriteEndElement()
                                                   End Sub)
            WriteResponse(objContext, 500, "text/xml; charset=utf-8", strFault)
        End Sub

        Private Shared Sub WriteResponse(ByVal objContext As HttpListenerContext, ByVal intStatus As Integer, ByVal strContentType As String, ByVal strBody As String)
            Dim bytBody() As Byte = Encoding.UTF8.GetBytes(strBody)
            objContext.Response.StatusCode = intStatus
            objContext.Response.ContentType = strContentType
            objContext.Response.ContentLength64 = bytBody.Length
            objContext.Response.OutputStream.Write(bytBody, 0, bytBody.Length)
            objContext.Response.OutputStream.Close()
        End Sub

    End Class

End Namespace
