Namespace Workflow
    ''' <summary>
    ''' Written for the build: WFSendEmail declares an e-mail mode of this type. Workflow mail is
    ''' written to the EmailQueue table (AddEmailQueue), the one mode the engine has.
    ''' </summary>
    Public NotInheritable Class Globals
        Public Enum EmailModeType
            EmailQueue = 0
        End Enum
    End Class
End Namespace
