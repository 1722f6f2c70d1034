''' <summary>
''' Activation dialog that checks the entered key against the user and company names and reports the
''' outcome to the user.
''' </summary>
Public Class frmFreischaltung

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click


        ' Hyphens are removed first, so a key typed in grouped blocks is checked as one unbroken
        ' string.
        If Freischaltung.GetInstance.PrüfeFreischaltschlüssel(txtSchlüssel.Text.Replace("-", ""), txtBenutzer.Text, txtFirma.Text) = False Then
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Die eingegebenen Freischaltdaten sind ungültig! Bitte überprüfen Sie die Korrektheit der angegeben Daten.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            ' Setting None stops the OK click from closing the form, so the user can correct the
            ' data and retry.
            Me.DialogResult = Windows.Forms.DialogResult.None
            ' freischalten
        Else
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Vielen Dank für den Kauf des EPIC 64Bit Aufmaßmoduls 2.0. Ihre Freischaltung war erfolgreich.", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        End If

    End Sub
End Class
