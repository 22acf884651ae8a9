' A MustInherit base for API objects that keeps a connection, an error object and a client
' culture, and fills a table of typed values (mCPVars) from the child elements of an XML node.
' Derived classes can have their properties read and written as decimals by name through late
' binding. Shared helpers map CPEntity values to entity or table names and back.
' InitializeGlobalContext seeds Csla's GlobalContext with defaults. The expected order is:
' construct, assign CPConnection and CPClientCulture, have mCPVars created through initial(), then
' load XML and seed the context; Dispose ends the object's use.
#Region "Imports"

Imports Csla
Imports Csla.Data
Imports Albezo.Base.BusinessBase
Imports System.Collections
Imports System.ComponentModel
Imports System.Xml

Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessServices
Imports Albezo.CommonServices.Shared

#End Region

''' <summary>
''' ClassInterfaceType.None generates no class interface for COM, so COM callers reach members
''' through the implemented interfaces such as IAPIBase.
''' </summary>
<System.Runtime.InteropServices.Guid("01469B1D-7800-4026-A71C-DA15BEC96F7E"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public MustInherit Class APIBase
    Implements IAPIBase
    Implements IDisposable

#Region " Class Declarations "

#Region " Class Property Declarations "
    ''' <summary>
    ''' Starts as a fresh ApiConnection, is replaced by the CPConnection setter and is set to
    ''' Nothing by Dispose.
    ''' </summary>
    Protected mCPCon As ApiConnection

    ''' <summary>
    ''' Created once in New and kept for the object's life; validateConnection and xmlNodeToEntity
    ''' record errors here.
    ''' </summary>
    Protected mCPEx As ApiException

    ''' <summary>
    ''' Empty until CPClientCulture is set; passed to Empty2Nothing when xmlNodeToEntity converts
    ''' non-object values.
    ''' </summary>
    Protected mClientCulture As String
    ''' <summary>
    ''' Nothing until initial() runs; keyed by cpAlias, with each entry a CPStructure carrying the
    ''' XML tag, data type and value.
    ''' </summary>
    Protected Friend mCPVars As CPVariable
#End Region

#End Region

#Region " Class Property Implementations "
    Public Overridable WriteOnly Property CPConnection() As ApiConnection
        Set(ByVal Value As ApiConnection)
            mCPCon = Value
            ' Carries the connection's LogLevel and LogPath over to mCPEx; a Nothing value fails
            ' on these reads.
            mCPEx.LogLevel = Value.LogLevel
            mCPEx.LogPath = Value.LogPath
        End Set
    End Property

    Public ReadOnly Property CPException() As ApiException
        Get
            Return mCPEx
        End Get
    End Property
    Public Overridable WriteOnly Property CPClientCulture() As String
        Set(ByVal Value As String)
            mClientCulture = Value
        End Set
    End Property
#End Region

#Region " Method Interface Implementations "
    ''**************************** function part ****************************************
    Public Sub New()
        ' mCPVars is still Nothing here; xmlNodeToEntity needs initial() to have run, or
        ' bNotInitialize set to True.
        MyBase.New()
        mClientCulture = String.Empty
        mCPCon = New ApiConnection
        mCPEx = New ApiException
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Function validateConnection() As Boolean
        ' Records error -25 when there is no connection object or it reports itself not connected.
        If mCPCon Is Nothing OrElse Not mCPCon.Connected Then
            mCPEx.SetError(-25, "", True, "")
        End If
        Return True
    End Function

    '******** GetDecimalProperty function ********
    Public Function GetDecimalProperty(ByVal propertyName As String) As String Implements IAPIBase.GetDecimalProperty
        Dim tmpCPException As New ApiException
        ' Errors in this method go to a local ApiException, with its source taken from the current
        ' stack frame, not to mCPEx.
        tmpCPException.SetSource(New StackFrame)
        Dim result As String = String.Empty

        Try
            Dim val As Object
            If Len(propertyName) = 0 Then
                tmpCPException.SetError(-7, "[propertyName] is empty.", True, "")
            End If

            ' Reads the named property from the derived instance at run time; an empty or unknown
            ' name fails here, and result stays an empty string.
            val = CallByName(Me, propertyName, CallType.Get)
            If Not IsNothing(val) Then
                result = Empty2Nothing(val, DbType.Decimal, COMUtility.CPRetType.ReturnDataTypeMini, "").ToString
            End If
        Catch ex As Exception
            tmpCPException.CopyError(ex, True)
        End Try
        tmpCPException = Nothing
        Return result
    End Function

    '******** SetDecimalProperty function ********
    Public Function SetDecimalProperty(ByVal propertyName As String, ByVal value As String) As Integer Implements IAPIBase.SetDecimalProperty
        Dim tmpCPException As New ApiException
        tmpCPException.SetSource(New StackFrame)
        Dim result As Integer

        Try
            ' result marks how far the steps got: -7 if the Try is left before the checks pass, -1
            ' if CDec or the property set throws, 0 on success. For example, "12.5" is set as
            ' 12.5D and returns 0.
            result = -7
            Dim val As Decimal
            If Len(propertyName) = 0 Then
                tmpCPException.SetError(-7, "[propertyName] is empty.", True, "")
            End If

            If Len(value) = 0 OrElse Not IsNumeric(value) Then
                tmpCPException.SetError(-7, "[value] is invalid.", True, "")
            End If

            result = -1
            val = CDec(value)
            CallByName(Me, propertyName, CallType.Set, val)
            result = 0

        Catch ex As Exception
            tmpCPException.CopyError(ex, True)
        End Try
        tmpCPException = Nothing

        Return result
    End Function


#Region "Static function"
    ''' <summary>
    ''' ItemDetailTable has the same value as TableName, so EntityName returns the table name for
    ''' either.
    ''' </summary>
    Public Enum EntityStringType As Byte
        EntityName = 0
        TableName = 1
        ' The table holding an entity's rows: ApiLookup.GetNameById selects its Name "FROM dbo." it.
        ItemDetailTable = TableName
    End Enum
    '******** EntityName function ********
    Public Shared Function EntityName(ByVal iEntity As CPEntity, ByVal iStrType As APIBase.EntityStringType) As String
        Dim resultString As String
        Try
            ' Only four entities have a separate table name; for example, Task with TableName
            ' gives "Tasks". Every other value returns its enum name for both string types.
            Select Case iEntity
                Case CPEntity.Resource
                    If iStrType = APIBase.EntityStringType.TableName Then
                        resultString = "Resources"
                    Else
                        resultString = "Resource"
                    End If
                Case CPEntity.SupportDesk
                    If iStrType = APIBase.EntityStringType.TableName Then
                        resultString = "HelpDesk"
                    Else
                        resultString = "SupportDesk"
                    End If
                Case CPEntity.Task
                    If iStrType = APIBase.EntityStringType.TableName Then
                        resultString = "Tasks"
                    Else
                        resultString = "Task"
                    End If
                Case CPEntity.KnowledgeManagement
                    If iStrType = APIBase.EntityStringType.TableName Then
                        resultString = "KMAttachment"
                    Else
                        resultString = "KnowledgeManagement"
                    End If

                Case Else
                    resultString = iEntity.ToString
            End Select
        Catch ex As Exception
            resultString = String.Empty
        End Try

        Return resultString
    End Function

    '******** EntityName function ********
    Public Shared Function EntityName(ByVal iEntity As CPEntity) As String
        Return EntityName(iEntity, APIBase.EntityStringType.EntityName)
    End Function

    '******** EntityName2Byte function ********
    Public Shared Function EntityName2Byte(ByVal sEntityName As String) As CPEntity
        ' The search uses entity names only, so "SupportDesk" maps to CPEntity.SupportDesk but the table
        ' name "HelpDesk" matches nothing. The match ignores case, and only values 1 through
        ' 21 are tried.
        Dim i As Byte
        ' Stays 0 when no name matches, so an empty or unknown name returns CPEntity value 0.
        Dim bEntity As CPEntity = 0I

        For i = 1 To 21
            If UCase(EntityName(CType(i, CPEntity))) = UCase(sEntityName) Then
                bEntity = CType(i, CPEntity)
                Exit For
            End If
        Next

        Return bEntity
    End Function

#End Region


    Protected Overridable Sub initial()
        mCPVars = New CPVariable
    End Sub
#End Region

#Region " Methods "
    Private disposed As Boolean
    Private Sub Dispose(ByVal disposing As Boolean)
        ' The disposed flag makes every call after the first do nothing. Only the shown Dispose()
        ' reaches here, always with True.
        If Not (Me.disposed) Then
            If (disposing) Then
                mCPEx.Dispose()
            End If
            mCPCon = Nothing
            ' Clears the shared variable table only if initial() ever created it.
            If Not IsNothing(mCPVars) Then mCPVars.Clear()
            Me.disposed = True
        End If
    End Sub

    '******** xmlNodeToEntity function ********
    'xmlNodeToEntity function
    Protected Sub xmlNodeToEntity(ByVal xmlNode As XmlNode, Optional ByVal bNotInitialize As Boolean = False)
        Dim i As Int32
        Dim tmpFEntry As DictionaryEntry
        Dim tmpType As CPStructure
        Dim tmpObject As Object
        Dim tmpStr As String
        Dim xmlChildNode As XmlNode
        Dim tmpIdentity As Identity

        Try
            If xmlNode Is Nothing Then Exit Sub
            ' When the flag is True, initial() replaces mCPVars with a new CPVariable before any
            ' tag is matched.
            If bNotInitialize Then initial()
            For i = 0 To xmlNode.ChildNodes.Count - 1
                ' Each child element is matched case-insensitively against the cpXMLTag of the
                ' entries. Only the first matching entry is handled; the Exit For below ends the
                ' scan. If mCPVars is Nothing, this loop throws and the outer Catch records it.
                For Each tmpFEntry In mCPVars
                    tmpType = CType(tmpFEntry.Value, CPStructure)
                    If tmpType.cpXMLTag.ToLower = xmlNode.ChildNodes(i).Name.ToLower Then
                        ' Object-typed entries take an Identity built from id, name and
                        ' alternatename sub-elements; an element with no sub-elements leaves the
                        ' entry unchanged.
                        If tmpType.cpDataType = DbType.Object Then
                            ' New Add for the custom object
                            If Not xmlNode.ChildNodes(i).HasChildNodes Then Exit For

                            tmpIdentity = New Identity()
                            For Each xmlChildNode In xmlNode.ChildNodes(i).ChildNodes
                                If xmlChildNode.Name.ToLower = "id" Then
                                    tmpIdentity.Id = Empty2Nothing(xmlChildNode.InnerText, DbType.String, COMUtility.CPRetType.ReturnForXMLNode, "")
                                End If

                                If xmlChildNode.Name.ToLower = "name" Then
                                    tmpStr = Empty2Nothing(xmlChildNode.InnerText, DbType.String, COMUtility.CPRetType.ReturnForXMLNode, "")
                                    ' InnerText is already XML-decoded, so a literal "&amp;"
                                    ' remains only if the source was encoded twice. For
                                    ' example, "A&amp;amp;B" reads as "A&amp;B" and becomes
                                    ' "A&B".
                                    If tmpStr.IndexOf("&amp;") <> -1 Then tmpStr = tmpStr.Replace("&amp;", "&")
                                    tmpIdentity.Name = tmpStr
                                End If

                                If xmlChildNode.Name.ToLower = "alternatename" Then
                                    tmpStr = Empty2Nothing(xmlChildNode.InnerText, DbType.String, COMUtility.CPRetType.ReturnForXMLNode, "")
                                    If tmpStr.IndexOf("&amp;") <> -1 Then tmpStr = tmpStr.Replace("&amp;", "&")
                                    tmpIdentity.AlternateName = tmpStr
                                End If
                            Next
                            tmpType.cpValue = tmpIdentity
                            tmpType.ValueAssigned = True
                            ' The changed CPStructure copy is stored back under its alias, and the
                            ' loop over mCPVars is left at once by the Exit For after this.
                            mCPVars(tmpType.cpAlias) = tmpType
                        Else
                            Try
                                ' An empty element for a Decimal entry is skipped and keeps the
                                ' earlier value. For example, an empty Amount tag changes nothing,
                                ' while an empty string tag still goes through the conversion.
                                If (tmpType.cpDataType = DbType.Decimal AndAlso
                                    xmlNode.ChildNodes(i).InnerText <> "") Or
                                    Not (tmpType.cpDataType = DbType.Decimal) Then
                                    tmpObject = Empty2Nothing(xmlNode.ChildNodes(i).InnerText, tmpType.cpDataType, COMUtility.CPRetType.ReturnDataTypeMini, mClientCulture)
                                    'Replace &amp; to &
                                    If tmpType.cpDataType = DbType.String AndAlso tmpObject.IndexOf("&amp;") <> -1 Then tmpObject = tmpObject.Replace("&amp;", "&")
                                    ' Only a non-Nothing converted value is stored and flagged
                                    ' ValueAssigned, so a conversion that yields Nothing leaves
                                    ' the entry as it was.
                                    If Not tmpObject Is Nothing Then
                                        tmpType.cpValue = tmpObject
                                        tmpType.ValueAssigned = True
                                        mCPVars(tmpType.cpAlias) = tmpType
                                    End If
                                End If
                            Catch ex As Exception
                                ' A conversion failure records the tag and raw text in mCPEx. The
                                ' loop then goes on to the next child element, so one bad value
                                ' does not stop the other fields.
                                mCPEx.SetError(-7, "[Tag]=>" & xmlNode.ChildNodes(i).Name.ToLower & _
                                               " [Value]=>" & xmlNode.ChildNodes(i).InnerText, False, "")
                                mCPEx.CopyError(ex, True)
                            End Try
                        End If
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        End Try
    End Sub
#End Region

    Protected Sub InitializeGlobalContext()
        ' Each key is added only when absent, so values already in the context are kept.
        ' LoggedInUser needs mCPCon.LoginUser to hold a user id that Guid can parse, so
        ' CPConnection must be assigned first.
        If ApplicationContext.GlobalContext.Contains("LoggedInUser") = False Then ApplicationContext.GlobalContext.Add("LoggedInUser", New Guid(mCPCon.LoginUser.UserId))
        If ApplicationContext.GlobalContext.Contains("SessionId") = False Then ApplicationContext.GlobalContext.Add("SessionId", Guid.Empty.ToString)
        If ApplicationContext.GlobalContext.Contains("ApplicationType") = False Then ApplicationContext.GlobalContext.Add("ApplicationType", "E")
        If ApplicationContext.GlobalContext.Contains("Language") = False Then ApplicationContext.GlobalContext.Add("Language", "E")
        If ApplicationContext.GlobalContext.Contains("CodeId") = False Then ApplicationContext.GlobalContext.Add("CodeId", "USA")
        If ApplicationContext.GlobalContext.Contains("CompanyProfile") = False Then ApplicationContext.GlobalContext.Add("CompanyProfile", "ITD")
        If ApplicationContext.GlobalContext.Contains("GlobalDebug") = False Then ApplicationContext.GlobalContext.Add("GlobalDebug", False)
        ' Server settings are loaded only the first time, when the key is absent; later calls
        ' reuse the stored object.
        If ApplicationContext.GlobalContext.Contains("ServerSettingsInfo") = False Then
            Dim serverSettingsInfo As ServerSettingsInfo = CommonServices.Shared.ServerSettingsInfo.GetServerSettingsInfo(Nothing)
            ApplicationContext.GlobalContext.Add("ServerSettingsInfo", serverSettingsInfo)
        End If

    End Sub


End Class
