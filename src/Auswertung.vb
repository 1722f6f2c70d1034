''' <summary>
''' Abstract evaluation: subclasses supply a description, print a data collection to an Excel
''' worksheet with heading, date and project, and report two flags.
''' </summary>
Public MustInherit Class Auswertung


    Public MustOverride Function Beschreibung() As String
    Public MustOverride Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_sh As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
    Public MustOverride Function EnthältRäume() As Boolean
    Public MustOverride Function Intern() As Boolean

End Class
