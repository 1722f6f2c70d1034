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
        Dim zeile As String = New String(" "c, 80)
        For i As Integer = 0 To teile.Length - 1 Step 2
            Dim spalte As Integer = CInt(teile(i))
            Dim text As String = CStr(teile(i + 1))
            zeile = zeile.Substring(0, spalte) & text & zeile.Substring(spalte + text.Length)
        Next
        Return zeile
    End Function

    ''' <summary>A file of these lines, in the Windows code page as the GAEB programs write them.</summary>
    Private Shared Function Schreibe(ByVal name As String, ByVal ParamArray zeilen As String()) As String
        Dim pfad As String = Path.Combine(NeuerOrdner(), name)
        File.WriteAllLines(pfad, zeilen, System.Text.Encoding.GetEncoding(1252))
        Return pfad
    End Function

    ''' <summary>Reads the file as the import does; positions by their shown OZ.</summary>
    Private Shared Function Lies(ByVal datei As String, ByRef formatter As OZFormatter, Optional ByVal lv As LV = Nothing) As Dictionary(Of String, LVPosition)
        If lv Is Nothing Then lv = New LV
        LVFabrik.LVEinlesen(lv, datei, formatter)
        Return lv.GetPositionen().ToDictionary(Function(p) p.OZFormat)
    End Function

    ''' <summary>The next error list window is closed with OK; its heading and lines are kept.</summary>
    Private Shared Sub SchließeFehlerliste(ByVal liste As List(Of String))
        Antworte(Of frmFehlerliste)(Sub(f)
                                        liste.Add(f.Controls.Find("lblBeschreibung", True)(0).Text)
                                        liste.Add(f.Controls.Find("txtFehler", True)(0).Text)
                                        CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                    End Sub)
    End Sub

    <Fact>
    Public Sub DieDreiFormateGebenDasselbeLV()
        Im(Sub()
               For Each d In {"lv.x81", "lv90.d81", "lv2000.d81"}
                   Dim formatter As OZFormatter = Nothing
                   Dim lv = Lies(Datei(d), formatter)
                   Assert.Equal("1122PPPPI", formatter.GetMaskStringGAEB)
                   Assert.Equal(2, lv.Count)
                   Dim kabel = lv("1.2.10.")
                   Assert.Equal(" 1 2  10 ", kabel.OZGAEB)
                   Assert.Equal("Kabel NYM-J 3x1,5 verlegen", kabel.KurzText)
                   Assert.Equal(12.5, kabel.MengeLV)
                   Assert.Equal("m", kabel.Einheit)
                   Assert.Equal(3.2, kabel.Einzelpreis)
                   Assert.Equal(40.0, kabel.Gesamtpreis)
                   Assert.Equal("Baustelleneinrichtung", lv("1.2.20.").KurzText)
                   Assert.Equal(1.0, lv("1.2.20.").MengeLV)
               Next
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
               Dim datei = Schreibe("satzarten.d81",
                   Satz(0, "00", 10, "81", 62, "1122PPPPI90"),
                   Satz(0, "21", 2, "01020010", 22, "1234567", 34, "m"),
                   Satz(0, "25", 2, "Kabel NYM-J"),
                   Satz(0, "25", 2, "verlegen"),
                   Satz(0, "23", 2, "01020010", 11, "00000001234", 22, "5", 23, "0000000015234"),
                   Satz(0, "21", 2, "01020020", 22, "5000", 34, "PSCH"),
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
               Assert.Equal(1234.567, kabel.MengeLV)
               Assert.Equal(12.345, kabel.Einzelpreis, 9)
               Assert.Equal(152.34, kabel.Gesamtpreis, 9)
               Assert.Equal("Kabel NYM-J verlegen", kabel.KurzText)
               ' A lump sum is quantity 1; the prices of a 23 line of another OZ are not taken.
               Dim psch = lv("1.2.20.")
               Assert.Equal(1.0, psch.MengeLV)
               Assert.Equal(0.0, psch.Einzelpreis)
               Assert.Null(psch.KurzText)
               ' The second 1.2.10 is not taken and is listed.
               Assert.Equal(2, lv.Count)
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
               Dim estrich = lv("1.3.10")
               Assert.Equal("Estrich schwimmend verlegt", estrich.KurzText)
               Assert.Equal("m2", estrich.Einheit)
               Assert.Equal(1234.5, estrich.MengeLV)
               Assert.Equal(12.5, estrich.Einzelpreis)
               Assert.Equal(2.0, lv("1.3.20").MengeLV)
               Assert.Equal("Tür einbauen", lv("1.3.20").KurzText)
               Assert.Equal(15.5, lv("1.3.30").Gesamtpreis)
               Assert.Equal("Zuschlag", lv("1.3.30").KurzText)
           End Sub)
    End Sub
End Class
