' Stand-in for the company framework (CCalnovel.Winforms.*): message box, user information, base
' form and the two composite controls that the main window uses.
Imports System.ComponentModel
Imports CCalnovel.Common
Imports CCalnovel.UI.Core
Imports CCalnovel.Extensions

Namespace CCalnovel.Winforms.Core
    Public Class WinformMessageBox
        Implements IMessageBox

        Private ReadOnly _LogMessages As Boolean

        Public Sub New(logMessages As Boolean)
            _LogMessages = logMessages
        End Sub

        Public Function Show(title As String, message As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult Implements IMessageBox.Show
            If _LogMessages Then MessageLogger.Logger(LogMode.Info, title & " : " & message)
            Return MessageBox.Show(message, title, buttons, icon)
        End Function
    End Class

    ''' <summary>The logged-in Windows user, for the status strip.</summary>
    Public Class UserInformationComponent
        Inherits Component
        Implements ISupportInitialize

        Public ReadOnly Property UserIcon As Icon = SystemIcons.Information
        Public ReadOnly Property UserName As String = Environment.UserName

        Public Sub ShowMessageUserInformation()
            MessageBox.Show("Utilisateur : {0}{1}Domaine : {2}{1}Poste : {3}".ToFormatInvariant(UserName, Environment.NewLine, Environment.UserDomainName, Environment.MachineName), "Utilisateur", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace CCalnovel.Winforms.KryptonToolkit
    Public Enum KryptonConfigurationMode
        Office2013White
    End Enum
End Namespace

Namespace CCalnovel.Winforms.KryptonToolkit.Forms
    Public Class BaseForm
        Inherits Form

        Public Sub New(services As IServiceProvider)
            Me.Services = services
        End Sub

        Public ReadOnly Property Services As IServiceProvider
        Public Property ShowStatusStrip As Boolean
        Public Property KryptonMode As KryptonConfigurationMode

        Public ReadOnly Property IsDesignerHosted As Boolean
            Get
                Return DesignMode OrElse LicenseManager.UsageMode = LicenseUsageMode.Designtime
            End Get
        End Property

        Protected Overridable Sub AdditionnalDispose(disposing As Boolean)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            AdditionnalDispose(disposing)
            MyBase.Dispose(disposing)
        End Sub

        Private Sub Place(position As InitialFormPosition)
            Select Case position
                Case InitialFormPosition.CommonStartPosition
                    StartPosition = FormStartPosition.CenterScreen
                Case InitialFormPosition.MouseLocation
                    StartPosition = FormStartPosition.Manual
                    Location = Cursor.Position
                Case InitialFormPosition.Default
                    StartPosition = FormStartPosition.WindowsDefaultLocation
            End Select
        End Sub

        Public Overloads Function ShowDialog(position As InitialFormPosition, Optional owner As IWin32Window = Nothing) As DialogResult
            Place(position)
            Return MyBase.ShowDialog(owner)
        End Function

        Public Overloads Sub Show(position As InitialFormPosition)
            Place(position)
            MyBase.Show()
        End Sub
    End Class
End Namespace

Namespace CCalnovel.Winforms.KryptonToolkit.Controls
    ''' <summary>A title label beside a drop-down list of combo items.</summary>
    Public Class LabeledComboBox
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly _Label As New Label With {.Dock = DockStyle.Left, .AutoSize = True}
        Private ReadOnly _Combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Event ValueChanged As EventHandler

        Public Sub New()
            Controls.Add(_Combo)
            Controls.Add(_Label)
            AddHandler _Combo.SelectedIndexChanged, Sub(sender, e) RaiseEvent ValueChanged(Me, e)
        End Sub

        Public Property Titre As String
            Get
                Return _Label.Text
            End Get
            Set(value As String)
                _Label.Text = value
            End Set
        End Property

        Public Property ListeEnabled As Boolean
            Get
                Return _Combo.Enabled
            End Get
            Set(value As Boolean)
                _Combo.Enabled = value
            End Set
        End Property

        ''' <summary>Fills the list with the items and selects the first one.</summary>
        Public Sub Initialize(items As IEnumerable)
            _Combo.Items.Clear()
            For Each item In items
                _Combo.Items.Add(item)
            Next
            If _Combo.Items.Count > 0 Then _Combo.SelectedIndex = 0
        End Sub

        Public ReadOnly Property SelectedValue As Object
            Get
                Return _Combo.SelectedItem?.Id
            End Get
        End Property

        Public ReadOnly Property SelectedModel As Object
            Get
                Return _Combo.SelectedItem?.Model
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Two buttons that ask to tick or untick all the linked elements; idle with none.</summary>
    Public Class MultiSelect
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly _All As New Button With {.Text = "+", .Dock = DockStyle.Left, .Width = 25}
        Private ReadOnly _None As New Button With {.Text = "-", .Dock = DockStyle.Fill}
        Private _LinkedElementsCount As Integer

        Public Event SelectAll As EventHandler
        Public Event SelectNone As EventHandler

        Public Sub New()
            Controls.Add(_None)
            Controls.Add(_All)
            AddHandler _All.Click, Sub(sender, e) RaiseEvent SelectAll(Me, e)
            AddHandler _None.Click, Sub(sender, e) RaiseEvent SelectNone(Me, e)
        End Sub

        Public Property LinkedElementsCount As Integer
            Get
                Return _LinkedElementsCount
            End Get
            Set(value As Integer)
                _LinkedElementsCount = value
                _All.Enabled = value > 0
                _None.Enabled = value > 0
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
