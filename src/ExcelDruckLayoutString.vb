''' <summary>
''' Builds an Excel header or footer fragment from a text plus optional font, bold style and size.
''' Setters or the constructor fill the fields, and ToTextString assembles them in the order font
''' block, size code, text. The enum values index the two name arrays directly, so each array must
''' stay in the same order as its enum.
''' </summary>
Public Class ExcelDruckLayoutString
    Enum ExcelDruckLayoutSchriftart
        Standard
        Arial
    End Enum
    Enum ExcelDruckLayoutDekoration
        Kein
        Fett
    End Enum
    ''' <summary>
    ''' Index 0 is empty for Standard and Kein, and those two values are never looked up in
    ''' ToTextString.
    ''' </summary>
    Private m_schriftartenArray() As String = {"", "Arial"}
    Private m_dekorationenArray() As String = {"", "Fett"}
    Private m_schriftgröße As Integer
    Private m_text As String
    Private m_schriftart As ExcelDruckLayoutSchriftart
    Private m_schriftdeko As ExcelDruckLayoutDekoration
    Public Sub New(ByVal i_text As String, Optional ByVal i_größe As Integer = 0, Optional ByVal i_art As ExcelDruckLayoutSchriftart = ExcelDruckLayoutSchriftart.Standard, Optional ByVal i_deko As ExcelDruckLayoutDekoration = ExcelDruckLayoutDekoration.Kein)
        m_text = i_text
        m_schriftgröße = i_größe
        m_schriftart = i_art
        m_schriftdeko = i_deko
    End Sub
    Public Sub SetSchriftart(ByVal i_art As ExcelDruckLayoutSchriftart)
        m_schriftart = i_art
    End Sub
    Public Sub SetDekoration(ByVal i_deko As ExcelDruckLayoutDekoration)
        m_schriftdeko = i_deko
    End Sub
    Public Sub SetSchriftgröße(ByVal i_größe As Integer)
        m_schriftgröße = i_größe
    End Sub
    Public Sub SetText(ByVal i_text As String)
        m_text = i_text
    End Sub

    Public Function ToTextString() As String
        Dim schriftart As String = ""

        ' With the default font and bold, the font part becomes "-,Fett", keeping the current
        ' font. With Arial and bold it becomes "Arial,Fett".
        If m_schriftart <> ExcelDruckLayoutSchriftart.Standard Then
            schriftart &= m_schriftartenArray(m_schriftart)
            If m_schriftdeko <> ExcelDruckLayoutDekoration.Kein Then
                schriftart &= "," & m_dekorationenArray(m_schriftdeko)
            End If
        Else
            If m_schriftdeko <> ExcelDruckLayoutDekoration.Kein Then
                schriftart &= "-," & m_dekorationenArray(m_schriftdeko)
            End If
        End If

        If schriftart <> "" Then
            ' For Arial and bold this produces &""Arial,Fett""; an empty font part adds no block
            ' at all.
            schriftart = "&""""" & schriftart & """"""
        End If

        If m_schriftgröße <> 0 Then
            ' For size 12 and text "Summe" this appends &12 Summe. The space keeps digits at the
            ' start of the text from merging with the size; size 0 appends the text alone.
            schriftart &= "&" & m_schriftgröße.ToString & " " & m_text
        Else
            schriftart &= m_text
        End If

        Return schriftart
    End Function
End Class
