' Converts outline numbers (OZ) between a fixed-width form, where every level fills its own run of
' columns, and a dotted display form such as "1.2.12.A". Each class reads a mask string whose runs
' of level characters give the width of each level, then derives a display mask, a regular
' expression and a count of hierarchy levels from those widths. Formatted2GAEB validates dotted
' input with that expression and pads each part to its width, while GAEB2Formatted and
' GAEB2GAEBFormatterKonform cut fixed-width input at the same widths. OZFormatter2000XML adds
' per-level numeric and right-alignment flags that are saved and restored through XML and shown in
' an options form; OZFormatter90 uses the mask alone. The width array has to be filled by
' NewFormatter before any conversion runs.
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Formatter with seven levels (1 to 5, P, I), each carrying a numeric flag and a right-alignment
''' flag that change both the validation pattern and the padding.
''' </summary>
<Serializable()> _
Public Class OZFormatter2000XML
    Inherits OZFormatter

#Region "Constants and Properties"
    ''' <summary>
    ''' Highest index of the per-level arrays; index 0-4 are levels 1 to 5, index 5 is P and index 6
    ''' is I, matching the order of aZeichen.
    ''' </summary>
    Private Const MAXARRAYINDEX As Integer = 6
    ''' <summary>
    ''' Upper limit for the length of the mask string, trailing zeros included.
    ''' </summary>
    Private Const MAXSTELLEN As Integer = 14

    ''' <summary>
    ''' Column width of each level taken from the mask; 0 means the level is absent and is skipped
    ''' by every conversion loop.
    ''' </summary>
    Private m_stellenProEbeneArray(MAXARRAYINDEX) As Integer 'Index 0 - 6
    ''' <summary>
    ''' True selects digit-only character classes in the pattern and allows zero fill in
    ''' Formatted2GAEB.
    ''' </summary>
    Private maskeNum(MAXARRAYINDEX) As Boolean
    ''' <summary>
    ''' True pads a level on the left (right-aligned), False pads it on the right.
    ''' </summary>
    Private maskeAlignRight(MAXARRAYINDEX) As Boolean
    ''' <summary>
    ''' Regular expression for the dotted form, rebuilt by CreatePattern whenever the widths or
    ''' flags change.
    ''' </summary>
    Private m_regExpMusterFormat As String
    ''' <summary>
    ''' Mask as given, for example "1122PPPPI", including any trailing zeros.
    ''' </summary>
    Private m_OZMaskeGAEB As String
    ''' <summary>
    ''' Display mask with each present level as a run of its own character, for example
    ''' "11.22.PPPP.I".
    ''' </summary>
    Private m_OZMaskeFormat As String
    Private m_anzEbenen As Integer = 0

    ''' <summary>
    ''' Validates the mask, takes over the flag arrays, computes the widths and display mask, then
    ''' builds the pattern; the XML-based constructor path and ReadXml both end here.
    ''' </summary>
    Private Sub NewFormatter(ByVal strFormat As String, ByVal maskeNumerisch() As Boolean, ByVal maskeAlignment() As Boolean)

        Dim i As Integer
        ' Level characters in array order, so index i of every per-level array belongs to
        ' aZeichen(i).
        Dim aZeichen As Char() = {"1"c, "2"c, "3"c, "4"c, "5"c, "P"c, "I"c}


        'Formatstring prüfen
        If Regex.Match(strFormat, "1*2*3*4*5*P+I?0*").Length <> strFormat.Length OrElse strFormat.Length > MAXSTELLEN Then
            ' Reached when the first match of the mask pattern does not cover the whole string or
            ' the string exceeds 14 characters; the pattern needs at least one P and at most one
            ' I, and zeros may only trail, so "1122PPPPI00" passes while "12P1" fails.
            Throw New InvalidFormatException("Das Format der OZ-Maske ist unzulässig!")
        End If
        m_OZMaskeGAEB = strFormat

        'Maskeninformationen aktualisieren
        m_OZMaskeFormat = ""
        ' The fields now refer to the caller's arrays, so later writes through either reference
        ' affect this formatter.
        maskeNum = maskeNumerisch
        maskeAlignRight = maskeAlignment

        For i = 0 To MAXARRAYINDEX
            ' Because the validated mask keeps each character in one contiguous run, the distance
            ' from first to last occurrence is the level width.
            m_stellenProEbeneArray(i) = fillMask(strFormat, aZeichen(i))
            If m_stellenProEbeneArray(i) > 0 Then
                ' PadLeft repeats the level character up to its width, so a width of 4 for P
                ' appends "PPPP.".
                m_OZMaskeFormat &= aZeichen(i).ToString.PadLeft(m_stellenProEbeneArray(i), aZeichen(i)) & "."
            End If
        Next

        ' Removes the last dot; the required P guarantees at least one level, so the string is
        ' never empty here.
        m_OZMaskeFormat = m_OZMaskeFormat.Substring(0, m_OZMaskeFormat.Length - 1)

        ' Must run after the widths and maskeNum are set, since the pattern is built from both.
        CreatePattern()
    End Sub

    ''' <summary>
    ''' Erzeugt das Muster in Abhängigkeit der Maske.
    ''' </summary>
    Private Sub CreatePattern()
        Dim i As Integer

        ' Both values are reset so that calling this again from ReadXml does not append to an old
        ' pattern or count.
        m_anzEbenen = 0
        m_regExpMusterFormat = ""
        For i = 0 To MAXARRAYINDEX
            If m_stellenProEbeneArray(i) > 0 Then

                If i = 0 Then
                    'Erste Ebene aufgrund des obligatorischen Anfangspunktes = [\d]
                    If maskeNum(i) = False Then
                        ' Only the first present level requires at least one character; all later
                        ' levels allow zero characters, with digits, spaces and underscores (plus
                        ' letters when not numeric). Every level ends in the four-character "[\.]"
                        ' that is cut once after the loop, so mask "1122PPPPI" with all levels
                        ' numeric yields
                        ' "[\d]{1,2}[\.][\d\s_]{0,2}[\.][\d\s_]{0,4}[\.][\d\s_]{0,1}".
                        m_regExpMusterFormat &= "[\da-zA-Z]{1," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                    Else
                        m_regExpMusterFormat &= "[\d]{1," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                    End If

                ElseIf i < 6 Then
                    '2. - 6. Ebene
                    If maskeNum(i) = False Then
                        'alphanumerisch
                        m_regExpMusterFormat &= "[\da-zA-Z\s_]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                    Else
                        'Sonderzeichen ausblenden, da diese später gesondert interpretiert werden
                        'numerisch
                        m_regExpMusterFormat &= "[\d\s_]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                    End If
                Else
                    '7. Ebene
                    If maskeNum(i) = False Then
                        'alphanumerisch
                        m_regExpMusterFormat &= "[a-zA-Z0-9\s_]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                    Else
                        'numerisch
                        m_regExpMusterFormat &= "[\d\s_]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                    End If
                End If

                'NichtHierarchische Ebenen (P und I) nicht zählen
                If i < 5 Then
                    ' Only indices 0-4 count, so "1122PPPPI" gives two hierarchy levels.
                    m_anzEbenen += 1
                End If
            End If
        Next

        'Punktzeichen am Ende entfernen
        m_regExpMusterFormat = m_regExpMusterFormat.Substring(0, m_regExpMusterFormat.Length - 4)
    End Sub
#End Region

#Region "Propertys"
    Public Overrides ReadOnly Property GetMaskStringGAEB() As String
        Get
            Return m_OZMaskeGAEB
        End Get
    End Property

    Public Overrides ReadOnly Property GetShortMaskStringGAEB() As String
        Get
            ' The mask pattern puts zeros only after P and I, so trimming both ends removes just
            ' trailing zeros: "1122PPPPI00" becomes "1122PPPPI".
            Return m_OZMaskeGAEB.Trim("0"c)
        End Get
    End Property

    Public Overrides ReadOnly Property GetMaskStringFormat() As String
        Get
            Return m_OZMaskeFormat
        End Get
    End Property
#End Region

#Region "Public Functions"

    Public Overrides Sub WriteXml(ByVal writer As XmlWriter)

        ' Writes a wrapper named after the runtime type, containing OZMaske and two groups H0 to
        ' H6 with the flags as "True"/"False"; ReadXml expects this element order.
        writer.WriteStartElement(Me.GetType.ToString)

        writer.WriteElementString("OZMaske", Me.GetMaskStringGAEB)

        Dim i As Integer

        writer.WriteStartElement("MaskeNumerisch")
        For i = 0 To MAXARRAYINDEX
            writer.WriteElementString("H" & i.ToString, Me.maskeNum(i).ToString)
        Next i
        writer.WriteEndElement()

        writer.WriteStartElement("MaskeAusrichtung")
        For i = 0 To MAXARRAYINDEX
            writer.WriteElementString("H" & i.ToString, Me.maskeAlignRight(i).ToString)
        Next i
        writer.WriteEndElement()

        writer.WriteEndElement()

    End Sub

    Public Overrides Sub ReadXml(ByVal reader As XmlReader)
        Dim i As Integer

        ' Steps past the wrapper start element so that MoveToContent lands on OZMaske.
        reader.Read()

        If reader.MoveToContent() = XmlNodeType.Element AndAlso reader.LocalName = "OZMaske" Then
            m_OZMaskeGAEB = reader.ReadElementString("OZMaske")

            If reader.MoveToContent() = XmlNodeType.Element AndAlso reader.LocalName = "MaskeNumerisch" Then

                reader.Read()
                For i = 0 To MAXARRAYINDEX
                    ' A missing H element is skipped and leaves the previous flag value for that
                    ' level.
                    If reader.MoveToContent = XmlNodeType.Element AndAlso reader.LocalName = "H" & i.ToString Then
                        Me.maskeNum(i) = Convert.ToBoolean(reader.ReadElementString("H" & i.ToString))
                    End If
                Next i

                ' Consumes the group's end element before the next group is examined.
                reader.Read()
            End If

            If reader.MoveToContent() = XmlNodeType.Element AndAlso reader.LocalName = "MaskeAusrichtung" Then

                reader.Read()
                For i = 0 To MAXARRAYINDEX
                    If reader.MoveToContent = XmlNodeType.Element AndAlso reader.LocalName = "H" & i.ToString Then
                        Me.maskeAlignRight(i) = Convert.ToBoolean(reader.ReadElementString("H" & i.ToString))
                        ' A numeric level is always right-aligned after loading, whatever value
                        ' the XML holds.
                        If Me.maskeNum(i) = True Then Me.maskeAlignRight(i) = True
                    End If
                Next i

                reader.Read()
            End If

            'String für Pattern zurück gewinnen und preperAray aufrufen
            NewFormatter(m_OZMaskeGAEB, maskeNum, maskeAlignRight)
        End If

    End Sub

    Public Function GetMaskAlignRightArray() As Boolean()
        ' Returns the field array itself; writing into it changes the flags without rebuilding the
        ' pattern.
        Return maskeAlignRight
    End Function

    Public Function GetMaskNumArray() As Boolean()
        Return maskeNum
    End Function

#Region "Constructors"
    ''' <summary>
    ''' Leaves all widths at zero and the flags False until ReadXml calls NewFormatter.
    ''' </summary>
    Sub New()
    End Sub

    'kopieren
    Sub New(ByRef frmOptionsForm As frmOptions)
        ' Takes mask text and both flag arrays from the options form and delegates to the array
        ' constructor.
        MyClass.New(frmOptionsForm.lblMaske.Text, frmOptionsForm.GetMaskeNum, frmOptionsForm.GetMaskeAlign)
    End Sub

    'neues Format definieren NEU für .NET--> mehr als 6 Ziffern Ordnungnszahl
    Sub New(ByVal strFormat As String, ByVal maskeNumerisch() As Boolean, ByVal maskeAlignment() As Boolean)
        MyBase.New(strFormat)
        NewFormatter(strFormat, maskeNumerisch, maskeAlignment)
    End Sub

    'neues Format definieren  
    Sub New(ByVal strFormat As String, ByVal strNumerisch As String, ByVal strAlignment As String)
        MyBase.New(strFormat)
        Dim i As Integer
        ' Position in the flag strings; it advances only for present levels.
        Dim index As Integer = 0
        Dim aZeichen As Char() = {"1"c, "2"c, "3"c, "4"c, "5"c, "P"c, "I"c}

        'Formatstring prüfen
        If Regex.Match(strFormat, "1*2*3*4*5*P+I?0*").Length <> strFormat.Length OrElse strFormat.Length > MAXSTELLEN Then
            Throw New InvalidFormatException("Das Format der OZ-Maske ist unzulässig!")
        End If
        m_OZMaskeGAEB = strFormat

        'Maskeninformationen aktualisieren
        For i = 0 To MAXARRAYINDEX
            m_stellenProEbeneArray(i) = fillMask(strFormat, aZeichen(i))
            If m_stellenProEbeneArray(i) > 0 Then
                ' The flag strings hold one character per present level in mask order, "Y" for
                ' numeric and "R" for right-aligned, so mask "1122PPPPI" needs four characters in
                ' each.
                If CStr(strNumerisch(index)) = "Y" Then
                    maskeNum(i) = True
                Else
                    maskeNum(i) = False
                End If
                If CStr(strAlignment(index)) = "R" Then
                    maskeAlignRight(i) = True
                Else
                    maskeAlignRight(i) = False
                End If

                index += 1
                m_OZMaskeFormat &= aZeichen(i).ToString.PadLeft(m_stellenProEbeneArray(i), aZeichen(i)) & "."
            Else
                ' Absent levels get numeric False and right-aligned True, matching what WriteXml
                ' later stores for them.
                maskeNum(i) = False
                maskeAlignRight(i) = True
            End If
        Next

        m_OZMaskeFormat = m_OZMaskeFormat.Substring(0, m_OZMaskeFormat.Length - 1)

        CreatePattern()
    End Sub
#End Region

    Public Overrides Sub FülleOptionenForm(ByRef frmOptionsForm As frmOptions, ByVal schreibgeschuetzt As Boolean)
        'Formularfelder füllen
        frmOptionsForm.cbxNorm.SelectedIndex = 2
        ' Spinners and comboboxes are listed in level order 1-5, P, I, matching indices 0-6 of the
        ' arrays.
        frmOptionsForm.nud5.Value = 0
        frmOptionsForm.nudP.Value = 1
        frmOptionsForm.nudI.Value = 0

        frmOptionsForm.nud1.Value = 0
        frmOptionsForm.nud2.Value = 0
        frmOptionsForm.nud3.Value = 0
        frmOptionsForm.nud4.Value = 0

        frmOptionsForm.nud1.Value = m_stellenProEbeneArray(0)
        frmOptionsForm.nud2.Value = m_stellenProEbeneArray(1)
        frmOptionsForm.nud3.Value = m_stellenProEbeneArray(2)
        frmOptionsForm.nud4.Value = m_stellenProEbeneArray(3)
        frmOptionsForm.nud5.Value = m_stellenProEbeneArray(4)
        frmOptionsForm.nudP.Value = m_stellenProEbeneArray(5)
        frmOptionsForm.nudI.Value = m_stellenProEbeneArray(6)

        ' CInt(True) is -1 in Visual Basic, so Math.Abs maps True to index 1 and False to index 0.
        frmOptionsForm.cbxNum1.SelectedIndex = Math.Abs(CInt(maskeNum(0)))
        frmOptionsForm.cbxNum2.SelectedIndex = Math.Abs(CInt(maskeNum(1)))
        frmOptionsForm.cbxNum3.SelectedIndex = Math.Abs(CInt(maskeNum(2)))
        frmOptionsForm.cbxNum4.SelectedIndex = Math.Abs(CInt(maskeNum(3)))
        frmOptionsForm.cbxNum5.SelectedIndex = Math.Abs(CInt(maskeNum(4)))
        frmOptionsForm.cbxNumP.SelectedIndex = Math.Abs(CInt(maskeNum(5)))
        frmOptionsForm.cbxNumI.SelectedIndex = Math.Abs(CInt(maskeNum(6)))

        frmOptionsForm.cbxAlign1.SelectedIndex = Math.Abs(CInt(maskeAlignRight(0)))
        frmOptionsForm.cbxAlign2.SelectedIndex = Math.Abs(CInt(maskeAlignRight(1)))
        frmOptionsForm.cbxAlign3.SelectedIndex = Math.Abs(CInt(maskeAlignRight(2)))
        frmOptionsForm.cbxAlign4.SelectedIndex = Math.Abs(CInt(maskeAlignRight(3)))
        frmOptionsForm.cbxAlign5.SelectedIndex = Math.Abs(CInt(maskeAlignRight(4)))
        frmOptionsForm.cbxAlignP.SelectedIndex = Math.Abs(CInt(maskeAlignRight(5)))
        frmOptionsForm.cbxAlignI.SelectedIndex = Math.Abs(CInt(maskeAlignRight(6)))

        'Sperren der Formularfeller falls Schreibschutz erwünscht
        If schreibgeschuetzt Then
            ' In read-only mode the norm selection and all width spinners are locked.
            frmOptionsForm.cbxNorm.Enabled = False
            frmOptionsForm.nud1.Enabled = False
            frmOptionsForm.nud2.Enabled = False
            frmOptionsForm.nud3.Enabled = False
            frmOptionsForm.nud4.Enabled = False
            frmOptionsForm.nud5.Enabled = False
            frmOptionsForm.nudP.Enabled = False
            frmOptionsForm.nudI.Enabled = False
            ' Only numeric comboboxes still showing index 0 (not numeric) are locked; those at
            ' index 1 and all alignment comboboxes remain editable.
            If frmOptionsForm.cbxNum1.SelectedIndex = 0 Then frmOptionsForm.cbxNum1.Enabled = False
            If frmOptionsForm.cbxNum2.SelectedIndex = 0 Then frmOptionsForm.cbxNum2.Enabled = False
            If frmOptionsForm.cbxNum3.SelectedIndex = 0 Then frmOptionsForm.cbxNum3.Enabled = False
            If frmOptionsForm.cbxNum4.SelectedIndex = 0 Then frmOptionsForm.cbxNum4.Enabled = False
            If frmOptionsForm.cbxNum5.SelectedIndex = 0 Then frmOptionsForm.cbxNum5.Enabled = False
            If frmOptionsForm.cbxNumP.SelectedIndex = 0 Then frmOptionsForm.cbxNumP.Enabled = False
            If frmOptionsForm.cbxNumI.SelectedIndex = 0 Then frmOptionsForm.cbxNumI.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Liefert die Anzahl der Hierarchieebenen zurück
    ''' </summary>
    Public Overrides Function AnzahlHierarchieebenen() As Integer
        Return m_anzEbenen
    End Function

    ''' <summary>
    ''' Konvertiert alle GAEB-konformen OZ's in das GAEB-Formatter-konforme Format zur Verwendung als lokale OZ Abgleichen
    ''' </summary>
    Public Overrides Function GAEB2GAEBFormatterKonform(ByRef strGAEB As String) As String
        Dim i As Integer
        Dim startIndex As Integer = 0
        Dim strSeq As String
        Dim result As String = ""

        ' The argument is ByRef, so the caller's string is padded in place to the short mask
        ' length before slicing.
        strGAEB = strGAEB.PadRight(GetShortMaskStringGAEB.Length)

        For i = 0 To MAXARRAYINDEX
            If m_stellenProEbeneArray(i) > 0 Then
                ' Cuts the level at its columns; startIndex also advances for absent levels, where
                ' it adds 0.
                strSeq = strGAEB.Substring(startIndex, m_stellenProEbeneArray(i)).Trim

                If IsNumeric(strSeq) Then
                    ' Numbers lose leading zeros and are right-aligned with spaces: with mask
                    ' "1122PPPPI", "01 2  12A" becomes " 1 2  12A".
                    result &= CInt(strSeq).ToString.PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i < 6 AndAlso strSeq = "" Then
                    result &= "0".PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i = 6 AndAlso strSeq = "" Then
                    result &= "".PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf Regex.IsMatch(strSeq, "[A-Za-z\s]") Then
                    ' Any slice with at least one letter or inner space is upper-cased and
                    ' right-aligned.
                    result &= strSeq.ToUpper.PadLeft(m_stellenProEbeneArray(i), " "c)
                Else
                    ' Reached for slices with neither a number nor a letter or space, such as "-".
                    Throw New InvalidFormatException
                End If
            End If
            startIndex += m_stellenProEbeneArray(i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Prüft, ob das übergebene Formatierte OZ-Format der eingestellten Abstimmung entspricht
    ''' </summary>
    ''' <param name="strOrdnungszahl">Formatierte Oerdnungszahl</param>
    ''' <returns>True, wenn OZ-Format zur eingestellten Maske passt</returns>
    Public Overrides Function CheckFormattedOZ(ByVal strOrdnungszahl As String) As Boolean

        ' Empty input is rejected; otherwise the first match must span the whole string, so every
        ' present level needs its dot separator: "1..12." fits "1122PPPPI", "1.2" does not.
        Return (strOrdnungszahl.Length > 0 AndAlso Regex.Match(strOrdnungszahl, m_regExpMusterFormat).Length = strOrdnungszahl.Length)
    End Function

    ''' <summary>
    ''' Wandelt ein OZ aus dem Formatierten Format in GAEB-Format um. 
    ''' </summary>
    ''' <param name="i_nullen">Setzen der Faktoren mit nullen auffüllen </param>
    ''' <remarks>Kann für GAEB-Import verwendet werden</remarks>
    Public Overrides Function Formatted2GAEB(ByVal strOrdnungszahl As String, Optional ByVal i_nullen As Boolean = False) As String
        Dim aOZSplit() As String
        Dim i As Integer
        Dim ebene As Integer
        Dim result As String = ""
        Dim FAus As Char

        ' Fill character used only for right-aligned numeric levels; True gives zero fill.
        If i_nullen = True Then
            FAus = "0"c
        Else
            FAus = " "c
        End If

        ' The pattern check guarantees that the number of dot-separated parts equals the number of
        ' present levels.
        If CheckFormattedOZ(strOrdnungszahl) = False Then
            Throw New InvalidFormatException(Nachrichtensteuerung.FehlertextFalschesOZFormat(strOrdnungszahl, Me))
        End If

        ' Part i belongs to the i-th present level, which the loop finds in ebene.
        aOZSplit = strOrdnungszahl.Split("."c)
        ebene = 0
        For i = 0 To aOZSplit.GetUpperBound(0)
            ' Underscores in the dotted form stand for spaces in the fixed-width form.
            aOZSplit(i) = aOZSplit(i).Replace("_", " ")

            ' Skips absent levels so that each part lands on its own level index.
            While m_stellenProEbeneArray(ebene) = 0
                ebene += 1
            End While

            If ebene < 6 Then 'P und I separat behadeln für auffüllen von 0
                ' Numeric parts lose leading zeros before padding; an empty part stays empty and
                ' is fully padded.
                If IsNumeric(aOZSplit(i)) Then aOZSplit(i) = CInt(aOZSplit(i)).ToString

                'Ausrichtung berücksichtigen
                If maskeAlignRight(ebene) Then
                    'rechtsbündig
                    If maskeNum(ebene) = True Then
                        ' With mask "1122PPPPI", all levels numeric and right-aligned, "1.2.12.a"
                        ' gives "01020012A" with zero fill and " 1 2  12A" without.
                        result &= aOZSplit(i).ToUpper.Trim.PadLeft(m_stellenProEbeneArray(ebene), FAus)
                    Else
                        result &= aOZSplit(i).ToUpper.Trim.PadLeft(m_stellenProEbeneArray(ebene), " "c)
                    End If
                Else
                    'linksbündig
                    result &= aOZSplit(i).ToUpper.Trim.PadRight(m_stellenProEbeneArray(ebene), " "c)
                End If
            Else
                'Ausrichtung berücksichtigen
                If maskeAlignRight(ebene) = True Then
                    result &= aOZSplit(i).ToUpper.Trim.PadLeft(m_stellenProEbeneArray(ebene), " "c)
                Else
                    result &= aOZSplit(i).ToUpper.Trim.PadRight(m_stellenProEbeneArray(ebene), " "c)
                End If
            End If

            ebene += 1
        Next

        Return result

    End Function

    ''' <summary>
    ''' Wandelt ein OZ aus dem GAEB-Format in das eingestellte Format in diesem OZFormatter um
    ''' </summary>
    ''' <remarks>Kann für GAEB-Export verwendet werden</remarks>
    Public Overrides Function GAEB2Formatted(ByVal strOrdnungszahl As String) As String
        Dim i As Integer
        Dim startIndex As Integer = 0
        Dim strSeq As String
        Dim result As String = ""

        'GAEB-Formate sind kürzer, allerdings kann ein Format im admin auch kürzer sein!
        If strOrdnungszahl.Length > m_OZMaskeGAEB.Length Then
            ' Input longer than the full mask is rejected; shorter input is allowed and yields
            ' fewer levels.
            Throw New InvalidFormatException()
        End If

        For i = 0 To MAXARRAYINDEX
            'Hier nicht null, da Strukturebenen sperat behandelt werden müssen.
            If m_stellenProEbeneArray(i) > 0 Then
                ' Cuts the level at its columns, so the input length has to fall on a level
                ' boundary.
                strSeq = strOrdnungszahl.Substring(startIndex, m_stellenProEbeneArray(i)).Trim

                If IsNumeric(strSeq) Then
                    result &= CInt(strSeq).ToString & "."
                ElseIf i < 6 AndAlso strSeq = "" Then
                    ' An empty level keeps only its dot, so "01  0012A" becomes "1..12.A" for mask
                    ' "1122PPPPI".
                    result &= "."
                ElseIf i = 6 AndAlso strSeq = "" Then
                    result &= "."
                ElseIf Regex.IsMatch(strSeq, "[A-Za-z\s]") Then
                    result &= strSeq.ToUpper & "."
                Else
                    Throw New InvalidFormatException()
                End If
            End If
            startIndex += m_stellenProEbeneArray(i)
            ' Stops once the input is used up: "0102" with mask "1122PPPPI" gives "1.2".
            If startIndex >= strOrdnungszahl.Length Then
                Exit For
            End If
        Next

        ' Removes the last dot added by the loop.
        Return result.Substring(0, result.Length - 1)
    End Function

    ''' <summary>
    ''' Ermittelt die Anzahl der Stellen pro Ebene des eingestellten Formats
    ''' </summary>
    ''' <param name="strFormat">String, der die Maskierung enthält</param>
    ''' <param name="zeichen">Form der Maskierung; typischerweise '1'; 'I' oder 'P'</param>
    Private Function fillMask(ByVal strFormat As String, ByVal zeichen As Char) As Integer
        Dim i As Integer

        ' Returns last minus first index plus one, or 0 when the character is absent: "P" in
        ' "1122PPPPI" spans indices 4 to 7, width 4.
        i = strFormat.IndexOf(zeichen)

        If i = -1 Then
            Return 0
        Else
            Return strFormat.LastIndexOf(zeichen) - i + 1
        End If
    End Function

#End Region

    Public Overrides Function GetStellenProEbeneArray() As Integer()
        Return m_stellenProEbeneArray
    End Function

#Region "GliederungARRAY indizieren"
    ''' <summary>
    ''' Aktueller OZFormatter verwendet ein Regexp-Pattern, um die Ordnungszahlen parsen zu können.
    ''' Daher reicht es nicht aus, nur die Stellen anzugeben.
    ''' </summary>
    Public Overrides Function HatIndex() As Boolean
        If m_stellenProEbeneArray(6) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region


End Class

<Serializable()> _
Public Class OZFormatter90
    Inherits OZFormatter

#Region "Constants and Properties"
    ''' <summary>
    ''' Index 0-3 are levels 1 to 4, index 4 is P and index 5 is I, matching aZeichen in
    ''' NewFormatter.
    ''' </summary>
    Private Const MAXARRAYINDEX As Integer = 5
    ''' <summary>
    ''' Maximum mask length for this format, trailing zeros included.
    ''' </summary>
    Private Const MAXSTELLEN As Integer = 9

    ''' <summary>
    ''' Column width per level from the mask; 0 means the level is absent.
    ''' </summary>
    Private m_stellenProEbeneArray(MAXARRAYINDEX) As Integer 'Index 0 - 5
    Private m_regExpMusterFormat As String
    Private m_OZMaskeGAEB As String
    Private m_OZMaskeFormat As String
    Private m_anzEbenen As Integer = 0

    ''' <summary>
    ''' Validates the mask and builds widths, pattern, display mask and level count in one pass; all
    ''' four are reset first, so it can be called again from ReadXml.
    ''' </summary>
    Private Sub NewFormatter(ByVal strFormat As String)

        Dim i As Integer
        Dim aZeichen As Char() = {"1"c, "2"c, "3"c, "4"c, "P"c, "I"c}

        'Formatstring prüfen
        If Regex.Match(strFormat, "1*2*3*4*P+I*0*").Length <> strFormat.Length OrElse strFormat.Length > MAXSTELLEN Then
            Throw New InvalidFormatException("Das Format der OZ-Maske ist unzulässig!")
        End If

        m_anzEbenen = 0
        m_OZMaskeFormat = ""
        m_regExpMusterFormat = ""
        m_OZMaskeGAEB = strFormat
        For i = 0 To MAXARRAYINDEX
            ' Width from the first to the last occurrence of the level character, 0 if absent.
            m_stellenProEbeneArray(i) = fillMask(strFormat, aZeichen(i))
            If m_stellenProEbeneArray(i) > 0 Then
                'Regexp-String erzeugen
                If i = 0 Then
                    'Erste Ebene aufgrund des obligatorischen Anfangspunktes = /d
                    m_regExpMusterFormat &= "\d{1," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                ElseIf i = 4 Then
                    'P
                    m_regExpMusterFormat &= "\d{1," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                ElseIf i < 5 Then
                    '2. - 4. Ebene
                    m_regExpMusterFormat &= "[\d\s]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                Else
                    'Ebene I
                    m_regExpMusterFormat &= "[a-zA-Z0-9\s]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                End If

                ' Appends the level as a run of its own character, for example "PPPP." for width
                ' 4.
                m_OZMaskeFormat &= aZeichen(i).ToString.PadLeft(m_stellenProEbeneArray(i), aZeichen(i)) & "."

                'NichtHierarchische Ebenen (P und I) nicht zählen
                If i < 4 Then
                    ' Only indices 0-3 count, so "1122PPPPI" gives two levels.
                    m_anzEbenen += 1
                End If
            End If
        Next

        ' Removes the trailing dot from the display mask; the following line cuts the
        ' four-character "[\.]" from the pattern, both guaranteed present by the required P.
        m_OZMaskeFormat = m_OZMaskeFormat.Substring(0, m_OZMaskeFormat.Length - 1)
        'Punktzeichen am Ende entfernen
        m_regExpMusterFormat = m_regExpMusterFormat.Substring(0, m_regExpMusterFormat.Length - 4)
    End Sub
#End Region

#Region "Constructors"
    Public Sub New()
        ' Default mask with two digits each for levels 1 and 2, four for P and one for I.
        NewFormatter("1122PPPPI")
    End Sub
    Public Sub New(ByVal strFormat As String)
        MyBase.New(strFormat)
        NewFormatter(strFormat)
    End Sub

    Public Sub New(ByRef frmOptionsForm As frmOptions)
        ' Uses only the mask text from the options form.
        MyClass.New(frmOptionsForm.lblMaske.Text)
    End Sub
#End Region

#Region "Public Functions"

    Public Overrides Sub ReadXml(ByVal reader As XmlReader)

        ' Steps past the wrapper start element onto OZMaske.
        reader.Read()

        If reader.MoveToContent() = XmlNodeType.Element AndAlso reader.LocalName = "OZMaske" Then
            m_OZMaskeGAEB = reader.ReadElementString("OZMaske")
        End If

        ' Rebuilds from the loaded mask, or from the current one if OZMaske is absent, such as the
        ' default after the parameterless constructor.
        NewFormatter(m_OZMaskeGAEB)

    End Sub

    Public Overrides Function GetStellenProEbeneArray() As Integer()
        Return m_stellenProEbeneArray
    End Function

    Public Overrides Function AnzahlHierarchieebenen() As Integer
        Return m_anzEbenen
    End Function

    Public Overrides Sub FülleOptionenForm(ByRef frmOptionsForm As frmOptions, ByVal schreibgeschuetzt As Boolean)

        'Formularfelder füllen
        frmOptionsForm.cbxNorm.SelectedIndex = 0
        ' This format has no level 5, so its spinner is always 0.
        frmOptionsForm.nud5.Value = 0
        frmOptionsForm.nudP.Value = 1
        frmOptionsForm.nudI.Value = 0

        frmOptionsForm.nud1.Value = 0
        frmOptionsForm.nud2.Value = 0
        frmOptionsForm.nud3.Value = 0
        frmOptionsForm.nud4.Value = 0
        frmOptionsForm.nud5.Value = 0

        frmOptionsForm.nudP.Value = m_stellenProEbeneArray(4)
        frmOptionsForm.nudI.Value = m_stellenProEbeneArray(5)
        frmOptionsForm.nud1.Value = m_stellenProEbeneArray(0)
        frmOptionsForm.nud2.Value = m_stellenProEbeneArray(1)
        frmOptionsForm.nud3.Value = m_stellenProEbeneArray(2)
        frmOptionsForm.nud4.Value = m_stellenProEbeneArray(3)

        'Sperren der Formularfeller falls Schreibschutz erwünscht
        If schreibgeschuetzt Then
            ' In read-only mode the norm selection and all width spinners are locked.
            frmOptionsForm.cbxNorm.Enabled = False
            frmOptionsForm.nud1.Enabled = False
            frmOptionsForm.nud2.Enabled = False
            frmOptionsForm.nud3.Enabled = False
            frmOptionsForm.nud4.Enabled = False
            frmOptionsForm.nud5.Enabled = False
            frmOptionsForm.nudP.Enabled = False
            frmOptionsForm.nudI.Enabled = False
        End If
    End Sub

    Public Overrides ReadOnly Property GetMaskStringGAEB() As String
        Get
            Return m_OZMaskeGAEB
        End Get
    End Property

    Public Overrides ReadOnly Property GetShortMaskStringGAEB() As String
        Get
            Return m_OZMaskeGAEB.Trim("0"c)
        End Get
    End Property


    Public Overrides ReadOnly Property GetMaskStringFormat() As String
        Get
            Return m_OZMaskeFormat
        End Get
    End Property

    ''' <summary>
    ''' Prüft, ob das übergebene Formatierte OZ-Format der eingestellten Abstimmung entspricht
    ''' </summary>
    ''' <param name="strOrdnungszahl">Formatierte Oerdnungszahl</param>
    ''' <returns>True, wenn OZ-Format zur eingestellten Maske passt</returns>
    Public Overrides Function CheckFormattedOZ(ByVal strOrdnungszahl As String) As Boolean

        Return (strOrdnungszahl.Length > 0 AndAlso Regex.Match(strOrdnungszahl, m_regExpMusterFormat).Length = strOrdnungszahl.Length)
    End Function

    ''' <summary>
    ''' Konvertiert alle GAEB-konformen OZ's in das GAEB-Formatter-konforme Format zur Verwendung als lokale OZ Abgleichen
    ''' </summary>
    Public Overrides Function GAEB2GAEBFormatterKonform(ByRef strGAEB As String) As String
        Dim i As Integer
        Dim startIndex As Integer = 0
        Dim strSeq As String
        Dim result As String = ""

        For i = 0 To MAXARRAYINDEX
            If m_stellenProEbeneArray(i) > 0 Then
                ' The argument is not padded here, so it must cover every level width.
                strSeq = strGAEB.Substring(startIndex, m_stellenProEbeneArray(i)).Trim

                If IsNumeric(strSeq) Then
                    result &= CInt(strSeq).ToString.PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i < 5 AndAlso strSeq = "" Then
                    result &= "0".PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i = 5 AndAlso strSeq = "" Then
                    result &= "".PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i = 5 AndAlso Regex.IsMatch(strSeq, "[A-Za-z]") Then
                    ' Letters are accepted only in level I; a letter in any other level ends in
                    ' the exception below.
                    result &= strSeq.ToUpper.PadLeft(m_stellenProEbeneArray(i), " "c)
                Else
                    Throw New InvalidFormatException
                End If
            End If
            startIndex += m_stellenProEbeneArray(i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Wandelt ein OZ aus dem Formatierten Format in GAEB-Format um. 
    ''' </summary>
    ''' <param name="i_nullen">Setzen der Faktoren mit nullen auffüllen </param>
    ''' <remarks>Kann für GAEB-Import verwendet werden</remarks>
    Public Overrides Function Formatted2GAEB(ByVal strOrdnungszahl As String, Optional ByVal i_nullen As Boolean = False) As String
        Dim aOZSplit() As String
        Dim i As Integer
        Dim ebene As Integer
        Dim result As String = ""
        Dim FAus As Char
        ' Fill character for levels 1 to 4 and P; True gives zero fill, False spaces.
        If i_nullen = True Then
            FAus = "0"c
        Else
            FAus = " "c
        End If

        If CheckFormattedOZ(strOrdnungszahl) = False Then
            Throw New InvalidFormatException(Nachrichtensteuerung.FehlertextFalschesOZFormat(strOrdnungszahl, Me))
        End If

        ' The pattern check guarantees one part per present level.
        aOZSplit = strOrdnungszahl.Split("."c)
        ebene = 0
        For i = 0 To aOZSplit.GetUpperBound(0)
            ' Skips absent levels so part i lands on its own level index.
            While m_stellenProEbeneArray(ebene) = 0
                ebene += 1
            End While

            If ebene < 5 Then 'P und I handeln. 
                'aufüllen mit b=0
                If IsNumeric(aOZSplit(i)) Then aOZSplit(i) = CStr(CInt(aOZSplit(i)))
                ' Indices 0-4 include P: with mask "1122PPPPI" and zero fill, "1.2.12.a" gives
                ' "01020012A". These parts are not upper-cased or trimmed.
                result &= aOZSplit(i).PadLeft(m_stellenProEbeneArray(ebene), FAus)
            Else
                'Großbuchstaben, alles andere mit Leerzeichen auffüllen
                result &= aOZSplit(i).ToUpper.Trim.PadLeft(m_stellenProEbeneArray(ebene), " "c)
            End If
            ' Moves past the current level so the next part maps to the next present level.
            ebene += 1
        Next

        Return result
    End Function

    ''' <summary>
    ''' Wandelt ein OZ aus dem GAEB-Format in das eingestellte Format in diesem OZFormatter um
    ''' </summary>
    ''' <remarks>Kann für GAEB-Export verwendet werden</remarks>
    Public Overrides Function GAEB2Formatted(ByVal strOrdnungszahl As String) As String
        Dim i As Integer
        Dim startIndex As Integer = 0
        Dim strSeq As String
        Dim result As String = ""

        'GAEB-Formate sind kürzer, allerdings kann ein Format im admin auch kürzer sein!
        If strOrdnungszahl.Length > m_OZMaskeGAEB.Length Then
            ' Input longer than the full mask is rejected; shorter input yields fewer levels.
            Throw New InvalidFormatException()
        End If

        For i = 0 To MAXARRAYINDEX
            'Hier nicht null, da Strukturebenen sperat behandelt werden müssen.
            If m_stellenProEbeneArray(i) > 0 Then
                Try
                    ' A level cut off by the end of the input is treated as empty instead of
                    ' failing.
                    strSeq = strOrdnungszahl.Substring(startIndex, m_stellenProEbeneArray(i)).Trim
                Catch
                    strSeq = ""
                End Try

                If IsNumeric(strSeq) Then
                    result &= CInt(strSeq).ToString & "."
                ElseIf i < 5 AndAlso strSeq = "" Then
                    ' An empty level 1 to 4 or P becomes "0", so "0102001" with mask "1122PPPPI"
                    ' reads P as empty and gives "1.2.0".
                    result &= "0."
                ElseIf i = 5 AndAlso strSeq = "" Then
                    result &= "."
                ElseIf i = 5 AndAlso Regex.IsMatch(strSeq, "[A-Za-z]") Then
                    result &= strSeq.ToUpper & "."
                Else
                    Throw New InvalidFormatException()
                End If
            End If
            startIndex += m_stellenProEbeneArray(i)
            ' Stops once the input is used up; absent levels add 0 to startIndex.
            If startIndex >= strOrdnungszahl.Length Then
                Exit For
            End If
        Next
        ' Removes the last dot added by the loop.
        Return result.Substring(0, result.Length - 1)
    End Function

    ''' <summary>
    ''' Ermittelt die Anzahl der Stellen pro Ebene des eingestellten Formats
    ''' </summary>
    ''' <param name="strFormat">String, der die Maskierung enthält</param>
    ''' <param name="zeichen">Form der Maskierung; typischerweise '1'; 'I' oder 'P'</param>
    Private Function fillMask(ByVal strFormat As String, ByVal zeichen As Char) As Integer
        Dim i As Integer

        ' Returns last minus first index plus one, or 0 when the character is absent.
        i = strFormat.IndexOf(zeichen)
        If i = -1 Then
            Return 0
        Else
            Return strFormat.LastIndexOf(zeichen) - i + 1
        End If
    End Function

#End Region

#Region "GliederungARRAY indizieren"
    ''' <summary>
    ''' Aktueller OZFormatter verwendet ein Regexp-Pattern, um die Ordnungszahlen parsen zu können.
    ''' Daher reicht es nicht aus, nur die Stellen anzugeben.
    ''' </summary>
    Public Overrides Function HatIndex() As Boolean
        If m_stellenProEbeneArray(5) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
