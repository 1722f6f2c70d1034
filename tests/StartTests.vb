Public Class StartTests
    Inherits Umgebung

    <Fact>
    Public Sub DasBandZeigtDieAllgemeineGruppeImTestzeitraum()
        Im(Sub()
               Dim xml As String = AddIn.GetCustomUI("Microsoft.Excel.Workbook")
               Dim band = System.Xml.Linq.XDocument.Parse(xml)
               Assert.Contains("neuesprojekt", xml)
               Assert.True(AddIn.HandleControlsVisible(New Steuerelement("EPIC.Tab")))
               ' The new user's trial enables a new project; no project group without a project.
               Assert.True(AddIn.HandleControlsEnabled(New Steuerelement("neuesprojekt")))
               Assert.False(AddIn.HandleControlsVisible(New Steuerelement("Projekt.Group")))
           End Sub)
    End Sub
End Class
