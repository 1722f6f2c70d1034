' Stand-in for Excel's sheet objects (Microsoft.Office.Interop.Excel.Comment, Comments, Shapes,
' Shape, TextFrame, FillFormat, LineFormat, Tab, PageSetup, HPageBreaks, VPageBreaks): comments
' and shapes are kept with the sheet; page layout is rendering, kept as set and otherwise idle.
Imports System.Reflection
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Class Comment
        Private ReadOnly m_sheet As Worksheet
        Private ReadOnly m_row As Integer
        Private ReadOnly m_col As Integer
        Friend TextValue As String
        Private m_shape As Shape

        Friend Sub New(ByVal ws As Worksheet, ByVal r As Integer, ByVal c As Integer, ByVal text As String)
            m_sheet = ws
            m_row = r
            m_col = c
            TextValue = text
        End Sub

        ''' <summary>The cell the comment sits on now (cells move when rows or columns shift).</summary>
        Friend Function Cell() As Range
            For Each kv In m_sheet.Store
                If kv.Value.Comment Is Me Then Return m_sheet.Cell(kv.Key >> 9, kv.Key And 511)
            Next
            Return m_sheet.Cell(m_row, m_col)
        End Function

        ''' <summary>
        ''' Start and Overwrite are ignored, so a given text always replaces the whole comment,
        ''' whereas Excel places it at Start and, with Overwrite omitted or False, inserts it rather
        ''' than overwriting.
        ''' </summary>
        Public Function Text(Optional ByVal Text_ As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Overwrite As Object = Nothing) As String
            If Text_ IsNot Nothing AndAlso Not TypeOf Text_ Is Missing Then
                TextValue = CStr(Text_)
                m_sheet.Changed()
            End If
            Return TextValue
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return Cell()
            End Get
        End Property

        Public ReadOnly Property Shape As Shape
            Get
                If m_shape Is Nothing Then
                    m_sheet.ShapeCounter += 1
                    m_shape = New Shape(m_sheet, "Kommentar " & m_sheet.ShapeCounter, Me)
                End If
                Return m_shape
            End Get
        End Property

        Public Sub Delete()
            If m_sheet.IsProtected Then Throw XlError("Die Delete-Methode des Comment-Objektes konnte nicht ausgeführt werden.")
            Dim r = Cell()
            Dim cd = m_sheet.GetCell(r.Row, r.Column)
            If cd IsNot Nothing AndAlso cd.Comment Is Me Then cd.Comment = Nothing
            m_sheet.Changed()
        End Sub
    End Class

    Public Class Comments
        Implements IEnumerable

        Private ReadOnly m_list As List(Of Comment)

        Friend Sub New(ByVal list As List(Of Comment))
            m_list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator
        End Function
    End Class

    Public Class Shapes
        Implements IEnumerable

        Private ReadOnly m_sheet As Worksheet

        Friend Sub New(ByVal ws As Worksheet)
            m_sheet = ws
        End Sub

        ''' <summary>The drawn shapes and, as in Excel, the shapes of the comments.</summary>
        Private Function All() As List(Of Shape)
            Dim list As New List(Of Shape)(m_sheet.ShapeList)
            For Each c As Comment In m_sheet.Comments
                list.Add(c.Shape)
            Next
            Return list
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        ''' <summary>
        ''' Type is ignored: every shape gets the name "Rechteck" plus the sheet's shape counter and
        ''' no drawn form, whereas Excel draws the given AutoShape type and names the shape after
        ''' it.
        ''' </summary>
        Public Function AddShape(ByVal Type As MsoAutoShapeType, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            m_sheet.ShapeCounter += 1
            Dim s As New Shape(m_sheet, "Rechteck " & m_sheet.ShapeCounter, Nothing) With {.LeftPos = Left, .TopPos = Top, .WidthPos = Width, .HeightPos = Height}
            m_sheet.ShapeList.Add(s)
            Return s
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator
        End Function
    End Class

    Public Class Shape
        Private ReadOnly m_sheet As Worksheet
        Private ReadOnly m_comment As Comment
        Private m_name As String
        Friend LeftPos, TopPos, WidthPos, HeightPos As Single
        Private ReadOnly m_fill As New FillFormat
        Private ReadOnly m_line As New LineFormat
        Private ReadOnly m_frame As New TextFrame

        Friend Sub New(ByVal ws As Worksheet, ByVal name As String, ByVal comment As Comment)
            m_sheet = ws
            m_name = name
            m_comment = comment
        End Sub

        Friend Function CopyTo(ByVal ws As Worksheet) As Shape
            Dim s As New Shape(ws, m_name, Nothing) With {.LeftPos = LeftPos, .TopPos = TopPos, .WidthPos = WidthPos, .HeightPos = HeightPos}
            s.m_frame.TextValue = m_frame.TextValue
            Return s
        End Function

        Public Property Name As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property Top As Single
            Get
                Return TopPos
            End Get
            Set(ByVal value As Single)
                TopPos = value
            End Set
        End Property

        Public ReadOnly Property Fill As FillFormat
            Get
                Return m_fill
            End Get
        End Property

        Public ReadOnly Property Line As LineFormat
            Get
                Return m_line
            End Get
        End Property

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return m_frame
            End Get
        End Property

        ''' <summary>The cell under the shape's top left corner (for a comment: its cell).</summary>
        Public ReadOnly Property TopLeftCell As Range
            Get
                If m_comment IsNot Nothing Then Return m_comment.Cell()
                Dim c As Integer = 1
                Dim x As Double = 0
                While c < MaxCols AndAlso x + Worksheet.WidthPoints(m_sheet.ColWidth(c)) <= LeftPos
                    x += Worksheet.WidthPoints(m_sheet.ColWidth(c))
                    c += 1
                End While
                Dim r As Integer = 1
                Dim y As Double = 0
                While r < MaxRows AndAlso y + m_sheet.RowHeight(r) <= TopPos
                    y += m_sheet.RowHeight(r)
                    r += 1
                End While
                Return m_sheet.Cell(r, c)
            End Get
        End Property

        Public Sub Delete()
            If m_comment IsNot Nothing Then
                m_comment.Delete()
            Else
                m_sheet.ShapeList.Remove(Me)
            End If
        End Sub
    End Class

    Public Class TextFrame
        Friend TextValue As String = ""
        Friend ReadOnly FontStyle As New CellStyle
        Private m_autoSize As Boolean
        Private m_h As XlHAlign = XlHAlign.xlHAlignLeft
        Private m_ml, m_mr, m_mt, m_mb As Single

        ''' <summary>
        ''' Start and Length are ignored, so the result covers the whole frame text, whereas Excel
        ''' returns only the given run of characters.
        ''' </summary>
        Public ReadOnly Property Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property

        Public Property AutoSize As Boolean
            Get
                Return m_autoSize
            End Get
            Set(ByVal value As Boolean)
                m_autoSize = value
            End Set
        End Property

        Public Property HorizontalAlignment As XlHAlign
            Get
                Return m_h
            End Get
            Set(ByVal value As XlHAlign)
                m_h = value
            End Set
        End Property

        Public Property MarginLeft As Single
            Get
                Return m_ml
            End Get
            Set(ByVal value As Single)
                m_ml = value
            End Set
        End Property

        Public Property MarginRight As Single
            Get
                Return m_mr
            End Get
            Set(ByVal value As Single)
                m_mr = value
            End Set
        End Property

        Public Property MarginTop As Single
            Get
                Return m_mt
            End Get
            Set(ByVal value As Single)
                m_mt = value
            End Set
        End Property

        Public Property MarginBottom As Single
            Get
                Return m_mb
            End Get
            Set(ByVal value As Single)
                m_mb = value
            End Set
        End Property
    End Class

    Public Class FillFormat
        Private m_visible As MsoTriState = MsoTriState.msoTrue

        Public Property Visible As MsoTriState
            Get
                Return m_visible
            End Get
            Set(ByVal value As MsoTriState)
                m_visible = value
            End Set
        End Property
    End Class

    Public Class LineFormat
        Private m_visible As MsoTriState = MsoTriState.msoTrue

        Public Property Visible As MsoTriState
            Get
                Return m_visible
            End Get
            Set(ByVal value As MsoTriState)
                m_visible = value
            End Set
        End Property
    End Class

    Public Class Tab
        Private m_color As Object = False

        Public Property Color As Object
            Get
                Return m_color
            End Get
            Set(ByVal value As Object)
                m_color = value
            End Set
        End Property
    End Class

    ''' <summary>Page layout: kept as set; printing is rendering and not done here.</summary>
    Public Class PageSetup
        Private m_zoom As Object = 100
        Private m_lh As String = "", m_ch As String = "", m_rh As String = "", m_lf As String = "", m_cf As String = "", m_rf As String = ""

        Friend Function Clone() As PageSetup
            Return DirectCast(MemberwiseClone(), PageSetup)
        End Function

        Public Property Zoom As Object
            Get
                Return m_zoom
            End Get
            Set(ByVal value As Object)
                m_zoom = value
            End Set
        End Property

        Public Property LeftHeader As String
            Get
                Return m_lh
            End Get
            Set(ByVal value As String)
                m_lh = value
            End Set
        End Property

        Public Property CenterHeader As String
            Get
                Return m_ch
            End Get
            Set(ByVal value As String)
                m_ch = value
            End Set
        End Property

        Public Property RightHeader As String
            Get
                Return m_rh
            End Get
            Set(ByVal value As String)
                m_rh = value
            End Set
        End Property

        Public Property LeftFooter As String
            Get
                Return m_lf
            End Get
            Set(ByVal value As String)
                m_lf = value
            End Set
        End Property

        Public Property CenterFooter As String
            Get
                Return m_cf
            End Get
            Set(ByVal value As String)
                m_cf = value
            End Set
        End Property

        Public Property RightFooter As String
            Get
                Return m_rf
            End Get
            Set(ByVal value As String)
                m_rf = value
            End Set
        End Property
    End Class

    ''' <summary>The manual horizontal page breaks (automatic ones need Excel's layout and are none here).</summary>
    Public Class HPageBreaks
        Private ReadOnly m_sheet As Worksheet

        Friend Sub New(ByVal ws As Worksheet)
            m_sheet = ws
        End Sub

        ''' <summary>
        ''' Returns Nothing instead of the new HPageBreak object that Excel returns; a row that
        ''' already has a break is not added again.
        ''' </summary>
        Public Function Add(ByVal Before As Object) As Object
            Dim r = DirectCast(Before, Range).Row
            If Not m_sheet.HBreakRows.Contains(r) Then m_sheet.HBreakRows.Add(r)
            Return Nothing
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_sheet.HBreakRows.Count
            End Get
        End Property
    End Class

    Public Class VPageBreaks
        Private ReadOnly m_sheet As Worksheet

        Friend Sub New(ByVal ws As Worksheet)
            m_sheet = ws
        End Sub

        ''' <summary>
        ''' Returns Nothing instead of the new VPageBreak object that Excel returns; a column that
        ''' already has a break is not added again.
        ''' </summary>
        Public Function Add(ByVal Before As Object) As Object
            Dim c = DirectCast(Before, Range).Column
            If Not m_sheet.VBreakCols.Contains(c) Then m_sheet.VBreakCols.Add(c)
            Return Nothing
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_sheet.VBreakCols.Count
            End Get
        End Property
    End Class

End Namespace
