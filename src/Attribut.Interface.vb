''' <summary>
''' Models the typed values of a measurement row that become Excel columns. Each concrete attribute
''' holds one value of type T, a fixed caption, a cell format and a Clone that rebuilds it through
''' its own constructor. Key attributes (SchlüsselAttribut) add one entry to a sorted key list
''' through Addkey, filed under a two-digit ID set in their constructor; additional attributes
''' (ZusatzAttribut) add nothing. GetÜberschrift turns any attribute into a column header with its
''' concrete type, key flag, print flag, caption and format. Quantities and total prices are rounded
''' on construction and on addition, using digit counts read from Benutzereinstellungen.
''' </summary>
Public MustInherit Class Attribut
    ''' <summary>
    ''' Returns the value as text; the Integer key subclasses zero-pad it so that text order matches
    ''' numeric order.
    ''' </summary>
    Public MustOverride Function GetString() As String

    ''' <summary>
    ''' Each implementation builds a new instance of its own type from the current Wert, so the
    ''' constructor runs again: the key ID is set anew and any rounding is applied again.
    ''' </summary>
    Public MustOverride Function Clone() As Attribut

    ''' <summary>
    ''' Key attributes add exactly one entry under their ID string. Additional attributes leave the
    ''' list untouched, so the list collects only the key parts of a row.
    ''' </summary>
    Public MustOverride Sub Addkey(ByRef i_keylist As SortedList(Of String, String))

    Public MustOverride Function IsKey() As Boolean

    Public MustOverride Function GetÜberschrift() As Überschrift

    Public MustOverride Function GetBezeichnung() As String

    Public MustOverride Function GetFormatierung() As ExcelZellenFormat

End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public MustInherit Class AttributImpl(Of T)
    Inherits Attribut

    Private m_value As T
    Private m_bezeichnung As String

    ''' <summary>
    ''' The value is stored as given; subclasses that round do so before passing it here.
    ''' </summary>
    Public Sub New(ByVal i_bezeichnung As String, ByVal i_value As T)
        m_value = i_value
        m_bezeichnung = i_bezeichnung
    End Sub


    Public Overrides Function GetBezeichnung() As String
        Return m_bezeichnung
    End Function

    Public Overrides Function GetString() As String
        ' Uses T's own ToString, so Double values follow the current culture's number format.
        Return m_value.ToString()
    End Function

    Public Overrides Function GetÜberschrift() As Überschrift
        ' Passing Me.GetType makes the header name the concrete attribute class, and print is
        ' True. The GAEB position, AufmaßKey and Blatt key classes override this with False.
        Return New Überschrift(Me.GetType, IsKey, True, GetBezeichnung, GetFormatierung)
    End Function

    ''' <summary>
    ''' Assigning Wert stores the value unrounded. Only the constructors and Addiere methods of the
    ''' quantity and price classes round.
    ''' </summary>
    Public Property Wert() As T
        Get
            Return m_value
        End Get
        Set(ByVal value As T)
            m_value = value
        End Set
    End Property
End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public MustInherit Class SchlüsselAttribut(Of T)
    Inherits AttributImpl(Of T)
    ''' <summary>
    ''' Sort position of this key part in the key list. It stays 0 unless the subclass constructor
    ''' sets it; the shown IDs are Zeile 1, Spalte 2, Blatt key 3, Aufmaß key 4, Raum-Nr 5 and
    ''' Position GAEB 6.
    ''' </summary>
    Protected m_ID As Integer
    Public Sub New(ByVal i_bezeichnung As String, ByVal i_value As T)
        MyBase.New(i_bezeichnung, i_value)
    End Sub

    Public Overrides Sub Addkey(ByRef i_keylist As System.Collections.Generic.SortedList(Of String, String))
        ' SortedList.Add throws ArgumentException when the ID string is already present, so one
        ' list holds at most one key part per ID, ordered by the ID string.
        i_keylist.Add(GetIDString, GetString)
    End Sub

    Public Overrides Function IsKey() As Boolean
        Return True
    End Function


    Public Function GetIDString() As String
        ' Pads to two digits so string order matches numeric order: ID 6 becomes "06", which sorts
        ' after "05". Unpadded, "10" would sort before "6".
        Return m_ID.ToString.PadLeft(2, "0"c)
    End Function
End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public MustInherit Class ZusatzAttribut(Of T)
    Inherits AttributImpl(Of T)
    Public Sub New(ByVal i_bezeichnung As String, ByVal i_value As T)
        MyBase.New(i_bezeichnung, i_value)
    End Sub

    ''' <summary>
    ''' Left empty, so additional attributes never contribute to the key list.
    ''' </summary>
    Public Overrides Sub Addkey(ByRef i_keylist As System.Collections.Generic.SortedList(Of String, String))
    End Sub

    Public Overrides Function IsKey() As Boolean
        Return False
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributOrdnungszahlGAEB
    Inherits SchlüsselAttribut(Of String)

    Public Sub New(ByVal i_ordnungszahl As String)
        MyBase.New("Position GAEB", i_ordnungszahl)
        ' Highest of the shown IDs, so the GAEB position comes last in the sorted key list.
        m_ID = 6
    End Sub

    ''' <summary>
    ''' Same as the base header except that print is False, so this key column is marked not to
    ''' print.
    ''' </summary>
    Public Overrides Function GetÜberschrift() As Überschrift
        Return New Überschrift(Me.GetType, IsKey, False, GetBezeichnung, GetFormatierung)
    End Function


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' "@" makes Excel treat the cell as text, so position numbers keep their leading zeros and
        ' separators as written.
        Return New ExcelZellenFormat(1, "@")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributOrdnungszahlGAEB(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributOrdnungszahlFormat
    Inherits ZusatzAttribut(Of String)

    Public Sub New(ByVal i_ordnungszahl As String)
        ' Non-key counterpart of the GAEB position. It keeps the base header with print True and
        ' adds nothing to the key list.
        MyBase.New("Position", i_ordnungszahl)
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "@")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributOrdnungszahlFormat(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributRaumNummer
    Inherits SchlüsselAttribut(Of String)
    Public Sub New(ByVal i_raumnummer As String)
        MyBase.New("Raum-Nr", i_raumnummer)
        ' Keeps the base GetÜberschrift, so unlike the other key columns except Zeile and Spalte,
        ' Raum-Nr is printed.
        m_ID = 5
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' "General" lets Excel decide whether to show the room number as a number or as text.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "General")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributRaumNummer(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributAufmaßNummer
    Inherits ZusatzAttribut(Of Integer)

    Public Sub New(ByVal i_aufmaßnummer As Integer)
        MyBase.New("Aufmaß", i_aufmaßnummer)
    End Sub

    Public Overrides Function GetString() As String
        ' Returns the unpadded text, e.g. 42 gives "42", unlike the zero-padded key variant.
        Return MyBase.GetString
    End Function

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' "#" shows the whole number without decimals.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "#")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributAufmaßNummer(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributAufmaßNummerSchlüssel
    Inherits SchlüsselAttribut(Of Integer)

    Public Sub New(ByVal i_aufmaßnummer As Integer)
        MyBase.New("AufmaßKey", i_aufmaßnummer)
        ' ID 4 places the measurement number after Zeile, Spalte and Blatt in the key list.
        m_ID = 4
    End Sub

    Public Overrides Function GetString() As String
        ' Zero-pads to five characters: Wert 42 gives "00042", so key texts of different
        ' measurement numbers compare in numeric order up to 99999. Longer numbers are left as
        ' they are.
        Return MyBase.GetString.PadLeft(5, "0"c)
    End Function

    Public Overrides Function GetÜberschrift() As Überschrift
        ' Key column marked not to print; the non-key AttributAufmaßNummer carries the same number
        ' unpadded.
        Return New Überschrift(Me.GetType, IsKey, False, GetBezeichnung, GetFormatierung)
    End Function

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "#")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributAufmaßNummerSchlüssel(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributBlattNummer
    Inherits ZusatzAttribut(Of Integer)

    Public Sub New(ByVal i_blattnummer As Integer)
        MyBase.New("Blatt", i_blattnummer)
    End Sub


    Public Overrides Function GetString() As String
        Return MyBase.GetString
    End Function


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "#")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributBlattNummer(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributBlattNummerSchlüssel
    Inherits SchlüsselAttribut(Of Integer)

    Public Sub New(ByVal i_blattnummer As Integer)
        ' Same caption "Blatt" as AttributBlattNummer, so the two headers differ only by the type
        ' stored in Überschrift.
        MyBase.New("Blatt", i_blattnummer)
        ' ID 3 places the sheet number after Zeile and Spalte in the key list.
        m_ID = 3
    End Sub

    Public Overrides Function GetString() As String
        ' Same five-character padding as the measurement key, e.g. sheet 7 gives "00007".
        Return MyBase.GetString.PadLeft(5, "0"c)
    End Function


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "#")
    End Function

    Public Overrides Function GetÜberschrift() As Überschrift
        ' Key column marked not to print, like the measurement key.
        Return New Überschrift(Me.GetType, IsKey, False, GetBezeichnung, GetFormatierung)
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributBlattNummerSchlüssel(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributFormelAufmaß
    Inherits ZusatzAttribut(Of String)

    Public Sub New(ByVal i_formel As String)
        MyBase.New("Formel Aufmaß", i_formel)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' Centered text format, so the formula is shown as written and not evaluated by Excel.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "@")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributFormelAufmaß(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributAdresseDA11
    Inherits ZusatzAttribut(Of String)

    Public Sub New(ByVal i_adresse As String)
        MyBase.New("Zeilenadresse DA11", i_adresse)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' Text format keeps the address exactly as given.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "@")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributAdresseDA11(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributMengeAufmaß
    Inherits ZusatzAttribut(Of Double)

    Public Sub New(ByVal i_menge As Double)
        ' Rounds on construction with AwayFromZero. At 2 places, 1.125 becomes 1.13, where ToEven
        ' would give 1.12. The digit count is read on each call, so a changed setting affects
        ' later instances and clones.
        MyBase.New("Menge Aufmaß", Math.Round(i_menge, Benutzereinstellungen.GetInstance.NachkommastellenMengen, MidpointRounding.AwayFromZero))
    End Sub

    ''' <summary>
    ''' Rounds only the addend, because Wert was already rounded by the constructor. At 2 places,
    ''' 1.13 plus 2.504 gives 1.13 + 2.50 = 3.63.
    ''' </summary>
    Public Sub AddiereMenge(ByRef i_menge As AttributMengeAufmaß)
        If Not i_menge Is Nothing Then
            Wert = Wert + Math.Round(i_menge.Wert, Benutzereinstellungen.GetInstance.NachkommastellenMengen, MidpointRounding.AwayFromZero)
        Else
            ' A Nothing argument only shows a message box; Wert stays unchanged and the caller
            ' gets no exception.
            MessageBox.Show("Menge ist nothing")
        End If
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' "0.00" only controls display and always shows two decimals, whatever the rounding
        ' setting.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "0.00")
    End Function

    Public Overrides Function Clone() As Attribut
        ' Passing Wert through the constructor rounds it again with the current quantity setting.
        Return New AttributMengeAufmaß(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributGesamtpreisAufmaß
    Inherits ZusatzAttribut(Of Double)

    Public Sub New(ByVal i_preis As Double)
        ' Prices use NachkommastellenPreise, which is separate from the quantity digit setting.
        MyBase.New("Gesamtpreis Aufmaß", Math.Round(i_preis, Benutzereinstellungen.GetInstance.NachkommastellenPreise, MidpointRounding.AwayFromZero))
    End Sub

    Public Sub AddierePreis(ByRef i_preis As AttributGesamtpreisAufmaß)
        ' Rounds the addend to the price digits, like AddiereMenge does for quantities.
        Wert = Wert + Math.Round(i_preis.Wert, Benutzereinstellungen.GetInstance.NachkommastellenPreise, MidpointRounding.AwayFromZero)
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight, "0.00")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributGesamtpreisAufmaß(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributEinzelpreisLV
    Inherits ZusatzAttribut(Of Double)
    Public Sub New(ByVal i_preis As Double)
        ' Stored unrounded, unlike the total prices.
        MyBase.New("Einzelpreis LV", i_preis)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight, "0.00")
    End Function


    Public Overrides Function Clone() As Attribut
        Return New AttributEinzelpreisLV(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributMengeLV
    Inherits ZusatzAttribut(Of Double)

    Public Sub New(ByVal i_menge As Double)
        ' Stored unrounded, unlike Menge Aufmaß.
        MyBase.New("Menge LV", i_menge)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "0.00")
    End Function


    Public Overrides Function Clone() As Attribut
        Return New AttributMengeLV(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributGesamtpreisLV
    Inherits ZusatzAttribut(Of Double)

    Public Sub New(ByVal i_preis As Double)
        ' Rounded to the price digits with AwayFromZero, like Gesamtpreis Aufmaß.
        MyBase.New("Gesamtpreis LV", Math.Round(i_preis, Benutzereinstellungen.GetInstance.NachkommastellenPreise, MidpointRounding.AwayFromZero))
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight, "0.00")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributGesamtpreisLV(Wert)
    End Function

    Public Sub AddierePreis(ByVal i_preis As AttributGesamtpreisLV)
        ' Same rounded addition as AttributGesamtpreisAufmaß.AddierePreis.
        Wert = Wert + Math.Round(i_preis.Wert, Benutzereinstellungen.GetInstance.NachkommastellenPreise, MidpointRounding.AwayFromZero)
    End Sub
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributKommentarMenge
    Inherits ZusatzAttribut(Of String)

    Public Sub New(ByVal i_kommentar As String)
        MyBase.New("Kommentar", i_kommentar)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' "General" leaves the comment's display to Excel's automatic format.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "General")
    End Function


    Public Overrides Function Clone() As Attribut
        Return New AttributKommentarMenge(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributKurztextLV
    Inherits ZusatzAttribut(Of String)

    Public Sub New(ByVal i_kurztext As String)
        MyBase.New("Kurztext", i_kurztext)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        ' Text format keeps the short text from being read as a number or date.
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "@")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributKurztextLV(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributEinheitLV
    Inherits ZusatzAttribut(Of String)
    Public Sub New(ByVal i_einheit As String)
        MyBase.New("Einheit", i_einheit)
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, "@")
    End Function


    Public Overrides Function Clone() As Attribut
        Return New AttributEinheitLV(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributRaumbezeichnung
    Inherits ZusatzAttribut(Of String)
    Public Sub New(ByVal i_raumbezeichnung As String)
        MyBase.New("Raumbezeichnung", i_raumbezeichnung)
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "General")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributRaumbezeichnung(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributRaumbemerkung
    Inherits ZusatzAttribut(Of String)

    Public Sub New(ByVal i_raumbemerkung As String)
        MyBase.New("Raumbemerkung", i_raumbemerkung)
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "General")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributRaumbemerkung(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributSpalte
    Inherits SchlüsselAttribut(Of Integer)

    Public Sub New(ByVal i_spalte As Integer)
        MyBase.New("Spalte", i_spalte)
        ' ID 2 places the column right after the row in the key list.
        m_ID = 2
    End Sub


    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "General")
    End Function


    Public Overrides Function Clone() As Attribut
        Return New AttributSpalte(Wert)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AttributZeile
    Inherits SchlüsselAttribut(Of Integer)

    Public Sub New(ByVal i_zeile As Integer)
        MyBase.New("Zeile", i_zeile)
        ' ID 1 makes the row the first entry of the sorted key list.
        m_ID = 1
    End Sub

    Public Overrides Function GetFormatierung() As ExcelZellenFormat
        Return New ExcelZellenFormat(Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft, "General")
    End Function

    Public Overrides Function Clone() As Attribut
        Return New AttributZeile(Wert)
    End Function
End Class
