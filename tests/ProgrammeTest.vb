Imports System.Reflection
Imports System.Threading
Imports Lordaren.Data
Imports Lordaren.Progs.MajIC.ClientWinforms
Imports Lordaren.Progs.Objets.Security

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program as it starts, on a thread of its own, and acts on its windows from a timer of
''' that thread while they are shown.
''' </summary>
Public MustInherit Class ProgrammeTest
    Protected Shared ReadOnly BaseDirectory As String = AppDomain.CurrentDomain.BaseDirectory

    Protected Sub New()
        LordarenSqlServerWorker.Contexte = ContexteExecutionBuilder.GetContexte(SiteExecProg.ARSOE, ModeExecProg.PRODUCTION, True, False)
        Sql("TRUNCATE majic_element, majic_element_info, ref_programme RESTART IDENTITY CASCADE;" & File.ReadAllText(Path.Combine(BaseDirectory, "Elevage.sample.sql")))
        File.Delete(CCalnovel.Common.MessageLogger.LogFile)
    End Sub

    Protected Shared Function Sql(text As String, ParamArray parameters As Object()) As Object
        Return New NewLordarenDataWorker("Elevage").ExecuteScalar(text, parameters)
    End Function

    Protected Shared Function Rights(text As String, ParamArray parameters As Object()) As Object
        Return New NewLordarenDataWorker(NewLordarenDataWorker.RightsDatabase).ExecuteScalar(text, parameters)
    End Function

    Protected Shared Function LogText() As String
        Return If(File.Exists(CCalnovel.Common.MessageLogger.LogFile), File.ReadAllText(CCalnovel.Common.MessageLogger.LogFile), String.Empty)
    End Function

    ''' <summary>Once a visible form of type T (and, when given, of that caption) is shown, runs the action on it.</summary>
    Protected Shared Sub WhenShown(Of T As Form)(action As Action(Of T), Optional caption As String = Nothing, Optional interval As Integer = 50)
        Dim timer As New Windows.Forms.Timer With {.Interval = interval}
        AddHandler timer.Tick, Sub()
                                   Dim form = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso (caption Is Nothing OrElse f.Text = caption))
                                   If form Is Nothing Then Return
                                   timer.Dispose()
                                   action(form)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Closes the message box of that caption once shown.</summary>
    Protected Shared Sub AnswerMessage(caption As String, Optional answer As DialogResult = DialogResult.OK)
        WhenShown(Of Form)(Sub(f)
                               f.DialogResult = answer
                               f.Close()
                           End Sub, caption)
    End Sub

    ''' <summary>Runs the startup sequence; while the main window is shown, runs the action on it, then closes it.</summary>
    Protected Shared Function Run(Optional action As Action(Of FenetrePrincipale) = Nothing, Optional mode As ModeExecProg = ModeExecProg.PRODUCTION, Optional runningWithAppTesteur As Boolean = True, Optional prepare As Action = Nothing) As Boolean
        Dim shown As Boolean
        Dim failure As Exception = Nothing
        Dim thread As New Thread(Sub()
                                     prepare?.Invoke()
                                     If action IsNot Nothing Then WhenShown(Of FenetrePrincipale)(Sub(w)
                                                                         shown = True
                                                                         Try
                                                                             action(w)
                                                                         Catch ex As Exception
                                                                             failure = ex
                                                                         End Try
                                                                         w.Close()
                                                                     End Sub)
                                     Try
                                         Call New Programme("MajIC", runningWithAppTesteur, False, Not runningWithAppTesteur, SiteExecProg.ARSOE, mode, Nothing).Run()
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Assert.True(thread.Join(60000), "the program did not end")
        If failure IsNot Nothing Then Throw New TargetInvocationException(failure)
        Return shown
    End Function

    ''' <summary>Lets the window manager carry out a change of window state.</summary>
    Protected Shared Sub Settle()
        For i = 1 To 40
            Application.DoEvents()
            Thread.Sleep(50)
        Next
    End Sub

    ''' <summary>Calls a protected or private method, as the control itself does on an event.</summary>
    Protected Shared Function Raise(target As Object, methodName As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, args.Select(Function(a) a.GetType()).ToArray(), Nothing).Invoke(target, args)
    End Function

    ''' <summary>Runs the body with the stand-in settings file changed, then puts it back.</summary>
    Protected Shared Sub WithSettings(change As Func(Of String, String), body As Action)
        Dim settings = Path.Combine(BaseDirectory, ContexteExecutionBuilder.SettingsFileName)
        Dim original = File.ReadAllText(settings)
        File.WriteAllText(settings, change(original))
        Try
            body()
        Finally
            File.WriteAllText(settings, original)
        End Try
    End Sub
End Class
