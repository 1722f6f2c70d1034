''' <summary>
''' Options dialog that copies user settings from the shared Benutzereinstellungen instance into its
''' controls on load, then writes them back and saves them when Button1 is clicked. During saving it
''' sets two flags that say whether quantity or price number formatting changed, and callers read
''' them through the two query functions after the dialog. The flags start False and the shown code
''' only ever sets them to True.
''' </summary>
Public Class frmProgrammOptionen
    Dim m_nachkommaMengenGeändert As Boolean = False
    Dim m_nachkommaPreiseGeändert As Boolean = False

    Private Sub frmProgrammOptionen_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Dim settings As Benutzereinstellungen = Benutzereinstellungen.GetInstance()

        ' The trial-period hint option is only offered while the program is not activated.
        If Freischaltung.GetInstance.IstFreigeschaltet Then
            chbTestzeitraumHinweis.Visible = False
        Else
            chbTestzeitraumHinweis.Visible = True
        End If

        txtVorlagenOrdner.Text = settings.VorlagenOrdner

        chbFormelnDrucken.Checked = settings.FormelnDrucken

        chbTestzeitraumHinweis.Checked = settings.TestzeitraumMeldungZeigen

        nudNachkommastellenMengen.Value = settings.NachkommastellenMengen
        nudNachkommastellenPreise.Value = settings.NachkommastellenPreise

        txtStandardordner.Text = settings.StandardOrdner

        cbxEuroPreise.Checked = settings.EuroPreise
        cbxTausender.Checked = settings.TausenderTrennzeichen

        ' When ÜbertragsVersion is off, the checkbox is hidden and its checked state is not loaded
        ' from settings.
        If settings.ÜbertragsVersion = True Then
            cbxUebertraegeAusblenden.Checked = settings.UebertraegeAusblenden
            cbxUebertraegeAusblenden.Visible = True
        Else
            cbxUebertraegeAusblenden.Visible = False
        End If

        If settings.KommentareSiemens = True Then
            cbxKommentare.Checked = settings.KommentareDrucken
            cbxKommentare.Visible = True
        Else
            cbxKommentare.Visible = False
        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim settings As Benutzereinstellungen = Benutzereinstellungen.GetInstance()

        ' The old decimal counts are captured here so they can be compared after the new values
        ' are written and saved.
        Dim nk_Mengen_Vorher As Integer = settings.NachkommastellenMengen
        Dim nk_Preise_Vorher As Integer = settings.NachkommastellenPreise

        settings.FormelnDrucken = chbFormelnDrucken.Checked
        settings.UebertraegeAusblenden = cbxUebertraegeAusblenden.Checked
        settings.KommentareDrucken = cbxKommentare.Checked

        settings.TestzeitraumMeldungZeigen = chbTestzeitraumHinweis.Checked

        settings.NachkommastellenMengen = nudNachkommastellenMengen.Value      'Nachkommastellen für Mengen
        settings.NachkommastellenPreise = nudNachkommastellenPreise.Value      'Nachkommastellen für Preise
        settings.StandardOrdner = txtStandardordner.Text

        ' This must run before the settings are overwritten below, or both sides would always
        ' match. For example, if the separator was on and the user unchecks it, both flags become
        ' True.
        If cbxTausender.Checked <> settings.TausenderTrennzeichen Then
            m_nachkommaPreiseGeändert = True
            m_nachkommaMengenGeändert = True
        End If

        ' A change to euro pricing affects only prices, so only the price flag is set.
        If cbxEuroPreise.Checked <> settings.EuroPreise Then
            m_nachkommaPreiseGeändert = True
        End If

        settings.EuroPreise = cbxEuroPreise.Checked
        settings.TausenderTrennzeichen = cbxTausender.Checked

        settings.Speichern()

        ' For example, a count of 2 before and 3 now sets the quantity flag.
        If settings.NachkommastellenMengen <> nk_Mengen_Vorher Then
            m_nachkommaMengenGeändert = True
        End If

        If settings.NachkommastellenPreise <> nk_Preise_Vorher Then
            m_nachkommaPreiseGeändert = True
        End If
    End Sub

    Public Function NachkommaMengenGeändert() As Boolean
        Return m_nachkommaMengenGeändert
    End Function

    Public Function NachkommaPreiseGeändert() As Boolean
        Return m_nachkommaPreiseGeändert
    End Function

    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowse.Click
        ' The folder dialog opens at the saved folder rather than the text box contents, and
        ' cancelling leaves the text box unchanged.
        fbdStandardordner.SelectedPath = Benutzereinstellungen.GetInstance.StandardOrdner

        If fbdStandardordner.ShowDialog() <> DialogResult.Cancel Then
            txtStandardordner.Text = fbdStandardordner.SelectedPath
        End If
    End Sub
End Class
