''' <summary>
''' One position of a bill of quantities. It can be sorted by internal OZ and serialized to XML.
''' </summary>
<Serializable()> _
Public Class LVPosition
    Implements IComparable(Of LVPosition)
    Implements System.Xml.Serialization.IXmlSerializable
    Private m_OZFormat As String        ' Die Anzeige-OZ
    Private m_OZGAEB As String          ' die interne OZ
    Private m_Kurztext As String        ' der Kurztext
    Private m_Einheit As String         ' die Mengeneinheit
    Private m_Einzelpreis As Double      ' der Einheitspreis
    Private m_Gesamtpreis As Double      ' der Gesamtpreis der Position
    Private m_MengeLV As Double          ' die im LV spezifizierte Menge
    ''' <summary>
    ''' Index is not part of the XML form. It is 0 after ReadXml.
    ''' </summary>
    Public Index As Integer         ' Index der Position
    'Interne OZ, Formatierte OZ, Einheit, Gesamtpreis, LVMenge, Einzelpreis, Kurzbeschreibung
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        ' Returning Nothing is the usual answer for IXmlSerializable. The element layout is given
        ' by WriteXml and ReadXml alone.
        Return Nothing
    End Function

    ''' <summary>
    ''' Element order here must match ReadXml exactly. Numbers are written with CStr, which uses the
    ''' current culture.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteElementString("OZGAEB", OZGAEB)
        writer.WriteElementString("OZ", OZFormat)
        writer.WriteElementString("KT", KurzText)
        writer.WriteElementString("EH", Einheit)
        writer.WriteElementString("EP", CStr(Einzelpreis))
        writer.WriteElementString("GP", CStr(Gesamtpreis))
        writer.WriteElementString("Menge", CStr(MengeLV))

    End Sub

    ''' <summary>
    ''' ReadElementString expects the elements in exactly the order WriteXml writes them. The
    ''' numeric fields are converted with CDbl, which uses the current culture.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        OZGAEB = reader.ReadElementString("OZGAEB")
        OZFormat = reader.ReadElementString("OZ")
        KurzText = reader.ReadElementString("KT")
        Einheit = reader.ReadElementString("EH")
        Einzelpreis = CDbl(reader.ReadElementString("EP"))
        Gesamtpreis = CDbl(reader.ReadElementString("GP"))
        MengeLV = CDbl(reader.ReadElementString("Menge"))
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gibt die Zellart-Id des Elements von StringArray mit dem angegebenen Index zurück.
    ''' </summary>
    ''' <param name="i_index">Der Index des Elements von StringArray, dessen Zellart-Id zurückgegeben werden soll.</param>
    ''' <returns>Die Zellart-Id des Elements mit dem spezifizierten Index von StringArray.</returns>
    ''' <remarks>Die Zuordnung muss mit der in ToStringArray übereinstimmen.</remarks>
    Public Shared Function GetTypeOfStringArrayElement(ByVal i_index As Integer) As AufmaßLayout.ZellArt
        Select Case i_index
            Case 0
                Return AufmaßLayout.ZellArt.LVPosition
            Case 1
                Return AufmaßLayout.ZellArt.LVKurzbeschreibung
            Case 2
                Return AufmaßLayout.ZellArt.LVEinheit
            Case 3
                Return AufmaßLayout.ZellArt.LVMenge
            Case 4
                Return AufmaßLayout.ZellArt.LVEinzelpreis
            Case 5
                Return AufmaßLayout.ZellArt.LVGesamtpreis
            Case Else
                Return AufmaßLayout.ZellArt.Außerhalb
        End Select
    End Function

    ''' <summary>
    ''' Gibt eine String-Repräsentation der Position zurück.
    ''' </summary>
    ''' <returns>String-Repräsentation der Position.</returns>
    ''' <remarks></remarks>
    Public Function ToStringArray() As String()
        ' The element order here fixes the column meaning used by GetTypeOfStringArrayElement.
        ' Numbers are formatted in the current culture.
        Return New String() {m_OZFormat, m_Kurztext, m_Einheit, m_MengeLV.ToString(), m_Einzelpreis.ToString(), m_Gesamtpreis.ToString()}
    End Function
    ''' <summary>
    ''' Die interne OZ (GAEB)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OZGAEB() As String
        Get
            Return m_OZGAEB
        End Get
        Set(ByVal Value As String)
            m_OZGAEB = Value
        End Set
    End Property
    ''' <summary>
    ''' Die aus der internen OZ erzeugte Ausgabe-OZ.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OZFormat() As String
        Get
            Return m_OZFormat
        End Get
        Set(ByVal Value As String)
            m_OZFormat = Value
        End Set
    End Property
    ''' <summary>
    ''' Die Kurzbeschreibung der Position
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property KurzText() As String
        Get
            Return m_Kurztext
        End Get
        Set(ByVal Value As String)
            m_Kurztext = Value
        End Set
    End Property
    ''' <summary>
    ''' Die Einheit zur Positionsmenge.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Einheit() As String
        Get
            Return m_Einheit
        End Get
        Set(ByVal Value As String)
            m_Einheit = Value
        End Set
    End Property
    ''' <summary>
    ''' Der Einheitspreis
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Einzelpreis() As Double
        Get
            Return m_Einzelpreis
        End Get
        Set(ByVal Value As Double)
            m_Einzelpreis = Value
        End Set
    End Property
    ''' <summary>
    ''' Der Gesamtpreis der Position.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Gesamtpreis() As Double
        Get
            Return m_Gesamtpreis
        End Get
        Set(ByVal Value As Double)
            m_Gesamtpreis = Value
        End Set
    End Property
    ''' <summary>
    ''' Die LV-Menge der Position.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MengeLV() As Double
        Get
            Return m_MengeLV
        End Get
        Set(ByVal Value As Double)
            m_MengeLV = Value
        End Set
    End Property

#Region "IComparable<LVPosition> Members"

    ''' <summary>
    ''' Positions sort by internal OZ, not by display OZ. String.CompareTo compares
    ''' culture-sensitively.
    ''' </summary>
    Public Function CompareTo(ByVal other As LVPosition) As Integer Implements System.IComparable(Of LVPosition).CompareTo
        Return OZGAEB.CompareTo(other.OZGAEB)
    End Function

#End Region

#Region "Interface-Getter"
    Public Shared Function GetLeerStringArray() As String()
        ' Same length as ToStringArray, so an empty row has the same column layout.
        Return New String() {"", "", "", "", "", ""}
    End Function
#End Region
End Class
