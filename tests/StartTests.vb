Imports System.IO.Compression
Imports Lordaren.Progs.Objets.Security

Public Class StartTests
    Inherits ProgrammeTest

    <Fact>
    Public Sub Start_OpensTheMainWindowOnceEveryDatabaseAnswers()
        ' The window callback sets title, so it stays Nothing if the main window never opens.
        Dim title As String = Nothing
        Assert.True(Run(Sub(w) title = w.Text))
        Assert.StartsWith("MAJ IC - Mise à jour des tables à partir de l'Infocentre ARSOE - v. ", title)
        Assert.Contains("Base InterServices : OK", LogText())
    End Sub

    <Fact>
    Public Sub Start_StopsWithoutAnExecutionContext()
        ' Renaming the PRE_PRODUCTION section leaves that mode without a context, so the start
        ' must show "UTILISATION IMPOSSIBLE" and Run must return False.
        WithSettings(Function(s) s.Replace("[ARSOE/PRE_PRODUCTION]", "[ARSOE/AUTRE]"),
                     Sub() Assert.False(Run(mode:=ModeExecProg.PRE_PRODUCTION, prepare:=Sub() AnswerMessage("UTILISATION IMPOSSIBLE"))))
        Assert.Contains("Le contexte d'exécution 'Site ARSOE / Mode PRE_PRODUCTION' n'a pas pu être chargé.", LogText())
    End Sub

    <Fact>
    Public Sub Start_StopsAtTheFirstDatabaseThatDoesNotAnswer()
        ' Port 1 makes the first database checked fail; the later DoesNotContain proves no further
        ' database is tried after that failure.
        WithSettings(Function(s) s.Replace("Port=5432", "Port=1"),
                     Sub() Assert.False(Run(prepare:=Sub() AnswerMessage("BASE DE DONNEES"))))
        Assert.Contains("La base de données 'BelterexCpb' (127.0.0.1:1) ne répond pas.", LogText())
        Assert.DoesNotContain("Base BelterexIpg", LogText())
    End Sub

    <Fact>
    Public Sub Start_StopsWhenTheApplicationIsNotRegistered()
        ' Emptying the registration table makes the start refuse to run; the Finally block
        ' restores the row even when an assertion fails, since the other tests need it.
        Rights("DELETE FROM application_referencee")
        Try
            Assert.False(Run(prepare:=Sub() AnswerMessage("UTILISATION IMPOSSIBLE")))
            Assert.Contains("L'application 'MajIC' n'est pas référencée", LogText())
        Finally
            Rights("INSERT INTO application_referencee VALUES ('MajIC')")
        End Try
    End Sub

    <Fact>
    Public Sub LocalUserSettings_MergesTheModelAndKeepsPreProduction()
        Dim ini = Path.Combine(BaseDirectory, "utilisateur.ini")
        ' Deleting the file first makes Initialize create it afresh with PreProd=0; the second
        ' Initialize then shows that a value set in between survives the merge.
        File.Delete(ini)
        Common.LocalUserSettings.Initialize(ini)
        Assert.False(Common.LocalUserSettings.PreProduction)
        Assert.Contains("PreProd=0", File.ReadAllText(ini))
        Common.LocalUserSettings.PreProduction = True
        Common.LocalUserSettings.Initialize(ini)
        Assert.True(Common.LocalUserSettings.PreProduction)
    End Sub

    ''' <summary>A newer MajIC_Update.zip in the publication folder, holding one file.</summary>
    Private Shared Function PublishUpdate() As String
        Dim folder = Path.Combine(BaseDirectory, "publication", "MajIC")
        Directory.CreateDirectory(folder)
        Dim zip = Path.Combine(folder, "MajIC_Update.zip")
        File.Delete(zip)
        Using archive = ZipFile.Open(zip, ZipArchiveMode.Create)
            Using writer As New StreamWriter(archive.CreateEntry("maj-installee.txt").Open())
                writer.Write("v2")
            End Using
        End Using
        ' Dating the zip a day ahead makes it the newer one; deleting maj-installee.txt lets the
        ' tests tell whether the archive was unpacked.
        File.SetLastWriteTimeUtc(zip, Date.UtcNow.AddDays(1))
        File.Delete(Path.Combine(BaseDirectory, "maj-installee.txt"))
        Return zip
    End Function

    <Fact>
    Public Sub Update_AcceptedIsInstalledAndTheWindowIsNotOpened()
        Dim zip = PublishUpdate()
        Try
            ' Answering Yes unpacks the zip into BaseDirectory and ends the start before the
            ' window opens, so Run returns False.
            Assert.False(Run(Sub(w)
                             End Sub, runningWithAppTesteur:=False, prepare:=Sub() AnswerMessage("MISE A JOUR", DialogResult.Yes)))
            Assert.Equal("v2", File.ReadAllText(Path.Combine(BaseDirectory, "maj-installee.txt")))
        Finally
            File.Delete(zip)
        End Try
    End Sub

    <Fact>
    Public Sub Update_RefusedOrAbsentLetsTheStartGoOn()
        Dim zip = PublishUpdate()
        ' Answering No leaves no unpacked file and the start goes on; the second Run, after the
        ' zip is deleted, covers the case with no published update.
        Assert.True(Run(Sub(w)
                        End Sub, runningWithAppTesteur:=False, prepare:=Sub() AnswerMessage("MISE A JOUR", DialogResult.No)))
        Assert.False(File.Exists(Path.Combine(BaseDirectory, "maj-installee.txt")))
        File.Delete(zip)
        Assert.True(Run(Sub(w)
                        End Sub, runningWithAppTesteur:=False))
    End Sub

    <Fact>
    Public Sub UnhandledException_IsShownAndTheProgramEnds()
        Run(runningWithAppTesteur:=False, prepare:=Sub()
                                                   WhenShown(Of ClientWinforms.FenetrePrincipale)(Sub(w)
                                                                                                       Dim thrown = False
                                                                                                       ' The flag makes the Paint handler throw only once,
                                                                                                       ' so later repaints of the window don't raise the
                                                                                                       ' error again.
                                                                                                       AddHandler w.Paint, Sub()
                                                                                                                               If thrown Then Return
                                                                                                                               thrown = True
                                                                                                                               Throw New InvalidOperationException("panne de test")
                                                                                                                           End Sub
                                                                                                       w.Refresh()
                                                                                                   End Sub)
                                                   ' The "ERREUR" answer is queued for the dialog that
                                                   ' shows the unhandled exception.
                                                   AnswerMessage("ERREUR")
                                                   ' Mono keeps the handlers of this process's earlier runs, each ending its loop: only this run's may stay.
                                                   GetType(Application).GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Single(Function(f) f.FieldType Is GetType(Threading.ThreadExceptionEventHandler)).SetValue(Nothing, Nothing)
                                               End Sub)
        ' Run's result isn't checked here; the log must hold both the exception type and its
        ' message.
        Assert.Contains("InvalidOperationException: panne de test", LogText())
    End Sub
End Class
