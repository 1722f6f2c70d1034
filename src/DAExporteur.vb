''' <summary>
''' Base class for exporters that write to a file. It stores the target path, which subclasses use
''' to open their output stream.
''' </summary>
Public MustInherit Class DAExporteur
    Inherits Exporteur

    ''' <summary>
    ''' Subclasses open their StreamWriter on this path and overwrite the file.
    ''' </summary>
    Protected m_dateiname As String

#Region "Konstruktor"
    Public Sub New(ByVal i_dateiname As String)

        Me.m_dateiname = i_dateiname

    End Sub
#End Region

End Class

Public Class DA11Exporteur
    Inherits DA11ExporteurAbstrakt


#Region "Konstruktoren"

    ''' <summary>
    ''' This is the plain DA11 variant. Comment renumbering is optional and the da11s header flag is
    ''' off.
    ''' </summary>
    Sub New(ByVal i_dateiname As String, ByVal i_formatter As OZFormatter, ByVal i_BV As String, ByVal i_layout As AufmaßLayout, ByVal i_2009 As Boolean, ByVal i_kommentar As Boolean)
        MyBase.New(i_dateiname, i_formatter, i_BV, i_layout, i_2009, i_kommentar)
    End Sub
#End Region

    Public Overrides Function ErzeugePositionsZeile(ByRef i_pos As AuswertePosition, ByRef i_zeilenZuBst As Boolean, ByRef i_startZeile As Integer, ByRef i_startSpalte As Integer, ByRef i_fehlerliste As System.Collections.Generic.List(Of String)) As ZeileDA11ZA11()
        ' This variant passes all three factory flags as False.
        Return ZeileDA11Fabrik.ErzeugeZeile11(i_pos, i_zeilenZuBst, i_startZeile, i_startSpalte, i_fehlerliste, False, False, False)
    End Function
End Class
