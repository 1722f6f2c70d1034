''' <summary>
''' Dialog for creating a new project that collects the site and client texts, the storage folder,
''' start sheet, discount, layout and an OZ formatter, which is either read from a GAEB bill of
''' quantities (LV) or set manually. The event handlers copy control values into private fields, and
''' the caller reads them through the read-only properties once the dialog has closed with OK.
''' m_formatter and m_lv are kept in step: choosing a format manually discards any loaded LV, and
''' loading an LV replaces the formatter. btnOK_Click keeps the dialog open until a folder is given
''' and, in import mode, an LV has been loaded.
''' </summary>
Public Class frmNeuesProjekt

    ''' <summary>
    ''' Starts as a GAEB DA1990 formatter and is replaced by the manual format dialog or by the
    ''' formatter obtained when an LV file is read.
    ''' </summary>
    Private m_formatter As OZFormatter = New OZFormatter90
    ''' <summary>
    ''' Stays Nothing until an LV file has been read successfully, and is reset to Nothing whenever
    ''' the format changes or a read fails.
    ''' </summary>
    Private m_lv As LV
    Private m_projektdatei As String
    Private m_speicherordner As String

    ''' <summary>
    ''' These four texts are copied from their text boxes by the handlers below, so each one stays
    ''' empty until its handler has run.
    ''' </summary>
    Private strBV1 As String = ""
    Private strBV2 As String = ""
    Private strAN1 As String = ""
    Private strAN2 As String = ""
    ''' <summary>
    ''' Updated only when the numeric control validates, so it stays 1 if that never happens.
    ''' </summary>
    Private m_startblatt As Integer = 1
    Private m_rabatt As Double = 0
    ''' <summary>
    ''' The starting folder comes from the saved default folder and can be replaced through the
    ''' folder browser.
    ''' </summary>
    Private m_strOrdner As String = Benutzereinstellungen.GetInstance().StandardOrdner
    Private m_logger As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance()
    Private m_controler As Projektsteuerung
    Private m_objex As ExcelApplication
    Private m_layout As String  'Dateiname der Layouts (ohne *.xml)

    Public Sub New(ByRef i_controler As Projektsteuerung, ByVal i_objex As ExcelApplication)
        InitializeComponent()
        m_controler = i_controler
        m_objex = i_objex
    End Sub

    Public ReadOnly Property LV() As LV
        Get
            Return m_lv
        End Get
    End Property

    Public ReadOnly Property OZFormatter() As OZFormatter
        Get
            Return m_formatter
        End Get
    End Property

    Public ReadOnly Property Startblatt() As Integer
        Get
            Return m_startblatt
        End Get
    End Property

    Public ReadOnly Property AufmaßLayoutString() As String
        Get
            Return m_layout
        End Get
    End Property

    Public ReadOnly Property AN1() As String
        Get
            Return strAN1
        End Get
    End Property

    Public ReadOnly Property AN2() As String
        Get
            Return strAN2
        End Get
    End Property

    Public ReadOnly Property BV1() As String
        Get
            Return strBV1
        End Get
    End Property

    Public ReadOnly Property BV2() As String
        Get
            Return strBV2
        End Get
    End Property

    Public ReadOnly Property Ordner() As String
        Get
            Return m_strOrdner
        End Get
    End Property

    Public ReadOnly Property Rabatt() As Double
        Get
            Return m_rabatt
        End Get
    End Property

    Public ReadOnly Property Speicherordner() As String
        Get
            Return m_speicherordner
        End Get
    End Property

    Private Sub frmProjekt_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The label shows the default DA1990 formatter until a file or a manual format replaces
        ' it.
        AktualisiereFormatlabel()
        Me.txtOrdner.Text = m_strOrdner

        ' Setting index 0 also raises cbxFormatArt_SelectedIndexChanged, so the dialog opens in
        ' LV-import mode.
        Me.cbxFormatArt.SelectedIndex = 0

        'Auflistung der verfügbaren Aufmaßlayouts.        
        For Each layout As String In WorksheetFunktionen.GetFiles(GlobaleVariablen.g_ExcelApplication.GetVorlagenPfad(), ".xml")
            ' The dropdown shows each template .xml file by its bare name, without folder or
            ' extension.
            layout = WorksheetFunktionen.EntferneDateiEndung(WorksheetFunktionen.ExtrahiereDateiName(layout))
            cbxLayout.Items.Add(layout)
        Next

        If cbxLayout.Items.Contains("Layout klassisch") Then
            cbxLayout.SelectedItem = "Layout klassisch"
        Else
            cbxLayout.SelectedIndex = 0
        End If
        fbdSpeicherort.SelectedPath = m_strOrdner

        ' Under the alternate-label user setting, the same fields are relabelled, and the second
        ' lines and the discount box are shown.
        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
            lblBV1.Text = "Gebäude:"
            lblBV2.Text = "Bearbeiter:"
            lblBV2.Visible = True
            lblAN1.Text = "Nr. Bestellung:"
            lblAN2.Text = "Nr. Projekt:"
            lblAN2.Visible = True
            lblRabatt.Visible = True
            txtRabatt.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Checks the formatter's type against the three GAEB kinds in turn, and the label is left
    ''' unchanged when none of them matches.
    ''' </summary>
    Private Sub AktualisiereFormatlabel()
        If TypeOf m_formatter Is OZFormatter90 Then
            txtFormat.Text = "GAEB DA1990, Format: " + m_formatter.GetShortMaskStringGAEB
        ElseIf TypeOf m_formatter Is OZFormatter2000 Then
            txtFormat.Text = "GAEB DA2000, Format: " + m_formatter.GetShortMaskStringGAEB
        ElseIf TypeOf m_formatter Is OZFormatter2000XML Then
            txtFormat.Text = "GAEB DA2000 XML, Format: " + m_formatter.GetShortMaskStringGAEB
        End If
    End Sub

    Private Sub btnFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFormat.Click
        Dim optform As New frmOptions
        optform.Initialize()
        ' Fills the options form from the current formatter, so the dialog opens with the current
        ' mask.
        m_formatter.FülleOptionenForm(optform, False)
        If optform.ShowDialog(Me.Owner) = Windows.Forms.DialogResult.OK Then
            m_formatter = Nothing
            ' A loaded LV was read with the old format, so it is dropped together with its path to
            ' keep the LV and the formatter consistent.
            m_lv = Nothing
            Me.txtLV.Text = ""
            m_formatter = OZFormatterFabrik.NewOZFormatter(optform)
            AktualisiereFormatlabel()
        End If
    End Sub

    Private Sub btnOrdner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOrdner.Click
        If Me.fbdSpeicherort.ShowDialog() = Windows.Forms.DialogResult.OK Then
            m_strOrdner = fbdSpeicherort.SelectedPath
        End If
        ' Runs after the browser whether it was confirmed or cancelled, so any text typed by hand
        ' is overwritten with the stored folder.
        Me.txtOrdner.Text = m_strOrdner
    End Sub

    ''' <summary>
    ''' Runs on every text change, not only on validation, so under the default setting the project
    ''' name follows each keystroke.
    ''' </summary>
    Private Sub txtBV1_Validating(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBV1.TextChanged
        If Not Benutzereinstellungen.GetInstance().KommentareSiemens() Then
            txtProjektname.Text = txtBV1.Text
        End If
        strBV1 = txtBV1.Text
    End Sub

    Private Sub txtBV2_Validating(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBV2.Validating
        strBV2 = txtBV2.Text
    End Sub

    Private Sub txtAN1_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtAN1.Validating
        strAN1 = txtAN1.Text
    End Sub

    Private Sub txtAN2_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtAN2.Validating
        ' Under the alternate-label setting the project name follows this field instead of txtBV1.
        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
           txtProjektname.Text = txtAN2.Text
        End If

        strAN2 = txtAN2.Text
    End Sub

    Private Sub nudStartblatt_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles nudStartblatt.Validating
        ' Convert.ToInt32 on a Decimal rounds to the nearest whole number, with halves going to
        ' the even number, so 2.5 gives 2.
        m_startblatt = Convert.ToInt32(nudStartblatt.Value)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Me.txtOrdner.Text = "" Then
            m_logger.SendeNutzerNachricht("Bitte geben Sie einen Speicherort für das Projekt an!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            ' btnOK closes the dialog with OK only after both checks (below); a failed check leaves
            ' DialogResult None, so the dialog stays open.
            Me.DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        End If

        ' An LV is required only in import mode (index 0); in manual mode the formatter alone is
        ' enough.
        If Me.cbxFormatArt.SelectedIndex = 0 AndAlso Me.m_lv Is Nothing Then
            m_logger.SendeNutzerNachricht("Bitte wählen Sie ein Leistungsverzeichnis aus oder geben Sie das OZ-Format an!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Me.DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        End If

        ' The default folder is saved only after both checks pass, so a rejected dialog leaves the
        ' settings unchanged.
        If cbxStandardordner.Checked Then
            Benutzereinstellungen.GetInstance().StandardOrdner = txtOrdner.Text
            Benutzereinstellungen.GetInstance().Speichern()
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub btnLV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLV.Click
        Dim datei As String = ""
        Dim formatter As OZFormatter = Nothing

        ' The filter is set on every call because btnRL_Click shares ofdLV and sets its own
        ' filter.
        ofdLV.Filter = "GAEB81/83/85/86-Dateien (*.D81;*.D83;*.D85;*.D86;*.P81;*.P83;*.P85;*.P86;*.X81;*.X83;*.X85;*.X86)| *.D81;*.D83;*.D85;*.D86;*.P81;*.P83;*.P85;*.P86;*.X81;*.X83;*.X85;*.X86| Alle Dateien (*.*)|*.*"
        ofdLV.FilterIndex = 1
        If ofdLV.ShowDialog = Windows.Forms.DialogResult.OK Then
            datei = ofdLV.FileName

            Try 'Einlesen der Datei
                ' Exceptions other than LVFabrikException are not caught here and leave this
                ' handler.
                LVFabrik.LVEinlesen(m_lv, datei, formatter)
            Catch fe As LVFabrik.LVFabrikException
                m_logger.SendeNutzerNachricht(fe.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                ' A failed read clears the LV and its path but keeps the previous formatter.
                m_lv = Nothing
                Me.txtLV.Text = ""
                Exit Sub
            End Try
            ' The formatter and path are taken over only after a successful read.
            m_formatter = formatter
            Me.txtLV.Text = datei
            Me.AktualisiereFormatlabel()
        End If
    End Sub

    Private Sub cbxFormatArt_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxFormatArt.SelectedIndexChanged
        ' Index 0 shows the LV file controls and index 1 shows the manual format button; the two
        ' sets are never visible together.
        Select Case cbxFormatArt.SelectedIndex
            Case 0  'aus Leistungsverzeichnis importieren
                Me.btnLV.Visible = True
                Me.btnFormat.Visible = False
                Me.txtLV.Visible = True
                Me.lblLV.Visible = True
            Case 1  'manuell festlegen
                Me.btnFormat.Visible = True
                Me.btnLV.Visible = False
                Me.txtLV.Visible = False
                Me.lblLV.Visible = False
        End Select
    End Sub

    Private Sub btnRL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRL.Click
        ' Uses the shared file dialog with an Excel filter; the chosen path goes only into txtRL.
        ofdLV.Filter = "Excel-Dateien (*.xls)| *.xls| Alle Dateien (*.*)|*.*"
        ofdLV.FilterIndex = 1
        If ofdLV.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtRL.Text = ofdLV.FileName
        End If
    End Sub

    Private Sub txtRabatt_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtRabatt.Validating
        Dim rabatt As Double = 0
        txtRabatt.Text = txtRabatt.Text.Trim()
        If txtRabatt.Text = "" Then
            rabatt = 0
        Else        'das Ziffernformat soll unabhängig von
            ' A point or comma is turned into the locale's decimal separator, so "12.5" and "12,5" give the same value.
            txtRabatt.Text = txtRabatt.Text.Replace(",", ".").Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)    'von Ländereinstellungen funktionieren.
            If IsNumeric(txtRabatt.Text) Then   'Prüfung auf Numerik
                rabatt = txtRabatt.Text
                ' The limits 0 and 100 are allowed; a value such as 150 is reported and reset to
                ' 0.
                If rabatt < 0 OrElse rabatt > 100 Then
                    'Ungültiger Wert => Projektrabatt = 0 Prozent
                    Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Ungültiger Projektrabatt", "Der Projektrabatt muss zwischen 0 und 100 Prozent liegen.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    rabatt = 0
                End If
            Else
                Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Ungültiger Projektrabatt", "Der Projektrabatt muss numerisch sein.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                rabatt = 0
            End If
        End If

        'Anzeige in Prozent mit zwei Nachkommastellen
        txtRabatt.Text = rabatt.ToString("0.00")
        m_rabatt = rabatt
    End Sub
End Class
