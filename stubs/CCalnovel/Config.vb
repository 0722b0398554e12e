' Stand-in for the company framework (CCalnovel.Config): process-wide context values, a real ini
Imports CCalnovel.Extensions
' file, and the running program's version.
Namespace CCalnovel.Config
    Public NotInheritable Class ApplicationContext
        Private Shared ReadOnly _Values As New Dictionary(Of String, Object)

        Private Sub New()
        End Sub

        Public Shared Sub SetContextValue(key As String, value As Object)
            _Values(key) = value
        End Sub

        Public Shared Function GetContextValue(key As String) As Object
            Dim value As Object = Nothing
            _Values.TryGetValue(key, value)
            Return value
        End Function
    End Class

    ''' <summary>An ini file of [section] and key=value lines, written back on every change.</summary>
    Public Class IniFile
        Private ReadOnly _FileName As String
        Private ReadOnly _Sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(fileName As String, create As Boolean)
            _FileName = fileName
            If create Then File.WriteAllText(fileName, String.Empty)
            Dim section As Dictionary(Of String, String) = Nothing
            For Each line In File.ReadAllLines(fileName).Select(Function(l) l.Trim())
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = GetSection(line.Substring(1, line.Length - 2))
                ElseIf section IsNot Nothing AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    section(line.Substring(0, line.IndexOf("=")).Trim()) = line.Substring(line.IndexOf("=") + 1).Trim()
                End If
            Next
        End Sub

        Private Function GetSection(name As String) As Dictionary(Of String, String)
            If Not _Sections.ContainsKey(name) Then _Sections(name) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Return _Sections(name)
        End Function

        ''' <summary>Adds the entries of the model file (beside the program when not rooted) that this file lacks.</summary>
        Public Sub MergeFile(modelFile As String)
            Dim model As New IniFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, modelFile), False)
            For Each section In model._Sections
                For Each entry In section.Value
                    If Not GetSection(section.Key).ContainsKey(entry.Key) Then GetSection(section.Key)(entry.Key) = entry.Value
                Next
            Next
            Save()
        End Sub

        Public Function GetString(section As String, key As String, defaultValue As String) As String
            Dim value As String = Nothing
            Return If(_Sections.ContainsKey(section) AndAlso _Sections(section).TryGetValue(key, value), value, defaultValue)
        End Function

        Public Function GetBoolean(section As String, key As String, defaultValue As Boolean) As Boolean
            Dim value = GetString(section, key, Nothing)
            Return If(value Is Nothing, defaultValue, value = "1" OrElse value.Equals("true", StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub SetBoolean(section As String, key As String, value As Boolean)
            GetSection(section)(key) = If(value, "1", "0")
            Save()
        End Sub

        Private Sub Save()
            File.WriteAllLines(_FileName, _Sections.SelectMany(Function(s) {"[" & s.Key & "]"}.Concat(s.Value.Select(Function(e) e.Key & "=" & e.Value))))
        End Sub
    End Class

    Public Class ProgramInfo
        Public ReadOnly Property ExeSemanticVersion As String
            Get
                Dim version = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly()).GetName().Version
                Return "{0}.{1}.{2}".ToFormatInvariant(version.Major, version.Minor, version.Build)
            End Get
        End Property

        Public ReadOnly Property ArchitectureName As String
            Get
                Return If(Environment.Is64BitProcess, "x64", "x86")
            End Get
        End Property
    End Class
End Namespace
