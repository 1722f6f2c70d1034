' Writes measurement data as a GAEB DA XML 3.2 quantity-determination file for data phase 31.
' Exportiere sorts the positions by ordinal number and sheet location, then writes a fixed header
' and the ordinal-number breakdown taken from the formatter. Around each Item it nests one
' BoQCtgy/BoQBody pair per hierarchy level, and each Item's QtyDeterm holds one QDetermItem per
' row built by ZeileDA11Fabrik. Nesting is driven by comparing each position's dotted ordinal
' number with the one before it, so the sorted order is what keeps equal numbers under one Item.
' GetID derives category and item IDs from the measurement number and the ordinal parts.
Imports System.Xml

''' <summary>
''' All settings are fixed at construction; the file name goes to the DAExporteur base and is read
''' back there as m_dateiname.
''' </summary>
Public Class X31Exporteur
    Inherits DAExporteur

    Private m_formatter As OZFormatter
    Private m_projekt As Projekt
    Private m_layout As AufmaßLayout
    ''' <summary>
    ''' Picks which of the two fixed method descriptions is written into QtyDetermInfo.
    ''' </summary>
    Private m_2009 As Boolean
    ''' <summary>
    ''' When set, each row's Zeile and Index are replaced by sequential addresses counted per sheet
    ''' (see the counter blocks in Exportiere).
    ''' </summary>
    Private m_kommentar As Boolean
    ''' <summary>
    ''' When set, ordinal parts shorter than their breakdown width get leading zeros.
    ''' </summary>
    Private m_nullen As Boolean

    Public Sub New(ByVal i_dateiname As String, ByRef i_formatter As OZFormatter, ByRef i_projekt As Projekt, ByRef i_layout As AufmaßLayout, ByVal i_2009 As Boolean, ByVal i_kommentar As Boolean, ByVal i_nullen As Boolean)
        MyBase.New(i_dateiname)

        Me.m_formatter = i_formatter
        Me.m_projekt = i_projekt
        Me.m_layout = i_layout
        Me.m_2009 = i_2009
        Me.m_kommentar = i_kommentar
        Me.m_nullen = i_nullen
    End Sub

    Public Overrides Sub Exportiere(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_fehlerliste As List(Of String))
        ' This list is sorted in place below, so the caller's collection is reordered; for
        ' Datensammlung, GetDaten returns its own internal list.
        Dim l_daten As List(Of AuswertePosition) = i_datensammlung.GetDaten()

        '//Nach OZ sortieren
        Dim l_hilfsattribute As New List(Of Type)
        ' Sort keys in priority order: the GAEB ordinal number first, then sheet number, row and
        ' column. Equal ordinal numbers must end up next to each other, because the body loop only
        ' compares a position with the one directly before it.
        l_hilfsattribute.Add(GetType(AttributOrdnungszahlGAEB))

        '//On the fly: Die Sortierung ändern
        l_hilfsattribute.Add(GetType(AttributBlattNummer))
        l_hilfsattribute.Add(GetType(AttributZeile))
        l_hilfsattribute.Add(GetType(AttributSpalte))

        Dim l_comparer As New AuswertePositionComparerLeeresAmEnde(l_hilfsattribute)
        l_daten.Sort(l_comparer)


        '// Write file
        Dim l_settings As New XmlWriterSettings
        l_settings.Indent = True

        ' Creates or overwrites the target file; with Indent set, nested elements go on their own
        ' indented lines.
        Dim l_xml_writer As XmlWriter = XmlWriter.Create(m_dateiname, l_settings)

        Dim l_assembly_name As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName
        '//open gaeb da xml and write header
        '\\GAEB
        l_xml_writer.WriteStartElement("GAEB", "http://www.gaeb.de/GAEB_DA_XML/DA31/3.2")
        '\\GAEB\GAEBInfo
        l_xml_writer.WriteStartElement("GAEBInfo")
        l_xml_writer.WriteElementString("Version", "3.2")
        l_xml_writer.WriteElementString("VersDate", "2012-01")
        ' Date and time come from the local clock at export time; ToLongTimeString follows the
        ' current culture's long time pattern.
        l_xml_writer.WriteElementString("Date", Date.Now.ToString("yyyy-MM-dd"))
        l_xml_writer.WriteElementString("Time", Date.Now.ToLongTimeString)
        l_xml_writer.WriteElementString("ProgSystem", "EPIC 64Bit Aufmaßmodul " & l_assembly_name.Version.Major.ToString & "." & l_assembly_name.Version.Minor.ToString & "." & l_assembly_name.Version.Build.ToString)
        l_xml_writer.WriteElementString("ProgName", "EPIC Aufmaßmodul X31 Export")
        l_xml_writer.WriteEndElement()

        '\\GAEB\QtyDeterm
        '\\GAEB\QtyDeterm\QtyDetermInfo
        l_xml_writer.WriteStartElement("QtyDeterm")
        l_xml_writer.WriteStartElement("QtyDetermInfo")
        If m_2009 Then
            l_xml_writer.WriteElementString("MethodDescription", "REB23003-2009")
        Else
            l_xml_writer.WriteElementString("MethodDescription", "REB23003-1979")
        End If
        '\\GAEB\QtyDeterm\QtyDetermInfo\Creator
        l_xml_writer.WriteStartElement("Creator")
        ' Creator and Profiler get the same placeholder text in every field; no project data is
        ' used for them.
        l_xml_writer.WriteElementString("Name1", "k.A.")
        l_xml_writer.WriteElementString("Street", "k.A.")
        l_xml_writer.WriteElementString("PCode", "k.A.")
        l_xml_writer.WriteElementString("City", "k.A.")
        l_xml_writer.WriteEndElement()

        '\\GAEB\QtyDeterm\QtyDetermInfo\Profiler
        l_xml_writer.WriteStartElement("Profiler")
        l_xml_writer.WriteElementString("Name1", "k.A.")
        l_xml_writer.WriteElementString("Street", "k.A.")
        l_xml_writer.WriteElementString("PCode", "k.A.")
        l_xml_writer.WriteElementString("City", "k.A.")
        l_xml_writer.WriteEndElement()

        ' This closes QtyDetermInfo only. QtyDeterm stays open, so DP, OWN and the BoQ that follow
        ' are written as its children.
        l_xml_writer.WriteEndElement()

        'schreibe DP
        '\\GAEB\DP
        l_xml_writer.WriteElementString("DP", "31")

        '\\GAEB\QtyDeterm\OwN
        '\\GAEB\QtyDeterm\OwN\Address
        l_xml_writer.WriteStartElement("OWN")
        l_xml_writer.WriteStartElement("Address")
        l_xml_writer.WriteElementString("Name1", Me.m_projekt.AN1)
        l_xml_writer.WriteElementString("Street", Me.m_projekt.AN2)
        l_xml_writer.WriteEndElement()
        l_xml_writer.WriteEndElement()


        '\\GAEB\QtyDeterm\BoQ
        l_xml_writer.WriteStartElement("BoQ")

        'Schreibe die ID
        l_xml_writer.WriteAttributeString("ID", "ID" & l_daten(0).GetAttribut(Of AttributAufmaßNummer)().Wert.ToString("0000"))

        'Die Spaltenbreiten aller Formatierungsstellen holen. Für das Vorzeichen wird keine Spaltenbreite angegeben

        ' \\GAEB\\QtyDeterm\BoQ\BoQBkdn
        '''looppe über die anzahl Ebenen und hole die erste Spalte
        Dim felder_breite As Integer() = Me.m_formatter.GetStellenProEbeneArray()
        Dim i As Integer
        ' One BoQLevel breakdown per hierarchy level. Only the three formatter types tested here
        ' add a Num element. For OZFormatter2000XML the masks at the same position decide: numeric
        ' gives Num Yes, otherwise Num No plus an alignment taken from the right-align mask. Any
        ' other formatter type writes width only.
        For i = 0 To Me.m_formatter.AnzahlHierarchieebenen() - 1
            l_xml_writer.WriteStartElement("BoQBkdn")
            l_xml_writer.WriteElementString("Type", "BoQLevel")
            l_xml_writer.WriteElementString("Length", felder_breite(i).ToString())

            If TypeOf (Me.m_formatter) Is OZFormatter90 Then
                l_xml_writer.WriteElementString("Num", "Yes")
            ElseIf TypeOf (Me.m_formatter) Is OZFormatter2000 Then
                l_xml_writer.WriteElementString("Num", "Yes")
            ElseIf TypeOf (Me.m_formatter) Is OZFormatter2000XML Then
                Dim l_oz_format As OZFormatter2000XML
                l_oz_format = CType(Me.m_formatter, OZFormatter2000XML)
                Dim l_maske_num As Boolean() = l_oz_format.GetMaskNumArray
                Dim l_maske_right As Boolean() = l_oz_format.GetMaskAlignRightArray
                If l_maske_num(i) Then
                    l_xml_writer.WriteElementString("Num", "Yes")
                Else
                    l_xml_writer.WriteElementString("Num", "No")
                    If l_maske_right(i) Then
                        l_xml_writer.WriteElementString("Alignment", "right")
                    Else
                        l_xml_writer.WriteElementString("Alignment", "left")
                    End If
                End If
            End If


            l_xml_writer.WriteEndElement()
        Next
        If Me.m_formatter.HatIndex Then
            ' Example with two levels: widths {2, 2, 4, 1} with an index have upper bound 3, so
            ' the item is at 2. Widths {2, 2, 4} without an index have upper bound 2, so the item
            ' is also at 2.
            i = felder_breite.GetUpperBound(0) - 1
        Else
            i = felder_breite.GetUpperBound(0)
        End If
        l_xml_writer.WriteStartElement("BoQBkdn")
        l_xml_writer.WriteElementString("Type", "Item")
        l_xml_writer.WriteElementString("Length", felder_breite(i).ToString())

        If TypeOf (Me.m_formatter) Is OZFormatter90 Then
            l_xml_writer.WriteElementString("Num", "Yes")
        ElseIf TypeOf (Me.m_formatter) Is OZFormatter2000 Then
            l_xml_writer.WriteElementString("Num", "Yes")
        ElseIf TypeOf (Me.m_formatter) Is OZFormatter2000XML Then
            Dim l_oz_format As OZFormatter2000XML
            l_oz_format = CType(Me.m_formatter, OZFormatter2000XML)
            Dim l_maske_num As Boolean() = l_oz_format.GetMaskNumArray
            Dim l_maske_right As Boolean() = l_oz_format.GetMaskAlignRightArray
            If l_maske_num(i) Then
                l_xml_writer.WriteElementString("Num", "Yes")
            Else
                l_xml_writer.WriteElementString("Num", "No")
                If l_maske_right(i) Then
                    l_xml_writer.WriteElementString("Alignment", "right")
                Else
                    l_xml_writer.WriteElementString("Alignment", "left")
                End If
            End If
        End If
        l_xml_writer.WriteEndElement()

        ' After the increment, i equals the upper bound only in the index case: {2, 2, 4, 1} gives
        ' 3 = 3 and an Index breakdown follows, while {2, 2, 4} gives 3 ≠ 2 and none is written.
        i += 1

        If i = felder_breite.GetUpperBound(0) Then
            l_xml_writer.WriteStartElement("BoQBkdn")
            l_xml_writer.WriteElementString("Type", "Index")
            l_xml_writer.WriteElementString("Length", felder_breite(i).ToString())

            If TypeOf (Me.m_formatter) Is OZFormatter90 Then
                ' For the two fixed-format formatters the index part is written as non-numeric and
                ' left-aligned.
                l_xml_writer.WriteElementString("Num", "No")
                l_xml_writer.WriteElementString("Alignment", "left")
            ElseIf TypeOf (Me.m_formatter) Is OZFormatter2000 Then
                l_xml_writer.WriteElementString("Num", "No")
                l_xml_writer.WriteElementString("Alignment", "left")
            ElseIf TypeOf (Me.m_formatter) Is OZFormatter2000XML Then
                Dim l_oz_format As OZFormatter2000XML
                l_oz_format = CType(Me.m_formatter, OZFormatter2000XML)
                Dim l_maske_num As Boolean() = l_oz_format.GetMaskNumArray
                Dim l_maske_right As Boolean() = l_oz_format.GetMaskAlignRightArray
                If l_maske_num(i) Then
                    l_xml_writer.WriteElementString("Num", "Yes")
                Else
                    l_xml_writer.WriteElementString("Num", "No")
                    If l_maske_right(i) Then
                        l_xml_writer.WriteElementString("Alignment", "right")
                    Else
                        l_xml_writer.WriteElementString("Alignment", "left")
                    End If
                End If
            End If
            l_xml_writer.WriteEndElement()
        End If



        '\\GAEB\QtyDeterm\BoQ\Ctlg
        l_xml_writer.WriteStartElement("Ctlg")
        ' A single locality catalog with ID 1; each CtlgAssign written later for a room number
        ' refers to this ID.
        l_xml_writer.WriteElementString("CtlgID", "1")
        l_xml_writer.WriteElementString("CtlgType", "locality")
        l_xml_writer.WriteElementString("CtlgName", "Localities")
        l_xml_writer.WriteEndElement()

        '===============================================
        'Bestimme die Anordnung des Aufmaßes vom Layout
        '===============================================
        Dim l_zellbereich As AufmaßLayout.Zellbereich
        l_zellbereich = Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
        Dim l_posHorizontal As Boolean
        Dim l_startSpalte, l_startZeile As Integer

        ' With positions in columns, an LV-position range spanning more than 10 columns gives
        ' l_posHorizontal False, and a narrower one True. With positions in rows the test uses
        ' rows and the result is inverted. Example: columns 3 to 20 differ by 17, so False. The
        ' start coordinate not taken from the LV-position range comes from the room-number range.
        ' All three values only feed ZeileDA11Fabrik.ErzeugeZeile11.
        If Me.m_layout.PositionenInSpalten Then
            '==================================
            'Die Positionen sind in den Spalten
            '==================================
            If l_zellbereich.EndSpalte - l_zellbereich.StartSpalte > 10 Then
                l_posHorizontal = False
            Else
                l_posHorizontal = True
            End If
            l_startSpalte = l_zellbereich.StartSpalte

            l_startZeile = Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumNummer).StartZeile
        Else
            '=================================
            'Die Positionen sind in den Zeilen
            '=================================
            If l_zellbereich.EndZeile - l_zellbereich.StartZeile > 10 Then
                l_posHorizontal = True
            Else
                l_posHorizontal = False
            End If
            l_startZeile = l_zellbereich.StartZeile
            l_startSpalte = Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumNummer).StartSpalte
        End If
        l_zellbereich = Nothing

        Dim l_AnzahlStufen, l_Aufmaßnummer As Integer
        Dim l_auswertePosition As AuswertePosition
        Dim l_Stufentrennung As String()
        Dim l_Stufentrennung_alt As String()
        Dim i_stelle As Integer

        l_AnzahlStufen = Me.m_formatter.AnzahlHierarchieebenen()
        ' The first position is written ahead of the main loop. The list must not be empty,
        ' because l_daten(0) was already read for the BoQ ID.
        l_auswertePosition = l_daten.Item(0)
        l_Aufmaßnummer = l_auswertePosition.GetAttribut(Of AttributAufmaßNummer).Wert

        'Verwende den Index nicht mehr
        l_Stufentrennung = l_auswertePosition.GetAttribut(Of AttributOrdnungszahlFormat).Wert.Split("."c)
        ' Both names point to the same array at first. The main loop later assigns a freshly split
        ' array instead of changing elements, so the previous value stays intact for comparison. A
        ' value such as 01.2.30 splits into 01, 2 and 30.
        l_Stufentrennung_alt = l_Stufentrennung

        '\\GAEB\QtyDeterm\BoQ\BoQBody
        l_xml_writer.WriteStartElement("BoQBody")

        Dim l_OZ As String = ""
        Dim l_Stellen As Integer = 0
        ' Opens a BoQCtgy with an inner BoQBody for every level of the first position and leaves
        ' them open; the closing loops further down end them when the ordinal number changes and
        ' at the end of the export.
        For i = 0 To Me.m_formatter.AnzahlHierarchieebenen() - 1
            l_OZ = l_Stufentrennung(i)
            ' With m_nullen set, a part shorter than its level width gets leading zeros: part 2
            ' with width 3 becomes 002. A part as long as the width or longer is kept as it is.
            If Not IsError(felder_breite(i)) And m_nullen Then
                l_Stellen = felder_breite(i)
                If Len(l_Stufentrennung(i)) < l_Stellen Then
                    l_OZ = ""
                    For i_stelle = 0 To l_Stellen - Len(l_Stufentrennung(i)) - 1
                        l_OZ = l_OZ & "0"
                    Next
                    l_OZ = l_OZ & l_Stufentrennung(i)
                End If
            End If

            'Beginn erste Ordnungzahlstufe
            l_xml_writer.WriteStartElement("BoQCtgy")
            'ID: Aufmaßnr. + Index aller vorhergehenden Ordnungszahlen

            l_xml_writer.WriteAttributeString("ID", GetID(l_Aufmaßnummer, l_Stufentrennung, i))
            l_xml_writer.WriteAttributeString("RNoPart", l_OZ)
            l_xml_writer.WriteStartElement("BoQBody")

        Next
        ' After the loop, i equals AnzahlHierarchieebenen, so this is the item part. It is padded
        ' to the item width found at i_stelle: with width 4, part 30 becomes 0030.
        l_OZ = l_Stufentrennung(i)
        If Me.m_formatter.HatIndex Then
            i_stelle = felder_breite.GetUpperBound(0) - 1
        Else
            i_stelle = felder_breite.GetUpperBound(0)
        End If
        l_Stellen = felder_breite(i_stelle)
        If Len(l_Stufentrennung(i)) < l_Stellen And m_nullen Then
            l_OZ = ""
            For j = 0 To l_Stellen - Len(l_Stufentrennung(i)) - 1
                l_OZ = l_OZ & "0"
            Next
            l_OZ = l_OZ & l_Stufentrennung(i)
        End If

        'Beginn Item
        l_xml_writer.WriteStartElement("Itemlist")

        ' The Item stays open, together with its Itemlist and QtyDeterm, until a later position's
        ' ordinal number differs.
        l_xml_writer.WriteStartElement("Item")

        'ID: Aufmaßnr. + Index aller vorhergehenden Ordnungszahlen
        l_xml_writer.WriteAttributeString("ID", GetID(l_Aufmaßnummer, l_Stufentrennung, i))
        l_xml_writer.WriteAttributeString("RNoPart", l_OZ)
        ' RNoIndex is written only when the formatter has an index and the part after the item is
        ' not empty.
        If Me.m_formatter.HatIndex Then
            If l_Stufentrennung(i + 1) <> "" Then
                l_xml_writer.WriteAttributeString("RNoIndex", l_Stufentrennung(i + 1))
            End If
        End If


        '\\GAEB\QtyDeterm\BoQ\BoQBody\Itemlist\Item\QtyDeterm
        l_xml_writer.WriteStartElement("QtyDeterm")

        ' Rows for the first position, built with the orientation and start cell worked out from
        ' the layout above.
        Dim l_zeilen_da11_za11() As ZeileDA11ZA11 = ZeileDA11Fabrik.ErzeugeZeile11(l_auswertePosition, l_posHorizontal, l_startZeile, l_startSpalte, i_fehlerliste, False, False, True)
        'Deckblatt aufspalten.

        Dim f_start_wert_spalte As Integer = 1 ' Startwert spalte
        Dim f_start_wert_index As Integer = 0 ' Startwert für index
        Dim f_aufmass_wechsel As Integer = 0
        Dim blattwechsel As Boolean = True

        For Each l_da11_za11 In l_zeilen_da11_za11
            If blattwechsel Then
                ' The address is taken from the generator's sheet, row and index before the
                ' m_kommentar block replaces Zeile and Index, so it keeps the original values of
                ' the position's first row.
                l_auswertePosition.NeuesAttribut(New AttributAdresseDA11(l_da11_za11.BlattNummer + l_da11_za11.Zeile + l_da11_za11.Index))
            End If

            Dim l_raum As String = ""
            If Not l_auswertePosition.GetAttribut(Of AttributRaumNummer) Is Nothing Then
                l_raum = l_auswertePosition.GetAttribut(Of AttributRaumNummer).GetString()
            End If

            If m_kommentar Then
                ' A sheet number that differs from the last one (leading zeros removed, so 003
                ' becomes 3) restarts the numbering at column 1, index 0.
                If CInt(l_da11_za11.BlattNummer.TrimStart("0"c)) <> f_aufmass_wechsel Then
                    f_start_wert_spalte = 1
                    f_start_wert_index = 0
                End If

                f_aufmass_wechsel = CInt(l_da11_za11.BlattNummer.TrimStart("0"c))

                ' Each column takes ten indices, so one sheet holds at most 26 × 10 = 260 rows;
                ' the 261st finds column 27 and ends the export. The problem is reported to the
                ' user through Nachrichtensteuerung, not through i_fehlerliste, and the writer is
                ' closed before returning.
                If f_start_wert_spalte > 26 Then
                    Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Es befinden sich zu viele Einträge im Aufmaßblatt " & f_aufmass_wechsel.ToString & ". Der Export wird abgebrochen.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    l_xml_writer.Close()
                    Exit Sub
                Else
                    l_da11_za11.Zeile = AufmaßLayout.KonvSpaltenNrInBuchstabe(f_start_wert_spalte)
                End If

                l_da11_za11.Index = f_start_wert_index.ToString
                f_start_wert_index += 1

                ' Once index 9 is used, the next row starts the following column at index 0.
                If f_start_wert_index = 10 Then
                    f_start_wert_spalte += 1
                    f_start_wert_index = 0
                End If

            End If

            l_xml_writer.WriteStartElement("QDetermItem")
            l_xml_writer.WriteStartElement("QTakeoff")
            ' The row, including any renumbering above, becomes the Row attribute.
            l_xml_writer.WriteAttributeString("Row", l_da11_za11.ToX31String)
            l_xml_writer.WriteEndElement()
            ' A room assignment is added only when the position has a non-empty room number.
            If l_raum <> "" Then
                l_xml_writer.WriteStartElement("CtlgAssign")
                l_xml_writer.WriteElementString("CtlgID", "1")
                l_xml_writer.WriteElementString("CtlgCode", l_raum)
                l_xml_writer.WriteEndElement()
            End If
            l_xml_writer.WriteEndElement()

            blattwechsel = False

        Next

        ' True only for the first pass, so the already written first position is skipped in the
        ' loop below.
        Dim wechselposition As Boolean = True

        Dim f_wert_spalte() As Object
        Dim f_wert_index() As Object

        ' The two arrays are indexed by sheet number and store where the numbering of each sheet
        ' stopped, so a sheet that comes up again continues instead of restarting. Size example: 2
        ' measurements, highest sheet 5 and 40 positions give upper bound 400. Unset slots hold
        ' Nothing, which CInt turns into 0.
        Dim l_höchstesBlatt As Integer = l_daten.Max(Function(p) p.GetAttribut(Of AttributBlattNummer).Wert)
        ReDim f_wert_spalte(m_projekt.m_aufmaße.Count * l_höchstesBlatt * l_daten.Count)
        ReDim f_wert_index(m_projekt.m_aufmaße.Count * l_höchstesBlatt * l_daten.Count)


        For Each l_auswertePosition In l_daten

            If wechselposition Then
                wechselposition = False
            Else
                '\\GAEB\QtyDeterm\BoQ\BoQBody\Itemlist\Item\QtyDeterm
                l_Stufentrennung = l_auswertePosition.GetAttribut(Of AttributOrdnungszahlFormat).Wert.Split("."c)
                Dim l_freeze_level As Integer = -1
                Dim l_freeze_index As Integer = -1
                ' Compares parts with the previous position up to the item part, or up to the
                ' index part when the formatter has one, and stops at the first difference. With
                ' two levels, 01.03.0010 after 01.02.0030 differs at 1, so freeze_level is 1.
                ' 01.02.0030.B after 01.02.0030.A differs only at 3, giving freeze_index 3 and
                ' freeze_level 2. If nothing differs, freeze_level stays -1 and the rows go into
                ' the QtyDeterm that is already open.
                For i = 0 To If(Me.m_formatter.HatIndex, Me.m_formatter.AnzahlHierarchieebenen + 1, Me.m_formatter.AnzahlHierarchieebenen)
                    If l_Stufentrennung(i) <> l_Stufentrennung_alt(i) Then
                        ' If only the index differs, only the item is closed and reopened, and
                        ' freeze_index gives the new Item an ID with the index part.
                        If i = Me.m_formatter.AnzahlHierarchieebenen + 1 Then
                            l_freeze_index = i
                            l_freeze_level = i - 1
                        Else
                            l_freeze_level = i
                        End If
                        Exit For
                    End If
                Next
                ' Updated after the comparison, so the next position is compared with this one.
                l_Stufentrennung_alt = l_Stufentrennung

                If l_freeze_level > -1 Then
                    ' Closes from the innermost level outwards down to the changed level. At this
                    ' point the open elements end with one BoQCtgy/BoQBody pair per level, then
                    ' Itemlist, Item and QtyDeterm. At i = AnzahlHierarchieebenen the two calls
                    ' end QtyDeterm and Item. At the level above, three calls end Itemlist,
                    ' BoQBody and BoQCtgy, and each lower level ends one more pair. Example with
                    ' two levels and freeze_level 1: level 0 stays open.
                    For i = Me.m_formatter.AnzahlHierarchieebenen To l_freeze_level Step -1
                        If i = Me.m_formatter.AnzahlHierarchieebenen Then
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\Itemlist\
                            l_xml_writer.WriteEndElement()
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\Item\
                            l_xml_writer.WriteEndElement()
                        ElseIf i = Me.m_formatter.AnzahlHierarchieebenen - 1 Then
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy\BoQBody\Itemlist\
                            l_xml_writer.WriteEndElement()
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy\BoQBody\
                            l_xml_writer.WriteEndElement()
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\
                            l_xml_writer.WriteEndElement()
                        Else
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy\
                            l_xml_writer.WriteEndElement()
                            '\\GAEB\QtyDeterm\BoQ\BoQBody\
                            l_xml_writer.WriteEndElement()
                        End If
                    Next

                    'Aufmachen der neuen Ordnungszahlen
                    '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy
                    For i = l_freeze_level To Me.m_formatter.AnzahlHierarchieebenen - 1
                        ' Reopens categories from the changed level downwards. When freeze_level
                        ' equals AnzahlHierarchieebenen, only the item or index changed, this loop
                        ' does not run, and the open Itemlist is reused. Either way i ends at
                        ' AnzahlHierarchieebenen, which the item code below relies on.
                        l_OZ = l_Stufentrennung(i)
                        l_Stellen = felder_breite(i)
                        If Len(l_Stufentrennung(i)) < l_Stellen And m_nullen Then
                            l_OZ = ""
                            For j = 0 To l_Stellen - Len(l_Stufentrennung(i)) - 1
                                l_OZ = l_OZ & "0"
                            Next
                            l_OZ = l_OZ & l_Stufentrennung(i)
                        End If

                        'Beginn erste Ordnungzahlstufe
                        l_xml_writer.WriteStartElement("BoQCtgy")
                        'ID: Aufmaßnr. + Index aller vorhergehenden Ordnungszahlen

                        l_xml_writer.WriteAttributeString("ID", GetID(l_Aufmaßnummer, l_Stufentrennung, i))
                        l_xml_writer.WriteAttributeString("RNoPart", l_OZ)
                        l_xml_writer.WriteStartElement("BoQBody")

                    Next
                    ' A new Itemlist is opened only when categories were reopened, matching the
                    ' Itemlist that was closed at the level above the item.
                    If l_freeze_level <= Me.m_formatter.AnzahlHierarchieebenen - 1 Then
                        l_xml_writer.WriteStartElement("Itemlist")
                    End If

                    ' The item part is padded to the item width, as for the first position.
                    l_OZ = l_Stufentrennung(i)
                    If Me.m_formatter.HatIndex Then
                        i_stelle = felder_breite.GetUpperBound(0) - 1
                    Else
                        i_stelle = felder_breite.GetUpperBound(0)
                    End If
                    l_Stellen = felder_breite(i_stelle)

                    If Len(l_Stufentrennung(i)) < l_Stellen And m_nullen Then
                        l_OZ = ""
                        For j = 0 To l_Stellen - Len(l_Stufentrennung(i)) - 1
                            l_OZ = l_OZ & "0"
                        Next
                        l_OZ = l_OZ & l_Stufentrennung(i)
                    End If

                    'neues Item aufmachen
                    l_xml_writer.WriteStartElement("Item")
                    ' When only the index changed, the ID takes the index part too, so it stays
                    ' unique.
                    l_xml_writer.WriteAttributeString("ID", GetID(l_Aufmaßnummer, l_Stufentrennung, If(l_freeze_index > -1, i + 1, i)))
                    l_xml_writer.WriteAttributeString("RNoPart", l_OZ)
                    ' RNoIndex is left out when the index part is empty, as for the first Item.
                    If Me.m_formatter.HatIndex Then
                        If l_Stufentrennung(i + 1) <> "" Then
                            l_xml_writer.WriteAttributeString("RNoIndex", l_Stufentrennung(i + 1))
                        End If
                    End If

                    l_xml_writer.WriteStartElement("QtyDeterm")
                End If
                Dim zeile_z11_a11 As ZeileDA11ZA11() = ZeileDA11Fabrik.ErzeugeZeile11(l_auswertePosition, l_posHorizontal, l_startZeile, l_startSpalte, i_fehlerliste, False, False, True)
                ' Set again for each position so that its first row gets the address attribute.
                blattwechsel = True

                ' Before the rows are handled, the counters reached so far are saved under the
                ' current sheet number.
                f_wert_spalte(f_aufmass_wechsel) = f_start_wert_spalte
                f_wert_index(f_aufmass_wechsel) = f_start_wert_index

                For Each l_da11_za11 In zeile_z11_a11
                    If blattwechsel Then
                        l_auswertePosition.NeuesAttribut(New AttributAdresseDA11(l_da11_za11.BlattNummer + l_da11_za11.Zeile + l_da11_za11.Index))
                    End If

                    If m_kommentar Then
                        If CInt(l_da11_za11.BlattNummer.TrimStart("0"c)) <> f_aufmass_wechsel Then
                            ' If the row's sheet has been seen before (its stored column is 1 or
                            ' more), numbering resumes from the stored column and index. A stored
                            ' index of 10 or more moves on to the next column. A sheet never seen
                            ' before starts at column 1, index 0.
                            If CInt(f_wert_spalte.GetValue(CInt(l_da11_za11.BlattNummer.TrimStart("0"c)))) >= 1 Then
                                f_start_wert_spalte = CInt(f_wert_spalte.GetValue(CInt(l_da11_za11.BlattNummer.TrimStart("0"c))))
                                f_start_wert_index = CInt(f_wert_index.GetValue(CInt(l_da11_za11.BlattNummer.TrimStart("0"c))))

                                If f_start_wert_index >= 10 Then
                                    f_start_wert_spalte += 1
                                    f_start_wert_index = 0
                                End If
                            Else
                                f_start_wert_spalte = 1
                                f_start_wert_index = 0
                            End If
                        End If

                        f_aufmass_wechsel = CInt(l_da11_za11.BlattNummer.TrimStart("0"c))
                        ' The current values are stored under the sheet number before the index is
                        ' advanced.
                        f_wert_spalte(f_aufmass_wechsel) = f_start_wert_spalte
                        f_wert_index(f_aufmass_wechsel) = f_start_wert_index

                        ' The same limit of 260 rows per sheet as for the first position; reaching
                        ' it ends the export the same way.
                        If f_start_wert_spalte > 26 Then
                            Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Es befinden sich zu viele Einträge im Aufmaßblatt " & f_aufmass_wechsel.ToString & ". Der Export wird abgebrochen.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                            l_xml_writer.Close()
                            Exit Sub
                        Else
                            l_da11_za11.Zeile = AufmaßLayout.KonvSpaltenNrInBuchstabe(f_start_wert_spalte)
                        End If

                        l_da11_za11.Index = f_start_wert_index.ToString
                        f_start_wert_index += 1

                        If f_start_wert_index = 10 Then
                            f_start_wert_spalte += 1
                            f_start_wert_index = 0
                        End If

                    End If

                    ' The room number is looked up again for every row, so each QDetermItem of a
                    ' position carries the same CtlgAssign.
                    Dim l_raum As String = ""
                    If Not l_auswertePosition.GetAttribut(Of AttributRaumNummer) Is Nothing Then
                        l_raum = l_auswertePosition.GetAttribut(Of AttributRaumNummer).GetString()
                    End If

                    l_xml_writer.WriteStartElement("QDetermItem")
                    l_xml_writer.WriteStartElement("QTakeoff")
                    l_xml_writer.WriteAttributeString("Row", l_da11_za11.ToX31String)
                    l_xml_writer.WriteEndElement()
                    If l_raum <> "" Then
                        l_xml_writer.WriteStartElement("CtlgAssign")
                        l_xml_writer.WriteElementString("CtlgID", "1")
                        l_xml_writer.WriteElementString("CtlgCode", l_raum)
                        l_xml_writer.WriteEndElement()
                    End If
                    l_xml_writer.WriteEndElement()
                Next
            End If
        Next

        '//schliessen der letzten aufgemachten OZ. Die letzte aufgemachte immer beim zweit-letzten Stufenwert
        For i = Me.m_formatter.AnzahlHierarchieebenen() To 0 Step -1
            ' Closes everything still open for the last position, following the same pattern as
            ' the change handling but down to level 0, so every BoQCtgy opened is ended. The outer
            ' BoQBody, BoQ, QtyDeterm and GAEB are closed after this loop.
            If i = Me.m_formatter.AnzahlHierarchieebenen Then
                '\\GAEB\QtyDeterm\BoQ\BoQBody\Itemlist\
                l_xml_writer.WriteEndElement()
                '\\GAEB\QtyDeterm\BoQ\BoQBody\Item\
                l_xml_writer.WriteEndElement()
            ElseIf i = Me.m_formatter.AnzahlHierarchieebenen - 1 Then
                '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy\BoQBody\Itemlist\
                l_xml_writer.WriteEndElement()
                '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy\BoQBody\
                l_xml_writer.WriteEndElement()
                '\\GAEB\QtyDeterm\BoQ\BoQBody\
                l_xml_writer.WriteEndElement()
            Else
                '\\GAEB\QtyDeterm\BoQ\BoQBody\BoQCtgy\
                l_xml_writer.WriteEndElement()
                '\\GAEB\QtyDeterm\BoQ\BoQBody\
                l_xml_writer.WriteEndElement()
            End If
        Next

        '\\GAEB\QtyDeterm\BoQ\BoQBody
        l_xml_writer.WriteEndElement()

        '\\GAEB\QtyDeterm\BoQ
        l_xml_writer.WriteEndElement()

        '\\GAEB\QtyDeterm
        l_xml_writer.WriteEndElement()

        '\\GAEB
        l_xml_writer.WriteEndElement()

        ' Flush writes out buffered output before Close releases the file.
        l_xml_writer.Flush()
        l_xml_writer.Close()
    End Sub

    ''' <summary>
    ''' Builds "ID", the measurement number, "A", and then each part from level 0 to index followed
    ''' by Convert.ToChar(66 + level), which gives B, C, D and so on. Example: number 3 with parts
    ''' 01, 02, 0030 and index 2 gives ID3A01B02C0030D. The index must lie within stufen, and the
    ''' measurement number is written without padding here.
    ''' </summary>
    Private Function GetID(ByRef aufmassNr As Integer, ByRef stufen As String(), ByRef index As Integer) As String
        Dim l_ID As String = ""
        For i = 0 To index
            l_ID = l_ID & stufen(i) & Convert.ToChar(66 + i)
        Next
        Return "ID" & aufmassNr.ToString & "A" & l_ID
    End Function

End Class
