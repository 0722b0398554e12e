Imports CCalnovel.Extensions
Imports CCalnovel.Winforms.KryptonToolkit.Forms
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.MajIC

Namespace Global.Lordaren.Elevage.Winforms.KryptonToolkit.Forms.MajIC
    ''' <summary>Runs a .sql file chosen by the user on the Elevage database and tells how it went.</summary>
    Public Class ProcessSqlFile
        Inherits BaseForm

        Private ReadOnly _Fichier As New TextBox With {.Name = "txtFichier", .Left = 12, .Top = 12, .Width = 300}
        Private ReadOnly _Choisir As New Button With {.Text = "...", .Left = 318, .Top = 11, .Width = 30}
        Private ReadOnly _Executer As New Button With {.Name = "btnExecuter", .Text = "Exécuter", .Left = 273, .Top = 40, .Width = 75}
        ''' <summary>
        ''' The label keeps a fixed 336 by 40 size, so long error messages wrap inside it and any
        ''' overflow is cut off.
        ''' </summary>
        Private ReadOnly _Resultat As New Label With {.Name = "lblResultat", .Left = 12, .Top = 70, .Size = New Size(336, 40)}

        Public Sub New(services As IServiceProvider)
            MyBase.New(services)
            Text = "Traiter un fichier SQL"
            ClientSize = New Size(360, 115)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            Controls.AddRange({_Fichier, _Choisir, _Executer, _Resultat})
            AddHandler _Choisir.Click, AddressOf Choisir_Click
            AddHandler _Executer.Click, AddressOf Executer_Click
        End Sub

        Private Sub Choisir_Click(sender As Object, e As EventArgs)
            Using dialog As New OpenFileDialog With {.Filter = "Fichiers SQL (*.sql)|*.sql"}
                ' Only OK replaces the path; cancelling keeps whatever path was typed or chosen
                ' before.
                If dialog.ShowDialog(Me) = DialogResult.OK Then _Fichier.Text = dialog.FileName
            End Using
        End Sub

        Private Sub Executer_Click(sender As Object, e As EventArgs)
            Try
                ' The whole file is sent as one command, and the count is whatever the worker
                ' returns for it.
                Dim count = New NewLordarenDataWorker(Element.Database).ExecuteNonQuery(IO.File.ReadAllText(_Fichier.Text))
                _Resultat.Text = "Fichier exécuté : {0} ligne(s) affectée(s).".ToFormatInvariant(count)
            Catch ex As Exception
                ' Any failure, such as an empty or missing path or an SQL error, is shown here and
                ' the form stays open for another try.
                _Resultat.Text = "Erreur : " & ex.Message
            End Try
        End Sub
    End Class
End Namespace
