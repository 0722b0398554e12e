Imports CCalnovel.Extensions
Imports CCalnovel.Winforms.KryptonToolkit.Controls
Imports Lordaren.Elevage.Winforms.KryptonToolkit.Controls.MajIC
Imports Lordaren.Elevage.Winforms.KryptonToolkit.Forms.MajIC
Imports Lordaren.Progs.MajIC.ClientWinforms
Imports Lordaren.Progs.Objets.Security

''' <summary>
''' Each test goes through Run, which starts the program on its own STA thread and hands the shown
''' main window to the action. The ProgrammeTest constructor reloads the majic tables from
''' Elevage.sample.sql, so every test starts from the same grid. Rows of the rights database are not
''' reset there.
''' </summary>
Public Class FenetrePrincipaleTests
    Inherits ProgrammeTest

    ''' <summary>
    ''' The name holds the container before its second underscore. IndexOf starts at 9, past the
    ''' underscore after PanelBox, so "PanelBox_Main_3_4" finds the one at 13 and looks up that cell
    ''' inside form control "PanelBox_Main". In the same way, "PanelBox_Admin_2_1" gives
    ''' "PanelBox_Admin".
    ''' </summary>
    Private Shared Function Cell(w As FenetrePrincipale, name As String) As Panel
        Return CType(w.Controls(name.Substring(0, name.IndexOf("_", 9))).Controls(name), Panel)
    End Function

    ''' <summary>
    ''' The cell name takes the column, then the row. SingleOrDefault gives Nothing for an empty
    ''' cell, which the tests use to prove an element left it, and it throws if a cell holds two
    ''' MajICPanel controls.
    ''' </summary>
    Private Shared Function ElementAt(w As FenetrePrincipale, colonne As Integer, ligne As Integer) As MajICPanel
        Return Cell(w, "PanelBox_Main_{0}_{1}".ToFormatInvariant(colonne, ligne)).Controls.OfType(Of MajICPanel)().SingleOrDefault()
    End Function

    ''' <summary>
    ''' Single throws unless the element holds exactly one CheckBox.
    ''' </summary>
    Private Shared Function CheckOf(panel As MajICPanel) As CheckBox
        Return panel.Controls.OfType(Of CheckBox)().Single()
    End Function

    ''' <summary>
    ''' Reads the child at index 2, so it depends on the order in which MajICPanel adds its
    ''' controls.
    ''' </summary>
    Private Shared Function InfoOf(panel As MajICPanel) As String
        Return panel.Controls(2).Text
    End Function

    ''' <summary>
    ''' Picks the item of that exact text in the inner ComboBox, so SelectedIndexChanged handlers
    ''' run. Text that is not found gives index -1, which clears the selection instead of failing.
    ''' </summary>
    Private Shared Sub Choose(combo As LabeledComboBox, text As String)
        Dim list = combo.Controls.OfType(Of ComboBox)().Single()
        list.SelectedIndex = list.FindStringExact(text)
    End Sub

    ''' <summary>
    ''' Fakes a drop without the mouse. The data is the source cell's name as text, and the given
    ''' effect is both allowed and current. The panel's protected OnDragDrop, or OnDragEnter when
    ''' named, is called through Raise, and the effect the handler leaves in e is returned.
    ''' </summary>
    Private Shared Function Drop(target As Panel, sourceCell As String, effect As DragDropEffects, Optional drag As String = "OnDragDrop") As DragDropEffects
        Dim e As New DragEventArgs(New DataObject(DataFormats.Text, sourceCell), 0, 0, 0, effect, effect)
        Raise(target, drag, e)
        Return e.Effect
    End Function

    ''' <summary>
    ''' Gives the column and row, then the label, as "3_4 Titre". With no row for that id,
    ''' ExecuteScalar yields Nothing and CStr keeps it Nothing, which is how a deleted element is
    ''' checked.
    ''' </summary>
    Private Shared Function Stored(idElement As Integer) As String
        Return CStr(Sql("SELECT num_colonne || '_' || num_ligne || ' ' || libelle FROM majic_element WHERE id_element = @p0", idElement))
    End Function

    ''' <summary>
    ''' Reads the state right after startup from the sample data. The title ends with the site, a
    ''' three-part version and the bitness, and the status bar shows the login and the server as
    ''' name,port. Element (1,2) has a checkbox and (3,1) is empty. With no programme chosen the
    ''' update button stays off, while admin mode is offered because the rights table grants it.
    ''' </summary>
    <Fact>
    Public Sub Load_ShowsVersionUserServerGridCombosAndRights()
        Run(Sub(w)
                Assert.Matches("ARSOE - v\. \d+\.\d+\.\d+  \(x(64|86)\)$", w.Text)
                Assert.Equal(Environment.UserName, w.LblStatut_NomUtilisateur.Text)
                Assert.Equal(" 127.0.0.1,5432", w.LblStatut_NewBaseDeDonnee.Text)
                Assert.Equal("Bovins", CheckOf(ElementAt(w, 1, 2)).Text)
                Assert.Equal("Exploitations", ElementAt(w, 2, 1).Controls(1).Text)
                Assert.Null(ElementAt(w, 3, 1))
                Assert.Equal(5, w.multiSel_Elements.LinkedElementsCount)
                Assert.Equal({"", "Contrôle laitier", "Diffusion Infocentre", "Insémination"}, w.cmbProgramme.Controls.OfType(Of ComboBox)().Single().Items.Cast(Of Object)().Select(Function(i) i.ToString()))
                Assert.True(w.Ck_ModeAdmin.Enabled)
                Assert.False(w.Btn_MAJ.Enabled)
            End Sub)
    End Sub

    ''' <summary>
    ''' With every grant removed, a run in pre-production must show that mode in the title and keep
    ''' admin mode off, even after an update gives the other controls back.
    ''' </summary>
    <Fact>
    Public Sub Load_TitleShowsPreProductionAndAdminNeedsTheRightEvenAfterMaj()
        Dim title As String = Nothing
        Dim adminEnabled As Boolean = True
        Rights("DELETE FROM droit_accorde")
        Run(Sub(w)
                title = w.Text
                Choose(w.cmbProgramme, "Diffusion Infocentre")
                w.Btn_MAJ.PerformClick()
                adminEnabled = w.Ck_ModeAdmin.Enabled
            End Sub, ModeExecProg.PRE_PRODUCTION)
        ' The MODE_ADMIN grant the other tests rely on is put back before asserting, so a failing
        ' assertion still leaves it in place.
        Rights("INSERT INTO droit_accorde VALUES (@p0, 'MODE_ADMIN', 'Execution')", Environment.UserName)
        Assert.Contains(" [PRE-PRODUCTION] (", title)
        Assert.False(adminEnabled)
    End Sub

    ''' <summary>
    ''' Only Diffusion Infocentre enables the update. Choosing a programme fills each element's info
    ''' with that programme's value from the sample data, and an element with no value for it, as
    ''' (1,3) under Contrôle laitier, shows an empty string.
    ''' </summary>
    <Fact>
    Public Sub Programme_EnablesMajOnlyForDIAndShowsItsInformation()
        Run(Sub(w)
                Assert.Equal("", InfoOf(ElementAt(w, 1, 2)))
                Choose(w.cmbProgramme, "Diffusion Infocentre")
                Assert.True(w.Btn_MAJ.Enabled)
                Assert.Equal("01/12/2026", InfoOf(ElementAt(w, 1, 2)))
                Choose(w.cmbProgramme, "Contrôle laitier")
                Assert.False(w.Btn_MAJ.Enabled)
                Assert.Equal("30/11/2026", InfoOf(ElementAt(w, 1, 2)))
                Assert.Equal("", InfoOf(ElementAt(w, 1, 3)))
            End Sub)
    End Sub

    ''' <summary>
    ''' The second combo picks which stored value every element shows, so both elements change
    ''' together on each choice.
    ''' </summary>
    <Fact>
    Public Sub InfoAffichee_ChangesWhatEveryElementShows()
        Run(Sub(w)
                Choose(w.cmbProgramme, "Diffusion Infocentre")
                Choose(w.cmbInfoAffiche, "Temps de chargement")
                Assert.Equal({"00:12:40", "00:03:05"}, {InfoOf(ElementAt(w, 1, 2)), InfoOf(ElementAt(w, 1, 3))})
                Choose(w.cmbInfoAffiche, "Nb enregistrements")
                Assert.Equal({"152340", "48210"}, {InfoOf(ElementAt(w, 1, 2)), InfoOf(ElementAt(w, 1, 3))})
            End Sub)
    End Sub

    ''' <summary>
    ''' The + and - buttons of the multi-selector are found by their text, and they must tick and
    ''' then untick all three elements, whatever their column.
    ''' </summary>
    <Fact>
    Public Sub MultiSelect_TicksAndUnticksEveryElement()
        Run(Sub(w)
                Dim fichiers = {ElementAt(w, 1, 2), ElementAt(w, 1, 3), ElementAt(w, 2, 2)}
                w.multiSel_Elements.Controls.OfType(Of Button)().Single(Function(b) b.Text = "+").PerformClick()
                Assert.All(fichiers, Sub(p) Assert.True(CheckOf(p).Checked))
                w.multiSel_Elements.Controls.OfType(Of Button)().Single(Function(b) b.Text = "-").PerformClick()
                Assert.All(fichiers, Sub(p) Assert.False(CheckOf(p).Checked))
            End Sub)
    End Sub

    ''' <summary>
    ''' During the update, the window must ignore a close and disable its elements and report a
    ''' start status, then clear it. When the click returns, it must give all controls back.
    ''' </summary>
    <Fact>
    Public Sub Maj_ShowsItsStatusRefusesToCloseThenGivesTheWindowBack()
        Dim during As String = Nothing
        Dim statuses As New List(Of String)
        Run(Sub(w)
                Choose(w.cmbProgramme, "Diffusion Infocentre")
                ' Records each text the status label takes, in order, so both the start message
                ' and its clearing show.
                AddHandler w.lblStatus.TextChanged, Sub() statuses.Add(w.lblStatus.Text)
                ' WhenShown disposes its timer before running the action, so Run's own timer is
                ' gone. Only this one, with a one-millisecond interval, looks for the window while
                ' the click runs.
                WhenShown(Of FenetrePrincipale)(Sub(f)
                                                    w.Close()
                                                    during = "{0}|{1}".ToFormatInvariant(w.Visible, CheckOf(ElementAt(w, 1, 2)).Enabled)
                                                End Sub, interval:=1)
                ' Due before the click starts, the timer ticks at the click's first DoEvents.
                Threading.Thread.Sleep(20)
                w.Btn_MAJ.PerformClick()
                ' Visible True shows the Close was refused, and the checkbox False shows the
                ' element was disabled while the update ran.
                Assert.Equal("True|False", during)
                Assert.Equal({" Démarrage de la mise à jour ...", ""}, statuses)
                Assert.True(w.Btn_MAJ.Enabled AndAlso w.Btn_Quitter.Enabled AndAlso w.Ck_ModeAdmin.Enabled AndAlso CheckOf(ElementAt(w, 1, 2)).Enabled)
            End Sub)
    End Sub

    ''' <summary>
    ''' Admin mode shows PanelBox_Admin and hides the update button, programme combo and
    ''' multi-selector, and unticking it brings all four back.
    ''' </summary>
    <Fact>
    Public Sub ModeAdmin_SwapsTheUpdateControlsForTheAdminStrip()
        Run(Sub(w)
                w.Ck_ModeAdmin.Checked = True
                Assert.True(w.Controls("PanelBox_Admin").Visible)
                Assert.False(w.Btn_MAJ.Visible OrElse w.cmbProgramme.Visible OrElse w.multiSel_Elements.Visible)
                w.Ck_ModeAdmin.Checked = False
                Assert.False(w.Controls("PanelBox_Admin").Visible)
                Assert.True(w.Btn_MAJ.Visible AndAlso w.cmbProgramme.Visible AndAlso w.multiSel_Elements.Visible)
            End Sub)
    End Sub

    ''' <summary>
    ''' Copying from admin cell (2,1) onto the empty cell (3,4) creates a Titre element, moving
    ''' (1,2) to (4,5) relocates it, and moving (1,3) onto admin cell (3,1) deletes it. Each change
    ''' is checked again in the database after the window closes.
    ''' </summary>
    <Fact>
    Public Sub DragAndDrop_AddsMovesAndDeletesElementsForGood()
        Run(Sub(w)
                w.Ck_ModeAdmin.Checked = True
                Drop(Cell(w, "PanelBox_Main_3_4"), "PanelBox_Admin_2_1", DragDropEffects.Copy)
                Assert.Equal("Titre", ElementAt(w, 3, 4).Controls(1).Text)
                Assert.Equal("3_4 Titre", Stored(ElementAt(w, 3, 4).CurrentElement.IdElement))
                Drop(Cell(w, "PanelBox_Main_4_5"), "PanelBox_Main_1_2", DragDropEffects.Move)
                Assert.Null(ElementAt(w, 1, 2))
                Assert.Equal("Bovins", CheckOf(ElementAt(w, 4, 5)).Text)
                Drop(Cell(w, "PanelBox_Admin_3_1"), "PanelBox_Main_1_3", DragDropEffects.Move)
                Assert.Null(ElementAt(w, 1, 3))
            End Sub)
        ' Element 2 is the one that was at (1,2) and element 3 the one that was at (1,3). The copy
        ' adds one row and the deletion removes one, so five is also the count the sample data
        ' starts with.
        Assert.Equal("4_5 Bovins", Stored(2))
        Assert.Null(Stored(3))
        Assert.Equal(5L, CLng(Sql("SELECT COUNT(*) FROM majic_element")))
    End Sub

    ''' <summary>
    ''' Only OnDragEnter is raised, so nothing changes. A grid element over an occupied cell gets
    ''' None, and a palette element over an empty grid cell gets Copy and Move although only Copy
    ''' was allowed. A palette element over the admin strip gets None, and a grid element over it
    ''' gets Move.
    ''' </summary>
    <Fact>
    Public Sub DragAndDrop_OnlyEmptyCellsTakeAnElementAndOnlyGridElementsAreDeleted()
        Run(Sub(w)
                Assert.Equal(DragDropEffects.None, Drop(Cell(w, "PanelBox_Main_1_2"), "PanelBox_Main_1_3", DragDropEffects.Move, "OnDragEnter"))
                Assert.Equal(DragDropEffects.Copy Or DragDropEffects.Move, Drop(Cell(w, "PanelBox_Main_3_3"), "PanelBox_Admin_1_1", DragDropEffects.Copy, "OnDragEnter"))
                Assert.Equal(DragDropEffects.None, Drop(Cell(w, "PanelBox_Admin_3_1"), "PanelBox_Admin_1_1", DragDropEffects.Copy, "OnDragEnter"))
                Assert.Equal(DragDropEffects.Move, Drop(Cell(w, "PanelBox_Admin_3_1"), "PanelBox_Main_1_3", DragDropEffects.Move, "OnDragEnter"))
            End Sub)
    End Sub

    ''' <summary>
    ''' A double-click is a left MouseDown with two clicks on the element's checkbox. Outside admin
    ''' mode, MajElement opens with a read-only label and saving disabled. In admin mode, a saved
    ''' label reaches both the grid and the database.
    ''' </summary>
    <Fact>
    Public Sub DoubleClick_OpensMajElementWhoseSavedLabelShowsInTheGrid()
        Dim readOnlyOutsideAdmin As Boolean
        Run(Sub(w)
                Dim bovins = ElementAt(w, 1, 2)
                ' Each WhenShown is registered before its double-click, so the timer is already
                ' running when MajElement opens.
                WhenShown(Of MajElement)(Sub(f)
                                             readOnlyOutsideAdmin = CType(f.Controls("txtLibelle"), TextBox).ReadOnly AndAlso Not f.Controls("btnEnregistrer").Enabled
                                             f.Close()
                                         End Sub)
                Raise(CheckOf(bovins), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 1, 1, 0))
                w.Ck_ModeAdmin.Checked = True
                WhenShown(Of MajElement)(Sub(f)
                                             f.Controls("txtLibelle").Text = "Bovins laitiers"
                                             CType(f.Controls("btnEnregistrer"), Button).PerformClick()
                                         End Sub)
                Raise(CheckOf(bovins), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 1, 1, 0))
                Assert.Equal("Bovins laitiers", CheckOf(ElementAt(w, 1, 2)).Text)
            End Sub)
        Assert.True(readOnlyOutsideAdmin)
        Assert.Equal("1_2 Bovins laitiers", Stored(2))
    End Sub

    ''' <summary>
    ''' Each statement is written in turn to essai.sql and run through the dialog. The first updates
    ''' one row, and the second names a missing table and gives PostgreSQL's undefined-table code
    ''' 42P01. The first statement's change stays in the database.
    ''' </summary>
    <Fact>
    Public Sub ProcessSqlFile_RunsTheChosenFileAndTellsHowItWent()
        Dim results As New List(Of String)
        Dim script = Path.Combine(BaseDirectory, "essai.sql")
        Run(Sub(w)
                WhenShown(Of ProcessSqlFile)(Sub(f)
                                                 For Each statement In {"UPDATE ref_programme SET description = 'Inséminations' WHERE id_programme = 'IA'", "UPDATE table_absente SET x = 1"}
                                                     File.WriteAllText(script, statement)
                                                     f.Controls("txtFichier").Text = script
                                                     CType(f.Controls("btnExecuter"), Button).PerformClick()
                                                     results.Add(f.Controls("lblResultat").Text)
                                                 Next
                                                 f.Close()
                                             End Sub)
                ' PerformClick raises no Click on a disabled button, so the button is enabled
                ' first, whatever state the window gave it.
                w.btnProccessSqlFile.Enabled = True
                w.btnProccessSqlFile.PerformClick()
            End Sub)
        Assert.Equal("Fichier exécuté : 1 ligne(s) affectée(s).", results(0))
        Assert.StartsWith("Erreur : 42P01", results(1))
        Assert.Equal("Inséminations", Sql("SELECT description FROM ref_programme WHERE id_programme = 'IA'"))
    End Sub

    ''' <summary>
    ''' Raising OnFormClosing with CloseReason.None must cancel the close and keep the tray icon.
    ''' The FormClosed handler added in the action then sees the close that Run does once the action
    ''' returns, when the icon must be hidden.
    ''' </summary>
    <Fact>
    Public Sub Closing_RefusedWithoutAReasonAndHidesTheTrayIcon()
        Dim trayVisible As Boolean = True
        Run(Sub(w)
                Dim e As New FormClosingEventArgs(CloseReason.None, False)
                Raise(w, "OnFormClosing", e)
                Assert.True(e.Cancel)
                Assert.True(w.TaskIcon.Visible)
                AddHandler w.FormClosed, Sub() trayVisible = w.TaskIcon.Visible
            End Sub)
        Assert.False(trayVisible)
    End Sub

    ''' <summary>
    ''' Minimizing and then raising OnMove must hide the window, and a double-click on the tray icon
    ''' must show it again in the normal state.
    ''' </summary>
    <Fact>
    Public Sub Minimize_HidesTheWindowAndTheTrayIconBringsItBack()
        Run(Sub(w)
                w.WindowState = FormWindowState.Minimized
                ' Settle pumps messages for about two seconds, so the window manager applies the
                ' minimized state before OnMove is raised.
                Settle()
                Raise(w, "OnMove", EventArgs.Empty)
                Assert.False(w.Visible)
                Raise(w.TaskIcon, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
                Settle()
                Assert.True(w.Visible)
                Assert.Equal(FormWindowState.Normal, w.WindowState)
            End Sub, runningWithAppTesteur:=False)
    End Sub

    ''' <summary>
    ''' Any visible form captioned Utilisateur counts, whatever its type, since WhenShown is given
    ''' Form and matches on the caption.
    ''' </summary>
    <Fact>
    Public Sub UserName_DoubleClickShowsTheUserInformation()
        Dim shown As Boolean
        Run(Sub(w)
                WhenShown(Of Form)(Sub(f)
                                       shown = True
                                       f.Close()
                                   End Sub, "Utilisateur")
                Raise(w.LblStatut_NomUtilisateur, "OnDoubleClick", EventArgs.Empty)
            End Sub)
        Assert.True(shown)
    End Sub
End Class
