Imports System.Xml
Imports System.Xml.Serialization

Imports Microsoft.Office.Interop

''' <summary>
''' Repräsentiert einen einzelnen Raum.
''' </summary>
Public Class Raum
    Implements IComparable(Of Raum)

    Private m_raumNummer As String
    Private m_raumBezeichnung As String
    Private m_raumBemerkung As String

    ''' <summary>
    ''' Die Raumnummer.
    ''' </summary>
    ''' <value>Die Raumnummer.</value>
    Public Property RaumNummer() As String
        Get
            Return m_raumNummer
        End Get
        Set(ByVal Wert As String)
            m_raumNummer = Wert
        End Set
    End Property

    ''' <summary>
    ''' Die Raumbezeichnung.
    ''' </summary>
    ''' <value>Die Raumbezeichnung.</value>
    Public Property RaumBezeichnung() As String
        Get
            Return m_raumBezeichnung
        End Get
        Set(ByVal Wert As String)
            m_raumBezeichnung = Wert
        End Set
    End Property

    ''' <summary>
    ''' Eine Bemerkung zu diesem Raum.
    ''' </summary>
    ''' <value>Eine Bemerkung zu diesem Raum.</value>
    Public Property RaumBemerkung() As String
        Get
            Return m_raumBemerkung
        End Get
        Set(ByVal Wert As String)
            m_raumBemerkung = Wert
        End Set
    End Property

    ''' <summary>
    ''' Liefert die ZellArt eines Eintrags der StringArray zurück wie sie von <see cref="ToStringArray"/> geliefert wird.
    ''' </summary>
    ''' <param name="i_index">Der Index in der StringArray.</param>
    ''' <returns>Der Typ des Eintrags.</returns>
    Public Overloads Shared Function GetTypeOfStringArrayElement(ByVal i_index As Integer) As AufmaßLayout.ZellArt
        Select Case i_index
            Case 0
                Return AufmaßLayout.ZellArt.RaumNummer
            Case 1
                Return AufmaßLayout.ZellArt.RaumBezeichnung
            Case 2
                Return AufmaßLayout.ZellArt.RaumBemerkung
        End Select
    End Function

    ''' <summary>
    ''' Liefert den Raum in Form eines String-Arrays zurück.
    ''' </summary>
    ''' <returns>Ein String-Array bestehend aus RaumNummer, RaumBezeichnung, RaumBemerkung.</returns>
    ''' <remarks>Die im Array gespeicherten Informationen sind äquivalent zu den vom statischen Aufruf <c>GetTypeOfStringArrayElement(Integer)</c> zurückgegebenen Typinformationen.</remarks>
    Public Function ToStringArray() As String()
        Return New String() {m_raumNummer, m_raumBezeichnung, m_raumBemerkung}
    End Function

    ''' <summary>
    ''' Vergleicht Räume den Raumnummern der Räume.
    ''' </summary>
    ''' <param name="other">Der andere zu vergleichende Raum.</param>
    ''' <returns>Ein Integer, der angibt welcher der Räume kleiner als der andere ist.</returns>
    Public Function CompareTo(ByVal other As Raum) As Integer Implements IComparable(Of Raum).CompareTo
        Return m_raumNummer.CompareTo(other.m_raumNummer)
    End Function
End Class

''' <summary>
''' Repräsentiert eine Raumliste mit aktuellen Methoden.
''' </summary>
Public Class RL
    Implements IXmlSerializable

    Protected m_rl As New Hashtable
    Private m_dateiname As String
    Private m_logger As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance

    Private m_wb As Excel.Workbook

    ''' <summary>
    ''' Liefert das Schema, das XML für diese Klasse beschreibt.
    ''' </summary>
    ''' <returns>Immer null.</returns>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Liest die Informationen aus einem Reader.
    ''' </summary>
    ''' <param name="reader">Der Reader aus dem gelesen wird.</param>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        m_dateiname = reader.ReadElementString("Dateiname")
    End Sub

    ''' <summary>
    ''' Schreibt das Objekt in ein XmlWriter-Objekt.
    ''' </summary>
    ''' <param name="writer">Der Writer in den geschrieben wird.</param>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteElementString("Dateiname", m_dateiname)
    End Sub

    Public Property Dateiname() As String
        Get
            Return m_dateiname
        End Get
        Set(ByVal Wert As String)
            m_dateiname = Wert
        End Set
    End Property

    Public Property Workbook() As Excel.Workbook
        Get
            Return m_wb
        End Get
        Set(ByVal Wert As Excel.Workbook)
            m_wb = Wert
        End Set
    End Property

    Public Function IstOffen() As Boolean
        Return m_wb IsNot Nothing
    End Function

    ''' <summary>
    ''' Liest eine Liste aus einer VBA-Datei ein.
    ''' </summary>
    ''' <param name="i_dateiname">Der Name der einzulesenden Datei.</param>
    ''' <param name="i_tabellenName">Der Name des einzulesenden Tabellenblattes.</param>
    ''' <param name="überschrift">Gibt an ob die erste Zeile eine Überschrift für die jeweilige Spalte ist.</param>
    ''' <param name="i_strFehlerliste">Eine Liste von Fehlerstring, der beim Import mit Fehlern aufgefüllt wird.</param>
    ''' <returns>Gibt die eingelesene WorkList aus.</returns>
    Public Shared Function RLEinlesen(ByRef i_dateiname As String, ByRef i_tabellenName As String, ByRef überschrift As Boolean, ByRef i_strFehlerliste As Generic.List(Of String)) As RL
        Dim retWorkList As New RL

        Try
            retWorkList = RLEinlesenGeschlossen(i_dateiname, i_tabellenName, überschrift, i_strFehlerliste)
        Catch ex As Exception
            Dim startZeile As Integer = 1

            Dim dy_wb As Excel.Workbook
            Dim openedForRead As Boolean = False
            Try
                dy_wb = g_ExcelApplication.Workbooks(ExtrahiereDateiName(i_dateiname))
            Catch ex2 As Exception
                dy_wb = g_ExcelApplication.Workbooks.Open(i_dateiname, [ReadOnly]:=True)
                openedForRead = True
            End Try

            If i_tabellenName = "" Then
                startZeile = FindeTabellenBlattMitDaten(dy_wb, überschrift)


                retWorkList = RLEinlesenOffen(dy_wb.Sheets(startZeile), überschrift, i_strFehlerliste)
            Else
                'Tabelle mit übergebenem Namen öffnen
                Try
                    retWorkList = RLEinlesenOffen(dy_wb.Sheets(i_tabellenName), überschrift, i_strFehlerliste)
                Catch ex2 As Exception
                    Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RLEinlesen", "Das angegebene Tabellenblatt " + i_tabellenName + " konnte nicht gefunden werden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    retWorkList = RLEinlesenOffen(dy_wb.Sheets(1), überschrift, i_strFehlerliste)
                End Try
            End If

            If openedForRead Then
                dy_wb.Close(False)
            End If
        End Try

        Return retWorkList
    End Function

    ''' <summary>
    ''' Durchsucht die angegebene Datei nach Tabellenblatt mit Daten.
    ''' </summary>
    ''' <param name="i_wb">Die zu durchsuchende Datei.</param>
    ''' <param name="überschrift">Gibt an ob die Tabellen eine Überschrift enthalten.</param>
    ''' <returns>Die Nummer des Tabellenblatts mit Daten. Falls kein Blatt Daten enthält wird 1 zurückgegeben.</returns>
    Private Shared Function FindeTabellenBlattMitDaten(ByRef i_wb As Excel.Workbook, ByRef überschrift As Boolean) As Integer
        Dim i As Integer = 1

        Dim anzahlRows As Integer
        If überschrift Then
            anzahlRows = 1
        Else : anzahlRows = 0
        End If

        While ((i <= i_wb.Sheets.Count) AndAlso ((i_wb.Sheets(i).UsedRange.Rows.Count <= anzahlRows) OrElse (i_wb.Sheets(i).UsedRange.Cells(1, 1).Value Is Nothing)))
            i += 1
        End While

        If i > i_wb.Sheets.Count Then
            i = 1
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RLEinlesen", "Es wurden keine Daten in der angegebenen Datei gefunden!", Nachrichtensteuerung.NachrichtenStil.Warnung)
        Else
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RLEinlesen", "Es wurden Daten gefunden in Blatt " + i.ToString, Nachrichtensteuerung.NachrichtenStil.Warnung)
        End If

        Return i
    End Function

    ''' <summary>
    ''' Liest die Daten aus einem Excel-Tabellenblatt in eine WorkList ein.
    ''' </summary>
    ''' <param name="i_sheet">Die einzulesende Tabelle.</param>
    ''' <param name="überschrift">Gibt an ob die erste Zeile eine Überschrift für die jeweilige Spalte ist.</param>
    ''' <returns>Gibt die eingelesene WorkList aus.</returns>
    Private Shared Function RLEinlesenOffen(ByVal i_sheet As Excel.Worksheet, ByRef überschrift As Boolean, ByRef i_strFehlerliste As Generic.List(Of String)) As RL
        Dim i As Integer
        Dim rl As New RL
        Dim raum As Raum
        Dim raumNr, raumBez As String

        'Zeilen nach oben verschieben wenn Kopfdaten vorhanden sind
        Dim startZeile As Integer
        If überschrift Then
            startZeile = 2
        Else
            startZeile = 1
        End If

        Try
            'Daten einlesen
            For i = startZeile + i_sheet.UsedRange.Row - 1 To i_sheet.UsedRange.Rows.Count + i_sheet.UsedRange.Row - 1
                raum = New Raum
                'Daten in listen einfügen
                Try
                    raumNr = GetCellValueAsString(i_sheet, i, 1).Trim
                    raumBez = GetCellValueAsString(i_sheet, i, 2).Trim
                Catch
                    Continue For
                End Try

                If raumNr <> "" Then
                    raum.RaumNummer = raumNr
                    raum.RaumBezeichnung = raumBez
                    Try
                        rl.RaumEinfügen(raum)
                    Catch rlDraume As RL.RLDoppelteRäumeException
                        i_strFehlerliste.Add("Zeile " + i.ToString + ", Raum " + raumNr + ": " + rlDraume.Message)
                        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RL RLEinlesen", rlDraume.Message, Nachrichtensteuerung.NachrichtenStil.Warnung)
                    End Try
                End If
            Next i

        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RL RLEinlesen", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try

        Return rl
    End Function


    ''' <summary>
    ''' Liest die Daten aus Excel-Tabelle in eine Raumliste ein.
    ''' </summary>
    ''' <param name="i_dateiname">Die einzulesende Datei.</param>
    ''' <param name="i_tabellenName">Der Name der einzulesenden Tabelle.</param>
    ''' <param name="überschrift">Gibt an ob die erste Zeile eine Überschrift für die jeweilige Spalte ist.</param>
    ''' <returns>Gibt die eingelesene RL aus.</returns>
    Private Shared Function RLEinlesenGeschlossen(ByRef i_dateiname As String, ByRef i_tabellenName As String, ByRef überschrift As Boolean, ByRef i_strFehlerliste As Generic.List(Of String)) As RL
        Dim adoVerb As New ADODBVerbindung(i_dateiname)
        Dim i, j As Integer
        Dim letzteZeile, anzZeilen As Integer
        Dim raum As Raum
        Dim raumNr, raumBez As String
        Dim rl As New RL

        'Zeilen finden in denen Daten eingetragen sind
        letzteZeile = adoVerb.LetzteBelegteZeile(i_tabellenName)
        'Array aus Daten erzeugen, in denen die Daten abgelegt werden
        Dim daten(,) As Object
        'Definieren der Bereichsgrenzen zum Einlesen der Daten
        Dim datenbereich As New AufmaßLayout.Zellbereich(1, 1, letzteZeile, 2)
        'Einlesen der Daten in Objekt-Array
        daten = adoVerb.LeseBereich(i_tabellenName, datenbereich)
        adoVerb.Close()

        anzZeilen = daten.GetUpperBound(1)

        'Zeilen nach oben verschieben wenn Kopfdaten vorhanden sind
        Dim startZeile As Integer
        If überschrift Then
            startZeile = 1
        Else
            startZeile = 0
        End If

        Try
            'Daten einlesen
            For j = startZeile To daten.GetUpperBound(1)
                raum = New Raum
                'Daten in listen einfügen
                Try
                    raumNr = daten(0, j).ToString.Trim
                Catch ex As Exception
                    raumNr = ""
                End Try

                If raumNr <> "" Then
                    raumBez = daten(1, j).ToString.Trim
                    raum.RaumNummer = raumNr
                    raum.RaumBezeichnung = raumBez
                    Try
                        rl.RaumEinfügen(raum)
                    Catch rlDraume As RL.RLDoppelteRäumeException
                        i_strFehlerliste.Add("Zeile " + (j + 1).ToString + ", Raum " + raumNr + ": " + rlDraume.Message)
                        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RL RLEinlesen", rlDraume.Message, Nachrichtensteuerung.NachrichtenStil.Warnung)
                    End Try
                End If
            Next

        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht("RL RLEinlesen", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try

        Return rl
    End Function

    ''' <summary>
    ''' Liefert den Raum zu einer bestimmten Raumnummer zurück.
    ''' </summary>
    ''' <param name="i_raumnr">Die gewünschte Raumnummer.</param>
    ''' <returns>Der gewünschte Raum.</returns>
    Public Function GetRaumAusNummer(ByRef i_raumnr As String) As Raum
        i_raumnr = i_raumnr.Trim
        If m_rl.Contains(i_raumnr) Then

            Return DirectCast(m_rl.Item(i_raumnr), Raum)
        Else

            Throw New RLRaumNichtVorhandenException
        End If
    End Function

    Public Sub RaumEinfügen(ByVal i_raum As Raum)
        If m_rl.ContainsKey(i_raum.RaumNummer) Then

            Throw New RLDoppelteRäumeException(i_raum.RaumNummer)
        End If

        m_rl.Add(i_raum.RaumNummer, i_raum)
    End Sub

    Public Function AnzahlRäume() As Integer
        Return m_rl.Count
    End Function

    Public Function StringToRaum(ByRef i_raum As String) As Raum
        Dim raum As String = i_raum.Substring(0, i_raum.LastIndexOf("-") - 1).Trim

        'Suche nach vollständiger Übereinstimmung
        If m_rl.ContainsKey(raum) Then

            Return DirectCast(m_rl.Item(raum), Raum)
        Else
            'Suche wenn abgeschnittenen Teile probeweise entfernt werden
            'Abbruch wenn links kein "-" mehr vorhanden ist
            Do While raum.LastIndexOf("-") <> -1
                raum = raum.Substring(0, raum.LastIndexOf("-") - 1).Trim

                If m_rl.ContainsKey(raum) Then

                    Return DirectCast(m_rl.Item(raum), Raum)
                End If
            Loop
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert den Raum der mit der Raumnummer übereinstimmt.
    ''' </summary>
    ''' <param name="i_raumNr">Die Raumnummer.</param>
    ''' <returns>Der Raum mit der entsprechen Raumnummer.</returns>
    Public Function RaumnummerToRaum(ByRef i_raumNr As String) As Raum
        If m_rl.ContainsKey(i_raumNr) Then

            Return DirectCast(m_rl.Item(i_raumNr), Raum)
        End If

        Return Nothing
    End Function

    Public Function ToDropdownStringArray() As String()
        Dim raum As Raum
        Dim retArray(m_rl.Count - 1) As String
        Dim counter As Integer = 0

        Dim values(m_rl.Count - 1) As String
        m_rl.Keys.CopyTo(values, 0)
        Array.Sort(values)

        For Each raumNr As String In values
            raum = DirectCast(m_rl.Item(raumNr), Raum)
            retArray(counter) = raum.RaumNummer + " - " + raum.RaumBezeichnung
            counter += 1
        Next

        Return retArray
    End Function

    Public Function ToRaumStringArray() As String()
        Dim raum As Raum
        Dim retArray(m_rl.Count - 1) As String
        Dim counter As Integer = 0

        Dim values(m_rl.Count - 1) As String
        m_rl.Keys.CopyTo(values, 0)
        Array.Sort(values)

        For Each raumNr As String In values
            raum = DirectCast(m_rl.Item(raumNr), Raum)
            retArray(counter) = raum.RaumNummer
            counter += 1
        Next

        Return retArray
    End Function

    ''' <summary>
    ''' Schreibt die Raumliste in eine Tabelle.
    ''' </summary>
    ''' <param name="xlSheet">Die zu beschreibende Tabelle.</param>
    Public Sub PrintToWorksheet(ByRef xlSheet As Excel.Worksheet)
        Dim roomNr As String
        Dim room As Raum
        Dim counter As Integer = 0

        Dim values(m_rl.Count - 1) As String
        Dim raumListe(m_rl.Count - 1, 2) As String
        Dim head(1, 2) As String

        xlSheet.UsedRange.Delete()

        head(0, 0) = "Raumbezeichnung"
        head(0, 1) = "Kurzbeschreibung"

        m_rl.Keys.CopyTo(values, 0)
        Array.Sort(values)

        For Each roomNr In values
            room = DirectCast(m_rl.Item(roomNr), Raum)
            raumListe(counter, 0) = room.RaumNummer
            raumListe(counter, 1) = room.RaumBezeichnung
            counter += 1
        Next

        With xlSheet
            Dim raumHeader = .Range(.Cells(1, 1), .Cells(1, 2))
            raumHeader.Value = head

            'Überschrift fett
            raumHeader.Font.Bold = True

            'Spaltbreite anpassen
            With .Columns("A")
                .ColumnWidth = 21
                .NumberFormat = "@"
            End With
            With .Columns("B")
                .ColumnWidth = 28
                .NumberFormat = "@"
            End With

            If m_rl.Count > 0 Then .Range(.Cells(2, 1), .Cells(m_rl.Count + 1, 2)).Value = raumListe
        End With
    End Sub

    Public Function EnthältRaum(ByVal raum As String) As Boolean
        Try
            Return m_rl.Contains(raum)
        Catch
            Return False
        End Try
    End Function

    Public Function GetRäume() As Generic.List(Of Raum)
        GetRäume = New Generic.List(Of Raum)

        For Each Raum As Raum In m_rl.Values
            GetRäume.Add(Raum)
        Next
    End Function

    ''' <summary>
    ''' Die Basisklasse für Ausnahmen der RL.
    ''' </summary>
    Public Class RLException
        Inherits ApplicationException

        Sub New()
            MyBase.New("Die Raumliste konnte nicht vollständig eingelesen werden!")
        End Sub

        Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class

    ''' <summary>
    ''' Ausnahme zur Darstellung wenn ein Raum doppelt existiert.
    ''' </summary>
    Public Class RLDoppelteRäumeException
        Inherits RL.RLException

        Sub New()
            MyBase.New("Der Raum ist doppelt in der Raumliste vorhanden!")
        End Sub

        Sub New(ByVal i_raum As String)
            MyBase.New("Der Raum " & i_raum & " ist doppelt in der Raumliste vorhanden!")
        End Sub
    End Class

    ''' <summary>
    ''' Ausnahme zur Darstellung wenn ein Raum nicht existiert.
    ''' </summary>
    Public Class RLRaumNichtVorhandenException
        Inherits RL.RLException

        Sub New()
            MyBase.New("Der Raum ist nicht in der Raumliste vorhanden!")
        End Sub

        Sub New(ByVal i_raum As String)
            MyBase.New("Der Raum " & i_raum & " ist nicht in der Raumliste vorhanden!")
        End Sub
    End Class
End Class
