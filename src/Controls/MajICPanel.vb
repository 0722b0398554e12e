Imports CCalnovel.Extensions
Imports Lordaren.Elevage.Objets.MajIC

Namespace Global.Lordaren.Elevage.Winforms.KryptonToolkit.Controls.MajIC
    ''' <summary>
    ''' A cell of the grid: the element's label with a check box (FICHIER) or as a title (TITRE), then
    ''' the chosen information of the programme shown (none without a programme).
    ''' </summary>
    Public Class MajICPanel
        Inherits UserControl

        ''' <summary>
        ''' Shown only for FICHIER elements, where the label becomes the check box text. Afficher
        ''' keeps exactly one of this and _Titre visible.
        ''' </summary>
        Private ReadOnly _Check As New CheckBox With {.Dock = DockStyle.Fill, .AutoEllipsis = True}
        ''' <summary>
        ''' The bold font is built from the control's Font as it stands when the fields are
        ''' initialised, so a later change to the panel's Font does not reach this title.
        ''' </summary>
        Private ReadOnly _Titre As New Label With {.Dock = DockStyle.Fill, .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font(Font, FontStyle.Bold)}
        ''' <summary>
        ''' WinForms docks controls from the last added to the first, so this label, added last,
        ''' takes the right edge at its text width first. The fill-docked check box or title then
        ''' gets the rest, and AutoEllipsis shortens it there.
        ''' </summary>
        Private ReadOnly _Info As New Label With {.Dock = DockStyle.Right, .AutoSize = True, .TextAlign = ContentAlignment.MiddleRight}
        Private _CurrentElement As Element
        Private _ProgrammeAffiche As RefProgramme
        Private _InfoAffichee As TypeInfoAffiche

        ''' <summary>
        ''' The name carries both positions, so (2, 5) gives "MajICPanel_2_5". Every child covers
        ''' part of the cell, so each child's MouseDown is routed back to the panel.
        ''' </summary>
        Public Sub New(numColonne As Byte, numLigne As Byte)
            Name = "MajICPanel_{0}_{1}".ToFormatInvariant(numColonne, numLigne)
            Size = New Size(137, 22)
            Controls.AddRange({_Check, _Titre, _Info})
            For Each child As Control In Controls
                AddHandler child.MouseDown, AddressOf Child_MouseDown
            Next
        End Sub

        ''' <summary>
        ''' Afficher reads _CurrentElement without a null check, so this must be set before
        ''' ProgrammeAffiche or InfoAffichee. Otherwise those setters throw.
        ''' </summary>
        Public Property CurrentElement As Element
            Get
                Return _CurrentElement
            End Get
            Set(value As Element)
                _CurrentElement = value
                Afficher()
            End Set
        End Property

        ''' <summary>
        ''' Nothing is allowed here: Afficher then passes a null id, and Element.Info returns an
        ''' empty string.
        ''' </summary>
        Public Property ProgrammeAffiche As RefProgramme
            Get
                Return _ProgrammeAffiche
            End Get
            Set(value As RefProgramme)
                _ProgrammeAffiche = value
                Afficher()
            End Set
        End Property

        ''' <summary>
        ''' The enum value picks the info column in Element.Info, so only its three defined values
        ''' are valid.
        ''' </summary>
        Public Property InfoAffichee As TypeInfoAffiche
            Get
                Return _InfoAffichee
            End Get
            Set(value As TypeInfoAffiche)
                _InfoAffichee = value
                Afficher()
            End Set
        End Property

        Public Sub SetCheckBoxEnable(enable As Boolean)
            _Check.Enabled = enable
        End Sub

        Public Sub SetCheckBoxChecked(check As Boolean)
            _Check.Checked = check
        End Sub

        ''' <summary>Shows a fresh, unsaved file element (the admin strip's template).</summary>
        Public Sub ResetToFichier()
            ' IdElement stays 0, so a later Save inserts a new row instead of updating one.
            CurrentElement = New Element With {.TypePanel = TypePanel.FICHIER, .Libelle = "Fichier"}
        End Sub

        ''' <summary>Shows a fresh, unsaved title element (the admin strip's template).</summary>
        Public Sub ResetToTitre()
            CurrentElement = New Element With {.TypePanel = TypePanel.TITRE, .Libelle = "Titre"}
        End Sub

        ''' <summary>
        ''' This refetches by IdElement through Element.Load, which uses Single. It throws when no
        ''' row matches, for example for an unsaved element with id 0. The setter then redraws the
        ''' panel.
        ''' </summary>
        Public Sub ReloadElement()
            CurrentElement = Element.Load(_CurrentElement.IdElement)
        End Sub

        Public Sub Save()
            ' Whether this deletes, inserts or updates depends on the element's own state, as
            ' decided in SaveToDatabase.
            _CurrentElement.SaveToDatabase()
        End Sub

        Private Sub Afficher()
            _Check.Visible = _CurrentElement.TypePanel = TypePanel.FICHIER
            _Titre.Visible = Not _Check.Visible
            _Check.Text = _CurrentElement.Libelle
            _Titre.Text = _CurrentElement.Libelle
            ' The info label refreshes on every property change, so switching programme or info
            ' type redraws the cell without reloading from the database.
            _Info.Text = _CurrentElement.Info(_ProgrammeAffiche?.IdProgramme, _InfoAffichee)
        End Sub

        ''' <summary>The children cover the cell: their presses are the cell's, a second one its double-click.</summary>
        Private Sub Child_MouseDown(sender As Object, e As MouseEventArgs)
            ' The child's event arguments are passed on unchanged, so e.Location is relative to
            ' the child, not to the panel.
            If e.Clicks = 2 Then OnDoubleClick(e) Else OnMouseDown(e)
        End Sub
    End Class
End Namespace
