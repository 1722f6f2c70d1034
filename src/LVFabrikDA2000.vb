' Reads a tagged text format into an LV: sections are framed by "#begin[...]" and "#end[...]"
' lines, and fields are written as "[tag]value[end]". LVEinlesen builds the OZ formatter from the
' lvglied lengths in the lvinfo section. It then reads each position and zuschlposition block into
' an LVPosition and inserts it according to the phase. The sub-readers take lines from the same
' reader up to their closing tag, so the main loop continues after each block. Short texts in RTF
' are turned into plain text with a Windows Forms RichTextBox.
Imports System.Windows.Forms

Public Class LVFabrikDA2000
    Inherits LVFabrik

    ''' <summary>
    ''' Passes each lvinfo section to LeseBezeichnung, which reads up to and including the next
    ''' "#begin[" line. The reader is closed afterwards.
    ''' </summary>
    Public Sub LVBezeichnungEinlesen(ByVal i_srdLV As IO.StreamReader, _
                                     ByRef i_name As String, _
                                     ByRef i_bezeichnung As String)
        Dim strZeile As String

        strZeile = i_srdLV.ReadLine
        Do Until strZeile Is Nothing
            If strZeile.ToLower.Contains("#begin[lvinfo]") Then
                LeseBezeichnung(i_srdLV, i_name, i_bezeichnung)
            End If

            strZeile = i_srdLV.ReadLine
            If strZeile Is Nothing Then Exit Do
        Loop
        i_srdLV.Close()
    End Sub

    ''' <summary>
    ''' Matches tags on lowercased lines. Insertion errors are logged per position, but parse and
    ''' format errors end the import.
    ''' </summary>
    Public Function LVEinlesen(ByRef i_LV2000 As LV, _
                               ByVal i_srdLV As IO.StreamReader, _
                               ByVal i_strPhase As String, _
                               ByRef i_formatter As OZFormatter, _
                               ByRef i_fehlerliste As List(Of String), _
                               ByRef i_posAnhängen As Boolean) As Integer
        Dim newPos As LVPosition = Nothing
        Dim strZeile As String
        Dim strMaske As String = ""

        strZeile = i_srdLV.ReadLine.ToLower
        If i_strPhase <> "84" AndAlso Not i_posAnhängen Then i_LV2000 = New LV
        Do Until strZeile Is Nothing
            If strZeile.Contains("#begin[lvinfo]") Then
                strMaske = LeseOZMaske(i_srdLV)

                ' A new formatter is always built from the file's mask. When it differs from the
                ' one passed in, the user must agree first; "No" throws
                ' LVFabrikIncompatibleFormatException. An unusable mask throws
                ' LVFabrikUnknownFormatException.
                If i_formatter Is Nothing Then
                    Try
                        i_formatter = New OZFormatter2000(strMaske)
                    Catch ex As OZFormatter.InvalidFormatException
                        Throw New LVFabrikUnknownFormatException
                    End Try
                Else
                    If strMaske = i_formatter.GetShortMaskStringGAEB Then
                        Try
                            i_formatter = New OZFormatter2000(strMaske)
                        Catch ex As OZFormatter.InvalidFormatException
                            Throw New LVFabrikUnknownFormatException
                        End Try
                    Else
                        If m_logger.ErwarteNutzerAntwort(LVFabrik.strFormatWarning, Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then Throw New LVFabrikIncompatibleFormatException
                        Try
                            i_formatter = New OZFormatter2000(strMaske)
                        Catch ex As OZFormatter.InvalidFormatException
                            Throw New LVFabrikUnknownFormatException
                        End Try
                    End If
                End If
            ElseIf strZeile.Contains("#begin[position]") Then
                ' Each block is stored as soon as it is read; phase "84" overwrites prices,
                ' appending inserts or updates, and otherwise positions are inserted.
                newPos = New LVPosition
                LesePosition(i_srdLV, i_formatter, newPos)
                Try
                    Select Case i_strPhase
                        Case "84"
                            i_LV2000.PositionEinfuegen(newPos, LVOption.LVOverwritePrices)
                        Case Else
                            If i_posAnhängen Then
                                i_LV2000.PositionEinfuegen(newPos, LVOption.LVInsertOrUpdate)
                            Else
                                i_LV2000.PositionEinfuegen(newPos, LVOption.LVInsert)
                            End If
                    End Select
                Catch ex As LV.LVException
                    i_fehlerliste.Add("Position " & newPos.OZFormat & ": " & ex.Message)
                End Try
            ElseIf strZeile.Contains("#begin[zuschlposition]") Then
                newPos = New LVPosition
                LeseZuschlPosition(i_srdLV, i_formatter, newPos)
                Try
                    Select Case i_strPhase
                        Case "84"
                            i_LV2000.PositionEinfuegen(newPos, LVOption.LVOverwritePrices)
                        Case Else
                            If i_posAnhängen Then
                                i_LV2000.PositionEinfuegen(newPos, LVOption.LVInsertOrUpdate)
                            Else
                                i_LV2000.PositionEinfuegen(newPos, LVOption.LVInsert)
                            End If
                    End Select
                Catch ex As LV.LVException
                    i_fehlerliste.Add("Position " & newPos.OZFormat & ": " & ex.Message)
                End Try
            End If

            strZeile = i_srdLV.ReadLine
            If strZeile Is Nothing Then Exit Do
            strZeile = strZeile.ToLower
        Loop
        i_srdLV.Close()

        Return i_LV2000.AnzahlPositionen
    End Function

    ''' <summary>
    ''' Builds the mask from the lvglied blocks. A [typ] line sets the character: "P" if it contains
    ''' "position", "I" if it contains "index", otherwise the current level number. Each [laenge]
    ''' line repeats that character and raises the level. Example: a block of length 2 with another
    ''' typ, then one of length 4 with typ position, gives "11PPPP".
    ''' </summary>
    Private Function LeseOZMaske(ByRef srdLV As IO.StreamReader) As String
        Dim strZeile As String
        Dim strMaske As String = ""
        Dim pos1, pos2 As Integer
        Dim ebene As Integer = 1
        Dim type As String = "1"

        strZeile = srdLV.ReadLine.ToLower
        Do Until strZeile Is Nothing OrElse strZeile.Contains("#end[lvinfo]")
            If strZeile.Contains("#begin[lvglied]") Then
                strZeile = srdLV.ReadLine.ToLower
                Do Until strZeile Is Nothing OrElse strZeile.Contains("#end[lvglied]")
                    If strZeile.Contains("[typ]") Then
                        If strZeile.Contains("position") Then
                            type = "P"
                        ElseIf strZeile.Contains("index") Then
                            type = "I"
                        Else : type = ebene.ToString
                        End If
                    End If
                    pos1 = strZeile.IndexOf("[laenge]")
                    pos2 = strZeile.IndexOf("[end]")
                    If pos1 > -1 Then
                        ' The number sits between "[laenge]" (8 characters) and the first "[end]".
                        For i As Integer = 1 To CInt(strZeile.Substring(pos1 + 8, pos2 - pos1 - 8))
                            strMaske &= type
                        Next
                        ebene += 1
                    End If
                    strZeile = srdLV.ReadLine.ToLower
                Loop
            End If
            strZeile = srdLV.ReadLine.ToLower
        Loop

        Return strMaske
    End Function

    ''' <summary>
    ''' Accepts a point or a comma as decimal separator and parses independently of the current
    ''' culture, so "12.50" becomes 12.5 everywhere. An empty value throws.
    ''' </summary>
    Private Function NumToDouble(ByRef i_num As String) As Double
        Return Double.Parse(i_num.Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each field line is read as "[tag]value[end]", with the value between the tag and the first
    ''' "[end]". Example: "[menge]12,5[end]" yields "12,5", which parses as 12.5. Lines are
    ''' lowercased, so the unit is stored in lowercase. Empty lines are skipped.
    ''' </summary>
    Private Sub LesePosition(ByRef srdLV As IO.StreamReader, _
                             ByRef formatter As OZFormatter, _
                             ByRef lvPos As LVPosition)
        Dim strZeile As String
        Dim beginPos As Integer
        Dim end1, gb, ep, [me], menge, oz As Integer

        strZeile = srdLV.ReadLine.ToLower
        Do Until strZeile Is Nothing OrElse strZeile.Contains("#end[position]")
            If strZeile.Length = 0 Then
                strZeile = srdLV.ReadLine.ToLower
                Continue Do
            End If

            end1 = strZeile.IndexOf("[end]")
            gb = strZeile.IndexOf("[gb]")
            ep = strZeile.IndexOf("[ep]")
            [me] = strZeile.IndexOf("[me]")
            menge = strZeile.IndexOf("[menge]")
            oz = strZeile.IndexOf("[oz]")
            beginPos = strZeile.IndexOf("#begin[beschreibung]")

            If gb > -1 Then lvPos.Gesamtpreis = NumToDouble(strZeile.Substring(gb + 4, end1 - 4 - gb).Trim)
            If ep > -1 Then lvPos.Einzelpreis = NumToDouble(strZeile.Substring(ep + 4, end1 - 4 - ep).Trim)
            If [me] > -1 Then lvPos.Einheit = strZeile.Substring([me] + 4, end1 - 4 - [me]).Trim
            If menge > -1 Then lvPos.MengeLV = NumToDouble(strZeile.Substring(menge + 7, end1 - 7 - menge).Trim)
            If oz > -1 Then
                lvPos.OZGAEB = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(oz + 4, end1 - 4 - oz))
                lvPos.OZFormat = formatter.GAEB2Formatted(lvPos.OZGAEB)
            End If
            If beginPos > -1 Then
                ' The short text is read from raw lines, so its case is kept.
                LeseBeschreibung(srdLV, lvPos)
            End If

            strZeile = srdLV.ReadLine.ToLower
        Loop
    End Sub

    ''' <summary>
    ''' Reads raw lines up to and including the next one containing "#begin[". Tags are found
    ''' case-insensitively, but values keep their case; 6 and 5 are the lengths of "[name]" and
    ''' "[bez]".
    ''' </summary>
    Private Sub LeseBezeichnung(ByRef srdLV As IO.StreamReader, _
                                ByRef i_name As String, _
                                ByRef i_bezeichnung As String)
        Dim strZeile As String
        Dim pos2 As Integer
        Dim pos_name, pos_bez As Integer

        strZeile = srdLV.ReadLine
        Do Until strZeile Is Nothing OrElse strZeile.ToLower.Contains("#begin[")
            If strZeile.Length = 0 Then
                strZeile = srdLV.ReadLine
                Continue Do
            End If

            pos2 = strZeile.ToLower.IndexOf("[end]")
            pos_name = strZeile.ToLower.IndexOf("[name]")
            pos_bez = strZeile.ToLower.IndexOf("[bez]")

            If pos_name > -1 Then i_name = strZeile.Substring(pos_name + 6, pos2 - 6 - pos_name).Trim
            If pos_bez > -1 Then i_bezeichnung = strZeile.Substring(pos_bez + 5, pos2 - 5 - pos_bez).Trim

            strZeile = srdLV.ReadLine
        Loop
    End Sub

    ''' <summary>
    ''' Uses the same field scheme as LesePosition.
    ''' </summary>
    Private Sub LeseZuschlPosition(ByRef srdLV As IO.StreamReader, _
                                   ByRef formatter As OZFormatter, _
                                   ByRef lvPos As LVPosition)
        Dim strZeile As String
        Dim beginPos As Integer
        Dim end1, gb, oz As Integer

        strZeile = srdLV.ReadLine.ToLower
        Do Until strZeile Is Nothing OrElse strZeile.Contains("#end[zuschlposition]")
            If strZeile.Length = 0 Then
                strZeile = srdLV.ReadLine.ToLower
                Continue Do
            End If

            end1 = strZeile.IndexOf("[end]")
            gb = strZeile.IndexOf("[gb]")
            oz = strZeile.IndexOf("[oz]")
            beginPos = strZeile.IndexOf("#begin[beschreibung]")

            If gb > -1 Then lvPos.Gesamtpreis = NumToDouble(strZeile.Substring(gb + 4, end1 - 4 - gb).Trim)
            If oz > -1 Then
                lvPos.OZGAEB = formatter.GAEB2GAEBFormatterKonform(strZeile.Substring(oz + 4, end1 - 4 - oz))
                lvPos.OZFormat = formatter.GAEB2Formatted(lvPos.OZGAEB)
            End If
            If beginPos > -1 Then
                LeseBeschreibung(srdLV, lvPos)
            End If

            strZeile = srdLV.ReadLine.ToLower
        Loop
    End Sub

    ''' <summary>
    ''' Uses only [kurztext] and returns right after it, leaving the "#end[beschreibung]" line to
    ''' the caller's loop, which finds none of its tags there.
    ''' </summary>
    Private Sub LeseBeschreibung(ByRef srdLV As IO.StreamReader, _
                                 ByRef lvPos As LVPosition)
        Dim strZeile As String
        Dim pos1, pos2 As Integer

        strZeile = srdLV.ReadLine
        Do Until strZeile Is Nothing OrElse strZeile.ToLower.Contains("#end[beschreibung]")
            If strZeile.Length = 0 Then
                strZeile = srdLV.ReadLine
                Continue Do
            End If

            pos1 = strZeile.ToLower.IndexOf("[kurztext]")
            pos2 = strZeile.ToLower.IndexOf("[end]")
            If pos1 > -1 Then
                If pos2 > -1 Then
                    ' The single-line form keeps the text between the tag and "[end]" untrimmed.
                    lvPos.KurzText = strZeile.Substring(pos1 + 10, pos2 - 10 - pos1)
                    Exit Do
                Else
                    lvPos.KurzText = strZeile.Substring(pos1 + 10, strZeile.Length - 10 - pos1).Trim
                    ' The multi-line form joins the following raw lines with spaces until a line
                    ' containing "[end]".
                    Do While Not strZeile Is Nothing
                        strZeile = srdLV.ReadLine
                        pos2 = strZeile.ToLower.IndexOf("[end]")
                        If pos2 < 0 Then
                            lvPos.KurzText = (lvPos.KurzText & " " & strZeile).Trim
                        Else
                            ' The last five characters are dropped, which takes "[end]" off only
                            ' when it ends the line.
                            lvPos.KurzText = (lvPos.KurzText & " " & strZeile.Substring(0, strZeile.Length - 5)).Trim
                            Exit Do
                        End If
                    Loop
                    Exit Do
                End If
            End If

            strZeile = srdLV.ReadLine
        Loop

        ' Text starting with "{\rtf" is converted to plain text with line breaks turned into
        ' spaces; if the conversion throws, the RTF text is kept.
        If (Not lvPos.KurzText Is Nothing AndAlso lvPos.KurzText.Length > 5) Then
            If lvPos.KurzText.Substring(0, 5).ToLower = "{\rtf" Then
                Try
                    Using rtbLV As New RichTextBox
                        rtbLV.Rtf = lvPos.KurzText
                        lvPos.KurzText = rtbLV.Text.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim
                    End Using
                Catch
                End Try
            End If
        End If
    End Sub
End Class
