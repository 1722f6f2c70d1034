''' <summary>
''' Enriches each evaluated position with data looked up by its key attributes. Auswerten first lets
''' the wrapped data collection evaluate itself, then passes every position from GetDaten through
''' AendereAttribute. That method uses the AttributOrdnungszahlGAEB value to find an LV position and
''' copy its text, price, unit, quantities and format, and it adds zero defaults when the lookup
''' fails. It also turns a room number into a room description through the RL.
''' </summary>
Public Class LVRLDekorierer
    Inherits Datenauswertung

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

#Region "Attribute austauschen/ergänzen"
    ''' <summary>
    ''' The LV part and the RL part run independently. A position without AttributOrdnungszahlGAEB
    ''' skips the LV part entirely, and one without AttributRaumNummer skips the RL part.
    ''' </summary>
    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        Dim ordnungszahl As AttributOrdnungszahlGAEB = i_pos.GetAttribut(Of AttributOrdnungszahlGAEB)()

        If ordnungszahl IsNot Nothing Then
            Dim lv As LV = Me.GetLV()

            Dim lvPos As LVPosition = lv.StringGAEBToPosition(ordnungszahl.GetString())
            If lvPos IsNot Nothing Then
                ' Fügt Attribute der LV-Position hinzu aus welcher LV-Position
                '    stammt die Position. Formatierungen sollen so übernommen werden, wie
                '    es in der LV hinterlegt ist.

                'Gesamtpreis Aufmass
                If i_pos.GetAttribut(Of AttributMengeAufmaß)() IsNot Nothing Then
                    ' The product is taken in Decimal and converted back to Double. For example,
                    ' unit price 0.1 times quantity 3 yields 0.3 instead of the binary-rounded
                    ' 0.30000000000000004.
                    i_pos.NeuesAttribut(New AttributGesamtpreisAufmaß(CDbl(CDec(lvPos.Einzelpreis) * CDec(i_pos.GetAttribut(Of AttributMengeAufmaß).Wert))))
                Else
                    ' Without a measured quantity, the measured total is still added, as 0.
                    i_pos.NeuesAttribut(New AttributGesamtpreisAufmaß(0))
                End If

                'LV
                i_pos.NeuesAttribut(New AttributKurztextLV(lvPos.KurzText))
                i_pos.NeuesAttribut(New AttributEinzelpreisLV(lvPos.Einzelpreis))
                i_pos.NeuesAttribut(New AttributEinheitLV(lvPos.Einheit))
                i_pos.NeuesAttribut(New AttributGesamtpreisLV(lvPos.Gesamtpreis))
                i_pos.NeuesAttribut(New AttributMengeLV(lvPos.MengeLV))
                i_pos.NeuesAttribut(New AttributOrdnungszahlFormat(lvPos.OZFormat))
            Else
                'LV Position nicht gefunden
                If i_pos.GetAttribut(Of AttributEinzelpreisLV)() Is Nothing Then _
                    i_pos.NeuesAttribut(New AttributEinzelpreisLV(0))

                ' In this branch, defaults are only added where the attribute is missing, so
                ' values already on the position are kept. KurztextLV and EinheitLV get no
                ' default.
                If i_pos.GetAttribut(Of AttributGesamtpreisLV)() Is Nothing Then _
                    i_pos.NeuesAttribut(New AttributGesamtpreisLV(0))

                If i_pos.GetAttribut(Of AttributMengeLV)() Is Nothing Then _
                    i_pos.NeuesAttribut(New AttributMengeLV(0))

                If i_pos.GetAttribut(Of AttributGesamtpreisAufmaß)() Is Nothing Then _
                    i_pos.NeuesAttribut(New AttributGesamtpreisAufmaß(0))

                'Formatierung
                If i_pos.GetAttribut(Of AttributOrdnungszahlFormat)() Is Nothing Then _
                    i_pos.NeuesAttribut(New AttributOrdnungszahlFormat(Me.GetFormatter().GAEB2Formatted(i_pos.GetAttribut(Of AttributOrdnungszahlGAEB)().GetString)))
            End If

        End If

#Region "RL"

        Dim raumNummer As AttributRaumNummer = i_pos.GetAttribut(Of AttributRaumNummer)()
        If raumNummer IsNot Nothing Then
            Dim rl As RL = Me.GetRL()
            ' When the RL has no room for the number, the number itself becomes the description,
            ' so every position with a room number ends up with an AttributRaumbezeichnung.
            Dim raum As Raum = rl.RaumnummerToRaum(raumNummer.GetString())
            Dim raumBez As AttributRaumbezeichnung
            If raum IsNot Nothing Then
                raumBez = New AttributRaumbezeichnung(raum.RaumBezeichnung)
            Else
                raumBez = New AttributRaumbezeichnung(raumNummer.GetString())
            End If

            i_pos.NeuesAttribut(raumBez)
        End If

#End Region
    End Sub
#End Region

#Region "Datenauswertung"
    ''' <summary>
    ''' The wrapped collection is evaluated first, so that GetDaten is walked only after that
    ''' evaluation. Each position is then enriched in place.
    ''' </summary>
    Public Overrides Sub Auswerten()
        m_datensammlung.Auswerten()

        For Each pos As AuswertePosition In Me.GetDaten()
            Me.AendereAttribute(pos)
        Next

    End Sub
#End Region

    ''' <summary>
    ''' Always returns False, whatever the data.
    ''' </summary>
    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function

End Class
