Partial Public Class AufmaßOffen
    Inherits Aufmaß


    Private m_wb As Microsoft.Office.Interop.Excel.Workbook
    Private m_layout As AufmaßLayout

#Region "DA11 Tool"

    ''' <summary>
    ''' prüft ob ein Tool zur Anzeige von DA11 Zeilenzahlen vorhanden ist im Layout. Dieses Tool wird in einer Zelle eingetragen, die unter
    ''' der Notiz "Kommentare bis zu 360 Zeichen lang (1-6 Zeilen) unter jeder Position ein- oder mehrzeilig" als Tabellenkopf steht.
    ''' Dann wird aufgezählt welche Zellbereiche in der Zeile unter dem Tool nicht als leer angesehen werden und dann von der
    ''' DA11 Grenze abgezogen. Diese Stellenanzahl wird dann in die Zelle des Tools eingetragen.
    ''' </summary>
    ''' <param name="i_sh"></param>
    ''' <remarks></remarks>
    Public Sub ZaehleDA11Zeilen(ByRef i_sh As Microsoft.Office.Interop.Excel.Worksheet)
        Dim AnzahlGefuellterZeilen As Integer = 0

        'verwendete Bereiche sammeln für AufmaßMenge in dieser Zeile in denen etwas steht und unveränderte Formel enthalten ist
        Dim ZellbereichAufmaßMenge As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rngZellenMitFormel As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rngResult As Microsoft.Office.Interop.Excel.Range = Nothing

        'wo steht das DA11Tool
        Dim result As Object
        Dim temp As Integer
        Dim refRange As Microsoft.Office.Interop.Excel.Range
        ' Without a counter cell in the layout nothing is counted or written.
        With m_layout.GetZellBereich(AufmaßLayout.ZellArt.KommentarZeilenZaehler)
            If .GetRangeString = "" Then
                Exit Sub
            End If

            refRange = i_sh.Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.AufmaßMenge))

            ' WorksheetFunction.Count counts numeric cells only. SpecialCells raises an error when
            ' no cell matches, so both lookups run only if at least one number is present.
            If Me.m_wb.Application.WorksheetFunction.Count(refRange.Cells) > 0 Then
                Try
                    ' The error when no constants are found is caught, and constants then count as
                    ' absent.
                    ZellbereichAufmaßMenge = refRange.SpecialCells(Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeConstants)
                Catch
                    ZellbereichAufmaßMenge = Nothing
                End Try

                ' HasFormula returns Null (DBNull) for a mix of formula and value cells and True
                ' when all are formulas. Either case guarantees formula cells exist, so this
                ' SpecialCells call needs no Try.
                result = refRange.HasFormula()
                If IsDBNull(result) OrElse result Then
                    rngZellenMitFormel = refRange.SpecialCells(Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeFormulas)
                Else
                    rngZellenMitFormel = Nothing
                End If
            End If
            refRange = Nothing
            If Not ZellbereichAufmaßMenge Is Nothing OrElse Not rngZellenMitFormel Is Nothing Then
                'zusammen fügen
                If ZellbereichAufmaßMenge Is Nothing Then
                    rngResult = rngZellenMitFormel
                Else
                    If rngZellenMitFormel Is Nothing Then
                        rngResult = ZellbereichAufmaßMenge
                    Else
                        ' Application.Union is called only with two ranges, because it rejects
                        ' Nothing.
                        rngResult = Me.m_wb.Application.Union(ZellbereichAufmaßMenge, rngZellenMitFormel)
                    End If
                End If
                For Each zelle As Microsoft.Office.Interop.Excel.Range In rngResult
                    Dim pos As Integer() = Me.m_layout.GetZelleFürKeyEintrag(zelle, AufmaßLayout.ZellArt.LVPosition)
                    ' A zero row means no position field belongs to this cell. Only cells of
                    ' positions whose number field is non-empty are counted.
                    If pos(0) > 0 Then
                        If GetCellValueAsString(i_sh, pos(0), pos(1)) <> "" Then
                            ' A quantity cell adds one line only if its value is non-zero. Its
                            ' comment lines count regardless of the value.
                            If GetCellValueAsDouble(zelle) <> 0 Then AnzahlGefuellterZeilen += 1
                            'Kommentar zählen
                            Dim sKommentar As String = GetCellCommentAsString(zelle).Trim(vbLf).Trim()
                            If sKommentar <> "" Then
                                Dim sStringVector() As String = sKommentar.Split(vbLf)
                                ' Line count is the number of LF-separated parts after trimming.
                                ' Example: "a" LF "b" LF gives "a" LF "b", which is 2 lines.
                                AnzahlGefuellterZeilen += sStringVector.GetUpperBound(0) + 1
                            End If
                            'OZ zählen
                            sKommentar = GetCellCommentAsString(i_sh, pos(0), pos(1)).Trim(vbLf).Trim()
                            If sKommentar <> "" Then
                                Dim sStringVector() As String = sKommentar.Split(vbLf)
                                AnzahlGefuellterZeilen += sStringVector.GetUpperBound(0) + 1
                            End If
                            'RaumNr zählen
                            pos = Me.m_layout.GetZelleFürKeyEintrag(zelle, AufmaßLayout.ZellArt.RaumNummer)
                            If pos(0) > 0 Then
                                sKommentar = GetCellCommentAsString(i_sh, pos(0), pos(1)).Trim(vbLf).Trim()
                                If sKommentar <> "" Then
                                    Dim sStringVector() As String = sKommentar.Split(vbLf)
                                    AnzahlGefuellterZeilen += sStringVector.GetUpperBound(0) + 1
                                End If
                            End If
                        End If
                    End If

                Next

            End If

            'Befüllung des DA11-Tools
            temp = Convert.ToInt32(i_sh.Range(.GetRangeString).Cells(1, 1).Value) 'Grenze aus Text holen
            ' The result is the fixed limit of 260 minus the counted lines. Example: one non-zero
            ' quantity (1), a two-line quantity comment (2) and a one-line position comment (1)
            ' give 260 - 4 = 256. The result goes negative past the limit.
            temp = 260 - AnzahlGefuellterZeilen
            i_sh.Range(.GetRangeString).Value = temp

        End With


    End Sub

#End Region

    ' Diese Klasse kümmert sich um Bearbeitungsaufgaben im Aufmaßblatt.
#Region "Kommentare bearbeiten"
  ''' <summary>
  ''' In each sheet and each room label row, this takes the room number cell's comment. If that is
  ''' empty, it takes the first comment found in the position columns of the row, and writes it into
  ''' the row's remark cell. Without overwrite, the existing remark gets "*" and the comment
  ''' appended, e.g. "neu" becomes "neu*Flur", and it appends again on every run.
  ''' </summary>
  Public Sub KommentareInRaumfeldUebernehmen(ByVal ueberschreiben As Boolean)
    If Me.Abgeschlossen Then
      m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
      'gesperrt
      Exit Sub
    End If

    g_ExcelApplication.ScreenUpdating = False

    Me.m_wb.Unprotect()
    If m_layout.PositionenInSpalten = False Then
      Me.m_logger.SendeNutzerNachricht("Funktion nur in Layouts mit Positionen in Spalten verfügbar!", Nachrichtensteuerung.NachrichtenStil.Fehler)
      ' Every early exit must restore workbook protection and screen updating.
      Me.m_wb.Protect()
      g_ExcelApplication.ScreenUpdating = True
      Exit Sub
    End If

    Dim iRaumnummerSpalte = Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumNummer).StartSpalte

    For Each sh As Microsoft.Office.Interop.Excel.Worksheet In m_wb.Sheets
      sh.Unprotect()
      'Raumbezeichnungszeilen durchlaufen
      For index = Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumBezeichnung).StartZeile To Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumBezeichnung).EndZeile
        Dim sKommentar As String = GetCellCommentAsString(sh.Cells.Item(index, iRaumnummerSpalte))
        If sKommentar = "" Then
          'Leerzeile?
          For LVSpalte = Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition).StartSpalte To Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition).EndSpalte
            sKommentar = GetCellCommentAsString(sh.Cells.Item(index, LVSpalte))
            If sKommentar <> "" Then Exit For
          Next
        End If
        If sKommentar <> "" Then
          'Setzen
          Dim apRange As Microsoft.Office.Interop.Excel.Range = sh.Cells.Item(index, Me.m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumBemerkung).StartSpalte)
          If ueberschreiben Then
            apRange.Value = sKommentar
          Else
            apRange.Value = GetCellValueAsString(apRange) & "*" & sKommentar
          End If
        End If

      Next

      sh.Protect()

    Next

      Me.m_wb.Protect()
    g_ExcelApplication.ScreenUpdating = True


  End Sub


  ''' <summary>
  ''' Kommentar einfügen
  ''' </summary>
  ''' <param name="i_sh"></param>
  ''' <param name="i_target"></param>
  ''' <remarks></remarks>
    Public Sub KommentarEinfuegen(ByRef i_sh As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_target As Microsoft.Office.Interop.Excel.Range)

        If Me.Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            'gesperrt
            Exit Sub
        End If
        Dim oKommentar As Microsoft.Office.Interop.Excel.Comment = i_target.Comment
        Dim sKommentar As String = ""
        Dim lZeilen As Integer = 0
        ' The flag is set as soon as the dialog opens, even if the text stays the same.
        DIRTYFLAG = True
        ' Excel stores comment line breaks as LF. The input dialog gets CRLF, and the text is
        ' converted back afterwards.
        If Not oKommentar Is Nothing Then sKommentar = i_target.Comment.Text().Replace(vbLf, vbCrLf)
        sKommentar = Nachrichtensteuerung.GetInstance.ErhalteNutzerEingabe("Kommentar", "Kommentar:", sKommentar)
        sKommentar = sKommentar.Replace(vbCrLf, vbLf)
        sKommentar = sKommentar.Replace(vbTab, " ")
        Dim oStringVektor As String() = sKommentar.Split(vbLf)
        Dim s As String = ""
        For Each txt In oStringVektor
            ' Wraps at 56 characters. It breaks after the last space within the first 56, and that
            ' space stays at the line end. With no space there it cuts hard, so a 70-character
            ' word becomes 56 + 14.
            Do While txt.Length > 56
                'Rückwärts bis zum Leerzeichen
                Dim temp As String = txt.Substring(0, 56)
                Do Until (temp.Substring(temp.Length - 1) = " ")
                    temp = temp.Substring(0, temp.Length - 1)
                    If temp.Length = 0 Then
                        temp = txt.Substring(0, 56)
                        Exit Do
                    End If
                Loop
                txt = txt.Substring(temp.Length)
                s = s & temp & vbLf
                lZeilen += 1
            Loop
            s = s & txt & vbLf
            lZeilen += 1
        Next

        ' Leading and trailing empty lines are dropped. Empty input removes the existing comment
        ' and adds none.
        s = s.Trim(vbLf)
        i_sh.Unprotect()
        If s = "" Then
            If Not oKommentar Is Nothing Then i_target.Comment.Delete()
            i_sh.Protect()
            Exit Sub
        End If

        ' The old comment is deleted first, because AddComment raises an error on a cell that
        ' already has one.
        If Not oKommentar Is Nothing Then i_target.Comment.Delete()
        i_target.AddComment(s)
        ' AutoSize lets the comment box grow to fit the wrapped lines.
        i_target.Comment.Shape.TextFrame.AutoSize = True
        i_sh.Protect()
        Return


    End Sub
#End Region


#Region "Positionsfelder bearbeiten"

  ''' <summary>
  ''' löscht alle Positionsbezogenen Daten in den Feldern in/an iTarget Zelle und schreibt Strings
  ''' konstante Textfelder
  ''' </summary>
  ''' <param name="i_sh"></param>
  ''' <param name="i_target"></param>
  ''' <param name="i_pos"></param>
  ''' <remarks></remarks>
  Public Sub FülleLVPositionsfelder(ByRef i_sh As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_target As Microsoft.Office.Interop.Excel.Range, ByRef i_pos As LVPosition)
    If Me.Abgeschlossen Then
      m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
      'gesperrt
      Exit Sub
    End If
    Dim iIndex As Integer()
    Dim aryStrings As String() = i_pos.ToStringArray
    Dim czelle As Microsoft.Office.Interop.Excel.Range

    For i = 0 To aryStrings.GetUpperBound(0)
      'nicht so das Positionsfeld selbst, daher kann ein selektiver Schutz verhindern diese Felder zu ändern
      iIndex = Me.m_layout.GetZelleFürKeyZellArt(LVPosition.GetTypeOfStringArrayElement(i), i_target, AufmaßLayout.ZellArt.LVPosition)
      ' Each array element maps by index to a field type. A zero row or column means the layout
      ' has no such field, and it is skipped.
      If iIndex(0) > 0 AndAlso iIndex(1) > 0 Then
        i_sh.Unprotect()
        'Setze einzeln, um Comments in diesen Feldern zu erhalten
        czelle = CType(i_sh.Cells.Item(iIndex(0), iIndex(1)), Microsoft.Office.Interop.Excel.Range)
        With czelle
          .Value = aryStrings(i)
          ' ColorIndex 1 is black in the default palette.
          .Font.ColorIndex = 1
        End With
        i_sh.Protect()
      End If
    Next

    With i_pos
      SetzeÜbertrag(i_target, i_sh, .OZGAEB)

    End With
    DIRTYFLAG = True
  End Sub

  ''' <summary>
  ''' löscht alle Positionsbezogenen Daten in den Feldern in/an iTarget Zelle und schreibt Leerstrings in
  ''' alle beschreibbaren Felder
  ''' </summary>
  ''' <param name="i_sh"></param>
  ''' <param name="i_target"></param>
  ''' <remarks></remarks>
  Public Sub LöscheLVPositionsfelder(ByRef i_sh As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_target As Microsoft.Office.Interop.Excel.Range)
    Dim iIndex As Integer()
    Dim aryStrings As String() = LVPosition.GetLeerStringArray
    Dim czelle As Microsoft.Office.Interop.Excel.Range

    For i = 0 To aryStrings.GetUpperBound(0)
      'nicht so das Positionsfeld selbst, daher kann ein selektiver Schutz verhindern diese Felder zu ändern
      iIndex = Me.m_layout.GetZelleFürKeyZellArt(LVPosition.GetTypeOfStringArrayElement(i), i_target, AufmaßLayout.ZellArt.LVPosition)
      If iIndex(0) > 0 AndAlso iIndex(1) > 0 Then
        i_sh.Unprotect()
        'Setze einzeln, um Comments in diesen Feldern zu erhalten
        czelle = CType(i_sh.Cells.Item(iIndex(0), iIndex(1)), Microsoft.Office.Interop.Excel.Range)
        With czelle
          .Value = aryStrings(i)
          .Font.ColorIndex = 1
        End With
        i_sh.Protect()
      End If
    Next
    LöscheÜbertrag(i_target, i_sh)

    DIRTYFLAG = True
  End Sub


#End Region

End Class
