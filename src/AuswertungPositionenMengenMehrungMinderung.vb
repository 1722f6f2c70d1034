Imports Microsoft.Office.Interop

''' <summary>
''' Like AuswertungPositionenMengenMehrung, but column I holds every difference between the
''' measured and the contract total, so lower measured totals reduce the sum too.
''' </summary>
Public Class AuswertungPositionenMengenMehrungMinderung
    Inherits AuswertungPositionenMengenMehrung

#Region "Interface"

    Public Overrides Function Beschreibung() As String
        Return "nach Positionen (mit Mengenmehrung und -minderung)"
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        MyBase.PrintToWorksheet(i_datensammlung, i_ws, i_überschrift, i_datum, i_projekt)

        With i_ws
            .Range("G3").Value = "Mehrung/Minderung aus Aufmaßrechnung"
            .Range("I4").Value = "GPMehrung/Minderung"
            .Range("I4").Characters(3, 17).Font.Subscript = True
            ' The base class leaves its rounded sum in the last row of column I.
            Dim summenZeile As Integer = .Cells(.Rows.Count, 9).End(Excel.XlDirection.xlUp).Row
            For zeile As Integer = 5 To summenZeile - 1
                Dim GPAufmaß, GPLV As Double
                Try
                    GPAufmaß = CDbl(.Cells(zeile, 8).Value)
                Catch ex As Exception
                    GPAufmaß = 0
                End Try
                Try
                    GPLV = CDbl(.Cells(zeile, 6).Value)
                Catch ex As Exception
                    GPLV = 0
                End Try
                If GPAufmaß - GPLV <> 0 Then
                    .Cells(zeile, 9).Value = GPAufmaß - GPLV
                End If
            Next
            ' The base class merged A:H of this row, so its label shows from the upper-left cell.
            .Cells(summenZeile, 1).Value = "Summe Mengenmehrung/-minderung:"
        End With
    End Sub

#End Region

End Class
