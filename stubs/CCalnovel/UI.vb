' Stand-in for the company framework (CCalnovel.UI.Core and CCalnovel.UI.Specialized): user
' messages and combo items.
Namespace CCalnovel.UI.Core
    Public Enum InitialFormPosition
        CommonStartPosition
        MouseLocation
        [Default]
        None
    End Enum

    Public Interface IMessageBox
        Function Show(title As String, message As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
    End Interface

    Public NotInheritable Class UserMessage
        Private Shared _Information, _Warning, _Critical, _Exception, _Question As IMessageBox

        Private Sub New()
        End Sub

        Public Shared Sub Initialize(information As IMessageBox, warning As IMessageBox, critical As IMessageBox, exception As IMessageBox, question As IMessageBox)
            _Information = information
            _Warning = warning
            _Critical = critical
            _Exception = exception
            _Question = question
        End Sub

        Public Shared Sub MessageCritical(title As String, format As String, ParamArray args As Object())
            _Critical.Show(title, String.Format(format, args), MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Sub

        Public Shared Sub MessageException(ex As Exception)
            _Exception.Show("ERREUR", ex.ToString(), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        Public Shared Function MessageQuestion(title As String, message As String) As Boolean
            Return _Question.Show(title, message, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End Function
    End Class
End Namespace

Namespace CCalnovel.UI.Specialized
    Public Class ComboItem(Of TId, TDesc)
        Public Sub New(id As TId, description As TDesc, Optional model As Object = Nothing)
            Me.Id = id
            Me.Description = description
            Me.Model = model
        End Sub

        Public ReadOnly Property Id As TId
        Public ReadOnly Property Description As TDesc
        Public ReadOnly Property Model As Object

        Public Overrides Function ToString() As String
            Return If(Description Is Nothing, String.Empty, Description.ToString())
        End Function
    End Class

    ''' <summary>Items of a LabeledComboBox, optionally led by an empty item (no choice).</summary>
    Public Class ComboItemCollection(Of TId, TDesc, TItem As ComboItem(Of TId, TDesc))
        Inherits List(Of ComboItem(Of TId, TDesc))

        Public Sub New(withEmptyItem As Boolean)
            If withEmptyItem Then MyBase.Add(New ComboItem(Of TId, TDesc)(Nothing, Nothing))
        End Sub

        Public Overloads Sub Add(item As TItem)
            MyBase.Add(item)
        End Sub
    End Class

    Public Class StringComboItemCollection
        Inherits ComboItemCollection(Of String, String, ComboItem(Of String, String))

        Public Sub New()
            MyBase.New(True)
        End Sub

        Public Overloads Sub Add(id As String, description As String, model As Object)
            MyBase.Add(New ComboItem(Of String, String)(id, description, model))
        End Sub
    End Class
End Namespace
