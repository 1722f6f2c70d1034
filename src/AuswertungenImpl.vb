''' <summary>
''' Summiert die Mengen aller mit allen Attributen aus i_datensammlung geladenen Positionen auf.
''' dabei werden Aufmaßnummer, Aufmaßnummernschlüssel sowie Spalten- und Zeilenangaben entfernt
''' </summary>
Public Class SummiereAufmaß
    Inherits Datenauswertung

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    ''' <summary>
    ''' Without number, key, column and row, only the remaining attributes tell positions apart, so
    ''' all quantities of equal remaining attributes total to one value.
    ''' </summary>
    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        i_pos.EntferneAttribut(GetType(AttributAufmaßNummer))
        i_pos.EntferneAttribut(GetType(AttributAufmaßNummerSchlüssel))
        i_pos.EntferneAttribut(GetType(AttributSpalte))
        i_pos.EntferneAttribut(GetType(AttributZeile))
    End Sub

    ''' <summary>
    ''' False for the plain total; the ZwischenSumme subclasses only switch this flag and keep the
    ''' attribute handling.
    ''' </summary>
    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Zwischensummiert die Mengen aller mit allen Attributen aus i_datensammlung geladenen Positionen auf.
''' dabei werden Aufmaßnummer, Aufmaßnummernschlüssel sowie Spalten- und Zeilenangaben entfernt
''' </summary>
Public Class ZwischenSummiereAufmaß
    Inherits SummiereAufmaß

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Summiert alle aus i_datensammlung geladenen Positionen auf.
''' Dabei wird aus Einzelpreis und Aufmaßmenge der Gesamtpreis gebildet; Aufmaßmenge, GAEB- und LV-Angaben, Spalten- bzw. Zeilenangaben sowie Kommentar, Formel und DA11-Adresse werden entfernt
''' </summary>
Public Class SummiereGAEBPositionen
    Inherits Datenauswertung

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        ' erst geht es um den Gesamtpreis
        Dim lvpos As LVPosition = GetLV().StringGAEBToPosition(i_pos.GetAttribut(Of AttributOrdnungszahlGAEB).GetString())
        If ((Not lvpos Is Nothing) AndAlso (Not i_pos.GetAttribut(Of AttributMengeAufmaß) Is Nothing)) Then
            ' CDec keeps the product in decimal arithmetic; Einzelpreis 12.50 and quantity 4 give
            ' a total price of 50.00.
            Dim gp As New AttributGesamtpreisAufmaß(CDec(lvpos.Einzelpreis) * CDec(i_pos.GetAttribut(Of AttributMengeAufmaß).Wert))
            i_pos.NeuesAttribut(gp)
        End If

        ' The quantity is removed only after the total price has been taken from it; in the
        ' opposite order no price could be formed.
        i_pos.EntferneAttribut(GetType(AttributMengeAufmaß))
        i_pos.EntferneAttribut(GetType(AttributOrdnungszahlGAEB))
        i_pos.EntferneAttribut(GetType(AttributOrdnungszahlFormat))
        i_pos.EntferneAttribut(GetType(AttributKurztextLV))
        i_pos.EntferneAttribut(GetType(AttributMengeLV))
        i_pos.EntferneAttribut(GetType(AttributEinheitLV))
        i_pos.EntferneAttribut(GetType(AttributEinzelpreisLV))

        ' Only the axis that carries the positions is removed, so positions that differ only in
        ' their column or row total together.
        If GetLayout().PositionenInSpalten() Then
            i_pos.EntferneAttribut(GetType(AttributSpalte))
        Else
            i_pos.EntferneAttribut(GetType(AttributZeile))
        End If

        i_pos.EntferneAttribut(GetType(AttributKommentarMenge))
        i_pos.EntferneAttribut(GetType(AttributFormelAufmaß))
        i_pos.EntferneAttribut(GetType(AttributAdresseDA11))
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Zwischensummiert alle aus i_datensammlung geladenen Positionen auf.
''' Dabei wird aus Einzelpreis und Aufmaßmenge der Gesamtpreis gebildet; Aufmaßmenge, GAEB- und LV-Angaben, Spalten- bzw. Zeilenangaben sowie Kommentar, Formel und DA11-Adresse werden entfernt
''' </summary>
Public Class ZwischenSummiereGAEBPositionen
    Inherits SummiereGAEBPositionen

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Summiert alle aus i_datensammlung geladenen Positionen auf.
''' Dabei werden Aufmaßmenge, Spalten- bzw. Zeilenangaben und LV-Angaben entfernt, die Gesamtpreise ergänzt und als Kriterium wird die geforderte Ebene aus der GAEB-Gliederung verwendet
''' </summary>
Public Class SummiereGAEBHierarchiePositionen
    Inherits SummiereGAEBPositionen

    Protected m_ebene As Integer
    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung, ByVal i_ebene As Integer)
        MyBase.New(i_datensammlung)
        m_ebene = i_ebene
    End Sub

    ''' <summary>
    ''' Positions are totalled per Ordnungszahl shortened to level m_ebene; unlike
    ''' SummiereGAEBPositionen, comment, formula and DA11 address are kept.
    ''' </summary>
    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        'die Ordnungszahl wird dazu kurz auseinandergepfriemelt und wieder entsprechend gegliedert

        Dim gaeb As String = i_pos.GetAttribut(Of AttributOrdnungszahlGAEB).GetString()
        Dim lvpos As LVPosition = GetLV().StringGAEBToPosition(gaeb)

        With i_pos
            ' Without an LV position the raw string is shortened, and neither a total price nor an
            ' LV total price is added.
            If lvpos Is Nothing Then
                Dim OZ_neu As New AttributOrdnungszahlGAEB(GetFormatter().GetHierarchieGAEB(gaeb, m_ebene))
                .EntferneAttribut(GetType(AttributOrdnungszahlGAEB))
                .NeuesAttribut(OZ_neu)
            Else
                If .GetAttribut(Of AttributMengeAufmaß) IsNot Nothing Then
                    Dim gp As New AttributGesamtpreisAufmaß(CDec(lvpos.Einzelpreis) * CDec(i_pos.GetAttribut(Of AttributMengeAufmaß).Wert))
                    .NeuesAttribut(gp)
                End If

                ' The LV total price is added whenever the position is found in the LV, even
                ' without a measured quantity.
                .NeuesAttribut(New AttributGesamtpreisLV(lvpos.Gesamtpreis))
                .EntferneAttribut(GetType(AttributOrdnungszahlGAEB))

                ' The old Ordnungszahl is removed first so the position carries only the shortened
                ' one, built from the LV's own OZGAEB.
                Dim OZ_neu As New AttributOrdnungszahlGAEB(GetFormatter().GetHierarchieGAEB(lvpos.OZGAEB, m_ebene))
                .NeuesAttribut(OZ_neu)
            End If

            .EntferneAttribut(GetType(AttributMengeAufmaß))

            If GetLayout().PositionenInSpalten() Then
                .EntferneAttribut(GetType(AttributSpalte))
            Else
                .EntferneAttribut(GetType(AttributZeile))
            End If

            .EntferneAttribut(GetType(AttributOrdnungszahlFormat))
            .EntferneAttribut(GetType(AttributKurztextLV))
            .EntferneAttribut(GetType(AttributMengeLV))
            .EntferneAttribut(GetType(AttributEinheitLV))
            .EntferneAttribut(GetType(AttributEinzelpreisLV))
        End With
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Zwischensummiert alle aus i_datensammlung geladenen Positionen auf.
''' Dabei werden Aufmaßmenge, Spalten- bzw. Zeilenangaben und LV-Angaben entfernt, die Gesamtpreise ergänzt und als Kriterium wird die geforderte Ebene aus der GAEB-Gliederung verwendet
''' </summary>
Public Class ZwischenSummiereGAEBHierarchiePositionen
    Inherits SummiereGAEBHierarchiePositionen

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung, ByVal i_ebene As Integer)
        MyBase.New(i_datensammlung, i_ebene)
        m_ebene = i_ebene
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Summiert die Mengen aller mit allen Attributen aus i_datensammlung geladenen Positionen auf.
''' dabei werden Raumnummer, Raumbezeichnung, Zeilen- bzw. Spaltenangaben sowie Kommentar, Formel und DA11-Adresse entfernt
''' </summary>
Public Class SummiereRaum
    Inherits Datenauswertung

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        i_pos.EntferneAttribut(GetType(AttributRaumNummer))
        i_pos.EntferneAttribut(GetType(AttributRaumbezeichnung))
        ' Removes the axis opposite to the one SummiereGAEBPositionen removes, so quantities of
        ' all rooms total per position.
        If GetLayout().PositionenInSpalten() Then
            i_pos.EntferneAttribut(GetType(AttributZeile))
        Else
            i_pos.EntferneAttribut(GetType(AttributSpalte))
        End If

        i_pos.EntferneAttribut(GetType(AttributKommentarMenge))
        i_pos.EntferneAttribut(GetType(AttributFormelAufmaß))
        i_pos.EntferneAttribut(GetType(AttributAdresseDA11))
    End Sub


    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function


End Class
Public Class ZwischenSummiereRaum
    Inherits SummiereRaum

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub


    Protected Overrides Function Zwischensumme() As Boolean
        Return True
    End Function

End Class
