Imports Microsoft.Office.Interop

''' <summary>
''' Registry of all report types, built once per instance and keyed by each report's Beschreibung.
''' Callers pick a report by that text.
''' </summary>
Public Class Auswertungsfabrik

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so two reports with the same Beschreibung make the
    ''' constructor fail.
    ''' </summary>
    Private m_auswerteArten As Dictionary(Of String, Auswertung)

    Public Sub New()
        m_auswerteArten = New Dictionary(Of String, Auswertung)

        Dim ausw As Auswertung = New AuswertungPositionen
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ' The two optional reports are registered only if their user setting is on when the
        ' factory is created. Later changes to the settings do not affect an existing instance.
        If Benutzereinstellungen.GetInstance().EinzelpositionenAuswertung Then
            ausw = New AuswertungEinzelPositionenRäumeAufmaße
            m_auswerteArten.Add(ausw.Beschreibung(), ausw)
        End If

        If Benutzereinstellungen.GetInstance().MengenmehrungsVersion Then
            ausw = New AuswertungPositionenMengenMehrung
            m_auswerteArten.Add(ausw.Beschreibung(), ausw)
        End If

        ausw = New AuswertungPositionenMengenMehrungMinderung
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenFürRechnung
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenMengen
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenMaßkette
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenAufmaße
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungKostengruppen
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungAufmaßePositionen
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungRäumePositionen
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungRäumeKompakt
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenBlätter
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenRäumeBlätter
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungBlätterPositionenKompakt
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)

        ausw = New AuswertungPositionenVorkommen
        m_auswerteArten.Add(ausw.Beschreibung(), ausw)
    End Sub

    ''' <summary>
    ''' Lists only reports whose Intern is False. Internal reports can still be run by description
    ''' through AuswertungErstellen.
    ''' </summary>
    Public Function GetAuswertungsListe() As List(Of String)
        Dim liste As New List(Of String)
        For Each ausw As Auswertung In m_auswerteArten.Values
            If Not ausw.Intern() Then
                liste.Add(ausw.Beschreibung())
            End If
        Next
        Return liste
    End Function

    Public Sub AuswertungErstellen(ByRef i_beschreibung As String, ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        ' An unknown description, such as that of an optional report that was not registered,
        ' raises KeyNotFoundException.
        m_auswerteArten(i_beschreibung).PrintToWorksheet(i_datensammlung, i_ws, i_überschrift, i_datum, i_projekt)
    End Sub

    Public Function EnthältAuswertungRäume(ByVal i_beschreibung As String) As Boolean
        ' Uses the same lookup rule as AuswertungErstellen, so unknown descriptions throw here as
        ' well.
        Return m_auswerteArten(i_beschreibung).EnthältRäume()
    End Function
End Class
