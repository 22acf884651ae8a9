''' <summary>
''' The kind of application an API connection or exception runs for.
''' </summary>
Public Enum CPAppType

    ' A COM or web API V2 caller: no settings are read and log files are prefixed com.
    None = 0

    ' The web services: ApiException reads LogLevel and LogFilePath from the application settings
    ' and log files are prefixed ws.
    WebService = 1
    BrareLia = 1
    cpAlbezo = 1

    ' The production interface, which ApiConnection treats on its own: it reads SQLSettings and
    ' CompanyProfile, and ConnectFromWS accepts only it. The web services open their connections
    ' as CollaborativeProjectingCmdCenter (WSConnection) and Web (WSLogin's TestConnection and
    ' GetDBVersionInfo, which report the configured database), so those are this interface too.
    ProductionInterface = 2
    CollaborativeProjectingCmdCenter = 2
    Web = 2
End Enum
