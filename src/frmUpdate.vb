''' <summary>
''' Shows the result of an update check. The constructor switches between an update-available
''' layout, with a clickable link and change notes, and a shorter no-update layout; clicking the
''' link opens its target.
''' </summary>
Public Class frmUpdate
    Public Sub New(ByVal i_update As Boolean, ByVal i_link As String, ByVal i_infos As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If i_update = True Then
            lblKeinUpdate.Visible = False
            lblUpdate.Visible = True
            lblLink.Text = i_link
            ' The whole label text becomes one link whose LinkData is the address, which the click
            ' handler passes to Process.Start.
            lblLink.Links.Add(0, i_link.Length, i_link)
            lblLink.Visible = True
            lblInfo.Visible = True
            lblÄnderungen.Visible = True
            txtInfos.Text = i_infos
            txtInfos.Visible = True

            ' Form height and button position are fixed pixel values for each layout; the taller
            ' one leaves room for the change notes.
            Me.Height = 418
            btnSchließen.Top = 352
        Else
            lblLink.Visible = False
            lblUpdate.Visible = False
            lblInfo.Visible = False
            lblKeinUpdate.Visible = True
            lblÄnderungen.Visible = False
            txtInfos.Visible = False

            Me.Height = 339
            btnSchließen.Top = 262
        End If
    End Sub

    Private Sub lblLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked
        Try
            ' Any exception from opening the link or marking it visited is caught and ignored, so
            ' the form stays open.
            System.Diagnostics.Process.Start(e.Link.LinkData.ToString())
            'Link in Liste markieren und Besuchen-Eigenschaft setzen 
            lblLink.Links(lblLink.Links.IndexOf(e.Link)).Visited = True
        Catch
        End Try
    End Sub

    Private Sub frmUpdate_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    End Sub
End Class
