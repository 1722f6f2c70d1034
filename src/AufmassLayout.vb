' Describes where each kind of cell lies on an Excel measurement sheet and maps between cells and
' those kinds. AufmaßLayout stores a positions span, a rooms span, one orientation flag and a
' single row-or-column index for each attribute strip, and builds Zellbereich rectangles from them
' on demand; header fields are kept as fixed Zellbereich areas. GetZellArt classifies a cell, the
' GetZelleFür… methods find the related key or strip cell of the same position or room, and the
' Sammel functions return lists of A1 addresses. Layouts are loaded and saved through
' XMLDeserialize and XMLSerialize, which run through the IXmlSerializable members of all three
' classes in one fixed element order.
Imports System.Xml.Serialization
Imports Microsoft.Office.Interop

Public Class AufmaßLayout
    Implements IXmlSerializable

#Region "Public Objekt Definitionen"
    ''' <summary>
    ''' Kinds of cell the layout can report. GetZellArt returns one of them for any cell, with
    ''' Außerhalb when no area matches, while GetZellBereich accepts every kind except Außerhalb.
    ''' </summary>
    Public Enum ZellArt
        LVPosition
        LVKurzbeschreibung ' oder triggert das Popupfenster für LV-Auswahl
        LVMenge
        LVEinheit
        LVEinzelpreis
        LVGesamtpreis
        RaumNummer ' oder triggert das Popupfenster für LV-Auswahl
        RaumBezeichnung
        RaumBemerkung
        AufmaßMenge ' alle Bereiche der Mengenaufteilung für Räume und Positionen
        AufmaßNummer
        AufmaßDatum
        Bauvorhaben1
        Bauvorhaben2
        BlattKommentar
        AufmaßKommentar
        KommentarZeilenZaehler
        ProjektName
        Auftragnehmer1
        Auftragnehmer2
        Zwischensumme
        Blattsumme
        Übertrag
        LaufendeMengenSumme
        Außerhalb
    End Enum

#Region " Sub-Class Zeile Spalte Bereich"
    ''' <summary>
    ''' A one-dimensional inclusive interval of row or column numbers. Zellbereich pairs two of
    ''' them, and AufmaßLayout uses single ones for the positions span and the rooms span. Start and
    ''' Ende stay 0 after the parameterless constructor until ReadXml fills them.
    ''' </summary>
    Public Class ZeileSpalteBereich
        Implements IXmlSerializable
        Private m_start, m_ende As Integer

        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
            Throw New NotImplementedException
        End Function
        ''' <summary>
        ''' Reads the Start and Ende child elements in that order. The element text is converted
        ''' implicitly to Integer, so a missing element or non-numeric text throws and aborts the
        ''' surrounding read.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements IXmlSerializable.ReadXml
            m_start = reader.ReadElementString("Start")
            m_ende = reader.ReadElementString("Ende")
        End Sub
        ''' <summary>
        ''' Mirrors ReadXml: Start is written before Ende, both as plain decimal text.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteElementString("Start", m_start.ToString)
            writer.WriteElementString("Ende", m_ende.ToString)
        End Sub
        ''' <summary>
        ''' Needed on the XML path: Zellbereich creates empty instances here and ReadXml fills them
        ''' in place afterwards.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal i_start As Integer, ByVal i_end As Integer)
            m_start = i_start
            m_ende = i_end
        End Sub
        Public ReadOnly Property Start() As Integer
            Get
                Return m_start
            End Get
        End Property
        Public ReadOnly Property Ende() As Integer
            Get
                Return m_ende
            End Get
        End Property
    End Class
#End Region
#Region "Sub-Class Zell Bereich"
    ''' <summary>
    ''' A rectangle on the sheet, held as a row interval and a column interval, both inclusive. It
    ''' turns itself into an A1 address and tests whether a given cell lies inside.
    ''' </summary>
    Public Class Zellbereich
        Implements IXmlSerializable
        ' can be either columns to a row (for row > 0) or rows to a column (col > 0). So both 0 is impossible.
        Private m_zeile As ZeileSpalteBereich
        ''' <summary>
        ''' A default-constructed Zellbereich has all bounds at 0. No Excel cell falls into it,
        ''' because rows and columns start at 1, and GetRangeString turns it into an empty string.
        ''' </summary>
        Private m_spalte As ZeileSpalteBereich

#Region "Public Objekt Definitionen"
        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function
        ''' <summary>
        ''' Expects a Zeile wrapper followed by a Spalte wrapper, each holding Start and Ende. The
        ''' intervals are filled in place, so m_zeile and m_spalte must already exist, as the
        ''' parameterless and the four-integer constructors ensure.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements IXmlSerializable.ReadXml
            reader.ReadStartElement("Zeile")
            m_zeile.ReadXml(reader)
            reader.ReadEndElement()
            reader.ReadStartElement("Spalte")
            m_spalte.ReadXml(reader)
            reader.ReadEndElement()
        End Sub
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Zeile")
            m_zeile.WriteXml(writer)
            writer.WriteEndElement()
            writer.WriteStartElement("Spalte")
            m_spalte.WriteXml(writer)
            writer.WriteEndElement()

        End Sub
        ''' <summary>
        ''' Used by the AufmaßLayout constructor and as the empty fallback in AufmaßLayout.ReadXml.
        ''' The bounds stay 0, so the area matches no cell until it is read from XML.
        ''' </summary>
        Public Sub New()
            m_zeile = New ZeileSpalteBereich
            m_spalte = New ZeileSpalteBereich
        End Sub
        ''' <summary>
        ''' Argument order is start row, start column, end row, end column. For example New
        ''' Zellbereich(3, 2, 5, 4) spans rows 3 to 5 and columns 2 to 4, which GetRangeString shows
        ''' as B3:D5.
        ''' </summary>
        Public Sub New(ByVal i_startZeile As Integer, ByVal i_startSpalte As Integer, ByVal i_endZeile As Integer, ByVal i_endSpalte As Integer)
            m_zeile = New ZeileSpalteBereich(i_startZeile, i_endZeile)
            m_spalte = New ZeileSpalteBereich(i_startSpalte, i_endSpalte)
        End Sub
        ''' <summary>
        ''' Keeps the given interval objects themselves rather than copies, so ReadXml on this
        ''' Zellbereich writes into those same objects.
        ''' </summary>
        Public Sub New(ByVal i_zeile As ZeileSpalteBereich, ByVal i_spalte As ZeileSpalteBereich)
            m_zeile = i_zeile
            m_spalte = i_spalte
        End Sub
        Public ReadOnly Property StartZeile() As Integer
            Get
                Return m_zeile.Start
            End Get
        End Property
        Public ReadOnly Property EndZeile() As Integer
            Get
                Return m_zeile.Ende
            End Get
        End Property
        Public ReadOnly Property StartSpalte() As Integer
            Get
                Return m_spalte.Start
            End Get
        End Property
        Public ReadOnly Property EndSpalte() As Integer
            Get
                Return m_spalte.Ende
            End Get
        End Property
        ''' <summary>
        ''' Builds an A1 reference by converting both column numbers with KonvSpaltenNrInBuchstabe
        ''' and appending the row numbers. With start column 2, start row 3, end column 4 and end
        ''' row 5 the result is B3:D5. Any bound below 1 yields an empty string, which also keeps 0
        ''' and negative numbers away from KonvSpaltenNrInBuchstabe.
        ''' </summary>
        Public Function GetRangeString() As String
            Dim l_str As String
            If m_spalte.Start < 1 OrElse m_zeile.Start < 1 OrElse m_spalte.Ende < 1 OrElse m_zeile.Ende < 1 Then
                l_str = ""
            Else
                l_str = KonvSpaltenNrInBuchstabe(m_spalte.Start) & m_zeile.Start.ToString & ":" & KonvSpaltenNrInBuchstabe(m_spalte.Ende) & m_zeile.Ende.ToString
            End If
            Return l_str
        End Function
        ''' <summary>
        ''' Tests an Excel range by its Row and Column, which refer to its top-left cell, so only
        ''' that cell of a multi-cell range is considered.
        ''' </summary>
        Public Function IstTargetInBereich(ByRef i_target As Excel.Range) As Boolean
            Return IstTargetInBereich(i_target.Row, i_target.Column)
        End Function

        ''' <summary>
        ''' Inclusive on all four bounds. Callers in AufmaßLayout also pass a fixed strip index
        ''' together with one coordinate of the target. That turns this into a check that the
        ''' target's column (or row) lies within the positions or rooms span.
        ''' </summary>
        Public Function IstTargetInBereich(ByRef i_zeile As Integer, ByRef i_spalte As Integer) As Boolean
            Dim l_bBereich As Boolean

            l_bBereich = False

            If i_spalte >= StartSpalte AndAlso i_spalte <= EndSpalte AndAlso i_zeile >= StartZeile AndAlso i_zeile <= EndZeile Then
                l_bBereich = True
            End If

            Return l_bBereich
        End Function
#End Region
    End Class
#End Region
#End Region

#Region "Member der AufmaßLayout Klasse"
    ''' <summary>
    ''' Template name. XMLDeserialize sets it from the loaded file path and the Vorlage property can
    ''' replace it; WriteXmlKurz writes it.
    ''' </summary>
    Private m_vorlage As String

    ' saves if positions come in columns (one flex per column) or in rows (one flex per row)
    Dim m_posInfoBereich, m_raumInfoBereich As ZeileSpalteBereich
    ''' <summary>
    ''' When true, m_posInfoBereich holds column numbers, m_raumInfoBereich holds row numbers, and
    ''' every position attribute index below is a row. When false these roles swap. Room attribute
    ''' indices always take the role opposite to the position ones.
    ''' </summary>
    Dim m_posInSpalten As Boolean                  ' true if each position (BOX) has each info in a different column
    ''' <summary>
    ''' Each index places one strip. A value of 0, which is the default and what ReadXml stores for
    ''' a missing Uebertrag or LaufendeMengenSumme, puts the strip on row or column 0, so it matches
    ''' no cell and its address string is empty.
    ''' </summary>
    Dim m_posNrBereich As Integer                  ' col or row
    Dim m_übertragZeileSpalte As Integer
    Dim m_laufendeMengeZeileSpalte As Integer
    Dim m_raumNrBereich As Integer                 ' col or row
    Dim m_raumBezeichnungZeileSpalte As Integer
    Dim m_raumBemerkungZeileSpalte As Integer
    Dim m_posKurztextZeileSpalte As Integer        ' col or row
    Dim m_posEinheitZeileSpalte As Integer
    Dim m_posZwischensummeZeileSpalte As Integer
    Dim m_posBlattsummeZeileSpalte As Integer
    Dim m_posEinzelpreisZeileSpalte As Integer
    Dim m_posAnzahlLVZeileSpalte As Integer
    Dim m_posGesamtpreisLVZeileSpalte As Integer
    ''' <summary>
    ''' Header areas are kept as fixed rectangles instead of being derived from the orientation.
    ''' GetZellArt and the Sammel functions dereference each of them directly, so none may be
    ''' Nothing when those are called.
    ''' </summary>
    Dim m_projektNameBereich As Zellbereich
    Dim m_AN1Bereich As Zellbereich
    Dim m_AN2Bereich As Zellbereich
    Dim m_BV1Bereich As Zellbereich
    Dim m_BV2Bereich As Zellbereich
    Dim m_blattKommentarBereich As Zellbereich
    Dim m_zeilenZaehlerBereich As Zellbereich
    Dim m_AufmaßNrBereich As Zellbereich
    Dim m_AufmaßDatumBereich As Zellbereich
    Dim m_AufmaßKommentarBereich As Zellbereich
#End Region

#Region "Public Aufmaß Layout Funktionen"
    ''' <summary>
    ''' Loads a layout file: XmlSerializer creates an instance through the parameterless constructor
    ''' and then calls ReadXml on it. l_schritt records how far the load got (1 building the
    ''' serializer, 2 opening the file, 3 deserialising, 4 setting the template name), so the user
    ''' message names the failing step before the exception is passed on.
    ''' </summary>
    Public Shared Function XMLDeserialize(ByVal i_vorlage As String) As AufmaßLayout
        Dim l_schritt As Integer = 0
        Try
            l_schritt = 1
            Dim l_deserializer As XmlSerializer = New XmlSerializer(GetType(AufmaßLayout))
            l_schritt = 2
            Using l_streamReader As New System.IO.StreamReader(i_vorlage)
                l_schritt = 3
                Dim l_datenNeu As AufmaßLayout
                ' XmlSerializer wraps exceptions raised inside ReadXml, so for a bad document
                ' e.Message in the Catch is the serializer's message about the document position.
                l_datenNeu = l_deserializer.Deserialize(l_streamReader)
                l_schritt = 4
                ' The XML carries no template name, so it is derived from the path here; the
                ' derived name comes from the WorksheetFunktionen helpers.
                l_datenNeu.m_vorlage = WorksheetFunktionen.EntferneDateiEndung(WorksheetFunktionen.ExtrahiereDateiName(i_vorlage))
                Return l_datenNeu
            End Using
        Catch e As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Fehler beim Deserialisieren der Datei " & i_vorlage & ": Nr. " & l_schritt.ToString & ", " & e.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw e
        End Try
    End Function
    ''' <summary>
    ''' Writes this layout to the given path through XmlSerializer, which calls WriteXml below;
    ''' StreamWriter replaces an existing file. Because the template name is not stored, reloading
    ''' takes it from the file path again.
    ''' </summary>
    Public Sub XMLSerialize(ByVal i_dateiname As String)
        Dim l_serializer = New XmlSerializer(Me.GetType)
        Using l_writer = New System.IO.StreamWriter(i_dateiname)
            l_serializer.Serialize(l_writer, Me)
        End Using
    End Sub
    ''' <summary>
    ''' Creates every interval and header area empty so ReadXml can fill them in place. ReadXml
    ''' calls into these objects and cannot work without them.
    ''' </summary>
    Public Sub New()
        m_posInfoBereich = New ZeileSpalteBereich
        m_raumInfoBereich = New ZeileSpalteBereich
        m_projektNameBereich = New Zellbereich
        m_AN1Bereich = New Zellbereich
        m_AN2Bereich = New Zellbereich
        m_BV1Bereich = New Zellbereich
        m_BV2Bereich = New Zellbereich
        m_blattKommentarBereich = New Zellbereich
        m_zeilenZaehlerBereich = New Zellbereich
        m_AufmaßNrBereich = New Zellbereich
        m_AufmaßDatumBereich = New Zellbereich
        m_AufmaßKommentarBereich = New Zellbereich
    End Sub
    ''' <summary>
    ''' Builds a layout in code. Zellbereich arguments that are left out stay Nothing, so every
    ''' header area should be supplied when GetZellArt or the Sammel functions will be used.
    ''' m_laufendeMengeZeileSpalte is not among the parameters and stays 0, like any omitted integer
    ''' index, so that strip matches no cell.
    ''' </summary>
    Public Sub New(ByVal i_AufmaßNrBereich As Zellbereich, ByVal i_posInSpalten As Boolean, ByVal i_posInfoBereich As ZeileSpalteBereich, ByVal i_raumInfoBereich As ZeileSpalteBereich, ByVal i_posNrBereich As Integer, ByVal i_raumNrBereich As Integer, Optional ByVal i_posKurztextBereich As Integer = 0, Optional ByVal i_posEinheitBereich As Integer = 0, Optional ByVal i_posBlattsummeBereich As Integer = 0, Optional ByVal i_posZwischensummeBereich As Integer = 0, Optional ByVal i_raumBezeichnungBereich As Integer = 0, Optional ByVal i_raumBemerkungBereich As Integer = 0, Optional ByVal i_posEinzelpreisBereich As Integer = 0, Optional ByVal i_posAnzahlLVBereich As Integer = 0, Optional ByVal i_posGesamtpreisLVBereich As Integer = 0, Optional ByVal i_projektNameBereich As Zellbereich = Nothing, Optional ByVal i_AN1Bereich As Zellbereich = Nothing, Optional ByVal i_AN2Bereich As Zellbereich = Nothing, Optional ByVal i_BV1Bereich As Zellbereich = Nothing, Optional ByVal i_BV2Bereich As Zellbereich = Nothing, Optional ByVal i_blattKommentarBereich As Zellbereich = Nothing, Optional ByVal i_zeilenZaehlerBereich As Zellbereich = Nothing, Optional ByVal i_AufmaßDatumBereich As Zellbereich = Nothing, Optional ByVal i_AufmaßKommentarBereich As Zellbereich = Nothing, Optional ByVal i_übertragsBereich As Integer = 0)
        m_AufmaßNrBereich = i_AufmaßNrBereich
        m_posInSpalten = i_posInSpalten
        m_posInfoBereich = i_posInfoBereich
        m_raumInfoBereich = i_raumInfoBereich
        m_posNrBereich = i_posNrBereich
        m_raumNrBereich = i_raumNrBereich
        m_posKurztextZeileSpalte = i_posKurztextBereich
        m_posEinheitZeileSpalte = i_posEinheitBereich
        m_posEinzelpreisZeileSpalte = i_posEinzelpreisBereich
        m_posAnzahlLVZeileSpalte = i_posAnzahlLVBereich
        m_posGesamtpreisLVZeileSpalte = i_posGesamtpreisLVBereich
        m_raumBezeichnungZeileSpalte = i_raumBezeichnungBereich
        m_raumBemerkungZeileSpalte = i_raumBemerkungBereich
        m_projektNameBereich = i_projektNameBereich
        m_AN1Bereich = i_AN1Bereich
        m_AN2Bereich = i_AN2Bereich
        m_BV1Bereich = i_BV1Bereich
        m_BV2Bereich = i_BV2Bereich
        m_blattKommentarBereich = i_blattKommentarBereich
        m_zeilenZaehlerBereich = i_zeilenZaehlerBereich
        m_AufmaßDatumBereich = i_AufmaßDatumBereich
        m_AufmaßKommentarBereich = i_AufmaßKommentarBereich
        m_posZwischensummeZeileSpalte = i_posZwischensummeBereich
        m_posBlattsummeZeileSpalte = i_posBlattsummeBereich
        m_übertragZeileSpalte = i_übertragsBereich
    End Sub
    ''' <summary>
    ''' Given a cell and a key kind, returns {row, column} of the key cell that belongs to the same
    ''' position or room, or {-1, -1}. Only the key kinds LVPosition, LVKurzbeschreibung, LVEinheit,
    ''' RaumNummer and RaumBemerkung are handled; any other key, RaumBezeichnung included, falls to
    ''' Case Else.
    ''' </summary>
    Public Function GetZelleFürKeyEintrag(ByRef i_target As Excel.Range, ByRef i_keyzellart As ZellArt) As Integer()
        'returns a integer pointing to the target.column or target.row
        Dim l_zellArt As ZellArt = GetZellArt(i_target)
        ' A target of any other kind, header areas and Außerhalb included, returns {-1, -1} before
        ' the key is looked at.
        If l_zellArt <> ZellArt.LVPosition AndAlso l_zellArt <> ZellArt.LVKurzbeschreibung AndAlso l_zellArt <> ZellArt.LVEinheit AndAlso l_zellArt <> ZellArt.RaumNummer AndAlso l_zellArt <> ZellArt.RaumBezeichnung AndAlso l_zellArt <> ZellArt.RaumBemerkung AndAlso l_zellArt <> ZellArt.AufmaßMenge AndAlso l_zellArt <> ZellArt.Übertrag AndAlso l_zellArt <> ZellArt.Blattsumme Then Return {-1  ,-1}
        Select Case i_keyzellart
            Case ZellArt.LVPosition
                If m_posInSpalten Then
                    ' The strip row is paired with the target's column, so the test only checks
                    ' that the column lies within the positions span. Example: strip row 4,
                    ' positions in columns 5 to 10, target at row 20 column 7 gives {4, 7}; a
                    ' target in column 12 gives {-1, -1}.
                    Return If(GetPositionsNrBereich.IstTargetInBereich(m_posNrBereich, i_target.Column), {m_posNrBereich, i_target.Column}, {-1, -1})
                Else
                    Return If(GetPositionsNrBereich.IstTargetInBereich(i_target.Row, m_posNrBereich), {i_target.Row, m_posNrBereich}, {-1, -1})
                End If
            Case ZellArt.LVKurzbeschreibung
                If m_posInSpalten Then
                    Return If(GetPositionsKurztextBereich.IstTargetInBereich(m_posKurztextZeileSpalte, i_target.Column), {m_posKurztextZeileSpalte, i_target.Column}, {-1, -1})
                Else
                    Return If(GetPositionsKurztextBereich.IstTargetInBereich(i_target.Row, m_posKurztextZeileSpalte), {i_target.Row, m_posKurztextZeileSpalte}, {-1, -1})
                End If
            Case ZellArt.LVEinheit
                If m_posInSpalten Then
                    Return If(GetPositionsEinheitBereich.IstTargetInBereich(m_posEinheitZeileSpalte, i_target.Column), {m_posEinheitZeileSpalte, i_target.Column}, {-1, -1})
                Else
                    Return If(GetPositionsEinheitBereich.IstTargetInBereich(i_target.Row, m_posEinheitZeileSpalte), {i_target.Row, m_posEinheitZeileSpalte}, {-1, -1})
                End If
            Case ZellArt.RaumNummer
                ' Room strips have the opposite orientation. With positions in rows, as in this
                ' branch, the room number sits in row m_raumNrBereich across the rooms' columns,
                ' so the target's column is tested against the rooms span.
                If Not m_posInSpalten Then
                    Return If(GetRaumNrBereich.IstTargetInBereich(m_raumNrBereich, i_target.Column), {m_raumNrBereich, i_target.Column}, {-1, -1})
                Else
                    Return If(GetRaumNrBereich.IstTargetInBereich(i_target.Row, m_raumNrBereich), {i_target.Row, m_raumNrBereich}, {-1, -1})
                End If
            Case ZellArt.RaumBemerkung
                If Not m_posInSpalten Then
                    Return If(GetRaumBemerkungBereich.IstTargetInBereich(m_raumBemerkungZeileSpalte, i_target.Column), {m_raumBemerkungZeileSpalte, i_target.Column}, {-1, -1})
                Else
                    Return If(GetRaumBemerkungBereich.IstTargetInBereich(i_target.Row, m_raumBemerkungZeileSpalte), {i_target.Row, m_raumBemerkungZeileSpalte}, {-1, -1})
                End If
            Case Else : Return {-1  ,-1}
        End Select
    End Function
    ''' <summary>
    ''' Works like GetZelleFürKeyEintrag but starts from a cell already known to be the key,
    ''' i_targetKey, and does no range check. It keeps that cell's column (positions in columns) or
    ''' row and puts in the strip index of the requested kind. Unsupported pairs, such as a position
    ''' kind asked for with a RaumNummer key, fall through to {-1, -1}.
    ''' </summary>
    Public Function GetZelleFürKeyZellArt(ByVal i_targetZellArt As ZellArt, ByVal i_targetKey As Excel.Range, ByVal i_keyZellArt As ZellArt) As Integer()
        'returns a integer pointing to the target.column or target.row
        ' like above, just that the cell is returned and this here works for cases where i_Key is given in ZellArt, the target can be multiple cells (e.g. entire Positionsblock)
        Select Case i_keyZellArt
            Case ZellArt.LVPosition
                Select Case i_targetZellArt
                    Case ZellArt.LVPosition : Return If(m_posInSpalten, {m_posNrBereich, i_targetKey.Column}, {i_targetKey.Row, m_posNrBereich})
                    ' Example: positions in columns, Kurztext strip in row 6, key cell at row 4
                    ' column 7 gives {6, 7}.
                    Case ZellArt.LVKurzbeschreibung : Return If(m_posInSpalten, {m_posKurztextZeileSpalte, i_targetKey.Column}, {i_targetKey.Row, m_posKurztextZeileSpalte})
                    Case ZellArt.LVEinheit : Return If(m_posInSpalten, {m_posEinheitZeileSpalte, i_targetKey.Column}, {i_targetKey.Row, m_posEinheitZeileSpalte})
                    Case ZellArt.LVEinzelpreis : Return If(m_posInSpalten, {m_posEinzelpreisZeileSpalte, i_targetKey.Column}, {i_targetKey.Row, m_posEinzelpreisZeileSpalte})
                    Case ZellArt.LVMenge : Return If(m_posInSpalten, {m_posAnzahlLVZeileSpalte, i_targetKey.Column}, {i_targetKey.Row, m_posAnzahlLVZeileSpalte})
                    Case ZellArt.LVGesamtpreis : Return If(m_posInSpalten, {m_posGesamtpreisLVZeileSpalte, i_targetKey.Column}, {i_targetKey.Row, m_posGesamtpreisLVZeileSpalte})
                End Select
            Case ZellArt.RaumNummer
                Select Case i_targetZellArt
                    ' Rooms run perpendicular to positions, so here the key's row is kept when
                    ' positions are in columns and its column otherwise.
                    Case ZellArt.RaumNummer : Return If(m_posInSpalten, {i_targetKey.Row, m_raumNrBereich}, {m_raumNrBereich, i_targetKey.Column})
                    Case ZellArt.RaumBezeichnung : Return If(m_posInSpalten, {i_targetKey.Row, m_raumBezeichnungZeileSpalte}, {m_raumBezeichnungZeileSpalte, i_targetKey.Column})
                    Case ZellArt.RaumBemerkung : Return If(m_posInSpalten, {i_targetKey.Row, m_raumBemerkungZeileSpalte}, {m_raumBemerkungZeileSpalte, i_targetKey.Column})
                End Select
        End Select
        Return {-1  ,-1}
    End Function
    ''' <summary>
    ''' The quantity grid is where the positions span and the rooms span cross. Example: positions
    ''' in columns 5 to 10 and rooms in rows 8 to 40 give rows 8 to 40 and columns 5 to 10, address
    ''' E8:J40.
    ''' </summary>
    Private Function GetMengenBereich() As Zellbereich
        If Me.m_posInSpalten Then
            Return New Zellbereich(m_raumInfoBereich.Start, m_posInfoBereich.Start, m_raumInfoBereich.Ende, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_raumInfoBereich.Start, m_posInfoBereich.Ende, m_raumInfoBereich.Ende)
        End If
    End Function
    ''' <summary>
    ''' Each position strip is one row (positions in columns) or one column (positions in rows) at
    ''' its stored index, stretched over the positions span; the strip builders below follow the
    ''' same pattern with their own index. Every call builds a new Zellbereich, so the result always
    ''' reflects the current fields.
    ''' </summary>
    Private Function GetPositionsNrBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posNrBereich, m_posInfoBereich.Start, m_posNrBereich, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posNrBereich, m_posInfoBereich.Ende, m_posNrBereich)
        End If
    End Function

    Private Function GetPositionsKurztextBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posKurztextZeileSpalte, m_posInfoBereich.Start, m_posKurztextZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posKurztextZeileSpalte, m_posInfoBereich.Ende, m_posKurztextZeileSpalte)
        End If
    End Function

    Private Function GetPositionsEinheitBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posEinheitZeileSpalte, m_posInfoBereich.Start, m_posEinheitZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posEinheitZeileSpalte, m_posInfoBereich.Ende, m_posEinheitZeileSpalte)
        End If
    End Function

    Private Function GetPositionsEinzelpreisBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posEinzelpreisZeileSpalte, m_posInfoBereich.Start, m_posEinzelpreisZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posEinzelpreisZeileSpalte, m_posInfoBereich.Ende, m_posEinzelpreisZeileSpalte)
        End If
    End Function
    Private Function GetPositionsLVAnzahlBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posAnzahlLVZeileSpalte, m_posInfoBereich.Start, m_posAnzahlLVZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posAnzahlLVZeileSpalte, m_posInfoBereich.Ende, m_posAnzahlLVZeileSpalte)
        End If
    End Function
    Private Function GetPositionsLVGesamtpreisBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posGesamtpreisLVZeileSpalte, m_posInfoBereich.Start, m_posGesamtpreisLVZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posGesamtpreisLVZeileSpalte, m_posInfoBereich.Ende, m_posGesamtpreisLVZeileSpalte)
        End If
    End Function

    ''' <summary>
    ''' Builds the same rectangle as GetPositionsEinzelpreisBereich. GetZellBereich uses this one
    ''' and GetZellArt uses the other.
    ''' </summary>
    Private Function GetPositionsLVEinzelpreisBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posEinzelpreisZeileSpalte, m_posInfoBereich.Start, m_posEinzelpreisZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posEinzelpreisZeileSpalte, m_posInfoBereich.Ende, m_posEinzelpreisZeileSpalte)
        End If
    End Function
    Private Function GetPositionsZwischensummeBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posZwischensummeZeileSpalte, m_posInfoBereich.Start, m_posZwischensummeZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posZwischensummeZeileSpalte, m_posInfoBereich.Ende, m_posZwischensummeZeileSpalte)
        End If
    End Function
    Private Function GetPositionsBlattsummeBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_posBlattsummeZeileSpalte, m_posInfoBereich.Start, m_posBlattsummeZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_posBlattsummeZeileSpalte, m_posInfoBereich.Ende, m_posBlattsummeZeileSpalte)
        End If
    End Function
    Private Function GetUebertragsBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_übertragZeileSpalte, m_posInfoBereich.Start, m_übertragZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_übertragZeileSpalte, m_posInfoBereich.Ende, m_übertragZeileSpalte)
        End If
    End Function
    Private Function GetLaufendeMengenSummeBereich() As Zellbereich
        If m_posInSpalten Then
            Return New Zellbereich(m_laufendeMengeZeileSpalte, m_posInfoBereich.Start, m_laufendeMengeZeileSpalte, m_posInfoBereich.Ende)
        Else
            Return New Zellbereich(m_posInfoBereich.Start, m_laufendeMengeZeileSpalte, m_posInfoBereich.Ende, m_laufendeMengeZeileSpalte)
        End If
    End Function
    ''' <summary>
    ''' Room strips reverse the pattern. With positions in rows the room number occupies row
    ''' m_raumNrBereich over the rooms' columns; with positions in columns it occupies that column
    ''' over the rooms' rows.
    ''' </summary>
    Private Function GetRaumNrBereich() As Zellbereich
        If Not m_posInSpalten Then
            Return New Zellbereich(m_raumNrBereich, m_raumInfoBereich.Start, m_raumNrBereich, m_raumInfoBereich.Ende)
        Else
            Return New Zellbereich(m_raumInfoBereich.Start, m_raumNrBereich, m_raumInfoBereich.Ende, m_raumNrBereich)
        End If
    End Function
    Private Function GetRaumBezeichnungBereich() As Zellbereich
        If Not m_posInSpalten Then
            Return New Zellbereich(m_raumBezeichnungZeileSpalte, m_raumInfoBereich.Start, m_raumBezeichnungZeileSpalte, m_raumInfoBereich.Ende)
        Else
            Return New Zellbereich(m_raumInfoBereich.Start, m_raumBezeichnungZeileSpalte, m_raumInfoBereich.Ende, m_raumBezeichnungZeileSpalte)
        End If
    End Function
    Private Function GetRaumBemerkungBereich() As Zellbereich
        If Not m_posInSpalten Then
            Return New Zellbereich(m_raumBemerkungZeileSpalte, m_raumInfoBereich.Start, m_raumBemerkungZeileSpalte, m_raumInfoBereich.Ende)
        Else
            Return New Zellbereich(m_raumInfoBereich.Start, m_raumBemerkungZeileSpalte, m_raumInfoBereich.Ende, m_raumBemerkungZeileSpalte)
        End If
    End Function
    ''' <summary>
    ''' Checks the areas in a fixed order and returns the first hit, so where areas overlap the
    ''' earlier test wins. The two number strips come before the quantity grid, and the grid comes
    ''' before the other position strips. Moving a test changes what overlapping cells are reported
    ''' as. Areas left at 0 never match, because Excel rows and columns start at 1.
    ''' </summary>
    Public Function GetZellArt(ByRef i_target As Excel.Range) As ZellArt
        ' die Reihenfolge der Bereichstests ist wichtig, da z.T. Überlappungen der Bereiche passieren.
        ' Muss dann so durchgetestet werden, dass die innersten Bereiche (z.b. Positionsnr) eher getestet werden als äußere Bereiche (Positionsbereich)
        If GetPositionsNrBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LVPosition
        ElseIf GetRaumNrBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.RaumNummer
        ElseIf GetMengenBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.AufmaßMenge
        ElseIf GetPositionsKurztextBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LVKurzbeschreibung
        ElseIf GetPositionsEinheitBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LVEinheit
        ElseIf GetPositionsEinzelpreisBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LVEinzelpreis
        ElseIf GetPositionsLVAnzahlBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LVMenge
        ElseIf GetPositionsLVGesamtpreisBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LVGesamtpreis
        ElseIf GetPositionsZwischensummeBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Zwischensumme
        ElseIf GetPositionsBlattsummeBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Blattsumme
        ElseIf m_projektNameBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.ProjektName
        ElseIf m_AN1Bereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Auftragnehmer1
        ElseIf m_AN2Bereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Auftragnehmer2
        ElseIf m_BV1Bereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Bauvorhaben1
        ElseIf m_BV2Bereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Bauvorhaben2
        ElseIf m_blattKommentarBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.BlattKommentar
        ElseIf m_zeilenZaehlerBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.KommentarZeilenZaehler
        ElseIf m_AufmaßKommentarBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.AufmaßKommentar
        ElseIf m_AufmaßDatumBereich.IstTargetInBereich(i_target) Then  ' überlappt mit m_AufmaßNrBereich, deshalb m_AufmaßNr zuletzt testen.
            Return ZellArt.AufmaßDatum
        ElseIf m_AufmaßNrBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.AufmaßNummer
        ElseIf GetRaumBezeichnungBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.RaumBezeichnung
        ElseIf GetRaumBemerkungBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.RaumBemerkung
        ElseIf GetUebertragsBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.Übertrag
        ElseIf GetLaufendeMengenSummeBereich.IstTargetInBereich(i_target) Then
            Return ZellArt.LaufendeMengenSumme
        Else
            Return ZellArt.Außerhalb
        End If
    End Function
    ''' <summary>
    ''' Address string for one kind. Außerhalb throws inside GetZellBereich, and a strip at index 0
    ''' gives an empty string.
    ''' </summary>
    Public Function GetRangeString(ByVal i_zellart As ZellArt) As String
        Return GetZellBereich(i_zellart).GetRangeString
    End Function
    ''' <summary>
    ''' Header kinds return the stored Zellbereich instance; all other kinds get a fresh rectangle
    ''' built from the current indices. Außerhalb, and any value outside the enum, reaches Case Else
    ''' and throws.
    ''' </summary>
    Public Function GetZellBereich(ByVal i_zellart As ZellArt) As Zellbereich
        Select Case i_zellart
            Case ZellArt.AufmaßMenge : Return GetMengenBereich()
            Case ZellArt.LVPosition : Return GetPositionsNrBereich()
            Case ZellArt.LVKurzbeschreibung : Return GetPositionsKurztextBereich()
            Case ZellArt.LVEinheit : Return GetPositionsEinheitBereich()
            Case ZellArt.LVMenge : Return GetPositionsLVAnzahlBereich()
            Case ZellArt.RaumNummer : Return GetRaumNrBereich()
            Case ZellArt.RaumBezeichnung : Return GetRaumBezeichnungBereich()
            Case ZellArt.RaumBemerkung : Return GetRaumBemerkungBereich()
            Case ZellArt.ProjektName : Return m_projektNameBereich
            Case ZellArt.Auftragnehmer1 : Return m_AN1Bereich
            Case ZellArt.Auftragnehmer2 : Return m_AN2Bereich
            Case ZellArt.Bauvorhaben1 : Return m_BV1Bereich
            Case ZellArt.Bauvorhaben2 : Return m_BV2Bereich
            Case ZellArt.BlattKommentar : Return m_blattKommentarBereich
            Case ZellArt.KommentarZeilenZaehler : Return m_zeilenZaehlerBereich
            Case ZellArt.AufmaßNummer : Return m_AufmaßNrBereich
            Case ZellArt.AufmaßDatum : Return m_AufmaßDatumBereich
            Case ZellArt.AufmaßKommentar : Return m_AufmaßKommentarBereich
            Case ZellArt.Blattsumme : Return GetPositionsBlattsummeBereich()
            Case ZellArt.Zwischensumme : Return GetPositionsZwischensummeBereich()
            Case ZellArt.Übertrag : Return GetUebertragsBereich()
            Case ZellArt.LaufendeMengenSumme : Return GetLaufendeMengenSummeBereich()
            Case ZellArt.LVEinzelpreis : Return GetPositionsLVEinzelpreisBereich()
            Case ZellArt.LVGesamtpreis : Return GetPositionsLVGesamtpreisBereich()
            Case Else : Throw New Exception
        End Select
    End Function
    ' Hilfsfunktion aus der Excel Zellreferenzierung (Spaltennr -> Buchstabe)
    Public Shared Function KonvSpaltenNrInBuchstabe(ByVal nr As Integer) As String
        Dim remainder As Integer
        ' Converts a 1-based column number to Excel letters by shifting it to 0-based and emitting
        ' base-26 digits, recursing on the quotient for the leading letters. Example: 28 becomes
        ' 27, remainder 1 gives B, and 27 \ 26 = 1 recurses to A, so the result is AB; 53 gives BA
        ' and 703 gives AAA. An input below 1 produces a character before A, which GetRangeString
        ' avoids through its bounds check.
        nr = nr - 1
        If nr < 26 Then                         ' one digit only which we can transform into a character by adding 65 to code nr (65=A)
            KonvSpaltenNrInBuchstabe = Chr(nr + 65)
        Else                                    ' two or more digits
            remainder = nr Mod 26               ' remainder of dividing by 26 gives last digit
            KonvSpaltenNrInBuchstabe = KonvSpaltenNrInBuchstabe(nr \ 26) & Chr(remainder + 65)
        End If
    End Function

#End Region

#Region "Sammelfunktionen"
    ''' <summary>
    ''' Always returns 14 entries, with an empty string for any strip at index 0 or any empty
    ''' comment area. The Blattsumme and LaufendeMengenSumme strips are not included, and of the
    ''' header areas only the two comment areas are.
    ''' </summary>
    Public Function GetLöschBereiche() As String()
        Return {GetMengenBereich.GetRangeString, GetPositionsZwischensummeBereich.GetRangeString, GetPositionsEinheitBereich.GetRangeString, GetPositionsKurztextBereich.GetRangeString, GetPositionsEinzelpreisBereich.GetRangeString, GetPositionsLVAnzahlBereich.GetRangeString, GetPositionsLVGesamtpreisBereich.GetRangeString, GetPositionsNrBereich.GetRangeString, GetRaumBezeichnungBereich.GetRangeString, GetRaumBemerkungBereich.GetRangeString, GetRaumNrBereich.GetRangeString, GetUebertragsBereich.GetRangeString, m_blattKommentarBereich.GetRangeString, m_zeilenZaehlerBereich.GetRangeString}
    End Function
    ''' <summary>
    ''' Returns kinds rather than addresses. Callers can resolve them through GetZellBereich or
    ''' GetRangeString, which accept every entry here.
    ''' </summary>
    Public Function GetKopierZellArten() As ZellArt()
        Return {ZellArt.AufmaßMenge, ZellArt.LVEinheit, ZellArt.LVKurzbeschreibung, ZellArt.LVEinzelpreis, ZellArt.LVMenge, ZellArt.LVGesamtpreis, ZellArt.LVPosition, ZellArt.RaumBezeichnung, ZellArt.RaumBemerkung, ZellArt.RaumNummer, ZellArt.BlattKommentar}
    End Function
    ''' <summary>
    ''' Quantity-bearing areas: the grid, the sheet-sum, carry-over, subtotal and running-total
    ''' strips, and the LV quantity strip. Six entries, empty where a strip is unset.
    ''' </summary>
    Public Function GetMengenBereiche() As String()
        Return {GetMengenBereich.GetRangeString, GetPositionsBlattsummeBereich.GetRangeString, GetUebertragsBereich.GetRangeString, GetPositionsZwischensummeBereich.GetRangeString, GetLaufendeMengenSummeBereich.GetRangeString, GetPositionsLVAnzahlBereich.GetRangeString}
    End Function
    ''' <summary>
    ''' Price strips only: unit price first, then total price.
    ''' </summary>
    Public Function GetPreisBereiche() As String()
        Return {GetPositionsEinzelpreisBereich.GetRangeString, GetPositionsLVGesamtpreisBereich.GetRangeString}
    End Function
    ''' <summary>
    ''' The eight header areas, in the order project name, AN1, AN2, BV1, BV2, date, number,
    ''' comment.
    ''' </summary>
    Public Function GetFormelBereiche() As String()
        Return {m_projektNameBereich.GetRangeString, m_AN1Bereich.GetRangeString, m_AN2Bereich.GetRangeString, m_BV1Bereich.GetRangeString, m_BV2Bereich.GetRangeString, m_AufmaßDatumBereich.GetRangeString, m_AufmaßNrBereich.GetRangeString, m_AufmaßKommentarBereich.GetRangeString}
    End Function
    ''' <summary>
    ''' Writes the elements in the order ReadXml expects, including the optional BlattKommentar,
    ''' KommentarZeilenZaehler, Uebertrag, LaufendeMengenSumme and AufmaßKommentar. The
    ''' template name is not written.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements IXmlSerializable.WriteXml
        writer.WriteStartElement("AufmaßNr")
        m_AufmaßNrBereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("BlattKommentar")
        m_blattKommentarBereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("KommentarZeilenZaehler")
        m_zeilenZaehlerBereich.WriteXml(writer)
        writer.WriteEndElement()
        ' The flag is written as Boolean.ToString text, which Convert.ToBoolean in ReadXml parses
        ' back.
        writer.WriteElementString("PositionenInSpalten", m_posInSpalten.ToString)
        writer.WriteStartElement("Positionen")
        m_posInfoBereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("Raeume")
        m_raumInfoBereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteElementString("RaumNr", m_raumNrBereich.ToString)
        writer.WriteElementString("PositionsNr", m_posNrBereich.ToString)
        writer.WriteElementString("PositionsKurztext", m_posKurztextZeileSpalte.ToString)
        writer.WriteElementString("PositionsEinheit", m_posEinheitZeileSpalte.ToString)
        writer.WriteElementString("PositionsEinzelpreis", m_posEinzelpreisZeileSpalte.ToString)
        ' Uebertrag and LaufendeMengenSumme sit between PositionsEinzelpreis and
        ' PositionsAnzahlLV. ReadXml reads them at exactly that point as optional elements, so
        ' these lines and the reads must stay in step.
        writer.WriteElementString("Uebertrag", m_übertragZeileSpalte.ToString)
        writer.WriteElementString("LaufendeMengenSumme", m_laufendeMengeZeileSpalte.ToString)
        writer.WriteElementString("PositionsAnzahlLV", m_posAnzahlLVZeileSpalte.ToString)
        writer.WriteElementString("PositionsGesamtpreisLV", m_posGesamtpreisLVZeileSpalte.ToString)
        writer.WriteElementString("RaumBezeichnung", m_raumBezeichnungZeileSpalte.ToString)
        writer.WriteElementString("RaumBemerkung", m_raumBemerkungZeileSpalte.ToString)
        writer.WriteElementString("PositionsBlattsumme", m_posBlattsummeZeileSpalte.ToString)
        writer.WriteElementString("PositionsZwischensumme", m_posZwischensummeZeileSpalte.ToString)
        writer.WriteStartElement("ProjektName")
        m_projektNameBereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("AN1")
        m_AN1Bereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("AN2")
        m_AN2Bereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("BV1")
        m_BV1Bereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("BV2")
        m_BV2Bereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("Datum")
        m_AufmaßDatumBereich.WriteXml(writer)
        writer.WriteEndElement()
        writer.WriteStartElement("AufmaßKommentar")
        m_AufmaßKommentarBereich.WriteXml(writer)
        writer.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Writes only the template name as a Vorlage element. It is separate from IXmlSerializable,
    ''' and XmlSerializer does not call it.
    ''' </summary>
    Public Sub WriteXmlKurz(ByVal writer As System.Xml.XmlWriter)
        writer.WriteElementString("Vorlage", m_vorlage)
    End Sub
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements IXmlSerializable.ReadXml

        ' XmlSerializer hands over the reader positioned on the layout's own element; this Read
        ' steps inside it so the first child can be matched.
        reader.Read()

        ' Elements are read strictly in WriteXml order. AufmaßNr is required, while the optional
        ' elements are wrapped in Try blocks.
        reader.ReadStartElement("AufmaßNr")
        m_AufmaßNrBereich.ReadXml(reader)
        reader.ReadEndElement()

        ' ReadStartElement checks the element name before advancing. When BlattKommentar is
        ' absent, the exception leaves the reader on the next element, and the area is reset to an
        ' empty one that matches no cell.
        Try
            reader.ReadStartElement("BlattKommentar")
            m_blattKommentarBereich.ReadXml(reader)
            reader.ReadEndElement()
        Catch
            m_blattKommentarBereich = New Zellbereich
        End Try

        Try
            reader.ReadStartElement("KommentarZeilenZaehler")
            m_zeilenZaehlerBereich.ReadXml(reader)
            reader.ReadEndElement()
        Catch
            m_zeilenZaehlerBereich = New Zellbereich
        End Try
        
        ' Convert.ToBoolean accepts True or False text in any letter case; anything else throws
        ' and fails the whole load.
        m_posInSpalten = Convert.ToBoolean(reader.ReadElementString("PositionenInSpalten"))
        reader.ReadStartElement("Positionen")
        m_posInfoBereich.ReadXml(reader)
        reader.ReadEndElement()
        reader.ReadStartElement("Raeume")
        m_raumInfoBereich.ReadXml(reader)
        reader.ReadEndElement()
        ' Integer fields take the element text through implicit conversion. A missing or
        ' non-numeric required element throws out of ReadXml and ends the load in XMLDeserialize's
        ' Catch.
        m_raumNrBereich = reader.ReadElementString("RaumNr")
        m_posNrBereich = reader.ReadElementString("PositionsNr")
        m_posKurztextZeileSpalte = reader.ReadElementString("PositionsKurztext")
        m_posEinheitZeileSpalte = reader.ReadElementString("PositionsEinheit")
        m_posEinzelpreisZeileSpalte = reader.ReadElementString("PositionsEinzelpreis")


        ' A missing or unreadable Uebertrag falls back to 0, which puts the strip on row or column
        ' 0 and so disables it.
        Try
            m_übertragZeileSpalte = reader.ReadElementString("Uebertrag")
        Catch
            m_übertragZeileSpalte = 0
        End Try
        Try ' not all layout files have been processed for a laufende Menge Cell
            m_laufendeMengeZeileSpalte = reader.ReadElementString("LaufendeMengenSumme")
        Catch ex As Exception
            m_laufendeMengeZeileSpalte = 0
        End Try


        m_posAnzahlLVZeileSpalte = reader.ReadElementString("PositionsAnzahlLV")
        m_posGesamtpreisLVZeileSpalte = reader.ReadElementString("PositionsGesamtpreisLV")
        m_raumBezeichnungZeileSpalte = reader.ReadElementString("RaumBezeichnung")
        m_raumBemerkungZeileSpalte = reader.ReadElementString("RaumBemerkung")

        m_posBlattsummeZeileSpalte = reader.ReadElementString("PositionsBlattsumme")
        m_posZwischensummeZeileSpalte = reader.ReadElementString("PositionsZwischensumme")
        ' ProjektName is optional like the comment areas. AN1 through Datum below have no fallback
        ' and must be present.
        Try

            reader.ReadStartElement("ProjektName")
            m_projektNameBereich.ReadXml(reader)
            reader.ReadEndElement()
        Catch ex As Exception
            m_projektNameBereich = New Zellbereich()
        End Try

        reader.ReadStartElement("AN1")
        m_AN1Bereich.ReadXml(reader)
        reader.ReadEndElement()

        reader.ReadStartElement("AN2")
        m_AN2Bereich.ReadXml(reader)
        reader.ReadEndElement()

        reader.ReadStartElement("BV1")
        m_BV1Bereich.ReadXml(reader)
        reader.ReadEndElement()

        reader.ReadStartElement("BV2")
        m_BV2Bereich.ReadXml(reader)
        reader.ReadEndElement()

        reader.ReadStartElement("Datum")
        m_AufmaßDatumBereich.ReadXml(reader)
        reader.ReadEndElement()

        ' Last element; if it cannot be read, the area is reset to an empty one.
        Try
            reader.ReadStartElement("AufmaßKommentar")
            m_AufmaßKommentarBereich.ReadXml(reader)
            reader.ReadEndElement()
        Catch ex As Exception
            m_AufmaßKommentarBereich = New Zellbereich()
        End Try

    End Sub
    ''' <summary>
    ''' Setting this after XMLDeserialize replaces the name that was derived from the file path.
    ''' </summary>
    Public Property Vorlage() As String
        Get
            Return m_vorlage
        End Get
        Set(ByVal value As String)
            m_vorlage = value
        End Set
    End Property
    ''' <summary>
    ''' Orientation as loaded. It decides which element of the {row, column} pairs returned above
    ''' carries a strip index.
    ''' </summary>
    Public Function PositionenInSpalten() As Boolean
        Return m_posInSpalten
    End Function
    ''' <summary>
    ''' Returns the carry-over strip cell for the given cell's position, without any range or kind
    ''' check. Example: positions in rows, carry-over column 15, cell at row 9 gives {9, 15}. With
    ''' the index at 0 the result points at row or column 0.
    ''' </summary>
    Public Function GetZelleFürÜbertrag(ByVal i_cell As Excel.Range) As Integer()
        ' returns the cell position for a given cell as int() in dependance of whether positions are aligned in columns or rows
        If m_posInSpalten Then          ' each position is in a different column
            Return {m_übertragZeileSpalte, i_cell.Column}
        Else
            Return {i_cell.Row, m_übertragZeileSpalte}
        End If
    End Function
    ''' <summary>
    ''' Two layouts are compatible when their position-number strips and their room-number strips
    ''' have the same height and width; offsets are ignored. Example: positions in columns 5 to 10
    ''' here and 3 to 8 there, each strip one row high, match. A layout with the other orientation
    ''' usually does not match, since its strip spans rows instead of columns.
    ''' </summary>
    Public Function KompatibelZuLayout(ByRef i_layout As AufmaßLayout) As Boolean
        If GetPositionsNrBereich.EndZeile - GetPositionsNrBereich.StartZeile = i_layout.GetPositionsNrBereich.EndZeile - i_layout.GetPositionsNrBereich.StartZeile AndAlso GetPositionsNrBereich.EndSpalte - GetPositionsNrBereich.StartSpalte = i_layout.GetPositionsNrBereich.EndSpalte - i_layout.GetPositionsNrBereich.StartSpalte AndAlso GetRaumNrBereich.EndZeile - GetRaumNrBereich.StartZeile = i_layout.GetRaumNrBereich.EndZeile - i_layout.GetRaumNrBereich.StartZeile AndAlso GetRaumNrBereich.EndSpalte - GetRaumNrBereich.StartSpalte = i_layout.GetRaumNrBereich.EndSpalte - i_layout.GetRaumNrBereich.StartSpalte Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
