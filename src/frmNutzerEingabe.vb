''' <summary>
''' Shows the constructor's prompt in a label and returns the text typed into the text box.
''' </summary>
Public Class frmNutzerEingabe

    Public Sub New(ByRef i_eingabetext As String)

        InitializeComponent()
        lblPrompt.Text = i_eingabetext
    End Sub

    Public ReadOnly Property GetEingabetext() As String
        Get
            Return TextBox1.Text
        End Get
    End Property
End Class
