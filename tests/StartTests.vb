''' <summary>
''' Checks that, in a new user's trial, the add-in's ribbon markup offers a new project, and that
''' the tab and activation control are shown and the new-project control is enabled.
''' </summary>
Public Class StartTests
    Inherits Umgebung

    <Fact>
    Public Sub DasBandZeigtDieAllgemeineGruppeImTestzeitraum()
        Im(Sub()
               Dim xml As String = AddIn.GetCustomUI("Microsoft.Excel.Workbook")
               ' XDocument.Parse throws on markup that is not well-formed XML, and Im rethrows
               ' that as the test's failure.
               Dim band = System.Xml.Linq.XDocument.Parse(xml)
               Assert.Contains("neuesprojekt", xml)
               Assert.True(AddIn.HandleControlsVisible(New Steuerelement("EPIC.Tab")))
               ' The new user's trial enables a new project; activation is still offered.
               Assert.True(AddIn.HandleControlsEnabled(New Steuerelement("neuesprojekt")))
               Assert.True(AddIn.HandleControlsVisible(New Steuerelement("freischalten")))
           End Sub)
    End Sub
End Class
