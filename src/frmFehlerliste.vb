''' <summary>
''' Dialog showing a title, a heading, one error message per line, and an image that defaults to the
''' system error icon.
''' </summary>
Public Class frmFehlerliste
    ' Konstruktor: Als erstes einen Text setzen, dann die Fehlerliste abarbeiten
    Public Sub New(ByRef i_fenstertext As String, ByRef i_strÜberschrift As String, ByVal i_fehlerliste As List(Of String), Optional i_bitmap As Bitmap = Nothing)
        InitializeComponent()
        Text = i_fenstertext

        For Each fehler As String In i_fehlerliste
            ' Appends each message with CR LF, so the last line also ends in a line break.
            txtFehler.Text += fehler & vbCrLf
        Next

        lblBeschreibung.Text = i_strÜberschrift

        'Bild laden
        If i_bitmap Is Nothing Then
            pic.Image = SystemIcons.Error.ToBitmap
        Else
            pic.Image = i_bitmap
        End If
    End Sub
End Class
