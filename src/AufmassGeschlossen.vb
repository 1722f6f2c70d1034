' Holds the number, date, file name, sheet count and lock state of an Aufmaß, filled from XML by
' ReadXml and returned through the base class's overridden getters. ReadXml expects Nummer, Datum,
' Datei, an optional Abgeschlossen and BlattZahl in that order, because each ReadElementString
' consumes one element.
Imports System.Xml
Public Class AufmaßGeschlossen
    Inherits Aufmaß

    Private m_dateiname As String = ""
    Private m_startblatt As Integer = 1
    Private m_blattzahl As Integer = 0
    Private m_nummer As Integer = 0
    Private m_datum As String

    Public Overrides Sub ReadXml(ByVal reader As System.Xml.XmlReader)

        ' Non-numeric Nummer text makes the Integer conversion throw, and nothing after it is
        ' read.
        Me.SetNummer(CType(reader.ReadElementString("Nummer"), Integer))
        Me.SetDatum(reader.ReadElementString("Datum"))
        Me.SetDateiname(reader.ReadElementString("Datei"))

        ' MoveToContent skips whitespace before the optional element is checked; if that element
        ' is absent, the lock flag falls back to False.
        If reader.MoveToContent() = XmlNodeType.Element AndAlso reader.LocalName = "Abgeschlossen" Then
            Me.Abgeschlossen = CBool(reader.ReadElementString("Abgeschlossen"))

            ' A True read from the XML is kept only while this user setting is on.
            If (Benutzereinstellungen.GetInstance.KommentareSiemens() = False) Then
                Me.Abgeschlossen = False
            End If
        Else
            Me.Abgeschlossen = False
        End If

        Me.SetBlattZahl(CType(reader.ReadElementString("BlattZahl"), Integer))

    End Sub

    Public Overrides Function GetAufmaßNummer() As Integer

        Return m_nummer

    End Function

    Public Sub SetNummer(ByVal i_nr As Integer)

        m_nummer = i_nr

    End Sub


    Public Overrides Function GetAufmaßDatum() As String

        Return m_datum

    End Function

    Public Sub SetDatum(ByVal i_dat As String)

        m_datum = i_dat

    End Sub

    Public Overrides Function GetDateiname() As String

        Return m_dateiname

    End Function

    Public Sub SetDateiname(ByVal i_dateiname As String)

        m_dateiname = i_dateiname

    End Sub

    Public Overrides Function GetBlattZahl() As Integer

        Return (m_blattzahl)

    End Function

    Public Sub SetBlattZahl(ByVal i_anz As Integer)

        m_blattzahl = i_anz

    End Sub

End Class
