' Keeps per-user settings in one INI file held by a shared instance; Initialize must run before
' PreProduction is used, since _IniFile is otherwise Nothing.
Imports CCalnovel.Config
Namespace Common
Public NotInheritable Class LocalUserSettings
#Region "Private Constants"
    Private Const _ModelIniFileName As String = "MajIC.model.ini"
#End Region
#Region "Private Fields"
    Private Shared _IniFile As IniFile
#End Region
#Region "Constructors"
    Private Sub New()
    End Sub
#End Region
#Region "Public Shared Methods"
    Public Shared Sub Initialize(ByVal iniFileName As String)
        Dim fileExists = System.IO.File.Exists(iniFileName)

        ' The second argument is True only when the file does not exist yet; the model file's
        ' entries are then merged in.
        _IniFile = New IniFile(iniFileName, Not fileExists)
        _IniFile.MergeFile(_ModelIniFileName)
    End Sub
#End Region
#Region "Public Shared Properties"
    Public Shared Property PreProduction() As Boolean
        Get
            ' Returns False when the Application/PreProd key is missing.
            Return _IniFile.GetBoolean("Application", "PreProd", False)
        End Get
        Set(ByVal value As Boolean)
            _IniFile.SetBoolean("Application", "PreProd", value)
        End Set
    End Property
#End Region
End Class
End Namespace
