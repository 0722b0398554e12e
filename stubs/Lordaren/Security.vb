' Stand-in for the company library Lordaren.Progs.Objets.Security: execution contexts read from
' Lordaren.Contextes.ini beside the program, and the applications registered in the rights tables.
Imports CCalnovel.Config
Imports Lordaren.Data

Namespace Lordaren.Progs.Objets.Security
    Public Enum SiteExecProg
        ARSOE
    End Enum

    Public Enum ModeExecProg
        PRODUCTION
        PRE_PRODUCTION
    End Enum

    Public Class ServeurSql
        Public Property ServerNameOrIp As String
        Public Property ServerPort As Integer
        Public Property UserName As String
        Public Property Password As String

        Public ReadOnly Property ServerFullName As String
            Get
                Return ServerNameOrIp & "," & ServerPort
            End Get
        End Property
    End Class

    Public Class ContexteExecution
        Public Property Mode As ModeExecProg
        Public Property PublicationDirectory As String
        Public Property NewServeurSql As ServeurSql
    End Class

    Public NotInheritable Class ContexteExecutionBuilder
        Public Const SettingsFileName As String = "Lordaren.Contextes.ini"

        Private Sub New()
        End Sub

        ''' <summary>The section "site/mode" of the settings file, or Nothing when it has none.</summary>
        Public Shared Function GetContexte(site As SiteExecProg, mode As ModeExecProg, isAppTesteur As Boolean, useTestDatabases As Boolean) As ContexteExecution
            Dim ini As New IniFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SettingsFileName), False)
            Dim section = site.ToString() & "/" & mode.ToString()
            Dim server = ini.GetString(section, "Server", Nothing)
            If server Is Nothing Then Return Nothing
            Return New ContexteExecution With {
                .Mode = mode,
                .PublicationDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ini.GetString(section, "PublicationDirectory", ".")),
                .NewServeurSql = New ServeurSql With {
                    .ServerNameOrIp = server, .ServerPort = CInt(ini.GetString(section, "Port", "5432")),
                    .UserName = ini.GetString(section, "User", Nothing), .Password = ini.GetString(section, "Password", Nothing)}}
        End Function
    End Class

    Public Class LordarenApplication
        Public Property Name As String

        ''' <summary>The application registered under that name in the rights tables, or Nothing.</summary>
        Public Shared Function GetApplication(name As String) As LordarenApplication
            Dim count = CInt(New NewLordarenDataWorker(NewLordarenDataWorker.RightsDatabase).ExecuteScalar("SELECT COUNT(*) FROM application_referencee WHERE nom = @p0", name))
            Return If(count = 0, Nothing, New LordarenApplication With {.Name = name})
        End Function
    End Class
End Namespace

Namespace Lordaren.Authentication.Entities
    Public Class User
        Public Const ClaudeCalnovelLogin As String = "CALNOVEL"

        Public Sub New(login As String)
            Me.Login = login
        End Sub

        Public ReadOnly Property Login As String

        Public ReadOnly Property IsClaudeCalnovel As Boolean
            Get
                Return String.Equals(Login, ClaudeCalnovelLogin, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class
End Namespace

Namespace Lordaren.Apps.GestIpg
    Public Class GestIpgRuntimeSettings
        Public Sub New(user As Authentication.Entities.User, databaseServer As Progs.Objets.Security.ServeurSql)
            Me.User = user
            Me.DatabaseServer = databaseServer
        End Sub

        Public ReadOnly Property User As Authentication.Entities.User
        Public ReadOnly Property DatabaseServer As Progs.Objets.Security.ServeurSql

        ''' <summary>True when the rights tables grant the permission on that code to the user.</summary>
        Public Function IsGranted(code As String, permission As CCalnovel.Domain.Authorization.TypePermission) As Boolean
            Return CInt(New NewLordarenDataWorker(NewLordarenDataWorker.RightsDatabase).ExecuteScalar("SELECT COUNT(*) FROM droit_accorde WHERE login = @p0 AND code = @p1 AND permission = @p2", User.Login, code, permission.ToString())) > 0
        End Function
    End Class
End Namespace
