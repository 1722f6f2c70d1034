Imports System.Windows.Forms

''' <summary>
''' J38 program settings, J39 info, J40 activation, from the ribbon.
''' </summary>
Public Class EinstellungenTests
    Inherits Umgebung

    Private Shared Function Gespeichert(ByVal schlüssel As String) As String
        Return GetSetting("Aufmassmodul2", "Einstellungen", schlüssel, "(fehlt)")
    End Function

    <Fact>
    Public Sub EinstellungenWerdenGespeichertUndWiederGelesen()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Dim gelesen As Decimal = -1
               Dim gelesenerOrdner As String = Nothing
               Try
                   Antworte(Of frmProgrammOptionen)(Sub(f)
                                                        f.nudNachkommastellenMengen.Value = 3
                                                        f.nudNachkommastellenPreise.Value = 1
                                                        f.cbxEuroPreise.Checked = True
                                                        f.cbxTausender.Checked = True
                                                        f.chbFormelnDrucken.Checked = False
                                                        f.cbxKommentare.Checked = False
                                                        f.txtStandardordner.Text = ordner
                                                        f.Button1.PerformClick()
                                                    End Sub)
                   Klick("epiceinstellungen")
                   ' Opened again, the dialog shows what was saved.
                   Antworte(Of frmProgrammOptionen)(Sub(f)
                                                        gelesen = f.nudNachkommastellenMengen.Value
                                                        gelesenerOrdner = f.txtStandardordner.Text
                                                        f.Button2.PerformClick()
                                                    End Sub)
                   Klick("epiceinstellungen")

                   Assert.Empty(Meldungen)
                   Assert.Equal(3D, gelesen)
                   Assert.Equal(ordner, gelesenerOrdner)
                   ' What the next start reads from the user's registry.
                   Assert.Equal("3", Gespeichert("Nachkommastellen"))
                   Assert.Equal("1", Gespeichert("NachkommastellenPreise"))
                   Assert.Equal("True", Gespeichert("EuroPreise"))
                   Assert.Equal("True", Gespeichert("1000erZeichen"))
                   Assert.Equal("False", Gespeichert("FormelnDrucken"))
                   Assert.Equal("False", Gespeichert("KommentareDrucken"))
                   Assert.Equal(ordner, Gespeichert("StandardOrdner"))
                   ' The formats the jobs write take the new settings.
                   Assert.Equal("#,##0.000", Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString)
                   Assert.Equal("#,##0.0 €", Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString)
               Finally
                   Dim settings As Benutzereinstellungen = Benutzereinstellungen.GetInstance
                   settings.NachkommastellenMengen = 2
                   settings.NachkommastellenPreise = 2
                   settings.EuroPreise = False
                   settings.TausenderTrennzeichen = False
                   settings.FormelnDrucken = True
                   settings.KommentareDrucken = True
                   settings.StandardOrdner = ""
                   settings.Speichern()
               End Try
           End Sub)
    End Sub

    <Fact>
    Public Sub InfoZeigtVersionUndTestzeitraum()
        Im(Sub()
               Dim version As String = Nothing
               Dim ablauf As String = Nothing
               Dim testversion As Boolean
               Antworte(Of frmÜber)(Sub(f)
                                        version = f.lblVersion.Text
                                        ablauf = f.lblAblaufdatum.Text
                                        testversion = f.lblZeitlichBegrenzt.Visible AndAlso Not f.lblLizenziert.Visible
                                        f.Button1.PerformClick()
                                    End Sub)
               Klick("info")

               Assert.Equal("64Bit Version 1.0.0", version)
               ' A new user's trial: 7 days from the first start.
               Assert.Equal("bis " & Date.Today.AddDays(7).ToString("dd.MM.yyyy"), ablauf)
               Assert.True(testversion)
           End Sub)
    End Sub

    <Fact>
    Public Sub FalscheUndLeereFreischaltdatenWerdenAbgewiesen()
        Im(Sub()
               Dim ungültig As String = "Die eingegebenen Freischaltdaten sind ungültig! Bitte überprüfen Sie die Korrektheit der angegeben Daten."
               For Each eingabe In {({"Arbeitsplatz 1", "Elektro Muster", "ABCD-EFGH-IJKL-MNOP"}), ({"", "", ""})}
                   Meldungen.Clear()
                   ' The click shows a message box, so it is posted to run after this answer.
                   Antworte(Of frmFreischaltung)(Sub(f)
                                                     f.txtBenutzer.Text = eingabe(0)
                                                     f.txtFirma.Text = eingabe(1)
                                                     f.txtSchlüssel.Text = eingabe(2)
                                                     f.BeginInvoke(New Action(AddressOf f.btnOK.PerformClick))
                                                 End Sub)
                   Antworte(DialogResult.OK)
                   Klick("freischalten")

                   Assert.Equal({ungültig}, Meldungen)
               Next
               For Each schlüssel In {"APBenutzer", "Firma", "Schlüssel"}
                   Assert.Equal("(fehlt)", GetSetting("Aufmassmodul2", "Freischaltung", schlüssel, "(fehlt)"))
               Next
               ' Still the trial: activation stays offered.
               Assert.True(AddIn.HandleControlsVisible(New Steuerelement("freischalten")))
           End Sub)
    End Sub
End Class
