' Holds one workflow log entry, marked as either a process entry or a state entry, and can be
' serialized. The entry kind is stored as an enum but read and written as a one-letter string, so
' callers see "P" or "S". Every other field is public and set directly. The process-log fields
' start as empty strings or the minimum date rather than Nothing.
Imports System
Imports Albezo.Core.Module
Imports Albezo.Core
Imports Albezo.Core.Exceptions

Namespace Workflow.Log
    <Serializable()> _
    Public Class LogItem

        Enum LogItemType
            Process
            State
        End Enum

        Private _Type As LogItemType
        Public Property Type() As String
            Get
                Select Case _Type
                    Case LogItemType.Process
                        Return "P"
                    Case LogItemType.State
                        Return "S"
                    ' Reached when the setter stored a number other than 0 or 1, for example "5",
                    ' because CInt puts any integer into the enum field without a range check.
                    Case Else
                        Return ""
                End Select
            End Get
            Set(ByVal Value As String)
                ' Accepts the letters the getter returns, "P" or "S", or the enum's number as
                ' text, "0" for Process and "1" for State. Any other non-numeric value throws.
                Select Case Value
                    Case "P"
                        _Type = LogItemType.Process
                    Case "S"
                        _Type = LogItemType.State
                    Case Else
                        _Type = CInt(Value)
                End Select
            End Set
        End Property

        Public EntityID As String
        Public Entity As String
        Public Field As String
        Public State As String

        Public WFProcessId As String
        Public StepId As String

        Public Description As String
        ''' <summary>
        ''' Set to local time when the instance is constructed, so it records creation time unless a
        ''' caller overwrites it.
        ''' </summary>
        Public CreatedOn As Date = Now
        Public CreatedBy As String
        Public Deleted As Boolean
        Public Trace As String
        Public StartTime As Date
        Public EndTime As Date
        Public StepType As String
        Public StateDefName As String = ""
        Public StateDefinitionId As String = String.Empty

        'fields for process log
        Public ProcessName As String = ""
        Public StepName As String = ""
        ''' <summary>
        ''' Year 1, January 1, midnight equals Date.MinValue. This and the other process-log dates
        ''' use it to mean "not set".
        ''' </summary>
        Public InitiatedOn As Date = New Date(1, 1, 1, 0, 0, 0)
        Public InitiatedBy As String = ""
        Public InitialStatus As String = ""
        Public Assignee As String = ""
        Public EscalatedOn As Date = New Date(1, 1, 1, 0, 0, 0)
        Public EscalatedTo As String = ""

        Public ActionPerformedBy As String = ""
        Public ActionPerformedOn As Date = New Date(1, 1, 1, 0, 0, 0)
        Public Comment As String = ""

        Public CurrentStepStatus As String = ""
        Public StatusChangedTo As String = ""
        Public UpdateEntityFieldTo As String = ""

        Public InitialAssignment As String = ""
        Public ReAssignmentTo As String = ""
        Public AssignedTo As String = ""
        Public AssignedOn As Date = New Date(1, 1, 1, 0, 0, 0)

        Public SentEscalationEmailTo As String = ""

    End Class

End Namespace
