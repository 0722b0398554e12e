Imports Lordaren.Progs.Objets.Security

Namespace ClientWinforms
    Module Demarrage
        ''' <summary>Picks the mode from the user's settings (~/MajIC.ini), then runs the startup sequence.</summary>
        <STAThread>
        Sub Main()
            Common.LocalUserSettings.Initialize(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "MajIC.ini"))
            Dim mode = If(Common.LocalUserSettings.PreProduction, ModeExecProg.PRE_PRODUCTION, ModeExecProg.PRODUCTION)
            Call New Programme("MajIC", False, False, True, SiteExecProg.ARSOE, mode, Nothing).Run()
        End Sub
    End Module
End Namespace
