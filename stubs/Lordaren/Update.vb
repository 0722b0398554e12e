' Stand-in for the company library Lordaren.Core.Update: a MajIC_Update.zip newer than the running
' program is offered; accepted, it is unpacked over the program's folder.
Imports System.IO.Abstractions
Imports System.IO.Compression
Imports CCalnovel.UI.Core
Imports CCalnovel.Update
Imports Lordaren.Progs.Objets.Security

Namespace Lordaren.Core.Update
    Public Class LordarenUpdateChecker
        Inherits BaseUpdateChecker

        Private ReadOnly _ProgName As String
        Private ReadOnly _ProgDirectory As IDirectoryInfo

        Public Sub New(progName As String, progDirectory As IDirectoryInfo, owner As IWin32Window, contexte As ContexteExecution)
            _ProgName = progName
            _ProgDirectory = progDirectory
        End Sub

        Public Overrides Function Check(zipFile As IFileInfo) As UpdateCheckerAction
            Dim programFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _ProgName & ".exe")
            If Not zipFile.Exists OrElse zipFile.LastWriteTimeUtc <= File.GetLastWriteTimeUtc(programFile) Then Return UpdateCheckerAction.Continue
            If Not UserMessage.MessageQuestion("MISE A JOUR", String.Format("Une nouvelle version de {0} est disponible dans {1}.{2}L'installer maintenant ?", _ProgName, _ProgDirectory.FullName, Environment.NewLine)) Then Return UpdateCheckerAction.Continue
            Using archive = Compression.ZipFile.OpenRead(zipFile.FullName)
                For Each entry In archive.Entries.Where(Function(e) e.Name <> String.Empty)
                    Dim target = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, True)
                Next
            End Using
            Return UpdateCheckerAction.Abort
        End Function
    End Class
End Namespace
