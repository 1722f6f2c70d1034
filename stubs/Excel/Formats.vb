' Stand-in for Excel's format objects of a range (Microsoft.Office.Interop.Excel.Font, Interior,
' Borders, Border, Characters): they read the first cell's format and set the format of every
' cell of the range.
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel

    Public Class Font
        Private ReadOnly m_range As Range
        ' a Font of Characters or of a shape's text keeps its own settings
        Private ReadOnly m_own As CellStyle

        Friend Sub New(ByVal r As Range)
            m_range = r
        End Sub

        Friend Sub New(ByVal own As CellStyle)
            m_own = own
        End Sub

        Private ReadOnly Property Current As CellStyle
            Get
                ' Only the first cell's setting is read (Interior and Border read the same way),
                ' so a range whose cells differ answers that cell's value in this stub, unlike
                ' Excel, which answers Null for mixed formatting.
                Return If(m_own, m_range.FirstStyle)
            End Get
        End Property

        Private Sub Apply(ByVal f As Action(Of CellStyle))
            If m_own IsNot Nothing Then
                f(m_own)
            Else
                m_range.ApplyStyle(f)
            End If
        End Sub

        Public Property Bold As Object
            Get
                Return Current.Bold
            End Get
            Set(ByVal value As Object)
                Dim v = CBool(value)
                Apply(Sub(s) s.Bold = v)
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return Current.Italic
            End Get
            Set(ByVal value As Object)
                Dim v = CBool(value)
                Apply(Sub(s) s.Italic = v)
            End Set
        End Property

        Public Property Subscript As Object
            Get
                Return Current.Subscript
            End Get
            Set(ByVal value As Object)
                Dim v = CBool(value)
                Apply(Sub(s) s.Subscript = v)
            End Set
        End Property

        Public Property Size As Object
            Get
                Return Current.Size
            End Get
            Set(ByVal value As Object)
                Dim v = CDbl(value)
                Apply(Sub(s) s.Size = v)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return Current.FontColorIndex
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                If v = Constants.xlAutomatic Then v = 1
                Apply(Sub(s) s.FontColorIndex = v)
            End Set
        End Property

        Public Property Name As Object
            Get
                Return Current.FontName
            End Get
            Set(ByVal value As Object)
                Dim v = CStr(value)
                Apply(Sub(s) s.FontName = v)
            End Set
        End Property

        Public Property FontStyle As Object
            Get
                Return Current.FontStyle
            End Get
            Set(ByVal value As Object)
                Dim v = CStr(value)
                Apply(Sub(s)
                          s.FontStyle = v
                          s.Bold = v.IndexOf("Fett", StringComparison.OrdinalIgnoreCase) >= 0 OrElse v.IndexOf("Bold", StringComparison.OrdinalIgnoreCase) >= 0
                          s.Italic = v.IndexOf("Kursiv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse v.IndexOf("Italic", StringComparison.OrdinalIgnoreCase) >= 0
                      End Sub)
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly m_range As Range

        Friend Sub New(ByVal r As Range)
            m_range = r
        End Sub

        Public Property Color As Object
            Get
                Return m_range.FirstStyle.InteriorColor
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                m_range.ApplyStyle(Sub(s)
                                       s.InteriorColor = v
                                       If s.InteriorColorIndex < 1 Then s.InteriorColorIndex = 0
                                   End Sub)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return m_range.FirstStyle.InteriorColorIndex
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                If v = 0 Then v = -4142
                m_range.ApplyStyle(Sub(s)
                                       s.InteriorColorIndex = v
                                       If v = -4142 Then s.InteriorColor = &HFFFFFF
                                   End Sub)
            End Set
        End Property
    End Class

    ''' <summary>One kind of line of a range: an outer edge, the inside lines, or (index 0) all.</summary>
    Public Class Border
        Private ReadOnly m_range As Range
        Private ReadOnly m_index As Integer

        Friend Sub New(ByVal r As Range, ByVal index As Integer)
            m_range = r
            m_index = index
        End Sub

        ''' <summary>Applies f to the cell sides this border stands for.</summary>
        Private Sub Apply(ByVal f As Action(Of BorderData))
            m_range.CheckFormattable()
            For Each a In m_range.Areas
                Select Case m_index
                    Case XlBordersIndex.xlEdgeTop
                        m_range.ApplyStyleTo(New Area(a.R1, a.C1, a.R1, a.C2), Sub(s) f(s.Borders(1)))
                    Case XlBordersIndex.xlEdgeBottom
                        m_range.ApplyStyleTo(New Area(a.R2, a.C1, a.R2, a.C2), Sub(s) f(s.Borders(2)))
                    Case XlBordersIndex.xlEdgeLeft
                        m_range.ApplyStyleTo(New Area(a.R1, a.C1, a.R2, a.C1), Sub(s) f(s.Borders(0)))
                    Case XlBordersIndex.xlEdgeRight
                        m_range.ApplyStyleTo(New Area(a.R1, a.C2, a.R2, a.C2), Sub(s) f(s.Borders(3)))
                    Case XlBordersIndex.xlInsideHorizontal
                        If a.Rows > 1 Then
                            m_range.ApplyStyleTo(New Area(a.R1, a.C1, a.R2 - 1, a.C2), Sub(s) f(s.Borders(2)))
                            m_range.ApplyStyleTo(New Area(a.R1 + 1, a.C1, a.R2, a.C2), Sub(s) f(s.Borders(1)))
                        End If
                    Case XlBordersIndex.xlInsideVertical
                        If a.Cols > 1 Then
                            m_range.ApplyStyleTo(New Area(a.R1, a.C1, a.R2, a.C2 - 1), Sub(s) f(s.Borders(3)))
                            m_range.ApplyStyleTo(New Area(a.R1, a.C1 + 1, a.R2, a.C2), Sub(s) f(s.Borders(0)))
                        End If
                    Case Else
                        m_range.ApplyStyleTo(a, Sub(s)
                                                    For Each b In s.Borders
                                                        f(b)
                                                    Next
                                                End Sub)
                End Select
            Next
        End Sub

        Private ReadOnly Property Current As BorderData
            Get
                Dim st = m_range.FirstStyle
                Dim slot = CellStyle.BorderSlot(m_index)
                Return st.Borders(If(slot < 0, 2, slot))
            End Get
        End Property

        Public Property LineStyle As Object
            Get
                Return Current.LineStyle
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                Apply(Sub(b) b.LineStyle = v)
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return Current.Weight
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                Apply(Sub(b)
                          b.Weight = v
                          If b.LineStyle = XlLineStyle.xlLineStyleNone Then b.LineStyle = XlLineStyle.xlContinuous
                      End Sub)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return Current.ColorIndex
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                Apply(Sub(b) b.ColorIndex = v)
            End Set
        End Property
    End Class

    <DefaultMember("_Default")>
    Public Class Borders
        Private ReadOnly m_range As Range

        Friend Sub New(ByVal r As Range)
            m_range = r
        End Sub

        Default Public ReadOnly Property _Default(ByVal Index As XlBordersIndex) As Border
            Get
                Return New Border(m_range, Index)
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Index As XlBordersIndex) As Border
            Get
                Return New Border(m_range, Index)
            End Get
        End Property

        Public Property LineStyle As Object
            Get
                Return New Border(m_range, 0).LineStyle
            End Get
            Set(ByVal value As Object)
                Dim b As New Border(m_range, 0)
                b.LineStyle = value
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return New Border(m_range, 0).Weight
            End Get
            Set(ByVal value As Object)
                Dim b As New Border(m_range, 0)
                b.Weight = value
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return New Border(m_range, 0).ColorIndex
            End Get
            Set(ByVal value As Object)
                Dim b As New Border(m_range, 0)
                b.ColorIndex = value
            End Set
        End Property
    End Class

    ''' <summary>Part of a cell's or a shape's text; the font of a part of a cell is kept apart
    ''' from the cell's format.</summary>
    Public Class Characters
        Private ReadOnly m_range As Range
        Private ReadOnly m_frame As TextFrame
        Private ReadOnly m_font As New Font(New CellStyle)

        Friend Sub New(ByVal r As Range)
            m_range = r
        End Sub

        Friend Sub New(ByVal frame As TextFrame)
            m_frame = frame
            m_font = New Font(frame.FontStyle)
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return m_font
            End Get
        End Property

        Public Property Text As String
            Get
                If m_frame IsNot Nothing Then Return m_frame.TextValue
                Return CStr(m_range.Text)
            End Get
            Set(ByVal value As String)
                If m_frame IsNot Nothing Then
                    m_frame.TextValue = value
                Else
                    ' The whole value of the range is written, and the object keeps no start or
                    ' length, so this stub never replaces just a part of a cell's text, unlike
                    ' Excel's Characters(Start, Length).Text.
                    m_range.Value = value
                End If
            End Set
        End Property
    End Class

End Namespace
