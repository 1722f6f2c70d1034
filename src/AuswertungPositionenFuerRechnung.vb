' Builds the invoice evaluation: all computed quantities pass through a chain of summing wrappers
' and are then evaluated, sorted and written into a worksheet as one list of positions with unit
' and total prices. PrintToWorksheet does everything in order. It fills a two-dimensional array
' with a four-row heading and one row per position, writes it in a single range assignment, and
' adds a rounded grand total and, if configured, a project discount. It then draws frames and
' number formats and hands a page layout to SeitenEinrichter for the sheet's print settings.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
''' <summary>
''' Auswertung für die Liste der Positionen (mit Preisen) als Basis für eine Rechnungslegung -> alle berechneten Mengen
''' aus allen Räumen
''' </summary>
Public Class AuswertungPositionenFürRechnung
    Inherits Auswertung

    ''' <summary>
    ''' gibt die Beschreibung der Auswertung zurück, diese wird im Benutzerinterface angezeigt
    ''' </summary>
    Public Overrides Function Beschreibung() As String
        Return "nach Positionen (Rechnungslegung)"
    End Function

    ''' <summary>
    ''' Auswertung für Positionen, diese enthält keine Räume
    ''' </summary>
    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Auswertung für Positionen hier als nicht intern markiert (wird sowieso in einem neuen Dokument geöffnet)
    ''' </summary>
    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' gibt die aktuelle Liste mit den aufgearbeiteten Daten in das angegebene Worksheet aus
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)

        'Kopieren der Eingabedaten und Vorbereiten der Bearbeitung der Eingabedaten
        Dim Daten As AbstrakteDatensammlung = New SummiereRaum(i_datensammlung)
        ' Each wrapper takes the previous collection, so the summing steps are layered Raum, then
        ' Blatt, then Aufmaß, with LVRLDekorierer outermost; only that outer object is evaluated
        ' and read.
        Dim Daten2 As AbstrakteDatensammlung = New SummiereBlatt(Daten)
        Dim Daten3 As AbstrakteDatensammlung = New SummiereAufmaß(Daten2)
        Dim Datensammler As New LVRLDekorierer(Daten3)

        'Berechnen der Auswertung
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung() & " berechnen")
        Datensammler.Auswerten()

        'sortieren und formattieren in ein Worksheet
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung() & " formatieren")
        Dim Daten4 As List(Of AuswertePosition) = Datensammler.GetDaten()
        ' Sort without a comparer uses the default ordering defined by AuswertePosition itself.
        Daten4.Sort()

        ' The stopwatch times only the output and formatting, not the evaluation above; the result
        ' is sent as a debug message at the end.
        Dim Stopper As New Stopwatch
        Stopper.Start()

        'eigentliche Daten eintragen
        Dim DatenArray(Daten4.Count + 3, 6) As Object
        DatenArray(0, 0) = "Objekt:"
        DatenArray(0, 1) = i_projekt.BV1
        DatenArray(1, 1) = i_projekt.BV2
        ' Array rows 2 and 3 form two-line column captions, for example Menge over Aufm, and
        ' become sheet rows 3 and 4.
        DatenArray(2, 0) = "Postion"
        DatenArray(3, 0) = "Nr."
        DatenArray(2, 1) = "Kurztext"
        DatenArray(2, 2) = "Einh"
        DatenArray(2, 3) = "Menge"
        DatenArray(3, 3) = "Aufm"
        DatenArray(2, 4) = "Preis"
        DatenArray(3, 4) = "Einh"
        DatenArray(2, 5) = "Preis"
        DatenArray(3, 5) = "Gesamt"

        ' Array row 4 is sheet row 5. After the loop, i equals Count + 4, the sheet row of the
        ' last position, so the later formulas and ranges use i as the end of the data.
        Dim i As Integer = 4
        'Ausgabe
        For Each p As AuswertePosition In Daten4
            DatenArray(i, 0) = p.GetAttribut(Of AttributOrdnungszahlFormat).Wert
            DatenArray(i, 1) = p.GetAttribut(Of AttributKurztextLV).Wert
            DatenArray(i, 2) = p.GetAttribut(Of AttributEinheitLV).Wert
            ' A position without a quantity attribute leaves its Menge cell empty.
            If p.GetAttribut(Of AttributMengeAufmaß) IsNot Nothing Then _
                DatenArray(i, 3) = p.GetAttribut(Of AttributMengeAufmaß).Wert
            DatenArray(i, 4) = p.GetAttribut(Of AttributEinzelpreisLV).Wert
            DatenArray(i, 5) = p.GetAttribut(Of AttributGesamtpreisAufmaß).Wert
            i = i + 1
        Next

        'ausgeben und formatieren
        With i_ws
            'Eigentliche Daten ausgeben
            .Columns(1).NumberFormat = "@" 'Spalte A als text
            ' Column A gets the text format before this write so ordinal numbers keep their form
            ' instead of being converted to numbers. Writing the whole array at once needs one
            ' interop call instead of one per cell.
            .Range(.Cells(1, 1), .Cells(Daten4.Count + 4, 6)).Value = DatenArray

            ''''Summeneintragung
            With .Cells(i + 1, 6)
                ' The grand total sits one row below the last position. Each price is rounded to
                ' the configured price decimals before summing, so the total matches the shown
                ' values; with three positions and two decimals this is
                ' =sumproduct(round(F5:F7,2)) in row 8.
                .Formula = "=sumproduct(round(F5:F" & i & "," & Benutzereinstellungen.GetInstance.NachkommastellenPreise & "))"
                .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                .Font.Bold = True
                .BorderAround(, XlBorderWeight.xlMedium)
            End With

            'Rahmen
            'äußerer Rahmen
            With .Range("A3:F4")
                With .Borders
                    .LineStyle = XlLineStyle.xlContinuous
                    .Weight = XlBorderWeight.xlMedium
                    .ColorIndex = XlColorIndex.xlColorIndexAutomatic
                End With

                'innerer Rahmen
                .Borders(XlBordersIndex.xlInsideHorizontal).LineStyle = 0
            End With
            .Range("C3:F4").HorizontalAlignment = XlHAlign.xlHAlignCenter

            With .Range("A5:F" & i)
                With .Borders
                    .LineStyle = XlLineStyle.xlContinuous
                    .Weight = XlBorderWeight.xlMedium
                    .ColorIndex = XlColorIndex.xlColorIndexAutomatic
                End With
                ' Data rows get a medium outer frame with thin lines between positions, while the
                ' heading blocks have their inner lines removed so each two-row block reads as
                ' one.
                .Borders(XlBordersIndex.xlInsideHorizontal).Weight = XlBorderWeight.xlThin
            End With

            With .Range("A1:F2")
                With .Borders
                    .LineStyle = XlLineStyle.xlContinuous
                    .Weight = XlBorderWeight.xlMedium
                    .ColorIndex = XlColorIndex.xlColorIndexAutomatic
                End With

                'innerer Rahmen
                .Borders(XlBordersIndex.xlInsideHorizontal).LineStyle = 0
                .Borders(XlBordersIndex.xlInsideVertical).LineStyle = 0
            End With
            .Columns(3).HorizontalAlignment = XlHAlign.xlHAlignCenter
            .Columns("D:D").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
            .Columns("E:F").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            .Columns("A:F").Font.Size = 10
            .Rows("1:4").Font.Bold = True

            .UsedRange.Columns.AutoFit()
            ' AutoFit can make the text column very wide, so it is capped at 60 after fitting.
            If CInt(.Columns(2).ColumnWidth) > 60 Then .Columns(2).ColumnWidth = 60

            'Rabatt einfügen
            If Benutzereinstellungen.GetInstance.KommentareSiemens AndAlso i_projekt.Rabatt > 0 Then
                ' Discount rows are added only when the corresponding user setting is on and the
                ' project discount is above zero; the discount amount sits two rows below the
                ' total.
                With .Cells(i + 3, 6)
                    .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                    ' The discount is written with a period because Formula expects English
                    ' syntax, while ToString may produce a comma. For example, a total in F8 and a
                    ' discount of 3,5 give =F8*3.5/100*(-1), so 1000 becomes -35.
                    .Formula = "=F" & (i + 1).ToString & "*" & i_projekt.Rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                    .Font.Bold = True
                End With
                'Rabatt einfügen
                With .Cells(i + 3, 5)
                    .Value = "Projektrabatt " & i_projekt.Rabatt & "%"
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With

                With .Cells(i + 5, 6)
                    ' The final amount sits another two rows down and adds the negative discount
                    ' to the total, for example 1000 + (-35) = 965.
                    .Formula = "=F" & (i + 1).ToString & "+F" & (i + 3).ToString
                    .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                    .Font.Bold = True
                    .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                End With

                With .Cells(i + 5, 5)
                    .Value = "Gesamtsumme"
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With
            End If

            ' Selecting the sheet makes it the active one, which matters because the page-setup
            ' calls below receive only the Application.
            .Select()
        End With

        'Einstellung der Seite
        Dim SeitenEinrichtung As New ExcelDruckLayout

        With SeitenEinrichtung
            ' vbCr splits each header text into two lines.
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & vbCr & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterHeader = New ExcelDruckLayoutString("Rechnung" & vbCr & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & vbCr & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' &P and &N are Excel header codes for the current page and the page count.
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            .Orientation = XlPageOrientation.xlPortrait
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 1
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            ' Rows 1 to 4, the project title and column captions, are given as print title rows.
            .TitleRows = New Integer() {1, 4}
            .PrintArea = "$A:$F"

            .Zoom = -1
            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With

        'An Worksheet ausrichten
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, SeitenEinrichtung)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, SeitenEinrichtung)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, SeitenEinrichtung)


        Stopper.Stop()
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", (Stopper.ElapsedMilliseconds).ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

End Class
