' Stand-in for ADODB's Recordset, Fields and Field: the rows a Connection of this stand-in answers
' (see Connection.vb), read from the first record on. ADODB cannot be had here.

Imports System.Runtime.InteropServices

Namespace ADODB

    Public Class Recordset

        Private m_namen As String()
        Private m_zeilen As List(Of Object())
        Private m_position As Integer
        Private m_cursorLocation As CursorLocationEnum
        Private m_fields As Fields

        ''' <summary>
        ''' A new Recordset here is already open, with no fields or rows and EOF True, unlike ADO,
        ''' where it stays closed and raises an error until it is opened.
        ''' </summary>
        Public Sub New()
            Me.New(New String() {}, New List(Of Object()), CursorLocationEnum.adUseServer)
        End Sub

        Friend Sub New(ByVal i_namen As String(), ByVal i_zeilen As List(Of Object()), ByVal i_cursorLocation As CursorLocationEnum)
            m_namen = i_namen
            m_zeilen = i_zeilen
            m_cursorLocation = i_cursorLocation
            m_fields = New Fields(Me)
        End Sub

        ''' <summary>
        ''' The number of records with a client cursor; -1 with a server cursor, as with Jet.
        ''' </summary>
        Public ReadOnly Property RecordCount() As Integer
            Get
                Return If(m_cursorLocation = CursorLocationEnum.adUseClient, m_zeilen.Count, -1)
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return m_position >= m_zeilen.Count
            End Get
        End Property

        Public ReadOnly Property Fields() As Fields
            Get
                Return m_fields
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw KeinDatensatz()
            m_position += 1
        End Sub

        ''' <summary>
        ''' Up to Rows records from the current one on (all of them for -1) as an array indexed
        ''' (field, record); the current record moves past them.
        ''' </summary>
        Public Function GetRows(Optional ByVal Rows As Integer = -1, Optional ByVal Start As Object = Nothing, Optional ByVal Fields As Object = Nothing) As Object
            ' Start and Fields are ignored here, unlike ADO, where Start picks the first record by
            ' bookmark and Fields limits the columns returned.
            If EOF Then Throw KeinDatensatz()
            Dim anzahl As Integer = m_zeilen.Count - m_position
            If Rows >= 0 AndAlso Rows < anzahl Then anzahl = Rows
            Dim feld(m_namen.Length - 1, anzahl - 1) As Object
            For r As Integer = 0 To anzahl - 1
                For c As Integer = 0 To m_namen.Length - 1
                    feld(c, r) = m_zeilen(m_position + r)(c)
                Next
            Next
            m_position += anzahl
            Return feld
        End Function

        ''' <summary>
        ''' Empty here, so the rows stay readable after Close, unlike ADO, where reading a closed
        ''' Recordset raises an error.
        ''' </summary>
        Public Sub Close()
        End Sub

        Friend ReadOnly Property Namen() As String()
            Get
                Return m_namen
            End Get
        End Property

        Friend Function Wert(ByVal i_spalte As Integer) As Object
            If EOF Then Throw KeinDatensatz()
            Return m_zeilen(m_position)(i_spalte)
        End Function

        Private Function KeinDatensatz() As Exception
            Return New COMException("Entweder BOF oder EOF ist True, oder der aktuelle Datensatz wurde gelöscht. Der angeforderte Vorgang benötigt einen aktuellen Datensatz.", Connection.AD_E_NOCURRENTRECORD)
        End Function

    End Class

    Public Class Fields

        Private m_recordset As Recordset

        Friend Sub New(ByVal i_recordset As Recordset)
            m_recordset = i_recordset
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_recordset.Namen.Length
            End Get
        End Property

        ''' <summary>
        ''' Index is the field's position from 0 or its name (any case).
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    For i As Integer = 0 To m_recordset.Namen.Length - 1
                        If String.Equals(m_recordset.Namen(i), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return New Field(m_recordset, i)
                    Next
                    Throw New COMException("Das Objekt wurde in der Auflistung, die dem angeforderten Namen oder dem angeforderten Ordinalverweis entspricht, nicht gefunden.", &H800A0CC1)
                End If
                If CInt(Index) < 0 OrElse CInt(Index) >= Count Then
                    Throw New COMException("Das Objekt wurde in der Auflistung, die dem angeforderten Namen oder dem angeforderten Ordinalverweis entspricht, nicht gefunden.", &H800A0CC1)
                End If
                Return New Field(m_recordset, CInt(Index))
            End Get
        End Property

    End Class

    Public Class Field

        Private m_recordset As Recordset
        Private m_spalte As Integer

        Friend Sub New(ByVal i_recordset As Recordset, ByVal i_spalte As Integer)
            m_recordset = i_recordset
            m_spalte = i_spalte
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_recordset.Namen(m_spalte)
            End Get
        End Property

        ''' <summary>
        ''' The field's value in the current record.
        ''' </summary>
        Public ReadOnly Property Value() As Object
            Get
                Return m_recordset.Wert(m_spalte)
            End Get
        End Property

    End Class

End Namespace
