Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' J38 program settings, J39 info, J40 activation, from the ribbon. The add-in leaves its dialogs
''' undisposed; Mono's finalizer of such a form can break the run, so the tests dispose them.
''' </summary>
Public Class EinstellungenTests
    Inherits Umgebung

    ''' <summary>
    ''' Gespeichert reads one key of the stored program settings for the given application and
    ''' section, returning "(fehlt)" when the key does not exist so that an assertion can tell a
    ''' missing value from an empty one.
    ''' </summary>
    Private Shared Function Gespeichert(ByVal schlüssel As String) As String
        Return GetSetting("Aufmassmodul2", "Einstellungen", schlüssel, "(fehlt)")
    End Function

    <Fact>
    Public Sub EinstellungenWerdenGespeichertUndWiederGelesen()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               NeuesProjekt("Einstellungen")
               Dim ws As Excel.Worksheet = App.ActiveWorkbook.Sheets(1)
               ' The values -1 and Nothing remain only if the second dialog's handler never runs,
               ' and the assertions below then reject them.
               Dim gelesen As Decimal = -1
               Dim gelesenerOrdner As String = Nothing
               ' Both handlers add their form to this one list, so disposal waits until both
               ' ribbon clicks have finished with their dialogs.
               Dim dialoge As New List(Of Form)
               Try
                   ' Each handler is registered with Antworte before the Klick call that shows the
                   ' dialog, and it fills or reads the form in that call.
                   Antworte(Of frmProgrammOptionen)(Sub(f)
                                                        dialoge.Add(f)
                                                        ' These entries all differ from the values the
                                                        ' Finally block restores (2, 2, False, False, True,
                                                        ' True, ""), so each stored key can only match if
                                                        ' this dialog wrote it.
                                                        f.nudNachkommastellenMengen.Value = 3
                                                        f.nudNachkommastellenPreise.Value = 1
                                                        f.cbxEuroPreise.Checked = True
                                                        f.cbxTausender.Checked = True
                                                        f.chbFormelnDrucken.Checked = False
                                                        f.cbxKommentare.Checked = False
                                                        f.txtStandardordner.Text = ordner
                                                        ' Button1 confirms the entries; the registry and
                                                        ' sheet assertions below depend on this click having
                                                        ' saved them.
                                                        f.Button1.PerformClick()
                                                    End Sub)
                   Klick("epiceinstellungen")
                   ' Opened again, the dialog shows what was saved.
                   Antworte(Of frmProgrammOptionen)(Sub(f)
                                                        dialoge.Add(f)
                                                        gelesen = f.nudNachkommastellenMengen.Value
                                                        gelesenerOrdner = f.txtStandardordner.Text
                                                        ' Button2 closes the second dialog after reading it,
                                                        ' so the values checked afterwards come from the
                                                        ' first dialog alone.
                                                        f.Button2.PerformClick()
                                                    End Sub)
                   Klick("epiceinstellungen")
                   dialoge.ForEach(Sub(d) d.Dispose())

                   ' No message box may have appeared while either dialog was handled.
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
                   ' The open Aufmaß takes three places: format, and each quantity rounded to them in the sheet total.
                   Assert.Equal("#,##0.000", CType(ws.Cells(8, 4), Excel.Range).NumberFormat)
                   ' With three places, 1,0006 becomes 1,001 in the sheet total, so row 32 shows
                   ' 2,002 rather than 2,0012, and the nine-digit precision of the assert
                   ' separates the two.
                   CType(ws.Cells(8, 4), Excel.Range).TypeIn("1,0006")
                   CType(ws.Cells(9, 4), Excel.Range).TypeIn("1,0006")
                   Assert.Equal(2.002, CDbl(CType(ws.Cells(32, 4), Excel.Range).Value), 9)
               Finally
                   ' Whether the assertions passed or failed, the settings are set back to these
                   ' values and saved, so later tests start from them.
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
               ' The form is kept in über so it can be disposed after the click has returned.
               Dim über As Form = Nothing
               Antworte(Of frmÜber)(Sub(f)
                                        über = f
                                        version = f.lblVersion.Text
                                        ablauf = f.lblAblaufdatum.Text
                                        ' This counts as a trial only when the time-limited label
                                        ' is visible and the licensed label is hidden.
                                        testversion = f.lblZeitlichBegrenzt.Visible AndAlso Not f.lblLizenziert.Visible
                                        f.Button1.PerformClick()
                                    End Sub)
               Klick("info")
               über.Dispose()

               Assert.Equal("64Bit Version 1.0.0", version)
               ' A new user's trial: 7 days from the first start.
               Assert.Equal("bis " & Date.Today.AddDays(7).ToString("dd.MM.yyyy"), ablauf)
               Assert.True(testversion)
           End Sub)
    End Sub

    <Fact>
    Public Sub FalscheUndLeereFreischaltdatenWerdenAbgewiesen()
        Im(Sub()
               ' The refusal text is compared word for word with the message collected by the
               ' test.
               Dim ungültig As String = "Die eingegebenen Freischaltdaten sind ungültig! Bitte überprüfen Sie die Korrektheit der angegeben Daten."
               ' Mono closes the dialog on its OK button even after a refusal, so each attempt opens it.
               For Each eingabe In {({"Arbeitsplatz 1", "Elektro Muster", "ABCD-EFGH-IJKL-MNOP"}), ({"", "", ""})}
                   ' Clearing the messages before each attempt makes the assert below check only
                   ' that attempt's message.
                   Meldungen.Clear()
                   Dim dialog As Form = Nothing
                   Antworte(Of frmFreischaltung)(Sub(f)
                                                     dialog = f
                                                     f.txtBenutzer.Text = eingabe(0)
                                                     f.txtFirma.Text = eingabe(1)
                                                     f.txtSchlüssel.Text = eingabe(2)
                                                     f.btnOK.PerformClick()
                                                 End Sub)
                   ' The refusal message box is answered with OK, so the click can return.
                   Quittiere(DialogResult.OK)
                   Klick("freischalten")
                   dialog.Dispose()

                   Assert.Equal({ungültig}, Meldungen)
               Next
               ' After both refusals, none of the three activation keys may have been stored.
               For Each schlüssel In {"APBenutzer", "Firma", "Schlüssel"}
                   Assert.Equal("(fehlt)", GetSetting("Aufmassmodul2", "Freischaltung", schlüssel, "(fehlt)"))
               Next
               ' Still the trial: activation stays offered.
               Assert.True(AddIn.HandleControlsVisible(New Steuerelement("freischalten")))
           End Sub)
    End Sub
End Class
