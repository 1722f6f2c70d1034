' Describes one axis of a pivot table as an ordered array of Überschrift entries, each carrying
' Print, IsKey and Vorn flags. PivotTabelle reads it for column lists, DataView sort strings,
' labels and the composite key strings that tie source records to pivot rows and columns. The
' Excel formatting methods map printed entries to 1-based columns or rows of a range. Printed
' entries drive positions and labels, and key entries drive keys and sorting.
Imports Microsoft.Office.Interop
''' <summary>
''' Entry order matters throughout: it fixes the column order, the key order and the 1-based print
''' positions.
''' </summary>
Public Class PivotZeilenSpalten
    Private m_einträge() As Überschrift

    ''' <summary>
    ''' Looks each type up by its full name, and a type missing from i_üsLookup throws
    ''' KeyNotFoundException. i_print needs at least as many elements as i_einträge. An empty
    ''' i_einträge gives an empty m_einträge.
    ''' </summary>
    Public Sub New(ByRef i_einträge() As Type, ByRef i_üsLookup As Dictionary(Of String, Überschrift), ByRef i_print() As Boolean)
        Dim i As Integer = 0
        ReDim m_einträge(i_einträge.GetUpperBound(0))
        For Each ta As Type In i_einträge
            m_einträge(i) = i_üsLookup(ta.ToString())
            m_einträge(i).Print = i_print(i)
            i = i + 1
        Next
    End Sub
    ''' <summary>
    ''' Leaves the Print flags of the looked-up entries as they are.
    ''' </summary>
    Public Sub New(ByRef i_einträge() As Type, ByRef i_üsLookup As Dictionary(Of String, Überschrift))
        Dim i As Integer = 0
        ReDim m_einträge(i_einträge.GetUpperBound(0))
        For Each ta As Type In i_einträge
            m_einträge(i) = i_üsLookup(ta.ToString())
            i = i + 1
        Next
    End Sub

    Public Function PrintAnzahlGesamt() As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To m_einträge.GetUpperBound(0)
            If m_einträge(i).Print = True Then
                count = count + 1
            End If
        Next i
        Return count
    End Function

    ''' <summary>
    ''' Counts entries that are both printed and Vorn. PivotTabelle uses this count as the column
    ''' index where axis labels go.
    ''' </summary>
    Public Function PrintAnzahlVorn() As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To m_einträge.GetUpperBound(0)
            If m_einträge(i).Print = True AndAlso m_einträge(i).Vorn = True Then
                count = count + 1
            End If
        Next i
        Return count
    End Function
    Public Function GesamtAnzahlVorn() As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To m_einträge.GetUpperBound(0)
            If m_einträge(i).Vorn = True Then
                count = count + 1
            End If
        Next i
        Return count
    End Function
    Public Function Anzahl() As Integer
        Return m_einträge.Length
    End Function

    ''' <summary>
    ''' count is the 1-based position among printed entries, matching Excel's 1-based Columns and
    ''' Rows indexing. With i_komplett, every printed entry formats the whole range in turn.
    ''' </summary>
    Public Sub FormatiereBereich(ByRef i_range As Excel.Range, ByVal i_spalten As Boolean, Optional ByRef i_komplett As Boolean = False)
        Dim i As Integer
        Dim count = 0
        For i = 0 To m_einträge.GetUpperBound(0)
            If m_einträge(i).Print Then
                count = count + 1
                If i_komplett Then
                    m_einträge(i).FormatiereZeileSpalte(i_range)
                ElseIf i_spalten Then
                    m_einträge(i).FormatiereZeileSpalte(i_range.Columns(count))
                Else
                    m_einträge(i).FormatiereZeileSpalte(i_range.Rows(count))
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Finds the i_colrow-th printed entry, counting from 1. For example, Print flags False, True,
    ''' True with i_colrow 2 select index 2. i_colrow must lie between 1 and PrintAnzahlGesamt,
    ''' otherwise the index runs past the array.
    ''' </summary>
    Public Sub FormatiereZeileSpalte(ByVal i_colrow As Integer, ByRef i_range As Excel.Range)
        Dim i As Integer = 0
        Dim count As Integer = 0
        If m_einträge(i).Print Then
            count = count + 1
        End If
        While (count <> i_colrow)
            i = i + 1
            If m_einträge(i).Print Then
                count = count + 1
            End If
        End While
        m_einträge(i).FormatiereZeileSpalte(i_range)
    End Sub

    ''' <summary>
    ''' Joins key names, each prefixed with '§|§': keys X and Y give '§|§X§|§Y', and no keys give an
    ''' empty string.
    ''' </summary>
    Public Function GetString() As String
        Dim output As String = ""

        For Each ü As Überschrift In m_einträge
            If ü.IsKey Then
                output = output & "§|§" & ü.ToString
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Returns a one-element array holding Nothing when no entry is printed, because output starts
    ''' with one slot.
    ''' </summary>
    Public Function GetPrintStringArray() As String()
        Dim output(0) As String
        Dim count As Integer = 0

        For Each ü As Überschrift In m_einträge
            If ü.Print Then
                ReDim Preserve output(count)
                output(count) = ü.ToString
                count = count + 1
            End If
        Next
        Return output
    End Function
    Public Function GetBezeichnungStringArray() As String()
        Dim output(0) As String
        Dim count As Integer = 0

        For Each ü As Überschrift In m_einträge
            If ü.Print Then
                ReDim Preserve output(count)
                output(count) = ü.ToBezeichnung
                count = count + 1
            End If
        Next
        Return output
    End Function

    Public Function GetKeyStringArray() As String()
        Dim output(0) As String
        Dim count As Integer = 0

        For Each ü As Überschrift In m_einträge
            If ü.IsKey Then
                ReDim Preserve output(count)
                output(count) = ü.ToString
                count = count + 1
            End If
        Next
        Return output
    End Function
    'Returned alle m_einträg in String Array
    Public Function GetFullStringArray() As String()
        Dim output(m_einträge.GetUpperBound(0)) As String
        Dim count As Integer = 0

        For Each ü As Überschrift In m_einträge
            output(count) = ü.ToString
            count = count + 1
        Next
        Return output
    End Function

    ''' <summary>
    ''' Key names in entry order, separated by commas, in the form DataView.Sort expects, e.g. 'X,
    ''' Y'.
    ''' </summary>
    Public Function GetSortString() As String
        Dim output As String = ""

        For Each ü As Überschrift In m_einträge
            If ü.IsKey Then
                If output <> "" Then
                    output = output & ", "
                End If
                output = output & ü.ToString
            End If
        Next
        Return output
    End Function

    'Gibt den Zusammengesetzten String der Spalten des Datensatzes zurück
    Public Function GetInhaltString(ByVal i_zeile As DataRow) As String
        Dim output As String = ""

        For Each ü As Überschrift In m_einträge
            If ü.IsKey Then
                output = output & "§|§" & i_zeile.Item(ü.ToString).ToString
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Column 0 gets the composite key and the printed values fill columns 1 onward, matching the
    ''' header columns PivotTabelle creates.
    ''' </summary>
    Public Sub FülleZeile(ByRef i_row As DataRow, ByRef i_zeile As DataRow)
        Dim count As Integer = 1

        i_row.Item(0) = GetInhaltString(i_zeile)

        For Each ü As Überschrift In m_einträge
            If ü.Print Then
                i_row.Item(count) = i_zeile.Item(ü.ToString).ToString
                count = count + 1
            End If
        Next

    End Sub
End Class
