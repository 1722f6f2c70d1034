' Writes measurement results as a DA11 text file, one line per record. Exportiere writes a header
' line, then asks the subclass hook ErzeugePositionsZeile for the lines of each position, then
' writes a "99" trailer. When comment mode is on, the lines are renumbered per sheet with a letter
' plus a digit 0–9, and the export stops after 26 letters. The first line of each position is also
' recorded back into that position as an address attribute. The concrete subclasses differ only in
' the flags they pass to the line factory and the header.
Imports System.IO
Imports System.Text

Public MustInherit Class DA11ExporteurAbstrakt
    Inherits DAExporteur


    Private m_formatter As OZFormatter
    Private m_bv As String
    Private m_layout As AufmaßLayout
    ''' <summary>
    ''' m_2009 and m_da11s feed only the header line. m_kommentar switches on per-sheet renumbering
    ''' in Exportiere.
    ''' </summary>
    Private m_2009 As Boolean
    Private m_da11s As Boolean
    Private m_kommentar As Boolean

#Region "Konstruktor"
    ''' <summary>
    ''' i_da11s defaults to False. Of the shown subclasses, only DA11SExporteur sets it to True.
    ''' </summary>
    Public Sub New(ByVal i_dateiname As String, ByRef i_formatter As OZFormatter, ByRef i_bv As String, ByRef i_layout As AufmaßLayout, ByVal i_2009 As Boolean, ByVal i_kommentar As Boolean, Optional ByVal i_da11s As Boolean = False)
        MyBase.New(i_dateiname)
        Me.m_formatter = i_formatter
        Me.m_bv = i_bv
        Me.m_layout = i_layout
        Me.m_2009 = i_2009
        Me.m_da11s = i_da11s
        Me.m_kommentar = i_kommentar
    End Sub
#End Region

    ''' <summary>
    ''' The counts are taken across the positions area and down the rooms area, or the other way
    ''' round when positions run in rows. For example, 12 position columns and 11 room rows give
    ''' False because both exceed 10, and 5 by 27 gives False because one exceeds 26. 12 by 8 gives
    ''' True.
    ''' </summary>
    Public Shared Function ExportMitRäumenMöglich(ByVal i_layout As AufmaßLayout) As Boolean


        Dim bigPositionAmount As Boolean = False

        Dim anzSpaltenPos As Integer
        Dim anzZeilenRäume As Integer

        With i_layout
            'Berechne maximale Anzahl der Spalten

            Dim posBereich As AufmaßLayout.Zellbereich = .GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
            Dim raumBereich As AufmaßLayout.Zellbereich = .GetZellBereich(AufmaßLayout.ZellArt.RaumNummer)
            If .PositionenInSpalten Then 'Wenn in Spalten exportiert wird, müssen wir die horizontale betrachten
                'Startposition links
                anzSpaltenPos = posBereich.EndSpalte - posBereich.StartSpalte + 1
                anzZeilenRäume = raumBereich.EndZeile - raumBereich.StartZeile + 1
            Else
                'Startposition oben
                anzSpaltenPos = posBereich.EndZeile - posBereich.StartZeile + 1
                anzZeilenRäume = raumBereich.EndSpalte - raumBereich.StartSpalte + 1
            End If

            If anzSpaltenPos > 10 AndAlso anzZeilenRäume > 10 Then
                bigPositionAmount = True
            End If

            If anzSpaltenPos > 26 OrElse anzZeilenRäume > 26 Then
                bigPositionAmount = True
            End If

        End With

        Dim ergebnis As Boolean
        If bigPositionAmount Then
            ergebnis = False
        Else
            ergebnis = True
        End If

        Return ergebnis
    End Function

    ''' <summary>
    ''' Returns the lines for one position. The flag, start row and start column are ByRef, so any
    ''' change made here carries over to later positions.
    ''' </summary>
    Public MustOverride Function ErzeugePositionsZeile(ByRef i_pos As AuswertePosition, ByRef p_zeilenZuBst As Boolean, ByRef p_startZeile As Integer, ByRef p_startSpalte As Integer, ByRef i_fehlerliste As List(Of String)) As ZeileDA11ZA11()

#Region "Hauptfunktion des Exports"
    Public Overrides Sub Exportiere(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_fehlerliste As List(Of String))

        ' The file is opened in Windows-1252 and overwritten, not appended to.
        Dim str As New StreamWriter(Me.m_dateiname, False, Encoding.GetEncoding(1252))

        Dim n As String
        Dim kommentarsiemens As Boolean = Benutzereinstellungen.GetInstance().KommentareSiemens

        Dim zeile00 As String = ZeileDA11Fabrik.ErzeugeZeile00(Me.m_formatter, Me.m_bv, Me.m_2009, Me.m_da11s).ToString
        str.WriteLine(zeile00)

        i_datensammlung.GetDaten()

        Dim inSpalten As Boolean

        Dim einzelpos As Integer
        Dim f As Integer
        Dim startSpalte As Integer
        With m_layout
            Dim PosBereich As AufmaßLayout.Zellbereich = .GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
            ' Compares the span of the positions area with 10. With positions in columns, columns
            ' 2..13 (difference 11) give False and 2..12 give True. With positions in rows, the
            ' result is the other way round.
            If .PositionenInSpalten Then 'Wenn in Spalten exportiert wird, müssen wir die horizontale betrachten
                'Startposition links
                If PosBereich.EndSpalte - PosBereich.StartSpalte > 10 Then
                    inSpalten = False
                Else
                    inSpalten = True
                End If
                startSpalte = PosBereich.StartSpalte
                f = .GetZellBereich(AufmaßLayout.ZellArt.RaumNummer).StartZeile
            Else
                'Startposition oben
                If PosBereich.EndZeile - PosBereich.StartZeile > 10 Then
                    inSpalten = True
                Else
                    inSpalten = False
                End If
                f = PosBereich.StartZeile
                startSpalte = .GetZellBereich(AufmaßLayout.ZellArt.RaumNummer).StartSpalte
            End If
            PosBereich = Nothing
        End With

        Dim anzahlzeilen As Integer
        einzelpos = 1

        Dim blattnr As Integer = 0
        Dim oldBlattnr As Integer = 0 'Damit nur wenn das Blatt gewechsel wird Kommentare hinzugefügt werden
        'Alle Zeilen des Importvectors (bzw. der Tabelle sind bis hier aufbereitete Positionszeilen vom Type "Vectorvariable"
        For Each auswertePos As AuswertePosition In i_datensammlung.GetDaten()

            'für jede Zeile im Tabellenelement:

            Dim neueAP As Boolean = True
            For Each zeile As ZeileDA11ZA11 In ErzeugePositionsZeile(auswertePos, inSpalten, f, startSpalte, i_fehlerliste)

                If m_kommentar Then
                    ' A new sheet number restarts the counters at letter 1, index 0.
                    If CInt(zeile.BlattNummer.TrimStart("0"c)) <> oldBlattnr Then
                        einzelpos = 1
                        anzahlzeilen = 0
                    End If

                    oldBlattnr = CInt(zeile.BlattNummer.TrimStart("0"c))

                    ' Each letter holds 10 lines, so the 261st line of a sheet reaches letter 27.
                    ' The file is then closed and left as written so far, and no trailer is
                    ' written.
                    If einzelpos > 26 Then
                        Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Es befinden sich zu viele Einträge im Aufmaßblatt " & oldBlattnr.ToString & ". Der Export wird abgebrochen.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                        str.Close()
                        Exit Sub
                    End If

                    ' For example, the 23rd line of a sheet comes after 22 lines. At that point
                    ' einzelpos is 3 and anzahlzeilen is 2, so the line gets the third letter and
                    ' index "2".
                    zeile.Zeile = AufmaßLayout.KonvSpaltenNrInBuchstabe(einzelpos)
                    zeile.Index = anzahlzeilen.ToString
                    anzahlzeilen += 1
                    If anzahlzeilen = 10 Then
                        einzelpos += 1
                        anzahlzeilen = 0
                    End If
                    'zeilennummer muss auf die position des Aufmaßes verändert werden
                End If

                ' The address comes from the first line only, after renumbering, so it matches
                ' what is written to the file.
                If neueAP Then
                    'neue Adresse im auswerteposition anlegen
                    auswertePos.NeuesAttribut(New AttributAdresseDA11(zeile.BlattNummer & zeile.Zeile & zeile.Index))
                End If

                str.WriteLine(zeile.ToString) 'dem Text schreiben

                neueAP = False
            Next
        Next

        'Dateiende schreiben.
        Dim zeile99 As New ZeileDA11ZA99
        ' The trailer is written only when every position was exported.
        str.WriteLine(zeile99.ToString)
        str.Close()
    End Sub
#End Region
End Class


Public Class DA11SExporteur
    Inherits DA11ExporteurAbstrakt


#Region "Konstruktoren"
    ''' <summary>
    ''' This is the DA11S variant. It has no comment renumbering and marks the header with the da11s
    ''' flag.
    ''' </summary>
    Sub New(ByVal i_dateiname As String, ByVal i_formatter As OZFormatter, ByVal i_BV As String, ByVal i_layout As AufmaßLayout, ByVal i_2009 As Boolean)
        MyBase.New(i_dateiname, i_formatter, i_BV, i_layout, i_2009, False, True)
    End Sub
#End Region

    Public Overrides Function ErzeugePositionsZeile(ByRef i_pos As AuswertePosition, ByRef i_zeilenZuBst As Boolean, ByRef i_startZeile As Integer, ByRef i_startSpalte As Integer, ByRef i_fehlerliste As List(Of String)) As ZeileDA11ZA11()
        ' This variant passes the flag pattern False, True, False to the line factory.
        Return ZeileDA11Fabrik.ErzeugeZeile11(i_pos, i_zeilenZuBst, i_startZeile, i_startSpalte, i_fehlerliste, False, True, False)
    End Function

End Class

Public Class DA11EExporteur
    Inherits DA11ExporteurAbstrakt

    Private Const m_da11kennung As String = "1E"

    Public Sub New(ByVal i_dateiname As String, ByVal i_formatter As OZFormatter, ByVal i_BV As String, ByVal i_layout As AufmaßLayout, ByVal i_2009 As Boolean, ByVal i_kommentar As Boolean)
        MyBase.New(i_dateiname, i_formatter, i_BV, i_layout, i_2009, i_kommentar)
    End Sub

    Public Overrides Function ErzeugePositionsZeile(ByRef i_pos As AuswertePosition, ByRef i_zeilenZuBst As Boolean, ByRef i_startZeile As Integer, ByRef i_startSpalte As Integer, ByRef i_fehlerliste As List(Of String)) As ZeileDA11ZA11()
        ' This variant passes the flag pattern True, False, False to the line factory.
        Return ZeileDA11Fabrik.ErzeugeZeile11(i_pos, i_zeilenZuBst, i_startZeile, i_startSpalte, i_fehlerliste, True, False, False)
    End Function

End Class
