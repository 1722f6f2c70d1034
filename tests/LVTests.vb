''' <summary>
''' Reads the GAEB file lv90.d81 through LVFabrik.LVEinlesen into an empty LV, starting with no
''' formatter, and checks its two positions' short texts and the first one's quantity 12.5.
''' </summary>
Public Class LVTests
    Inherits Umgebung

    <Fact>
    Public Sub GAEB90WirdInEinLVGelesen()
        Im(Sub()
               Dim lv As New LV
               Dim formatter As OZFormatter = Nothing
               LVFabrik.LVEinlesen(lv, Datei("lv90.d81"), formatter)

               Assert.Equal(2, lv.AnzahlPositionen)
               Dim positionen = lv.GetPositionen()
               Assert.Equal("Kabel NYM-J 3x1,5 verlegen", positionen(0).KurzText)
               Assert.Equal(12.5, positionen(0).MengeLV)
               Assert.Equal("Baustelleneinrichtung", positionen(1).KurzText)
           End Sub)
    End Sub
End Class
