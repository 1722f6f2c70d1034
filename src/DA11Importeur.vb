Option Explicit On
Option Strict On
Imports System.IO
''' <summary>
''' Reads a DA11 quantity file line by line into AuswertePosition objects.
''' </summary>
Class DA11Importeur
    Inherits DAImporteur

    Sub New(ByRef i_dateiname As String)
        MyBase.New(i_dateiname)
    End Sub

    ''' <summary>
    ''' The first line may be a ZA00 header whose OZ mask is checked against the project's. After
    ''' that, each ZA11/1E line becomes one position until a ZA99 line or the end of file; faulty
    ''' lines are listed in i_fehlerliste and skipped. Returns -1 if the user cancels at the mask
    ''' check, 0 for an empty file, and otherwise the total count in i_daten, including positions it
    ''' already held.
    ''' </summary>
    Public Overrides Function Importiere(ByRef i_daten As Datensammlung, ByRef i_fehlerliste As List(Of String)) As Integer
        ' Code page 1252 is Windows Western European.
        Dim sr As StreamReader = New StreamReader(m_dateiname, System.Text.Encoding.GetEncoding(1252))
        Dim lastline As String
        Dim lastlinenr As Integer
        Dim ret As Integer

        Try
            'lesen bis 00 oder 11
            lastline = sr.ReadLine
            ' For an empty file this jumps past the loop with ret still 0; Finally still closes
            ' the reader.
            If lastline Is Nothing Then GoTo abbruch

            ' This line is parsed outside the per-line Try, so a bad first line aborts the import
            ' with the exception.
            Dim Z11 As ZeileDA11 = ZeileDA11Fabrik.LeseZeile(lastline)

            If TypeOf Z11 Is ZeileDA11ZA00 Then
                Dim Z00 As ZeileDA11ZA00 = CType(Z11, ZeileDA11ZA00)
                ' A blank mask (REB 1979) stands for 1122PPPPI; a written one is 0-padded.
                If (Z00.OZMaske.Trim = "" AndAlso
                    i_daten.GetFormatter.GetMaskStringGAEB <> "1122PPPPI") OrElse (Z00.OZMaske.Trim <> "" AndAlso
                    i_daten.GetFormatter.GetShortMaskStringGAEB <> Z00.OZMaske.TrimEnd(" "c, "0"c)) Then
                    ' Answering no stops the import with -1 before any position is added.
                    If Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort("Das OZ-Format der zu importierenden Datei stimmt nicht mit dem OZ-Format des Projekts überein! Soll der Import trotzdem fortgesetzt werden? Ordnungszahlen könnten dadurch im falschen Format importiert werden.", Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                        ret = -1
                        GoTo abbruch
                    End If
                End If
                'nächste Zeile 
                lastline = sr.ReadLine
                lastlinenr += 1
            End If

            Dim posliste As List(Of AuswertePosition) = i_daten.GetDaten

            ' Each error branch reads the next line itself before jumping to ZeileFehlerhaft,
            ' because that label sits after the normal read. A branch without its own ReadLine
            ' would loop on the same line forever.
            Do While (Not lastline Is Nothing AndAlso Not TypeOf Z11 Is ZeileDA11ZA99)
                lastlinenr += 1
                Try
                    Z11 = ZeileDA11Fabrik.LeseZeile(lastline)
                Catch e As Exception
                    i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": " + e.Message)
                    lastline = sr.ReadLine
                    GoTo ZeileFehlerhaft
                End Try
                If lastline Is Nothing Then Exit Do
                ' A ZA99 line marks the end of the data.
                If TypeOf Z11 Is ZeileDA11ZA99 Then Exit Do

                Dim attributes As New Dictionary(Of Type, Attribut)

                'ZA11 Position einlesen
                If Not TypeOf Z11 Is ZeileDA11ZA11 And Not TypeOf Z11 Is ZeileDA11ZA1E Then
                    i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": Zeilenkennung '11' oder '1E' erwartet!")
                    lastline = sr.ReadLine
                    GoTo ZeileFehlerhaft
                End If

                Dim Z11Pos As ZeileDA11ZA11 = CType(Z11, ZeileDA11ZA11)

                Try
                    'Stornomaske '*'
                    If Z11Pos.Kennzeichen = "*" Then
                        lastline = sr.ReadLine
                        GoTo ZeileFehlerhaft
                    End If

                    'Ordnungszahl auslesen
                    If Z11Pos.OZ.Trim = "" Then
                        i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": Keine Ordnungszahl eingetragen!")
                        lastline = sr.ReadLine
                        GoTo ZeileFehlerhaft
                    End If
                    Try
                        Dim tmpformatter As OZFormatter = i_daten.GetFormatter
                        ' The OZ is converted by the project's formatter, and any failure is
                        ' reported as an invalid format.
                        Dim OZ As New AttributOrdnungszahlGAEB(tmpformatter.GAEB2GAEBFormatterKonform(Z11Pos.OZ))
                        attributes.Add(OZ.GetType, OZ)
                    Catch
                        i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": Ordnungszahl hat ungültiges Format!")
                        lastline = sr.ReadLine
                        GoTo ZeileFehlerhaft
                    End Try

                    'Menge auslesen
                    If Z11Pos.Formelnummer = "91" OrElse Z11Pos.Formelnummer = "00" OrElse Z11Pos.Formelnummer = "  " Then
                        Try
                            Dim Menge As New AttributMengeAufmaß(Z11Pos.Ergebnis)
                            attributes.Add(Menge.GetType, Menge)
                        Catch e As Exception
                            i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": Menge konnte nicht gelesen werden! Es können nur Einzelmengen und keine Formelansätze importiert werden.")
                            lastline = sr.ReadLine()
                            GoTo ZeileFehlerhaft
                        End Try
                    Else
                        i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": Es können nur Einzelmengen mit der Formelnummer 91 importiert werden!")
                        lastline = sr.ReadLine
                        GoTo ZeileFehlerhaft
                    End If

                    'Raumnummer/Bemerkung
                    If Z11Pos.Erläuterung.Trim.Length > 0 Then
                        ' The explanation text is stored as the room number.
                        Dim raum As New AttributRaumNummer(Z11Pos.Erläuterung.Trim)
                        attributes.Add(raum.GetType, raum)
                    End If

                    'Blattnummer
                    If IsNumeric(Z11Pos.BlattNummer.TrimStart(New Char() {"0"c})) Then
                        Dim blatt As New AttributBlattNummer(CInt(Z11Pos.BlattNummer.TrimStart(New Char() {"0"c})))
                        attributes.Add(blatt.GetType, blatt)
                    End If

                    'Zeile-Attribut bzw. Gruppeninfo (Aufmaß, Abrechnung)
                    If IsNumeric(Z11Pos.Index) Then
                        Dim zeile As New AttributZeile(CInt(Z11Pos.Index))
                        attributes.Add(zeile.GetType, zeile)
                    End If

                    'Spalte
                    Dim Spalte As New AttributSpalte(Asc(Z11Pos.Zeile) - 47)
                    attributes.Add(Spalte.GetType, Spalte)

                Catch e As Exception
                    i_fehlerliste.Add("Zeile " + lastlinenr.ToString + ": " + e.Message)
                    lastline = sr.ReadLine
                    GoTo ZeileFehlerhaft
                End Try
                Z11Pos = Nothing

                ' Attributes are keyed by their type, so each kind appears at most once per
                ' position.
                Dim NeuePos As New AuswertePosition(attributes)
                i_daten.Hinzufügen(NeuePos)

                'nächste Zeile (muss weil sonst ewige Schleife)
                lastline = sr.ReadLine
ZeileFehlerhaft:
            Loop
            ' Counts the whole collection, not just the lines read here.
            ret = i_daten.GetDaten.Count
abbruch:
        Catch e As Exception
            Throw e
        Finally
            ' Runs on every exit, including the jumps to abbruch and rethrown exceptions.
            sr.Close()
        End Try
        Return ret
    End Function
End Class
