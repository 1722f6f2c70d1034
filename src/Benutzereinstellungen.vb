''' <summary>
''' Holds the user settings of Aufmassmodul2 as one lazily created object. The private constructor
''' reads every value once from the per-user Visual Basic settings store with GetSetting, and the
''' properties then serve the cached fields. Setters change only memory: nothing reaches the store
''' until Speichern writes a subset of the fields back under the same section and keys. The two
''' format-string properties combine the digit counts, the thousands flag and the euro flag into
''' .NET custom number formats.
''' </summary>
Public Class Benutzereinstellungen

#Region "Singleton"
    Private Shared Instance As Benutzereinstellungen

    ''' <summary>
    ''' Runs once, from GetInstance. GetSetting returns the given default when a key is missing, and
    ''' the string is converted implicitly to the Boolean or Integer field, so "True" or "3"
    ''' convert. Text that is neither a boolean nor a number makes the conversion throw, the
    ''' exception leaves GetInstance, and Instance stays Nothing.
    ''' </summary>
    Private Sub New()
        ' hier die Einstellungen aus den Benutzereinstellungen übertragen
        Dim pfadLib As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' GetDirectoryName leaves no trailing separator except on a drive root such as "C:\", so
        ' this check avoids a doubled backslash; e.g. an assembly at C:\Prog\lib.dll yields
        ' C:\Prog\Vorlagen\.
        If Not pfadLib.EndsWith("\") Then pfadLib = pfadLib & "\"
        m_vorlagenOrdner = pfadLib + "Vorlagen\"
        m_standardOrdner = GetSetting("Aufmassmodul2", "Einstellungen", "StandardOrdner", "")
        m_formelnDrucken = GetSetting("Aufmassmodul2", "Einstellungen", "FormelnDrucken", "True")
        m_testzeitraumMeldungZeigen = GetSetting("Aufmassmodul2", "Einstellungen", "TestzeitraumHinweis", "True")
        m_aufmaßAbgeschlossenWarnung = GetSetting("Aufmassmodul2", "Einstellungen", "AufmaßAbgeschlossenWarnung", "True")
        m_nachkommastellenMengen = GetSetting("Aufmassmodul2", "Einstellungen", "Nachkommastellen", "2")
        m_nachkommastellenPreise = GetSetting("Aufmassmodul2", "Einstellungen", "NachkommastellenPreise", "2")
        m_euroPreise = GetSetting("Aufmassmodul2", "Einstellungen", "EuroPreise", "False")
        m_tausendertrennzeichen = GetSetting("Aufmassmodul2", "Einstellungen", "1000erZeichen", "False")
        ' Stromkreis, Übertrag, Mengenmehrung and EinzelpositionenAuswertung have no setter here
        ' and Speichern does not write them, so their values come solely from the store.
        m_stromkreisversion = GetSetting("Aufmassmodul2", "Einstellungen", "Stromkreis", "False")
        m_übertragsversion = GetSetting("Aufmassmodul2", "Einstellungen", "Übertrag", "False")
        m_mengenmehrungsversion = GetSetting("Aufmassmodul2", "Einstellungen", "Mengenmehrung", "False")
        m_einzelPositionenAuswertung = GetSetting("Aufmassmodul2", "Einstellungen", "EinzelpositionenAuswertung", "False")

        ' Of these five keys only KommentareDrucken and UebertraegeAusblenden are written back by
        ' Speichern; DA11Siemens, ZA70Import and KommentareSiemens keep whatever the store already
        ' holds.
        m_da11siemens = GetSetting("Aufmassmodul2", "Einstellungen", "DA11Siemens", "True")
        m_za70import = GetSetting("Aufmassmodul2", "Einstellungen", "ZA70Import", "False")
        m_kommentareSiemens = GetSetting("Aufmassmodul2", "Einstellungen", "KommentareSiemens", "True")
        m_kommentareDrucken = GetSetting("Aufmassmodul2", "Einstellungen", "KommentareDrucken", "True")
        m_uebertraegeAusblenden = GetSetting("Aufmassmodul2", "Einstellungen", "UebertraegeAusblenden", "False")
    End Sub

    ''' <summary>
    ''' Gibt das einzige Benutzereinstellungen-Objekt zurück
    ''' </summary>
    ''' <returns>Die Benutzereinstellungen</returns>
    Public Shared Function GetInstance() As Benutzereinstellungen
        ' Locking on the type object serialises concurrent first calls so only one instance is
        ' built; afterwards every call returns that same object, and later edits to the store are
        ' not reread.
        SyncLock (GetType(Benutzereinstellungen))
            If Instance Is Nothing Then
                Instance = New Benutzereinstellungen()
            End If
        End SyncLock
        Return Instance
    End Function
#End Region


    Public ReadOnly Property StromkreisVersion() As Boolean
        Get
            Return m_stromkreisversion
        End Get
    End Property

    Public ReadOnly Property ÜbertragsVersion() As Boolean
        Get
            Return m_übertragsversion
        End Get
    End Property

    Public ReadOnly Property MengenmehrungsVersion() As Boolean
        Get
            Return m_mengenmehrungsversion
        End Get
    End Property

    Public ReadOnly Property EinzelpositionenAuswertung() As Boolean
        Get
            Return m_einzelPositionenAuswertung
        End Get
    End Property

    Public ReadOnly Property DA11Siemens() As Boolean
        Get
            Return m_da11siemens
        End Get
    End Property
    Public ReadOnly Property ZA70Import() As Boolean
        Get
            Return m_za70import
        End Get

    End Property
    Public ReadOnly Property KommentareSiemens() As Boolean
        Get
            Return m_kommentareSiemens
        End Get
    End Property

    ''' <summary>
    ''' The setter changes only the in-memory path; Speichern does not persist it, so each new
    ''' process starts again from the assembly folder.
    ''' </summary>
    Public Property VorlagenOrdner() As String
        Get
            Return m_vorlagenOrdner
        End Get
        Set(ByVal Value As String)
            m_vorlagenOrdner = Value
        End Set
    End Property

    Public Property UebertraegeAusblenden() As Boolean
        Get
            Return m_uebertraegeAusblenden
        End Get
        Set(ByVal Value As Boolean)
            m_uebertraegeAusblenden = Value
        End Set
    End Property

    Public Property KommentareDrucken() As Boolean
        Get
            Return m_kommentareDrucken
        End Get
        Set(ByVal Value As Boolean)
            m_kommentareDrucken = Value
        End Set
    End Property

    Public Property StandardOrdner() As String
        Get
            Return m_standardOrdner
        End Get
        Set(ByVal Value As String)
            m_standardOrdner = Value
        End Set
    End Property

    Public Property FormelnDrucken() As Boolean
        Get
            Return m_formelnDrucken
        End Get
        Set(ByVal Value As Boolean)
            m_formelnDrucken = Value
        End Set
    End Property

#Region "Allgemeine Einstellungen laden, verwalten und speichern"

    Private m_vorlagenOrdner As String
    Private m_formelnDrucken As Boolean
    Private m_testzeitraumMeldungZeigen As Boolean
    ''' <summary>
    ''' Digit counts for the two format-string properties; zero or a negative value produces a
    ''' format without a decimal part.
    ''' </summary>
    Private m_nachkommastellenMengen As Integer
    Private m_tausendertrennzeichen As Boolean
    Private m_standardOrdner As String
    Private m_aufmaßAbgeschlossenWarnung As Boolean
    Private m_stromkreisversion As Boolean
    Private m_übertragsversion As Boolean
    Private m_mengenmehrungsversion As Boolean
    Private m_einzelPositionenAuswertung As Boolean
    Private m_nachkommastellenPreise As Integer
    Private m_euroPreise As Boolean
    Private m_da11siemens As Boolean
    Private m_za70import As Boolean
    Private m_kommentareSiemens As Boolean
    Private m_uebertraegeAusblenden As Boolean
    Private m_kommentareDrucken As Boolean


    Public Property AufmaßAbgeschlossenWarnung() As Boolean
        Get
            Return m_aufmaßAbgeschlossenWarnung
        End Get
        Set(ByVal Value As Boolean)
            m_aufmaßAbgeschlossenWarnung = Value
        End Set
    End Property

    Public Property NachkommastellenMengen() As Integer
        Get
            Return m_nachkommastellenMengen
        End Get
        Set(ByVal Value As Integer)
            m_nachkommastellenMengen = Value
        End Set
    End Property
    Public Property NachkommastellenPreise() As Integer
        Get
            Return m_nachkommastellenPreise
        End Get
        Set(ByVal Value As Integer)
            m_nachkommastellenPreise = Value
        End Set
    End Property

    Public Property EuroPreise() As Boolean
        Get
            Return m_euroPreise
        End Get
        Set(ByVal Value As Boolean)
            m_euroPreise = Value
        End Set
    End Property
    Public Property TausenderTrennzeichen() As Boolean
        Get
            Return m_tausendertrennzeichen
        End Get
        Set(ByVal Value As Boolean)
            m_tausendertrennzeichen = Value
        End Set
    End Property

    Public Property TestzeitraumMeldungZeigen() As Boolean
        Get
            Return m_testzeitraumMeldungZeigen
        End Get
        Set(ByVal Value As Boolean)
            m_testzeitraumMeldungZeigen = Value
        End Set
    End Property


    ''' <summary>
    ''' Writes the settable values, except VorlagenOrdner, under the same section and keys the
    ''' constructor reads; Boolean.ToString gives "True" or "False", which the constructor converts
    ''' back on the next start.
    ''' </summary>
    Public Sub Speichern()
        SaveSetting("Aufmassmodul2", "Einstellungen", "TestzeitraumHinweis", m_testzeitraumMeldungZeigen.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "StandardOrdner", m_standardOrdner)
        SaveSetting("Aufmassmodul2", "Einstellungen", "FormelnDrucken", m_formelnDrucken.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "Nachkommastellen", m_nachkommastellenMengen.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "NachkommastellenPreise", m_nachkommastellenPreise.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "EuroPreise", m_euroPreise.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "1000erZeichen", m_tausendertrennzeichen.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "AufmaßAbgeschlossenWarnung", m_aufmaßAbgeschlossenWarnung.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "UebertraegeAusblenden", m_uebertraegeAusblenden.ToString)
        SaveSetting("Aufmassmodul2", "Einstellungen", "KommentareDrucken", m_kommentareDrucken.ToString)
    End Sub
#End Region

#Region "Hilfsproperties"

    ''' <summary>
    ''' Builds a .NET custom numeric format: "#,##0" groups thousands, "###0" does not, and one "0"
    ''' per decimal place forces trailing zeros; e.g. grouping on with 3 places gives "#,##0.000",
    ''' with 0 places just "#,##0". The "." and "," are placeholders that the formatting culture
    ''' replaces with its own separators.
    ''' </summary>
    ReadOnly Property GetNachkommaMengenFormatString() As String
        Get
            Dim FormatString As String
            If m_tausendertrennzeichen Then
                FormatString = "#,##0"
            Else
                FormatString = "###0"
            End If
            If m_nachkommastellenMengen > 0 Then
                FormatString = FormatString & "."
                For i As Integer = 1 To m_nachkommastellenMengen
                    FormatString = FormatString & "0"
                Next
            End If
            Return FormatString
        End Get
    End Property
    ''' <summary>
    ''' Same construction as for quantities but with the price digit count, then a space and euro
    ''' sign are appended as literal text; e.g. 2 places, no grouping, euro on gives "###0.00 €".
    ''' </summary>
    ReadOnly Property GetNachkommaPreiseFormatString() As String
        Get
            Dim FormatString As String
            If m_tausendertrennzeichen Then
                FormatString = "#,##0"
            Else
                FormatString = "###0"
            End If
            If m_nachkommastellenPreise > 0 Then
                FormatString = FormatString & "."
                For i As Integer = 1 To m_nachkommastellenPreise
                    FormatString = FormatString & "0"
                Next
            End If
            If EuroPreise Then
                Return FormatString & " €"
            Else
                Return FormatString
            End If
        End Get
    End Property
#End Region
End Class
