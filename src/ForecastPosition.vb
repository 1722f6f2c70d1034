''' <summary>
''' Holds one forecast entry: the strings OZGAEB and OZFormat, a forecast quantity, and a map from
''' an integer number to a quantity. Instances sort by OZGAEB through CompareTo, so sorting a
''' List(Of ForecastPosition) orders the entries by that string.
''' </summary>
Public Class ForecastPosition
    Implements IComparable(Of ForecastPosition)
#Region "private Variablen"
    Private m_OZFormat As String
    Private m_OZGAEB As String
    Private m_Menge As Double
    Private m_aufmaßMengenListe As New Dictionary(Of Integer, Double)
#End Region
#Region "public Property"
    Public Property OZGAEB() As String
        Get
            Return m_OZGAEB
        End Get
        Set(ByVal value As String)
            m_OZGAEB = value
        End Set
    End Property
    Public Property OZFormat() As String
        Get
            Return m_OZFormat
        End Get
        Set(ByVal value As String)
            m_OZFormat = value
        End Set
    End Property
    Public Property ForecastMenge() As Double
        Get
            Return m_Menge
        End Get
        Set(ByVal value As Double)
            m_Menge = value
        End Set
    End Property

    Public ReadOnly Property AufmaßMengen() As Dictionary(Of Integer, Double)
        Get
            Return m_aufmaßMengenListe
        End Get
    End Property
    ''' <summary>
    ''' Replaces any existing entry for the number, so Dictionary.Add cannot throw on a duplicate
    ''' key. For example, calling it with (3, 2.5) and then (3, 4.0) leaves only 3 → 4.0. The ByRef
    ''' parameters are only read.
    ''' </summary>
    Public Sub SetzeAufmaßMenge(ByRef i_aufm_nummer As Integer, ByRef i_value As Double)
        If m_aufmaßMengenListe.ContainsKey(i_aufm_nummer) Then
            m_aufmaßMengenListe.Remove(i_aufm_nummer)
        End If

        m_aufmaßMengenListe.Add(i_aufm_nummer, i_value)
    End Sub
#End Region
#Region "Sortierungsfunktion CompareTo"
    Public Function CompareTo(ByVal other As ForecastPosition) As Integer Implements IComparable(Of ForecastPosition).CompareTo
        ' String.CompareTo is culture-sensitive, not ordinal. A Nothing OZGAEB on this instance
        ' throws, and a Nothing other.OZGAEB sorts before any set value.
        Return OZGAEB.CompareTo(other.OZGAEB)
    End Function
#End Region
End Class
