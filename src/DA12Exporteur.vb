' Writes measurement results as a DA12 text file. The file has a header line with the BV value, a
' formatter line, one ZA20 line per position, and a "99" trailer. The layout decides whether
' positions run in columns, and where the positions area starts.
Imports System.IO
Imports System.Text

Public Class DA12Exporteur
    Inherits DAExporteur


    Private m_formatter As OZFormatter
    Private m_bv As String
    Private m_layout As AufmaßLayout

#Region "Konstruktor"
    Public Sub New(ByVal i_dateiname As String, ByRef i_formatter As OZFormatter, ByRef i_bv As String, ByRef i_layout As AufmaßLayout)
        MyBase.New(i_dateiname)
        Me.m_formatter = i_formatter
        Me.m_bv = i_bv
        Me.m_layout = i_layout
    End Sub
#End Region

    ''' <summary>
    ''' The file is opened in Windows-1252 and overwritten. Lines are written in the fixed order
    ''' header, formatter line, positions, trailer.
    ''' </summary>
    Public Overrides Sub Exportiere(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_fehlerliste As List(Of String))

        Dim str As New StreamWriter(Me.m_dateiname, False, Encoding.GetEncoding(1252))

        Dim zeile As String

        Dim zeile00 As New ZeileDA12ZA00(Me.m_bv)
        zeile = zeile00.ToString()
        str.WriteLine(zeile)

        Dim zeile01 As New ZeileDA12ZA01(Me.m_formatter)
        zeile = zeile01.ToString()
        str.WriteLine(zeile)

        i_datensammlung.GetDaten()
        Dim br As Boolean = False
        Dim ze As Integer

        With m_layout
            Dim PosBereich As AufmaßLayout.Zellbereich = .GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
            ' ze is the starting column when positions run in columns, and the starting row when
            ' they run in rows. br tells ZeileDA12ZA20 which case applies.
            If .PositionenInSpalten Then 'Wenn in Spalten exportiert wird, müssen wir die horizontale betrachten
                'Startposition links
                br = True
                ze = PosBereich.StartSpalte
            Else
                'Startposition oben
                br = False
                ze = PosBereich.StartZeile
            End If
            PosBereich = Nothing
        End With

        Dim einzelpos As Integer

        Dim anzahlzeilen As Integer
        einzelpos = 0

        Dim blattnr As Integer = 0
        Dim oldBlattnr As Integer = 0 'Damit nur wenn das Blatt gewechsel wird Kommentare hinzugefügt werden
        'Alle Zeilen des Importvectors (bzw. der Tabelle sind bis hier aufbereitete Positionszeilen vom Type "Vectorvariable"
        For Each auswertePos As AuswertePosition In i_datensammlung.GetDaten()

            ' Every position becomes exactly one line, in collection order.
            zeile = New ZeileDA12ZA20(auswertePos, br, ze).ToString
            str.WriteLine(zeile)
        Next
        'Dateiende schreiben.
        str.WriteLine("99")

        str.Close()
    End Sub

End Class
