' Starts the desktop tool: the constructor stores the launch options and builds a small service
' container, and Run then performs every startup step in a fixed order before showing the main
' window. Run sets up message boxes and exception handlers, loads the execution context,
' optionally checks for an update, runs a chain of database checks and looks the program up in the
' rights system. The execution context assigned to the two shared workers in Run is later read by
' the settings factory registered in the constructor. The AppTesteur flag changes several of these
' steps and how the window is shown.
Imports CCalnovel.Common
Imports CCalnovel.Config
Imports CCalnovel.Data
Imports CCalnovel.UI.Core
Imports CCalnovel.Update
Imports CCalnovel.Winforms.Core
Imports Lordaren.Core.Data
Imports Lordaren.Apps.GestIpg
Imports Lordaren.Core.Update
Imports Lordaren.Data
Imports Lordaren.Elevage.Winforms.KryptonToolkit.Forms.MajIC
Imports Lordaren.Hosting
Imports Lordaren.Progs.Objets.Security
Imports Microsoft.Extensions.DependencyInjection
Imports System.IO.Abstractions
Imports System.Threading

Namespace ClientWinforms
''' <summary>
''' Startup sequence for the tool. Each failed step jumps to StartupFailed instead of opening the main
''' window.
''' </summary>
Public NotInheritable Class Programme

#Region "Private Fields"
    ''' <summary>
    ''' Built once in the constructor: the window and its two helpers are transient, so each resolve
    ''' creates a new instance, while the runtime settings are a single shared instance.
    ''' </summary>
    Private ReadOnly _Services As IServiceProvider
    ''' <summary>
    ''' When True, Run skips visual styles, the exception mode, the update check and
    ''' Application.Exit, and shows the main window with ShowDialog instead of Application.Run.
    ''' </summary>
    Private ReadOnly _IsRunningWithAppTesteur As Boolean
    Private ReadOnly _UseTestDatabases As Boolean
    Private ReadOnly _ProgName As String
    Private ReadOnly _CheckForUpdate As Boolean
    Private ReadOnly _SiteExec As SiteExecProg
    Private ReadOnly _ModeExec As ModeExecProg
    ''' <summary>
    ''' May be Nothing; the settings factory then falls back to a user built from
    ''' Environment.UserName.
    ''' </summary>
    Private ReadOnly _SpecificUser As Lordaren.Authentication.Entities.User
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only stores arguments and builds the container; no service is resolved here, so nothing
    ''' reads the workers' context yet.
    ''' </summary>
    Public Sub New(ByVal progName As String, ByVal runningWithAppTesteur As Boolean, ByVal useTestDatabases As Boolean, ByVal checkForUpdate As Boolean, ByVal siteExecutionProg As SiteExecProg, ByVal modeExecutionProg As ModeExecProg, ByVal specificUser As Lordaren.Authentication.Entities.User)
        _ProgName = progName
        _IsRunningWithAppTesteur = runningWithAppTesteur
        _UseTestDatabases = useTestDatabases
        _CheckForUpdate = checkForUpdate
        _SiteExec = siteExecutionProg
        _ModeExec = modeExecutionProg
        _SpecificUser = specificUser
        ' The rights settings are built on first use, once Run has set the workers' context.
        _Services = New ServiceCollection() _
            .AddTransient(Of FenetrePrincipale)() _
            .AddTransient(Of MajElement)() _
            .AddTransient(Of ProcessSqlFile)() _
            .AddSingleton(Of GestIpgRuntimeSettings)(Function(s) New GestIpgRuntimeSettings(If(specificUser, New Lordaren.Authentication.Entities.User(Environment.UserName)), LordarenSqlServerWorker.Contexte.NewServeurSql)) _
            .BuildServiceProvider()
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Handlers are attached before any step that can fail, and the context is given to the workers
    ''' before the database checks and before the main window is resolved.
    ''' </summary>
    Public Sub Run()
        If Not _IsRunningWithAppTesteur Then
            ' Both calls must happen before any window exists; SetCompatibleTextRenderingDefault
            ' throws once a window has been created.
            System.Windows.Forms.Application.EnableVisualStyles()
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)
        End If

        ' Done early so that failures during startup are reported through Winforms message boxes.
        UserMessage.Initialize(New WinformMessageBox(True), New WinformMessageBox(True), New WinformMessageBox(True), New WinformMessageBox(True), New WinformMessageBox(True))

        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf UIThreadException
        AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf ApplicationExit

        If Not _IsRunningWithAppTesteur Then
            ' Also only valid before any window exists; CatchException sends UI-thread exceptions
            ' to the ThreadException handler instead of terminating the process.
            System.Windows.Forms.Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        End If

        ' Covers exceptions from threads other than the UI thread, which ThreadException does not
        ' see.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
        MessageLogger.Archiver()                ' Archive de ce qui c'est passé avant ce lancement.

        ' Nothing means the site and mode pair could not be loaded.
        Dim ctx = ContexteExecutionBuilder.GetContexte(_SiteExec, _ModeExec, _IsRunningWithAppTesteur, _UseTestDatabases)

        If ctx Is Nothing Then
            UserMessage.MessageCritical("UTILISATION IMPOSSIBLE", "Le contexte d'exécution 'Site {0} / Mode {1}' n'a pas pu être chargé.", _SiteExec.ToString(), _ModeExec.ToString())
            GoTo StartupFailed
        End If

        ' Stored under a fixed key so that other code can fetch the same context from the shared
        ' application context.
        ApplicationContext.SetContextValue("MAJIC_CONTEXT", ctx)

        ' Both workers share one context object; the database checkers and the settings factory
        ' depend on it being set here.
        LordarenSqlServerWorker.Contexte = ctx
        LordarenOracleWorker.Contexte = ctx

        If (Not _IsRunningWithAppTesteur) And _CheckForUpdate Then
            Dim fs As IFileSystem = New FileSystem()
            ' For a publication directory P and program name X, the archive looked for is
            ' P\X\X_Update.zip.
            Dim progDirectory = fs.DirectoryInfo.New(fs.Path.Combine(ctx.PublicationDirectory, _ProgName))
            Dim zipFile = fs.FileInfo.New(fs.Path.Combine(progDirectory.FullName, String.Concat(_ProgName, "_Update.zip")))
            Dim updateChecker As BaseUpdateChecker = New LordarenUpdateChecker(_ProgName, progDirectory, Nothing, ctx)
            Dim checkAction = updateChecker.Check(zipFile)

            ' Only Abort stops startup; any other result lets the launch continue.
            If checkAction = UpdateCheckerAction.Abort Then
                GoTo StartupFailed
            End If
        End If

        Dim tok = DataAccessSpy.BeginLogging("Debut du programme", True)
        DataAccessSpy.StopLogging(tok)
        Dim dbParams = ctx.NewServeurSql
        ' The eight checkers run in a fixed order against the same server and port with the same
        ' arguments; the first False skips all later checks and falls through to StartupFailed.
        Dim chk As BaseDatabaseChecker(Of NewLordarenDataWorker) = New NewBelterexCpbDataChecker
        Dim bRes As Boolean = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

        If bRes Then
            chk = New NewBelterexIpgDataChecker
            bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

            If bRes Then
                chk = New NewBelterexIpg2DataChecker
                bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

                If bRes Then
                    chk = New NewBelterexPerfDataChecker
                    bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

                    If bRes Then
                        chk = New NewEdeDataChecker
                        bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

                        If bRes Then
                            chk = New NewElevageDataChecker
                            bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

                            If bRes Then
                                chk = New NewInfraElevageDataChecker
                                bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

                                If bRes Then
                                    chk = New NewInterServicesDataChecker
                                    bRes = chk.CheckDatabase(dbParams.ServerNameOrIp, dbParams.ServerPort, 2000, _IsRunningWithAppTesteur)

                                    If bRes Then
                                        ' Reached only when all eight checks succeed; an
                                        ' unregistered program shows a message and then jumps to
                                        ' StartupFailed below.
                                        Dim theApplication = LordarenApplication.GetApplication(_ProgName)

                                        If theApplication Is Nothing Then
                                            UserMessage.MessageCritical("UTILISATION IMPOSSIBLE", "L'application '{0}' n'est pas référencée dans le système de gestion des droits.", _ProgName)
                                        Else
                                            ' Using disposes the window once the message loop or
                                            ' the dialog has ended.
                                            Using wnd = _Services.GetRequiredService(Of FenetrePrincipale)()
                                                wnd.KryptonMode = CCalnovel.Winforms.KryptonToolkit.KryptonConfigurationMode.Office2013White

                                                UserMessage.Initialize(New WinformMessageBox(True), New WinformMessageBox(True), New WinformMessageBox(True), New WinformMessageBox(True), New WinformMessageBox(True))

                                                If _IsRunningWithAppTesteur Then
                                                    ' Modal display returns when the window closes,
                                                    ' without starting a separate message loop.
                                                    wnd.ShowDialog(InitialFormPosition.CommonStartPosition)
                                                Else
                                                    Application.Run(wnd)
                                                End If
                                            End Using
                                            ' Skips StartupFailed, so Application.Exit is not called
                                            ' after a normal close.
                                            Return
                                        End If

                                        GoTo StartupFailed
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
' Reached after a missing context, an aborted update, any failed database check or an unregistered
' program.
StartupFailed:
        If Not _IsRunningWithAppTesteur Then
            Application.Exit()
        End If
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The handler detaches itself after writing the two log lines, so a later ApplicationExit does
    ''' not log the shutdown again.
    ''' </summary>
    Private Shared Sub ApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
        MessageLogger.Logger(LogMode.ReturnToLineBefore, "Arrêt du programme")
        MessageLogger.Logger(LogMode.ShowDate, "Fin du programme")

        RemoveHandler Application.ApplicationExit, AddressOf ApplicationExit
    End Sub

    ''' <summary>
    ''' Any UI-thread exception is shown to the user and then ends the application; there is no
    ''' attempt to continue.
    ''' </summary>
    Private Shared Sub UIThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        UserMessage.MessageException(e.Exception)
        Application.Exit()
    End Sub

    Private Shared Sub UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        UserMessage.MessageException(CType(e.ExceptionObject, Exception))
        Application.Exit()
    End Sub
#End Region

End Class
End Namespace
