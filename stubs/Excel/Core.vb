' Stand-in for the Office core library (Microsoft.Office.Core): the CommandBars that Excel 11 shows
' as menus and toolbars, and the Mso enums the add-in uses. Office is a host that cannot be had here.
' The bars only hold what the add-in puts on them; the Excel window shows them and raises their
' events through Execute, as Office does when the user clicks or picks an entry.

Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlComboBox = 4
        msoControlPopup = 10
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum

    Public Enum MsoComboStyle
        msoComboNormal = 0
    End Enum

    Public Enum MsoButtonState
        msoButtonUp = 0
        msoButtonDown = -1
    End Enum

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
    End Enum

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    ''' <summary>
    ''' The application's bars. Excel starts with its menu bar, "Worksheet Menu Bar".
    ''' </summary>
    Public Class CommandBars
        Implements IEnumerable

        Private m_bars As New List(Of CommandBar)

        Public Sub New()
            m_bars.Add(New CommandBar("Worksheet Menu Bar", True))
        End Sub

        ''' <summary>
        ''' Index is a position from 1 or a bar name (any case); anything else fails as in Office.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                If TypeOf Index Is String Then
                    For Each bar As CommandBar In m_bars
                        If String.Equals(bar.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return bar
                    Next
                    Throw New ArgumentException("Ungültiges Argument: " & CStr(Index))
                End If
                Return m_bars(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' A second bar of the same name fails, as in Office. Position, MenuBar and Temporary change
        ''' nothing here.
        ''' </summary>
        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            Dim strName As String = If(Name Is Nothing, "Custom " & (m_bars.Count + 1).ToString, CStr(Name))
            For Each bar As CommandBar In m_bars
                If String.Equals(bar.Name, strName, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Ungültiges Argument: " & strName)
            Next
            Dim neu As New CommandBar(strName, False)
            m_bars.Add(neu)
            Return neu
        End Function

        Public ReadOnly Property ActiveMenuBar() As CommandBar
            Get
                Return m_bars(0)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_bars.GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Private m_name As String
        Private m_controls As New CommandBarControls

        Friend Sub New(ByVal i_name As String, ByVal i_visible As Boolean)
            m_name = i_name
            Visible = i_visible
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        ''' <summary>
        ''' A new toolbar is hidden until the add-in shows it, as in Office.
        ''' </summary>
        Public Property Visible() As Boolean

        Public ReadOnly Property Controls() As CommandBarControls
            Get
                Return m_controls
            End Get
        End Property
    End Class

    Public Class CommandBarControls
        Implements IEnumerable

        Private m_controls As New List(Of CommandBarControl)

        ''' <summary>
        ''' Returns a CommandBarButton, CommandBarComboBox or CommandBarPopup by Type (a button when
        ''' omitted). Before is a position from 1; Id, Parameter and Temporary change nothing here.
        ''' </summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim neu As CommandBarControl
            Select Case If(Type Is Nothing, MsoControlType.msoControlButton, CType(CInt(Type), MsoControlType))
                Case MsoControlType.msoControlButton
                    neu = New CommandBarButton
                Case MsoControlType.msoControlComboBox
                    neu = New CommandBarComboBox
                Case MsoControlType.msoControlPopup
                    neu = New CommandBarPopup
                Case Else
                    Throw New ArgumentException("Ungültiges Argument: Type " & CStr(Type))
            End Select
            If Before Is Nothing Then
                m_controls.Add(neu)
            Else
                m_controls.Insert(CInt(Before) - 1, neu)
            End If
            Return neu
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_controls.GetEnumerator()
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Public Property Caption() As String = ""
        Public Property Visible() As Boolean = True
        Public Property Enabled() As Boolean = True
        Public Property BeginGroup() As Boolean
        Public Property TooltipText() As String = ""
        Public Property DescriptionText() As String = ""
        Public Property Width() As Integer

        Public MustOverride ReadOnly Property Type() As MsoControlType

        ''' <summary>
        ''' Does what a click on the control does.
        ''' </summary>
        Public Overridable Sub Execute()
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Property Style() As MsoButtonStyle
        Public Property FaceId() As Integer
        Public Property State() As MsoButtonState

        Public Overrides ReadOnly Property Type() As MsoControlType
            Get
                Return MsoControlType.msoControlButton
            End Get
        End Property

        Public Overrides Sub Execute()
            Dim cancel As Boolean = False
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Private m_controls As New CommandBarControls

        Public ReadOnly Property Controls() As CommandBarControls
            Get
                Return m_controls
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As MsoControlType
            Get
                Return MsoControlType.msoControlPopup
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Setting Text or ListIndex raises nothing; Execute raises Change, as the user's pick does.
    ''' </summary>
    Public Class CommandBarComboBox
        Inherits CommandBarControl

        Public Event Change(ByVal Ctrl As CommandBarComboBox)

        Private m_list As New List(Of String)
        Private m_text As String = ""

        Public Property Style() As MsoComboStyle
        Public Property DropDownWidth() As Integer
        Public Property DropDownLines() As Integer

        Public Overrides ReadOnly Property Type() As MsoControlType
            Get
                Return MsoControlType.msoControlComboBox
            End Get
        End Property

        ''' <summary>
        ''' Index is a position from 1 to insert at; omitted, the entry goes to the end.
        ''' </summary>
        Public Sub AddItem(ByVal Text As String, Optional ByVal Index As Object = Nothing)
            If Index Is Nothing Then
                m_list.Add(Text)
            Else
                m_list.Insert(CInt(Index) - 1, Text)
            End If
        End Sub

        Public Sub Clear()
            m_list.Clear()
            m_text = ""
        End Sub

        Public ReadOnly Property ListCount() As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public ReadOnly Property List(ByVal Index As Integer) As String
            Get
                Return m_list(Index - 1)
            End Get
        End Property

        Public Property Text() As String
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' The position from 1 of the entry that Text holds, 0 when Text is none of them.
        ''' </summary>
        Public Property ListIndex() As Integer
            Get
                Return m_list.IndexOf(m_text) + 1
            End Get
            Set(ByVal value As Integer)
                m_text = If(value = 0, "", m_list(value - 1))
            End Set
        End Property

        Public Overrides Sub Execute()
            RaiseEvent Change(Me)
        End Sub
    End Class

End Namespace
