' Stand-in for the company framework (CCalnovel.Data and CCalnovel.Update): data access log and the
' database and update checkers' base classes.
Imports CCalnovel.Common
Imports CCalnovel.UI.Core
Imports System.IO.Abstractions

Namespace CCalnovel.Data
    Public NotInheritable Class DataAccessSpy
        Private Sub New()
        End Sub

        Public Shared Function BeginLogging(label As String, withDate As Boolean) As Object
            MessageLogger.Logger(If(withDate, LogMode.ShowDate, LogMode.Info), "Début : " & label)
            Return label
        End Function

        Public Shared Sub StopLogging(token As Object)
            MessageLogger.Logger(LogMode.Info, "Fin : " & CStr(token))
        End Sub
    End Class

    ''' <summary>Opens one database with the given timeout; a failure is told to the user.</summary>
    Public MustInherit Class BaseDatabaseChecker(Of TWorker)
        Protected MustOverride ReadOnly Property DatabaseName As String
        Protected MustOverride Sub Connect(server As String, port As Integer, timeoutMs As Integer)

        Public Function CheckDatabase(server As String, port As Integer, timeoutMs As Integer, isAppTesteur As Boolean) As Boolean
            Try
                Connect(server, port, timeoutMs)
                MessageLogger.Logger(LogMode.Info, "Base " & DatabaseName & " : OK")
                Return True
            Catch ex As Exception
                MessageLogger.Logger(LogMode.Info, "Base " & DatabaseName & " : " & ex.Message)
                UserMessage.MessageCritical("BASE DE DONNEES", "La base de données '{0}' ({1}:{2}) ne répond pas.{3}{4}", DatabaseName, server, port, Environment.NewLine, ex.Message)
                Return False
            End Try
        End Function
    End Class
End Namespace

Namespace CCalnovel.Update
    Public Enum UpdateCheckerAction
        [Continue]
        Abort
    End Enum

    Public MustInherit Class BaseUpdateChecker
        Public MustOverride Function Check(zipFile As IFileInfo) As UpdateCheckerAction
    End Class
End Namespace
