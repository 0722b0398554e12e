' Stand-in for Krypton.Toolkit (not served here): its controls over the plain WinForms ones.
Imports System.ComponentModel

Namespace Krypton.Toolkit
    Public Enum LabelStyle
        NormalControl
        TitleControl
    End Enum

    Public Enum PaletteMode
        ProfessionalOffice2003
    End Enum

    ''' <summary>The Values of a Krypton control: its text and image.</summary>
    Public Class ContentValues
        Private ReadOnly _Owner As Control

        Public Sub New(owner As Control)
            _Owner = owner
        End Sub

        Public Property Text As String
            Get
                Return _Owner.Text
            End Get
            Set(value As String)
                _Owner.Text = value
            End Set
        End Property

        Public Property Image As Image
            Get
                Return CObj(_Owner).Image
            End Get
            Set(value As Image)
                CObj(_Owner).Image = value
            End Set
        End Property
    End Class

    Public Class KryptonButton
        Inherits Button
        Public ReadOnly Property Values As New ContentValues(Me)

        Public Sub New()
            TextImageRelation = TextImageRelation.ImageBeforeText
        End Sub
    End Class

    Public Class KryptonCheckBox
        Inherits CheckBox
        Public ReadOnly Property Values As New ContentValues(Me)
    End Class

    Public Class KryptonLabel
        Inherits Label
        Public ReadOnly Property Values As New ContentValues(Me)

        Public Sub New()
            AutoSize = True
        End Sub

        ''' <summary>
        ''' LabelStyle is only stored here and changes nothing, while in Krypton it sets the look of
        ''' the label.
        ''' </summary>
        Public Property LabelStyle As LabelStyle
    End Class

    Public Class KryptonManager
        Inherits Component

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>
        ''' Only stored here, while in Krypton it sets the palette of every Krypton control.
        ''' </summary>
        Public Property GlobalPaletteMode As PaletteMode
    End Class
End Namespace
