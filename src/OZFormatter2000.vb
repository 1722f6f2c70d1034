Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Basisklasse für verschiedene FormatierungsKlassen
''' Fasst ihre öffentliche Schnittstelle zusammen
''' Erbt von IXMLSerializable, um als Workbook XML-Property verwendet werden zu können
''' </summary>
<Serializable()> _
Public MustInherit Class OZFormatter
    Implements IXmlSerializable

    ''' <summary>
    ''' Thrown by the check and conversion methods when a number or a mask does not fit. The
    ''' parameterless form carries a generic message.
    ''' </summary>
    Public Class InvalidFormatException
        Inherits ApplicationException

        ''' <summary>
        ''' Der Parameter-lose CTOR der Exception Klasse
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New("Die Ordnungszahl hat ein unzulässiges Format.")
        End Sub

        ''' <summary>
        ''' CTOR mit zusätzlicher Fehlerinformation
        ''' </summary>
        ''' <param name="messageValue"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub

    End Class

    Overridable Function GetSchema() As Xml.Schema.XmlSchema Implements Xml.Serialization.IXmlSerializable.GetSchema
        Throw New NotImplementedException()
    End Function

    Overridable Sub WriteXml(ByVal writer As Xml.XmlWriter) Implements Xml.Serialization.IXmlSerializable.WriteXml
        ' The wrapper element is named after the runtime type, and only the GAEB mask is written;
        ' every other field is derived from it.
        writer.WriteStartElement(Me.GetType.ToString)

        writer.WriteElementString("OZMaske", Me.GetMaskStringGAEB)
        writer.WriteEndElement()
    End Sub

    Overridable Sub ReadXml(ByVal reader As Xml.XmlReader) Implements Xml.Serialization.IXmlSerializable.ReadXml
        reader.ReadStartElement("GAEBInfo")
        reader.ReadElementString("Norm")
        reader.ReadElementString("OZMaske")
    End Sub

    Sub New()

    End Sub

    Public Sub XMLSerialize(ByVal Dateiname As String)
        Dim serializer As New XmlSerializer(Me.GetType)
        ' StreamWriter(Dateiname) creates the file, or overwrites it if it already exists.
        Dim writer As New StreamWriter(Dateiname)

        serializer.Serialize(writer, Me)

        writer.Flush()
        writer.Close()
    End Sub

#Region "CTOREN"
    Sub New(ByVal strFormat As String)

    End Sub

    Sub New(ByRef frmOptionsForm As frmOptions)

    End Sub
#End Region


    Public MustOverride Sub FülleOptionenForm(ByRef frmOptionsForm As frmOptions, ByVal schreibgeschuetzt As Boolean)

    ''' <summary>
    ''' Gibt aus einer 20-stelligen OZ den Hierarchie-String bis einschließlich gewünschter Ebene, z.B. "0001.0002" = GetHierarchieGAEB("0001.0002.00004",2)
    ''' </summary>
    ''' <param name="strOrdnungszahlGAEB"></param>
    ''' <param name="intEbene"></param>
    ''' <returns></returns>
    Function GetHierarchieGAEB(ByVal strOrdnungszahlGAEB As String, ByVal intEbene As Integer) As String
        Dim intStellen As Integer = 0

        ' Only slots 1 to 6 can be requested, so the index block can never be part of the prefix.
        If intEbene > 6 OrElse intEbene < 1 Then
            Throw New InvalidFormatException()
        End If

        ' Ebene counts array slots, zero-width ones included, not the levels that exist. Example:
        ' widths [2,2,0,0,0,4,1] with intEbene 2 give 2+2 = 4 characters, and intEbene 5 still
        ' gives 4.
        For i As Integer = 1 To intEbene
            intStellen += GetStellenProEbeneArray()(i - 1)
        Next

        ' The input must be at least this long, otherwise Substring throws.
        Return strOrdnungszahlGAEB.Substring(0, intStellen)
    End Function

    ''' <summary>
    ''' Gibt die Hierarchie bis zu einer Ebene entsprechend der Klasse zurück
    ''' </summary>
    ''' <param name="strOrdnungszahlFormat">Ordnungszahl</param>
    ''' <param name="intEbene">Ebene, bis zu der die Hierarchie zurückgegeben werden soll</param>
    ''' <returns>Hierarchie bis zu der Ebene</returns>
    ''' <remarks>Klasse von strOrdnungszahlFormat spielt nur bezüglich Leerstellen eine Rolle. Empfehlung: den für die Klasse gängigen "engsten" Typ übergeben - für VE_2000 also GAEB2000</remarks>
    Function GetHierarchieFormat(ByVal strOrdnungszahlFormat As String, ByVal intEbene As Integer) As String
        ' This is a round trip: the number is converted to the padded form, cut, and converted
        ' back. Example with "1122PPPPI": "1.2.30.A" becomes " 1 2  30A", level 2 cuts out " 1 2",
        ' and that is shown as "1.2". Input that does not match the mask throws
        ' InvalidFormatException.
        Return GAEB2Formatted(GetHierarchieGAEB(Formatted2GAEB(strOrdnungszahlFormat), intEbene))
    End Function

    ''' <summary>
    ''' Gibt die Ordnungszahl Hierarchiestufe zurück
    ''' </summary>
    ''' <param name="p_wert">Ordnungszahl</param>
    ''' <returns>Hierarchiestufne der Ordnungszahl</returns>
    ''' <remarks></remarks>
    Public Function GetHierarchiestufe(ByVal p_wert As String) As Integer
        ' A blank or whitespace-only number has level 0. Nothing is not allowed here because Trim
        ' is called on it.
        If p_wert.Trim = "" Then
            Return 0
        End If
        Dim intStufe As Integer = 1

        ' Every dot adds one level, so "1.2.30" is level 3; the mask is not consulted.
        For Each tmpZeichen As String In p_wert
            If tmpZeichen = "." Then
                intStufe += 1
            End If
        Next
        Return intStufe
    End Function
    ''' <summary>
    ''' Gibt Musterstring "1234 5  6" etc. für entsprechende Formatierung zurück für GAEB (sofern sinnvoll), für GAEBtrimmed wie GAEB, jedoch Führung Nullen ausgelassen
    ''' Beinhaltet Format-Typ, Ebenen und ggfs. Leerstellen nach Ebenentrenner usw.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property GetMaskStringGAEB() As String
    Public MustOverride ReadOnly Property GetShortMaskStringGAEB() As String
    ''' <summary>
    ''' Gibt Musterstring Anzeigeformat als String zurück, z.B. X_XX.X.X etc. entsprechend der Klasse und mit Leerstellen nach Punkten sofern gewünscht, für GAEB wie GAEBtrimmed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Maskentring beinhaltet Format-Typ, Ebenen und ggfs. Leerstellen nach Ebenentrenner usw. - Leerstellen nur, sofern sinnvoll und gewünscht</remarks>
    Public MustOverride ReadOnly Property GetMaskStringFormat() As String
    ''' <summary>Überprüft, ob die übergebene OZ der eigenen Formatangabe entspricht</summary>
    ''' <param name="strOrdnungszahl">Zu überprüfende OZ</param>
    ''' <returns>TRUE, der eigenen Format entspricht, v.a. einer regulären OZ; FALSE, wenn nicht</returns>
    ''' <remarks></remarks>
    Public MustOverride Function CheckFormattedOZ(ByVal strOrdnungszahl As String) As Boolean


    ''' <summary>
    ''' Formatiert eine Ordnungszahl so, dass sie konform der Klasse ist, insbesondere Führungsnullen aufgefüllt und Leerzeichen gelöscht sind
    ''' </summary>
    ''' <param name="strGAEB">OZ im GAEB-Format, also mit Nullen vorne und hinten (nicht in Whitespace)</param>
    ''' <returns>Die konform formatierte OZ; wirft InvalidFormatException, falls Format oder Inhalt der OZ unzulässig sind</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GAEB2GAEBFormatterKonform(ByRef strGAEB As String) As String

    ''' <summary>
    ''' Gibt das Array der Stellenzahlen pro Ebene zurück
    ''' </summary>
    ''' <returns>Array mit der Stellenzahl jeder Hierarchiestufe</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetStellenProEbeneArray() As Integer()


    ''' <summary>Gibt die Ordnungszahl in GAEB-Format de facto mit Punkten für Ebenstufen usw. zurück - wenn Formatterangabe und Übergabe nicht konsistent, kann etwas nicht konformes (nichthierarchisches) herauskommen</summary>
    ''' <param name="strOrdnungszahl">Ordnungszahl im GAEB-Format, also konsistent mit den Hierarchieebenen und rechts mit Nullen aufgefüllt</param>
    ''' <param name="i_nullen">Flag, ob mit Nullen statt Leerstellen aufgefüllt werden soll</param>
    ''' <returns>Ordnunszahl mit Leerstellen, wenn Null-Flag false und in der entsprechenden Hierarchieebene Nullen waren</returns>
    ''' <remarks>Wirft eine InvalidFormatException, falls eine Hierarchiestufe keine Nullen und ungleich Whitespaces enthält oder die OZ ein falsches Format gegeben ist/nicht regulär bzgl. des Formats ist - Führungsnullen werden unterdrückt!</remarks>
    Public MustOverride Function Formatted2GAEB(ByVal strOrdnungszahl As String, Optional ByVal i_nullen As Boolean = False) As String
    ''' <summary>Gibt die Ordnungszahl im aktuell angegebenen Format zurück - als Spezialfall kann somit GAEB2000 verwendet werden, um reguläre (ggfs. fehlerhafte, falls GAEBstrOrdnungszahl nicht konform ist) Ordnungszahlen zurückzugeben, falls ein Objekt des Typs GAEB_GAEB2000 übereben wird</summary>
    ''' <param name="strOrdnungszahl">gültige Ordnungszahl im übereinstimmenden Format des Formatterobjekts</param>
    ''' <returns>Ordnungszahl im GAEB-Format</returns>
    ''' <remarks>Berücksichtigt die Klassen-eigene Stellenanzahl und Gültigkeitsüberprüfungen nicht zwingend! Wirft InvalidFormatException, falls das Format der OZ nicht passt/verschrottet ist - Führungsnullen werden vervollständigt!</remarks>
    Public MustOverride Function GAEB2Formatted(ByVal strOrdnungszahl As String) As String

    ''' <summary>
    ''' Gibt die Anzahl Ebenen in der OZ zurück
    ''' </summary>
    ''' <returns>0 .. 5</returns>
    ''' <remarks></remarks>
    Public MustOverride Function AnzahlHierarchieebenen() As Integer

    ''' <summary>
    ''' Gibt zurück, ob die Ordnungszahl in Positionsformat verwendbar ist oder eine Hierarchie aus einer Hauptebene und einem Index ist
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function HatIndex() As Boolean

End Class

<Serializable()> _
Public Class OZFormatter2000
    Inherits OZFormatter


#Region "Konstanten"
    ''' <summary>
    ''' Arrays are declared by their upper bound, so the array has 7 slots: 0 to 4 for levels 1 to
    ''' 5, 5 for the P block and 6 for the index.
    ''' </summary>
    Private Const MAXARRAYINDEX As Integer = 6
    ''' <summary>
    ''' Upper limit for the length of the mask string, trailing zeros included.
    ''' </summary>
    Private Const MAXSTELLEN As Integer = 14
#End Region

#Region "Variables"

    ''' <summary>
    ''' Enthält die Stellen jeder Hierarchiestufe innerhalb der OZ
    ''' </summary>
    ''' <remarks>Es können bis zu 6 Stellenblöcke vorhanden sein, darin kann auch eine 7. Stufe als dranhängende Stellen sein</remarks>
    Private m_stellenProEbeneArray(MAXARRAYINDEX) As Integer

    ''' <summary>Enthält einen regulären Ausdruck, der überprüft, ob eine Ordnungszahl nach dem Format der konkreten Instanz von OZFormatter2000 formatiert ist</summary>
    ''' <remarks></remarks>
    Private m_regExpMusterFormat As String

    ''' <summary>Enthält den nach GAEB formatierten Maskstring für die OZ - 00n.00.0000 entspricht 3 Hierarchieebenen. plus Index-Positionen</summary>
    ''' <remarks>Entspricht nicht notwendig dem Format der konkreten Formatterklasse</remarks>
    Private m_OZMaskeGAEB As String

    ''' <summary>Contains the formatted OZ Mask as it will be seen by user - is set by NewFormatter</summary>
    ''' <remarks></remarks>
    Private m_OZMaskeFormat As String

    ''' <summary>
    ''' Contains Hierarchielevels of the OZ
    ''' </summary>
    ''' <remarks></remarks>
    Private m_anzEbenen As Integer = 0
#End Region


#Region "CTOR"
    ''' <summary>
    ''' Leaves all fields unset until ReadXml calls NewFormatter. XmlSerializer needs this
    ''' parameterless constructor.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Konstruktor für erstmalige Initialisierung mit Formatstring
    ''' </summary>
    ''' <param name="strFormat">Formatstring</param>
    ''' <remarks>Wirft InvalidFormatException, falls ungültiger Formatstring übergeben wird bzw. Options Form unbrauchbar ist</remarks>
    Sub New(ByVal strFormat As String)
        MyBase.New(strFormat)

        ' Throws InvalidFormatException for an unusable mask, so a constructed instance always has
        ' its widths, pattern and masks set.
        NewFormatter(strFormat)
    End Sub

    ''' <summary>
    ''' Konstruktor für erstmalige Initialisierung mit Frontend-Abfrge
    ''' FÜR DIESE VERSION KEINE WEITERE VERWENDUNG EMPFEHLENSWERT, DEN CTOR MIT FORMATSTRING VERWENDEN
    ''' </summary>
    ''' <param name="frmOptionsForm">Form zur Ermittlung der Stellenzahlen entsprechend</param>
    ''' <remarks>Wirft InvalidFormatException, falls ungültiger Formatstring übergeben wird bzw. Options Form unbrauchbar ist</remarks>
    Sub New(ByRef frmOptionsForm As frmOptions)
        ' Takes the mask from the label text of the form, so the label must hold a mask string
        ' such as "1122PPPPI".
        MyClass.New(frmOptionsForm.lblMaske.Text)
    End Sub
#End Region

#Region "IXmLSerializable-Implementierungsmethoden"
    Public Overrides Sub ReadXml(ByVal reader As XmlReader)

        'read the outermost element (here Class Name)
        reader.Read()

        'read the formatstamp element (only element left this version)
        If reader.MoveToContent() = XmlNodeType.Element AndAlso _
          reader.LocalName = "OZMaske" Then

            ' Only the GAEB mask is read. Widths, pattern and display mask are all rebuilt from it
            ' by NewFormatter.
            m_OZMaskeGAEB = reader.ReadElementString("OZMaske")
        End If

        'Maskstring is always GAEB - all other info is transient
        NewFormatter(m_OZMaskeGAEB)

    End Sub

    Private Sub NewFormatter(ByVal strFormat As String)
        Dim i As Integer
        Dim zeichen() As Char = {"1"c, "2"c, "3"c, "4"c, "5"c, "P"c, "I"c}

        'Formatstring muss nur aus Index 0 - 6 Formatkennzeichen bestehen - beim Erzeugen einer neuen Instanz
        If Regex.Match(strFormat, "1*2*3*4*5*P+I?0*").Length <> strFormat.Length _
                OrElse strFormat.Length > MAXSTELLEN Then
            ' A match as long as the whole string means the entire mask fits the pattern. For
            ' example, "1122PPPPI" passes, while "2211P" fails, and so does any mask longer than
            ' 14 characters.
            Throw New InvalidFormatException("Das Format der OZ-Maske ist unzulässig!")
        End If


        'Variablen setzen
        m_anzEbenen = 0
        m_regExpMusterFormat = ""
        m_OZMaskeFormat = ""
        m_OZMaskeGAEB = strFormat

        'Sortieren neuen Formatstring
        For i = 0 To MAXARRAYINDEX
            ' The pattern keeps each character contiguous, so the span from its first to its last
            ' occurrence is its count. For example, "1122PPPPI" gives [2,2,0,0,0,4,1]. Trailing
            ' zeros belong to no slot.
            m_stellenProEbeneArray(i) = fillMask(strFormat, zeichen(i))
            If m_stellenProEbeneArray(i) > 0 Then
                ' Only the 1 block needs at least one digit. Later blocks may be empty or may hold
                ' spaces or underscores for a reserved level, and the index also accepts letters.
                If i = 0 Then
                    'erste Ebene ist numerisch und mindestens 1-stellig
                    m_regExpMusterFormat &= "\d{1," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                ElseIf i < 6 Then
                    m_regExpMusterFormat &= "[\d\s_]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                Else
                    'Index
                    m_regExpMusterFormat &= "[a-zA-Z0-9\s_]{0," & m_stellenProEbeneArray(i).ToString & "}[\.]"
                End If
                ' Builds the display mask, for example "11.22.PPPP.I" for the mask above.
                m_OZMaskeFormat &= zeichen(i).ToString.PadLeft(m_stellenProEbeneArray(i), zeichen(i)) & "."
                ' P and index blocks do not count as hierarchy levels, so m_anzEbenen is 2 for
                ' "1122PPPPI".
                If i < 5 Then
                    m_anzEbenen += 1
                End If
            End If
        Next

        'hinteren (letzten) Trenner entfernen
        m_OZMaskeFormat = m_OZMaskeFormat.Substring(0, m_OZMaskeFormat.Length - 1)
        ' The four removed characters are exactly the trailing "[\.]". The last block therefore
        ' takes no dot after it, and a valid number has one dot fewer than it has blocks.
        m_regExpMusterFormat = m_regExpMusterFormat.Substring(0, m_regExpMusterFormat.Length - 4)
    End Sub
#End Region


#Region "Rückgmetode Arrays und Strings"


    ''' <summary>
    ''' Returns the internal array itself, not a copy, so changing its entries changes this
    ''' formatter.
    ''' </summary>
    Public Overrides Function GetStellenProEbeneArray() As Integer()
        Return m_stellenProEbeneArray
    End Function

    ''' <summary>Fills Options Form with the info of this object</summary>
    ''' <param name="frmOptionsForm"></param>
    ''' <param name="schreibgeschuetzt">disables the controls if set</param>
    Public Overrides Sub FülleOptionenForm(ByRef frmOptionsForm As frmOptions, ByVal schreibgeschuetzt As Boolean)

        frmOptionsForm.cbxNorm.SelectedIndex = 1    ' (=display) Deutscher Standard in Punkt-Format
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

        ' The controls are filled above even in read-only mode, so the form always shows this
        ' formatter's mask; the flag only disables them.
        If schreibgeschuetzt Then
            'nur Anzeige der OZMaske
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

    ''' <summary>
    ''' Gibt die Anzahl der Hierarchieebenen des Formatters zurück
    ''' </summary>
    ''' <returns>Anzahl Ebenen 0 - 5, ohne P- und Indexstellen</returns>
    ''' <remarks></remarks>
    Public Overrides Function AnzahlHierarchieebenen() As Integer
        ' Counts the blocks 1 to 5 that are present, so the result is 0 for a mask made only of P
        ' and I.
        Return m_anzEbenen
    End Function

    Public Overrides ReadOnly Property GetMaskStringGAEB() As String
        Get
            Return m_OZMaskeGAEB
        End Get
    End Property

    Public Overrides ReadOnly Property GetShortMaskStringGAEB() As String
        Get
            ' Only zeros are trimmed. A valid mask starts with 1 to 5 or P, so this removes just
            ' the trailing padding, for example "12PPI00" gives "12PPI".
            Return m_OZMaskeGAEB.Trim("0"c)
        End Get
    End Property

    Public Overrides ReadOnly Property GetMaskStringFormat() As String
        Get
            Return m_OZMaskeFormat
        End Get
    End Property


#End Region

#Region "Überprüfmethoden"

    Public Overrides Function CheckFormattedOZ(ByVal strOrdnungszahl As String) As Boolean
        ' The pattern is not anchored, so the match has to be exactly as long as the input to
        ' prove that the whole number fits; an empty string is always rejected. Example with mask
        ' "1122PPPPI": "1.2.30.A" and "1..30." pass, while "1.2.30" fails because the index part
        ' is missing.
        Return (strOrdnungszahl.Length > 0 AndAlso Regex.Match(strOrdnungszahl, m_regExpMusterFormat).Length = strOrdnungszahl.Length)
    End Function


    ''' <summary>Konvertiert GAEB in OZFormat2000</summary>
    ''' <param name="strGAEB">Ordnungszahl im GAEB-Format</param>
    ''' <returns>Ordnungszahl im OZFormat2000 konformem Format</returns>
    ''' <remarks>Wirft einen InvalidFormatException, falls die OZ unzulässige Gaebanteile enthält und eine Rückumwandlung nicht möglich wäre -> strGAEB dann nur Teil der OZ und nicht notwendigerweise reparierbar</remarks>
    Public Overrides Function GAEB2GAEBFormatterKonform(ByRef strGAEB As String) As String

        Dim intVon As Integer = 0
        Dim strTeil As String
        Dim strNewOZ As String = ""

        ' The parameter is passed ByRef, so the caller's string is replaced by the padded copy.
        ' Padding to the mask length without trailing zeros makes sure every block can be cut out.
        strGAEB = strGAEB.PadRight(GetShortMaskStringGAEB.Length)

        For i As Integer = 0 To MAXARRAYINDEX
            If m_stellenProEbeneArray(i) > 0 Then
                strTeil = strGAEB.Substring(intVon, m_stellenProEbeneArray(i)).Trim

                ' Example with "1122PPPPI": "0102    A" gives " 1 2   0A". Numbers are
                ' right-aligned with spaces and lose their leading zeros, an empty level becomes a
                ' right-aligned "0", an empty index stays blank, and letters are upper-cased.
                If IsNumeric(strTeil) Then
                    'numerisch: Zahl rechtsbündig einsetzen
                    strNewOZ &= CInt(strTeil).ToString.PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i < 6 AndAlso strTeil = "" Then
                    'vorgemerkt
                    'LEER einsetzen, sofern kein Index
                    strNewOZ &= "0".PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i = 6 AndAlso strTeil = "" Then
                    strNewOZ &= "".PadLeft(m_stellenProEbeneArray(i), " "c)
                ElseIf i = 6 AndAlso Regex.IsMatch(strTeil, "[A-Za-z\s]") Then
                    strNewOZ &= strTeil.ToUpper.PadLeft(m_stellenProEbeneArray(i), " "c)
                Else
                    'unzulässiger Inhalt -> abwehren
                    Throw New InvalidFormatException
                End If
            End If
            ' The offset also advances for zero-width slots, which adds nothing, so it always
            ' points at the start of the next block.
            intVon += m_stellenProEbeneArray(i)

        Next

        Return strNewOZ

    End Function

    ''' <summary>
    ''' Konvertiert Formatted2GAEB. Achtet dabei auf Nullen, wenn Check nullen auf True steht
    ''' <example>x.xx.x.x.xx.x[P]xx => xyyzwxxvvp[P]
    ''' besondere Vorsicht bei 9 in der ersten (Haupt)Hierarchiestufe, da diese auch bis 9999 anwachsen kann - dh die Stellenanzahl einer Ebene ändert sich - es wird die höchst mögliche Zahl der Ebene als 9-Zahl abgebildet, egal welche Zahl sie hat</example>
    ''' </summary>
    ''' <param name="strOrdnungszahl">Ordnungszahl im Format2000</param>
    ''' <param name="i_nullen">Flag, ob Nullen als Nullen ausgegeben werden sollen oder nicht (=Nullen aufgefüllt werden sollen)</param>
    ''' <returns>Ordnungszahl vollständig GAEB-konform formatiert </returns>
    Public Overrides Function Formatted2GAEB(ByVal strOrdnungszahl As String, Optional ByVal i_nullen As Boolean = False) As String

        Dim varOrdnungszahl() As String
        Dim varOrdnungszahlTeil As String
        Dim intGAEBEbene As Integer
        Dim strOrdnungszahlAmGAEB As String = ""
        Dim c_char As Char
        ' Levels 1 to 5 and the P block are padded with spaces by default, or with zeros when
        ' i_nullen is set. The index is always padded with spaces.
        If Not i_nullen Then
            c_char = " "c
        Else
            c_char = "0"c
        End If

        ' After this check the split yields exactly one part per non-zero slot, so the skip loop
        ' below never runs past slot 6.
        If Not CheckFormattedOZ(strOrdnungszahl) Then
            Throw New InvalidFormatException(Nachrichtensteuerung.FehlertextFalschesOZFormat(strOrdnungszahl, Me))
        End If

        varOrdnungszahl = strOrdnungszahl.Split(CChar("."))

        intGAEBEbene = 0
        For i As Integer = 0 To varOrdnungszahl.GetUpperBound(0)
            ' An underscore stands for a blank position and is treated like a space.
            varOrdnungszahlTeil = varOrdnungszahl(i).Replace("_", " ")

            'Leertstellen ("Ebenen") überspringen
            While m_stellenProEbeneArray(intGAEBEbene) = 0
                intGAEBEbene += 1
            End While
            If intGAEBEbene < 6 Then
                If IsNumeric(varOrdnungszahlTeil) Then
                    ' CInt drops leading zeros so that the value can be padded again, for example
                    ' "007" becomes "7".
                    varOrdnungszahlTeil = CInt(varOrdnungszahlTeil).ToString
                End If

                'Teil der Ebene GAEB-formatiert auffüllen
                strOrdnungszahlAmGAEB &= varOrdnungszahlTeil.Trim.PadLeft(m_stellenProEbeneArray(intGAEBEbene), c_char)
            Else
                'Char-Wert
                strOrdnungszahlAmGAEB &= varOrdnungszahlTeil.ToUpper.Trim.PadLeft(m_stellenProEbeneArray(intGAEBEbene), " "c)
            End If
            intGAEBEbene += 1
        Next

        Return strOrdnungszahlAmGAEB
    End Function

    ''' <summary>
    ''' Konvertiert die OZ in strOrdnungszahl vom GAEB2000 ins Zielformat der Klasse
    ''' </summary>
    ''' <param name="strOrdnungszahl">Ordnungszahl im GAEB-Format 2000</param>
    ''' <returns>Ordnungszahl im Zielformat der Klasse</returns>
    ''' <remarks></remarks>
    Public Overrides Function GAEB2Formatted(ByVal strOrdnungszahl As String) As String

        Dim intGAEBEbene As Integer
        Dim intGAEBPosition As Integer = 0
        Dim strOrdnungszahlTeil As String
        Dim strOrdnungszahlAmAnzeigeFormat As String = ""

        ' Only over-long input is rejected. Shorter input, such as a hierarchy prefix, is allowed
        ' and is converted up to where it ends.
        If strOrdnungszahl.Length > m_OZMaskeGAEB.Length Then
            Throw New InvalidFormatException
        End If

        For intGAEBEbene = 0 To MAXARRAYINDEX
            If m_stellenProEbeneArray(intGAEBEbene) > 0 Then
                ' The input must end on a block boundary, because a cut inside a block makes
                ' Substring throw.
                strOrdnungszahlTeil = strOrdnungszahl.Substring(intGAEBPosition, m_stellenProEbeneArray(intGAEBEbene)).Trim

                If IsNumeric(strOrdnungszahlTeil) Then
                    strOrdnungszahlAmAnzeigeFormat &= CInt(strOrdnungszahlTeil).ToString & "."

                ElseIf intGAEBEbene < 6 AndAlso strOrdnungszahlTeil = "" Then
                    'vorgemerkt
                    strOrdnungszahlAmAnzeigeFormat &= "."


                ElseIf intGAEBEbene = 6 AndAlso strOrdnungszahlTeil = "" Then
                    strOrdnungszahlAmAnzeigeFormat &= "."
                ElseIf intGAEBEbene = 6 AndAlso Regex.IsMatch(strOrdnungszahlTeil, "[A-Za-z\s]") Then
                    strOrdnungszahlAmAnzeigeFormat &= strOrdnungszahlTeil.ToUpper & "."
                Else
                    Throw New InvalidFormatException
                End If
            End If

            intGAEBPosition += m_stellenProEbeneArray(intGAEBEbene)
            ' Stops after the block that reaches the end of the input, so " 1 2" with mask
            ' "1122PPPPI" yields "1.2".
            If intGAEBPosition >= strOrdnungszahl.Length Then
                Exit For
            End If
        Next
        ' Removes the dot appended after the final block. Example: " 1 2  30A" gives "1.2.30.A".
        ' An empty level shows as nothing between two dots, so " 1    30A" gives "1..30.A".
        Return strOrdnungszahlAmAnzeigeFormat.Substring(0, strOrdnungszahlAmAnzeigeFormat.Length - 1)
    End Function


    ''' <summary>
    ''' Teilmethode zur Sortierung der Formatstriings - ermittelt die Stellenzahl eines Formatkennzeichens im Formatstring
    ''' </summary>
    ''' <param name="strFormat"></param>
    ''' <param name="zeichen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fillMask(ByVal strFormat As String, ByVal zeichen As Char) As Integer
        ' Returns the width of one block, or 0 when the character does not occur.
        Dim pos As Integer = strFormat.IndexOf(zeichen)
        If pos = -1 Then
            Return 0
        End If
        ' This is the span from the first to the last occurrence. For example, "P" in "1122PPPPI"
        ' gives 7 - 4 + 1 = 4.
        Return strFormat.LastIndexOf(zeichen) - pos + 1
    End Function

    ''' <summary>
    ''' Gibt zurück, ob die Ordnungszahl in Positionsformat verwendbar ist oder eine Hierarchie aus einer Hauptebene und einem Index ist
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Implementiert die entsprechende Methode der Basisklasse und führt sie für OZFormatter2000 aus</remarks>
    Public Overrides Function HatIndex() As Boolean
        If m_stellenProEbeneArray(6) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Class
