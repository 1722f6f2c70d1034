' Holds the open measurement workbook's import, error-marking and header-value code. Data can be
' imported from another open workbook, where sheets named "LV" and "RL" are skipped, or from a
' closed file read through an ADODB connection. Both import paths refuse to run once Abgeschlossen
' is set. Both reuse the first target sheet and create one more through NeuesBlatt for each later
' source sheet, stopping when it returns Stopp. BlattfehlerMarkieren colors each sheet tab by
' whether red-font entries exist. Oeffnen prepares calculation settings, protection and sheet
' numbering when the workbook is opened.
Imports Microsoft.Office.Interop


Partial Public Class AufmaßOffen
    Inherits Aufmaß

#Region "Schreibfunktionen"

    ''' <summary>
    ''' Checks every sheet in the workbook, including any "LV" or "RL" sheet, one at a time.
    ''' </summary>
    Public Sub BlattfehlerMarkieren()
        For Each sheet As Excel.Worksheet In m_wb.Sheets
            BlattfehlerMarkieren(sheet)
        Next
    End Sub

#Region "Kopieren"
    ''' <summary>
    ''' A sheet's tab turns red if any cell in its LV position or room number range has font
    ''' ColorIndex 3 (red in the default palette); otherwise it turns green. The workbook and sheet
    ''' are unprotected only long enough to set the tab color, then protected again without a
    ''' password.
    ''' </summary>
    Public Sub BlattfehlerMarkieren(ByRef i_sheet As Excel.Worksheet)
        Dim sheet As Excel.Worksheet
        Dim isError As Boolean = False
        Dim cell As Excel.Range
        Dim celllist As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)

        celllist.Add(m_layout.GetRangeString(AufmaßLayout.ZellArt.LVPosition))
        celllist.Add(m_layout.GetRangeString(AufmaßLayout.ZellArt.RaumNummer))
        m_wb.Unprotect()
        sheet = i_sheet
        isError = False
        sheet.Unprotect()

        For Each apos As String In celllist
            cell = sheet.Range(apos)
            ' An empty range counts as no error, and the loop moves on to the next range.
            If (sheet.Application.WorksheetFunction.CountA(cell) = 0) Then
                isError = False
            Else

                ' SpecialCells raises an error when the range holds no constants. The empty Catch
                ' then keeps the whole range, so every cell in it is checked.
                Try
                    cell = cell.SpecialCells(Excel.XlCellType.xlCellTypeConstants)
                Catch
                End Try
                For Each c As Excel.Range In cell
                    If CInt(c.Font.ColorIndex) = 3 Then
                        isError = True
                        Exit For
                    End If
                Next
            End If
            ' A single red cell is enough to decide the tab color, so the remaining ranges are
            ' skipped.
            If isError Then Exit For
        Next

        If isError Then
            sheet.Tab.Color = RGB(255, 0, 0) ' rot
        Else
            sheet.Tab.Color = RGB(0, 255, 0) 'gruen 
        End If
        sheet.Protect()
        sheet = Nothing
        m_wb.Protect()
    End Sub

    Public Sub ImportiereAufmaß(ByRef i_wbimport As Excel.Workbook, ByVal i_stromkreisimport As Boolean)
        If (Me.Abgeschlossen) Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return
        End If

        Dim _sheet As Excel.Worksheet
        Dim _neuesSheet As Excel.Worksheet
        Dim count As Integer
        Dim ziel As Integer = 0
        ' The layout described by the old template XML is passed to every KopiereBereich call
        ' along with the target and source sheets.
        Dim altesLayout As AufmaßLayout = AufmaßLayout.XMLDeserialize(GlobaleVariablen.g_ExcelApplication.GetAltesAufmaßVorlageXML())

        ' The measurement date is copied once, from the first sheet of each workbook.
        KopiereBereich(m_wb.Sheets(1), i_wbimport.Sheets(1), AufmaßLayout.ZellArt.AufmaßDatum, altesLayout)
        ' The workbook is marked as changed before any sheet is copied, so it stays marked even if
        ' the loop stops early.
        DIRTYFLAG = True
        For count = 1 To i_wbimport.Sheets.Count

            _sheet = i_wbimport.Sheets(count)
            If _sheet.Name = "LV" Then Continue For
            If _sheet.Name = "RL" Then Continue For
            ' ziel counts only measurement sheets. For source sheets "LV", "1" and "2", ziel
            ' becomes 1 and then 2: sheet "1" fills the existing first target sheet, and a new
            ' sheet is created for "2".
            ziel += 1
            If ziel > 1 Then
                ' Sheets copied before the Stopp remain in the workbook.
                If (NeuesBlatt(False, False) = KopierResultat.Stopp) Then Exit For
            End If

            ' The target sheet is taken at the index of the imported measurement sheet.
            _neuesSheet = m_wb.Sheets(ziel)

            KopiereBereich(_neuesSheet, _sheet, AufmaßLayout.ZellArt.LVPosition, altesLayout)
            KopiereBereich(_neuesSheet, _sheet, AufmaßLayout.ZellArt.LVKurzbeschreibung, altesLayout)
            KopiereBereich(_neuesSheet, _sheet, AufmaßLayout.ZellArt.LVEinheit, altesLayout)

            ' For a circuit import, room and circuit data are copied by a dedicated method instead
            ' of only the room number range.
            If i_stromkreisimport Then
                KopiereRaumStromkreisBereich(_neuesSheet, _sheet, altesLayout)
            Else
                KopiereBereich(_neuesSheet, _sheet, AufmaßLayout.ZellArt.RaumNummer, altesLayout)
            End If

            KopiereBereich(_neuesSheet, _sheet, AufmaßLayout.ZellArt.AufmaßMenge, altesLayout)
        Next

    End Sub

#End Region

#End Region

#Region "Lesefunktionen"

    ''' <summary>
    ''' Reads the range for one cell type from the named sheet of the closed file and writes it
    ''' transposed into the same layout range of the target sheet at index i_sheetNr. m_layout
    ''' supplies both the source and the target positions.
    ''' </summary>
    Private Sub KopiereBereichAusADODB(ByRef i_conn As ADODBVerbindung, ByRef i_zellArt As AufmaßLayout.ZellArt, ByRef i_wbimport As Excel.Workbook, ByRef i_sheetName As String, ByRef i_sheetNr As Integer)
        Dim rangestring As String = m_layout.GetRangeString(i_zellArt)
        Dim wert As Object

        wert = i_conn.LeseBereich(i_sheetName, m_layout.GetZellBereich(i_zellArt))
        i_wbimport.Sheets(i_sheetNr).Range(rangestring).Value = WorksheetFunktionen.Transpose(wert)
    End Sub

    Public Sub ImportiereAufmaßAusGeschlossenerDatei(ByRef i_dateiname As String)
        If (Me.Abgeschlossen) Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return
        End If

        Dim verbindung As ADODBVerbindung
        Dim count2 As Integer
        Dim arr() As Integer

        verbindung = New ADODBVerbindung(i_dateiname)
        Try
        count2 = 1
        ' Sheet numbers from the closed file are turned into sheet names with n.ToString. count2
        ' is the target sheet index, starting at 1.
        arr = verbindung.BlattNummernArray()
        For Each n As Integer In arr
            If count2 > 1 Then
                If (NeuesBlatt(False, False) = KopierResultat.Stopp) Then Exit For
            End If


            KopiereBereichAusADODB(verbindung, AufmaßLayout.ZellArt.LVPosition, m_wb, n.ToString, count2)
            KopiereBereichAusADODB(verbindung, AufmaßLayout.ZellArt.LVKurzbeschreibung, m_wb, n.ToString, count2)
            KopiereBereichAusADODB(verbindung, AufmaßLayout.ZellArt.LVEinheit, m_wb, n.ToString, count2)
            KopiereBereichAusADODB(verbindung, AufmaßLayout.ZellArt.RaumNummer, m_wb, n.ToString, count2)
            KopiereBereichAusADODB(verbindung, AufmaßLayout.ZellArt.AufmaßMenge, m_wb, n.ToString, count2)

            count2 += 1
        Next
        Finally
            ' The connection is closed in Finally, so it is closed even when a copy fails partway.
            verbindung.Close()
        End Try
    End Sub


#Region "Info"

    ''' <summary>
    ''' Sets the project name and client/site values, writes the measurement number to the first
    ''' sheet and clears the date. A failure is only logged as a debug message, so some values may
    ''' already have been written.
    ''' </summary>
    Public Sub SetzeWerte(ByVal i_nr As Integer, ByVal i_projektName As String, ByVal i_AN1 As String, ByVal i_AN2 As String, ByVal i_BV1 As String, ByVal i_BV2 As String)
        Try
            SetzeWerteProjektNameANBV(i_projektName, i_AN1, i_AN2, i_BV1, i_BV2)

            With m_wb.Sheets(1)
                .Unprotect()
                .Range(m_layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßNummer).GetRangeString).Value = i_nr
                .Range(m_layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßDatum).GetRangeString).Value = ""
                .Protect()
            End With
        Catch ex As Exception
            m_logger.SendeDebugNachricht("AufmaßOffen: Setze Werte", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try

    End Sub

    Public Overrides Function GetAufmaßNummer() As Integer
        Try
            ' Returns 0 whenever the cell value cannot be converted, for example text.
            Return Convert.ToInt32(m_wb.Sheets(1).Range(m_layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßNummer).GetRangeString).Cells(1, 1).Value)
        Catch
            Return 0
        End Try
    End Function

    Public Overrides Function GetAufmaßDatum() As String
        Dim _Datum As Excel.Range
        Try
            _Datum = m_wb.Sheets(1).Range(m_layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßDatum).GetRangeString).Cells(1, 1)
            ' The cell text is parsed as a date and returned in the current culture's short date
            ' format. Unparsable or empty text gives "".
            Return Convert.ToDateTime(WorksheetFunktionen.GetCellValueAsString(_Datum)).ToShortDateString
        Catch
            Return ""
        End Try
    End Function

    Public Overrides Function GetDateiname() As String
        Return m_wb.Name
    End Function

    Public Property BlätterGesperrt() As Boolean
        Get
            Return m_blätterGesperrt
        End Get
        Set(ByVal value As Boolean)
            m_blätterGesperrt = value
        End Set
    End Property

#End Region

#End Region

    Public Function GetStartBlattAusWorkbook() As Integer
        Try
            ' The first sheet's name is read as the start number, for example "5" gives 5. A
            ' non-numeric name gives 0.
            Return CInt(m_wb.Sheets(1).Name)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Counts the measurement sheets: the total minus any "LV" and "RL" sheets. For 7 sheets
    ''' including both, the result is 5.
    ''' </summary>
    Public Overrides Function GetBlattZahl() As Integer
        Try
            Dim n As Integer
            Dim _LVBlatt As Boolean = False
            Dim _RLBlatt As Boolean = False

            n = m_wb.Sheets.Count
            For i As Integer = 1 To n
                If m_wb.Sheets(i).Name = "RL" Then _RLBlatt = True
                If m_wb.Sheets(i).Name = "LV" Then _LVBlatt = True
            Next

            If _RLBlatt Then n -= 1
            If _LVBlatt Then n -= 1
            Return n
        Catch
            Return 0
        End Try
    End Function

    Public ReadOnly Property FullDateiName() As String
        Get
            Dim t As String

            t = m_wb.FullName
            Return t
        End Get
    End Property

    Public ReadOnly Property OrdnerPfad() As String
        Get
            Dim o As String

            o = m_wb.Path()
            Return o

        End Get
    End Property

    Public Sub Oeffnen(ByVal i_startblatt As Integer)

        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird geöffnet")
        m_logger.SendeDebugNachricht("AufmaßOffen Oeffnen", i_startblatt.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        With m_wb.Application
            ' These are application-wide settings, so they also apply to every other workbook open
            ' in the same Excel instance. MaxChange sets the change limit for iterative
            ' calculation.
            .Calculation = Excel.XlCalculation.xlCalculationAutomatic
            .MaxChange = 0.001
        End With

        ' The workbook is protected before the sheets are numbered, and the lock state is updated
        ' last.
        m_wb.Protect()
        BlaetterNummerieren(i_startblatt)
        UpdateWorkbookSperrung()
    End Sub

End Class
