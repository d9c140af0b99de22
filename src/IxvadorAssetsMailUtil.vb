' Fills placeholder tags in mail template text with help-desk call fields and, when given, asset
' fields, and splices extra text into an HTML body. A caller sets ConnectionString, loads one call
' by ID with GetCallDetails into the single CallDetails object this instance holds, and then
' passes template text to ParseIxvadorAssetsMailText. That method substitutes the call tags and
' hands off to ReplaceAssetTags when an asset object is supplied. Dates in both are formatted
' through a DateFormat set to the caller's region. AppendToHTML and PrefixToHTML use none of the
' call state and work only on the strings passed to them.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class IxvadorAssetsMailUtil

    ''' <summary>
    ''' Backing field for ConnectionString. The constructor does not set it, so it stays Nothing
    ''' until the property is assigned. GetCallDetails copies it onto CallDetails on every call, so
    ''' a change takes effect at the next load.
    ''' </summary>
    Dim _strConnectionString As String
    Dim oCallDetails As CallDetails

#Region " Public Properties - ConnectionString - read and write property "
    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' One CallDetails lives for the life of this instance and is reused.
    ''' ParseIxvadorAssetsMailText therefore always uses whichever call GetCallDetails loaded last.
    ''' </summary>
    Public Sub New()
        oCallDetails = New CallDetails
    End Sub

    ''' <summary>
    ''' Returns whatever CallDetails.GetCallDetails reports for the load, and False if the numeric
    ''' check fails. The loaded fields stay in oCallDetails for later calls to
    ''' ParseIxvadorAssetsMailText.
    ''' </summary>
    Public Function GetCallDetails(ByVal intCallID As Integer) As Boolean
        GetCallDetails = False
        If IsNumeric(intCallID) Then
            ' The connection string is pushed to CallDetails before the load, so ConnectionString
            ' must be set before this method is called.
            oCallDetails.ConnectionString = _strConnectionString

            oCallDetails.CallID = intCallID
            GetCallDetails = oCallDetails.GetCallDetails
        End If
    End Function

    ''' <summary>
    ''' Must follow a GetCallDetails call, because every call tag reads from the shared
    ''' oCallDetails. Without a prior load, the tags get whatever a freshly constructed CallDetails
    ''' holds. Returns the template with every substitution applied; the asset tags are replaced
    ''' only when oIxvadorAssetDetails is given.
    ''' </summary>
    Public Function ParseIxvadorAssetsMailText(ByVal strMailText As String, ByVal intRegionID As Integer, ByVal oIxvadorAssetDetails As IxvadorAssetDetails) As String
        ' The region decides how DisplayFormat renders the due and estimated-solution dates below.
        Dim oDateFormat As New DateFormat
        oDateFormat.Region = intRegionID
        strMailText = Replace(strMailText, "[CALLID]", oCallDetails.CallID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERFIRSTNAME]", oCallDetails.HDUserFirstName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERLASTNAME]", oCallDetails.HDUserLastName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CALLTYPE]", oCallDetails.CallType, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECEIVEDBY]", oCallDetails.ReceivedBy, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CALLSTATUS]", oCallDetails.CallStatus, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PROBLEM]", oCallDetails.Problem, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[DETAILS]", oCallDetails.Description, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SOLUTION]", oCallDetails.Solution, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[INITSOLUTIONTYPE]", oCallDetails.SolutionType, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[QUEUE]", oCallDetails.QueueName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SKILLGROUP]", oCallDetails.SkillGroupName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERFIRSTNAME]", oCallDetails.UserFirstName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERLASTNAME]", oCallDetails.UserLastName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRIORITYID]", oCallDetails.PriorityID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY1]", oCallDetails.Key1Text, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY2]", oCallDetails.Key2Text, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY3]", oCallDetails.Key3Text, , , CompareMethod.Text)
        ' The tag is blanked when the date is unset (Date.MinValue), in any culture.
        Dim strDate As String = oDateFormat.DisplayFormat(oCallDetails.DueDate)
        ' strDate is computed before this test, so DisplayFormat runs even for an unset date, and
        ' its result is simply not used in that case.
        If oCallDetails.DueDate = Nothing Then
            strMailText = Replace(strMailText, "[DUEDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[DUEDATE]", strDate, , , CompareMethod.Text)
        End If

        ' strDate is reused for the estimated solution date, with the same blank-when-unset rule
        ' as the due date.
        strDate = oDateFormat.DisplayFormat(oCallDetails.EstSolDate)
        If oCallDetails.EstSolDate = Nothing Then
            strMailText = Replace(strMailText, "[ESTSOLDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ESTSOLDATE]", strDate, , , CompareMethod.Text)
        End If
        strMailText = Replace(strMailText, "[PRCOMPANY]", oCallDetails.CompanyName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRFIRSTNAME]", oCallDetails.FirstName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLASTNAME]", oCallDetails.LastName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRPHONE]", oCallDetails.Phone, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDIVISION]", oCallDetails.Division, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDEPARTMENT]", oCallDetails.Department, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLOCATION]", oCallDetails.Location, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRCOMPUTER]", oCallDetails.Computer, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRUSERNAME]", oCallDetails.Username, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PREMAIL]", oCallDetails.Email, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPANY]", oCallDetails.ReqCompanyName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRFIRSTNAME]", oCallDetails.ReqFirstName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLASTNAME]", oCallDetails.ReqLastName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRPHONE]", oCallDetails.ReqPhone, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDIVISION]", oCallDetails.ReqDivision, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDEPARTMENT]", oCallDetails.ReqDepartment, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLOCATION]", oCallDetails.ReqLocation, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPUTER]", oCallDetails.ReqComputer, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRUSERNAME]", oCallDetails.ReqUsername, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SREMAIL]", oCallDetails.ReqEmail, , , CompareMethod.Text)


        ' When no asset object is passed, ReplaceAssetTags is skipped, and any [ASSET...] tags
        ' stay in the returned text literally.
        If Not IsNothing(oIxvadorAssetDetails) Then
            strMailText = ReplaceAssetTags(strMailText, intRegionID, oIxvadorAssetDetails)
        End If

        oDateFormat = Nothing

        Return strMailText
    End Function

    ''' <summary>
    ''' oIxvadorAssetDetails must not be Nothing, since every line reads from it.
    ''' ParseIxvadorAssetsMailText checks this before calling, but direct callers must check it
    ''' themselves.
    ''' </summary>
    Public Function ReplaceAssetTags(ByVal strMailText As String, ByVal intRegionID As Integer, ByVal oIxvadorAssetDetails As IxvadorAssetDetails) As String

        ' A separate DateFormat is built here, so a direct caller gets region-based date
        ' formatting without going through ParseIxvadorAssetsMailText.
        Dim oDateFormat As New DateFormat
        oDateFormat.Region = intRegionID
        ' As in the call tags, matching is case-insensitive, and each Replace runs on the previous
        ' result. Numeric fields are turned into text with ToString.
        strMailText = Replace(strMailText, "[ASSETID]", oIxvadorAssetDetails.AssetID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETPID]", oIxvadorAssetDetails.AssetPID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSMSID]", oIxvadorAssetDetails.SMSID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETDISPLAYID]", oIxvadorAssetDetails.AssetDisplayID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETTAG]", oIxvadorAssetDetails.AssetTag, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETTYPEID]", oIxvadorAssetDetails.AssetTypeID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETMANUFACTURERID]", oIxvadorAssetDetails.AssetManufacturerID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSTATUSID]", oIxvadorAssetDetails.AssetStatusID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETQUANTITY]", oIxvadorAssetDetails.Quantity.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSMSQUANTITY]", oIxvadorAssetDetails.SMSQuantity.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSERIALNUMBER]", oIxvadorAssetDetails.SerialNumber, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETMODEL]", oIxvadorAssetDetails.Model, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETLOCATION]", oIxvadorAssetDetails.AssetLocation, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETCONFIGURATION]", oIxvadorAssetDetails.Configuration, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETNOTES]", oIxvadorAssetDetails.Notes, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETCOMPUTERNAME]", oIxvadorAssetDetails.ComputerName, , , CompareMethod.Text)
        ' Unlike the call's due and estimated-solution dates, asset dates are not tested for being
        ' unset. Whatever DisplayFormat returns for them is inserted as is.
        strMailText = Replace(strMailText, "[ASSETPURCHASEDATE]", oDateFormat.DisplayFormat(oIxvadorAssetDetails.PurchaseDate), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETPURCHASEPRICE]", oIxvadorAssetDetails.PurchasePrice.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETPURCHASEINVOICE]", oIxvadorAssetDetails.PurchaseInvoice, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSUPPLIER]", oIxvadorAssetDetails.Supplier, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSUPPLIERID]", CType(oIxvadorAssetDetails.SupplierID, String), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSALEDATE]", oDateFormat.DisplayFormat(oIxvadorAssetDetails.SaleDate), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSALEPRICE]", oIxvadorAssetDetails.SalePrice.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSALEINVOICE]", oIxvadorAssetDetails.SaleInvoice, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETSOLDTO]", oIxvadorAssetDetails.SoldTo, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETCURRENTVALUE]", oIxvadorAssetDetails.CurrentValue.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETTOTALSERVICECOST]", oIxvadorAssetDetails.TotalServiceCost.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETTOTALDEPRECIATION]", oIxvadorAssetDetails.TotalDepreciation.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETWARRANTYSTARTDATE]", oDateFormat.DisplayFormat(oIxvadorAssetDetails.WarrantyStartDate), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETWARRANTYEXPIRYDATE]", oDateFormat.DisplayFormat(oIxvadorAssetDetails.WarrantyExpiryDate), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETWARRANTYTYPEID]", oIxvadorAssetDetails.WarrantyTypeID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETWARRANTYDETAILS]", oIxvadorAssetDetails.WarrantyDetails, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETLEASEDFROM]", oIxvadorAssetDetails.LeasedFrom, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETLEASESCHEDULE]", oIxvadorAssetDetails.LeaseSchedule, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETLEASESTARTDATE]", oDateFormat.DisplayFormat(oIxvadorAssetDetails.LeaseStartDate), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETLEASEENDDATE]", oDateFormat.DisplayFormat(oIxvadorAssetDetails.LeaseExpiryDate), , , CompareMethod.Text)
        ' The ASSIGNEDTO tags describe the person and organisation linked to the asset, taken from
        ' the asset object rather than from the call.
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOCOMPANYID]", CType(oIxvadorAssetDetails.CompanyID, String), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOCONTACTID]", CType(oIxvadorAssetDetails.ContactID, String), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOTITLE]", oIxvadorAssetDetails.Title, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOFIRSTNAME]", oIxvadorAssetDetails.FirstName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOMIDDLENAME]", oIxvadorAssetDetails.MiddleName, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOSURNAME]", oIxvadorAssetDetails.Surname, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOKNOWNAS]", oIxvadorAssetDetails.KnownAs, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOPOSITION]", oIxvadorAssetDetails.Position, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOCOMPANY]", oIxvadorAssetDetails.Company, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOORG1]", oIxvadorAssetDetails.Org1, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOORG2]", oIxvadorAssetDetails.Org2, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOORG3]", oIxvadorAssetDetails.Org3, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOORG4]", oIxvadorAssetDetails.Org4, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOLOCATION]", oIxvadorAssetDetails.Location, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOPHONE]", oIxvadorAssetDetails.Phone, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOFAX]", oIxvadorAssetDetails.Fax, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOMOBILE]", oIxvadorAssetDetails.Mobile, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ASSETASSIGNEDTOEMAIL]", oIxvadorAssetDetails.Email, , , CompareMethod.Text)

        oDateFormat = Nothing

        Return strMailText
    End Function

    ' Appends the strTextToAppend to end of the body of the HTML
    Public Function AppendToHTML(ByVal strBodyText As String, ByVal strTextToAppend As String) As String
        ' If strBodyText is Nothing, ToUpper throws, and the empty Catch swallows it. The method
        ' then returns Nothing. Any other exception also returns the text unchanged, since the
        ' assignments come after every call that could fail.
        Try
            ' Finds the first "</BODY>" ignoring case by searching an upper-cased copy. The
            ' position found is used on the original string.
            Dim intBodyStartPos As Integer = strBodyText.ToUpper.IndexOf("</BODY>")
            ' When the tag is absent this gives -1 + 7 = 6, but the value is only used inside the
            ' branch where the tag was found.
            Dim intBodyEndPos As Integer = strBodyText.ToUpper.IndexOf("</BODY>") + "</BODY>".Length
            Dim intBodyLength As Integer = strBodyText.Length - intBodyEndPos

            If intBodyStartPos <> -1 Then
                ' Inserts the text just before the closing body tag and writes that tag back in
                ' upper case. For example, "<html><body>Hi</body></html>" (28 characters) with "X"
                ' gives start 14, end 21 and remaining length 7, which yields
                ' "<html><body>HiX</BODY></html>".
                strBodyText = strBodyText.Substring(0, intBodyStartPos) + strTextToAppend + "</BODY>" + strBodyText.Substring(intBodyEndPos, intBodyLength)
                Return strBodyText
            Else
                ' Without a closing body tag, the same insertion is tried before the first
                ' "</HTML>", which is likewise rewritten in upper case.
                intBodyStartPos = strBodyText.ToUpper.IndexOf("</HTML>")
                intBodyEndPos = strBodyText.ToUpper.IndexOf("</HTML>") + "</HTML>".Length
                intBodyLength = strBodyText.Length - intBodyEndPos

                If intBodyStartPos <> -1 Then
                    strBodyText = strBodyText.Substring(0, intBodyStartPos) + strTextToAppend + "</HTML>" + strBodyText.Substring(intBodyEndPos, intBodyLength)
                    Return strBodyText
                Else
                    ' With neither closing tag present, the text is added at the very end, and
                    ' control falls through to the final Return.
                    strBodyText += strTextToAppend
                End If

            End If

        Catch ex As Exception

        End Try

        Return strBodyText
    End Function

    ' Prefixes the strTextToPrefix to start of the body of the HTML
    Public Function PrefixToHTML(ByVal strBodyText As String, ByVal strTextToPrefix As String) As String
        Try
            ' Only a bare "<BODY>" tag matches. An opening tag with attributes, such as a class or
            ' style, is not found and falls through to the HTML check or the plain prefix.
            Dim intBodyStartPos As Integer = strBodyText.ToUpper.IndexOf("<BODY>")
            Dim intBodyEndPos As Integer = strBodyText.ToUpper.IndexOf("<BODY>") + "<BODY>".Length
            Dim intBodyLength As Integer = strBodyText.Length - intBodyEndPos

            If intBodyStartPos <> -1 Then
                ' Places the text right after the opening body tag and writes that tag in upper
                ' case. For example, "<html><body>Hi</body></html>" with "X" gives start 6 and end
                ' 12, which yields "<html><BODY>XHi</body></html>".
                strBodyText = strBodyText.Substring(0, intBodyStartPos) + "<BODY>" + strTextToPrefix + strBodyText.Substring(intBodyEndPos, intBodyLength)
                Return strBodyText
            Else
                ' The fallback matches only a bare "<HTML>", so a root tag with attributes also
                ' misses and leads to the plain prefix below.
                intBodyStartPos = strBodyText.ToUpper.IndexOf("<HTML>")
                intBodyEndPos = strBodyText.ToUpper.IndexOf("<HTML>") + "<HTML>".Length
                intBodyLength = strBodyText.Length - intBodyEndPos

                If intBodyStartPos <> -1 Then
                    strBodyText = strBodyText.Substring(0, intBodyStartPos) + "<HTML>" + strTextToPrefix + strBodyText.Substring(intBodyEndPos, intBodyLength)
                    Return strBodyText
                Else
                    ' With neither opening tag found, the text goes in front of the whole string.
                    ' Nothing and exceptions are handled as in AppendToHTML.
                    strBodyText = strTextToPrefix + strBodyText
                End If
            End If

        Catch ex As Exception

        End Try

        Return strBodyText
    End Function

End Class
