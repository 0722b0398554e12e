Imports CCalnovel.Objets.Core
Imports Lordaren.Data

Namespace Global.Lordaren.Elevage.Objets.MajIC
    ''' <summary>
    ''' Stored in type_panel as a small integer (FICHIER 0, TITRE 1) and cast back when loaded.
    ''' </summary>
    Public Enum TypePanel
        FICHIER
        TITRE
    End Enum

    ''' <summary>
    ''' The integer value is the index into _InfoColumns, so the order here must match it: Maj is
    ''' date_maj, Duree is duree, NbRecord is nb_record.
    ''' </summary>
    Public Enum TypeInfoAffiche
        Maj
        Duree
        NbRecord
    End Enum

    ''' <summary>
    ''' An element of the grid, stored in majic_element of the Elevage database, with its information
    ''' per programme from majic_element_info.
    ''' </summary>
    Public Class Element
        ''' <summary>
        ''' The same database is used by every worker in this file and by ProcessSqlFile.
        ''' </summary>
        Friend Const Database As String = "Elevage"
        Private Shared ReadOnly _InfoColumns As String() = {"date_maj", "duree", "nb_record"}
        ''' <summary>
        ''' Maps id_programme to its majic_element_info row. It is Friend so that
        ''' ElementCollection.Load can fill it in the object initializer.
        ''' </summary>
        Friend _Infos As New Dictionary(Of String, DataRow)
        Private _Deleted As Boolean

        Public Property IdElement As Integer
        Public Property NumColonne As Byte
        Public Property NumLigne As Byte
        Public Property TypePanel As TypePanel
        Public Property Libelle As String

        ''' <summary>The chosen information of the programme as shown, empty when the element has none.</summary>
        Public Function Info(idProgramme As String, typeInfo As TypeInfoAffiche) As String
            Dim row As DataRow = Nothing
            If idProgramme Is Nothing OrElse Not _Infos.TryGetValue(idProgramme, row) Then Return String.Empty
            ' Duree (1) reads row("duree"). A database null gives an empty string through
            ' DBNull.ToString.
            Dim value = row(_InfoColumns(typeInfo))
            ' Only Date values are formatted, as dd/MM/yyyy. Numbers use the current culture's
            ' ToString.
            Return If(TypeOf value Is Date, CDate(value).ToString("dd/MM/yyyy"), value.ToString())
        End Function

        ''' <summary>Marks the element for deletion by the next SaveToDatabase.</summary>
        Public Function Delete() As Boolean
            _Deleted = True
            Return True
        End Function

        Public Function Copy() As Element
            ' The copy is shallow: it shares the _Infos dictionary and keeps IdElement and the
            ' deletion mark, so saving the copy acts on the same row.
            Return DirectCast(MemberwiseClone(), Element)
        End Function

        ''' <summary>Deletes the element once marked, inserts it when new (setting IdElement), else updates it.</summary>
        Public Function SaveToDatabase() As Boolean
            Dim worker As New NewLordarenDataWorker(Database)
            ' The deletion mark is never cleared, so a second save runs the DELETE again, finds 0
            ' rows and returns False.
            If _Deleted Then Return worker.ExecuteNonQuery("DELETE FROM majic_element WHERE id_element = @p0", IdElement) = 1
            If IdElement = 0 Then
                ' The @pN placeholders follow the argument order. The id generated by RETURNING
                ' becomes IdElement, so later saves update that row.
                IdElement = CInt(worker.ExecuteScalar("INSERT INTO majic_element (num_colonne, num_ligne, type_panel, libelle) VALUES (@p0, @p1, @p2, @p3) RETURNING id_element", CShort(NumColonne), CShort(NumLigne), CShort(TypePanel), Libelle))
                Return True
            End If
            ' True only when exactly one row matched IdElement.
            Return worker.ExecuteNonQuery("UPDATE majic_element SET num_colonne = @p0, num_ligne = @p1, type_panel = @p2, libelle = @p3 WHERE id_element = @p4", CShort(NumColonne), CShort(NumLigne), CShort(TypePanel), Libelle, IdElement) = 1
        End Function

        Public Shared Function Load(idElement As Integer) As Element
            ' Single throws when the id matches no element or more than one.
            Return ElementCollection.Load(" WHERE id_element = @p0", idElement).Single()
        End Function
    End Class

    Public Class ElementCollection
        Inherits List(Of Element)

        Public Shared Function Load() As ElementCollection
            Return Load(String.Empty)
        End Function

        ''' <summary>
        ''' The same filter and parameters are applied to both tables, so a filter may only use
        ''' columns found in both, such as id_element. An empty filter loads everything.
        ''' </summary>
        Friend Shared Function Load(filter As String, ParamArray parameters As Object()) As ElementCollection
            Dim worker As New NewLordarenDataWorker(Element.Database)
            Dim infos = worker.ExecuteDataTable("SELECT * FROM majic_element_info" & filter, parameters).Rows.Cast(Of DataRow)()
            Dim elements As New ElementCollection
            For Each row As DataRow In worker.ExecuteDataTable("SELECT * FROM majic_element" & filter, parameters).Rows
                elements.Add(New Element With {
                    .IdElement = CInt(row("id_element")), .NumColonne = CByte(row("num_colonne")), .NumLigne = CByte(row("num_ligne")),
                    .TypePanel = CType(row("type_panel"), TypePanel), .Libelle = CStr(row("libelle")),
                    ._Infos = infos.Where(Function(i) i("id_element").Equals(row("id_element"))).ToDictionary(Function(i) CStr(i("id_programme")))})
            Next
            Return elements
        End Function
    End Class

    Public Class RefProgramme
        Public Property IdProgramme As String
        Public Property Description As String
    End Class

    Public Class RefProgrammeCollection
        Inherits List(Of RefProgramme)

        Public Shared Function Load() As RefProgrammeCollection
            Dim programmes As New RefProgrammeCollection
            ' Programmes come back sorted by id_programme, which sets the order of the list.
            For Each row As DataRow In New NewLordarenDataWorker(Element.Database).ExecuteDataTable("SELECT id_programme, description FROM ref_programme ORDER BY id_programme").Rows
                programmes.Add(New RefProgramme With {.IdProgramme = CStr(row("id_programme")), .Description = CStr(row("description"))})
            Next
            Return programmes
        End Function
    End Class

    Public Class ElementUpdatedEventArgs
        Inherits EventArgs

        Public Sub New(action As ActionRealiseSurObjet, currentElement As Element)
            Me.Action = action
            Me.CurrentElement = currentElement
        End Sub

        Public ReadOnly Property Action As ActionRealiseSurObjet
        Public ReadOnly Property CurrentElement As Element
    End Class
End Namespace
