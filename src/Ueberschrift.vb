''' <summary>
''' Describes one output column derived from an attribute: its concrete type, whether it is a key,
''' whether it prints, its caption, and the cell format applied via FormatiereZeileSpalte. Print and
''' Vorn can be changed after construction, and Vorn starts True.
''' </summary>
Public Class Überschrift
    Private m_typ As System.Type
    Private m_isKey As Boolean
    Private m_print As Boolean
    Private m_bezeichnung As String
    Private m_formatierung As ExcelZellenFormat
    Private m_vorn As Boolean


    Public Sub New(ByVal i_typ As System.Type, ByVal i_iskey As Boolean, ByVal i_print As Boolean, ByRef i_ueberschrift As String, ByRef i_formatierung As ExcelZellenFormat)
        m_typ = i_typ
        m_isKey = i_iskey
        m_print = i_print
        m_bezeichnung = i_ueberschrift
        m_formatierung = i_formatierung
        m_vorn = True
    End Sub


    Public Property Vorn() As Boolean
        Get
            Return m_vorn
        End Get
        Set(ByVal value As Boolean)
            m_vorn = value
        End Set
    End Property

    Public Sub FormatiereZeileSpalte(ByVal i_range As Microsoft.Office.Interop.Excel.Range)
        m_formatierung.FormatiereZelle(i_range)
    End Sub

    Public Function IsKey() As Boolean
        Return m_isKey
    End Function

    Public Property Print() As Boolean
        Get
            Return m_print
        End Get
        Set(ByVal value As Boolean)
            m_print = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Returns the type's full name, which tells apart classes that share a caption, such as
        ' the two Blatt attributes.
        Return m_typ.ToString
    End Function

    Public Function ToBezeichnung() As String
        Return m_bezeichnung
    End Function
End Class
