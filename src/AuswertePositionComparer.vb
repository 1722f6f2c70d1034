' Two comparers order AuswertePosition objects by a list of attribute types, checked in turn until
' one differs; they differ only in whether positions lacking an attribute go first or last.
' Compare hands each criterion to the private helper, which reads the attribute through
' GetAttribut and picks an integer or a string comparison from the criterion's base type. Without
' criteria both fall back to AttributOrdnungszahlGAEB alone.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core

Class AuswertePositionComparerLeeresAmAnfang
    Implements System.Collections.Generic.IComparer(Of AuswertePosition)

    Dim m_kriterien As System.Collections.Generic.List(Of Type)

    Public Sub New(i_kriterien As System.Collections.Generic.List(Of Type))
        ' A null or empty list is replaced by one default criterion, so Compare has at least one
        ' type to check; a non-empty list is kept by reference, not copied.
        If i_kriterien Is Nothing OrElse i_kriterien.Count = 0 Then
            m_kriterien = New System.Collections.Generic.List(Of Type)
            m_kriterien.Add(GetType(AttributOrdnungszahlGAEB))
        Else
            m_kriterien = i_kriterien
        End If
    End Sub

    Public Function Compare(x As AuswertePosition, y As AuswertePosition) As Integer Implements System.Collections.Generic.IComparer(Of AuswertePosition).Compare
        Dim l_Ergebnis As Integer
        ' Criteria rank by list position: the first nonzero result decides, and later ones only
        ' break ties. If all give 0 the loop ends with l_Ergebnis = 0 and the positions count as
        ' equal.
        For Each l_kriterium As Type In m_kriterien
            'vergleiche nach Attribut
            l_Ergebnis = SortiereNachAttributLeeresAmAnfang(l_kriterium, x, y)
            'erledigt?
            If l_Ergebnis <> 0 Then
                'ja: return
                Return l_Ergebnis
            End If
        Next
        'kein Unterschied? - Sortierkriterium nicht passend
        Return l_Ergebnis
    End Function

    Private Function SortiereNachAttributLeeresAmAnfang(ByVal i_type As Type, x As AuswertePosition, y As AuswertePosition) As Integer
        ' Integer mode is chosen when the first generic argument of the criterion's base type is
        ' Int32; the base type must be generic, otherwise indexing the empty argument array
        ' throws.
        If System.Type.GetTypeCode(i_type.BaseType.GetGenericArguments()(0)) = TypeCode.Int32 Then
            'Integer Wert abfragen
            Dim xWert As Integer
            Dim yWert As Integer

            If x.GetAttribut(i_type) Is Nothing Then
                ' A missing attribute becomes Integer.MinValue so it sorts ahead of every present
                ' value; e.g. x missing and y "3" give MinValue.CompareTo(3) = -1, so x comes
                ' first. Two missing values tie and pass to the next criterion.
                xWert = Integer.MinValue
            Else
                ' GetString is converted implicitly to Integer here, so the attribute text must be
                ' numeric.
                xWert = x.GetAttribut(i_type).GetString
            End If
            If y.GetAttribut(i_type) Is Nothing Then
                yWert = Integer.MinValue
            Else
                yWert = y.GetAttribut(i_type).GetString
            End If
            Return xWert.CompareTo(yWert)
        Else
            Dim xString As String
            Dim yString As String

            If x.GetAttribut(i_type) Is Nothing Then
                ' An empty string compares lower than any non-empty string, putting positions
                ' without the attribute at the start.
                xString = ""
            Else
                xString = x.GetAttribut(i_type).GetString
            End If
            If y.GetAttribut(i_type) Is Nothing Then
                yString = ""
            Else
                yString = y.GetAttribut(i_type).GetString
            End If
            'zeichenkettenvergleich
            Return xString.CompareTo(yString)
        End If
    End Function

End Class

Class AuswertePositionComparerLeeresAmEnde
    Implements System.Collections.Generic.IComparer(Of AuswertePosition)

    Dim m_kriterien As System.Collections.Generic.List(Of Type)

    Public Sub New(i_kriterien As System.Collections.Generic.List(Of Type))
        If i_kriterien Is Nothing OrElse i_kriterien.Count = 0 Then
            m_kriterien = New System.Collections.Generic.List(Of Type)
            m_kriterien.Add(GetType(AttributOrdnungszahlGAEB))
        Else
            m_kriterien = i_kriterien
        End If
    End Sub

    Public Function Compare(x As AuswertePosition, y As AuswertePosition) As Integer Implements System.Collections.Generic.IComparer(Of AuswertePosition).Compare
        Dim l_Ergebnis As Integer
        For Each l_kriterium As Type In m_kriterien
            'vergleiche nach Attribut
            l_Ergebnis = SortiereNachAttributLeeresAmEnde(l_kriterium, x, y)
            'erledigt?
            If l_Ergebnis <> 0 Then
                'ja: return
                Return l_Ergebnis
            End If
        Next
        'kein Unterschied? - Sortierkriterium nicht passend
        Return l_Ergebnis
    End Function

    Private Function SortiereNachAttributLeeresAmEnde(ByVal i_type As Type, x As AuswertePosition, y As AuswertePosition) As Integer
        If System.Type.GetTypeCode(i_type.BaseType.GetGenericArguments()(0)) = TypeCode.Int32 Then
            'Integer Wert abfragen
            Dim xWert As Integer
            Dim yWert As Integer

            If x.GetAttribut(i_type) Is Nothing Then
                ' Integer.MaxValue mirrors the other comparer: missing values sort after every
                ' present one, and two missing values tie.
                xWert = Integer.MaxValue
            Else
                xWert = x.GetAttribut(i_type).GetString
            End If
            If y.GetAttribut(i_type) Is Nothing Then
                yWert = Integer.MaxValue
            Else
                yWert = y.GetAttribut(i_type).GetString
            End If
            Return xWert.CompareTo(yWert)
        Else
            Dim xString As String
            Dim yString As String

            If x.GetAttribut(i_type) Is Nothing Then
                ' The placeholder puts missing values only after strings that compare lower than
                ' seven z's under the culture-sensitive String.CompareTo.
                xString = "zzzzzzz"
            Else
                xString = x.GetAttribut(i_type).GetString
            End If
            If y.GetAttribut(i_type) Is Nothing Then
                yString = "zzzzzzz"
            Else
                yString = y.GetAttribut(i_type).GetString
            End If
            'zeichenkettenvergleich
            Return xString.CompareTo(yString)
        End If
    End Function

End Class
