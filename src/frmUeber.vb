''' <summary>
''' About dialog that on load sets up the clickable link and shows one licence state: the holder for
''' unlimited activation, a dongle notice when a dongle is found, otherwise the expiry date.
''' </summary>
Public Class frmÜber


    Private Sub frmÜber_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim linkText As String = "http://www.vantor-software.example"

        ' The link spans the whole label text from index 0 and carries the address as LinkData,
        ' which the click handler passes to Process.Start.
        Me.lblLink.Links.Add(0, linkText.Length, linkText)
        Dim inst As Freischaltung = Freischaltung.GetInstance
        If inst.IstUnbegrenztFreigeschaltet Then
            Me.lblLizenziert.Text = "freigeschaltet für:" & vbNewLine & inst.LeseLizenzinhaber
            Me.lblLizenziert.Visible = True
            Me.lblZeitlichBegrenzt.Visible = False
            Me.lblAblaufdatum.Visible = False
        Else
            If inst.SucheDongle Then
                Me.lblLizenziert.Text = "freigeschaltet durch Vantor Dongle"
                Me.lblLizenziert.Visible = True
                Me.lblZeitlichBegrenzt.Visible = False
                Me.lblAblaufdatum.Visible = False
            Else
                Me.lblAblaufdatum.Text = "bis " & inst.GetAblaufDatum.ToShortDateString
                Me.lblLizenziert.Visible = False
                Me.lblZeitlichBegrenzt.Visible = True
                Me.lblAblaufdatum.Visible = True
            End If
        End If
    End Sub

    Private Sub lblLink_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked
        Try
            System.Diagnostics.Process.Start(e.Link.LinkData.ToString())
            ' Only reached if starting the process succeeded; any exception is swallowed and the
            ' link then stays unmarked.
            Me.lblLink.Links(Me.lblLink.Links.IndexOf(e.Link)).Visited = True
        Catch
        End Try
    End Sub

End Class
