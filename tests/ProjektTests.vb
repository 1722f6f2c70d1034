Imports Excel = Microsoft.Office.Interop.Excel

Public Class ProjektTests
    Inherits Umgebung

    <Fact>
    Public Sub NeuesProjektLegtDieDateienAnUndÖffnetDasErsteAufmaß()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Schule")
               Assert.Empty(Meldungen)
               For Each dateiname In {"Schule.amxml", "LV_Schule.xls", "RL_Schule.xls", "Forecast_Schule.xls"}
                   Assert.True(File.Exists(Path.Combine(ordner, dateiname)), dateiname)
               Next
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Assert.Equal("Schule_Aufmaß1.xls", wb.Name)
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               Assert.Equal("Schule", ws.Range("B1").Value)
               Assert.Equal("B-4711", ws.Range("F1").Value)
               Assert.Equal("Haus A", ws.Range("J1").Value)
               ' The new Aufmaß belongs to the project, so the ribbon shows its groups.
               Assert.True(AddIn.HandleControlsVisible(New Steuerelement("Aufmass.Group")))
           End Sub)
    End Sub
End Class
