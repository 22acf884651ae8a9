' Manages workflow state steps in the database: creating, loading, updating and deleting a state,
' its participant access rows and its automatic transition rules, plus lookups for user-defined
' fields, operands and lookup lists. Callers fill the public structStateConfiguration fields
' first; the public methods other than GetLookupStatement check the security token and the WFA
' feature, then hand off to private helpers that read those fields and run SQL through DBAccess,
' while the properties check nothing. Multi-statement writes share one DBAccess and are committed
' together or rolled back. Automatic transition rules travel as XML, and GetAutomaticConfiguration
' builds the same element shape that SaveAutomaticConfiguration reads back.
Imports System.Xml
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

Namespace Workflow.State

  ''' <summary>
  ''' StateConfiguration class
  ''' </summary>
  Public Class StateConfiguration

    ''' <summary>
    ''' Field format codes shared with the database: GetUDFFieldDataTypeHelper maps
    ''' CPMetadata.FieldFormat 1 to 4 onto these members, GetOperandListHelper filters operands by
    ''' the numeric value, and the save helpers choose a column family (Code, Text, Numeric, Date)
    ''' by comparing the UDFType attribute with these numbers. UNKNOWN (0) is what the lookups
    ''' return when nothing matches.
    ''' </summary>
    Public Enum UDFFieldFormat
      UNKNOWN = 0
      CODE = 1
      TEXT = 2
      NUMERIC = 3
      DATETIME = 4
    End Enum

    ''' <summary>
    ''' Stored as an Int32 in WorkflowAutoTransitionConfig.CompareType. The save helpers write
    ''' CompareChange (1) only when the Transition element's CompareType attribute equals
    ''' "CompareChange" and CompareValue (2) otherwise; GetAutomaticConfigurationHelper turns 1 back
    ''' into "CompareChange" and any other stored value into "CompareValue".
    ''' </summary>
    Private Enum CompareType
      CompareChange = 1
      CompareValue = 2
    End Enum

    ''' <summary>
    ''' Mirrors one WorkflowStateStep row. Ids are kept as strings and become GUID parameters
    ''' through Utility.GetGUID only when a query is bound; ResourceId is the acting user written
    ''' into the CreatedBy and UpdatedBy columns, and IniState maps to the InitialState column that
    ''' WFGetActiveStateStepId searches.
    ''' </summary>
    Public Structure g
      Public StateStepid As String
      Public Wflowstatedefinitionid As String
      Public StateCode As String
      Public Name As String
      Public Description As String
      Public IniState As Boolean
      Public ResourceId As String
    End Structure

    'structDropDownList
    Public structDropDownList As CommonUIComponents.DropDownList
    'configuration structure
    Public structStateConfiguration As g 'See g(user defined structure)

    ''' <summary>
    ''' New
    ''' </summary>
    Public Sub New()
      ' Setting DropDownlist structure to Nothing if any state exist
      structDropDownList = Nothing

      'Setting up DropDownList structure to its defaults
      ResetDropDownList()
      ' Both resets leave a new instance with empty strings, False, zero and AnsiString, so
      ' callers must fill structStateConfiguration (and structDropDownList for GetList) before
      ' calling the methods that read them.
      ResetStateConfiguration()
    End Sub

    ''' <summary>
    ''' Reads structStateConfiguration.StateStepid, so set it first; the result is the ids of
    ''' transitions that start or end at that state joined with "|", or an empty string when there
    ''' are none.
    ''' </summary>
    Public ReadOnly Property GetConnectedTransitions As String
      Get
        Return GetConnectedTransitionsHelper()
      End Get
    End Property

    ''' <summary>
    ''' Returns the codes of the undeleted states of structStateConfiguration.Wflowstatedefinitionid
    ''' joined with "|"; passing a state step id leaves that state's code out of the list.
    ''' </summary>
    Public ReadOnly Property GetAllState(Optional ByVal str As String = "") As String
      Get
        Return GetAllStateHelper(str)
      End Get
    End Property

    ''' <summary>
    ''' A new CommonUIComponents builds the list from the query and fields the caller placed in
    ''' structDropDownList; right after construction those are empty.
    ''' </summary>
    Public ReadOnly Property GetList() As ICollection
      Get
        Dim uimain As CommonUIComponents = New CommonUIComponents
        Return uimain.GetComboBoxList(structDropDownList)
      End Get
    End Property

    ''' <summary>
    ''' Does not touch the database; it parses the column list of the SQL text in sQuery and returns
    ''' either the first column or the last column's name, as SearchNameHelper describes.
    ''' </summary>
    Public ReadOnly Property SearchName(ByVal sQuery As String, Optional ByVal bReturnIdColumn As Boolean = False) As String
      Get
        Return SearchNameHelper(sQuery, bReturnIdColumn)
      End Get
    End Property

    ''' <summary>
    ''' Call sp for deleting records from DB
    ''' </summary>
    ''' <param name="oToken">securitytoken object</param>
    ''' <returns>true or false</returns>
    ''' <remarks>return true or false value</remarks>
    Public Function DeleteState(ByVal oToken As Core.SecurityToken) As Boolean
      ' The cascade in WFDeleteState reads StateStepid, Wflowstatedefinitionid and ResourceId from
      ' structStateConfiguration, so all three must be set before the call. It returns True after
      ' the commit and otherwise rethrows.
      If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.DeleteState() - User Does not have required feature!")
      End If
      Try
        Return WFDeleteState()
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' CreateStateConfiguration
    ''' </summary>
    ''' <remarks>CreateStateConfiguration</remarks>
    Public Sub CreateStateConfiguration(ByVal oToken As Core.SecurityToken)
      ' The insert takes every field of structStateConfiguration, including StateStepid, so the
      ' caller supplies the new state's id instead of the database generating one.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If

      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.CreateStateConfiguration() - User Does not have required feature!")
      End If

      Try
        WFCreateStateConfiguration()
      Catch ex As Exception
        Throw ex
      End Try
    End Sub

    ''' <summary>
    ''' UpdateStateConfiguration
    ''' </summary>
    ''' <remarks>UpdateStateConfiguration</remarks>
    Public Sub UpdateStateConfiguration(ByVal oToken As Core.SecurityToken)
      ' One DBAccess is passed to both helpers so that the name and description update and the
      ' code change run in the same transaction.
      Dim oDBAccess As New CommonServices.DataAccess.DBAccess
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If

      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.UpdateStateConfiguration() - User Does not have required feature!")
      End If

      ' Both statements go through ExecuteWithTran on the shared object and only CommitTran makes
      ' them permanent; if either throws, RollbackTran runs before the exception is rethrown, so
      ' neither change is committed.
      Try
        WFUpdateStateConfiguration(oDBAccess)
        WFChangeStateCode(oDBAccess)
        oDBAccess.CommitTran()
      Catch ex As Exception
        oDBAccess.RollbackTran()
        Throw ex
      Finally
        If oDBAccess IsNot Nothing Then
          oDBAccess.ReleaseObjects()
          oDBAccess = Nothing
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Sets every query-building member back to empty or zero; ParameterDataType goes back to
    ''' AnsiString rather than a zero value.
    ''' </summary>
    Private Sub ResetDropDownList()
      With structDropDownList
        .Query = String.Empty
        .Parameter = String.Empty
        .ParameterValue = String.Empty
        .ParameterDataType = DbType.AnsiString
        .FirstElement = String.Empty
        .DataTextField = String.Empty
        .DataValueField = String.Empty
        .IsParameterList = False
        .Count = 0
      End With
    End Sub

    ''' <summary>
    ''' IniState starts as False, so a state created without setting it is stored as a non-initial
    ''' state.
    ''' </summary>
    Private Sub ResetStateConfiguration()
      With structStateConfiguration
        .StateStepid = String.Empty
        .Wflowstatedefinitionid = String.Empty
        .StateCode = String.Empty
        .Name = String.Empty
        .Description = String.Empty
        .IniState = False
        .ResourceId = String.Empty
      End With
    End Sub

    ''' <summary>
    ''' GetStateConfiguration
    ''' </summary>
    Public Sub GetStateConfiguration(ByVal oToken As Core.SecurityToken)
      ' Fills structStateConfiguration from the database for the StateStepid already set in it;
      ' with an empty StateStepid nothing is read and the structure keeps its current values.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If

      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetStateConfiguration() - User Does not have required feature!")
      End If
      Try
        WFGetStateConfiguration()
      Catch ex As Exception
        Throw ex
      End Try
    End Sub
    ''' <summary>
    ''' DeleteStateConfiguration 
    ''' </summary>
    Public Sub DeleteStateConfiguration(ByVal oToken As Core.SecurityToken, ByVal StateStepid As String, ByVal Resourceid As String)
      ' Only marks the WorkflowStateStep row deleted; transitions, process steps and layouts are
      ' left as they are, whereas DeleteState cascades. The ids come from the arguments here, not
      ' from structStateConfiguration.
      If oToken Is Nothing Or StateStepid Is Nothing Or Resourceid Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.DeleteStateConfiguration() - User Does not have required feature!")
      End If
      Try
        WFDeleteStateConfiguration(StateStepid, Resourceid)
      Catch ex As Exception
        Throw ex
      End Try
    End Sub

    ''' <summary>
    ''' DeleteWorkFlowEntityAccess
    ''' </summary>
    Public Sub DeleteWorkFlowEntityAccess(ByVal oToken As Core.SecurityToken, ByVal StateStepid As String, ByVal Resourceid As String)
      ' Marks every WorkFlowStateEntityAccess row of the given state step deleted in one statement
      ' and records Resourceid as the updater.
      If oToken Is Nothing Or StateStepid Is Nothing Or Resourceid Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.DeleteWorkFlowEntityAccess() - User Does not have required feature!")
      End If
      Try
        WFDeleteWorkFlowEntityAccess(StateStepid, Resourceid)
      Catch ex As Exception
        Throw ex
      End Try
    End Sub

    ''' <summary>
    ''' WorkFlowEntityAccess
    ''' </summary>
    Public Sub WorkFlowEntityAccess(ByVal oToken As Core.SecurityToken, ByVal sXml As String, ByVal sStateStepId As String, ByVal sResourceId As String)

      ' sXml carries the whole list of participant rows for the state; WFWorkFlowEntityAccess
      ' decides per row whether to insert it, update it or mark it deleted, and sResourceId is
      ' recorded as CreatedBy or UpdatedBy.
      If oToken Is Nothing Or sXml Is Nothing Or sStateStepId Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.WorkFlowEntityAccess() - User Does not have required feature!")
      End If
      Try
        WFWorkFlowEntityAccess(sXml, sStateStepId, sResourceId)
      Catch ex As Exception
        Throw ex
      End Try


    End Sub

    ''' <summary>
    ''' SaveAutomaticConfiguration
    ''' </summary>
    Public Sub SaveAutomaticConfiguration(ByVal oToken As Core.SecurityToken, ByVal oXmlDoc As XmlDocument, ByVal sEntity As String)
      ' Inserts or updates one automatic transition rule per child of the document element in one
      ' transaction. New rules are tied to structStateConfiguration.StateStepid and every change
      ' is stamped with its ResourceId, so both must be set first.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If

      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.WorkFlowEntityAccess() - User Does not have required feature!")
      End If

      Try
        SaveAutomaticConfigurationHelper(oXmlDoc, sEntity)
      Catch ex As Exception
        Throw ex
      End Try
    End Sub

    ''' <summary>
    ''' DeleteAutomaticConfiguration
    ''' </summary>
    Public Sub DeleteAutomaticConfiguration(ByVal oToken As Core.SecurityToken, ByVal oXmlDoc As XmlDocument)
      ' Each child element of the document element must carry an AutoTransitionId attribute; the
      ' matching rows are removed outright, not flagged as deleted.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If

      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.WorkFlowEntityAccess() - User Does not have required feature!")
      End If

      Try
        DeleteAutomaticConfigurationHelper(oXmlDoc)
      Catch ex As Exception
        Throw ex
      End Try
    End Sub

    ''' <summary>
    ''' GetAutomaticConfiguration
    ''' </summary>
    ''' <returns>AutomaticConfiguration</returns>
    Public Function GetAutomaticConfiguration(ByVal oToken As Core.SecurityToken, ByVal sStateStepId As String, ByVal sLang As String) As XmlDocument
      ' Returns the rules of sStateStepId in the XML shape SaveAutomaticConfiguration accepts;
      ' sLang chooses the language of the operand captions.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If

      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetLookupStatement() - User Does not have required feature!")
      End If

      Try
        Return GetAutomaticConfigurationHelper(sStateStepId, sLang)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetLookupStatement
    ''' </summary>
    ''' <returns>Function string</returns>
    Public Function GetLookupStatement(ByVal Entity As String, ByVal Field As String) As String
      ' Runs without a token or feature check. It returns SQL text for a lookup list and does not
      ' execute it.
      Try
        Return WFGetLookupStatement(Entity, Field)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetActiveStateStepId
    ''' </summary>
    Public Function GetActiveStateStepId(ByVal oToken As Core.SecurityToken, ByVal strWfStateDefId As String) As String
      ' Returns the id of the initial state of the given definition, or an empty string when no
      ' state is flagged as initial.
      If oToken Is Nothing Or strWfStateDefId Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return WFGetActiveStateStepId(strWfStateDefId)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetOperandList
    ''' </summary>
    Public Function GetOperandList(ByVal oToken As Core.SecurityToken, ByVal sEntity As String, ByVal sField As String, ByVal sLanguage As String) As ArrayList
      ' Entries have the form "Code|Caption"; the operand set depends on the field's data type as
      ' found by GetUDFFieldDataTypeHelper, and sLanguage picks the caption language.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return GetOperandListHelper(sEntity, sField, sLanguage)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetUDFList
    ''' </summary>
    Public Function GetUDFList(ByVal oToken As Core.SecurityToken, ByVal sField As String) As ArrayList
      ' Entries have the form "CodeDetailId|Description" for every CodeDetail row whose CodeType
      ' equals sField.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return GetUDFListHelper(sField)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetUDFFieldDataType
    ''' </summary>
    Public Function GetUDFFieldDataType(ByVal oToken As Core.SecurityToken, ByVal sEntity As String, ByVal sField As String) As UDFFieldFormat
      ' Returns UNKNOWN when the metadata row is missing or its format lies outside 1 to 4.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return GetUDFFieldDataTypeHelper(sEntity, sField)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' IsEntityBasedUDF
    ''' </summary>
    Public Function IsEntityBasedUDF(ByVal oToken As Core.SecurityToken, ByVal sField As String) As Boolean
      ' True when the TitleDefinition entry for sField has an AssociatedEntity; GetUDFCaption then
      ' resolves captions through that entry's Formula query instead of CodeDetail.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return IsEntityBasedUDFHelper(sField)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetQueryUDFEntityBased
    ''' </summary>
    Public Function GetQueryUDFEntityBased(ByVal oToken As Core.SecurityToken, ByVal sField As String) As String
      ' Returns the Formula text stored in TitleDefinition for sField, or an empty string when
      ' there is no entry.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return GetQueryUDFEntityBasedHelper(sField)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' GetRequestFilterType
    ''' </summary>
    Public Function GetRequestFilterType(ByVal oToken As Core.SecurityToken, ByVal sWorkflowStateDefinitionId As String) As String
      ' Returns the FilterFieldValue stored under FilterField 'Type' for the definition, or an
      ' empty string.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return GetRequestFilterTypeHelper(sWorkflowStateDefinitionId)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' IsUDFMultiSelect
    ''' </summary>
    Public Function IsUDFMultiSelect(ByVal oToken As Core.SecurityToken, ByVal sField As String) As Boolean
      ' True when a TitleDefinition row for sField has MultiSelect=1.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.GetActiveStateStepId() - User Does not have required feature!")
      End If
      Try
        Return IsUDFMultiSelectHelper(sField)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' CheckStateForProcessesAttached
    ''' </summary>
    Public Function CheckStateForProcessesAttached(ByVal oToken As Core.SecurityToken, ByVal sWFStateDefinitionid As String, ByVal sStateId As String) As Integer
      ' Returns the number of attached non-STP process steps; zero means none were found.
      If oToken Is Nothing Then
        Throw New ArgumentException()
      End If
      If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
        Throw New Exception("Albezo.Workflow.State.StateConfiguration.CheckForProcessesAttached() - User Does not have required feature!")
      End If
      Try
        Return CheckForProcessesAttachedOnState(sWFStateDefinitionid, sStateId)
      Catch ex As Exception
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' Runs as one SQL batch on the caller's DBAccess, so it joins the transaction
    ''' UpdateStateConfiguration commits. The code changes only while the state definition is
    ''' inactive and editable and only when it differs from the stored code; in every other case the
    ''' batch does nothing and raises no error.
    ''' </summary>
    Private Sub WFChangeStateCode(ByRef oDbAccess As DBAccess)
      Dim oQuery As New System.Text.StringBuilder()
      Dim oParams As New ArrayList()
      Try
        oQuery.Append("Declare @NewCode as nvarchar(38) ")
        oQuery.Append("Declare @CurrentCode as nvarchar(38) ")
        oQuery.Append("Declare @WorkflowStateDefinitionId As uniqueIdentifier ")
        oQuery.Append("Declare @StateStepId As uniqueIdentifier ")
        oQuery.Append("Declare @ResourceId As uniqueIdentifier ")
        oQuery.Append("Declare @StateName As nvarchar(255) ")
        oQuery.Append("Declare @IsActive As Bit ")
        oQuery.Append("Declare @IsEditable As Bit ")

        ' The four placeholders are filled in the order the parameters are added below: new code,
        ' state definition id, state step id, then the user id.
        oQuery.Append("SET @NewCode=? ")
        oQuery.Append("SET @WorkflowStateDefinitionId=? ")
        oQuery.Append("SET @StateStepId=? ")
        oQuery.Append("SET @ResourceId=? ")

        ' Example: Active=0 with Editable=1 lets the change through, while a definition with
        ' Active=1 keeps the old code even though WFUpdateStateConfiguration has already saved the
        ' new name and description.
        oQuery.Append("SELECT @IsActive=Active, @IsEditable=Editable FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=@WorkflowStateDefinitionId ")
        oQuery.Append("IF @IsActive=0 AND @IsEditable=1 ")
        oQuery.Append("BEGIN ")
        ' WFUpdateStateConfiguration runs earlier in the same transaction, so the name read here
        ' is already the new one.
        oQuery.Append("SELECT @CurrentCode=Code, @StateName=Name FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=@StateStepId ")
        ' A NULL stored code makes this comparison not true, so nothing is changed in that case.
        oQuery.Append("IF @CurrentCode!=@NewCode ")
        oQuery.Append("BEGIN ")
        oQuery.Append("UPDATE WorkflowStateStep SET Code=@NewCode WHERE StateStepId=@StateStepId ")
        ' Process steps of type STP that carry the old code inside undeleted process definitions
        ' of the same state definition get the new code and the state's current name. Example:
        ' changing code A1 to B1 updates each such step whose Code is A1; steps of other types or
        ' other codes are untouched.
        oQuery.Append("UPDATE  WorkflowProcessStep SET Code=@NewCode, Name=@StateName, UpdatedOn=GetDate(), UpdatedBy=@ResourceId  WHERE WFProcessId IN( ")
        oQuery.Append("SELECT WorkflowProcessDefinitionId  FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=@WorkflowStateDefinitionId ")
        oQuery.Append("AND Deleted=0) AND Deleted=0 AND StepType='STP' AND Code=@CurrentCode ")
        oQuery.Append("END ")
        oQuery.Append("END ")

        oParams.Add(New CPDBParameter("@NewCode1", DbType.String, structStateConfiguration.StateCode))
        oParams.Add(New CPDBParameter("@StateDefinitionId", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oParams.Add(New CPDBParameter("@StateStepId1", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))

        ' This method neither commits nor rolls back; UpdateStateConfiguration does that after
        ' both statements have run.
        oDbAccess.ExecuteWithTran(oQuery.ToString(), oParams, CommandType.Text)
      Catch ex As Exception
        ' Rethrown as a plain Exception carrying the original message and its InnerException; the
        ' original exception object and its type are not kept, so callers cannot catch by a
        ' specific type. The other helpers wrap errors the same way, except
        ' WFDeleteWorkFlowEntityAccess, which keeps the original as the inner exception.
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oParams = Nothing
        oQuery = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Removes rules by id, one DELETE per child element, and commits them together; an error in
    ''' any one rolls back the deletions already run. A document element with no children commits
    ''' without running anything.
    ''' </summary>
    Private Sub DeleteAutomaticConfigurationHelper(ByVal oXmlDoc As XmlDocument)
      Dim oXeField As XmlElement
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim oQuery As String = String.Empty
      Try
        ' Children are walked through FirstChild and NextSibling and cast to XmlElement, so the
        ' document element must contain only elements; the loop ends when NextSibling returns
        ' Nothing.
        oXeField = DirectCast(oXmlDoc.DocumentElement.FirstChild, XmlElement)
        While oXeField IsNot Nothing
          oQuery = "DELETE FROM WorkflowAutoTransitionConfig WHERE AutoTransitionId=?"
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Utility.GetGUID(oXeField.GetAttribute("AutoTransitionId"))))
          oDbAccess.ExecuteWithTran(oQuery, oAlParams, CommandType.Text)
          ' The parameter list is reused across iterations, so it is emptied after each DELETE to
          ' keep exactly one parameter per statement.
          oAlParams.Clear()

          oXeField = CType(oXeField.NextSibling, XmlElement)
        End While
        oDbAccess.CommitTran()
      Catch ex As Exception
        oDbAccess.RollbackTran()
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Walks the rules in document order, numbers them from 1 and sends each to the helper for its
    ''' field type; all helpers share oDbAccess, so the whole set is committed together or rolled
    ''' back on the first error. Rules missing from the document are not removed here.
    ''' </summary>
    Private Sub SaveAutomaticConfigurationHelper(ByVal oXmlDoc As XmlDocument, ByVal sEntity As String)
      Dim oXeField As XmlElement
      Dim oAlParams As New ArrayList
      Dim oDbAccess As New DBAccess
      Dim iSequence As Integer
      ' The sequence is the rule's position in the document, not the number in its element name.
      ' Example: three rule elements get Sequence 1, 2 and 3 even if GetAutomaticConfiguration had
      ' named them Sequence-2, Sequence-5 and Sequence-9.
      iSequence = 1
      Try

        oXeField = CType(oXmlDoc.DocumentElement.FirstChild, XmlElement)
        ' Each rule element needs a Field child, because its UDFType attribute is read before any
        ' helper runs; a missing Field element throws and rolls back the whole save.
        While oXeField IsNot Nothing
          ' A missing or empty UDFType stores a rule with no field. Any other UDFType must be
          ' numeric, because CInt on it throws otherwise. CODE,
          ' DATETIME, NUMERIC and TEXT fill the matching Threshold, From and To columns. UNKNOWN
          ' (0) stores a rule with no field. Any other number is skipped without an error, though
          ' it still uses up a sequence number.
          If oXeField("Field").GetAttribute("UDFType").Length = 0 Then
            SaveAutomaticTransition(oXeField, oDbAccess, iSequence)
          ElseIf CInt(oXeField("Field").GetAttribute("UDFType")) = CInt(StateConfiguration.UDFFieldFormat.CODE) Then
            SaveUDFCodes(oXeField, oDbAccess, iSequence)
          ElseIf CInt(oXeField("Field").GetAttribute("UDFType")) = CInt(StateConfiguration.UDFFieldFormat.DATETIME) Then
            SaveUDFDates(oXeField, oDbAccess, iSequence)
          ElseIf CInt(oXeField("Field").GetAttribute("UDFType")) = CInt(StateConfiguration.UDFFieldFormat.NUMERIC) Then
            SaveUDFNumeric(oXeField, oDbAccess, iSequence)
          ElseIf CInt(oXeField("Field").GetAttribute("UDFType")) = CInt(StateConfiguration.UDFFieldFormat.TEXT) Then
            SaveUDFText(oXeField, oDbAccess, iSequence)
          ElseIf CInt(oXeField("Field").GetAttribute("UDFType")) = CInt(StateConfiguration.UDFFieldFormat.UNKNOWN) Then
            SaveAutomaticTransition(oXeField, oDbAccess, iSequence)
          End If

          iSequence += 1
          oXeField = CType(oXeField.NextSibling, XmlElement)
        End While
        ' Committed only after every rule has been written.
        oDbAccess.CommitTran()
      Catch ex As Exception
        oDbAccess.RollbackTran()
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Saves a rule without a field condition: only transition, sequence, condition code and
    ''' compare type are written. On update the Field, FieldType and value columns are not touched,
    ''' so they keep whatever the row held before.
    ''' </summary>
    Private Sub SaveAutomaticTransition(ByVal oNode As XmlElement, ByRef oDbAccess As DBAccess, ByVal iSequence As Integer)
      Dim oAlParams As New ArrayList
      Dim oQuery As New System.Text.StringBuilder()
      Try
        ' A non-empty AutoTransitionId on the Transition child means the rule already exists and
        ' is updated in place; an empty or missing attribute (GetAttribute returns an empty
        ' string) makes it a new row.
        If oNode("Transition").GetAttribute("AutoTransitionId").Length > 0 Then
          oQuery.Append("UPDATE WorkflowAutoTransitionConfig SET TransitionId=?, Sequence=?, Condition=?, CompareType=?, ")
          oQuery.Append("UpdatedOn=GetDate(), UpdatedBy=? WHERE AutoTransitionId=?")

          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          ' String.Compare here is case-sensitive, so "comparechange" or a missing attribute both
          ' store CompareValue (2).
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("AutoTransitionId"))))
        Else
          oQuery.Append("INSERT INTO WorkflowAutoTransitionConfig(AutoTransitionId, TransitionId, StateStepId, Sequence, Condition, CompareType, ")
          oQuery.Append("UpdatedOn, UpdatedBy, CreatedOn, CreatedBy) VALUES (?,?,?,?,?,?, getDate(),?,getDate(),?)")

          ' New rows get their id on the client from Guid.NewGuid and are attached to the state in
          ' structStateConfiguration.StateStepid, not to any id taken from the XML.
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Guid.NewGuid()))
          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))

        End If
        oDbAccess.ExecuteWithTran(oQuery.ToString(), oAlParams, CommandType.Text)

      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Saves a rule on a text field. The Threshold, From and To text columns take the Value
    ''' attributes exactly as given, so an empty attribute is stored as an empty string rather than
    ''' NULL, unlike the code, date and numeric helpers.
    ''' </summary>
    Private Sub SaveUDFText(ByVal oNode As XmlElement, ByRef oDbAccess As DBAccess, ByVal iSequence As Integer)
      Dim oAlParams As New ArrayList
      Dim oQuery As New System.Text.StringBuilder()
      Try
        If oNode("Transition").GetAttribute("AutoTransitionId").Length > 0 Then
          oQuery.Append("UPDATE WorkflowAutoTransitionConfig SET TransitionId=?, Field=?, FieldType=?, CompareType=?, Sequence=?, Condition=?, ThresholdTextValue=?, FromTextValue=?, ")
          oQuery.Append("ToTextValue=?, UpdatedOn=GetDate(), UpdatedBy=? WHERE AutoTransitionId=?")

          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          ' FieldType stores the UDFType attribute as text, for example "2" for TEXT;
          ' GetAutomaticConfigurationHelper converts it back with CInt.
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          oAlParams.Add(New CPDBParameter("@ThresholdTextValue", DbType.String, oNode("Value").GetAttribute("Value")))
          oAlParams.Add(New CPDBParameter("@FromTextValue", DbType.String, oNode("FromValue").GetAttribute("Value")))
          oAlParams.Add(New CPDBParameter("@ToTextValue", DbType.String, oNode("ToValue").GetAttribute("Value")))
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("AutoTransitionId"))))
        Else
          ' The placeholders follow the column list, and the parameters below are added in that
          ' same order; changing the order of either one alone would put values into the wrong
          ' columns.
          oQuery.Append("INSERT INTO WorkflowAutoTransitionConfig(AutoTransitionId, TransitionId, StateStepId, Field, FieldType, CompareType, Sequence, Condition, ThresholdTextValue, ")
          oQuery.Append("FromTextValue, ToTextValue, UpdatedOn, UpdatedBy, CreatedOn, CreatedBy) VALUES (?,?,?,?,?,?,?,?,?,?,?,getDate(),?,getDate(),?)")
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Guid.NewGuid()))
          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          oAlParams.Add(New CPDBParameter("@ThresholdTextValue", DbType.String, oNode("Value").GetAttribute("Value")))
          oAlParams.Add(New CPDBParameter("@FromTextValue", DbType.String, oNode("FromValue").GetAttribute("Value")))
          oAlParams.Add(New CPDBParameter("@ToTextValue", DbType.String, oNode("ToValue").GetAttribute("Value")))
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))

        End If
        oDbAccess.ExecuteWithTran(oQuery.ToString(), oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Saves a rule on a code field. Non-blank code values are stored as GUIDs produced by
    ''' Utility.GetGUID; GetAutomaticConfigurationHelper later turns them back into captions through
    ''' GetUDFCaption.
    ''' </summary>
    Private Sub SaveUDFCodes(ByVal oNode As XmlElement, ByRef oDbAccess As DBAccess, ByVal iSequence As Integer)
      Dim oAlParams As New ArrayList
      Dim oQuery As New System.Text.StringBuilder()
      Try
        If oNode("Transition").GetAttribute("AutoTransitionId").Length > 0 Then
          oQuery.Append("UPDATE WorkflowAutoTransitionConfig SET TransitionId=?, Field=?, FieldType=?, CompareType=?,Sequence=?, Condition=?, ThresholdCodeValue=?, FromCodeValue=?, ")
          oQuery.Append("ToCodeValue=?, UpdatedOn=GetDate(), UpdatedBy=? WHERE AutoTransitionId=?")

          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          ' Blank or whitespace-only values become DBNull, so a rule that uses only a threshold
          ' leaves its From and To columns NULL.
          If oNode("Value").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ThresholdCodeValue", DbType.Guid, Utility.GetGUID(oNode("Value").GetAttribute("Value"))))
          Else
            oAlParams.Add(New CPDBParameter("@ThresholdCodeValue", DbType.Guid, DBNull.Value))
          End If
          If oNode("FromValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@FromCodeValue", DbType.Guid, Utility.GetGUID(oNode("FromValue").GetAttribute("Value"))))
          Else
            oAlParams.Add(New CPDBParameter("@FromCodeValue", DbType.Guid, DBNull.Value))
          End If
          If oNode("ToValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ToCodeValue", DbType.Guid, Utility.GetGUID(oNode("ToValue").GetAttribute("Value"))))
          Else
            oAlParams.Add(New CPDBParameter("@ToCodeValue", DbType.Guid, DBNull.Value))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("AutoTransitionId"))))
        Else
          oQuery.Append("INSERT INTO WorkflowAutoTransitionConfig(AutoTransitionId, TransitionId, StateStepId, Field, FieldType, CompareType, Sequence, Condition, ThresholdCodeValue, ")
          oQuery.Append("FromCodeValue, ToCodeValue, UpdatedOn, UpdatedBy, CreatedOn, CreatedBy) VALUES (?,?,?,?,?,?,?,?,?,?,?,getDate(),?,getDate(),?)")

          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Guid.NewGuid()))
          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          If oNode("Value").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ThresholdCodeValue", DbType.Guid, Utility.GetGUID(oNode("Value").GetAttribute("Value"))))
          Else
            oAlParams.Add(New CPDBParameter("@ThresholdCodeValue", DbType.Guid, DBNull.Value))
          End If
          If oNode("FromValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@FromCodeValue", DbType.Guid, Utility.GetGUID(oNode("FromValue").GetAttribute("Value"))))
          Else
            oAlParams.Add(New CPDBParameter("@FromCodeValue", DbType.Guid, DBNull.Value))
          End If
          If oNode("ToValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ToCodeValue", DbType.Guid, Utility.GetGUID(oNode("ToValue").GetAttribute("Value"))))

          Else
            oAlParams.Add(New CPDBParameter("@ToCodeValue", DbType.Guid, DBNull.Value))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))

        End If
        oDbAccess.ExecuteWithTran(oQuery.ToString(), oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Saves a rule on a date field. Non-blank values are converted with CType to Date, which
    ''' parses by the current culture, the same culture FormatDateTime uses when
    ''' GetAutomaticConfigurationHelper writes dates back out.
    ''' </summary>
    Private Sub SaveUDFDates(ByVal oNode As XmlElement, ByRef oDbAccess As DBAccess, ByVal iSequence As Integer)
      Dim oAlParams As New ArrayList
      Dim oQuery As New System.Text.StringBuilder()
      Try
        If oNode("Transition").GetAttribute("AutoTransitionId").Length > 0 Then

          oQuery.Append("UPDATE WorkflowAutoTransitionConfig SET TransitionId=?, Field=?, FieldType=?, CompareType=?,Sequence=?, Condition=?, ThresholdDateValue=?, FromDateValue=?, ")
          oQuery.Append("ToDateValue=?, UpdatedOn=GetDate(), UpdatedBy=? WHERE AutoTransitionId=?")

          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))

          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          If oNode("Value").GetAttribute("Value").Trim.Length > 0 Then
            ' A value that does not parse as a date throws here, which rolls back the entire save
            ' in SaveAutomaticConfigurationHelper.
            oAlParams.Add(New CPDBParameter("@ThresholdDateValue", DbType.DateTime, CType(oNode("Value").GetAttribute("Value"), Date)))
          Else
            oAlParams.Add(New CPDBParameter("@ThresholdDateValue", DbType.DateTime, DBNull.Value))
          End If
          If oNode("FromValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@FromDateValue", DbType.DateTime, CType(oNode("FromValue").GetAttribute("Value"), Date)))
          Else
            oAlParams.Add(New CPDBParameter("@FromDateValue", DbType.DateTime, DBNull.Value))
          End If
          If oNode("ToValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ToDateValue", DbType.DateTime, CType(oNode("ToValue").GetAttribute("Value"), Date)))
          Else
            oAlParams.Add(New CPDBParameter("@ToDateValue", DbType.DateTime, DBNull.Value))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("AutoTransitionId"))))
        Else
          oQuery.Append("INSERT INTO WorkflowAutoTransitionConfig(AutoTransitionId, TransitionId, StateStepId, Field, FieldType, CompareType, Sequence, Condition, ThresholdDateValue, ")
          oQuery.Append("FromDateValue, ToDateValue, UpdatedOn, UpdatedBy, CreatedOn, CreatedBy) VALUES (?,?,?,?,?,?,?,?,?,?,?,getDate(),?,getDate(),?)")
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Guid.NewGuid()))
          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          If oNode("Value").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ThresholdDateValue", DbType.DateTime, CType(oNode("Value").GetAttribute("Value"), Date)))
          Else
            oAlParams.Add(New CPDBParameter("@ThresholdDateValue", DbType.DateTime, DBNull.Value))
          End If
          If oNode("FromValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@FromDateValue", DbType.DateTime, CType(oNode("FromValue").GetAttribute("Value"), Date)))
          Else
            oAlParams.Add(New CPDBParameter("@FromDateValue", DbType.DateTime, DBNull.Value))
          End If
          If oNode("ToValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ToDateValue", DbType.DateTime, CType(oNode("ToValue").GetAttribute("Value"), Date)))
          Else
            oAlParams.Add(New CPDBParameter("@ToDateValue", DbType.DateTime, DBNull.Value))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))

        End If
        oDbAccess.ExecuteWithTran(oQuery.ToString(), oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Saves a rule on a numeric field; non-blank values are converted to Decimal by the current
    ''' culture and blank ones are stored as NULL. Example: "12.5" under a culture with a dot
    ''' separator becomes 12.5.
    ''' </summary>
    Private Sub SaveUDFNumeric(ByVal oNode As XmlElement, ByRef oDBAccess As DBAccess, ByVal iSequence As Integer)
      Dim oAlParams As New ArrayList
      Dim oQuery As New System.Text.StringBuilder()
      Try
        If oNode("Transition").GetAttribute("AutoTransitionId").Length > 0 Then
          oQuery.Append("UPDATE WorkflowAutoTransitionConfig SET TransitionId=?, Field=?, FieldType=?, CompareType=?, Sequence=?, Condition=?, ThresholdNumericValue=?, FromNumericValue=?,")
          oQuery.Append("ToNumericValue=?, UpdatedOn=GetDate(), UpdatedBy=? WHERE AutoTransitionId=?")
          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          If oNode("Value").GetAttribute("Value").Trim.Length > 0 Then
            ' A non-numeric value throws here and, as with dates, the shared transaction is rolled
            ' back.
            oAlParams.Add(New CPDBParameter("@ThresholdNumericValue", DbType.Decimal, CType(oNode("Value").GetAttribute("Value"), Decimal)))
          Else
            oAlParams.Add(New CPDBParameter("@ThresholdNumericValue", DbType.Decimal, DBNull.Value))
          End If
          If oNode("FromValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@FromNumericValue", DbType.Decimal, CType(oNode("FromValue").GetAttribute("Value"), Decimal)))
          Else
            oAlParams.Add(New CPDBParameter("@FromNumericValue", DbType.Decimal, DBNull.Value))
          End If
          If oNode("ToValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ToNumericValue", DbType.Decimal, CType(oNode("ToValue").GetAttribute("Value"), Decimal)))
          Else
            oAlParams.Add(New CPDBParameter("@ToNumericValue", DbType.Decimal, DBNull.Value))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("AutoTransitionId"))))
        Else
          oQuery.Append("INSERT INTO WorkflowAutoTransitionConfig(AutoTransitionId, TransitionId, StateStepId, Field, FieldType, CompareType, Sequence, Condition, ThresholdNumericValue, ")
          oQuery.Append("FromNumericValue, ToNumericValue, UpdatedOn, UpdatedBy, CreatedOn, CreatedBy) VALUES (?,?,?,?,?,?,?,?,?,?,?,getDate(),?,getDate(),?)")
          oAlParams.Add(New CPDBParameter("@AutoTransitionId", DbType.Guid, Guid.NewGuid()))
          oAlParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(oNode("Transition").GetAttribute("TransitionId"))))
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
          oAlParams.Add(New CPDBParameter("@Field", DbType.String, oNode("Field").GetAttribute("FieldId")))
          oAlParams.Add(New CPDBParameter("@FieldType", DbType.String, oNode("Field").GetAttribute("UDFType")))
          If String.Compare(oNode("Transition").GetAttribute("CompareType"), "CompareChange") = 0 Then
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareChange))
          Else
            oAlParams.Add(New CPDBParameter("@CompareType", DbType.Int32, StateConfiguration.CompareType.CompareValue))
          End If
          oAlParams.Add(New CPDBParameter("@Sequence", DbType.Int32, iSequence))
          oAlParams.Add(New CPDBParameter("@Condition", DbType.String, oNode("Condition").GetAttribute("ConditionCode")))
          If oNode("Value").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ThresholdNumericValue", DbType.Decimal, CType(oNode("Value").GetAttribute("Value"), Decimal)))
          Else
            oAlParams.Add(New CPDBParameter("@ThresholdNumericValue", DbType.Decimal, DBNull.Value))
          End If
          If oNode("FromValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@FromNumericValue", DbType.Decimal, CType(oNode("FromValue").GetAttribute("Value"), Decimal)))
          Else
            oAlParams.Add(New CPDBParameter("@FromNumericValue", DbType.Decimal, DBNull.Value))
          End If
          If oNode("ToValue").GetAttribute("Value").Trim.Length > 0 Then
            oAlParams.Add(New CPDBParameter("@ToNumericValue", DbType.Decimal, CType(oNode("ToValue").GetAttribute("Value"), Decimal)))
          Else
            oAlParams.Add(New CPDBParameter("@ToNumericValue", DbType.Decimal, DBNull.Value))
          End If
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
          oAlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))


        End If
        oDBAccess.ExecuteWithTran(oQuery.ToString(), oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Inserts the state with Locked and Deleted set to 0 and CreatedOn from the database clock. It
    ''' uses its own DBAccess and ExecuteNonQuery with no CommitTran, unlike the update and delete
    ''' paths.
    ''' </summary>
    Private Sub WFCreateStateConfiguration()
      Dim strCreateStateConfiguration As String = String.Empty
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Try
        ' The seven placeholders are filled in the order the parameters are added: step id,
        ' definition id, code, name, description, initial flag, creator.
        strCreateStateConfiguration = "INSERT INTO workflowstatestep (StateStepId, WorkflowStateDefinitionId,code,Name,Description, InitialState, CreatedBy, CreatedOn, Locked,Deleted) VALUES (?,?,?,?,?,?,?, GetDate(),0, 0)"
        With structStateConfiguration
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(.StateStepid)))
          oAlParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(.Wflowstatedefinitionid)))
          oAlParams.Add(New CPDBParameter("@Code", DbType.String, .StateCode))
          oAlParams.Add(New CPDBParameter("@Name", DbType.String, .Name))
          oAlParams.Add(New CPDBParameter("@Description", DbType.String, .Description))
          oAlParams.Add(New CPDBParameter("@InitialState", DbType.Boolean, .IniState))
          oAlParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
        End With
        oDbAccess.ExecuteNonQuery(strCreateStateConfiguration, oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Writes into the caller's transaction and leaves committing to UpdateStateConfiguration.
    ''' </summary>
    Private Sub WFUpdateStateConfiguration(ByRef oDBAccess As DBAccess)
      Dim strUpdateStateConfiguration As String = String.Empty
      Dim oAlParams As New ArrayList
      Try
        ' The Code column is not in this statement; it changes only through WFChangeStateCode,
        ' which applies its own conditions.
        strUpdateStateConfiguration = "update workflowstatestep set Name=?,Description=?, " & _
            "InitialState=?, UPdatedBy=?, UpdatedOn=getdate() where StateStepId = ? "
        With structStateConfiguration
          oAlParams.Add(New CPDBParameter("@Name", DbType.String, .Name))
          oAlParams.Add(New CPDBParameter("@Description", DbType.String, .Description))
          oAlParams.Add(New CPDBParameter("@InitialState", DbType.Boolean, .IniState))
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(.StateStepid)))
        End With
        oDBAccess.ExecuteWithTran(strUpdateStateConfiguration, oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Loads a state step by id; rows flagged deleted are not found.
    ''' </summary>
    Private Sub WFGetStateConfiguration()
      Dim strGetStateConfiguration As String = " SELECT Name, ISNULL([Description], '') [Description], InitialState, Code, WorkflowStateDefinitionId" & _
              " From WorkFlowStateStep WITH (NOLOCK) " & _
              "WHERE deleted =0x0 and StateStepId = @StateStepid "
      Dim oAlParams As New ArrayList
      Try
        ' An empty id ends the method before any database access and leaves the structure
        ' untouched.
        If structStateConfiguration.StateStepid.Length = 0 Then
          Exit Sub
        End If
        Using oDbAccess As New DBAccess()
          oAlParams.Add(New CPDBParameter("@StateStepid", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
          Using oReader As IDataReader = oDbAccess.ExecuteReader(strGetStateConfiguration, oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
            ' When no undeleted row matches, the structure keeps its previous values and no error
            ' is raised.
            If oReader.Read() Then
              With structStateConfiguration
                .Name = oReader.GetString(0)
                ' The query turns a NULL Description into an empty string, so GetString never
                ' meets a NULL in this column.
                .Description = oReader.GetString(1)
                .IniState = oReader.GetBoolean(2)
                .StateCode = oReader.GetString(3)
                ' The definition id is overwritten from the database, so later calls such as
                ' GetAllState use the state's stored definition.
                .Wflowstatedefinitionid = oReader.GetGuid(4).ToString
              End With
            End If
          End Using
        End Using
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Flags only the step row deleted, stamped with Resourceid and the database time, through its
    ''' own DBAccess and ExecuteNonQuery.
    ''' </summary>
    Private Sub WFDeleteStateConfiguration(ByVal StateStepid As String, ByVal Resourceid As String)
      Dim strDeleteStateConfiguration As String = String.Empty
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Try
        strDeleteStateConfiguration = "update workflowstatestep set deleted =0x1,updatedon=getdate(),updatedby= @updatedby " & _
            "WHERE StateStepid = @StateStepId  "
        oAlParams.Add(New CPDBParameter("@updatedby", DbType.Guid, Utility.GetGUID(Resourceid)))
        oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(StateStepid)))
        oDbAccess.ExecuteNonQuery(strDeleteStateConfiguration, oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Flags all entity access rows of the step deleted in one statement; with no Deleted filter,
    ''' rows already flagged are stamped again.
    ''' </summary>
    Private Sub WFDeleteWorkFlowEntityAccess(ByVal StateStepid As String, ByVal Resourceid As String)
      Dim strDeleteStateConfiguration As String = String.Empty
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Try
        strDeleteStateConfiguration = "update WorkFlowStateEntityAccess set deleted =1, updatedon=getdate(),updatedby= ? " & _
            "WHERE StateStepid =?  "
        oAlParams.Add(New CPDBParameter("@updatedby", DbType.Guid, Utility.GetGUID(Resourceid)))
        oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(StateStepid)))
        oDbAccess.ExecuteNonQuery(strDeleteStateConfiguration, oAlParams, CommandType.Text)
      Catch ex As Exception
        Throw New Exception(ex.Message, ex)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Synchronises the participant access rows of a state with the table1 rows in sXml. Three
    ''' passes run in order: insert rows not yet saved, update saved rows that are still live, then
    ''' flag saved rows marked deleted. Statements run one at a time through ExecuteScalar, and no
    ''' CommitTran or RollbackTran is called in this method.
    ''' </summary>
    Private Sub WFWorkFlowEntityAccess(ByVal sXml As String, ByVal sStateStepId As String, ByVal sResourceId As String)

      Dim strStateEntityAccess As String = String.Empty
      Dim oXmlDoc As New XmlDocument()
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim oNodeList As XmlNodeList
      Dim oNode As XmlNode
      Dim sParticipantType As String
      Dim nRowsUpdated As Integer
      Try
        ' sXml must be well-formed; LoadXml throws otherwise, before any statement runs.
        oXmlDoc.LoadXml(sXml)
        strStateEntityAccess = "INSERT INTO workflowStateentityaccess " & _
              "(workflowentityaccessid,StateStepid, ParticipantType, Participantcode, Participantid,accesslevel,createdon ,createdby,deleted) " & _
              "VALUES (newid(),?, ?, ?,?, ?, getdate(),?,0)"
        ' To insert new records in the WorkflowEntityAccessTable

        oNodeList = oXmlDoc.SelectNodes("//table1[@deleted='0' and WorkflowEntityAccessid='']")
        ' Pass 1: table1 rows with deleted='0' and an empty WorkflowEntityAccessid child are new,
        ' and newid() assigns their ids on the server. A row with deleted='1' and an empty id was
        ' never saved and no pass selects it.
        For Each oNode In oNodeList
          ' The type is upper-cased only for the comparisons below; the stored ParticipantType
          ' keeps the original casing.
          sParticipantType = oNode.SelectSingleNode("ParticipantType").InnerText.ToUpper()
          oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateStepId)))
          oAlParams.Add(New CPDBParameter("@ParticipantType", DbType.String, oNode.SelectSingleNode("ParticipantType").InnerText))
          ' IIf evaluates both branches, so every row needs a ParticipantId element. For type SDR
          ' its upper-cased text becomes ParticipantCode; other types store an empty code.
          ' Example: type "sdr" with ParticipantId "mgr" stores code "MGR" and Guid.Empty as the
          ' id.
          oAlParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, IIf(sParticipantType = "SDR", oNode.SelectSingleNode("ParticipantId").InnerText.ToUpper(), String.Empty)))
          ' RES and UDR rows store ParticipantId as a GUID and every other type stores Guid.Empty;
          ' because IIf evaluates both branches, Utility.GetGUID runs on the ParticipantId text of
          ' every row.
          oAlParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, IIf((sParticipantType = "RES") Or (sParticipantType = "UDR"), Utility.GetGUID(oNode.SelectSingleNode("ParticipantId").InnerText), Guid.Empty)))
          ' Every inserted row gets access level "E"; the update pass does not change it.
          oAlParams.Add(New CPDBParameter("@accesslevel", DbType.String, "E"))
          oAlParams.Add(New CPDBParameter("@createdby", DbType.Guid, Utility.GetGUID(sResourceId)))
          nRowsUpdated = CInt(oDbAccess.ExecuteScalar(strStateEntityAccess, oAlParams, CommandType.Text))
          oAlParams.Clear()
        Next

        strStateEntityAccess = "UPDATE workflowStateentityaccess SET ParticipantType=?,ParticipantCode=?,ParticipantId=?,updatedon=getdate() ,updatedby=?  " & _
                "WHERE WorkflowEntityAccessid =?"
        'to update the record new existing value
        oNodeList = oXmlDoc.SelectNodes("//table1[@deleted='0' and WorkflowEntityAccessid!='']")
        ' Pass 2: live rows that already have an id rewrite type, code and participant from the
        ' XML by the same SDR, RES and UDR rules as the insert pass.
        For Each oNode In oNodeList
          sParticipantType = oNode.SelectSingleNode("ParticipantType").InnerText.ToUpper()
          oAlParams.Add(New CPDBParameter("@ParticipantType", DbType.String, oNode.SelectSingleNode("ParticipantType").InnerText))
          oAlParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, IIf(sParticipantType = "SDR", oNode.SelectSingleNode("ParticipantId").InnerText.ToUpper(), String.Empty)))
          oAlParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, IIf((sParticipantType = "RES") Or (sParticipantType = "UDR"), Utility.GetGUID(oNode.SelectSingleNode("ParticipantId").InnerText), Guid.Empty)))
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
          oAlParams.Add(New CPDBParameter("@WorkflowEntityAccessid", DbType.Guid, Utility.GetGUID(oNode.SelectSingleNode("WorkflowEntityAccessid").InnerText)))
          nRowsUpdated = CInt(oDbAccess.ExecuteScalar(strStateEntityAccess, oAlParams, CommandType.Text))
          oAlParams.Clear()
        Next

        strStateEntityAccess = " update workflowStateentityaccess  set deleted =1 ,updatedon=getdate() ,updatedby =? " & _
         "WHERE WorkflowEntityAccessid =? "
        ' Pass 3: rows marked deleted that have an id are soft-deleted; their other children are
        ' not read.
        oNodeList = oXmlDoc.SelectNodes("//table1[@deleted='1' and WorkflowEntityAccessid!='']")
        For Each oNode In oNodeList
          oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
          oAlParams.Add(New CPDBParameter("@WorkflowEntityAccessid", DbType.Guid, Utility.GetGUID(oNode.SelectSingleNode("WorkflowEntityAccessid").InnerText)))
          nRowsUpdated = CInt(oDbAccess.ExecuteScalar(strStateEntityAccess, oAlParams, CommandType.Text))
          oAlParams.Clear()
        Next

      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' True as soon as one matching row exists; a missing TitleDefinition entry or MultiSelect
    ''' other than 1 gives Nothing from ExecuteScalar and so False.
    ''' </summary>
    Private Function IsUDFMultiSelectHelper(ByVal sField As String) As Boolean
      Dim oDBAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim sQuery As New System.Text.StringBuilder()
      Dim oResult As Object = Nothing
      Try
        sQuery.Append("SELECT 1 FROM TitleDefinition WHERE Item=? and MultiSelect=1")
        oAlParams.Add(New CPDBParameter("@Item", DbType.String, sField))
        oResult = oDBAccess.ExecuteScalar(sQuery.ToString(), oAlParams, CommandType.Text)
        If oResult Is Nothing Then
          Return False
        End If
        Return True
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDBAccess IsNot Nothing Then
          oDBAccess.ReleaseObjects()
          oDBAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' A NULL FilterFieldValue becomes an empty string through ToString, the same result as no row
    ''' at all.
    ''' </summary>
    Private Function GetRequestFilterTypeHelper(ByVal sWorkflowStateDefinitionId As String) As String
      Dim oDBAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim sQuery As New System.Text.StringBuilder()
      Dim oResult As Object = Nothing
      Try
        sQuery.Append("SELECT FilterFieldValue FROM WorkflowStateEntityFilter  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and FilterField='Type'")
        oAlParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWorkflowStateDefinitionId)))
        oResult = oDBAccess.ExecuteScalar(sQuery.ToString(), oAlParams, CommandType.Text)
        If oResult IsNot Nothing Then
          Return oResult.ToString()
        Else
          Return String.Empty
        End If
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDBAccess IsNot Nothing Then
          oDBAccess.ReleaseObjects()
          oDBAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Works on the text between SELECT and FROM of a query. With bReturnIdColumn it returns the
    ''' first column without a trailing comma; otherwise it returns the last column, cut before any
    ''' " as" alias. Example: "SELECT Id, ISNULL(Name,'') as Name FROM X" gives "Id" or "Name".
    ''' </summary>
    Private Function SearchNameHelper(ByVal sQuery As String, Optional ByVal bReturnIdColumn As Boolean = False) As String
      Dim sTemp As String = String.Empty
      Dim iCount As Integer = 6
      Dim aryColumns As Object
      Dim i As Integer
      Try
        ' i is the position of the first FROM and iCount the first character after SELECT; the
        ' query must start with SELECT for the length i - 6 to cover exactly the column text.
        ' Example: "SELECT Id, Name FROM X" has FROM at 16, so Substring(6, 10) trimmed is "Id,
        ' Name".
        i = sQuery.ToUpper().IndexOf("FROM")

        iCount = sQuery.ToUpper().IndexOf("SELECT") + 6

        sTemp = sQuery.Substring(iCount, i - 6).Trim

        ' A parenthesis after the first character, for example from a function call with its own
        ' commas, makes the text split on spaces instead of commas, and the first token then keeps
        ' its trailing comma. Example: "Id, ISNULL(Name,'') as Name" splits into "Id,",
        ' "ISNULL(Name,'')", "as" and "Name".
        If sTemp.IndexOf("(") > 0 Then
          aryColumns = sTemp.Split(New Char() {CType(" ", Char)})
        Else
          aryColumns = sTemp.Split(New Char() {CType(",", Char)})
        End If

        If bReturnIdColumn Then
          ' Example: the space-split token "Id," ends with a comma and returns "Id"; a comma-split
          ' first part "Id" is returned as is.
          If String.Compare(aryColumns(0).Substring((aryColumns(0).Length - 1)), ",") = 0 Then
            Return aryColumns(0).Substring(0, (aryColumns(0).Length - 1))
          Else
            Return CType(aryColumns(0), String)
          End If
        End If

        Dim intIndexOfAs As Integer

        ' After a comma split the last part keeps its leading space and may hold an alias.
        ' Example: " Description as Name" gives " Description", the text before " as", while "
        ' Name" without an alias is returned with its leading space.
        intIndexOfAs = aryColumns((aryColumns.length - 1)).toLower().indexOf(" as")

        If (intIndexOfAs > -1) Then
          Return aryColumns((aryColumns.length - 1)).Substring(0, intIndexOfAs)
        Else
          Return CType(aryColumns((aryColumns.length - 1)), String)
        End If
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      End Try
    End Function

    ''' <summary>
    ''' Turns a stored code value back into display text. Entity-based fields run the field's
    ''' Formula query filtered on its first column and take the second column; other fields look up
    ''' the CodeDetail description with CodeType equal to sField. An unknown id gives an empty
    ''' string.
    ''' </summary>
    Private Function GetUDFCaption(ByVal sField As String, ByVal sCodeId As String) As String
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim sbQuery As New System.Text.StringBuilder()
      Dim sNameColumn As String = String.Empty
      Dim oResult As Object = Nothing
      Dim rsData As IDataReader = Nothing
      Try
        If IsEntityBasedUDFHelper(sField) Then
          sbQuery.Append(GetQueryUDFEntityBasedHelper(sField))
          ' SearchName with True returns the Formula's first selected column, which becomes the
          ' key column of the added filter.
          sNameColumn = SearchName(sbQuery.ToString(), True)
          ' Spaces are removed before looking for ORDERBY so the clause is found with any spacing;
          ' the filter has to go before an ORDER BY, so that clause is cut off first in the other
          ' branch.
          If sbQuery.ToString.Replace(" ", String.Empty).ToUpper().IndexOf("ORDERBY") = -1 Then
            ' WHERE anywhere in the text, even inside a subquery, makes the filter join with AND.
            If sbQuery.ToString().ToUpper().IndexOf("WHERE") > -1 Then
              sbQuery.Append(" AND  " & sNameColumn & "=?")
            Else
              sbQuery.Append(" WHERE " & sNameColumn & "=?")
            End If
          Else
            ' Everything from the last " ORDER " to the end is removed. Example: "SELECT Id, Name
            ' FROM T ORDER BY Name" becomes "SELECT Id, Name FROM T" and then gets " WHERE Id=?".
            Dim iIndex As Integer = sbQuery.ToString().ToUpper().LastIndexOf(" ORDER ")
            sbQuery.Remove(iIndex, sbQuery.Length - iIndex)
            If sbQuery.ToString().ToUpper().IndexOf("WHERE") > -1 Then
              sbQuery.Append(" AND  " & sNameColumn & "=?")
            Else
              sbQuery.Append(" WHERE " & sNameColumn & "=?")
            End If
          End If

          oAlParams.Add(New CPDBParameter("@Field", DbType.Guid, Utility.GetGUID(sCodeId)))
          rsData = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
          If rsData.Read() Then
            ' Column 1 is taken as the caption, so the Formula query must select the key first and
            ' a string caption second.
            Return rsData.GetString(1)
          Else
            Return String.Empty
          End If
        Else
          ' For fields that are not entity-based the CodeType is the field name itself, and the
          ' code id is bound as a GUID.
          sbQuery.Append("SELECT Description FROM CodeDetail  WITH (NOLOCK) WHERE CodeType=? and CodeDetail=?")
          oAlParams.Add(New CPDBParameter("@CodeType", DbType.String, sField))
          oAlParams.Add(New CPDBParameter("@CodeDetail", DbType.Guid, Utility.GetGUID(sCodeId)))
          oResult = oDbAccess.ExecuteScalar(sbQuery.ToString(), oAlParams, CommandType.Text)
          If oResult IsNot Nothing Then
            Return oResult.ToString()
          Else
            Return String.Empty
          End If
        End If
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If rsData IsNot Nothing Then
          rsData.Close()
          rsData.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Builds a Root element with one child per undeleted rule of the state, ordered by Sequence.
    ''' Each child holds Transition, Field, Condition, Value, FromValue and ToValue elements whose
    ''' attributes are the ones the save helpers read and whose inner text carries display captions.
    ''' </summary>
    Private Function GetAutomaticConfigurationHelper(ByVal sStateStepId As String, ByVal sLang As String) As XmlDocument
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim sbQuery As New System.Text.StringBuilder()
      Dim dtReader As IDataReader = Nothing
      Dim oXmlDoc As New XmlDocument()
      Dim oChildNode As XmlNode = Nothing

      Dim oXeSeq As System.Xml.XmlElement
      Dim oXeCondition As System.Xml.XmlElement
      Dim oXeField As System.Xml.XmlElement
      Dim oXeValue As System.Xml.XmlElement
      Dim oXeFromValue As System.Xml.XmlElement
      Dim oXeToValue As System.Xml.XmlElement

      Try
        ' The loop reads by ordinal: 6 to 9 are threshold, 10 to 13 from and 14 to 17 to values
        ' (code, text, date, numeric in each group), 18 is Sequence, 19 the transition name, 20
        ' the field caption and 21 the operand caption. Adding a column anywhere but the end
        ' shifts these positions.
        sbQuery.Append("SELECT watc.AutoTransitionId, watc.TransitionId, watc.Field, watc.FieldType,watc. CompareType, watc.Condition, ")
        sbQuery.Append(" watc.ThresholdCodeValue, watc.ThresholdTextValue, watc.ThresholdDateValue, watc.ThresholdNumericValue, watc.FromCodeValue, ")
        sbQuery.Append("watc.FromTextValue, watc.FromDateValue,watc.FromNumericValue, watc.ToCodeValue, watc.ToTextValue, watc.ToDateValue, ")
        ' The LEFT JOINs keep rules whose transition, field caption or operand caption is missing;
        ' those values come back NULL and are skipped below.
        sbQuery.Append("watc.ToNumericValue, watc.Sequence, wst.Name, td.Caption, pc.ContentShort " & _
          " FROM WorkflowAutoTransitionConfig watc  WITH (NOLOCK) " & _
        "LEFT OUTER JOIN WorkflowStateTransition wst  WITH (NOLOCK) ON wst.TransitionId=watc.TransitionId " & _
        "LEFT OUTER JOIN TitleDefinitionDescription td  WITH (NOLOCK) ON td.Item=watc.Field " & _
        "LEFT OUTER JOIN ReportCriteriaOperand ro  WITH (NOLOCK) ON ro.Code=watc.Condition " & _
        "LEFT OUTER JOIN PageContent pc  WITH (NOLOCK) ON pc.PageContentId=ro.PCID and pc.Language=? " & _
        "WHERE watc.StateStepId=?  and watc.Deleted=0 order by watc.Sequence")

        ' The language parameter is added first because its placeholder sits in the PageContent
        ' join, ahead of the StateStepId placeholder in the WHERE clause.
        oAlParams.Add(New CPDBParameter("@Language", DbType.String, sLang))
        oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateStepId)))
        dtReader = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)

        oXmlDoc.LoadXml("<Root/>")
        ' The document holds nothing before Root, so FirstChild is the Root element that receives
        ' every rule.
        oChildNode = oXmlDoc.FirstChild

        While dtReader.Read()


          ' Element names embed the stored sequence, for example Sequence-3; the save path ignores
          ' this number and renumbers by position.
          Dim oSeqNode As XmlNode = oXmlDoc.CreateElement("Sequence-" & dtReader.GetValue(18).ToString)
          oXeSeq = oXmlDoc.CreateElement("Transition")
          ' The variable names are crossed: oXeCondition holds the Field element and oXeField
          ' holds the Condition element.
          oXeCondition = oXmlDoc.CreateElement("Field")
          oXeField = oXmlDoc.CreateElement("Condition")
          oXeValue = oXmlDoc.CreateElement("Value")
          oXeFromValue = oXmlDoc.CreateElement("FromValue")
          oXeToValue = oXmlDoc.CreateElement("ToValue")


          oXeSeq.SetAttribute("AutoTransitionId", dtReader.GetValue(0).ToString())
          oXeSeq.SetAttribute("TransitionId", dtReader.GetValue(1).ToString())
          ' A stored 1 becomes "CompareChange" and any other value "CompareValue", matching how
          ' the save helpers map the attribute back to 1 or 2.
          If dtReader.GetValue(4) = 1 Then
            oXeSeq.SetAttribute("CompareType", "CompareChange")
          Else
            oXeSeq.SetAttribute("CompareType", "CompareValue")
          End If
          ' The Transition text is the transition's name when the join found one; otherwise the
          ' element stays empty.
          If Not dtReader.IsDBNull(19) Then
            oXeSeq.InnerText = dtReader.GetString(19)
          End If

          If Not dtReader.IsDBNull(2) Then
            oXeCondition.SetAttribute("FieldId", dtReader.GetString(2))
          End If
          If Not dtReader.IsDBNull(20) Then
            oXeCondition.InnerText = dtReader.GetString(20)
          End If

          ' UDFType is written only when FieldType is not NULL, so a rule saved without a field
          ' comes back with no UDFType and is saved again through SaveAutomaticTransition.
          If Not dtReader.IsDBNull(3) Then
            oXeCondition.SetAttribute("UDFType", dtReader.GetValue(3).ToString())
            ' For code fields the Value attribute holds the stored GUID and the inner text its
            ' caption, with one GetUDFCaption query per non-NULL value.
            If CInt(dtReader.GetValue(3)) = CInt(StateConfiguration.UDFFieldFormat.CODE) Then
              If Not dtReader.IsDBNull(6) Then
                oXeValue.SetAttribute("Value", dtReader.GetValue(6).ToString())
                oXeValue.InnerText = GetUDFCaption(dtReader.GetString(2), dtReader.GetValue(6).ToString())
              End If
              If Not dtReader.IsDBNull(10) Then
                oXeFromValue.SetAttribute("Value", dtReader.GetValue(10).ToString())
                oXeFromValue.InnerText = GetUDFCaption(dtReader.GetString(2), dtReader.GetValue(10).ToString())
              End If
              If Not dtReader.IsDBNull(14) Then
                oXeToValue.SetAttribute("Value", dtReader.GetValue(14).ToString())
                oXeToValue.InnerText = GetUDFCaption(dtReader.GetString(2), dtReader.GetValue(14).ToString())
              End If
            ElseIf CInt(dtReader.GetValue(3)) = CInt(StateConfiguration.UDFFieldFormat.DATETIME) Then
              ' Dates are written as short dates in the current culture for both attribute and
              ' text, so the time part is dropped; saving the rule again stores midnight of that
              ' day.
              If Not dtReader.IsDBNull(8) Then
                oXeValue.SetAttribute("Value", FormatDateTime(CDate(dtReader.GetValue(8).ToString()), DateFormat.ShortDate))
                oXeValue.InnerText = FormatDateTime(CDate(dtReader.GetValue(8).ToString()), DateFormat.ShortDate)
              End If
              If Not dtReader.IsDBNull(12) Then
                oXeFromValue.SetAttribute("Value", FormatDateTime(CDate(dtReader.GetValue(12).ToString()), DateFormat.ShortDate))
                oXeFromValue.InnerText = FormatDateTime(CDate(dtReader.GetValue(12).ToString()), DateFormat.ShortDate)
              End If
              If Not dtReader.IsDBNull(16) Then
                oXeToValue.SetAttribute("Value", FormatDateTime(CDate(dtReader.GetValue(16).ToString()), DateFormat.ShortDate))
                oXeToValue.InnerText = FormatDateTime(CDate(dtReader.GetValue(16).ToString()), DateFormat.ShortDate)
              End If
            ElseIf CInt(dtReader.GetValue(3)) = CInt(StateConfiguration.UDFFieldFormat.NUMERIC) Then
              ' Numbers are written with ToString, so the current culture's decimal separator goes
              ' into the attribute that SaveUDFNumeric later parses.
              If Not dtReader.IsDBNull(9) Then
                oXeValue.SetAttribute("Value", dtReader.GetValue(9).ToString())
                oXeValue.InnerText = dtReader.GetValue(9).ToString()
              End If
              If Not dtReader.IsDBNull(13) Then
                oXeFromValue.SetAttribute("Value", dtReader.GetValue(13).ToString())
                oXeFromValue.InnerText = dtReader.GetValue(13).ToString()
              End If
              If Not dtReader.IsDBNull(17) Then
                oXeToValue.SetAttribute("Value", dtReader.GetValue(17).ToString())
                oXeToValue.InnerText = dtReader.GetValue(17).ToString()
              End If
            ElseIf CInt(dtReader.GetValue(3)) = CInt(StateConfiguration.UDFFieldFormat.TEXT) Then
              If Not dtReader.IsDBNull(7) Then
                oXeValue.SetAttribute("Value", dtReader.GetString(7))
                oXeValue.InnerText = dtReader.GetValue(7).ToString()
              End If
              If Not dtReader.IsDBNull(11) Then
                oXeFromValue.SetAttribute("Value", dtReader.GetString(11))
                oXeFromValue.InnerText = dtReader.GetValue(11).ToString()
              End If
              If Not dtReader.IsDBNull(15) Then
                oXeToValue.SetAttribute("Value", dtReader.GetString(15))
                oXeToValue.InnerText = dtReader.GetValue(15).ToString()
              End If
            End If
          End If

          ' The Condition element gets the operand code as an attribute and, from the PageContent
          ' join in sLang, its caption as text.
          If Not dtReader.IsDBNull(5) Then
            oXeField.SetAttribute("ConditionCode", dtReader.GetString(5))
          End If
          If Not dtReader.IsDBNull(21) Then
            oXeField.InnerText = dtReader.GetString(21)
          End If

          ' The six children are appended in a fixed order, although the save helpers find them by
          ' name rather than position.
          oSeqNode.AppendChild(oXeSeq)
          oSeqNode.AppendChild(oXeCondition)
          oSeqNode.AppendChild(oXeField)
          oSeqNode.AppendChild(oXeValue)
          oSeqNode.AppendChild(oXeFromValue)
          oSeqNode.AppendChild(oXeToValue)
          oChildNode.AppendChild(oSeqNode)
        End While
        Return oXmlDoc
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If dtReader IsNot Nothing Then
          dtReader.Close()
          dtReader.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Returns the TitleDefinition Formula for the field; GetUDFCaption treats it as a SELECT whose
    ''' first column is the key and whose second is the caption.
    ''' </summary>
    Private Function GetQueryUDFEntityBasedHelper(ByVal sField As String) As String
      Dim oDBAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim sQuery As New System.Text.StringBuilder()
      Dim oResult As Object = Nothing
      Try
        sQuery.Append("SELECT Formula FROM TitleDefinition  WITH (NOLOCK) WHERE Item=?")
        oAlParams.Add(New CPDBParameter("@Item", DbType.String, sField))
        oResult = oDBAccess.ExecuteScalar(sQuery.ToString(), oAlParams, CommandType.Text)
        If oResult IsNot Nothing Then
          Return oResult.ToString()
        Else
          Return String.Empty
        End If
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDBAccess IsNot Nothing Then
          oDBAccess.ReleaseObjects()
          oDBAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' True when a TitleDefinition entry for sField has a non-NULL AssociatedEntity; a result of
    ''' Nothing counts as False.
    ''' </summary>
    Private Function IsEntityBasedUDFHelper(ByVal sField As String) As Boolean
      Dim oDBAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim sQuery As New System.Text.StringBuilder()
      Dim oResult As Object = Nothing
      Try
        sQuery.Append("SELECT 1 FROM TitleDefinition  WITH (NOLOCK) WHERE Item=? and AssociatedEntity is Not null")
        oAlParams.Add(New CPDBParameter("@Item", DbType.String, sField))
        oResult = oDBAccess.ExecuteScalar(sQuery.ToString(), oAlParams, CommandType.Text)
        If oResult Is Nothing Then
          Return False
        End If
        Return True
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDBAccess IsNot Nothing Then
          oDBAccess.ReleaseObjects()
          oDBAccess = Nothing
        End If
        oAlParams = Nothing
      End Try

    End Function

    ''' <summary>
    ''' Example: a CodeType with rows (id1, High) and (id2, Low) gives "id1|High" and "id2|Low", in
    ''' the order the database returns them, since the query has no ORDER BY.
    ''' </summary>
    Private Function GetUDFListHelper(ByVal sField As String) As ArrayList
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim sbQuery As New System.Text.StringBuilder()
      Dim dtReader As IDataReader = Nothing
      Dim aryReturnValue As New ArrayList()

      Try
        sbQuery.Append("SELECT CodeDetail, Description FROM CodeDetail  WITH (NOLOCK) WHERE CodeType=?")
        oAlParams.Add(New CPDBParameter("@CodeType", DbType.String, sField))
        dtReader = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        While dtReader.Read()
          aryReturnValue.Add(dtReader.GetValue(0).ToString() & "|" & dtReader.GetString(1))
        End While
        Return aryReturnValue
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If dtReader IsNot Nothing Then
          dtReader.Close()
          dtReader.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Operands come from ReportCriteriaOperand rows linked through WorkflowOperandDatatype to the
    ''' field's type, with captions from PageContent in sLanguage, sorted by caption.
    ''' </summary>
    Private Function GetOperandListHelper(ByVal sEntity As String, ByVal sField As String, ByVal sLanguage As String) As ArrayList
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim sbQuery As New System.Text.StringBuilder()
      Dim iType As UDFFieldFormat
      Dim dtReader As IDataReader = Nothing
      Dim aryReturnValue As New ArrayList()
      Try
        ' An unknown field yields UNKNOWN (0), and the query then returns only operands registered
        ' for type 0.
        iType = GetUDFFieldDataTypeHelper(sEntity, sField)
        sbQuery.Append("SELECT wo.Code, p.ContentShort FROM ReportCriteriaOperand wo  WITH (NOLOCK) JOIN WorkflowOperandDatatype wod  WITH (NOLOCK) ON wo.Code=wod.Code ")
        sbQuery.Append("JOIN PageContent p  WITH (NOLOCK) ON wo.PCID=p.PageContentId and p.Language=? WHERE wod.FieldType=? ORDER BY p.ContentShort")
        oAlParams.Add(New CPDBParameter("@Language", DbType.String, sLanguage))
        oAlParams.Add(New CPDBParameter("@FieldType", DbType.Int32, iType))
        dtReader = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        While dtReader.Read()
          aryReturnValue.Add(dtReader.GetString(0) & "|" & dtReader.GetString(1))
        End While
        Return aryReturnValue
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If dtReader IsNot Nothing Then
          dtReader.Close()
          dtReader.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try

    End Function

    Private Function GetUDFFieldDataTypeHelper(ByVal sEntity As String, ByVal sField As String) As UDFFieldFormat
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim sbQuery As New System.Text.StringBuilder()
      Dim iFieldFormat As Object
      Try
        sbQuery.Append("SELECT FieldFormat FROM CPMetadata WHERE Entity=? and Field=?")
        oAlParams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
        ' The field name is expected to start with the entity name, which is cut off by length
        ' only. Example: entity "Req" and field "ReqStatus" query Field = "Status"; sField must be
        ' at least as long as sEntity or Substring throws.
        oAlParams.Add(New CPDBParameter("@Field", DbType.String, sField.Substring(sEntity.ToLower.Length)))
        iFieldFormat = oDbAccess.ExecuteScalar(sbQuery.ToString(), oAlParams, CommandType.Text)
        If iFieldFormat IsNot Nothing Then
          ' Only 1 to 4 are members other than UNKNOWN. Example: FieldFormat 3 returns NUMERIC,
          ' while 0 or 7 return UNKNOWN.
          If CInt(iFieldFormat) > 0 And CInt(iFieldFormat) < 5 Then
            Return CType(iFieldFormat, StateConfiguration.UDFFieldFormat)
          Else
            Return StateConfiguration.UDFFieldFormat.UNKNOWN
          End If
        Else
          Return StateConfiguration.UDFFieldFormat.UNKNOWN
        End If
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Transitions are matched at either end, including ones already flagged deleted, since the
    ''' query has no Deleted filter.
    ''' </summary>
    Private Function GetConnectedTransitionsHelper() As String
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim rsData As IDataReader = Nothing
      Dim sbQuery As New System.Text.StringBuilder()
      Dim sbTransitions As New System.Text.StringBuilder()
      Try
        ' UNION removes duplicates, so a transition that starts and ends at this state appears
        ' once.
        sbQuery.Append("SELECT TransitionId FROM WorkflowStateTransition WHERE FromStateId=? UNION ")
        sbQuery.Append("SELECT TransitionId FROM WorkflowStateTransition WHERE ToStateId=? ")
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        rsData = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        ' The first id is written without a separator and each later one is prefixed with "|".
        ' Example: ids t1, t2 and t3 give "t1|t2|t3"; no rows give an empty string.
        If rsData.Read() Then
          sbTransitions.Append(rsData.GetValue(0).ToString())
          While rsData.Read()
            sbTransitions.Append("|" & rsData.GetValue(0).ToString())
          End While
        End If
        Return sbTransitions.ToString()
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If rsData IsNot Nothing Then
          rsData.Close()
          rsData.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Reads structStateConfiguration.Wflowstatedefinitionid, which must be set first.
    ''' </summary>
    Private Function GetAllStateHelper(Optional ByVal StateStepId As String = "") As String
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim rsData As IDataReader = Nothing
      Dim sbQuery As New Text.StringBuilder()
      Dim sbTransitions As New Text.StringBuilder()
      Try
        With sbQuery
          .Append("select code from workflowstatestep where deleted=0 and workflowstatedefinitionid=? ")
          ' The exclusion clause and its parameter are added under the same test, so the
          ' placeholder count matches. Example: codes S1, S2 and S3 with S2's id passed give
          ' "S1|S3", in the order returned, since there is no ORDER BY.
          If StateStepId.Trim.Length > 0 Then
            .Append(" and statestepid <>  ? ")
          End If
        End With
        oAlParams.Add(New CPDBParameter("@workflowstatedefinitionid", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        If StateStepId.Trim.Length > 0 Then
          oAlParams.Add(New CPDBParameter("@statestepid", DbType.Guid, Utility.GetGUID(StateStepId)))
        End If
        rsData = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        If rsData.Read() Then
          sbTransitions.Append(rsData.GetValue(0).ToString())
          While rsData.Read()
            sbTransitions.Append("|" & rsData.GetValue(0).ToString())
          End While
        End If
        Return sbTransitions.ToString()
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If rsData IsNot Nothing Then
          rsData.Close()
          rsData.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Deletes a state and what hangs off it. Most rows are only flagged Deleted=1, while shape
    ''' layout rows are removed outright. After the first read every statement runs on one DBAccess
    ''' through ExecuteWithTran, and all are committed together at the end or rolled back on the
    ''' first error.
    ''' </summary>
    Private Function WFDeleteState() As Boolean
      Dim oDbAccess As New DBAccess()
      Dim oAlParams As New ArrayList()
      Dim rsData As IDataReader = Nothing
      ' Starts from the code in the structure as a fallback, replaced by the stored code when the
      ' row is found.
      Dim sStateCode As String = structStateConfiguration.StateCode

      Dim sbQuery As New System.Text.StringBuilder()
      Dim sbQuery2 As New System.Text.StringBuilder()
      Dim sbTransitions As New System.Text.StringBuilder()
      Dim sbProcessDefinitions As New System.Text.StringBuilder()
      Dim sbProcessSteps As New System.Text.StringBuilder()
      Try
        'Get the Code of the state to be deleted. 
        sbQuery.Append(" select Code from WorkflowStateStep where StateStepId=? and deleted=0 ")
        oAlParams.Add(New CPDBParameter("@StateStepid", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        rsData = oDbAccess.ExecuteReader(sbQuery.ToString(), oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        ' The code stored in the database is preferred because the last statements find the
        ' process steps that mirror this state by that code.
        If rsData.Read() Then
          sStateCode = rsData.GetString(0)
        End If
        rsData.Close()
        rsData.Dispose()
        ' The reader is closed and the DBAccess released before the same object is reused for the
        ' transactional statements below.
        oDbAccess.ReleaseObjects()
        oAlParams.Clear()

        ' Replacing the builder's whole text with an empty string empties it; this repeats after
        ' each statement so the next one starts from nothing.
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' These subqueries are built once and embedded below. Each copy of sbTransitions brings
        ' two placeholders, so every statement using it, directly or through sbProcessDefinitions
        ' or sbProcessSteps, adds FromStateId and ToStateId after any UpdatedBy parameter.
        sbTransitions.Append("(SELECT TransitionId FROM WorkflowStateTransition WHERE FromStateId=? UNION ")
        sbTransitions.Append("SELECT TransitionId FROM WorkflowStateTransition WHERE ToStateId=?) ")

        ' Selects the process definitions attached to any transition touching the state;
        ' sbProcessSteps nests this once more to reach their steps.
        sbProcessDefinitions.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE TransitionId IN ")
        sbProcessDefinitions.Append(sbTransitions.ToString & ") ")

        sbProcessSteps.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE WFProcessId IN ")
        sbProcessSteps.Append(sbProcessDefinitions.ToString & ") ")

        ' The state row goes first; the transition subquery has no Deleted filter, so flagging the
        ' state and then its transitions does not hide them from the later statements that select
        ' through these subqueries.
        sbQuery.Append("UPDATE WorkflowStateStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE StateStepId=? ")
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Removes this state's shape from the state definition's layout; the parameter named
        ' StateStepId fills the ShapeId placeholder.
        sbQuery.Append("DELETE FROM WorkflowShapeLayout Where DefinitionId=? and ShapeId=?")
        oAlParams.Add(New CPDBParameter("@DefinitionId", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oAlParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Transitions into or out of the state are flagged deleted, then their automatic
        ' transition rules and access rows, all matched by the same transition subquery.
        sbQuery.Append("UPDATE WorkflowStateTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId IN ")
        sbQuery.Append(sbTransitions.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowAutoTransitionConfig Set Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId IN ")
        sbQuery.Append(sbTransitions.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowStateTransitionAccess SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId IN ")
        sbQuery.Append(sbTransitions.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Process definitions bound to those transitions are flagged; sbProcessDefinitions still
        ' finds them afterwards because it does not filter on Deleted.
        sbQuery.Append("UPDATE WorkflowProcessDefinition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId IN ")
        sbQuery.Append(sbTransitions.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' From here the statements clean up the steps of those process definitions and the rows
        ' that hang off the steps, such as decisions, layouts, escalations, notifications, action
        ' steps, surveys, project rows and step transitions.
        sbQuery.Append("UPDATE WorkflowProcessStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE WFProcessId IN ")
        sbQuery.Append(sbProcessDefinitions.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' This statement sets no UpdatedBy, so only the two subquery parameters are added.
        sbQuery.Append("UPDATE WorkflowProcessJoinDecision SET Deleted=1 WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1 WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Removes any layout entry whose shape is this state, in any definition.
        sbQuery.Append("DELETE WorkflowShapeLayout WHERE ShapeId=?")
        oAlParams.Add(New CPDBParameter("@ShapeId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Layout rows whose DefinitionId is one of the attached process definitions are removed
        ' outright.
        sbQuery.Append("DELETE WorkflowShapeLayout WHERE DefinitionId IN ")
        sbQuery.Append(sbProcessDefinitions.ToString)
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessEscalation SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessNotification SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessActionStep SET Deleted=1 WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessStepSurvey SET Deleted=1 WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Project phases are reached through the config rows of the affected steps; those config
        ' rows are flagged by the next statement.
        sbQuery.Append("UPDATE WorkflowProcessStepPrjPhase SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepPrjConfigId IN ")
        sbQuery.Append("(SELECT ProcessStepPrjConfigId FROM WorkflowProcessStepPrjConfig WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        sbQuery.Append(")")
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessStepPrjConfig SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE FromStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        sbQuery.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ToStepId IN ")
        sbQuery.Append(sbProcessSteps.ToString)
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oAlParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(structStateConfiguration.StateStepid)))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' From here rows are matched by state code rather than by transition: process steps whose
        ' Code equals the deleted state's code in any undeleted process definition of the same
        ' state definition. Split decisions pointing at such a step through NextStepId are flagged
        ' first.
        sbQuery.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() ")
        sbQuery.Append("where NextStepId in (select ProcessStepId from WorkflowProcessStep where WFProcessId in  ")
        sbQuery.Append(" (select WorkflowProcessDefinitionId from WorkflowProcessDefinition where WorkflowStateDefinitionId=? and Deleted=0) and Code=? and Deleted=0) and Deleted=0 ")
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@WFStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oAlParams.Add(New CPDBParameter("@StateCode", DbType.String, sStateCode))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Step transitions from or to such steps are flagged. The OR holds two subqueries, so the
        ' definition id and code are bound twice, in placeholder order.
        sbQuery.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() ")
        sbQuery.Append("where FromStepId in (select ProcessStepId from WorkflowProcessStep where WFProcessId in ")
        sbQuery.Append(" (select WorkflowProcessDefinitionId from WorkflowProcessDefinition where WorkflowStateDefinitionId=? and Deleted=0) and Code=? and Deleted=0) ")
        sbQuery.Append("  or ToStepId in (select ProcessStepId from WorkflowProcessStep where WFProcessId in ")
        sbQuery.Append(" (select WorkflowProcessDefinitionId from WorkflowProcessDefinition where WorkflowStateDefinitionId=? and Deleted=0) and Code=? and Deleted=0) and Deleted=0 ")
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@WFStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oAlParams.Add(New CPDBParameter("@StateCode", DbType.String, sStateCode))
        oAlParams.Add(New CPDBParameter("@WFStateDefinitionId1", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oAlParams.Add(New CPDBParameter("@StateCode1", DbType.String, sStateCode))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' Layout rows for those steps are removed before the steps are flagged, because each
        ' subquery here requires WorkflowProcessStep.Deleted=0.
        sbQuery.Append("DELETE WorkflowShapeLayout ")
        sbQuery.Append("where ShapeId in (select ProcessStepId from WorkflowProcessStep where WFProcessId in ")
        sbQuery.Append("(select WorkflowProcessDefinitionId from WorkflowProcessDefinition where WorkflowStateDefinitionId=? and Deleted=0 ) and Code=? and Deleted=0 ) and Deleted=0 ")
        oAlParams.Add(New CPDBParameter("@WFStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oAlParams.Add(New CPDBParameter("@StateCode", DbType.String, sStateCode))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()
        sbQuery.Replace(sbQuery.ToString, String.Empty)

        ' The matching steps are flagged last, since each earlier code-based statement selects
        ' them with Deleted=0 and would find nothing once they are flagged.
        sbQuery.Append("UPDATE WorkflowProcessStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() ")
        sbQuery.Append("where WFProcessId in (select WorkflowProcessDefinitionId from WorkflowProcessDefinition where WorkflowStateDefinitionId=? and Deleted=0) and Code=? and Deleted=0 ")
        oAlParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateConfiguration.ResourceId)))
        oAlParams.Add(New CPDBParameter("@WFStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateConfiguration.Wflowstatedefinitionid)))
        oAlParams.Add(New CPDBParameter("@StateCode", DbType.String, sStateCode))
        oDbAccess.ExecuteWithTran(sbQuery.ToString(), oAlParams, CommandType.Text)
        oAlParams.Clear()

        ' Committing only here makes the whole cascade one unit; True is returned only after the
        ' commit succeeds.
        oDbAccess.CommitTran()
        Return True
      Catch ex As Exception
        oDbAccess.RollbackTran()
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Returns SQL text for a lookup list; the caller runs it. A statement stored in
    ''' cpmetadataextension for the entity and field wins, otherwise a CodeDetail query for the
    ''' combined name is built.
    ''' </summary>
    Private Function WFGetLookupStatement(ByVal Entity As String, ByVal Field As String) As String
      Dim strReturnValue As String = String.Empty
      Dim strLookupQuery As String = String.Empty
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim oReader As IDataReader = Nothing
      strReturnValue = " select lookupstatement from cpmetadataextension where entity=? and Field =? "
      oAlParams.Add(New CPDBParameter("@Entity", DbType.String, Entity))
      oAlParams.Add(New CPDBParameter("@Field", DbType.String, Field))
      Try
        oReader = oDbAccess.ExecuteReader(strReturnValue.ToString, oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        If oReader.Read() Then
          ' " order by Name" is appended to the stored statement as is, so that statement must
          ' expose a Name column and must not already end in an ORDER BY clause.
          strLookupQuery = oReader.GetString(0) & " order by Name"
        Else
          strLookupQuery = "select CodeDetail, Description as Name from CodeDetail  WITH (NOLOCK) where Deleted=0 and "
          ' The code type is Entity followed by Field, embedded as a quoted literal with each
          ' single quote doubled. Example: Entity "Req" and Field "Status" give
          ' CodeType='ReqStatus', and a name a'b would appear as 'a''b'.
          strLookupQuery = strLookupQuery & "CodeType='" & (Entity & Field).Replace("'", "''") & "' order by Name"
        End If
        Return strLookupQuery
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oReader IsNot Nothing Then
          oReader.Close()
          oReader.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try

    End Function

    ''' <summary>
    ''' Reads the undeleted steps flagged InitialState=1 in the definition; with several flagged,
    ''' whichever row the database returns first wins, and with none the result is an empty string.
    ''' </summary>
    Private Function WFGetActiveStateStepId(ByVal strWfStateDefId As String) As String
      Dim strReturnValue As String = String.Empty
      Dim strLookupQuery As String = String.Empty
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim oReader As IDataReader = Nothing
      strReturnValue = "select StateStepId from WorkflowStateStep  WITH (NOLOCK) where InitialState=1 and deleted=0 and WorkflowStateDefinitionId=?"
      oAlParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(strWfStateDefId)))
      Try
        oReader = oDbAccess.ExecuteReader(strReturnValue.ToString, oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        If oReader.Read() Then
          ' The GUID column comes back in its string form through ToString.
          strLookupQuery = oReader(0).ToString
        End If
        Return strLookupQuery
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If oReader IsNot Nothing Then
          oReader.Close()
          oReader.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Counts steps that are not of type STP and not deleted, inside undeleted process definitions
    ''' of the state definition whose transitions start or end at the state and are themselves
    ''' undeleted.
    ''' </summary>
    Private Function CheckForProcessesAttachedOnState(ByVal sWFStateDefinitionid As String, ByVal sStateId As String) As Integer

      Dim strLookupQuery As String = String.Empty
      Dim oDbAccess As New DBAccess
      Dim oAlParams As New ArrayList
      Dim dtReader As IDataReader = Nothing
      Try
        strLookupQuery = "select count(1) from workflowprocessstep " & _
            "where steptype <>'STP' and deleted=0 and wfprocessid in " & _
            "(select workflowprocessdefinitionid from workflowprocessdefinition " & _
            "where workflowstatedefinitionid=? and deleted=0 " & _
            "and transitionid in (select transitionid from workflowstatetransition " & _
            "where (fromstateid=? or tostateid=?) and deleted=0))"
        ' Three placeholders are bound in order: definition id, then the state id twice for the
        ' from and to tests.
        oAlParams.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(sWFStateDefinitionid)))
        oAlParams.Add(New CPDBParameter("@FromStateStepId", DbType.Guid, Utility.GetGUID(sStateId)))
        oAlParams.Add(New CPDBParameter("@ToStateStepId", DbType.Guid, Utility.GetGUID(sStateId)))
        dtReader = oDbAccess.ExecuteReader(strLookupQuery.ToString, oAlParams, CommandType.Text, CommandBehavior.CloseConnection)
        ' An aggregate without GROUP BY returns one row, so the count is returned here; zero means
        ' no such steps exist.
        If dtReader.Read() Then
          Return CInt(dtReader(0))
        End If
      Catch ex As Exception
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        If dtReader IsNot Nothing Then
          dtReader.Close()
          dtReader.Dispose()
        End If
        If oDbAccess IsNot Nothing Then
          oDbAccess.ReleaseObjects()
          oDbAccess = Nothing
        End If
        oAlParams = Nothing
      End Try
    End Function
  End Class

End Namespace
