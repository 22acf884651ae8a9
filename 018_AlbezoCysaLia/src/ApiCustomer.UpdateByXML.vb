' Updates an existing customer from an XML document and offers two lookups: resources by
' user-defined id, and a customer id by UDF text. UpdateByXML resolves the customer id from the
' argument, a customerid node, the instance's CustomerId, or else the user-defined id, name and
' UDF value passed to getCustomerId. It then loads that customer into a separate ApiCustomer,
' applies the XML's customer element and calls Update. Each public method records errors in a
' clone of mCPEx and merges them back into mCPEx in its Finally block, where the logs are also
' written.
Option Strict Off
Option Explicit On

Imports Albezo.CommonServices
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements Base.BusinessBase.ICustomerBase

    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sCustomerId As String = "") As Integer
        Dim sTrace As New StackFrame
        Dim xmlDoc As New XmlDocument
        Dim cpEx As ApiException = mCPEx.Clone
        Dim oCustComp As New ApiCustomer
        Dim sId As String = String.Empty
        ' Starts at -9, which is what the method returns if control leaves the Try before any
        ' other code assigns a result.
        Dim lErr As Integer = -9
        Dim strUserDefinedId As String = String.Empty
        Dim strName As String = String.Empty
        Dim sEntityPrefix As String = String.Empty
        Dim sCustUDFValue As String = String.Empty
        Try
            cpEx.SetSource(sTrace)
            sTrace = Nothing
            _Action = Base.BusinessBase.CPObjectAction.Update
            cpEx.SetLogs(Base.UIBase.CPLogLevelType.Info, "sXML", "")
            cpEx.SetLogs(Base.UIBase.CPLogLevelType.Info, "sCustomerId", "")
            cpEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "Begin ApiCustomer.UpdateByXML", "UpdateByXML")

            ' The input is cleaned by COMUtility.CleanXMLString before parsing, and every XPath
            ' query below runs against this cleaned document.
            xmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))
            'check for uses value in sId
            If sCustomerId = String.Empty Then
                If xmlDoc.SelectSingleNode("//customerid") IsNot Nothing Then
                    sId = xmlDoc.SelectSingleNode("//customerid").InnerXml
                End If
            Else
                sId = sCustomerId
            End If
            ' If neither the argument nor the XML supplied an id, the id already held by this
            ' instance is used before falling back to a lookup by other fields.
            If sId.Length = 0 AndAlso Me.CustomerId IsNot Nothing AndAlso Me.CustomerId.Length <> 0 Then
                ' revert to the EID at our disposal
                sId = Me.CustomerId
            End If
            If sId.Length > 0 Then
                ' An id that is present but fails IsValidId produces error -7.
                If Not COMUtility.IsValidId(sId, True) Then
                    lErr = -7
                    cpEx.SetError(lErr, "The customer id is missing or not correct", True, "")
                End If
            Else
                ' The branch below applies only when no id could be found by any earlier route, so
                ' the customer is identified from user-defined fields instead.
                If xmlDoc.SelectSingleNode("//userdefinedcustomerid") IsNot Nothing Then
                    strUserDefinedId = Trim(xmlDoc.SelectSingleNode("//userdefinedcustomerid").InnerText)
                End If

                If xmlDoc.SelectSingleNode("//customer/name") IsNot Nothing Then
                    strName = Trim(xmlDoc.SelectSingleNode("//customer/name").InnerText)
                End If

                If xmlDoc.SelectSingleNode("//additionalinfo/pkfields/entity") IsNot Nothing Then
                    sEntityPrefix = xmlDoc.SelectSingleNode("//additionalinfo/pkfields/entity").InnerText
                End If
                'For User defined ids in which the udf display prompt doesn't match the entity prefix.
                If Len(sEntityPrefix) > 0 Then
                    sEntityPrefix = sEntityPrefix.ToLower
                    ' Normalises the entity prefix to an initial capital, for example "ABC"
                    ' becomes "abc" and then "Abc", so it can be matched against the name
                    ' attribute of a UDF cptext element.
                    sEntityPrefix = sEntityPrefix.Substring(0, 1).ToUpper & sEntityPrefix.Substring(1)
                    Dim oUDFNode As XmlNode = xmlDoc.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" & sEntityPrefix & "']")
                    If oUDFNode IsNot Nothing Then
                        ' The UDF value is read from the "value" attribute of the matched element
                        ' and is passed on together with the prefix.
                        sCustUDFValue = oUDFNode.Attributes("value").Value
                    End If
                End If

                sId = getCustomerId(strUserDefinedId, strName, sEntityPrefix, sCustUDFValue)

                ' The check reads the instance error state mCPEx rather than the local cpEx. When
                ' mCPEx holds an error and no id came back, that error number becomes the return
                ' value, and Exit Try skips the update.
                If mCPEx.HasError And Len(sId) = 0 Then ' Return an Error in Update method for UserDefined is blank and Name is not a valid Name of the Customer
                    lErr = mCPEx.Number
                    cpEx.CopyError(mCPEx, True)
                    Exit Try
                End If
            End If

            'check
            If Not Exists(sId) Then
                lErr = -10
                cpEx.SetError(lErr, "Customer: " & sId & " does not exist", True, "")
            End If
            ' The working object shares this instance's connection, so the load and the update run
            ' on the same connection.
            oCustComp.CPConnection = mCPCon
            lErr = oCustComp.GetById(sId)
            If lErr = 0 Then
                ' Properties are applied only when the customer element has child nodes. Otherwise
                ' the method returns the 0 from GetById and changes nothing.
                If xmlDoc.SelectSingleNode("//customer").HasChildNodes = True Then
                    oCustComp._Action = Base.BusinessBase.CPObjectAction.Update
                    ' The whole customer element, including its own tag, is passed to
                    ' SetPropertiesByXML.
                    lErr = oCustComp.SetPropertiesByXML(xmlDoc.SelectSingleNode("//customer").OuterXml, True)
                    If lErr = 0 Then
                        lErr = oCustComp.Update()
                    Else
                        cpEx.SetError(lErr, "Error in UpdateByXML.", True, "")
                    End If
                    ' This covers two failures: a nonzero result from SetPropertiesByXML and a
                    ' nonzero result from Update.
                    If lErr <> 0 Then
                        cpEx.SetError(lErr, "Error in ApiCustomer.UpdateByXML for customer: " & oCustComp.Name, True, "")
                    Else
                        cpEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "Successful updating customer: " & oCustComp.Name, "Update Customer")
                    End If
                End If
            Else
                cpEx.SetError(lErr, "GetByXML: Error retrieving customer data.", True, "")
            End If
        Catch ex As Exception
            cpEx.CopyError(ex, True)
        Finally
            ' The return value is assigned in Finally, so every path, including exceptions and
            ' Exit Try, returns the last value of lErr.
            UpdateByXML = lErr
            ' Errors from the local clone are merged into the instance's exception object before
            ' the logs are written.
            mCPEx.CopyError(cpEx, False)
            mCPEx.WriteLogs(False)
            cpEx.Dispose()
            xmlDoc = Nothing
            oCustComp = Nothing
        End Try
    End Function

    Public Function GetResourcesByUserDefinedId(ByVal sUserDefinedId As String) As DataSet
        Dim sTrace As New StackFrame
        Dim ds As New DataSet
        Dim cpEx As ApiException = mCPEx.Clone
        Try
            cpEx.SetSource(sTrace)
            sTrace = Nothing
            _Action = Base.BusinessBase.CPObjectAction.View
            If mCPCon.Connected = True Then
                ' An empty id skips the query, and the method returns an empty DataSet.
                If sUserDefinedId.Length <> 0 Then
                    _oLookup.CPConnection = mCPCon
                    ' Single quotes are doubled so the id can sit inside a quoted filter literal,
                    ' and rows marked Deleted are excluded.
                    ds = _oLookup.GetLookupFields("Resources", "ResourceId", "Name", "", " UserDefinedResourceId = '" & sUserDefinedId.Replace("'", "''") & "' And Deleted = 0")
                End If
            Else
                ' Error -25 is recorded when there is no open connection. The returned DataSet is
                ' still the empty one.
                cpEx.SetError(-25, "No database connection", True, "")
            End If
        Catch ex As Exception
            cpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpEx, False)
            mCPEx.WriteLogs(False)
            cpEx.Dispose()
        End Try
        GetResourcesByUserDefinedId = ds
    End Function

    Public Function GetIdByUDFText(ByVal sUDFField As String, _
                                        ByVal sUDFValue As String) As String Implements Base.BusinessBase.ICustomerBase.GetIdByUDFText

        Dim sTrace As New StackFrame
        Dim cpEx As ApiException = mCPEx.Clone
        Dim ds As DataSet = New DataSet
        Dim oLookup As New ApiLookup
        Dim sReturnId As String = String.Empty
        Try
            cpEx.SetSource(sTrace)
            sTrace = Nothing
            cpEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sUDFField, "sUDFField: ")
            cpEx.SetLogs(Base.UIBase.CPLogLevelType.Info, sUDFValue, "sUDFValue: ")

            ' If either the field name or the value is empty, error -7 is recorded with an empty
            ' message.
            If (Len(sUDFField) = 0) Or (Len(sUDFValue) = 0) Then
                cpEx.SetError(-7, "", True, "")
            End If
            oLookup.CPConnection = mCPCon
            sReturnId = oLookup.GetIdByUDFText(Albezo.CommonServices.Enumerations.CPEntity.Customer, sUDFField, sUDFValue)
            ' A failure reported by the lookup object clears the result, so the caller gets an
            ' empty string rather than a partial id.
            If oLookup.CPException.HasError Then
                sReturnId = ""
                cpEx.CopyError(oLookup.CPException, False)
            End If
        Catch ex As Exception
            sReturnId = ""
            cpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpEx, False)
            mCPEx.WriteLogs(False)
            cpEx.Dispose()
            oLookup = Nothing
        End Try
        Return sReturnId
    End Function

End Class
