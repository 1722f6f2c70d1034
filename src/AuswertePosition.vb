''' <summary>
''' Represents one evaluation position as a dictionary of attributes keyed by their runtime type, so
''' it holds at most one attribute of each type. It can be built from explicit measurement values,
''' or from a template position combined with an LV position or a room. In the template case it
''' copies the sheet and measurement identifiers, row, column and room data as new instances. GetKey
''' builds a grouping string from all attributes, and Summieren merges quantity and price totals
''' from another position into this one. ToLVPosition and ToRaum map the attributes back onto
''' LVPosition and Raum objects, and CompareTo orders positions by their GAEB ordinal.
''' </summary>
Public Class AuswertePosition

    Implements IComparable(Of AuswertePosition)
    ''' <summary>
    ''' Keyed by runtime type, so Dictionary.Add throws if the same attribute type is added twice.
    ''' The template-based constructors fill the empty dictionary created here; the
    ''' dictionary-taking constructor replaces it.
    ''' </summary>
    Private m_liste As New Dictionary(Of Type, Attribut)

    ''' <summary>
    ''' Keeps the caller's dictionary itself rather than a copy, so changes made through either
    ''' reference show up in both. Clone uses this constructor to wrap the dictionary it has just
    ''' built.
    ''' </summary>
    Public Sub New(ByRef i_liste As Dictionary(Of Type, Attribut))
        m_liste = i_liste
    End Sub

    ''' <summary>
    ''' Any attribute missing from the position leaves the matching LVPosition property at its
    ''' default value.
    ''' </summary>
    Public Function ToLVPosition() As LVPosition
        Dim i As New LVPosition
        i.OZFormat = Me.GetAttribut(Of AttributOrdnungszahlFormat).Wert
        If Not Me.GetAttribut(Of AttributOrdnungszahlGAEB) Is Nothing Then
            i.OZGAEB = Me.GetAttribut(Of AttributOrdnungszahlGAEB).Wert
        End If
        If Not Me.GetAttribut(Of AttributKurztextLV) Is Nothing Then
            i.KurzText = Me.GetAttribut(Of AttributKurztextLV).Wert
        End If
        If Not Me.GetAttribut(Of AttributEinheitLV) Is Nothing Then
            i.Einheit = Me.GetAttribut(Of AttributEinheitLV).Wert
        End If
        If Not Me.GetAttribut(Of AttributMengeLV) Is Nothing Then
            i.MengeLV = Me.GetAttribut(Of AttributMengeLV).Wert
        End If
        If Not Me.GetAttribut(Of AttributEinzelpreisLV) Is Nothing Then
            i.Einzelpreis = Me.GetAttribut(Of AttributEinzelpreisLV).Wert
        End If
        If Not Me.GetAttribut(Of AttributGesamtpreisLV) Is Nothing Then
            i.Gesamtpreis = Me.GetAttribut(Of AttributGesamtpreisLV).Wert
        End If
        Dim r As New Raum
        If Not Me.GetAttribut(Of AttributRaumNummer) Is Nothing Then
            r.RaumNummer = Me.GetAttribut(Of AttributRaumNummer).Wert
        End If
        If Not Me.GetAttribut(Of AttributRaumbezeichnung) Is Nothing Then
            r.RaumBezeichnung = Me.GetAttribut(Of AttributRaumbezeichnung).Wert
        End If
        If Not Me.GetAttribut(Of AttributRaumbemerkung) Is Nothing Then
            r.RaumBemerkung = Me.GetAttribut(Of AttributRaumbemerkung).Wert
        End If
        Return i
    End Function

    ''' <summary>
    ''' Copies only the room attributes that are present, so a position with none of them yields an
    ''' empty Raum.
    ''' </summary>
    Public Function ToRaum() As Raum
        Dim r As New Raum
        If Not Me.GetAttribut(Of AttributRaumNummer) Is Nothing Then
            r.RaumNummer = Me.GetAttribut(Of AttributRaumNummer).Wert
        End If
        If Not Me.GetAttribut(Of AttributRaumbezeichnung) Is Nothing Then
            r.RaumBezeichnung = Me.GetAttribut(Of AttributRaumbezeichnung).Wert
        End If
        If Not Me.GetAttribut(Of AttributRaumbemerkung) Is Nothing Then
            r.RaumBemerkung = Me.GetAttribut(Of AttributRaumbemerkung).Wert
        End If
        Return r
    End Function

    ''' <summary>
    ''' Builds new attribute instances from the template's values, so the two positions never share
    ''' attribute objects. Because Add throws on an existing key, this must run while the dictionary
    ''' still lacks these types, which is why both template constructors call it first.
    ''' </summary>
    Private Sub DupliziereAllgemeineAttribute(ByRef i_vorlagenPosition As AuswertePosition)
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributAufmaßNummer)) Then
            m_liste.Add(GetType(AttributAufmaßNummer), New AttributAufmaßNummer(i_vorlagenPosition.GetAttribut(Of AttributAufmaßNummer).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributAufmaßNummerSchlüssel)) Then
            m_liste.Add(GetType(AttributAufmaßNummerSchlüssel), New AttributAufmaßNummerSchlüssel(i_vorlagenPosition.GetAttribut(Of AttributAufmaßNummerSchlüssel).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributBlattNummer)) Then
            m_liste.Add(GetType(AttributBlattNummer), New AttributBlattNummer(i_vorlagenPosition.GetAttribut(Of AttributBlattNummer).Wert))
        End If

        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributBlattNummerSchlüssel)) Then
            m_liste.Add(GetType(AttributBlattNummerSchlüssel), New AttributBlattNummerSchlüssel(i_vorlagenPosition.GetAttribut(Of AttributBlattNummerSchlüssel).Wert))
        End If

        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributSpalte)) Then
            m_liste.Add(GetType(AttributSpalte), New AttributSpalte(i_vorlagenPosition.GetAttribut(Of AttributSpalte).Wert))
        End If

        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributZeile)) Then
            m_liste.Add(GetType(AttributZeile), New AttributZeile(i_vorlagenPosition.GetAttribut(Of AttributZeile).Wert))
        End If
    End Sub

    ''' <summary>
    ''' The new position takes the template's identifiers and room data but its GAEB ordinal from
    ''' i_pos. No quantity or price is copied, so Summieren can add those later.
    ''' </summary>
    Public Sub New(ByRef i_pos As LVPosition, ByRef i_vorlagenPosition As AuswertePosition)
        Call DupliziereAllgemeineAttribute(i_vorlagenPosition)
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributRaumbemerkung)) Then
            m_liste.Add(GetType(AttributRaumbemerkung), New AttributRaumbemerkung(i_vorlagenPosition.GetAttribut(Of AttributRaumbemerkung).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributRaumbezeichnung)) Then
            m_liste.Add(GetType(AttributRaumbezeichnung), New AttributRaumbezeichnung(i_vorlagenPosition.GetAttribut(Of AttributRaumbezeichnung).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributRaumNummer)) Then
            m_liste.Add(GetType(AttributRaumNummer), New AttributRaumNummer(i_vorlagenPosition.GetAttribut(Of AttributRaumNummer).Wert))
        End If
        ' The unconditional Add cannot collide, because neither the helper nor the steps above
        ' insert AttributOrdnungszahlGAEB.
        m_liste.Add(GetType(AttributOrdnungszahlGAEB), New AttributOrdnungszahlGAEB(i_pos.OZGAEB))
    End Sub

    ''' <summary>
    ''' Room counterpart of the constructor above: it keeps the template's ordinal, format and room
    ''' description, but takes the room number from i_raum.
    ''' </summary>
    Public Sub New(ByRef i_raum As Raum, ByRef i_vorlagenPosition As AuswertePosition)
        Call DupliziereAllgemeineAttribute(i_vorlagenPosition)
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributRaumbemerkung)) Then
            m_liste.Add(GetType(AttributRaumbemerkung), New AttributRaumbemerkung(i_vorlagenPosition.GetAttribut(Of AttributRaumbemerkung).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributRaumbezeichnung)) Then
            m_liste.Add(GetType(AttributRaumbezeichnung), New AttributRaumbezeichnung(i_vorlagenPosition.GetAttribut(Of AttributRaumbezeichnung).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributOrdnungszahlGAEB)) Then
            m_liste.Add(GetType(AttributOrdnungszahlGAEB), New AttributOrdnungszahlGAEB(i_vorlagenPosition.GetAttribut(Of AttributOrdnungszahlGAEB).Wert))
        End If
        If i_vorlagenPosition.GetAttributListe.ContainsKey(GetType(AttributOrdnungszahlFormat)) Then
            m_liste.Add(GetType(AttributOrdnungszahlFormat), New AttributOrdnungszahlFormat(i_vorlagenPosition.GetAttribut(Of AttributOrdnungszahlFormat).Wert))
        End If
        ' The template's room number is not copied above, so this Add cannot hit an existing key.
        m_liste.Add(GetType(AttributRaumNummer), New AttributRaumNummer(i_raum.RaumNummer))
    End Sub

    ''' <summary>
    ''' Builds a complete measurement position in one step. Each attribute is registered under its
    ''' own runtime type, so every type appears exactly once.
    ''' </summary>
    Public Sub New(ByRef i_ordnungszahl As String, ByRef i_ozFormat As String, ByRef i_kurztext As String, ByRef i_einheit As String, ByRef i_raumnummer As String, ByRef i_zeile As Integer, ByRef i_spalte As Integer, ByRef i_blattnummer As Integer, ByRef i_aufmaßnummer As Integer, ByRef i_menge As Double)
        Dim oz As New AttributOrdnungszahlGAEB(i_ordnungszahl)
        m_liste.Add(oz.GetType(), oz)
        Dim format As New AttributOrdnungszahlFormat(i_ozFormat)
        m_liste.Add(format.GetType(), format)
        Dim kt As New AttributKurztextLV(i_kurztext)
        m_liste.Add(kt.GetType(), kt)
        Dim e As New AttributEinheitLV(i_einheit)
        m_liste.Add(e.GetType(), e)
        Dim r As New AttributRaumNummer(i_raumnummer)
        m_liste.Add(r.GetType(), r)
        Dim z As New AttributZeile(i_zeile)
        m_liste.Add(z.GetType(), z)
        Dim s As New AttributSpalte(i_spalte)
        m_liste.Add(s.GetType(), s)
        ' The same sheet number feeds both the key attribute and the plain one; the measurement
        ' number is handled the same way below.
        Dim bs As New AttributBlattNummerSchlüssel(i_blattnummer)
        m_liste.Add(bs.GetType(), bs)
        Dim b As New AttributBlattNummer(i_blattnummer)
        m_liste.Add(b.GetType(), b)
        Dim As1 As New AttributAufmaßNummerSchlüssel(i_aufmaßnummer)
        m_liste.Add(As1.GetType(), As1)
        Dim a As New AttributAufmaßNummer(i_aufmaßnummer)
        m_liste.Add(a.GetType(), a)
        Dim mA As New AttributMengeAufmaß(i_menge)
        m_liste.Add(mA.GetType(), mA)
    End Sub

    ''' <summary>
    ''' Each attribute writes its entries into a SortedList through Addkey, and the values are then
    ''' joined in ascending key order, each followed by '#'. This makes the result independent of
    ''' dictionary order. For example, entries {"A"-&gt;"01.02", "B"-&gt;"R1"} produce "01.02#R1#",
    ''' and a position with no entries produces "".
    ''' </summary>
    Public Function GetKey() As String
        Dim l As String = ""
        Dim ln As New SortedList(Of String, String)
        For Each a As Attribut In m_liste.Values
            Call a.Addkey(ln)
        Next
        For Each s As String In ln.Values
            l = l & s & "#"
        Next
        Return l
    End Function

    ''' <summary>
    ''' Handles three totals the same way. If both positions carry the total, i_pos's value is added
    ''' in place. If only i_pos carries it, a clone is inserted. If only this position carries it,
    ''' it stays unchanged. Every other attribute of i_pos is ignored.
    ''' </summary>
    Public Sub Summieren(i_pos As AuswertePosition)
        If m_liste.ContainsKey(GetType(AttributMengeAufmaß)) AndAlso i_pos.HatKey(GetType(AttributMengeAufmaß)) Then
            Dim m As AttributMengeAufmaß = CType(m_liste.Item(GetType(AttributMengeAufmaß)), AttributMengeAufmaß)
            m.AddiereMenge(i_pos.GetAttribut(Of AttributMengeAufmaß))
        ElseIf i_pos.HatKey(GetType(AttributMengeAufmaß)) Then
            ' Inserting a clone rather than i_pos's own instance means later additions here do not
            ' alter i_pos.
            Call NeuesAttribut(i_pos.GetAttribut(Of AttributMengeAufmaß).Clone)
        End If

        If m_liste.ContainsKey(GetType(AttributGesamtpreisAufmaß)) AndAlso i_pos.HatKey(GetType(AttributGesamtpreisAufmaß)) Then
            Dim m As AttributGesamtpreisAufmaß = CType(m_liste.Item(GetType(AttributGesamtpreisAufmaß)), AttributGesamtpreisAufmaß)
            m.AddierePreis(i_pos.GetAttribut(Of AttributGesamtpreisAufmaß))
        ElseIf i_pos.HatKey(GetType(AttributGesamtpreisAufmaß)) Then
            Call NeuesAttribut(i_pos.GetAttribut(Of AttributGesamtpreisAufmaß).Clone)
        End If

        If m_liste.ContainsKey(GetType(AttributGesamtpreisLV)) AndAlso i_pos.HatKey(GetType(AttributGesamtpreisLV)) Then
            Dim m As AttributGesamtpreisLV = CType(m_liste.Item(GetType(AttributGesamtpreisLV)), AttributGesamtpreisLV)
            m.AddierePreis(i_pos.GetAttribut(Of AttributGesamtpreisLV))
        ElseIf i_pos.HatKey(GetType(AttributGesamtpreisLV)) Then
            Call NeuesAttribut(i_pos.GetAttribut(Of AttributGesamtpreisLV).Clone)
        End If
    End Sub

    Public Function HatKey(i_keytype As Type) As Boolean
        If m_liste.ContainsKey(i_keytype) Then
            Return True
        Else
            Return False
        End If
    End Function

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function GetAttribut(Of T As Attribut)() As T
        ' Returns Nothing when the type is absent, which is why callers check Is Nothing before
        ' reading Wert.
        If m_liste.ContainsKey(GetType(T)) Then
            Return CType(m_liste(GetType(T)), T)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Non-generic variant for callers that know the attribute type only at run time.
    ''' </summary>
    Public Function GetAttribut(i_type As Type) As Attribut
        If m_liste.ContainsKey(i_type) Then
            Return m_liste(i_type)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when the position has no row attribute; GetSpalteNr below does the same for the
    ''' column.
    ''' </summary>
    Public Function GetZeileNr() As Integer
        If m_liste.ContainsKey(GetType(AttributZeile)) Then
            Return CType(m_liste(GetType(AttributZeile)), AttributZeile).Wert
        Else
            Return 0
        End If
    End Function

    Function GetSpalteNr() As Integer
        If m_liste.ContainsKey(GetType(AttributSpalte)) Then
            Return CType(m_liste(GetType(AttributSpalte)), AttributSpalte).Wert
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Removing a type that is not present does nothing.
    ''' </summary>
    Public Sub EntferneAttribut(i_type As Type)
        If m_liste.ContainsKey(i_type) Then
            Call m_liste.Remove(i_type)
        End If
    End Sub

    ''' <summary>
    ''' Replaces any existing attribute of the same runtime type instead of throwing as
    ''' Dictionary.Add would.
    ''' </summary>
    Public Sub NeuesAttribut(i_attribut As Attribut)
        If m_liste.ContainsKey(i_attribut.GetType()) Then
            Call m_liste.Remove(i_attribut.GetType())
        End If
        Call m_liste.Add(i_attribut.GetType(), i_attribut)
    End Sub

    ''' <summary>
    ''' Concatenates in dictionary enumeration order, putting ", " after every part, including the
    ''' last.
    ''' </summary>
    Public Function GetString() As String
        Dim ln As String = ""
        For Each a As Attribut In m_liste.Values
            ln = ln & a.GetString() & ", "
        Next
        Return ln
    End Function

    ''' <summary>
    ''' Clones each attribute through its own Clone and hands the new dictionary to the sharing
    ''' constructor, so the copy can change without affecting this position.
    ''' </summary>
    Public Function Clone() As AuswertePosition
        Dim n As New Dictionary(Of Type, Attribut)
        For Each av As Attribut In m_liste.Values
            n.Add(av.GetType, av.Clone)
        Next
        Return New AuswertePosition(n)
    End Function

    ''' <summary>
    ''' Returns the live dictionary, so callers that add or remove entries change this position
    ''' directly.
    ''' </summary>
    Public Function GetAttributListe() As Dictionary(Of Type, Attribut)
        Return m_liste
    End Function

    ''' <summary>
    ''' Both positions must carry AttributOrdnungszahlGAEB, otherwise reading Wert fails. The values
    ''' are compared as strings, so for example "10" sorts before "9".
    ''' </summary>
    Public Function CompareTo(ByVal other As AuswertePosition) As Integer _
    Implements IComparable(Of AuswertePosition).CompareTo
        Return String.Compare(Me.GetAttribut(Of AttributOrdnungszahlGAEB).Wert, other.GetAttribut(Of AttributOrdnungszahlGAEB).Wert)
    End Function

End Class
