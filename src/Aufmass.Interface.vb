''' <summary>
''' Serializes a measurement's number, date, file name, completion flag and sheet count to XML, and
''' orders measurements by number. Subclasses supply the values through the abstract getters and
''' implement reading through ReadXml. WriteXml writes its elements in the fixed order Nummer,
''' Datum, Datei, Abgeschlossen (only when enabled), BlattZahl. Offen2Geschlossen turns an
''' AufmaßOffen into a new AufmaßGeschlossen by copying those five values.
''' </summary>
Public MustInherit Class Aufmaß
    Implements System.Xml.Serialization.IXmlSerializable
    Implements IComparable(Of Aufmaß)


    Private m_abgeschlossen As Boolean = False

    Public MustOverride Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml


    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public MustOverride Function GetAufmaßNummer() As Integer

    Public MustOverride Function GetAufmaßDatum() As String

    Public MustOverride Function GetDateiname() As String

    Public MustOverride Function GetBlattZahl() As Integer


    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteElementString("Nummer", CStr(Me.GetAufmaßNummer()))
        writer.WriteElementString("Datum", Me.GetAufmaßDatum())
        writer.WriteElementString("Datei", Me.GetDateiname())

        ' Abgeschlossen is written only while this user setting is on, so output written with it
        ' off lacks the element.
        If (Benutzereinstellungen.GetInstance.KommentareSiemens = True) Then
            writer.WriteElementString("Abgeschlossen", CStr(Abgeschlossen))
        End If

        writer.WriteElementString("BlattZahl", CStr(Me.GetBlattZahl()))

    End Sub

    Public Shared Function Offen2Geschlossen(ByVal i_aufmaß As AufmaßOffen) As AufmaßGeschlossen
        Dim resultAufmaß As New AufmaßGeschlossen
        resultAufmaß.SetBlattZahl(i_aufmaß.GetBlattZahl)
        resultAufmaß.SetDateiname(i_aufmaß.GetDateiname)
        resultAufmaß.SetDatum(i_aufmaß.GetAufmaßDatum)
        resultAufmaß.SetNummer(i_aufmaß.GetAufmaßNummer)
        resultAufmaß.Abgeschlossen = i_aufmaß.Abgeschlossen
        Return resultAufmaß
    End Function


    Public Property Abgeschlossen() As Boolean
        Get
            Return m_abgeschlossen
        End Get
        Set(ByVal value As Boolean)
            m_abgeschlossen = value
        End Set
    End Property


    Public Function CompareTo(ByVal other As Aufmaß) As Integer Implements System.IComparable(Of Aufmaß).CompareTo
        ' Sorting measurements therefore orders them by ascending number; equal numbers compare as
        ' 0.
        Return Me.GetAufmaßNummer().CompareTo(other.GetAufmaßNummer())
    End Function
End Class
