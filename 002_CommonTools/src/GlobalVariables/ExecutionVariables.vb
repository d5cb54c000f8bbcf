' Holds process-wide settings as shared fields. Every initializer runs once, the first time the
' class is touched. The four flags read through ConfigurationManager therefore keep the values
' from appSettings at that moment, and later changes to the configuration are not seen.
Namespace GlobalVariables

    Public Class ExecutionVariables


        'COMMON
        Public Shared Execution_Waitlist_Element_SID As String = "null"
        Public Shared Application_Name As String = System.Configuration.ConfigurationManager.AppSettings("appName")
        Public Shared isModeConsole As Boolean = False
        ' Traces variables
        Public Shared logger As New Logger
        Public Shared isFEWS As Boolean = False
        Public Shared isSingleNumber As Boolean = True

        ''' <summary>
        ''' CBool turns each appSettings string into a Boolean, for example "True" or "False". A key
        ''' that is present but not convertible throws during type initialization, which fails the
        ''' first access to any member of this class.
        ''' </summary>
        Public Shared isSqlVelraroMode As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("isSqlVelraroMode"))
        Public Shared isVELRAROModeAndSqlMode As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("isVELRAROModeAndSqlMode"))
        Public Shared MustExportConfigToSQL As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("mustExportConfigToSQL"))
        Public Shared isNewModel As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("isNewModel"))

    End Class

End Namespace
