' Stand-in for the company framework (CCalnovel.Common): a plain log file beside the program.
Imports CCalnovel.Extensions
Namespace CCalnovel.Common
    Public Enum LogMode
        ReturnToLineBefore
        ShowDate
        Step_in_Form
        Info
        Function_start
    End Enum

    Public NotInheritable Class MessageLogger
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property LogFile As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MajIC.log")
            End Get
        End Property

        Public Shared Sub Logger(mode As LogMode, message As String)
            Dim prefix = If(mode = LogMode.ShowDate, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ", String.Empty)
            If mode = LogMode.ReturnToLineBefore Then prefix = Environment.NewLine
            File.AppendAllText(LogFile, "{0}[{1}] {2}{3}".ToFormatInvariant(prefix, mode, message, Environment.NewLine))
        End Sub

        ''' <summary>Keeps the previous run's log aside as MajIC.log.old; this run starts a new log.</summary>
        Public Shared Sub Archiver()
            If File.Exists(LogFile) Then
                File.Copy(LogFile, LogFile & ".old", True)
                File.Delete(LogFile)
            End If
        End Sub
    End Class
End Namespace

Namespace CCalnovel.Extensions
    Public Module StringExtensions
        <Runtime.CompilerServices.Extension>
        Public Function ToFormatInvariant(format As String, ParamArray args As Object()) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, format, args)
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function ToNumberString(value As Byte) As String
            Return value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace

Namespace CCalnovel.Domain.Authorization
    Public Enum TypePermission
        Lecture
        Ecriture
        Execution
    End Enum
End Namespace

Namespace CCalnovel.Objets.Core
    Public Enum ActionRealiseSurObjet
        Creation
        Modification
        Suppression
    End Enum

    Public Enum ModeMajObjet
        Insert
        Update
        Delete
    End Enum
End Namespace
