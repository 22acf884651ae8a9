Imports Albezo.Core

Namespace Workflow.Shapes

    ''' <summary>
    ''' This abstract class provides a basic outline for all the base shapes. All the base shapes should be derived from this class.
    ''' </summary>
    Public MustInherit Class ShapeBase

#Region "Public Enums"

        ''' <summary>
        ''' Nature of the shape
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum ShapeType
            ''' <summary>
            ''' Says whether a shape waits for a user or runs on its own.
            ''' </summary>
            USER_ACTIONED   ' Shapes executed on user action
            SYSTEM_ACTIONED ' Shapes executed automatically
        End Enum

        ''' <summary>
        ''' Description of All Shapes mapped to their unique keys
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum Shape
            ''' <summary>
            ''' The values are assigned explicitly, so reordering the members does not change any
            ''' key. Project = 10 is the key the Project shape reports.
            ''' </summary>
            Logic_Execution = 0
            Action = 1
            Status = 2
            Decision = 3
            Notification = 4
            [State] = 5
            Upload = 6
            Custom = 7
            UserSurvey = 8
            SystemSurvey = 9
            Project = 10
        End Enum

#End Region

#Region "Public Fields"

        ''' <summary>
        ''' These are defaults; derived shapes overwrite them in their constructors.
        ''' </summary>
        Public ShapeActionType As ShapeType = ShapeType.USER_ACTIONED
        Public ShapeDescription As Shape
        Public IsEndStep As Boolean = False
        Public IsAutoApprove As Boolean = False
        'connection string used by the shape
        Public ConnString As String = String.Empty
        Public IgnoreProcessType As Int32 = 0
        ''' <summary>
        ''' Matches the default provider that Provider uses when none is given.
        ''' </summary>
        Public sProviderString As String = "SqlClient"

#End Region

#Region "Functional Methods"


        ''' <summary>
        ''' Failover method
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <param name="sStepInstanceId">StepInstanceId</param>
        ''' <param name="hashStepId">HashStepId</param>
        ''' <remarks></remarks>
        Public MustOverride Sub Process(ByVal oToken As SecurityToken, ByVal sStepInstanceId As String, Optional ByVal hashStepId As Hashtable = Nothing)

#End Region


#Region "Public Functions"


        ''' <summary>
        ''' Goto state Failover method 
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <param name="sStateDefinitionId">state Id</param>
        ''' <param name="sTransitionId">transition id</param>
        ''' <param name="sToStateId">state id</param>
        ''' <param name="sEntityId">Entity id</param>
        ''' <param name="sEntity">Entity </param>
        ''' <remarks></remarks>
        Public Overridable Sub GotoState(ByVal oToken As SecurityToken, ByVal sStateDefinitionId As String, ByVal sTransitionId As String, ByVal sToStateId As String, ByVal sEntityId As String, ByVal sEntity As String)

        End Sub

        ''' <summary>
        ''' Checking step is active or not
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <param name="sStepInstanceId">Stepinstance Id</param>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Public Function IsStepActive(ByVal oToken As SecurityToken, ByVal sStepInstanceId As String) As Boolean

            ' The step instance is built from this shape's connection settings, so ConnString must
            ' be set before calling.
            Dim oStepInstance As Instance.ProcessStep = New Instance.ProcessStep(sStepInstanceId, Me.ConnString, Me.sProviderString)

            ' A missing token throws ArgumentException instead of returning False.
            If oToken Is Nothing Then Throw New ArgumentException()

            Return oStepInstance.IsStepActive(oToken, sStepInstanceId)

        End Function

        ''' <summary>
        ''' Lock check function
        ''' </summary>
        ''' <param name="oToken">SecurityToken</param>
        ''' <param name="sStepInstanceId">Stepinstance Id</param>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Public Function CheckLock(ByVal oToken As SecurityToken, ByVal sStepInstanceId As String) As Boolean

            ' Like IsStepActive, this uses the shape's connection settings and rejects a missing
            ' token before checking the lock.
            Dim oStepInstance As Instance.ProcessStep = New Instance.ProcessStep(sStepInstanceId, Me.ConnString, Me.sProviderString)

            If oToken Is Nothing Then Throw New ArgumentException()

            Return oStepInstance.CheckLock(oToken, sStepInstanceId)
        End Function

#End Region

    End Class

End Namespace
