''' <summary>
''' Holds an alignment code and an Excel number format string, and FormatiereZelle applies both to
''' the given range.
''' </summary>
Public Class ExcelZellenFormat
    Private m_ausrichtung As Integer
    Private m_numberformat As String


    Sub New(ByVal i_ausrichtung As Integer, ByVal i_numberformat As String)
        m_ausrichtung = i_ausrichtung
        m_numberformat = i_numberformat
    End Sub

    Public Sub FormatiereZelle(ByRef i_range As Microsoft.Office.Interop.Excel.Range)
        i_range.NumberFormat = m_numberformat
        i_range.HorizontalAlignment = m_ausrichtung
    End Sub
End Class
