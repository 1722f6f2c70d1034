Imports System.Windows.Forms

''' <summary>
''' The GAEB readers behind the LV import (lvgaeb): which format a file is, the records and tags
''' each reader takes, OZ masks, phase 84, and the unknown-format and incompatible-mask branches.
''' </summary>
Public Class GAEBTests
    Inherits Umgebung

    Private Const Formatwarnung As String = "Das OZ-Format des zu importierenden LV stimmt nicht mit dem OZ-Format des Aufmaßes überein."

    ''' <summary>A GAEB 90 record of 80 characters: pairs of column (0-based) and text.</summary>
    Private Shared Function Satz(ByVal ParamArray teile As Object()) As String
        ' Builds the record as 80 blanks and then, for each pair, puts the text into the line at
        ' its column without changing the length: Satz(0, "00", 10, "81") gives "00" in columns
        ' 0–1 and "81" in columns 10–11, with blanks elsewhere. The arguments must come in pairs,
        ' or teile(i + 1) runs past the array.
        Dim zeile As String = New String(" "c, 80)
        For i As Integer = 0 To teile.Length - 1 Step 2
            Dim spalte As Integer = CInt(teile(i))
            Dim text As String = CStr(teile(i + 1))
            ' A later pair overwrites an earlier one where they overlap. A text that ends past
            ' column 80 makes the second Substring throw, so every record stays exactly 80
            ' characters.
            zeile = zeile.Substring(0, spalte) & text & zeile.Substring(spalte + text.Length)
        Next
        Return zeile
    End Function

    ''' <summary>A file of these lines, in the DOS code page as GAEB 90 programs write them.</summary>
    Private Shared Function Schreibe(ByVal name As String, ByVal ParamArray zeilen As String()) As String
        ' The caller's name and extension are kept, so the reader sees .d81, .x81 or .d84 just as
        ' the test chose them.
        Dim pfad As String = Path.Combine(NeuerOrdner(), name)
        ' Written in code page 850, letters such as Ö, ü and ° are stored as DOS bytes, and the
        ' reader has to map them back for the umlaut assertions to pass.
        File.WriteAllLines(pfad, zeilen, System.Text.Encoding.GetEncoding(850))
        Return pfad
    End Function

    ''' <summary>Reads the file as the import does; positions by their shown OZ.</summary>
    Private Shared Function Lies(ByVal datei As String, ByRef formatter As OZFormatter, Optional ByVal lv As LV = Nothing) As Dictionary(Of String, LVPosition)
        ' A fresh LV by default; the phase 84 test passes its existing LV instead, so that the
        ' prices land on positions already read.
        If lv Is Nothing Then lv = New LV
        ' formatter is ByRef: when it comes in as Nothing the reader sets it from the file, and
        ' when it is preset, the file's mask is compared against it.
        LVFabrik.LVEinlesen(lv, datei, formatter)
        ' Keys are the shown OZ, such as "1.2.10.". ToDictionary throws on a duplicate key, so a
        ' file that yielded two positions with the same shown OZ would fail here rather than in an
        ' assertion.
        Return lv.GetPositionen().ToDictionary(Function(p) p.OZFormat)
    End Function

    ''' <summary>The next error list window is closed with OK; its heading and lines are kept.</summary>
    Private Shared Sub SchließeFehlerliste(ByVal liste As List(Of String))
        ' Only registers the answer, so it has to be called before the read that opens the list,
        ' as at 390 before 392 and at 532 before 533.
        Antworte(Of frmFehlerliste)(Sub(f)
                                        ' Controls are found by name through all nested
                                        ' containers, and the first match is used. Item 0 of the
                                        ' list becomes the heading and item 1 the error text,
                                        ' which is how the tests index it.
                                        liste.Add(f.Controls.Find("lblBeschreibung", True)(0).Text)
                                        liste.Add(f.Controls.Find("txtFehler", True)(0).Text)
                                        ' Find returns a Control, so it is cast to Button to reach
                                        ' PerformClick.
                                        CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                    End Sub)
    End Sub

    <Fact>
    Public Sub DieDreiFormateGebenDasselbeLV()
        Im(Sub()
               ' The three sample files describe one LV in XML, GAEB 90 and GAEB 2000, which
               ' 362–366 confirm through the formatter type each file yields.
               For Each d In {"lv.x81", "lv90.d81", "lv2000.d81"}
                   ' Reset to Nothing on every pass, so each file picks its own mask and
                   ' formatter.
                   Dim formatter As OZFormatter = Nothing
                   Dim lv = Lies(Datei(d), formatter)
                   Assert.Equal("1122PPPPI", formatter.GetMaskStringGAEB)
                   Assert.Equal(2, lv.Count)
                   Dim kabel = lv("1.2.10.")
                   ' Mask 1122PPPPI gives two places for each level, four for the position and one
                   ' for the index: " 1", " 2", "  10" and a blank index make " 1 2  10 ". The
                   ' shown form "1.2.10." ends with a dot for that empty index.
                   Assert.Equal(" 1 2  10 ", kabel.OZGAEB)
                   Assert.Equal("Kabel NYM-J 3x1,5 verlegen", kabel.KurzText)
                   Assert.Equal(12.5, kabel.MengeLV)
                   Assert.Equal("m", kabel.Einheit)
                   Assert.Equal(3.2, kabel.Einzelpreis)
                   ' The sample's prices are consistent: 12,5 m at 3,20 give 40,00.
                   Assert.Equal(40.0, kabel.Gesamtpreis)
                   Assert.Equal("Baustelleneinrichtung", lv("1.2.20.").KurzText)
                   Assert.Equal(1.0, lv("1.2.20.").MengeLV)
               Next
               ' f is cleared before each read, since a formatter left over from the previous file
               ' would be compared instead of replaced.
               Dim f As OZFormatter = Nothing
               Lies(Datei("lv90.d81"), f)
               Assert.IsType(Of OZFormatter90)(f)
               f = Nothing : Lies(Datei("lv2000.d81"), f)
               Assert.IsType(Of OZFormatter2000)(f)
               f = Nothing : Lies(Datei("lv.x81"), f)
               Assert.IsType(Of OZFormatter2000XML)(f)
               ' GAEB 90 is DOS text: its umlauts come out right.
               f = Nothing
               Assert.Equal("Schalter für Küche, Maß 3 m²", Lies(Datei("lv90_cp850.d81"), f)("1.2.10.").KurzText)
           End Sub)
    End Sub

    <Fact>
    Public Sub GAEB90SatzartenUndImpliziteDezimalstellen()
        Im(Sub()
               ' Column layout used here: a 00 header with the phase at 10 and the mask plus "90"
               ' at 62; 21 records with OZ at 2, quantity at 22 and unit at 34; 23 records with OZ
               ' at 2, unit price at 11, its extra digit at 22 and the total at 23.
               Dim datei = Schreibe("satzarten.d81",
                   Satz(0, "00", 10, "81", 62, "1122PPPPI90"),
                   Satz(0, "21", 2, "01020010", 22, "1234567", 34, "m"),
                   Satz(0, "25", 2, "Kabel NYM-J"),
                   Satz(0, "25", 2, "verlegen"),
                   Satz(0, "23", 2, "01020010", 11, "00000001234", 22, "5", 23, "0000000015234"),
                   Satz(0, "21", 2, "01020020", 22, "5000", 34, "PSCH"),
                   Satz(0, "25", 2, "Öl für Tür, Größe 5 °C, Ähre, Übergang"),
                   Satz(0, "23", 2, "01020030", 11, "00000009900", 23, "0000000009900"),
                   Satz(0, "31"),
                   Satz(0, "25", 2, "Text ohne Position"),
                   Satz(0, "21", 2, "01020010", 22, "1000", 34, "St"),
                   Satz(0, "99"))
               Dim fehler As New List(Of String)
               SchließeFehlerliste(fehler)
               Dim formatter As OZFormatter = Nothing
               Dim lv = Lies(datei, formatter)

               ' Quantity with three implied decimals, unit price in hundredths plus a digit of
               ' thousandths, total in hundredths; 25 lines joined.
               Dim kabel = lv("1.2.10.")
               ' "1234567" read with three implied decimals gives 1234,567.
               Assert.Equal(1234.567, kabel.MengeLV)
               ' "00000001234" is 12,34 in hundredths, and the "5" at column 22 adds a thousandth,
               ' giving 12,345; the comparison uses 9 decimal places.
               Assert.Equal(12.345, kabel.Einzelpreis, 9)
               ' "0000000015234" in hundredths is 152,34.
               Assert.Equal(152.34, kabel.Gesamtpreis, 9)
               Assert.Equal("Kabel NYM-J verlegen", kabel.KurzText)
               ' A lump sum is quantity 1; the prices of a 23 line of another OZ are not taken.
               Dim psch = lv("1.2.20.")
               ' Read by the three-decimal rule, the field "5000" would be 5, but the PSCH unit
               ' overrides it.
               Assert.Equal(1.0, psch.MengeLV)
               ' This 23 record carries OZ 01020030 while the open position is 01020020, so its
               ' 99,00 is never applied.
               Assert.Equal(0.0, psch.Einzelpreis)
               ' The DOS umlauts are repaired.
               Assert.Equal("Öl für Tür, Größe 5 °C, Ähre, Übergang", psch.KurzText)
               ' The second 1.2.10 is not taken and is listed.
               Assert.Equal(2, lv.Count)
               ' The heading keeps its trailing blank, so the comparison is exact.
               Assert.Equal("Folgende Positionen konnten nicht importiert werden: ", fehler(0))
               Assert.Contains("1.2.10.", fehler(1))
           End Sub)
    End Sub

    <Fact>
    Public Sub GAEB2000MaskeTexteUndZahlen()
        Im(Sub()
               Dim datei = Schreibe("regeln.d81",
                   "#begin[GAEB]", "#begin[Vergabe]", "[DP]81[end]", "#begin[LV]",
                   "#begin[LVInfo]",
                   "#begin[LVGlied]", "[Typ]Los[end]", "[Laenge]1[end]", "#end[LVGlied]",
                   "#begin[LVGlied]", "[Typ]Titel[end]", "[Laenge]2[end]", "#end[LVGlied]",
                   "#begin[LVGlied]", "[Typ]Position[end]", "[Laenge]3[end]", "#end[LVGlied]",
                   "#end[LVInfo]",
                   "#begin[Position]", "[OZ]103010[end]", "[Menge]1234.500[end]", "[ME]M2[end]", "[EP]12.5[end]",
                   "#begin[Beschreibung]", "[Kurztext]Estrich", "schwimmend verlegt[end]", "#end[Beschreibung]",
                   "#end[Position]",
                   "#begin[Position]", "[OZ]103020[end]", "[Menge]2.000[end]", "[ME]St[end]",
                   "#begin[Beschreibung]", "[Kurztext]{\rtf1\ansi\deff0 T\'fcr \b einbauen\b0}[end]", "#end[Beschreibung]",
                   "#end[Position]",
                   "#begin[ZuschlPosition]", "[OZ]103030[end]", "[GB]15.50[end]",
                   "#begin[Beschreibung]", "[Kurztext]Zuschlag[end]", "#end[Beschreibung]",
                   "#end[ZuschlPosition]",
                   "#end[LV]", "#end[Vergabe]", "#end[GAEB]")
               Dim formatter As OZFormatter = Nothing
               Dim lv = Lies(datei, formatter)

               ' The mask comes from the LVGlied blocks in order.
               Assert.Equal("122PPP", formatter.GetMaskStringGAEB)
               Assert.Equal(3, lv.Count)
               ' Mask 122PPP splits OZ "103010" into "1", "03" and "010", which become 1.3.10.
               ' There is no index level, so there is no trailing dot as in "1.2.10.".
               Dim estrich = lv("1.3.10")
               Assert.Equal("Estrich schwimmend verlegt", estrich.KurzText)
               ' The file's "M2" comes back as "m2".
               Assert.Equal("m2", estrich.Einheit)
               Assert.Equal(1234.5, estrich.MengeLV)
               Assert.Equal(12.5, estrich.Einzelpreis)
               Assert.Equal(2.0, lv("1.3.20").MengeLV)
               ' The RTF short text is reduced to plain text: control words such as \b are
               ' dropped, and the \'fc escape becomes the letter.
               Assert.Equal("Tür einbauen", lv("1.3.20").KurzText)
               ' For the ZuschlPosition, GB is what fills Gesamtpreis.
               Assert.Equal(15.5, lv("1.3.30").Gesamtpreis)
               Assert.Equal("Zuschlag", lv("1.3.30").KurzText)
           End Sub)
    End Sub

    <Fact>
    Public Sub UnbekannteFormateWerdenAbgewiesen()
        Im(Sub()
               Dim unbekannt As String = "Das Format der Datei konnte nicht ermittelt werden!"
               ' Each file is refused with the same message: plain text, XML of another schema, a
               ' header marked 91 instead of 90, a header only 12 characters long, and a mask that
               ' starts with position places.
               Dim dateien = {
                   Schreibe("text.d81", "Dies ist kein LV", "und auch keine GAEB-Datei"),
                   Schreibe("fremd.x81", "<?xml version=""1.0""?>", "<Liste><Eintrag/></Liste>"),
                   Schreibe("version91.d81", Satz(0, "00", 10, "81", 62, "1122PPPPI91")),
                   Schreibe("kurz.d81", "00        81"),
                   Schreibe("maske.d81", Satz(0, "00", 10, "81", 62, "PP1122III90"))}
               For Each d In dateien
                   Dim formatter As OZFormatter = Nothing
                   Dim ex = Assert.Throws(Of LVFabrik.LVFabrikUnknownFormatException)(Sub() LVFabrik.LVEinlesen(New LV, d, formatter))
                   Assert.Equal(unbekannt, ex.Message)
               Next
               ' GAEB 2000 without an exchange phase before the LV.
               Dim ohnePhase = Schreibe("ohnephase.d81", "#begin[GAEB]", "#begin[LV]", "#end[LV]", "#end[GAEB]")
               Dim f As OZFormatter = Nothing
               ' A GAEB 2000 file with no [DP] before the LV gets a message of its own, separate
               ' from the unknown-format one.
               Assert.Equal("Die Austauschphase der GAEB-Datei konnte nicht ermittelt werden!",
                            Assert.Throws(Of LVFabrik.LVFabrikUnknownFormatException)(Sub() LVFabrik.LVEinlesen(New LV, ohnePhase, f)).Message)
           End Sub)
    End Sub

    <Fact>
    Public Sub EineAndereOZMaskeFragtVorDemWechsel()
        Im(Sub()
               ' Nein keeps the project's mask and imports nothing, in each format.
               For Each d In {"lv.x81", "lv90.d81", "lv2000.d81"}
                   ' The preset mask 12PPPP differs from the samples' 1122PPPPI, so each read has
                   ' to ask.
                   Dim formatter As OZFormatter = New OZFormatter90("12PPPP")
                   Dim lv As New LV
                   ' The No answer is queued before the read; after it the read throws
                   ' LVFabrikIncompatibleFormatException instead of returning.
                   Quittiere(DialogResult.No)
                   Assert.Throws(Of LVFabrik.LVFabrikIncompatibleFormatException)(Sub() LVFabrik.LVEinlesen(lv, Datei(d), formatter))
                   ' After No, the preset formatter still carries its own mask.
                   Assert.Equal("12PPPP", formatter.GetMaskStringGAEB)
                   Assert.Equal(0, lv.AnzahlPositionen)
               Next
               Assert.StartsWith(Formatwarnung, Meldungen.Single())

               ' Ja takes the file's mask.
               Dim neu As OZFormatter = New OZFormatter90("12PPPP")
               ' Yes lets the read go on and rewrites the passed formatter's mask.
               Quittiere(DialogResult.Yes)
               Assert.Equal(2, Lies(Datei("lv2000.d81"), neu).Count)
               Assert.Equal("1122PPPPI", neu.GetMaskStringGAEB)

               ' The same mask needs no question, unless GAEB 90 (digits only) meets a project mask
               ' whose levels are not numeric.
               Dim gleich As OZFormatter = New OZFormatter90("1122PPPPI")
               ' No answer is queued here: with equal masks the read must complete without asking.
               Assert.Equal(2, Lies(Datei("lv2000.d81"), gleich).Count)
               Dim numerisch As OZFormatter = New OZFormatter2000XML("1122PPPPI", "YYYN", "RRRL")
               Assert.Equal(2, Lies(Datei("lv90.d81"), numerisch).Count)
               ' This formatter differs from the one at 499 only in the first character of its
               ' second argument, N instead of Y, and only this one makes the GAEB 90 file ask.
               Dim buchstaben As OZFormatter = New OZFormatter2000XML("1122PPPPI", "NYYN", "RRRL")
               Quittiere(DialogResult.No)
               Assert.Throws(Of LVFabrik.LVFabrikIncompatibleFormatException)(Sub() LVFabrik.LVEinlesen(New LV, Datei("lv90.d81"), buchstaben))
           End Sub)
    End Sub

    <Fact>
    Public Sub Phase84AktualisiertNurPreise()
        Im(Sub()
               ' A phase 84 file holds only 23 price records, with no 21 or 25 text records.
               Dim preise = Schreibe("preise.d84",
                   Satz(0, "00", 10, "84", 62, "1122PPPPI90"),
                   Satz(0, "23", 2, "01020010", 11, "00000000450", 23, "0000000005625"),
                   Satz(0, "23", 2, "01020090", 11, "00000000100", 23, "0000000000100"),
                   Satz(0, "99"))
               Dim kein As String = "Es ist kein LV vorhanden, um die Preise zu importieren!"
               ' Without an LV there is nothing to price, in each format.
               Dim ohneLV = {preise,
                   Schreibe("preise.x84", "<GAEB xmlns=""http://www.gaeb.de/GAEB_DA_XML/200407""><Award><DP>84</DP></Award></GAEB>"),
                   Schreibe("preise2000.d84", "#begin[GAEB]", "[DP]84[end]", "#begin[LV]", "#end[LV]", "#end[GAEB]")}
               For Each d In ohneLV
                   Dim formatter As OZFormatter = Nothing
                   ' One OK is queued per file, for the message box that reports the missing LV;
                   ' each read then returns 0.
                   Quittiere(DialogResult.OK)
                   Assert.Equal(0, LVFabrik.LVEinlesen(New LV, d, formatter))
               Next
               Assert.Equal(kein, Meldungen.Single())

               ' An existing LV keeps texts and quantities; an OZ it lacks is listed.
               Dim f As OZFormatter = Nothing
               Dim lv As New LV
               ' This read sets f, and the same formatter is handed to the price reads so that the
               ' masks match and no question comes up.
               LVFabrik.LVEinlesen(lv, Datei("lv90.d81"), f)
               Dim fehler As New List(Of String)
               SchließeFehlerliste(fehler)
               Dim neu = Lies(preise, f, lv)
               Assert.Equal(2, neu.Count)
               ' "00000000450" gives 4,50 and "0000000005625" gives 56,25, which matches the kept
               ' quantity: 12,5 × 4,50 = 56,25.
               Assert.Equal(4.5, neu("1.2.10.").Einzelpreis)
               Assert.Equal(56.25, neu("1.2.10.").Gesamtpreis)
               Assert.Equal(12.5, neu("1.2.10.").MengeLV)
               Assert.Equal("Kabel NYM-J 3x1,5 verlegen", neu("1.2.10.").KurzText)
               ' OZ 01020090 has no position in the LV, so it shows up in the error text, item 1.
               Assert.Contains("1.2.90.", fehler(1))

               ' A section record between two prices keeps the price before it.
               Dim bereiche = Lies(Schreibe("bereiche.d84",
                   Satz(0, "00", 10, "84", 62, "1122PPPPI90"),
                   Satz(0, "23", 2, "01020010", 11, "00000000300", 23, "0000000003750"),
                   Satz(0, "31", 2, "0103"),
                   Satz(0, "23", 2, "01020020", 11, "00000010000", 23, "0000000010000"),
                   Satz(0, "99")), f, lv)
               ' The 31 record between the two 23 records changes neither price: "00000000300"
               ' still gives 3,00 for 1.2.10, and "0000000010000" gives 100,00 for 1.2.20.
               Assert.Equal(3.0, bereiche("1.2.10.").Einzelpreis)
               Assert.Equal(100.0, bereiche("1.2.20.").Gesamtpreis)
           End Sub)
    End Sub
End Class
