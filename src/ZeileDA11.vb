''' <summary>
''' stellt eine DA-Ausgabezeile mit Kennung 11 dar
''' </summary>
Public Class ZeileDA11ZA11
    Inherits ZeileDA11

    ''' <summary>
    ''' Each field holds one fixed-width column of the 80-character record and starts out as blanks
    ''' of that width, so a newly built line already serialises to full length.
    ''' </summary>
    Protected m_OZ As String = Space(9)
    Protected m_V As String = Space(1)
    Protected m_KZ As String = Space(1)
    Protected m_erläuterung As String = Space(9)
    Protected m_vorzeichen As String = Space(1)
    ''' <summary>
    ''' A default of 1000 means a factor of 1.0, because Ergebnis divides the factor by 1000; the
    ''' value is right-aligned as "  1000".
    ''' </summary>
    Protected m_faktor As String = "1000".PadLeft(6)
    Protected m_FNr As String = Space(2)
    Protected m_werte As String = Space(38)
    Protected m_blattNr As String = Space(4)
    Protected m_zeile As String = Space(1)
    Protected m_index As String = Space(1)
    Protected m_kommentar As String = Space(56)
    Protected m_besondVerw As String = Space(5)

    Protected m_kennung As String = "11"

    Public Sub New()
        ' When this setting is on, the factor is blanked to six spaces, which makes Ergebnis skip
        ' the multiplication and read the sign and values directly.
        If Benutzereinstellungen.GetInstance.KommentareSiemens = True Then
            m_faktor = "".PadLeft(6)
        End If
    End Sub

    Public Sub New(ByRef i_string As String)
        ' Padding shorter input keeps every Substring below in range, and characters past position
        ' 80 are ignored; because the parameter is ByRef, the caller's string gets padded as well.
        If i_string.Length < 80 Then i_string = i_string.PadRight(80)

        ' Each start index except that of kommentar is the previous start plus the previous width. For example, werte
        ' starts at 31 and is 38 wide, so blattNr starts at 69.
        m_kennung = i_string.Substring(0, 2)
        m_OZ = i_string.Substring(2, 9)
        m_V = i_string.Substring(11, 1)
        m_KZ = i_string.Substring(12, 1)
        m_erläuterung = i_string.Substring(13, 9)
        m_vorzeichen = i_string.Substring(22, 1)
        m_faktor = i_string.Substring(23, 6)
        m_FNr = i_string.Substring(29, 2)
        m_werte = i_string.Substring(31, 38)
        m_blattNr = i_string.Substring(69, 4)
        m_zeile = i_string.Substring(73, 1)
        m_index = i_string.Substring(74, 1)
        m_besondVerw = i_string.Substring(75, 5)
        ' Kommentar reads the same columns 13 to 68 that Erläuterung through Werte occupy
        ' (9+1+6+2+38 = 56), so both views of that span are loaded and ToString later picks one.
        m_kommentar = i_string.Substring(13, 56)

    End Sub

    ''' <summary>
    ''' Every field is copied, including Kennung and Kommentar, so the blank factor that the
    ''' parameterless constructor may set gets overwritten by Me.m_faktor.
    ''' </summary>
    Public Overridable Function Clone() As ZeileDA11ZA11
        Dim retVal As New ZeileDA11ZA11
        retVal.m_OZ = Me.m_OZ
        retVal.m_V = Me.m_V
        retVal.m_KZ = Me.m_KZ
        retVal.m_erläuterung = Me.m_erläuterung
        retVal.m_vorzeichen = Me.m_vorzeichen
        retVal.m_faktor = Me.m_faktor
        retVal.m_FNr = Me.m_FNr
        retVal.m_werte = Me.m_werte
        retVal.m_blattNr = Me.m_blattNr
        retVal.m_zeile = Me.m_zeile
        retVal.m_index = Me.m_index
        retVal.m_besondVerw = Me.m_besondVerw
        retVal.m_kennung = Me.m_kennung
        retVal.m_kommentar = Me.m_kommentar
        Return retVal
    End Function

    Public Overrides Function ToString() As String
        ' An asterisk in Kennzeichen marks a comment line whose Kommentar replaces the
        ' Erläuterung-to-Werte columns; with all fields at their widths, both branches give
        ' 2+9+1+1+56+4+1+1+5 = 80 characters.
        If m_KZ = "*" Then
            Return m_kennung & m_OZ & m_V & m_KZ & m_kommentar & m_blattNr & m_zeile & m_index & m_besondVerw
        Else
            Return m_kennung & m_OZ & m_V & m_KZ & m_erläuterung & m_vorzeichen & m_faktor & m_FNr & m_werte & m_blattNr & m_zeile & m_index & m_besondVerw
        End If
    End Function

    Public Function ToX31String() As String
        ' This blanks Kennung and OZ on the instance itself, so every later ToString call also
        ' omits them; call Clone first if the original values are still needed.
        m_kennung = Space(2)
        m_OZ = Space(9)
        Return ToString()
    End Function

    Public Overridable Property OZ() As String
        Get
            Return m_OZ
        End Get
        Set(ByVal Value As String)
            If Value.Length > 9 Then
                Throw New ZeileDAException("Die Ordnungszahl kann maximal 9 Stellen haben.")
            End If
            m_OZ = Value.PadRight(9)
        End Set
    End Property

    Public Property Kennzeichen() As String
        Get
            Return m_KZ
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 1 Then
                Throw New ZeileDAException("Das Kennzeichen muss genau 1 Stelle haben.")
            End If
            m_KZ = Value
        End Set
    End Property

    Public Property Erläuterung() As String
        Get
            Return m_erläuterung
        End Get
        Set(ByVal value As String)
            ' Umlauts are replaced before the length check, so the check applies to the converted
            ' text.
            Dim erl = WorksheetFunktionen.ErsetzeUmlaute(value)
            ' The shortened value is stored before the exception is raised, so a caller that
            ' catches it still has the first nine characters in the line.
            m_erläuterung = erl.PadRight(9).Substring(0, 9)
            If erl.Length > 9 Then
                Throw New ZeileDAException("Die Erläuterung '" & erl & "' ist zu lang und wurde auf 9 Stellen zu '" & Me.m_erläuterung & "' gekürzt.")
            End If
        End Set
    End Property

    Public Property Vorzeichen() As String
        Get
            Return m_vorzeichen
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 1 Then
                Throw New ZeileDAException("Das Vorzeichen muss genau 1 Stelle haben.")
            End If
            m_vorzeichen = Value
        End Set
    End Property

    Public Property Faktor() As String
        Get
            Return m_faktor
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 6 Then
                Throw New ZeileDAException("Der Faktor kann maximal 6 Stellen haben.")
            End If
            m_faktor = Value
        End Set
    End Property

    Public Property Formelnummer() As String
        Get
            Return m_FNr
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 2 Then
                Throw New ZeileDAException("Die Formelnummer muss genau 2 Stellen haben.")
            End If
            m_FNr = Value
        End Set
    End Property

    Public Property Werte() As String
        Get
            Return m_werte
        End Get
        Set(ByVal Value As String)
            If Value.Length > 38 Then
                Throw New ZeileDAException("Der Wertebereich kann maximal 38 Stellen haben.")
            End If
            m_werte = Value.PadRight(38)
        End Set
    End Property

    Public Property Kommentar As String
        Get
            Return m_kommentar
        End Get
        Set(value As String)
            If value.Length > 56 Then
                Throw New ZeileDAException("Der Kommentar kann maximal 56 Stellen haben.")
            End If
            m_kommentar = value.PadRight(56)
        End Set
    End Property

    Public ReadOnly Property Ergebnis() As Double
        Get
            ' A blank factor means the values column already holds the result: spaces and equals
            ' signs are trimmed, the sign is prefixed and the text is converted to Double, so sign
            ' "-" with values "25=" gives -25.
            If m_faktor.Trim = "" Then
                Return m_vorzeichen.Trim() & (m_werte.Trim(" ", "="))
            Else
                Dim VZ As String = m_vorzeichen
                Dim ascWert As Integer = Asc(VZ)

                ' Sign and factor form a number that is divided by 1000 and multiplied by the
                ' trimmed values, so factor "   500" with values "25=" gives 500 / 1000 * 25 =
                ' 12.5; non-numeric text raises an InvalidCastException.
                Return CDbl(m_vorzeichen.Trim & m_faktor.Trim) / 1000 * m_werte.Trim(" ", "=")
            End If
        End Get
    End Property


    Public Property BlattNummer() As String
        Get
            Return m_blattNr
        End Get
        Set(ByVal Value As String)
            If Value.Length > 4 Then
                Throw New ZeileDAException("Die Blattnummer kann maximal 4 Stellen haben.")
            End If
            ' Unlike the other setters, this one left-pads the sheet number with zeros, so "7" is
            ' stored as "0007".
            m_blattNr = Value.PadLeft(4, "0")
        End Set
    End Property

    Public Property Zeile() As String
        Get
            Return m_zeile
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 1 Then
                Throw New ZeileDAException("Die Zeile muss genau 1 Stelle haben.")
            End If
            m_zeile = Value
        End Set
    End Property

    Public Property Index() As String
        Get
            Return m_index
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 1 Then
                Throw New ZeileDAException("Der Index muss genau 1 Stelle haben.")
            End If
            m_index = Value
        End Set
    End Property

    Public Property BesondereVerwendung() As String
        Get
            Return m_besondVerw
        End Get
        Set(ByVal Value As String)
            If Not Value.Length = 5 Then
                Throw New ZeileDAException("Der Bereich zur besonderen Verwendung muss genau 5 Stellen haben.")
            End If
            m_besondVerw = Value
        End Set
    End Property

End Class

''' <summary>
''' The whole record is built once in the constructor and ToString only returns it, so later changes
''' to the position do not show up in the record.
''' </summary>
Public Class ZeileDA12ZA20
    Private m_zeile As String
    Private Const m_zakennung As String = "20"
    Private Const m_da12kennung As String = "12"

    Public Sub New(ByVal i_position As AuswertePosition, ByVal i_posInSpalten As Boolean, ByVal i_startWert As Integer)
        ' OZ and Kurztext are padded and then cut to 14 and 12 characters, so longer values are
        ' shortened here instead of being rejected.
        Dim OZ = i_position.GetAttribut(Of AttributOrdnungszahlGAEB).GetString().PadRight(14).Substring(0, 14)
        Dim V As Char = " "
        Dim kurztext = WorksheetFunktionen.ErsetzeUmlaute(i_position.GetAttribut(Of AttributKurztextLV).Wert).PadRight(12).Substring(0, 12)
        Dim KZ As Char = " "
        Dim mengeEinheit = Space(12)
        Dim FNDA = "091"
        ' The quantity is formatted with the user's decimal format twice, once followed by "=" for
        ' the command column and once right-aligned for the result; neither is cut, so overlong
        ' text makes the record longer.
        Dim befehl = (i_position.GetAttribut(Of AttributMengeAufmaß).Wert.ToString(Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString) & "=").PadRight(65)
        Dim ergebnis = i_position.GetAttribut(Of AttributMengeAufmaß).Wert.ToString(Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString).PadLeft(16)
        Dim werteBereich = Space(36)
        Dim zukunft = Space(3)
        Dim ZAdatenadresse As String = GetZeilenAdresse(i_position, i_posInSpalten, i_startWert)
        ' With every part at its padded width, the record is 4+14+1+12+1+12+3+65+16+36+3+7 = 174
        ' characters.
        m_zeile = m_da12kennung & m_zakennung & OZ & V & kurztext & KZ & mengeEinheit & FNDA & befehl & ergebnis & werteBereich & zukunft & ZAdatenadresse
    End Sub

    ''' <summary>
    ''' The flag picks the column number instead of the row number, and the start value is
    ''' subtracted, so sheet "12", row 27 and start 20 give "00012" &amp; "07" = "0001207"; an
    ''' offset of 100 or more widens the address.
    ''' </summary>
    Private Function GetZeilenAdresse(ByVal i_position As AuswertePosition, ByVal i_posInSpalten As Boolean, ByVal i_startWert As Integer) As String
        Dim blattNr As String = i_position.GetAttribut(Of AttributBlattNummer).GetString
        Dim zeileNr As String
        If i_posInSpalten = True Then
            zeileNr = (i_position.GetSpalteNr - i_startWert).ToString
        Else
            zeileNr = (i_position.GetZeileNr - i_startWert).ToString
        End If
        Return blattNr.PadLeft(5, "0") & zeileNr.PadLeft(2, "0")
    End Function

    Public Overrides Function ToString() As String
        Return Me.m_zeile
    End Function
End Class

Public Class ZeileDA12ZA00
    Private m_zeile As String

    ''' <summary>erzeugt eine ZA00-Zeile mit dem angegebenen Bereich zur besonderen Verwendung</summary>
    Public Sub New(ByVal i_BV As String)
        Dim zakennung = "00"
        Dim OZ = Space(8)
        Dim fnd = "23.004"
        Dim BV As String
        Dim zukunft = Space(4)
        ' Padding and then cutting yields exactly 60 characters, so longer text is shortened.
        BV = i_BV.PadRight(60).Substring(0, 60)
        ' The layout is 2 code characters, 8 blanks, the 6-character "23.004", 4 blanks and 60
        ' characters for special use, which makes 80 in total.
        m_zeile = zakennung & OZ & fnd & zukunft & BV
    End Sub

    Public Overrides Function ToString() As String
        Return Me.m_zeile
    End Function
End Class

Public Class ZeileDA12ZA01
    Private m_zeile As String
    Private Const m_zakennung As String = "01"
    Private Const m_da12kennung As String = "12"

    ''' <summary>erzeugt eine DA12-Zeile mit im Formatter angegebener Maske</summary>
    Public Sub New(ByRef i_formatter As OZFormatter)
        Dim zukunft1 = Space(14)
        Dim zukunft2 = Space(14)
        Dim KZ As Char = " "
        Dim V As Char = " "
        Dim V2 As Char = " "
        Dim OG As String
        OG = i_formatter.GetShortMaskStringGAEB.PadRight(14)
        ' OG is padded but not cut, so the record is 2+2+14+14+1+1+1+14 = 49 characters when the
        ' mask has at most 14 characters, and longer otherwise.
        m_zeile = m_da12kennung & m_zakennung & zukunft1 & zukunft2 & KZ & V & V2 & OG
    End Sub

    Public Overrides Function ToString() As String
        Return Me.m_zeile
    End Function
End Class
