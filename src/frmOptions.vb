Public Class frmOptions
    Private maxSumme As Integer = 9 'Maximale Gesamtanzahl von Stellen der OZ(Default: 2000)
    Private maxIndex As Integer 'Maximale Anzahl von Stellen der Indexebene (Default: 3)
    ''' <summary>
    ''' Both arrays have eight slots, but only 0–6 are ever written; slot 7 stays False.
    ''' </summary>
    Private maskeAlign(0 To 7) As Boolean 'True => "rechtsbündig", False => "linksbündig"
    Private maskeNum(0 To 7) As Boolean 'True => Numerisch, False => Alphanumerisch

    'Einstellungen der Maske nach gewählter Norm anpassen
    Private Sub cbxNorm_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxNorm.SelectedIndexChanged

        Select Case cbxNorm.SelectedIndex
            Case 0 '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                ' + GAEB DA 1990 gewählt (gemäß Baunet)
                maxSumme = 9 '9 Stellen inges.
                ' For DA 1990 the index level is bounded only by the total length.
                maxIndex = maxSumme
                lblNormInfo.Text = "Unterstützt Ordnungszahlen mit maximal 9 Stellen und maximal 4 Hierarchiebenen, sowie einer Positions- und einer Indexebene. Alle Stellen müssen numerisch sein, nur der Index darf auch ein Buchstabe sein."

                'Folgende Konstrukte nicht verwenden, da die Objekt-Hierarchie durch Einfügen von Container-Objekten in der Maske zu unterschiedlich tiefen verschachtelten Objekten führt.
                'Aufruf anhand ForEach-Loop: Ok, aber nur "Flat", Tags für Ordnungsebenen immer oberste Ebene!
                'Aufruf anhand rekursiver Funktion: Denkbare Lösung, aber nicht sauber.

                'Elemente durchlaufen, um Steuerelemente durch VB-Konstrukt ausblenden zu können!
                For Each element As Control In Me.Controls
                    'Ordnungsebene ausblenden (eindeutige Identifizierbarkeit über Tag)
                    If Not element.Tag Is Nothing AndAlso element.Tag.ToString = "2000XML" Then
                        ' Tag "2000XML" marks the data type and alignment controls. Tag "2000"
                        ' marks the level-5 label and its input.
                        element.Visible = False
                    End If

                    'Eingabebereich für 5. Hierarchieebene aus- bzw. einblenden
                    If Not element.Tag Is Nothing AndAlso element.Tag.ToString = "2000" Then
                        element.Enabled = False
                    End If
                Next

                ' Level 5 is disabled for DA 1990, so its digits must not count toward the mask.
                nud5.Value = 0
                ' The handlers ignore sender and e, so calling them directly with Nothing
                ' recalculates the warnings for the new limits.
                nudValueChanged(Nothing, Nothing)

            Case 1 '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                ' + GAEB DA 2000 gewählt
                maxSumme = 14 '14 Stellen inges.
                ' Both DA 2000 variants allow a single index digit.
                maxIndex = 1
                lblNormInfo.Text = "Unterstützt Ordnungszahlen mit maximal 14 Stellen und maximal 5 Hierarchiebenen, sowie einer Positions- und einer Indexebene. Alle Stellen müssen numerisch sein, nur der Index darf auch ein Buchstabe sein."

                'Elemente durchlaufen, um Steuerelemente durch VB-Konstrukt ausblenden zu können!
                For Each element As Control In Me.Controls
                    'Ordnungsebene ausblenden (eindeutige Identifizierbarkeit über Tag)
                    If Not element.Tag Is Nothing AndAlso element.Tag.ToString = "2000XML" Then
                        element.Visible = False
                    End If

                    'Eingabebereich für 5. Hierarchieebene aus- bzw. einblenden
                    If Not element.Tag Is Nothing AndAlso element.Tag.ToString = "2000" Then
                        element.Enabled = True
                    End If
                Next
                nudValueChanged(Nothing, Nothing)

            Case 2 '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                ' + GAEB DA 2000 XML gewählt
                maxSumme = 14 '14 Stellen inges.
                maxIndex = 1
                lblNormInfo.Text = "Unterstützt Ordnungszahlen mit maximal 14 Stellen und maximal 5 Hierarchiebenen, sowie einer Positions- und einer Indexebene. Alle Stellen können wahlweise numerisch oder alphanumerisch sein. Die Ausrichtung von alphanumerischen Hierarchieebenen kann gewählt werden."

                'Elemente durchlaufen, um Steuerelemente durch VB-Konstrukt einblenden zu können!
                For Each element As Control In Me.Controls
                    'Ordnungsebene anzeigen (eindeutige Identifizierbarkeit über Tag)
                    If Not element.Tag Is Nothing AndAlso element.Tag.ToString = "2000XML" Then
                        element.Visible = True
                    End If

                    'Eingabebereich für 5. Hierarchieebene aus- bzw. einblenden
                    If Not element.Tag Is Nothing AndAlso element.Tag.ToString = "2000" Then
                        element.Enabled = True
                    End If
                Next
                nudValueChanged(Nothing, Nothing)
        End Select
    End Sub

    'Reaktion auf Änderung der Länge des Segments
    Private Sub nudValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nud1.ValueChanged, nud2.ValueChanged, nud3.ValueChanged, nud4.ValueChanged, nud5.ValueChanged, nudP.ValueChanged, nudI.ValueChanged
        Dim summe As Integer
        Dim arr(0 To 6) As Integer
        ' The Decimal values convert implicitly to Integer.
        arr(0) = nud1.Value
        arr(1) = nud2.Value
        arr(2) = nud3.Value
        arr(3) = nud4.Value
        arr(4) = nud5.Value
        arr(5) = nudP.Value
        arr(6) = nudI.Value
        'Gesamtsumme bestimmen
        summe = nud1.Value + nud2.Value + nud3.Value + nud4.Value + nud5.Value + nudP.Value + nudI.Value

        'Maximaleinstellung für NudUpDowns limitieren. Vergrößern inkaktiv, wenn max Summe erreicht oder überschritten ist.
        If summe >= maxSumme Then 'Max Summe erreicht
            'Änderung erzwingen
            nud1.Maximum = nud1.Value
            nud2.Maximum = nud2.Value
            nud3.Maximum = nud3.Value
            nud4.Maximum = nud4.Value
            nud5.Maximum = nud5.Value
            nudP.Maximum = nudP.Value
            nudI.Maximum = nudI.Value

            ' A sum above the limit can only come from a norm switch, so OK stays blocked until
            ' the user shortens the mask.
            If summe = maxSumme Then
                lblWarning.Visible = False 'Keine Warnung
                btnOK.Enabled = True 'OZ-Format bestätigen
            Else
                lblWarning.Visible = True 'Maskenformat unzulässig
                btnOK.Enabled = False
            End If
        Else 'zulässige Maskenlänge unterschritten
            lblWarning.Visible = False 'Keine Warnung
            btnOK.Enabled = True 'OZ-Format bestätigen
            ' Below the limit each level may again grow up to the total. The index level is capped
            ' separately by maxIndex.
            nud1.Maximum = maxSumme 'Alle Max werden freigegeben.
            nud2.Maximum = maxSumme
            nud3.Maximum = maxSumme
            nud4.Maximum = maxSumme
            nud5.Maximum = maxSumme
            nudP.Maximum = maxSumme
            nudI.Maximum = maxIndex
        End If

        'Prüfe, ob Hierarchieebenen nicht leer sind
        lblMaske.Text = GenerateMaskString(arr)
        ' Each pattern must cover the whole mask from its first character, so every level above
        ' the deepest used one needs at least one digit. Example: lengths 2,0,1 give "113PPPPI",
        ' which contains "3" but fails "1+2+3+…", so the warning shows.
        If (lblMaske.Text.Contains("5") AndAlso Not System.Text.RegularExpressions.Regex.Match(lblMaske.Text, "1+2+3+4+5+P+I*0*").Length = lblMaske.Text.Length) OrElse _
           (lblMaske.Text.Contains("4") AndAlso Not System.Text.RegularExpressions.Regex.Match(lblMaske.Text, "1+2+3+4+5*P+I*0*").Length = lblMaske.Text.Length) OrElse _
           (lblMaske.Text.Contains("3") AndAlso Not System.Text.RegularExpressions.Regex.Match(lblMaske.Text, "1+2+3+4*5*P+I*0*").Length = lblMaske.Text.Length) OrElse _
           (lblMaske.Text.Contains("2") AndAlso Not System.Text.RegularExpressions.Regex.Match(lblMaske.Text, "1+2+3*4*5*P+I*0*").Length = lblMaske.Text.Length) Then
            'Leere Hierarchieebene vorhanden
            lblHierarchieWarnung.Visible = True
            btnOK.Enabled = False
        Else 'Keine leere Hierarchieebene vorhanden
            lblHierarchieWarnung.Visible = False
            ' This re-enables OK after the hierarchy check, so it must repeat the length rule;
            ' otherwise an over-long mask would be accepted.
            btnOK.Enabled = summe <= maxSumme
        End If

        'Ausblenden von Datentypwahl für Ebenen mit Länge 0; nur im Fall von XML sichtbar
        If Me.cbxNorm.SelectedIndex = 2 Then
            ' Outside XML the tag loop keeps these hidden, so visibility is only adjusted here.
            cbxNum1.Visible = nud1.Value > 0
            cbxNum2.Visible = nud2.Value > 0
            cbxNum3.Visible = nud3.Value > 0
            cbxNum4.Visible = nud4.Value > 0
            cbxNum5.Visible = nud5.Value > 0
            cbxNumP.Visible = nudP.Value > 0
            cbxNumI.Visible = nudI.Value > 0
        End If

        'Ausblenden von Darstellungswahl für numerische Ebenen und Ebenen mit Länge 0; nur im Fall von XML sichtbar
        cbxNum_SelectedIndexChanged(Nothing, Nothing)

    End Sub

    'Ordnungszahl bestimmen und anzeigen: Startwerte für vorgewählte Norm bestimmen
    Public Sub Initialize()
        'Normeinstellung
        cbxNorm.SelectedIndex = 0
        'Fuhrunternehmeraufmass Beispiel(rechtsbündig, alphanumerisch)
        nud1.Value = 2
        nud2.Value = 2
        nud3.Value = 0
        nud4.Value = 0
        nud5.Value = 0
        nudP.Value = 4
        nudI.Value = 1
        'Datentypwahl auf default
        cbxNum1.SelectedIndex = 0
        cbxNum2.SelectedIndex = 0
        cbxNum3.SelectedIndex = 0
        cbxNum4.SelectedIndex = 0
        cbxNum5.SelectedIndex = 0
        cbxNumP.SelectedIndex = 0
        cbxNumI.SelectedIndex = 0
        'Ausrichtungsauswahl auf default
        cbxAlign1.SelectedIndex = 1
        cbxAlign2.SelectedIndex = 1
        cbxAlign3.SelectedIndex = 1
        cbxAlign4.SelectedIndex = 1
        cbxAlign5.SelectedIndex = 1
        cbxAlignP.SelectedIndex = 1
        cbxAlignI.SelectedIndex = 1
    End Sub

    'Maskenstring generieren
    Private Function GenerateMaskString(ByVal laenge As Integer()) As String
        Dim ommit As String = ""
        ' Levels 1–5 write their digit, the position level writes P and the index level writes I.
        ' Example: lengths 2,2,0,0,0,4,1 give "1122PPPPI".
        For i = 0 To 6
            For j = 1 To laenge(i)
                If i < 5 Then
                    ommit += (i + 1).ToString()
                ElseIf i = 5 Then
                    ommit += "P"
                ElseIf i = 6 Then
                    ommit += "I"
                End If

            Next
        Next
        Return ommit
    End Function

    'Numerik ein- und ausblenden, je nach Benutzer-Eingabe
    Private Sub cbxNum_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxNum1.SelectedIndexChanged, cbxNum2.SelectedIndexChanged, cbxNum3.SelectedIndexChanged, cbxNum4.SelectedIndexChanged, cbxNum5.SelectedIndexChanged, cbxNumP.SelectedIndexChanged, cbxNumI.SelectedIndexChanged
        'Maske für Ausblendung von Aligns setzen; 0 => False; 1 => True
        maskeNum(0) = cbxNum1.SelectedIndex
        maskeNum(1) = cbxNum2.SelectedIndex
        maskeNum(2) = cbxNum3.SelectedIndex
        maskeNum(3) = cbxNum4.SelectedIndex
        maskeNum(4) = cbxNum5.SelectedIndex
        maskeNum(5) = cbxNumP.SelectedIndex
        maskeNum(6) = cbxNumI.SelectedIndex

        'Ausblenden von Alignwahl für numerische Ebenen und Ebenen mit Länge 0; nur im Fall von XML sichtbar
        If Me.cbxNorm.SelectedIndex = 2 Then
            ' Alignment is offered only for alphanumeric levels that have at least one digit.
            cbxAlign1.Visible = cbxNum1.SelectedIndex = 0 AndAlso nud1.Value > 0
            cbxAlign2.Visible = cbxNum2.SelectedIndex = 0 AndAlso nud2.Value > 0
            cbxAlign3.Visible = cbxNum3.SelectedIndex = 0 AndAlso nud3.Value > 0
            cbxAlign4.Visible = cbxNum4.SelectedIndex = 0 AndAlso nud4.Value > 0
            cbxAlign5.Visible = cbxNum5.SelectedIndex = 0 AndAlso nud5.Value > 0
            cbxAlignP.Visible = cbxNumP.SelectedIndex = 0 AndAlso nudP.Value > 0
            cbxAlignI.Visible = cbxNumI.SelectedIndex = 0 AndAlso nudI.Value > 0
        End If
    End Sub

    'Alignmaske generieren
    Private Sub cbxAlign_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxAlign1.SelectedIndexChanged, cbxAlign2.SelectedIndexChanged, cbxAlign3.SelectedIndexChanged, cbxAlign4.SelectedIndexChanged, cbxAlign5.SelectedIndexChanged, cbxAlignP.SelectedIndexChanged, cbxAlignI.SelectedIndexChanged
        'Maske für Ausblendung von Aligns setzen; 0 => links, 1 => rechts
        maskeAlign(0) = Not cbxAlign1.SelectedIndex = 0
        maskeAlign(1) = Not cbxAlign2.SelectedIndex = 0
        maskeAlign(2) = Not cbxAlign3.SelectedIndex = 0
        maskeAlign(3) = Not cbxAlign4.SelectedIndex = 0
        maskeAlign(4) = Not cbxAlign5.SelectedIndex = 0
        maskeAlign(5) = Not cbxAlignP.SelectedIndex = 0
        maskeAlign(6) = Not cbxAlignI.SelectedIndex = 0

    End Sub

    Public ReadOnly Property GetMaskeAlign() As Boolean()
        Get
            ' The internal array itself is returned, so changes made by the caller alter this
            ' form's state.
            Return maskeAlign
        End Get
    End Property
    Public ReadOnly Property GetMaskeNum() As Boolean()
        Get
            Return maskeNum
        End Get
    End Property

End Class
