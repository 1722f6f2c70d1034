Imports System
Imports System.Data.OleDb
Imports ADODB
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Public Class LVFabrikDA2000XML
    Inherits LVFabrik
    ''' <summary>
    ''' Kind of breakdown section being added to the OZ mask. It decides which character marks its
    ''' digits.
    ''' </summary>
    Private Enum Bereichsart
        Hierarchie = 0
        Position = 1
        Index = 2
    End Enum
    ''' <summary>
    ''' Liest die Bezeichnung bzw. Nummer der Leistungsbereiche aus der GAEB-Datei aus.
    ''' </summary>
    ''' <param name="xmlNav">Der Navigator zum XML-Tree.</param>
    ''' <param name="nsMgr">Der NamespaceManager zum Auswerten von Tags mit Namespaces.</param>
    ''' <param name="i_name">Gibt die nach der GAEB-Spezifikation abgelegte Bezeichnung des Auftrags/Lostyps zurück.</param>
    ''' <param name="i_bezeichnung">Gibt die nach der GAEB-Spezifikation abgelegte Bezeichnung der Leistungsbereiche zurück.</param>
    ''' <remarks></remarks>
    Public Sub LVBezeichnungEinlesen(ByVal xmlNav As XPath.XPathNavigator, ByRef nsMgr As System.Xml.XmlNamespaceManager, ByRef i_name As String, ByRef i_bezeichnung As String)

        ' Root
        Dim node As XPathNodeIterator = xmlNav.Select("/def:GAEB/def:Award/def:BoQ/def:BoQInfo", nsMgr)
        ' Any failure is only reported to the user, never rethrown. Name and label then keep the
        ' values the caller passed in.
        Try
            node.MoveNext()
            Dim curRoot As XPathNavigator = node.Current

            ' AuftragsleistungsName
            node = curRoot.Select("def:Name", nsMgr)
            ' Missing Name or LblBoQ elements leave the corresponding output unchanged.
            If node.MoveNext() Then
                i_name = node.Current.Value
            End If
            ' Leistungsbereichsbezeichnung
            node = curRoot.Select("def:LblBoQ", nsMgr)
            If node.MoveNext() Then
                i_bezeichnung = node.Current.Value
            End If
        Catch ex As XPath.XPathException
            m_logger.SendeNutzerNachricht("XMLException: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Catch ex As Exception
            m_logger.SendeNutzerNachricht("XMLException: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try

    End Sub
    ''' <summary>
    ''' Liest ein Leistungsverzeichnis aus einem XnP-XML-Dokument.
    ''' </summary>
    ''' <param name="LV2000XML">Gibt die eingelesene Tabelle zurück.</param>
    ''' <param name="xmlNav">Der Navigator zum XML-Tree.</param>
    ''' <param name="nsMgr">Der NamespaceManager zum Auswerten von Tags mit Namespaces.</param>
    ''' <param name="strPhase">Der GAEB-Dokumenttyp eingelesenen Dokuments (z.B. 84 = Preisspiegel, 81 = Leistungsverzeichnis.)</param>
    ''' <param name="formatter">In dieser Instanz wird das OZ-Format der eingelesenen Tabelle hinterlegt.</param>
    ''' <param name="i_posAnhängen">Gibt an, ob neue Positionen an bestehende angehängt werden sollen.</param>
    ''' <remarks></remarks>
    Public Function LVEinlesen(ByRef LV2000XML As LV, ByVal xmlNav As XPath.XPathNavigator, ByRef nsMgr As System.Xml.XmlNamespaceManager, ByVal strPhase As String, ByRef formatter As OZFormatter, ByRef i_fehlerliste As List(Of String), ByRef i_posAnhängen As Boolean) As Integer
        Dim strMaske As String = ""         ' die maximal mögliche OZ des GAEB-Dokumentes (über alle Hierarchieebenen)
        Dim strMaskeNum As String = ""      ' gibt ie numerische Ausrichtung der einzelnen Stellen der OZ an (Y, N)
        Dim strMaskeAlign As String = ""    ' gibt die Ausrichtung der nichtnumerischen Stellen an (R, L)

        ' wenn LV eingelesen wird, wird immer eine neue Tabelle angelegt (auch wenn mehr als eine Datei eingelesen wird)
        ' Ausnahme: Preisspiegel
        If strPhase <> "84" Then
            If Not i_posAnhängen Then
                LV2000XML = New LV
            End If
        End If

        ' Formatmaske und deren Eigenschaften auslesen
        LeseOZMaske(xmlNav, nsMgr, strMaske, strMaskeNum, strMaskeAlign)
        ' Every branch that does not throw ends with a formatter built from this file's mask. A
        ' caller-supplied formatter only decides whether the user is asked first.
        If formatter Is Nothing Then
            Try
                formatter = New OZFormatter2000XML(strMaske, strMaskeNum, strMaskeAlign)
            Catch ex As OZFormatter.InvalidFormatException
                Throw New LVFabrik.LVFabrikUnknownFormatException
            End Try
        ElseIf strMaske = formatter.GetShortMaskStringGAEB Then
            Try
                formatter = New OZFormatter2000XML(strMaske, strMaskeNum, strMaskeAlign)
            Catch ex As OZFormatter.InvalidFormatException
                Throw New LVFabrik.LVFabrikUnknownFormatException
            End Try
        Else
            ' The existing formatter's mask differs from the file's mask. Answering No aborts the
            ' import before any position is read; Yes replaces the formatter.
            If Me.m_logger.ErwarteNutzerAntwort(strFormatWarning, Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                Throw New LVFabrik.LVFabrikIncompatibleFormatException
            Else
                Try
                    formatter = New OZFormatter2000XML(strMaske, strMaskeNum, strMaskeAlign)
                Catch ex As OZFormatter.InvalidFormatException
                    Throw New LVFabrik.LVFabrikUnknownFormatException
                End Try
            End If
        End If


        Try
            Dim OZ As String = ""
            Dim j As Integer

            ' Selects every Item carrying RNoPart, wherever it sits in the document. Items without
            ' RNoPart are ignored.
            Dim nodeItem As XPath.XPathNodeIterator = xmlNav.Select("//def:Item[@RNoPart]", nsMgr)
            Dim nodeBoQCtgy As XPath.XPathNodeIterator
            Dim nodeTemp As XPath.XPathNodeIterator
            Dim newLVPos As LVPosition
            While nodeItem.MoveNext()
                newLVPos = New LVPosition
                OZ = ""
                nodeBoQCtgy = nodeItem.Current.Select("ancestor::def:BoQCtgy[@RNoPart]", nsMgr)

                ' Hierarchie aufstellen
                Do While nodeBoQCtgy.MoveNext()
                    OZ &= nodeBoQCtgy.Current.GetAttribute("RNoPart", nsMgr.DefaultNamespace) & "."
                Loop
                Dim strOZ As String
                ' Pads missing hierarchy levels with empty segments so the dot count always
                ' matches the formatter. Example: 2 levels, item 0010 inside one category 01 gives
                ' "01." then "01.." and finally "01..0010".
                If nodeBoQCtgy.Count < formatter.AnzahlHierarchieebenen Then
                    For j = 1 To formatter.AnzahlHierarchieebenen - nodeBoQCtgy.Count
                        OZ &= "."
                    Next j
                End If
                strOZ = OZ & nodeItem.Current.GetAttribute("RNoPart", nsMgr.DefaultNamespace)
                ' The index segment is appended only when the mask defines one. A missing RNoIndex
                ' attribute yields an empty segment.
                If formatter.HatIndex Then
                    strOZ &= "." & nodeItem.Current.GetAttribute("RNoIndex", nsMgr.DefaultNamespace)
                End If

                ' Position eintragen
                newLVPos.OZGAEB = formatter.Formatted2GAEB(strOZ, False)
                newLVPos.OZFormat = formatter.GAEB2Formatted(newLVPos.OZGAEB)

                ' Ausgangswerte für Positionsdetails
                With nodeItem.Current
                    ' Menge
                    nodeTemp = .Select("child::def:Qty", nsMgr)
                    If nodeTemp.MoveNext Then
                        ' Val reads only up to the first character it cannot parse and always uses
                        ' a period as decimal separator. An empty value gives 0.
                        newLVPos.MengeLV = Val(nodeTemp.Current.Value)
                    End If

                    ' Mengeneinheit
                    nodeTemp = .Select("child::def:QU", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.Einheit = nodeTemp.Current.Value
                    End If

                    ' Einheitspreis
                    nodeTemp = .Select("child::def:UP", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.Einzelpreis = Val(nodeTemp.Current.Value)
                    End If

                    ' Gesamtpreis
                    nodeTemp = .Select("child::def:IT", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.Gesamtpreis = Val(nodeTemp.Current.Value)
                    End If

                    ' Kurztext
                    nodeTemp = .Select("descendant::def:OutlineText", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.KurzText = nodeTemp.Current.Value
                    End If
                    ' An LVException for one position is recorded in the error list and reading
                    ' continues. Any other exception ends both loops and is only reported through
                    ' the logger.
                    Try
                        Select Case strPhase
                            Case "84"
                                LV2000XML.PositionEinfuegen(newLVPos, LVOption.LVOverwritePrices)
                            Case Else
                                If i_posAnhängen Then
                                    LV2000XML.PositionEinfuegen(newLVPos, LVOption.LVInsertOrUpdate)
                                Else
                                    LV2000XML.PositionEinfuegen(newLVPos, LVOption.LVInsert)
                                End If
                        End Select
                    Catch ex As LV.LVException
                        i_fehlerliste.Add("Position " & newLVPos.OZFormat & ": " & ex.Message)
                    End Try
                End With
            End While

            ' Markup items are read after all ordinary items. Unlike items, they always get the
            ' RNoIndex segment appended, whether or not the mask has an index.
            nodeItem = xmlNav.Select("//def:MarkupItem[@RNoPart]", nsMgr)
            Dim MarkupRef As String
            While nodeItem.MoveNext()
                newLVPos = New LVPosition
                OZ = ""
                nodeBoQCtgy = nodeItem.Current.Select("ancestor::def:BoQCtgy[@RNoPart]", nsMgr)

                ' Hierarchie aufstellen
                Do While nodeBoQCtgy.MoveNext()
                    OZ &= nodeBoQCtgy.Current.GetAttribute("RNoPart", nsMgr.DefaultNamespace) & "."
                Loop
                If nodeBoQCtgy.Count < formatter.AnzahlHierarchieebenen Then
                    For j = 1 To formatter.AnzahlHierarchieebenen - nodeBoQCtgy.Count
                        OZ &= "."
                    Next j
                End If

                ' Position eintragen
                newLVPos.OZGAEB = formatter.Formatted2GAEB(OZ & nodeItem.Current.GetAttribute("RNoPart", nsMgr.DefaultNamespace) & "." & nodeItem.Current.GetAttribute("RNoIndex", nsMgr.DefaultNamespace), False)
                newLVPos.OZFormat = formatter.GAEB2Formatted(newLVPos.OZGAEB)

                ' Ausgangswerte für Positionsdetails
                MarkupRef = nodeItem.Current.GetAttribute("ID", nsMgr.DefaultNamespace)
                With nodeItem.Current
                    ' Menge
                    nodeTemp = .Select("child::def:MarkupSubQty", nsMgr)
                    ' For markup items the quantity comes from MarkupSubQty instead of Qty.
                    If nodeTemp.MoveNext Then
                        newLVPos.MengeLV = Val(nodeTemp.Current.Value)
                    End If

                    ' Mengeneinheit
                    nodeTemp = .Select("//def:Item[@ID='" & MarkupRef & "']/def:QU", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.Einheit = nodeTemp.Current.Value
                    End If

                    ' Einheitspreis
                    nodeTemp = .Select("child::def:UP", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.Einzelpreis = Val(nodeTemp.Current.Value)
                    End If

                    ' Gesamtpreis
                    nodeTemp = .Select("child::def:IT", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.Gesamtpreis = Val(nodeTemp.Current.Value)
                    End If

                    ' Kurztext
                    nodeTemp = .Select("descendant::def:OutlineText", nsMgr)
                    If nodeTemp.MoveNext Then
                        newLVPos.KurzText = nodeTemp.Current.Value
                    End If
                    Try
                        Select Case strPhase
                            Case "84"
                                LV2000XML.PositionEinfuegen(newLVPos, LVOption.LVOverwritePrices)
                            Case Else
                                If i_posAnhängen Then
                                    LV2000XML.PositionEinfuegen(newLVPos, LVOption.LVInsertOrUpdate)
                                Else
                                    LV2000XML.PositionEinfuegen(newLVPos, LVOption.LVInsert)
                                End If
                        End Select
                    Catch ex As LV.LVException
                        i_fehlerliste.Add("Position " & newLVPos.OZFormat & ": " & ex.Message)
                    End Try
                End With
            End While
        Catch ex As XPath.XPathException
            m_logger.SendeNutzerNachricht("XMLException: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Catch ex As Exception
            m_logger.SendeNutzerNachricht("XMLException: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try
    End Function
    ''' <summary>
    ''' Liest die OZ-Maske aus einer GAEB-Datei aus.
    ''' </summary>
    ''' <param name="xmlNav">Der Navigator zum XML-Tree.</param>
    ''' <param name="nsMgr">Der NamespaceManager zum Auswerten von Tags mit Namespaces.</param>
    ''' <param name="strMaske">Gibt die eingelesene OZ-Maske zurück.</param>
    ''' <param name="strMaskeNum">Gibt für jedes Zeichen der OZ-Maske zurück, ob es numerisch ist.</param>
    ''' <param name="strMaskeAlign">Gibt die Zeichenausrichtung innerhalb der OZ-Stellen zurück.</param>
    ''' <remarks></remarks>
    Private Sub LeseOZMaske(ByVal xmlNav As XPath.XPathNavigator, ByRef nsMgr As System.Xml.XmlNamespaceManager, ByRef strMaske As String, ByRef strMaskeNum As String, ByRef strMaskeAlign As String)
        strMaske = ""
        strMaskeNum = ""
        strMaskeAlign = ""
        ' The call order fixes the character order of the mask: hierarchy levels (including lots),
        ' then item, then index.
        Try
            Dim node As XPathNodeIterator = xmlNav.Select("/def:GAEB/def:Award/def:BoQ/def:BoQInfo/def:BoQBkdn[child::def:Type='BoQLevel' or child::def:Type='Lot']", nsMgr)
            ErgaenzeMasken(node, nsMgr, strMaske, strMaskeNum, strMaskeAlign, Bereichsart.Hierarchie)
            ' Positionen
            node = xmlNav.Select("/def:GAEB/def:Award/def:BoQ/def:BoQInfo/def:BoQBkdn[child::def:Type='Item']", nsMgr)
            ErgaenzeMasken(node, nsMgr, strMaske, strMaskeNum, strMaskeAlign, Bereichsart.Position)
            ' Index
            node = xmlNav.Select("/def:GAEB/def:Award/def:BoQ/def:BoQInfo/def:BoQBkdn[child::def:Type='Index']", nsMgr)
            ErgaenzeMasken(node, nsMgr, strMaske, strMaskeNum, strMaskeAlign, Bereichsart.Index)

        Catch ex As Exception
            Throw New LVFabrik.LVFabrikUnknownFormatException
        End Try

    End Sub

    ''' <summary>
    ''' Ergänzt die gegebenen  OZ-Maskenstrings um die Zeichen, die dem aktuell
    ''' betrachteten Bereich entsprechen.
    ''' </summary>
    ''' <param name="xmlNI">Der gerade zu untersuchende Bereich des GAEB-Dokumentes.</param>
    ''' <param name="nsmgr">Der Namespace-Manager des XML-Dokumentes.</param>
    ''' <param name="strMaske">Die aktuelle Formatmaske der Haupt-OZ.</param>
    ''' <param name="strMaskeNum">Die aktuelle Maske der Numerik der Haupt-OZ.</param>
    ''' <param name="strMaskeAlign">Die aktuelle Maske der Zeichenausrichtung innerhalb der Haupt-OZ.</param>
    ''' <param name="art">Gibt an, welche OZ-Art unterucht wird: Hierarchie, Position, Index.</param>
    ''' <remarks></remarks>
    Private Sub ErgaenzeMasken(ByRef xmlNI As XPath.XPathNodeIterator, ByRef nsmgr As XmlNamespaceManager, ByRef strMaske As String, ByRef strMaskeNum As String, ByRef strMaskeAlign As String, ByVal art As Bereichsart)
        Dim curNav As XPath.XPathNavigator
        Dim nl As XPath.XPathNodeIterator
        Dim i As Integer
        ' Hierarchy levels are numbered from 1 per call. Each level writes its number once per
        ' digit into the mask.
        Dim par_gapType As Integer = 1
        While xmlNI.MoveNext()
            curNav = xmlNI.Current  ' aktuelle OZ-Kategorie
            nl = curNav.Select("def:Length", nsmgr) ' Bereichslänge
            ' Length is required. Without it the conversion below fails and the caller reports an
            ' unknown format.
            nl.MoveNext()
            Dim par_gapLen As Integer = CInt(nl.Current.Value)
            Dim par_num As String
            Dim par_align As String

            ' Ist OZ-Kategorie numerisch?
            nl = curNav.Select("def:Num", nsmgr)
            If nl.MoveNext() Then
                ' Only "yes", in any case, counts as numeric. A missing Num element means
                ' non-numeric.
                If nl.Current.Value.ToLower = "yes" Then
                    par_num = "Y"
                Else
                    par_num = "N"
                End If
            Else
                par_num = "N"
            End If

            ' Falls nicht numerisch: Was ist die Ausrichtung?
            nl = curNav.Select("def:Alignment", nsmgr)
            ' Alignment is read only for non-numeric sections. Numeric sections, and sections
            ' without Alignment, are right-aligned.
            If nl.MoveNext AndAlso par_num = "N" Then

                If nl.Current.Value.ToLower = "left" Then
                    par_align = "L"
                Else
                    par_align = "R"
                End If
            Else
                par_align = "R"
            End If

            ' Welche Art wird untersucht?
            Dim positionName As String
            Select Case art
                Case Bereichsart.Position
                    positionName = "P"
                Case Bereichsart.Index
                    positionName = "I"
                Case Else
                    positionName = par_gapType.ToString()
            End Select

            ' Ergänze die Maskenstrings um die Kennung der Stelle, bis die Formatmaske der aktuellen 
            ' OZ - Kategorie erreicht ist.
            For i = 1 To par_gapLen
                strMaske &= positionName
            Next
            par_gapType += 1
            ' Übergebene Maskenstrings mit Werten ergänzen
            strMaskeAlign &= par_align
            strMaskeNum &= par_num
        End While
    End Sub
End Class
