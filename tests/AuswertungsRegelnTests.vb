Imports System.Data

''' <summary>
''' The rules the J34 evaluations rest on: summing by room, sheet and Aufmaß, the comparers that
''' order the rows, and the pivot table.
''' </summary>
Public Class AuswertungsRegelnTests
    Inherits Umgebung

    Private Shared Function Sammlung(ByVal ParamArray positionen As AuswertePosition()) As Datensammlung
        Dim layout As AufmaßLayout = AufmaßLayout.XMLDeserialize(Benutzereinstellungen.GetInstance.VorlagenOrdner & "Layout klassisch.xml")
        Dim ds As New Datensammlung(Nothing, Nothing, layout, Nothing)
        For Each p As AuswertePosition In positionen
            ds.Hinzufügen(p)
        Next
        Return ds
    End Function

    ''' <summary>A quantity read from Aufmaß a, sheet b, as DatenSammeln reads it: positions in columns D/E, rooms in rows.</summary>
    Private Shared Function Menge(ByVal oz As String, ByVal raum As String, ByVal aufmaß As Integer, ByVal blatt As Integer, ByVal wert As Double) As AuswertePosition
        Dim spalte As Integer = If(oz = "1.2.10", 4, 5)
        Dim zeile As Integer = If(raum = "1.01", 8, 9)
        Return New AuswertePosition(oz, oz & ".", "", "", raum, zeile, spalte, blatt, aufmaß, wert)
    End Function

    Private Shared Function Summen(ByVal sammlung As AbstrakteDatensammlung) As String()
        sammlung.Auswerten()
        Return sammlung.GetDaten.Select(Function(p) p.GetAttribut(Of AttributOrdnungszahlGAEB).Wert & "/" &
                                            If(p.GetAttribut(Of AttributBlattNummer) Is Nothing, "", p.GetAttribut(Of AttributBlattNummer).Wert & "/") &
                                            p.GetAttribut(Of AttributMengeAufmaß).Wert.ToString).OrderBy(Function(s) s).ToArray
    End Function

    <Fact>
    Public Sub SummenNachRaumBlattUndAufmaß()
        Im(Sub()
               Dim daten As AuswertePosition() = {Menge("1.2.10", "1.01", 1, 1, 3), Menge("1.2.10", "1.02", 1, 1, 4.5),
                                                  Menge("1.2.20", "1.01", 1, 1, 1), Menge("1.2.10", "1.01", 1, 2, 2),
                                                  Menge("1.2.10", "1.02", 2, 3, 10)}
               ' Rooms of a sheet together; sheets and positions apart.
               Assert.Equal({"1.2.10/1/7,5", "1.2.10/2/2", "1.2.10/3/10", "1.2.20/1/1"}, Summen(New SummiereRaum(Sammlung(daten.Select(Function(p) p.Clone).ToArray))))
               ' Then the sheets and the Aufmaße: one total per position.
               Dim ds As Datensammlung = Sammlung(daten.Select(Function(p) p.Clone).ToArray)
               Assert.Equal({"1.2.10/19,5", "1.2.20/1"}, Summen(New SummiereAufmaß(New SummiereBlatt(New ZwischenSummiereRaum(ds)))))
               ' The intermediate step keeps each quantity as read.
               Assert.Equal(5, ds.GetZwischenergebnisse.Count)
               Assert.Equal("1.02", ds.GetZwischenergebnisse(1).GetAttribut(Of AttributRaumNummer).Wert)
           End Sub)
    End Sub

    <Fact>
    Public Sub EinLeererRaumZähltMitDerGemessenenMengeEinmal()
        Im(Sub()
               ' An empty room added for the evaluation (LeseRäumeAusListe) after the quantities
               ' or before them: one total with the measured quantity either way.
               For Each leerZuerst As Boolean In {False, True}
                   Dim gemessen As AuswertePosition = Menge("1.2.10", "1.01", 1, 1, 3)
                   Dim ds As Datensammlung = Sammlung()
                   If Not leerZuerst Then ds.Hinzufügen(gemessen)
                   ds.LeseRäumeAusListe(New List(Of Raum) From {New Raum With {.RaumNummer = "1.01"}}, gemessen)
                   If leerZuerst Then ds.Hinzufügen(gemessen)
                   Dim summe As New SummiereAufmaß(New SummiereBlatt(ds))
                   summe.Auswerten()
                   Assert.Equal(3, summe.GetDaten.Single.GetAttribut(Of AttributMengeAufmaß).Wert)
               Next
           End Sub)
    End Sub

    <Fact>
    Public Sub VergleicherSetzenFehlendeWerteAnDenAnfangOderAnsEnde()
        Im(Sub()
               Dim zehn As AuswertePosition = Menge("1.2.10", "1.02", 10, 1, 1)
               Dim neun As AuswertePosition = Menge("1.2.10", "1.01", 9, 1, 1)
               Dim ohne As AuswertePosition = Menge("1.2.10", "1.01", 9, 1, 1)
               ohne.EntferneAttribut(GetType(AttributAufmaßNummer))
               ohne.EntferneAttribut(GetType(AttributRaumNummer))
               ' Numbers compare as numbers (9 before 10), a missing value last or first.
               Dim nachAufmaß As New List(Of Type) From {GetType(AttributAufmaßNummer)}
               Dim liste As New List(Of AuswertePosition) From {ohne, zehn, neun}
               liste.Sort(New AuswertePositionComparerLeeresAmEnde(nachAufmaß))
               Assert.Equal({neun, zehn, ohne}, liste)
               liste.Sort(New AuswertePositionComparerLeeresAmAnfang(nachAufmaß))
               Assert.Equal({ohne, neun, zehn}, liste)
               ' Texts as texts; an equal first criterion leaves it to the next.
               Dim nachPositionUndRaum As New List(Of Type) From {GetType(AttributOrdnungszahlGAEB), GetType(AttributRaumNummer)}
               liste.Sort(New AuswertePositionComparerLeeresAmEnde(nachPositionUndRaum))
               Assert.Equal({neun, zehn, ohne}, liste)
               liste.Sort(New AuswertePositionComparerLeeresAmAnfang(nachPositionUndRaum))
               Assert.Equal({ohne, neun, zehn}, liste)
           End Sub)
    End Sub

    <Fact>
    Public Sub PivotTabelleLegtDieMengenNachZeilenUndSpaltenAb()
        Im(Sub()
               ' As "nach Positionen und Aufmaßen" builds it: a row per position, a column per Aufmaß.
               Dim ds As Datensammlung = Sammlung(Menge("1.2.20", "1.01", 1, 1, 1), Menge("1.2.10", "1.02", 2, 3, 10), Menge("1.2.10", "1.01", 1, 1, 9.5))
               Dim üs As Dictionary(Of String, Überschrift) = Nothing
               Dim tabelle As DataTable = ds.GetDataTable(üs)
               Dim pivot As DataTable = PivotTabelle.PivotTabelleErstellen(tabelle,
                   New PivotZeilenSpalten({GetType(AttributAufmaßNummerSchlüssel), GetType(AttributAufmaßNummer)}, üs),
                   New PivotZeilenSpalten({GetType(AttributOrdnungszahlGAEB), GetType(AttributOrdnungszahlFormat)}, üs),
                   New PivotZeilenSpalten({GetType(AttributMengeAufmaß)}, üs))
               Dim zeilen As String()() = pivot.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray.Skip(1).Select(Function(x) x.ToString).ToArray).ToArray
               Assert.Equal({"Position§|§Aufmaß", "1", "2"}, zeilen(0))
               Assert.Equal({"1.2.10.", "9,5", "10"}, zeilen(1))
               Assert.Equal({"1.2.20.", "1", ""}, zeilen(2))
               Assert.Equal(3, zeilen.Length)
           End Sub)
    End Sub
End Class
