''' <summary>
''' Models the fixed-width lines of a DA11 quantity file and builds them. Every line type derives
''' from ZeileDA11 and renders its whole line through ToString, which starts with the line's
''' two-character record type. ZeileDA11Fabrik parses an existing line by that prefix, creates the
''' header line for export, and turns one AuswertePosition into one or more quantity lines, cloning
''' the previous line for formula continuations and comment lines. Property setters enforce the
''' field widths and raise ZeileDAException. ErzeugeZeile11 catches those exceptions and appends
''' their messages to the caller's error list, so one bad field does not stop the export.
''' </summary>
Public Class ZeileDA11ZA00
    Inherits ZeileDA11

    ''' <summary>
    ''' Field widths 8, 6, 4, 51 and 9 plus the two-character type give the 80-character header
    ''' line, and the initial values keep every field at its width even if no setter is called.
    ''' </summary>
    Private m_auftrag As String = Space(8)
    Private m_VBNummer As String = "23.003"
    Private m_ausgabe As String = Space(4)
    ''' <summary>
    ''' Protected so ZeileDA1SZA00 can reuse the same 60 characters as a 46-character heading and a
    ''' 14-character mask.
    ''' </summary>
    Protected m_überschrift As String = Space(51)
    Protected m_OZMaske As String = Space(9)

    Public Sub New()
        m_überschrift = Space(51)
        m_OZMaske = Space(9)
    End Sub

    ''' <summary>
    ''' Shorter input is padded to 80 so each Substring stays in range, and because the parameter is
    ''' ByRef the caller's variable receives the padded text. The first two characters are not kept,
    ''' so a line read with type HN is written back as 00.
    ''' </summary>
    Public Sub New(ByRef i_string As String)
        If i_string.Length < 80 Then i_string = i_string.PadRight(80)
        m_auftrag = i_string.Substring(2, 8)
        m_VBNummer = i_string.Substring(10, 6)
        m_ausgabe = i_string.Substring(16, 4)
        m_überschrift = i_string.Substring(20, 51)
        m_OZMaske = i_string.Substring(71, 9)
    End Sub

    ''' <summary>
    ''' With every field at its width the result is 2+8+6+4+51+9 = 80 characters.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "00" & m_auftrag & m_VBNummer & m_ausgabe & m_überschrift & m_OZMaske
    End Function

    Public Property Auftrag() As String
        Get
            Return m_auftrag
        End Get
        Set(ByVal Value As String)
            ' Shorter values are padded with spaces to 8, while longer ones are rejected rather
            ' than cut.
            If Value.Length > 8 Then
                Throw New ZeileDAException("Der Auftrag kann maximal 8 Stellen haben.")
            End If
            m_auftrag = Value.PadRight(8)
        End Set
    End Property
    Public Property VBNummer() As String
        Get
            Return m_VBNummer
        End Get
        Set(ByVal Value As String)
            ' Must be exactly 6 characters and is stored unpadded.
            If Value.Length <> 6 Then
                Throw New ZeileDAException("Die VB-Nummer muss genau 6 Stellen haben.")
            End If
            m_VBNummer = Value
        End Set
    End Property
    Public Property Ausgabe() As String
        Get
            Return m_ausgabe
        End Get
        Set(ByVal Value As String)
            If Value.Length <> 4 Then
                Throw New ZeileDAException("Die VB-Ausgabe muss genau 4 Stellen haben.")
            End If
            m_ausgabe = Value
        End Set
    End Property
    Public Overridable Property Überschrift() As String
        Get
            Return m_überschrift
        End Get
        Set(ByVal Value As String)
            ' Unlike the other fields, an overlong heading is cut to 51 characters without an
            ' exception.
            If Value.Length > 51 Then
                Dim strÜberschrift As String = Value.Substring(0, 51)
                m_überschrift = strÜberschrift
            Else
                m_überschrift = Value.PadRight(51)
            End If
        End Set
    End Property
    Public Overridable Property OZMaske() As String
        Get
            Return m_OZMaske
        End Get
        Set(ByVal Value As String)
            If Value.Length > 9 Then
                Throw New ZeileDAException("Die OZ-Maske kann maximal 9 Stellen haben.")
            End If
            ' Pads with zeros, not spaces, so 12 becomes 120000000.
            m_OZMaske = Value.PadRight(9, "0"c)
        End Set
    End Property
End Class
''' <summary>
''' Header variant whose heading is 46 and whose mask is 14 characters wide; since 46+14 equals
''' 51+9, the inherited ToString still yields 80 characters.
''' </summary>
Public Class ZeileDA1SZA00
    Inherits ZeileDA11ZA00

    ''' <summary>
    ''' The base constructor first sets the 51/9 widths, and these lines then replace them with
    ''' 46/14.
    ''' </summary>
    Public Sub New()
        m_überschrift = Space(46)
        m_OZMaske = Space(14)
    End Sub

    Public Overrides Property Überschrift() As String
        Get
            Return m_überschrift.Substring(0, 46)
        End Get
        Set(ByVal Value As String)
            If Value.Length > 46 Then
                Dim strÜberschrift As String = Value.Substring(0, 46)
                m_überschrift = strÜberschrift
            Else
                m_überschrift = Value.PadRight(46)
            End If
        End Set
    End Property
    Public Overrides Property OZMaske() As String
        Get
            Return m_OZMaske
        End Get
        Set(ByVal Value As String)
            If Value.Length > 14 Then
                Throw New ZeileDAException("Die OZ-Maske kann maximal 14 Stellen haben.")
            End If
            ' Zero padding as in the base, so 12 becomes 12000000000000.
            m_OZMaske = Value.PadRight(14, "0"c)
        End Set
    End Property
End Class
''' <summary>
''' End-of-file line consisting only of its type 99; LeseZeile builds it without reading the rest of
''' the input.
''' </summary>
Public Class ZeileDA11ZA99
    Inherits ZeileDA11

    Public Sub New()
    End Sub

    Public Overrides Function ToString() As String
        Return "99"
    End Function

End Class
''' <summary>
''' Common base returned by LeseZeile; the MustOverride ToString makes each line type produce its
''' own text.
''' </summary>
Public MustInherit Class ZeileDA11

    Protected Sub New()

    End Sub
    Public MustOverride Overrides Function ToString() As String

End Class
Public Class ZeileDA11ZA1E
    Inherits ZeileDA11ZA11

    ''' <summary>
    ''' Fifteen spaces written between the inherited line text and the room field.
    ''' </summary>
    Private m_space As String = Space(15)
    Private m_raum As String = Space(33)

    Sub New()
        m_kennung = "1E"
    End Sub
    ''' <summary>
    ''' The base parses the shared columns and the room is read from characters 90 to 122, so the
    ''' input must be at least 123 characters long or Substring throws.
    ''' </summary>
    Sub New(ByVal i_string As String)
        MyBase.New(i_string)
        m_kennung = "1E"
        m_raum = i_string.Substring(90, 33)
    End Sub

    Public Property Raum() As String
        Get
            Return m_raum
        End Get
        Set(ByVal Value As String)
            ' Umlauts are expanded before the length check, so Küche becomes Kueche with length 6.
            Dim strRaum As String = WorksheetFunktionen.ErsetzeUmlaute(Value)
            m_raum = strRaum.PadRight(33).Substring(0, 33)
            ' The field already holds the value cut to 33 characters when the exception is raised,
            ' so a caller that catches it, as ErzeugeZeile11 does, keeps the shortened room.
            If strRaum.Length > 33 Then
                Throw New ZeileDAException("Die Raumnummer '" & strRaum & "' ist zu lang und wurde auf 33 Stellen zu '" & m_raum & "' gekürzt.")
            End If
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' The room is appended twice, after the 15-space gap.
        Return MyBase.ToString() & m_space & m_raum & m_raum
    End Function
    ''' <summary>
    ''' Copies every inherited field and both room fields into a new 1E line; the base return type
    ''' lets ErzeugeZeile11 clone continuation lines without knowing the subtype.
    ''' </summary>
    Public Overrides Function Clone() As ZeileDA11ZA11
        Dim zeile As New ZeileDA11ZA1E
        With zeile
            .m_OZ = Me.m_OZ
            .m_V = Me.m_V
            .m_KZ = Me.m_KZ
            .m_erläuterung = Me.m_erläuterung
            .m_vorzeichen = Me.m_vorzeichen
            .m_faktor = Me.m_faktor
            .m_FNr = Me.m_FNr
            .m_werte = Me.m_werte
            .m_blattNr = Me.m_blattNr
            .m_zeile = Me.m_zeile
            .m_index = Me.m_index
            .m_besondVerw = Me.m_besondVerw
            .m_kennung = Me.m_kennung
            .m_kommentar = Me.m_kommentar
            .m_space = Me.m_space
            .m_raum = Me.m_raum
        End With
        Return zeile
    End Function
End Class
''' <summary>
''' Quantity line whose OZ spans 14 characters, kept as the 9 characters in m_OZ and the 5
''' characters in m_besondVerw.
''' </summary>
Public Class ZeileDA11ZA1S
    Inherits ZeileDA11ZA11

    Sub New()
        m_kennung = "1S"
    End Sub
    Sub New(ByVal i_string As String)
        MyBase.New(i_string)
        m_kennung = "1S"
    End Sub
    Sub New(ByVal i_zeile As ZeileDA11ZA1S)

    End Sub

    Public Overrides Property OZ() As String
        Get
            Return m_OZ & m_besondVerw
        End Get
        Set(ByVal Value As String)
            If Value.Length > 14 Then
                Throw New ZeileDAException("Die Ordnungszahl kann maximal 14 Stellen haben.")
            End If
            ' Example: 123456789AB is padded to 14 characters, giving 123456789 in m_OZ and AB
            ' plus three spaces in m_besondVerw; the getter joins the two parts back together.
            m_OZ = Value.PadRight(14).Substring(0, 9)
            m_besondVerw = Value.PadRight(14).Substring(9, 5)
        End Set
    End Property
End Class
Public Class ZeileDA11Fabrik
    Sub New()

    End Sub
    ''' <summary>
    ''' Chooses the line type by the first two characters. Input shorter than two characters makes
    ''' Substring throw, and any unlisted prefix, 1S included, raises a plain Exception rather than
    ''' ZeileDAException.
    ''' </summary>
    Public Shared Function LeseZeile(ByRef i_string As String) As ZeileDA11
        Select Case i_string.Substring(0, 2)
            Case "11"
                LeseZeile = New ZeileDA11ZA11(i_string)
            Case "1E"
                LeseZeile = New ZeileDA11ZA1E(i_string)
            Case "00", "HN"
                LeseZeile = New ZeileDA11ZA00(i_string)
            Case "99"
                LeseZeile = New ZeileDA11ZA99
            Case Else
                Throw New Exception("Die DA11-Zeile entspricht keinem bekannten Format.")
        End Select
    End Function

    ''' <summary>
    ''' Creates the header line for export. i_da11s selects the 46/14 layout, otherwise the 51/9
    ''' layout is used, and both get VB number 23.003.
    ''' </summary>
    Public Shared Function ErzeugeZeile00(ByRef i_formatter As OZFormatter, ByVal i_BV As String, ByVal i_2009 As Boolean, Optional ByVal i_da11s As Boolean = False) As ZeileDA11
        If i_da11s Then
            Dim zeile As New ZeileDA1SZA00
            zeile.VBNummer = "23.003"
            ' With this user setting on, the heading is left blank, and the setter pads the empty
            ' string to spaces.
            If Benutzereinstellungen.GetInstance.KommentareSiemens Then
                zeile.Überschrift = ""
            Else
                zeile.Überschrift = i_BV
            End If
            ' Without i_2009, Ausgabe and the OZ mask keep the spaces from the constructor; a
            ' formatter mask wider than the field throws ZeileDAException out of this method
            ' uncaught.
            If i_2009 Then
                zeile.Ausgabe = "2009"
                zeile.OZMaske = i_formatter.GetShortMaskStringGAEB
            End If
            Return zeile
        Else
            Dim zeile As New ZeileDA11ZA00
            zeile.VBNummer = "23.003"
            If Benutzereinstellungen.GetInstance.KommentareSiemens Then
                zeile.Überschrift = ""
            Else
                zeile.Überschrift = i_BV
            End If
            If i_2009 Then
                zeile.Ausgabe = "2009"
                zeile.OZMaske = i_formatter.GetShortMaskStringGAEB
            End If
            Return zeile
        End If
    End Function

    ''' <summary>
    ''' Builds the lines for one position. The first line carries OZ, sheet, location, explanation
    ''' and value, and formula chunks (only with i_S) and each comment line add cloned lines after
    ''' it, so the returned array always holds at least one line. Validation errors for room,
    ''' explanation and comments are added to i_fehlerliste instead of being thrown.
    ''' </summary>
    Public Shared Function ErzeugeZeile11(ByRef i_position As AuswertePosition _
                                              , ByVal i_zeilenZuBst As Boolean, ByVal i_startZeile As Integer, ByVal i_startSpalte As Integer _
                                              , ByRef i_fehlerliste As List(Of String), Optional ByVal i_E As Boolean = False _
                                              , Optional ByVal i_S As Boolean = False, Optional ByVal X31 As Boolean = False) As ZeileDA11ZA11()
        Dim zeilen(0) As ZeileDA11ZA11
        Dim index As Integer = 0

        Dim strRaum As String = ""
        ' #null# marks a missing remark attribute, so both an absent and an empty remark fall back
        ' to the room below.
        Dim strErläuterung As String = "#null#"

        If Not i_position.GetAttribut(Of AttributRaumNummer)() Is Nothing Then
            strRaum = i_position.GetAttribut(Of AttributRaumNummer).GetString
        End If

        If Not i_position.GetAttribut(Of AttributRaumbemerkung)() Is Nothing Then
            strErläuterung = i_position.GetAttribut(Of AttributRaumbemerkung).GetString
        End If

        ' i_E wins when both i_E and i_S are set.
        If i_E Then
            zeilen(index) = New ZeileDA11ZA1E
        ElseIf i_S Then
            zeilen(index) = New ZeileDA11ZA1S
        Else
            zeilen(index) = New ZeileDA11ZA11
        End If

        If X31 Then
            zeilen(index).OZ = ""    ' Die Position kann bereits für ein X31 benötigt worden sein, daher darf die OZ nicht verwendet werden.
        Else
            zeilen(index).OZ = i_position.GetAttribut(Of AttributOrdnungszahlGAEB).GetString
        End If

        zeilen(index).BlattNummer = i_position.GetAttribut(Of AttributBlattNummer).Wert.ToString

        ' i_zeilenZuBst swaps roles: Index gets the column offset and Zeile the row offset,
        ' otherwise the reverse. Offsets below the start are clamped to 0 and one is added before
        ' the conversion, so row 12 with start row 10 passes 3.
        If i_zeilenZuBst Then
            zeilen(index).Index = Math.Max(i_position.GetSpalteNr - i_startSpalte, 0).ToString
            zeilen(index).Zeile = AufmaßLayout.KonvSpaltenNrInBuchstabe(Math.Max(i_position.GetZeileNr - i_startZeile, 0) + 1)
        Else
            zeilen(index).Index = Math.Max(i_position.GetZeileNr - i_startZeile, 0).ToString
            zeilen(index).Zeile = AufmaßLayout.KonvSpaltenNrInBuchstabe(Math.Max(i_position.GetSpalteNr - i_startSpalte, 0) + 1)
        End If

        ' Only 1E lines have a room; an overlong room is recorded in the error list and the
        ' shortened value stays set.
        If i_E Then
            Try
                CType(zeilen(index), ZeileDA11ZA1E).Raum = strRaum
            Catch ex As ZeileDAException
                i_fehlerliste.Add(ex.Message)
            End Try
        End If
        Try
            ' The remark is used when present and non-empty, otherwise the room text, which may
            ' itself be empty.
            If Not strErläuterung = "#null#" And Not strErläuterung = "" Then
                zeilen(index).Erläuterung = strErläuterung
            Else
                zeilen(index).Erläuterung = strRaum
            End If
        Catch ex As ZeileDAException
            i_fehlerliste.Add(ex.Message)
        End Try

        zeilen(index).Formelnummer = "91"

        Dim strWerte As String
        If Not i_position.GetAttribut(Of AttributFormelAufmaß)() Is Nothing Then
            strWerte = i_position.GetAttribut(Of AttributFormelAufmaß).Wert.ToString
            ' Only 1S export splits long formulas over several lines, with at most 38 characters
            ' per chunk.
            If i_S Then
                If strWerte.Length >= 38 Then
                    While strWerte.Length >= 38
                        Dim strTeil As String = strWerte.Substring(0, 38)
                        ' Shortens the 38-character chunk from the right until it ends in a
                        ' character matched by the operator pattern and the next formula character
                        ' is not *, so a continuation line never starts with a multiplication
                        ' sign.
                        While strTeil.Length > 0 AndAlso (Not strTeil.Substring(strTeil.Length - 1) Like "[+(-)(*)/()]" OrElse (strWerte.Length > strTeil.Length AndAlso strWerte.Substring(strTeil.Length, 1) = "*")) 'Multiplikationszeichen darf nicht am Anfang der Folgezeile stehen
                            strTeil = strTeil.Substring(0, strTeil.Length - 1)
                        End While
                        ' If no such break exists, the full 38 characters are used.
                        If strTeil.Length = 0 Then strTeil = strWerte.Substring(0, 38)
                        strWerte = strWerte.Substring(strTeil.Length)
                        zeilen(index).Werte = strTeil
                        index += 1
                        ' Each chunk is written to the current line, and a clone of that line
                        ' becomes the next one, which the following chunk or the final rest
                        ' overwrites. Example: a 50-character formula broken after 30 characters
                        ' gives a 30-character line and a 20-character line ending in =.
                        ReDim Preserve zeilen(index)
                        zeilen(index) = zeilen(index - 1).Clone
                    End While
                End If
                ' The loop runs while 38 or more characters remain, so a rest of exactly 38 is
                ' split again; if that rest is consumed whole, the last line holds only =.
                zeilen(index).Werte = strWerte & "="
            Else
                ' Outside 1S export, a formula of 38 or more characters is reported and replaced
                ' by the quantity, formatted with the user's decimal setting.
                If strWerte.Length >= 38 Then
                    i_fehlerliste.Add("Blatt " & zeilen(index).BlattNummer & ", " & _
                                      "Position " & zeilen(index).OZ & ", " & _
                                      "Formel: " & strWerte & ": " & _
                                      "Die Formel ist zu lang für den Export. Es wurde nur das Ergebnis übernommen.")
                    zeilen(index).Werte = i_position.GetAttribut(Of AttributMengeAufmaß).Wert.ToString(Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString) & "="
                Else
                    zeilen(index).Werte = strWerte & "="
                End If
            End If
        Else
            zeilen(index).Werte = i_position.GetAttribut(Of AttributMengeAufmaß).Wert.ToString(Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString) & "="
        End If
        ' Each line-feed-separated comment line becomes its own line, cloned from the line before
        ' it and marked with Kennzeichen *.
        If Not i_position.GetAttribut(Of AttributKommentarMenge)() Is Nothing Then
            Dim strKommentare() As String = i_position.GetAttribut(Of AttributKommentarMenge).GetString.Split(vbLf)
            For Each strKommentar As String In strKommentare
                index += 1
                ReDim Preserve zeilen(index)
                zeilen(index) = zeilen(index - 1).Clone
                Try
                    zeilen(index).Kommentar = strKommentar
                    zeilen(index).Kennzeichen = "*"
                Catch ex As ZeileDAException
                    i_fehlerliste.Add(ex.Message)
                End Try
            Next
        End If
        Return zeilen
    End Function
End Class
''' <summary>
''' Raised by field setters when a value does not fit; the parameterless constructor uses a generic
''' export error message.
''' </summary>
Public Class ZeileDAException
    Inherits ApplicationException

    Sub New()
        MyBase.New("Fehler beim Export!")
    End Sub

    Sub New(ByVal messageValue As String)
        MyBase.New(messageValue)
    End Sub

End Class
