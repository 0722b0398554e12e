Imports CCalnovel.Extensions
Imports CCalnovel.Objets.Core
Imports CCalnovel.Winforms.KryptonToolkit.Forms
Imports Lordaren.Elevage.Objets.MajIC

Namespace Global.Lordaren.Elevage.Winforms.KryptonToolkit.Forms.MajIC
    ''' <summary>Shows an element; in admin mode its label can be changed and saved.</summary>
    Public Class MajElement
        Inherits BaseForm

        Private ReadOnly _Position As New Label With {.Left = 12, .Top = 12, .AutoSize = True}
        Private ReadOnly _Libelle As New TextBox With {.Name = "txtLibelle", .Left = 12, .Top = 40, .Width = 260}
        Private ReadOnly _Enregistrer As New Button With {.Name = "btnEnregistrer", .Text = "Enregistrer", .Left = 116, .Top = 72, .Width = 75}
        ''' <summary>
        ''' When the form is shown modally, this button and Escape (through CancelButton) set
        ''' DialogResult to Cancel, which closes the form.
        ''' </summary>
        Private ReadOnly _Fermer As New Button With {.Text = "Fermer", .Left = 197, .Top = 72, .Width = 75, .DialogResult = DialogResult.Cancel}
        Private _Element As Element

        ''' <summary>
        ''' Raised only after a successful save, always with Modification and the edited element.
        ''' </summary>
        Public Event ElementUpdated As EventHandler(Of ElementUpdatedEventArgs)

        Public Sub New(services As IServiceProvider)
            MyBase.New(services)
            Text = "Elément"
            ClientSize = New Size(284, 107)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            CancelButton = _Fermer
            Controls.AddRange({_Position, _Libelle, _Enregistrer, _Fermer})
            AddHandler _Enregistrer.Click, AddressOf Enregistrer_Click
        End Sub

        ''' <summary>Set before LoadElement: only an administrator may change the label.</summary>
        Public Property ModeAdmin As Boolean

        Public Sub LoadElement(element As Element, mode As ModeMajObjet)
            _Element = element
            _Position.Text = "{0} - colonne {1}, ligne {2}".ToFormatInvariant(element.TypePanel, element.NumColonne, element.NumLigne)
            _Libelle.Text = element.Libelle
            ' ModeAdmin is read only here, so changing it later has no effect until LoadElement is
            ' called again.
            _Libelle.ReadOnly = Not ModeAdmin
            _Enregistrer.Enabled = ModeAdmin
        End Sub

        Private Sub Enregistrer_Click(sender As Object, e As EventArgs)
            ' This changes the very element the caller passed in, so the caller's reference sees
            ' the new label even before the event. If the save throws, the event is not raised and
            ' the form stays open.
            _Element.Libelle = _Libelle.Text
            _Element.SaveToDatabase()
            RaiseEvent ElementUpdated(Me, New ElementUpdatedEventArgs(ActionRealiseSurObjet.Modification, _Element))
            Close()
        End Sub
    End Class
End Namespace
