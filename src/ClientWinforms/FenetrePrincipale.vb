' Builds and runs the main window of a table-update tool. On load it sets the title, the user and
' database status labels, and the programme and display combos. It then lays out a fixed grid of
' named cell panels, placing one MajICPanel per stored Element in the cell that matches its column
' and line. An admin palette sits below the grid: its first two cells hold Fichier and Titre
' templates and its third is a deletion zone. In admin mode, drag and drop passes the source
' cell's name as text, which lets the drop handlers create, move or delete elements and save them.
' The _BMajRunning flag blocks closing while an update pass has the controls locked.
Imports CCalnovel.Common
Imports CCalnovel.Common.MessageLogger
Imports CCalnovel.Config.ApplicationContext
Imports CCalnovel.Config.ProgramInfo
Imports Lordaren.Elevage.Winforms.Core
Imports Lordaren.Elevage.Winforms.KryptonToolkit.Controls.MajIC
Imports Lordaren.Elevage.Winforms.KryptonToolkit.Forms.MajIC
Imports Lordaren.Progs.Objets.Security

Imports CCalnovel.Config
Imports Lordaren.Apps.GestIpg
Imports Lordaren.Authentication.Entities
Imports Lordaren.Elevage.Objets.MajIC
Imports CCalnovel.Domain.Authorization
Imports CCalnovel.Extensions
Imports CCalnovel.Objets.Core
Imports CCalnovel.UI.Core
Imports CCalnovel.UI.Specialized
Imports CCalnovel.Winforms.Core
Imports Microsoft.Extensions.DependencyInjection
Imports CCalnovel.Winforms.KryptonToolkit.Forms


Namespace ClientWinforms
    Public NotInheritable Class FenetrePrincipale :Inherits BaseForm
#Region "Mise en forme"
        ''' <summary>
        ''' Used both as the row count of the main grid and as the pixel height of each cell panel
        ''' in BuildPanels.
        ''' </summary>
        Private Const _NB_LIGNES_PANEL As Integer = 22
        Private Const _NB_COLONNES_PANEL As Integer = 6
#End Region

#Region "Déclaration de membres internes"
        ''' <summary>
        ''' Set for the whole of Btn_MAJ_Click; For_FormClosing reads it to refuse closing while an
        ''' update pass is running.
        ''' </summary>
        Private _BMajRunning As Boolean
        ''' <summary>
        ''' Outer scrolling panel that holds the grid cells; every cell is a direct child and holds
        ''' at most one MajICPanel.
        ''' </summary>
        Private _CtlMainPanel As Panel
        ''' <summary>
        ''' Admin palette below the main grid, shown only while Ck_ModeAdmin is checked.
        ''' </summary>
        Private _CtlAdminPanel As Panel
#End Region

#Region "Constructeur"

        Public Sub New(services As IServiceProvider)
            MyBase.New(services)
            InitializeComponent()
            ' Skips the refresh when the form is hosted in the designer, where the runtime
            ' services are not set up.
            If Not Me.IsDesignerHosted Then
                Me.Refresh()
            End If
        End Sub

#End Region

#Region "Handlers"

#Region "Handlers du userControl"

#Region "Formulaire"

        ''' <summary>
        ''' L'objectif est de Charger le formulaire
        ''' </summary>
        ''' <param name="sender">L'objet à l'origine de l'évènement</param>
        ''' <param name="e">Paramètres de l'évènement.</param>
        ''' <remarks>
        ''' Date de création : 03/03/2011
        ''' </remarks>        
        Private Sub For_Load(sender As Object, e As EventArgs) Handles _
                   MyBase.Load

            ' The form uses its own status labels (LblStatut_*, lblStatus) rather than the base
            ' form's status strip.
            Me.ShowStatusStrip = False

            Dim oProgInfo As ProgramInfo
            Dim sTitre As String
            Dim sModePreProd As String
            ' The execution context is read from application context storage under the
            ' "MAJIC_CONTEXT" key and cast directly, so a missing or differently typed value fails
            ' here.
            Dim oContexte As ContexteExecution = DirectCast(GetContextValue("MAJIC_CONTEXT"), ContexteExecution)
            
            Logger(LogMode.Step_in_Form, "Initialisation de FenetrePrincipale")

            '===================================
            ' Initialisation des informations de programme
            '===================================
            oProgInfo = New ProgramInfo
            sModePreProd = String.Empty
            ' The pre-production tag goes into the {1} slot of the title and is left empty in
            ' other modes, so only pre-production windows show it.
            If oContexte.Mode = ModeExecProg.PRE_PRODUCTION Then sModePreProd = "[PRE-PRODUCTION]"
            sTitre = "MAJ IC - Mise à jour des tables à partir de l'Infocentre ARSOE" _
                        & " - v. {0} {1} ({2})".ToFormatInvariant(oProgInfo.ExeSemanticVersion, sModePreProd, oProgInfo.ArchitectureName)
            Me.Text = sTitre
            Logger(LogMode.Info, sTitre)

            '=================================
            ' Initialisation du panel d'info user
            '=================================            
            Me.LblStatut_NomUtilisateur.Image = Me.cmpUserInfo.UserIcon.ToBitmap()
            Me.LblStatut_NomUtilisateur.Text = Me.cmpUserInfo.UserName

            ' GetRequiredService throws if no GestIpgRuntimeSettings is registered, so the
            ' settings object is present from here on.
            Dim oGestIpgContext As GestIpgRuntimeSettings = Me.Services.GetRequiredService(Of GestIpgRuntimeSettings)
            Dim oUser As User = oGestIpgContext.User

            ' Shows the full server name when one is configured; otherwise a fixed dash
            ' placeholder keeps the label non-empty.
            If (oGestIpgContext IsNot Nothing) AndAlso (oGestIpgContext.DatabaseServer IsNot Nothing) Then
                Me.LblStatut_NewBaseDeDonnee.Text = " " + oGestIpgContext.DatabaseServer.ServerFullName
            Else
                Me.LblStatut_NewBaseDeDonnee.Text = " ---.---.----.---"
            End If

            '=================================
            ' Création du panneau
            '=================================
            BuildForm()

            '=================================
            ' Initialisation des combos
            '=================================
            Dim liste As New StringComboItemCollection()
            ' Each programme is added under its IdProgramme as key with the RefProgramme itself
            ' attached, which is what cmbProgramme.SelectedModel later returns.
            For Each progElement In RefProgrammeCollection.Load
                liste.Add(progElement.IdProgramme, progElement.Description, progElement)
            Next
            Me.cmbProgramme.Initialize(liste)

            ' The collection initializer calls the two-argument Add overload declared at the
            ' bottom of this class for each pair.
            Dim listeAffichage As New TypeInfoAfficheComboItemCollection() From {
                 {TypeInfoAffiche.Maj, "Date de dernière MAJ"},
                 {TypeInfoAffiche.Duree, "Temps de chargement"},
                 {TypeInfoAffiche.NbRecord, "Nb enregistrements"}
            }

            Me.cmbInfoAffiche.Initialize(listeAffichage)

            '=================================
            ' Initialisation du TaskIcon
            '=================================
            Me.TaskIcon.Text = "MAJ_IC"
            Me.TaskIcon.Icon = My.Resources.majic_main

            '=================================
            ' Gestion des droits d'accès
            '=================================
            Me.btnGestionUsers.Enabled = oUser.IsClaudeCalnovel
            Me.btnGestionProfils.Enabled = oUser.IsClaudeCalnovel
            Me.btnSyncTypeDroits.Enabled = False

            ' Admin mode is available if the user holds execution permission on "MODE_ADMIN" or
            ' has the same user flag used for the buttons above.
            Me.Ck_ModeAdmin.Enabled = oGestIpgContext.IsGranted("MODE_ADMIN", TypePermission.Execution) Or oUser.IsClaudeCalnovel

            Me.btnProccessSqlFile.Enabled = False

            '=================================
            ' Initialisation des boutons de mise à jour
            '=================================
            Me.Btn_MAJ.Enabled = False
        End Sub


        ''' <summary>
        ''' Refuses to close in two cases: while an update pass is marked running, and when Windows
        ''' gives no close reason. Otherwise it logs the close and hides the tray icon so it does
        ''' not remain after exit.
        ''' </summary>
        Private Sub For_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
            If _BMajRunning Then
                e.Cancel = True
                Return
            End If

            If e.CloseReason = CloseReason.None Then
                e.Cancel = True
                Return
            End If

            Logger(LogMode.Step_in_Form, "Fermeture de FenetrePrincipale")
            Me.TaskIcon.Visible = False
        End Sub

        ''' <summary>
        ''' Minimizing hides the window entirely, so it leaves the taskbar;
        ''' TaskIcon_MouseDoubleClick brings it back.
        ''' </summary>
        Private Sub FenetrePrincipale_Move(sender As Object, e As System.EventArgs) Handles Me.Move
            If Me.WindowState = FormWindowState.Minimized Then
                Me.Hide()
            End If
        End Sub

#End Region

#Region "Menus"

        Private Sub btnProccessSqlFile_Click(sender As Object, e As EventArgs) Handles btnProccessSqlFile.Click
            ' The dialog comes from the service container and is disposed by the Using block when
            ' it closes.
            Using processSqlFileDialog = Me.Services.GetRequiredService(Of ProcessSqlFile)()
                processSqlFileDialog.ShowDialog(InitialFormPosition.MouseLocation, Me)
            End Using
        End Sub

#End Region

#Region "Boutons"
        ''' <summary>
        ''' L'objectif est de lancer la mise à jour des tables.
        ''' </summary>
        ''' <param name="sender">L'objet à l'origine de l'évènement</param>
        ''' <param name="e">Paramètres de l'évènement.</param>
        ''' <remarks>
        ''' Date de création : 03/03/2011
        ''' </remarks>
        Private Sub Btn_MAJ_Click(sender As Object, e As EventArgs) Handles Btn_MAJ.Click
            ' Both loop variables are typed, so For Each casts every control it visits: the outer
            ' loop expects each child of the main panel to be a Panel and the inner loop expects
            ' each child to be a MajICPanel.
            Dim myMainPanel As Panel
            Dim myPanel As MajICPanel

            ' Set before any control is locked, so closing is refused for the whole pass; it is
            ' cleared only at the very end.
            _BMajRunning = True
            Logger(LogMode.Function_start, "TRAITEMENT DE MISE A JOUR DES TABLES")

            '=================================
            ' Activation du panel d'info et de la fenêtre
            ' en mode Traitement
            '=================================
            Btn_MAJ.Enabled = False
            ' Every input that could change the selection, the display or the layout is locked for
            ' the duration of the pass.
            multiSel_Elements.Enabled = False
            Btn_Quitter.Enabled = False
            ' Admin mode is given back after the update only if the user's rights had enabled it.
            Dim bModeAdminEnabled As Boolean = Ck_ModeAdmin.Enabled
            Ck_ModeAdmin.Enabled = False
            cmbProgramme.ListeEnabled = False
            cmbInfoAffiche.ListeEnabled = False

            '=================================
            ' On dans toutes nos fenêtres l'ensemble de nos checkbox
            ' est inactivé
            '=================================
            For Each myMainPanel In _CtlMainPanel.Controls

                For Each myPanel In myMainPanel.Controls
                    myPanel?.SetCheckBoxEnable(False)
                Next
            Next

            '=================================
            ' Le Task Icon passe en mode MAJ_IC est en user
            '=================================
            TaskIcon.Icon = My.Resources.majic_updating
            ' Switches the tray icon and the status label to a busy look; DoEvents below lets the
            ' label repaint before the method continues on the UI thread.
            lblStatus.Image = ImgList.Images.Item("DatabaseWorking")
            lblStatus.Text = " Démarrage de la mise à jour ..."
            Application.DoEvents()

            '=================================
            ' On réactive dans toutes nos fenêtres l'ensemble de nos checkbox
            '=================================
            TaskIcon.Icon = My.Resources.majic_main
            lblStatus.Image = Nothing
            lblStatus.Text = String.Empty
            Application.DoEvents()

            ' Here each child goes through TryCast, so anything that is not a MajICPanel is
            ' skipped by the ?. call.
            For Each myMainPanel In _CtlMainPanel.Controls

                For Each element As Control In myMainPanel.Controls
                    TryCast(element, MajICPanel)?.SetCheckBoxEnable(True)
                Next
            Next

            '=================================
            ' Activation du panel d'info et de la fenêtre
            ' en mode Traitement
            '=================================
            Btn_MAJ.Enabled = True
            multiSel_Elements.Enabled = True
            Btn_Quitter.Enabled = True
            ' Restores the value captured before locking rather than forcing True.
            Ck_ModeAdmin.Enabled = bModeAdminEnabled
            cmbProgramme.ListeEnabled = True
            cmbInfoAffiche.ListeEnabled = True

            _BMajRunning = False

        End Sub


        Private Sub btnGestionUsers_Click(sender As Object, e As EventArgs) Handles btnGestionUsers.Click
        End Sub

        Private Sub btnGestionProfils_Click(sender As Object, e As EventArgs) Handles btnGestionProfils.Click
        End Sub

        Private Sub btnSyncTypeDroits_Click(sender As Object, e As EventArgs) Handles btnSyncTypeDroits.Click
        End Sub

        ''' <summary>
        ''' Goes through FormClosing, so the close is still refused while _BMajRunning is set.
        ''' </summary>
        Private Sub Btn_Quitter_Click(sender As Object, e As EventArgs) Handles Btn_Quitter.Click
            Me.Close()
        End Sub

#End Region

#End Region

#End Region

#Region "Construction et Remplissage du panneau des éléments"

        ''' <summary>
        ''' L'objectif de cette méthode est de construire le panneau des éléments
        ''' </summary>
        ''' <remarks>
        ''' Date de création : 10/02/2012
        ''' </remarks>
        ''' 
        Private Sub BuildForm()
            ' Déclaration des variables locales
            Dim elem As Element

            '=================================
            ' Création du panneau
            '=================================
            Logger(LogMode.Step_in_Form, "Construction de PRINC")

            ' Fixed 920x560 box with scrolling enabled, in case the grid cells go beyond the
            ' visible area.
            _CtlMainPanel = New Panel()
            With _CtlMainPanel
                .Name = "PanelBox_Main"
                .Top = 35
                .Left = 7
                .Height = 560
                .Width = 920
                .AutoScroll = True
                .BackColor = Color.FromArgb(240, 240, 240)
                .BorderStyle = BorderStyle.Fixed3D
            End With
            Me.Controls.Add(_CtlMainPanel)

            '=================================
            ' Remplissage du panel
            '=================================
            Me.BuildPanels(_CtlMainPanel, _NB_LIGNES_PANEL, _NB_COLONNES_PANEL)
            ' Must run after _CtlMainPanel exists: it takes its Top from the main panel's height,
            ' and BuildPanels compares panel names with _CtlMainPanel.Name.
            Me.BuildAdminPanels(_CtlMainPanel)
            '=================================
            ' Remplissage des Updaters
            '=================================
            Me.multiSel_Elements.LinkedElementsCount = 0

            ' Each stored Element is placed in the cell named after its NumColonne and NumLigne;
            ' the cell must exist in the 6x22 grid for the lookup in CreationControle to return a
            ' panel.
            For Each elem In ElementCollection.Load()
                Me.CreationControle(_CtlMainPanel, elem)
                Me.multiSel_Elements.LinkedElementsCount += 1
            Next elem

            ' The form is sized from the main panel: with the 560x920 panel it becomes 752 high
            ' and 950 wide, leaving room for the admin palette and controls around it.
            Me.Height = _CtlMainPanel.Height + 192
            Me.Width = _CtlMainPanel.Width + 30
        End Sub

        ''' <summary>
        ''' Cette méthode permet de créer un contrôle sur une Panel
        ''' </summary>
        ''' <param name="ParentPanel"></param>
        ''' <param name="Elt"></param>
        ''' <remarks>
        ''' Date de création : 10/02/2012
        ''' </remarks>
        ''' 
        Private Sub CreationControle(ByRef ParentPanel As Panel, Elt As Element)
            Dim HostPanel As Panel
            Dim myUC As MajICPanel


            '=================================
            ' Récupération du Panel hôte
            '=================================
            HostPanel = CType(ParentPanel.Controls(ParentPanel.Name & "_" & Elt.NumColonne.ToNumberString & "_" & Elt.NumLigne.ToNumberString), Panel)

            '=================================
            ' Création du bouton
            '=================================
            myUC = New MajICPanel(Elt.NumColonne, Elt.NumLigne)
            myUC.CurrentElement = Elt

            '=================================
            ' Ajout de l'élément au Panel
            '=================================
            HostPanel.Controls.Add(myUC)

            AddHandler myUC.MouseDown, AddressOf Element_MouseDown
            AddHandler myUC.DoubleClick, AddressOf Element_DoubleClick
        End Sub

        ''' <summary>
        ''' Pushes the programme and the kind of information selected in the two combos to every
        ''' MajICPanel in the grid, so all cells show the same view; it runs each time either combo
        ''' changes.
        ''' </summary>
        Private Sub MajPanels()

            Dim myMainPanel As Control
            Dim myPanel As MajICPanel
            Dim oProgAffiche As RefProgramme = DirectCast(Me.cmbProgramme.SelectedModel, RefProgramme)
            ' The combo's SelectedValue is converted to the enum, so the selected item must carry
            ' a TypeInfoAffiche key.
            Dim oInfoAffiche As TypeInfoAffiche = CType(Me.cmbInfoAffiche.SelectedValue, TypeInfoAffiche)

            ' Finds the main panel by its name "PanelBox_Main" instead of the field; the type
            ' checks skip any child that is not a Panel or a MajICPanel.
            For Each myMainPanel In Me.Controls("PanelBox_Main").Controls
                If TypeOf myMainPanel Is Panel Then
                    For Each Elem In myMainPanel.Controls
                        If TypeOf Elem Is MajICPanel Then
                            myPanel = CType(Elem, MajICPanel)
                            myPanel.ProgrammeAffiche = oProgAffiche
                            myPanel.InfoAffichee = oInfoAffiche
                        End If
                    Next
                End If
            Next

        End Sub

        ''' <summary>
        ''' Creates the hidden admin palette: a 1x3 row of cells just under the main panel. Cell 1
        ''' holds a Fichier template, cell 2 a Titre template, and cell 3 a red deletion label.
        ''' BuildPanels wires Delete_* handlers to cell 3 and Element_* handlers to the others.
        ''' </summary>
        Private Sub BuildAdminPanels(mainPanel As Panel)

            Dim HostPanel As Panel
            Dim myUC As MajICPanel
            Dim myLabel As Label

            '=================================
            ' Création du panneau
            '=================================
            _CtlAdminPanel = New Panel()
            With Me._CtlAdminPanel
                .Name = "PanelBox_Admin"
                ' Placed 50 pixels below the main panel's top edge offset; with the 560-pixel main
                ' panel that is Top = 610.
                .Top = 50 + mainPanel.Height
                .Left = 7
                .Height = 30
                .Width = 470
                .AutoScroll = False
                .BackColor = Color.FromArgb(240, 240, 240)
                .BorderStyle = BorderStyle.Fixed3D
                .Visible = False
            End With
            Controls.Add(_CtlAdminPanel)

            '=================================
            ' Remplissage du panel
            '=================================
            BuildPanels(_CtlAdminPanel, 1, 3)

            '===============================
            'Bouton Fichier
            '===============================
            HostPanel = DirectCast(_CtlAdminPanel.Controls(_CtlAdminPanel.Name & "_1_1"), Panel)
            ' The templates get only a MouseDown handler: they can be dragged but not opened by
            ' double-click.
            myUC = New MajICPanel(1, 1)
            myUC.ResetToFichier()
            AddHandler myUC.MouseDown, AddressOf Element_MouseDown
            HostPanel.Controls.Add(myUC)


            '===============================
            'Bouton Titre
            '===============================

            HostPanel = DirectCast(_CtlAdminPanel.Controls(_CtlAdminPanel.Name & "_2_1"), Panel)
            myUC = New MajICPanel(2, 1)
            myUC.ResetToTitre()
            AddHandler myUC.MouseDown, AddressOf Element_MouseDown
            HostPanel.Controls.Add(myUC)

            '===============================
            'Bouton de Suppression
            '===============================
            HostPanel = DirectCast(_CtlAdminPanel.Controls(_CtlAdminPanel.Name & "_3_1"), Panel)

            myLabel = New Label()
            ' Delete_DragOver, Delete_DragLeave and Delete_DragDrop look up this label by the name
            ' "Lbl_Suppression", so the name must not change.
            myLabel.Name = "Lbl_Suppression"
            myLabel.Text = ">> SUPPRESSION <<"
            myLabel.TextAlign = ContentAlignment.MiddleCenter
            myLabel.ForeColor = Color.Red
            myLabel.Font = New Font(myLabel.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
            myLabel.Top = 1
            myLabel.Left = 1
            myLabel.Height = 20
            myLabel.Width = 135

            HostPanel.Controls.Add(myLabel)

        End Sub

        ''' <summary>
        ''' Creates maxCol x maxLigne empty cell panels named
        ''' "&lt;parent&gt;_&lt;col&gt;_&lt;line&gt;", each tagged with its coordinates and set to
        ''' accept drops. Coordinates start at 1 and the Byte loop counters limit sizes to 255.
        ''' </summary>
        Private Sub BuildPanels(ByRef ParentPanel As Panel, maxLigne As Byte, maxCol As Byte)
            Dim iLig As Byte
            Dim iCol As Byte
            Dim pInfo As PanelInfo
            Dim myPanel As Panel

            For iCol = 1 To maxCol
                For iLig = 1 To maxLigne
                    '=================================
                    ' Création et paramétrage du panel
                    '=================================
                    pInfo.NumLigne = iLig
                    pInfo.NumColonne = iCol
                    myPanel = New Panel

                    With myPanel
                        .Name = ParentPanel.Name & "_" & iCol.ToNumberString & "_" & iLig.ToNumberString
                        '***********************************************************************
                        ' Calcul des coordonnées du Top-Left sachant que 
                        '   * la première ligne commence à Top = 2 
                        '   * la deuxième ligne commence à Top = 27 
                        '   * la première colonne commence à Left = 2 
                        '   * la deuxième colonne commence à Left = 152 
                        ' Les lignes sont espacées de 25 pixels et les colonnes 
                        '   de 150 pixels
                        '***********************************************************************
                        .Top = (iLig - 1) * 25 + 2
                        .Left = (iCol - 1) * 150 + 2
                        .Height = _NB_LIGNES_PANEL
                        .Width = 137
                        .BorderStyle = BorderStyle.None
                        .AllowDrop = True
                        .Tag = pInfo 'ici on initialise le tag, ce qui sera utile lors du dragNdrop
                    End With

                    '=================================
                    ' Ajout de la configuration de panel
                    ' à la collection de panel
                    '=================================
                    ParentPanel.Controls.Add(myPanel)

                    '=================================
                    ' Ajout d'un handler à chaque PANEL
                    ' créé
                    '=================================
                    If ParentPanel.Name <> _CtlMainPanel.Name And iLig = 1 And iCol = 3 Then
                        AddHandler myPanel.DragEnter, AddressOf Delete_DragEnter
                        AddHandler myPanel.DragOver, AddressOf Delete_DragOver
                        AddHandler myPanel.DragLeave, AddressOf Delete_DragLeave
                        AddHandler myPanel.DragDrop, AddressOf Delete_DragDrop
                    Else
                        AddHandler myPanel.DragEnter, AddressOf Element_DragEnter
                        AddHandler myPanel.DragOver, AddressOf Element_DragOver
                        AddHandler myPanel.DragLeave, AddressOf Element_DragLeave
                        AddHandler myPanel.DragDrop, AddressOf Element_DragDrop
                    End If
                Next
            Next

        End Sub

#End Region

#Region "Construction du panneau des éléments"

        ''' <summary>
        ''' L'objectif de cette fonction est de renvoyer le panel de saisie de l'élément
        ''' </summary>
        ''' <param name="elem">Un élément (programme - date - type elem) </param>
        ''' <returns>Un panel de saisie pour l'element en lui même</returns>
        ''' <remarks>
        ''' Date de création : 06/02/2012
        ''' </remarks>
        Private Function GiveMajIcPanel(elem As Element) As MajICPanel
            Dim sNombouton As String

            ' Must produce the same text as the names built with ToNumberString in BuildPanels,
            ' otherwise the cell lookup fails.
            sNombouton = "{0}_{1}_{2}".ToFormatInvariant(_CtlMainPanel.Name, elem.NumColonne, elem.NumLigne)
            Return TryCast(_CtlMainPanel.Controls(sNombouton).Controls(0), MajICPanel)
        End Function

#End Region

#Region "Handlers de notre Userform"

        ''' <summary>
        ''' Admin mode hides the update button, the multi-select and the programme combo and shows
        ''' the palette; unchecking reverses each of these.
        ''' </summary>
        Private Sub Ck_ModeAdmin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ck_ModeAdmin.CheckedChanged
            multiSel_Elements.Visible = Not Ck_ModeAdmin.Checked
            Btn_MAJ.Visible = Not Ck_ModeAdmin.Checked
            cmbProgramme.Visible = Not Ck_ModeAdmin.Checked
            _CtlAdminPanel.Visible = Ck_ModeAdmin.Checked
        End Sub

        ''' <summary>
        ''' Opens the element editor for a grid element in update mode, passing the current admin
        ''' state, and listens for ElementUpdated while the dialog is open.
        ''' </summary>
        Private Sub Element_DoubleClick(sender As Object, e As EventArgs)
            Dim ucElem As MajICPanel

            ucElem = TryCast(sender, MajICPanel)

            If ucElem Is Nothing Then Return

            Using f = Me.Services.GetRequiredService(Of MajElement)()
                f.ModeAdmin = Me.Ck_ModeAdmin.Checked
                AddHandler f.ElementUpdated, AddressOf Me.fMajElement_ElementUpdated
                f.LoadElement(ucElem.CurrentElement, ModeMajObjet.Update)

                f.ShowDialog(InitialFormPosition.Default, Me)
                f.Dispose()

                ' The handler is removed after the modal dialog returns, so a form served again by
                ' the container does not call this window twice.
                RemoveHandler f.ElementUpdated, AddressOf Me.fMajElement_ElementUpdated
            End Using
            
        End Sub

        ''' <summary>
        ''' Only modifications trigger a refresh; the cell is found from the element's coordinates
        ''' and ?. skips the reload if no panel is found there.
        ''' </summary>
        Private Sub fMajElement_ElementUpdated(sender As Object, e As ElementUpdatedEventArgs)
            Dim myObject As MajICPanel

            If e.Action = ActionRealiseSurObjet.Modification Then
                myObject = GiveMajIcPanel(e.CurrentElement)
                myObject?.ReloadElement()
            End If
        End Sub

        ''' <summary>
        ''' Starts a drag only in admin mode and on a single click, so a double-click still reaches
        ''' Element_DoubleClick. The data is the source cell's name, which the drop handlers use to
        ''' find the source again.
        ''' </summary>
        Private Sub Element_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            Dim myObject As MajICPanel
            Dim myPanel As Panel
            Dim myEffect As System.Windows.Forms.DragDropEffects

            If Ck_ModeAdmin.Checked AndAlso e.Clicks <= 1 Then

                myObject = DirectCast(sender, MajICPanel)
                myPanel = CType(myObject.Parent, Panel)

                'déplacement d'un élément d'un panel à un autre
                If myPanel.Parent.Name = _CtlMainPanel.Name Then
                    myEffect = DragDropEffects.Move
                Else
                    ' Resets the palette template to a fresh Fichier or Titre element before the
                    ' drag, so each copy starts from a blank element of the matching type.
                    If myObject.CurrentElement.TypePanel = TypePanel.FICHIER Then
                        myObject.ResetToFichier()
                    Else
                        myObject.ResetToTitre()
                    End If
                    myEffect = DragDropEffects.Copy
                End If

                myObject.DoDragDrop(myPanel.Name, myEffect)
            End If

            Return
        End Sub

        ''' <summary>
        ''' Accepts a drop only on an empty cell, so a cell never holds two elements; occupied cells
        ''' show the no-drop cursor.
        ''' </summary>
        Private Sub Element_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)
            Dim myPanel As Panel = DirectCast(sender, Panel)

            ' Both Copy and Move are offered, so the drag source's own allowed effect decides
            ' which one the drop performs.
            e.Effect = If(myPanel.Controls.Count = 0, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)

            Return
        End Sub

        Private Sub Element_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim myPanel As Panel

            myPanel = TryCast(sender, Panel)

            If myPanel IsNot Nothing Then
                ' Restores the parent panel's background that Element_DragOver may have changed.
                myPanel.BackColor = myPanel.Parent.BackColor
            End If

            Return
        End Sub

        Private Sub Element_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs)
            Dim myPanel As Panel
            myPanel = DirectCast(sender, Panel)

            If myPanel.Controls.Count = 0 Then
                ' Empty cells are highlighted yellow for a move from the grid and green for a copy
                ' from the palette.
                myPanel.BackColor = If(e.AllowedEffect = DragDropEffects.Move, Color.FromArgb(255, 226, 128), Color.FromArgb(150, 255, 150))
            End If

            Return
        End Sub

        ''' <summary>
        ''' Places the dragged element in the target cell. The cell's PanelInfo tag gives the new
        ''' column and line. The case is chosen from e.AllowedEffect, which is the effect passed to
        ''' DoDragDrop in Element_MouseDown.
        ''' </summary>
        Private Sub Element_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
            Dim myDestPanel As Panel
            Dim myDestPanelInfo As PanelInfo
            Dim myDataSourcePanelName As String
            Dim myDataSourceMAjICPanel As MajICPanel
            Dim myDataSourceElement As Element


            Dim myObject As Object

            myDestPanel = CType(sender, Panel)
            'Recalage des infos du panel Drop
            myObject = myDestPanel.Tag
            ' A cell without a tag falls back to a default PanelInfo, whose coordinates are both
            ' 0.
            If myObject Is Nothing Then
                myDestPanelInfo = New PanelInfo()
            Else
                myDestPanelInfo = CType(myObject, PanelInfo)
            End If
            ' The dragged text is the source cell's name, for example "PanelBox_Admin_1_1" for the
            ' Fichier template.
            myDataSourcePanelName = e.Data.GetData(DataFormats.Text).ToString()
            '=================================
            ' Traitement du Drop et du DragAndDrop
            '=================================
            Select Case e.AllowedEffect
                ' These effects are never passed to DoDragDrop by Element_MouseDown, so these
                ' cases leave the element unchanged and only the highlight is cleared.
                Case DragDropEffects.None, DragDropEffects.All, DragDropEffects.Link
                    'Continue
                Case DragDropEffects.Copy
                    'Copie en mode Administrateur
                    'Le DragAndDrop se fait depuis le panel administrateur

                    myDataSourceMAjICPanel = CType(_CtlAdminPanel.Controls(myDataSourcePanelName).Controls(0), MajICPanel)
                    'Sauvegarde de l'élément 
                    myDataSourceElement = myDataSourceMAjICPanel.CurrentElement

                    myDataSourceElement.NumColonne = myDestPanelInfo.NumColonne
                    myDataSourceElement.NumLigne = myDestPanelInfo.NumLigne
                    myDataSourceElement.SaveToDatabase()

                    'Rechargement de l'Element
                    myDataSourceElement = Element.Load(myDataSourceElement.IdElement)

                    'Création du contrôle sur le panel destination
                    Me.CreationControle(_CtlMainPanel, myDataSourceElement)
                Case DragDropEffects.Move
                    'Le DragAndDrop se fait depuis le panel principal
                    'Récupération de l'élément depuis le Panel source.
                    myDataSourceMAjICPanel = CType(_CtlMainPanel.Controls(myDataSourcePanelName).Controls(0), MajICPanel)

                    myDataSourceElement = myDataSourceMAjICPanel.CurrentElement
                    myDataSourceElement.NumColonne = myDestPanelInfo.NumColonne
                    myDataSourceElement.NumLigne = myDestPanelInfo.NumLigne
                    ' The coordinates are set on the element before Save, so the new position is
                    ' what gets saved.
                    myDataSourceMAjICPanel.Save()

                    myDestPanel.Controls.Add(myDataSourceMAjICPanel)
            End Select
            ' Clears the highlight from Element_DragOver because DragLeave does not fire after a
            ' drop.
            myDestPanel.BackColor = _CtlMainPanel.BackColor

            Return
        End Sub

        Private Sub Delete_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)
            ' The deletion zone rejects Copy drags, so only elements dragged out of the grid can
            ' be deleted, not palette templates.
            e.Effect = If(e.AllowedEffect = DragDropEffects.Copy, DragDropEffects.None, DragDropEffects.Move)

            Return
        End Sub

        Private Sub Delete_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs)
            Dim myPanel As Panel
            myPanel = DirectCast(sender, Panel)
            If e.AllowedEffect = DragDropEffects.Move Then
                ' Highlights the deletion label in white on red while a grid element hovers over
                ' it; Delete_DragLeave and Delete_DragDrop restore the red-on-background look.
                myPanel.Controls("Lbl_Suppression").BackColor = Color.FromArgb(255, 100, 100)
                myPanel.Controls("Lbl_Suppression").ForeColor = Color.White
            End If

            Return
        End Sub

        Private Sub Delete_DragLeave(sender As Object, e As System.EventArgs)
            Dim myDeletePanel As Panel

            myDeletePanel = TryCast(sender, Panel)

            If myDeletePanel IsNot Nothing Then
                myDeletePanel.Controls("Lbl_Suppression").BackColor = myDeletePanel.Parent.BackColor
                myDeletePanel.Controls("Lbl_Suppression").ForeColor = Color.Red
            End If
            Return
        End Sub

        ''' <summary>
        ''' Deletes the dragged grid element. Delete is called on a copy of the element, which is
        ''' then saved; the control is removed only if both calls return True. Otherwise the element
        ''' stays in its cell.
        ''' </summary>
        Private Sub Delete_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
            Dim myDeletePanel As Panel
            Dim myDataSourcePanelName As String
            Dim myDataSourcePanel As Panel
            Dim myDataSourceMAjICPanel As MajICPanel
            Dim myDataSourceElement As Element

            myDeletePanel = CType(sender, Panel)
            myDataSourcePanelName = e.Data.GetData(DataFormats.Text).ToString()

            ' The source is looked up in the main panel, the only place Delete_DragEnter lets a
            ' Move drag come from.
            myDataSourcePanel = CType(_CtlMainPanel.Controls(myDataSourcePanelName), Panel)
            myDataSourceMAjICPanel = CType(myDataSourcePanel.Controls(0), MajICPanel)


            myDataSourceElement = myDataSourceMAjICPanel.CurrentElement.Copy

            If myDataSourceElement.Delete Then
                If myDataSourceElement.SaveToDatabase Then
                    ' The control is disposed and the cell cleared, leaving an empty cell that
                    ' Element_DragEnter will accept again.
                    myDataSourceMAjICPanel.Dispose()
                    myDataSourcePanel.Controls.Clear()
                End If
            End If

            ' Restores the label because no DragLeave follows a drop.
            myDeletePanel.Controls("Lbl_Suppression").ForeColor = Color.Red
            myDeletePanel.Controls("Lbl_Suppression").BackColor = myDeletePanel.Parent.BackColor

            Return
        End Sub

        Private Sub cmbProgramme_ValueChanged(sender As Object, e As EventArgs) Handles cmbProgramme.ValueChanged
            Dim oProgramme As RefProgramme = DirectCast(Me.cmbProgramme.SelectedModel, RefProgramme)

            ' Updating is allowed only when a programme is selected and its IdProgramme is "DI";
            ' every other choice, or none, disables the button.
            Me.Btn_MAJ.Enabled = (oProgramme IsNot Nothing) AndAlso oProgramme.IdProgramme = "DI"
            MajPanels()
        End Sub

        Private Sub cmbInfoAffiche_ValueChanged(sender As Object, e As EventArgs) Handles cmbInfoAffiche.ValueChanged
            MajPanels()
        End Sub

        ''' <summary>
        ''' Checks every element checkbox in the grid; TryCast skips any child that is not a
        ''' MajICPanel.
        ''' </summary>
        Private Sub multiSel_Elements_SelectAll(sender As Object, e As EventArgs) Handles multiSel_Elements.SelectAll
            Dim myMainPanel As Panel
            Dim myPanel As MajICPanel

            Logger(LogMode.Info, "Click sur <SelectionTout>")
            '=================================
            ' On coche dans toutes nos fenêtres l'ensemble de nos checkbox
            '=================================
            For Each myMainPanel In _CtlMainPanel.Controls

                For Each element As Control In myMainPanel.Controls
                    myPanel = TryCast(element, MajICPanel)
                    myPanel?.SetCheckBoxChecked(True)
                Next
            Next

            Return
        End Sub

        ''' <summary>
        ''' Same walk as SelectAll, clearing the checkboxes instead.
        ''' </summary>
        Private Sub multiSel_Elements_SelectNone(sender As Object, e As EventArgs) Handles multiSel_Elements.SelectNone
            Dim myMainPanel As Panel
            Dim myPanel As MajICPanel

            Logger(LogMode.Info, "Click sur <DeselectionTout>")
            '=================================
            ' On décoche dans l'ensemble de nos checkbox
            '=================================
            For Each myMainPanel In _CtlMainPanel.Controls
                For Each element As Control In myMainPanel.Controls
                    myPanel = TryCast(element, MajICPanel)
                    myPanel?.SetCheckBoxChecked(False)
                Next
            Next


            Return
        End Sub

        ''' <summary>
        ''' Undoes the hide done in FenetrePrincipale_Move: a minimized window is shown again and
        ''' set back to Normal, and the window is then brought to the front in either case.
        ''' </summary>
        Private Sub TaskIcon_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles TaskIcon.MouseDoubleClick
            If (Me.WindowState = FormWindowState.Minimized) Then
                Me.Show(InitialFormPosition.None)
                Me.WindowState = FormWindowState.Normal
            End If
            Me.Activate()
            Me.Focus()
        End Sub


        Private Sub LblStatut_NomUtilisateur_DoubleClick(sender As Object, e As EventArgs) Handles LblStatut_NomUtilisateur.DoubleClick
            Me.cmpUserInfo.ShowMessageUserInformation()
        End Sub

#End Region

#Region "Classe privée pour l'organisation des panels"
        ''' <summary>
        ''' Coordinates stored in each cell's Tag when BuildPanels creates it; Element_DragDrop
        ''' reads them to place a dropped element.
        ''' </summary>
        Private Structure PanelInfo
            Public NumLigne As Byte
            Public NumColonne As Byte
        End Structure
#End Region

#Region "FORMULAIRE BASE"

        ''' <summary>
        ''' The two panels are built in code rather than by the designer, so they are disposed here
        ''' along with whatever the base class disposes.
        ''' </summary>
        Protected Overrides Sub AdditionnalDispose(disposing As Boolean)
            MyBase.AdditionnalDispose(disposing)
            If disposing Then
                _CtlMainPanel?.Dispose()
                _CtlAdminPanel?.Dispose()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Combo entry pairing a TypeInfoAffiche key with its display text, used by cmbInfoAffiche.
        ''' </summary>
        Private Class TypeInfoAfficheComboItem
            Inherits ComboItem(Of TypeInfoAffiche, String)

            Public Sub New(id As TypeInfoAffiche, description As String)
                MyBase.New(id, description)
            End Sub
        End Class

        Private Class TypeInfoAfficheComboItemCollection
            Inherits ComboItemCollection(Of TypeInfoAffiche, String, TypeInfoAfficheComboItem)

            Public Sub New()
                MyBase.New(False)
            End Sub

            ''' <summary>
            ''' This two-argument Add is what lets For_Load fill the collection with {value, text}
            ''' pairs in an initializer.
            ''' </summary>
            Public Overloads Sub Add(id As TypeInfoAffiche, description As String)
                MyBase.Add(New TypeInfoAfficheComboItem(id, description))
            End Sub

        End Class

    End Class
End Namespace
