''' <summary>
''' Reads a fixed-column text format into an LV, where the first two characters of each line give
''' the record type. LVBezeichnungEinlesen takes only the name from the 01 record. LVEinlesen keeps
''' one pending LVPosition, fills it from the 21, 22, 23, 25 and 70 records, and hands it to
''' PositionUebernehmen when a 21, 23 (phase "84" only), 31 or 99 record follows. If 70 records are
''' used, the whole stream is scanned once for the longest ordinal number and then rewound. That
''' number builds a second formatter, which replaces the caller's formatter at the end.
''' </summary>
Public Class LVFabrikDA1990
    Inherits LVFabrik

    ''' <summary>
    ''' Keeps the trimmed columns 3–42 of the last 01 record before a 99 record, or before the end
    ''' of the data, and closes the reader.
    ''' </summary>
    Public Sub LVBezeichnungEinlesen(ByVal i_srdLV As IO.StreamReader, _
                                     ByRef i_name As String)
        Dim curLine As String = i_srdLV.ReadLine

        ' VB's = treats a Nothing string as empty, so this loop stops at the end of the stream and
        ' also at an empty line; the same holds for the loops in LVEinlesen and
        ' FindeLängsteOZZA70.
        Do Until curLine = Nothing
            Select Case curLine.Substring(0, 2)
                Case "01"
                    i_name = curLine.Substring(2, 40).Trim
                Case "99"
                    Exit Do
            End Select
            curLine = i_srdLV.ReadLine
        Loop
        i_srdLV.Close()
    End Sub

    ''' <summary>
    ''' Returns the number of positions in i_LV90 after reading. An LV.LVException raised while
    ''' inserting a position is logged in i_fehlerliste and reading goes on. Other exceptions leave
    ''' the method, for example the LVFabrikException from LeseZA21 or the format error from
    ''' LeseZA70.
    ''' </summary>
    Public Function LVEinlesen(ByRef i_LV90 As LV, _
                               ByVal i_srdLV As IO.StreamReader, _
                               ByVal i_strPhase As String, _
                               ByRef i_formatter As OZFormatter, _
                               ByRef i_fehlerliste As List(Of String), _
                               ByRef i_posAnhängen As Boolean) As Integer
        Dim newPos As LVPosition = Nothing
        Dim strZeile As String
        ' Ensures the 70-record question is asked only once per call, whatever the answer.
        Dim zaZeilen70detektiert As Boolean = False
        Dim useZA70 As Boolean = False
        Dim zaZeilen70gefunden As Boolean = False
        Dim strLängsteOZZA70 As String = ""
        Dim zuFormatierenderFormatter70 As OZFormatter2000XML = Nothing
        ' Counts the lines this method has read, starting at 1 for the first ReadLine, so the
        ' position can be found again after the stream is rewound.
        Dim gelesenZeilen As Integer = 1

        strZeile = i_srdLV.ReadLine
        ' Phase "84" updates prices in the LV passed in, and appending adds to it; every other
        ' call starts from an empty LV.
        If i_strPhase <> "84" AndAlso Not i_posAnhängen Then i_LV90 = New LV
        Do Until strZeile = Nothing
            Select Case strZeile.Substring(0, 2)
                Case "31"
                    ' A 31 commits the pending position in every phase.
                    If Not newPos Is Nothing Then
                        Try
                            PositionUebernehmen(i_LV90, newPos, i_strPhase, i_posAnhängen)
                        Catch ex As LV.LVException
                            i_fehlerliste.Add("Position " & newPos.OZFormat & ": " & ex.Message)
                        End Try
                    End If
                    newPos = Nothing
                Case "21"
                    ' In phase "84", positions start at 23 records instead, so 21 records are
                    ' skipped.
                    If i_strPhase = "84" Then Exit Select
                    If Not newPos Is Nothing Then
                        Try
                            PositionUebernehmen(i_LV90, newPos, i_strPhase, i_posAnhängen)
                        Catch ex As LV.LVException
                            i_fehlerliste.Add("Position " & newPos.OZFormat & ": " & ex.Message)
                        End Try
                    End If
                    'Neue Positions-ZA21
                    newPos = New LVPosition
                    LeseZA21(strZeile, i_formatter, newPos)
                Case "22"
                    ' A 22 record with no position open (before the first 21, or in phase "84"
                    ' before the first 23) is ignored.
                    If newPos Is Nothing Then Exit Select
                    'Positions-ZA22
                    LeseZA22(strZeile, i_formatter, newPos)
                Case "23"
                    ' Each 23 record in phase "84" becomes its own position, because LeseZA23
                    ' copies the OZ from the line into the new, empty position.
                    If i_strPhase = "84" Then
                        If Not newPos Is Nothing Then
                            Try
                                PositionUebernehmen(i_LV90, newPos, i_strPhase, i_posAnhängen)
                            Catch ex As LV.LVException
                                i_fehlerliste.Add("Position " & newPos.OZFormat & ": " & ex.Message)
                            End Try
                        End If
                        newPos = New LVPosition
                    End If
                    ' With useZA70 set, prices are taken even when this line's OZ differs from the
                    ' position's, because LeseZA70 may already have replaced OZGAEB.
                    LeseZA23(strZeile, i_formatter, newPos, useZA70)
                Case "25"
                    If newPos Is Nothing Then Exit Select
                    LeseZA25(strZeile, newPos)
                Case "70"
                    ' 70 records are ignored unless the user setting allows them.
                    If Not Benutzereinstellungen.GetInstance.ZA70Import Then Exit Select
                    'Prüfen ob LV ZA70 enthält
                    If Not zaZeilen70detektiert Then
                        If m_logger.ErwarteNutzerAntwort("Das LV enthält die Zeilenart 70. Sollen die Ordnungszahlen aus dieser Zeilenart verwendet werden?", Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Ja Then
                            useZA70 = True
                            ' The scan reads the stream to its end; rewinding the base stream and
                            ' skipping the lines already read (the caller's up to the 00 line,
                            ' then this method's) lets the following reads continue after this line.
                            strLängsteOZZA70 = FindeLängsteOZZA70(i_srdLV)
                            ' The scan starts at the line after this one, so this record's OZ is
                            ' compared here; at equal length this one wins.
                            Dim ozDieseZeile As String = strZeile.Substring(16, 20).Trim.Trim("."c)
                            If ozDieseZeile.Length >= strLängsteOZZA70.Length Then strLängsteOZZA70 = ozDieseZeile
                            i_srdLV.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                            i_srdLV.DiscardBufferedData()
                            Do Until i_srdLV.ReadLine Like "00*"
                            Loop
                            ' Example: if this 70 record was the fifth line read here,
                            ' gelesenZeilen is 5 and five lines are skipped, so the next read
                            ' returns the sixth.
                            For i As Integer = 1 To gelesenZeilen
                                i_srdLV.ReadLine()
                            Next
                        Else
                            useZA70 = False
                        End If
                        zaZeilen70detektiert = True
                        zaZeilen70gefunden = True
                    End If
                    If useZA70 Then
                        If Not newPos Is Nothing Then
                            ' A 70 record that comes before the first position is ignored.
                            LeseZA70(strZeile, newPos, zuFormatierenderFormatter70, i_formatter, strLängsteOZZA70)
                        End If
                    End If
                ' Nothing after the 99 record is read.
                Case "99"
                    If Not newPos Is Nothing Then
                        Try
                            PositionUebernehmen(i_LV90, newPos, i_strPhase, i_posAnhängen)
                        Catch ex As LV.LVException
                            i_fehlerliste.Add("Position " & newPos.OZFormat & ": " & ex.Message)
                        End Try
                        Exit Do
                    Else : Exit Do
                    End If
            End Select
            strZeile = i_srdLV.ReadLine
            gelesenZeilen += 1
        Loop
        i_srdLV.Close()

        If zaZeilen70gefunden Then
            If useZA70 Then i_formatter = zuFormatierenderFormatter70
        End If

        Return i_LV90.AnzahlPositionen
    End Function

    ''' <summary>
    ''' OZ is in columns 3–11, quantity in 23–34 with three implied decimals, and unit in 35–38.
    ''' Example: quantity text "12500" becomes 12.5. A unit of "psch" (any case) forces the quantity
    ''' to 1, and an empty quantity leaves MengeLV unchanged. An invalid OZ becomes an
    ''' LVFabrikException.
    ''' </summary>
    Private Sub LeseZA21(ByVal strZeile As String, _
                         ByRef formatter As OZFormatter, _
                         ByRef lvPos As LVPosition)
        Dim strMengeLV As String

        Try
            lvPos.OZGAEB = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(2, 9))
            lvPos.OZFormat = formatter.GAEB2Formatted(lvPos.OZGAEB)
            strMengeLV = strZeile.Substring(22, 12).Trim
            lvPos.Einheit = strZeile.Substring(34, 4).Trim

            If lvPos.Einheit.ToLower = "psch" Then
                lvPos.MengeLV = 1
            Else
                If strMengeLV = "" Then Exit Sub
                lvPos.MengeLV = CType(strMengeLV.Trim, Double) / 1000
            End If
        Catch ex As OZFormatter.InvalidFormatException
            Throw New LVFabrikException("Das LV hat kein gültiges Format!")
        End Try
    End Sub

    ''' <summary>
    ''' Handled exactly like a 23 record, with useZA70 left False so prices need a matching OZ.
    ''' </summary>
    Private Sub LeseZA22(ByVal strZeile As String, _
                         ByRef formatter As OZFormatter, _
                         ByRef lvPos As LVPosition)
        LeseZA23(strZeile, formatter, lvPos)
    End Sub

    ''' <summary>
    ''' A position without an OZ takes it from this line; otherwise the line's OZ only decides
    ''' whether the prices apply.
    ''' </summary>
    Private Sub LeseZA23(ByVal strZeile As String, _
                         ByRef formatter As OZFormatter, _
                         ByRef lvPos As LVPosition, _
                         Optional ByRef useZA70 As Boolean = False)
        Dim OZ As String = ""

        If lvPos.OZGAEB Is Nothing Then
            lvPos.OZGAEB = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(2, 9))
            lvPos.OZFormat = formatter.GAEB2Formatted(lvPos.OZGAEB)
            OZ = lvPos.OZGAEB
        Else
            OZ = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(2, 9))
        End If

        If useZA70 OrElse OZ = lvPos.OZGAEB Then
            'Einzelpreise einlesen
            Dim EP1 As String = strZeile.Substring(11, 11).Trim
            If IsNumeric(EP1) Then
                lvPos.Einzelpreis = CType(EP1, Double) / 100
            Else : lvPos.Einzelpreis = 0
            End If
            ' Column 23 adds tenths of a cent. Example: "12345" and "6" give 123.45 + 0.006 =
            ' 123.456.
            Dim EP2 As String = strZeile.Substring(22, 1).Trim
            If IsNumeric(EP2) Then
                lvPos.Einzelpreis += CType(EP2, Double) / 1000
            End If

            ' Columns 24–36 hold the total in cents. If they are not numeric, a "psch" position
            ' uses its unit price as total; otherwise the total stays unchanged.
            Dim GP As String = strZeile.Substring(23, 13)
            If IsNumeric(GP) Then
                lvPos.Gesamtpreis = CType(GP, Double) / 100
            ElseIf (Not lvPos.Einheit Is Nothing) AndAlso (lvPos.Einheit.ToLower = "psch") Then
                lvPos.Gesamtpreis = lvPos.Einzelpreis
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends columns 3–72 with a space between records; the outer Trim removes the leading space
    ''' before the first text.
    ''' </summary>
    Private Sub LeseZA25(ByVal strZeile As String, _
                         ByRef lvPos As LVPosition)
        lvPos.KurzText = (lvPos.KurzText & " " & strZeile.Substring(2, 70).Trim).Trim
    End Sub

    ''' <summary>
    ''' Takes the OZ the same way LeseZA23 does. If the record belongs to the position, the OZ in
    ''' columns 17–36 replaces both OZFormat and OZGAEB. The formatter is built on the first call
    ''' from maxOZ and kept through the ByRef parameter for all later records.
    ''' </summary>
    Private Sub LeseZA70(ByVal strZeile As String, _
                         ByRef lvPos As LVPosition, _
                         ByRef ozformatter70 As OZFormatter2000XML, _
                         ByRef formatter As OZFormatter, _
                         ByRef maxOZ As String)
        Dim OZ As String = ""

        If lvPos.OZGAEB Is Nothing Then
            lvPos.OZGAEB = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(2, 9))
            lvPos.OZFormat = formatter.GAEB2Formatted(lvPos.OZGAEB)
            OZ = lvPos.OZGAEB
        Else
            OZ = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(2, 9))
        End If

        If ozformatter70 Is Nothing Then ozformatter70 = GetFormatterZA70(maxOZ)

        If OZ = lvPos.OZGAEB Then
            Dim OZ70 As String = strZeile.Substring(16, 20).Trim.Trim("."c)
            Dim count As Integer = 0
            ' Dots are appended until the formatter accepts the OZ, trying up to ten extra dots
            ' before it throws.
            Do Until ozformatter70.CheckFormattedOZ(OZ70)
                OZ70 &= "."
                count += 1
                If count > 10 Then Throw New OZFormatter.InvalidFormatException("Das Format der Ordnungszahl konnte nicht bestimmt werden!")
            Loop
            ' If the conversion fails, one more trailing dot is tried; a second failure
            ' propagates.
            Try
                lvPos.OZFormat = OZ70
                lvPos.OZGAEB = ozformatter70.Formatted2GAEB(lvPos.OZFormat, False)
            Catch 'In der ZA70 ist eine Angabe der OZ abgeschnitten. Nachsehen ob OZ mit Piko endet.
                lvPos.OZFormat = OZ70 & "."
                lvPos.OZGAEB = ozformatter70.Formatted2GAEB(lvPos.OZFormat, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads to the end of the stream (or an empty line) and returns the first 70-record OZ of
    ''' strictly greatest length. The caller must reposition the reader afterwards.
    ''' </summary>
    Private Function FindeLängsteOZZA70(ByRef i_srdLV As IO.StreamReader) As String
        Dim returnOZ As String = ""
        Dim strZeile As String

        Dim längsteOZLänge As Integer = 0
        strZeile = i_srdLV.ReadLine
        Do Until strZeile = Nothing
            Select Case strZeile.Substring(0, 2)
                Case "70"   'Positionstexte/OZ
                    Dim kandidat As String = strZeile.Substring(16, 20).Trim.Trim("."c)
                    If kandidat.Length > längsteOZLänge Then
                        returnOZ = kandidat
                        längsteOZLänge = kandidat.Length
                    End If
            End Select

            strZeile = i_srdLV.ReadLine
        Loop

        Return returnOZ
    End Function

    ''' <summary>
    ''' Turns a dotted OZ into a mask for OZFormatter2000XML. Each non-dot character writes its
    ''' level number, and each dot raises the level.
    ''' </summary>
    Private Function GetFormatterZA70(ByVal oz As String) As OZFormatter2000XML
        Dim tiefe As Integer = 1
        Dim strOZ As String = ""

        For Each c As Char In oz
            If c <> "."c Then
                strOZ &= tiefe.ToString
            Else : tiefe += 1
            End If
        Next

        ' Example: "01.02.0003.1" gives "112233334" with tiefe 4. The last two levels differ, so 4
        ' becomes "I" and 3 becomes "P": "1122PPPPI".
        If strOZ.Substring(strOZ.Length - 1, 1) <> strOZ.Substring(strOZ.Length - 2, 1) Then
            'End-Element setzen
            If tiefe > 2 Then
                strOZ = strOZ.Replace(tiefe.ToString, "I")
                strOZ = strOZ.Replace((tiefe - 1).ToString, "P")
            ElseIf tiefe <= 2 Then
                Throw New OZFormatter.InvalidFormatException("Format der OZ in ZA70 konnte nicht bestimmt werden!")
            End If
        Else
            'Wenn letzte und vorletzte Zahl identisch werden annahmegemäß die unteren als Positionen interpretiert
            If tiefe > 1 Then
                ' Example: "01.02.0003" gives "1122333", whose last two characters match, so level
                ' 3 becomes "P": "1122PPP". An OZ without dots (tiefe 1) throws.
                strOZ = strOZ.Replace(tiefe.ToString, "P")
            ElseIf tiefe <= 2 Then
                Throw New OZFormatter.InvalidFormatException("Format der OZ in ZA70 konnte nicht bestimmt werden!")
            End If
        End If

        ' VB arrays get tiefe + 1 elements; every level is visible and editable.
        Dim hide(tiefe) As Boolean
        Dim editable(tiefe) As Boolean
        For i As Integer = 0 To hide.GetUpperBound(0)
            hide(i) = False
            editable(i) = True
        Next

        Return New OZFormatter2000XML(strOZ, hide, editable)
    End Function

    Private Sub PositionUebernehmen(ByRef LV90 As LV, _
                                    ByRef lvPos As LVPosition, _
                                    ByVal strPhase As String, _
                                    ByRef i_posAnhängen As Boolean)
        ' Replaces a fixed set of characters in the short text with ä, ü, ß, Ü, ², ö, °, Ä and Ö
        ' before the position is stored.
        If lvPos.KurzText <> "" Then _
            lvPos.KurzText = lvPos.KurzText.ToString.Trim.Replace("„", "ä").Replace(ChrW(&H81).ToString, "ü").Replace("á", "ß").Replace("š", "Ü").Replace("ý", "²").Replace(Chr(148).ToString, "ö").Replace("ø", "°").Replace("Ž", "Ä").Replace("™", "Ö")

        ' An LV.LVException from PositionEinfuegen propagates to LVEinlesen, which logs it.
        Select Case strPhase
            Case "84"
                LV90.PositionEinfuegen(lvPos, LVOption.LVOverwritePrices)
            Case Else
                If i_posAnhängen Then
                    LV90.PositionEinfuegen(lvPos, LVOption.LVInsertOrUpdate)
                Else
                    LV90.PositionEinfuegen(lvPos, LVOption.LVInsert)
                End If
        End Select
    End Sub

End Class
