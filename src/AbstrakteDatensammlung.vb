''' <summary>
''' Base for position collections: subclasses supply the positions, the intermediate results and the
''' LV, RL, layout and formatter used in evaluation.
''' </summary>
Public MustInherit Class AbstrakteDatensammlung

    ''' <summary>
    ''' Ändert das Attributes in Abhängigkeit der Datensammlung
    ''' Soll beim Hinzufügen ausgeführt werden um ggf. überflüssige Attribute zu löschen
    ''' </summary>
    ''' <param name="i_pos">die zu ändernde Position</param>
    ''' <remarks></remarks>
    Protected MustOverride Sub AendereAttribute(ByRef i_pos As AuswertePosition)
    ''' <summary>
    ''' Wendet den Aufmaßalgorithmus an
    ''' </summary><remarks></remarks>
    Public Overridable Sub Auswerten()


        Dim key As String
        Dim dict As Dictionary(Of String, AuswertePosition)

        'Das Dictionary beinhaltet alle als unterschiedlich angesehenen Elemente
        'Jedes Element entsteht aus sich gleichenden Elementen, welche dann aufsummiert werden
        Dim lvDaten As LV = Me.GetLV
        Dim rlDaten As RL = Me.GetRL
        Dim l As AufmaßLayout = Me.GetLayout
        Dim f As OZFormatter = Me.GetFormatter

        Dim listendatensammlung As New Datensammlung(lvDaten, rlDaten, l, f)

        dict = New Dictionary(Of String, AuswertePosition)

        ' The clone is taken before AendereAttribute, so intermediate results keep the attributes
        ' as read.
        For Each pos As AuswertePosition In Me.GetDaten() 'für alle positionen
            If Me.Zwischensumme Then
                Me.GetZwischenergebnisse.Add(pos.Clone)
            End If

            AendereAttribute(pos)

            ' The key is read after AendereAttribute, so attributes removed there no longer count
            ' toward equality.
            key = pos.GetKey
            ' The first position with a key becomes the accumulator itself; later equal positions
            ' are summed into that object, not into a copy.
            If dict.ContainsKey(key) Then 'falls ein Eintrag desselben Types gefunden wurde
                'wende für die Aufmassliste den AM-algorithmus an
                dict(key).Summieren(pos)

            Else
                dict.Add(key, pos)
            End If
        Next

        ' The list is replaced by one position per key. The order follows Dictionary enumeration,
        ' which .NET does not guarantee.
        Me.GetDaten.Clear()
        For Each Position As AuswertePosition In dict.Values
            Me.GetDaten.Add(Position)
        Next


    End Sub

    Public MustOverride Sub Print()
    ''' <summary>
    ''' Exportiert die Ergebnisse in ein Datatable
    ''' </summary>
    ''' <param name="i_üsLookup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByRef i_üsLookup As Dictionary(Of String, Überschrift)) As DataTable
        Dim ds As New DataSet
        Dim DataTable As DataTable = ds.Tables.Add("Auswertung")

        Dim neueAPTable As New DataTable


        i_üsLookup = New Dictionary(Of String, Überschrift)
        Dim i As Integer = 1
        Dim colIndex As Integer
        Dim headline As Überschrift


        Dim neueZeile As DataRow
        For Each pos As AuswertePosition In Me.GetDaten()
            neueZeile = DataTable.NewRow
            colIndex = 0

            For Each key As System.Type In pos.GetAttributListe.Keys
                If i = 1 Then
                    'erstes mal das Tabellenelement durchlaufen
                    DataTable.Columns.Add(key.ToString, GetType(String))
                    headline = pos.GetAttributListe().Item(key).GetÜberschrift
                    i_üsLookup.Add(key.ToString, headline)

                End If
                colIndex = 0
                ' Every later position may only carry attribute types the first one has, or this
                ' search runs past the last column.
                While Not DataTable.Columns(colIndex).ColumnName = key.ToString
                    colIndex += 1
                End While
                neueZeile.Item(colIndex) = pos.GetAttributListe.Item(key).GetString
            Next
            DataTable.Rows.Add(neueZeile)
            i += 1
        Next


        Return DataTable
    End Function

    ''' <summary>
    ''' Liest die Positionen in die Datensammlung ein
    ''' </summary>
    ''' <param name="i_liste">die Liste, die ausgelesen werden soll</param>
    ''' <param name="i_vorlagenPosition">die zu verwendente Vorlagenposition</param>
    ''' <remarks></remarks>
    Public Sub LesePositionenAusListe(ByVal i_liste As List(Of LVPosition), ByRef i_vorlagenPosition As AuswertePosition)


        Dim pos As AuswertePosition
        For Each p As LVPosition In i_liste
            pos = New AuswertePosition(p, i_vorlagenPosition)
            Me.GetDaten.Add(pos)
        Next
    End Sub
    ''' <summary>
    ''' Liest alle Räume aus der Liste in die Datensammlung ein
    ''' </summary>
    ''' <param name="i_liste">die auszulesende Liste</param>
    ''' <param name="i_vorlagenPosition">die Vorlagenposition</param>
    ''' <remarks></remarks>
    Public Sub LeseRäumeAusListe(ByRef i_liste As List(Of Raum), ByRef i_vorlagenPosition As AuswertePosition)
        Dim pos As AuswertePosition
        For Each p As Raum In i_liste
            pos = New AuswertePosition(p, i_vorlagenPosition)
            Me.GetDaten.Add(pos)
        Next
    End Sub

    ''' <summary>
    ''' Appends every entry of list to p_ergebnis; list itself is left unchanged.
    ''' </summary>
    Public Shared Sub Merge(ByRef p_ergebnis As List(Of AuswertePosition), ByRef list As List(Of AuswertePosition))
        For Each p As AuswertePosition In list
            p_ergebnis.Add(p)
        Next
    End Sub

    Public MustOverride Function GetDaten() As List(Of AuswertePosition)
    Public MustOverride Function GetZwischenergebnisse() As List(Of AuswertePosition)
    Public MustOverride Function GetLV() As LV
    Public MustOverride Function GetRL() As RL
    Public MustOverride Function GetLayout() As AufmaßLayout
    Public MustOverride Function GetFormatter() As OZFormatter
    Public MustOverride Function GetCopy() As AbstrakteDatensammlung
    Protected MustOverride Function Zwischensumme() As Boolean


End Class
