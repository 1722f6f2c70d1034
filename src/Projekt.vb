Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

'///////////////////////////////////////////
'Begin Modul Projekt
'///////////////////////////////////////////

Public Class Projekt
    Implements System.Xml.Serialization.IXmlSerializable

    Public Enum WorkbookTyp
        Aufmaß
        LV
        RL
        Forecast
        Kein
    End Enum

    Public Enum ProjektdateiTyp
        XML
        AMPROJ
        Kein
    End Enum


    Private m_projektname As String
    Private m_bauvorhaben1 As String
    Private m_bauvorhaben2 As String
    Private m_auftragnehmer1 As String
    Private m_auftragnehmer2 As String
    Private m_strProjektdatei As String
    Private m_lv As New LV
    Private m_rl As New RL
    Private m_forecast As New Forecast
    Private m_formatter As OZFormatter
    Private m_startblatt As Integer
    Private m_rabatt As Double = 0
    ''' <summary>
    ''' Maps the bare file name, which equals Workbook.Name for open workbooks, to either an
    ''' AufmaßOffen or an AufmaßGeschlossen. Several index calculations assume the measurement
    ''' numbers run from 1 to Count without gaps. Replacing an entry always needs Remove before Add.
    ''' </summary>
    Friend m_aufmaße As Hashtable
    Private m_logger As Nachrichtensteuerung
    Private m_aufmaßLayout As AufmaßLayout
    Private m_frmAuswertung As frmAuswertung 'Wird bei Nachkommaänderung und Änderung von LV und RL wieder auf Nothing gesetzt!

    ''' <summary>
    ''' This stays empty until a measurement workbook is deactivated. AMAnzeigen then reports that
    ''' no measurement was opened.
    ''' </summary>
    Private m_letztesAufmaßWbName As String = ""

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Schreiben in XML-File
    ''' </summary>
    ''' <param name="writer">Schreibstrom</param>
    ''' <remarks></remarks>
    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml

        'Allgemeine Projektinfos schreiben
        writer.WriteStartElement("ProjektInfo")
        writer.WriteElementString("Name", ProjektName)
        writer.WriteElementString("AN1", AN1)
        writer.WriteElementString("AN2", AN2)
        writer.WriteElementString("BV1", BV1)
        writer.WriteElementString("BV2", BV2)
        writer.WriteElementString("Startblatt", m_startblatt.ToString())
        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
            ' Rabatt is written only under this setting, with two decimals in the current culture.
            ' ReadXml reads it back under the same condition.
            writer.WriteElementString("Rabatt", m_rabatt.ToString("0.00"))
        End If
        writer.WriteEndElement()

        'Formatter speichern
        writer.WriteStartElement("GAEBInfo")
        m_formatter.WriteXml(writer)
        writer.WriteEndElement()

        'Layout speichern
        writer.WriteStartElement("LayoutInfo")
        writer.WriteElementString("Vorlage", m_aufmaßLayout.Vorlage)
        writer.WriteEndElement()

        'Aufmassdateien speichern
        writer.WriteStartElement("Aufmasse")
        ' Hashtable order is not the measurement order. ReadXml keys entries by file name, so
        ' their order in the file does not matter.
        For Each aufm As Aufmaß In m_aufmaße.Values
            writer.WriteStartElement("Aufmass")
            aufm.WriteXml(writer)
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        'LV Speichern
        writer.WriteStartElement("LV")
        m_lv.WriteXml(writer)
        writer.WriteEndElement()

        'Forecast speichern
        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
            If Not m_forecast Is Nothing Then
                writer.WriteStartElement("Forecast")
                m_forecast.WriteXml(writer)
                writer.WriteEndElement()
            End If
        End If

        'Raumliste speichern
        writer.WriteStartElement("RL")
        m_rl.WriteXml(writer)
        writer.WriteEndElement()
    End Sub


    ''' <summary>
    ''' Laden eines zuvor bereits gespeicherten Aufmaßes.
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <remarks></remarks>
    Public Sub ReadXml(reader As Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim strVorlage As String = ""

        'Projektinformationen lesen
        reader.Read()
        ' The sections must come in the order WriteXml writes them: ProjektInfo, GAEBInfo,
        ' LayoutInfo, Aufmasse, LV, Forecast, RL. Each block is only entered when its element is
        ' next.
        If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "ProjektInfo" Then
            reader.ReadStartElement("ProjektInfo")  'ProjektInfo Start
            'Projektname lesen, für Projekte die vor der Einführung des Projektnamens verfasst wurden.
            If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "Name" Then
                ' Name is optional. If it is missing, XmlDeserialize derives the name from the
                ' file name.
                ProjektName = reader.ReadElementString("Name")
            End If
            ' These four elements are required and must come in this order. ReadElementString
            ' throws if the next element has a different name.
            AN1 = reader.ReadElementString("AN1")
            AN2 = reader.ReadElementString("AN2")
            BV1 = reader.ReadElementString("BV1")
            BV2 = reader.ReadElementString("BV2")

            If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "Startblatt" Then
                m_startblatt = CInt(reader.ReadElementString("Startblatt"))
            Else
                ' Files without Startblatt number their sheets from 1.
                m_startblatt = 1
            End If


            ' Rabatt is honoured only under the setting that also writes it; otherwise it is
            ' dropped and becomes 0. The value is parsed with the current culture, like
            ' ToString("0.00") in WriteXml.
            If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "Rabatt" Then
                If Benutzereinstellungen.GetInstance().KommentareSiemens Then
                    m_rabatt = CDbl(reader.ReadElementString("Rabatt"))
                Else
                    m_rabatt = 0
                End If
            Else
                m_rabatt = 0
            End If

            'alle unbekannten Knoten entfernen
            Do Until reader.MoveToContent = XmlNodeType.EndElement
                reader.Skip()
            Loop

            reader.ReadEndElement() 'ProjektInfo Ende
        End If


        'GAEBInfo und Formatter lesen
        If reader.MoveToContent = Xml.XmlNodeType.Element And reader.LocalName = "GAEBInfo" Then
            m_formatter = OZFormatterFabrik.NewOZFormatter(reader)
        End If

        ' The reader advances one node before the LayoutInfo check, whether or not GAEBInfo was
        ' read.
        reader.Read()
        'Vorlage lesen
        If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "LayoutInfo" Then
            reader.ReadStartElement("LayoutInfo")
            strVorlage = reader.ReadElementString("Vorlage")
            'alle unbekannten Knoten entfernen
            Do Until reader.MoveToContent = XmlNodeType.EndElement
                reader.Skip()
            Loop
            reader.ReadEndElement()
        End If

        'Aufmassdateinamen lesen
        If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "Aufmasse" Then
            Dim aufm As AufmaßGeschlossen
            reader.ReadStartElement("Aufmasse") 'Einstieg in die Aufmasse Liste.
            Do While reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "Aufmass"
                'Serialisierung des Aufmasses einleiten
                reader.ReadStartElement("Aufmass")
                aufm = New AufmaßGeschlossen
                aufm.ReadXml(reader)
                ' Entries are keyed by the stored file name. Two entries with the same name make
                ' Hashtable.Add throw and abort the load.
                m_aufmaße.Add(aufm.GetDateiname, aufm)
                'alle unbekannten Knoten entfernen
                Do Until reader.MoveToContent = XmlNodeType.EndElement
                    reader.Skip()
                Loop
                reader.ReadEndElement()
            Loop
            reader.ReadEndElement() 'Aufmasse ListeEnde
        End If


        'Lesen der LV-Informationen
        If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "LV" Then
            reader.ReadStartElement("LV")
            'Neues LV erstellen
            m_lv = New LV
            m_lv.ReadXml(reader) 'lesen des LVs
            'alle unbekannten Knoten entfernen
            Do Until reader.MoveToContent = XmlNodeType.EndElement
                reader.Skip()
            Loop
            reader.ReadEndElement()
        End If

        'Lesen der Forecast-Informationen
        If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "Forecast" Then
            reader.ReadStartElement("Forecast")
            'Neues Forecast erstellen
            m_forecast = New Forecast
            m_forecast.ReadXml(reader)
            'alle unbekannten Knoten entfernen
            Do Until reader.MoveToContent = XmlNodeType.EndElement
                reader.Skip()
            Loop
            reader.ReadEndElement()
            ' A stored forecast is still read, to keep the reader in place, but it is discarded
            ' when the Rabatt/Forecast setting is off.
            If Not Benutzereinstellungen.GetInstance().KommentareSiemens Then
                m_forecast = Nothing
            End If
        Else
            m_forecast = Nothing
        End If

        ' Lesen der RL-Informationen
        If reader.MoveToContent = XmlNodeType.Element And reader.LocalName = "RL" Then
            reader.ReadStartElement("RL")
            m_rl = New RL
            m_rl.ReadXml(reader)
            'alle unbekannten Knoten entfernen
            Do Until reader.MoveToContent = XmlNodeType.EndElement
                reader.Skip()
            Loop
            reader.ReadEndElement()
        End If

        ' The reader is closed here. The rest of ReadXml works from the template folder only.
        reader.Close()

        'Alle Informationen Serialisiert
        'Alle Objekte die nicht im XML-Datei gespeichert sind werden als 
        'privat Deklariert, und können aufgrund der Bindung an das Blatt
        'erst im nachhinein erstellt werden.
        Dim vorlagenPfad As String = GlobaleVariablen.g_ExcelApplication.GetVorlagenPfad() 'Pfad zur Vorlage extrahieren

        ' The layout is not stored in the project file; it is rebuilt from the template named in
        ' Vorlage. Loading fails with an exception if the template folder or the .xml file is
        ' missing.
        If Not IO.Directory.Exists(vorlagenPfad) Then
            m_logger.SendeNutzerNachricht("Vorlagenordner nicht gefunden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If


        If WorksheetFunktionen.GetFiles(vorlagenPfad, strVorlage & ".xml").Count = 0 Then
            m_logger.SendeNutzerNachricht("Die Vorlagendatei " & _
                strVorlage & _
                ".xml  konnte nicht gefunden werden. Stellen Sie sicher, dass sich die Dateien " & _
                vbCrLf & strVorlage & ".xls" & _
                vbCrLf & strVorlage & ".xml" & _
                vbCrLf & "im Verzeichnis " & _
                vorlagenPfad & " befinden!", Nachrichtensteuerung.NachrichtenStil.Fehler)

            Throw New Exception("Die Vorlagendatei wurde nicht gefunden!")
        End If

        ' GetVorlagenPfad is joined to the name without a separator, so it must end with one.
        m_aufmaßLayout = AufmaßLayout.XMLDeserialize(vorlagenPfad & strVorlage & ".xml")
    End Sub

    ''' <summary>
    ''' Leerer Konstruktor zur Serialisierung mit System.Serialisierung.XmlSerialisierung
    ''' als "Vorlage" für neue Projekte
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        'Defaultformatter zuweisen
        m_formatter = New OZFormatter90("1122PPPPI")
        'Lege Aufmaße ArrayList an
        m_aufmaße = New Hashtable
        'Logger holen
        m_logger = Nachrichtensteuerung.GetInstance()
        ' XmlSerializer runs this constructor before ReadXml. The logger and the empty m_aufmaße
        ' set above are both used there.
        m_logger.SendeDebugNachricht("Projekt New", "Angelegt aus Default-Konstruktor", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        ' This empty layout is replaced at the end of ReadXml by the one from the template folder.
        m_aufmaßLayout = New AufmaßLayout
    End Sub

    ''' <summary>
    ''' Konstruktor für Neuanlage eines Projekts. Legt die LV.xls an und öffnet diese.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal i_strProjektdatei As String, ByRef i_formatter As OZFormatter, ByRef i_vorlage As String, ByRef i_lv As LV, ByRef i_rl As RL, ByRef i_rabatt As Double)
        'Logger holen
        m_logger = Nachrichtensteuerung.GetInstance()
        'Projektdateinamen übernehmen
        m_strProjektdatei = i_strProjektdatei
        'Projektnamen aus der Dateinamen extrahieren
        Me.ProjektName = GetProjektNameFromAMXMLFile()

        'LVObjekt übernehmen, falls vorhanden
        If Not i_lv Is Nothing Then
            ' With an LV supplied, the forecast is rebuilt from it. Otherwise the field keeps the
            ' Forecast created with its declaration.
            m_lv = i_lv
            'Forecast vorbereiten

            m_forecast = New Forecast(m_lv)

        End If

        If Not i_rl Is Nothing Then
            m_rl = i_rl
        End If

        m_rabatt = i_rabatt
        'GAEB-Formatter übernehmen
        m_formatter = i_formatter
        'Lege Aufmaße ArrayList an
        m_aufmaße = New Hashtable
        'Erzeugen der LV-Excel-Datei mit GET LV Klasse und abspeichern unter LV_Projektname.xls
        If Benutzereinstellungen.GetInstance().KommentareSiemens AndAlso Not m_forecast Is Nothing Then
            ' The workbooks are created in the project folder as Forecast_, LV_ and RL_ plus the
            ' project name and .xls. Only the file names are kept; paths are rebuilt from
            ' Pfadname.
            Dim Forecast_wb As Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Add()
            ' The forecast is printed while m_aufmaße is still empty, so the measurement count
            ' passed is 0.
            m_forecast.PrintToWorksheet(Forecast_wb.Sheets(1), m_lv, m_formatter, m_aufmaße.Count, m_rabatt)
            Forecast_wb.SaveAs(WorksheetFunktionen.ExtrahierePfadName(m_strProjektdatei) & "\" & "Forecast" & "_" & Me.ProjektName & ".xls")
            'Verweise setzen
            m_forecast.Dateiname = Forecast_wb.Name

            Forecast_wb.Close(False)
        End If


        Dim lv_wb As Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Add()
        m_lv.PrintToWorksheet(lv_wb.Sheets(1), m_formatter, 1)
        lv_wb.SaveAs(WorksheetFunktionen.ExtrahierePfadName(m_strProjektdatei) & "\" & "LV" & "_" & Me.ProjektName & ".xls")
        'Verweise setzen
        m_lv.Dateiname = lv_wb.Name

        lv_wb.Close(False)

        'Erzeugen der Raumfeld-Excel-Datei mit GET RF Klasse und abspeichern unter RL_Projektname.xls
        Dim raumliste_wb As Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Add()

        m_rl.PrintToWorksheet(raumliste_wb.Sheets(1))
        raumliste_wb.SaveAs(WorksheetFunktionen.ExtrahierePfadName(m_strProjektdatei) & "\" & "RL" & "_" & Me.ProjektName & ".xls")
        'Verweise setzen
        m_rl.Dateiname = raumliste_wb.Name
        raumliste_wb.Close(False)

        ' Here the layout path is passed in whole, unlike ReadXml, which builds it from the
        ' template folder.
        Try
            'Layout aus Datei deserialisieren
            m_aufmaßLayout = AufmaßLayout.XMLDeserialize(i_vorlage)
        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Fehler beim Deserialisieren", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw ex
        End Try


        m_logger.SendeDebugNachricht("Projekt New", "Angelegt mit LV und OZFormatter", Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

    ''' <summary>
    ''' Matching is by workbook name only. Every workbook that is not the LV, RL or forecast counts
    ''' as Aufmaß, even one outside the project, so callers look it up in m_aufmaße afterwards.
    ''' </summary>
    Public Function GetWorkbookTyp(ByRef i_wb As Workbook) As WorkbookTyp
        If i_wb.Name = m_lv.Dateiname Then
            Return WorkbookTyp.LV
        ElseIf i_wb.Name = m_rl.Dateiname Then
            Return WorkbookTyp.RL
        ElseIf Not m_forecast Is Nothing AndAlso i_wb.Name = m_forecast.Dateiname Then
            Return WorkbookTyp.Forecast
        Else
            Return WorkbookTyp.Aufmaß
        End If
    End Function

    ''' <summary>
    ''' Setzt das Flag Blätter gesperrt für alle Aufmaße, 
    ''' die sich derzeit nicht sinnvoll einsehen lassen, da eine neuere Abschlusszusammenstellung vorliegt.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AktualisiereAufmassBlattSperrStatus()
        ' This is called after a lock changes, because a locked measurement blocks sheet insertion
        ' and deletion in every lower-numbered one.
        For Each dateiname As String In m_aufmaße.Keys
            'AufmaßGeschlossen oder AufmaßOffen?
            Dim wb As Workbook
            Try
                ' Workbooks.Item throws for a file that is not open in Excel; such measurements
                ' are skipped.
                wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Item(dateiname)
            Catch ex As Exception
                wb = Nothing
            End Try

            If Not wb Is Nothing Then
                Dim aufmOffen As AufmaßOffen = FindeAufmaßOffen(wb)
                If Not aufmOffen Is Nothing Then
                    aufmOffen.BlätterGesperrt = Not BlätterEinfügenLöschenErlaubt(aufmOffen)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Sofern mehrere Abschlusszusammmenstellungen vorliegen, können Aufmaßseiten in
    ''' Aufmaße eingepflegt werden, die älter als Abschlusszusammenstellungen sind.
    ''' Fraglich bleibt die Sinnhaftigkeit, solche Seiten zu ergänzen. Sollte ein solcher Fall vorliegen,
    ''' wird der Nutzer gebeten einen Nachtrag zu seinem Projekt zu erstellen.
    ''' Kommt der Nutzer dieser Bitte nicht nach wird das Erstellen/Löschen von Aufmaßblättern in diesem Fall Blockiert
    ''' Um unnötige Druchläufe zu vermeiden wird die Abfrage hier vorgenommen und eine 
    ''' Sperrung direkt vor dem Einfügen durchgeführt.
    ''' </summary>
    ''' <returns>
    ''' False: Es ist ein Abschlusszusammenstellung eher erstellt, das Erstellen neuer Aufmaße ist blockiert
    ''' True:  Es gibt keinen neueren Abschluss als sich das Aufmaß, insofern darf dieses Aufmaß erneut geöffnet werden.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function BlätterEinfügenLöschenErlaubt(ByRef i_aufmass As AufmaßOffen) As Boolean
        If i_aufmass.Abgeschlossen Then
            'Wenn das betrachtete Aufmaß selbst schon gesperrt ist, ist automatisch auch Löschen und Einfügen gesperrt
            Return False
        Else
            Dim nummer As Integer = i_aufmass.GetAufmaßNummer
            ' Example: with measurements 1 to 4 and number 3 locked, measurements 1 and 2 get
            ' False and measurement 4 gets True.
            For Each aufmaß As Aufmaß In m_aufmaße.Values
                'Prüfe ob es ein nachfolgendes Abschlußaufmaß gibt
                If aufmaß.GetAufmaßNummer > nummer AndAlso aufmaß.Abgeschlossen Then
                    Return False
                End If
            Next
            'Wenn es kein späteres Abschlußaufmaß gibt sind alle Operationen erlaubt
            Return True
        End If
    End Function

    Public Sub PrüfePositionen()
        Dim unzulässigePositionen As New List(Of String)

        ' Only open measurements are checked; closed ones are not opened for this.
        For Each aufmaß As Aufmaß In m_aufmaße.Values
            If TypeOf aufmaß Is AufmaßOffen Then CType(aufmaß, AufmaßOffen).PrüfePositionen(m_formatter, m_lv, unzulässigePositionen)
        Next

        If unzulässigePositionen.Count > 0 Then
            m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen im Aufmaß sind unzulässig:", unzulässigePositionen, Nothing)
        End If

    End Sub

    'ist wie Public Sub DAImportieren aufgebaut.
    Public Sub KommentareInRaumfeldUebernehmen(ByRef i_wb As Workbook, ueberschreiben As Boolean)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            If aufm.Abgeschlossen Then
                m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Else
                m_logger.SendeDebugNachricht("Projekt", "KommentareInRaumfeldUebernehmen: " & i_wb.Name & " in Liste vorhanden als Offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                aufm.KommentareInRaumfeldUebernehmen(ueberschreiben)
            End If
        Else    'Aufmaß ist nicht in der Liste eingetragen => Aufmaß kann geöffnet werden.
            m_logger.SendeDebugNachricht("Projekt", "KommentareInRaumfeldUebernehmen: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            ' A workbook not registered as an open measurement raises an exception after the debug
            ' log. A locked one only gets a message.
            Throw New Exception
        End If
        Return
    End Sub

    ''' <summary>
    ''' Ruft für jedes Aufmaß die Methode PrüfeRäume(i_rl as rl,unzulässigeRäume as list(of strings))
    ''' auf und zeigt eine Nachricht an las der Nutzer mit der Liste aller unrzulässigen Positionen, 
    ''' falls die Liste nicht leer ist.
    ''' </summary>
    ''' <remarks>Wird bei Aktualisieren der RL aufgerufen</remarks>
    Public Sub PrüfeRäume()
        Dim unzulässigeRäume As New List(Of String)

        For Each aufmaß As Aufmaß In m_aufmaße.Values
            If TypeOf aufmaß Is AufmaßOffen Then CType(aufmaß, AufmaßOffen).PrüfeRäume(m_rl, unzulässigeRäume)
        Next

        If unzulässigeRäume.Count > 0 Then
            m_logger.SendeNutzerFehlerlisteNachricht("Folgende Räume im Aufmaß sind unzulässig:", unzulässigeRäume, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Synchronisiert LV-Objekt mit LV-xls: alle "Bearbeiten"-Operationen auf der Oberfläche
    ''' aktualisieren LV_Projektname.xls.
    ''' Anschließend wird LV-Objekt mit LV_Projektname.xls synchronisiert. Dabei werden alle 
    ''' Änderungen, die der Nutzer direkt in der LV_Projektname.xls vorgenommen hat, ins LV-Objekt übernommen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LVAktualisieren()
        Dim name As String = m_lv.Dateiname
        Dim wb As Workbook = m_lv.Workbook
        Dim importListe As List(Of String) = New List(Of String)
        m_logger.AktualisiereBerechnungsStatus("LV wird aktualisiert")
        ' LVEinlesen builds a new LV object from the saved file at GetLVPfad. The file name and
        ' workbook reference are therefore copied over from the old object afterwards.
        m_lv = LVFabrik.LVEinlesen(GetLVPfad, "", m_formatter, importListe)
        If importListe.Count > 0 Then
            Nachrichtensteuerung.GetInstance.SendeNutzerFehlerlisteNachricht("Folgende LV-Positionen konnten nicht übernommen werden! Bitte korrigieren Sie diese Positionen im LV. ", importListe, Nothing)
        End If
        m_lv.Dateiname = name
        m_lv.Workbook = wb
        'Neue Positionswerte prüfen/aktualisieren:
        PrüfePositionen()

        ' Dropping the cached evaluation form makes the next Auswertung build a new one with the
        ' current data.
        m_frmAuswertung = Nothing

        ' The forecast depends on the LV, so with the setting on it is resynchronised after every
        ' LV update.
        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
            'Forecast aktualisieren
            ForecastAktualisieren()
        End If
    End Sub

    ''' <summary>
    ''' Synchronisiert RL-Objekt mit RL-xls: alle "Bearbeiten"-Operationen auf der Oberfläche
    ''' aktualisieren RL_Projektname.xls.
    ''' Anschließend wird RL-Objekt mit RL_Projektname.xls synchronisiert. Dabei werden alle 
    ''' Änderungen, die der Nutzer direkt in der RL_Projektname.xls vorgenommen hat, ins RL-Objekt übernommen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RLAktualisieren()

        Dim name As String = m_rl.Dateiname
        Dim wb As Workbook = m_rl.Workbook
        Dim importliste As List(Of String) = New List(Of String)
        m_logger.AktualisiereBerechnungsStatus("Raumliste wird aktualisiert")
        ' True reads the file as having a header row. In RLImportieren the user decides this
        ' instead.
        m_rl = RL.RLEinlesen(GetRLPfad(), "", True, importliste)

        If importliste.Count > 0 Then
            Nachrichtensteuerung.GetInstance.SendeNutzerFehlerlisteNachricht("Folgende Räume konnten nicht übernommen werden! Bitte korrigieren Sie diese Räume in der Raumliste.", importliste, Nothing)
        End If

        m_rl.Dateiname = name
        m_rl.Workbook = wb

        PrüfeRäume()

        m_frmAuswertung = Nothing

    End Sub

    ''' <summary>
    ''' Synchronisiert LV-Informationen als LV-Objekt mit Forecast_Projektname.xls.
    ''' Bezieht zusätzlich die Informationen im Aufmaß-CustomXMLPart zu im Forecast vorhandenen 
    ''' Aufmaßdateien mit ein.
    ''' Anschließend wird der Inhalt von Forecast_Projektname.xls mit den Forecast-Objekt synchronisiert, dabei werden 
    ''' Forecastspezifische Werte wie bemerkungen, Bekommen Ausblenden, Forecast Mengenübertragungen aus Forecast_Projektname.xls
    ''' gelesen und in das LV-Objekt übertragen.
    ''' Zuletzt kann das Ergebnis in Forecast_Projektname.xls geschrieben werden.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ForecastAktualisieren()

        ' Without a forecast nothing happens. ReadXml leaves it Nothing when the setting is off or
        ' no forecast is stored.
        If m_forecast Is Nothing Then Exit Sub

        Dim name As String = m_forecast.Dateiname
        Dim wb As Workbook = m_forecast.Workbook
        Dim Importliste As List(Of String) = New List(Of String)

        m_logger.AktualisiereBerechnungsStatus("Forecast wird aktualisiert")

        ' Synchronisation reads the forecast file from disk. It also receives the number of
        ' measurements, as PrintToWorksheet does below.
        m_forecast.SynchronisiereForecastMitLV( _
            GetForecastPfad, _
            m_lv, m_formatter, _
            m_aufmaße.Count, _
            Importliste)

        If Importliste.Count > 0 Then
            Nachrichtensteuerung.GetInstance.SendeNutzerFehlerlisteNachricht("Folgende Forecast-Werte konnten nicht eingelesen werden! Bitte korrigieren Sie diese Werte in der Forecast-Datei.", Importliste, Nothing)
        End If

        m_forecast.Dateiname = name
        m_forecast.Workbook = wb


        m_frmAuswertung = Nothing

        'Schreiben in Forecast_Projektname.xls

        If Not wb Is Nothing Then
            ' An open forecast workbook is printed but not saved here. A closed one is opened,
            ' printed, saved and closed.
            m_forecast.PrintToWorksheet(wb.Sheets(1), m_lv, m_formatter, m_aufmaße.Count, m_rabatt)
        Else
            Dim Forecast_wb As Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(GetForecastPfad())
            m_forecast.PrintToWorksheet(Forecast_wb.Sheets(1), m_lv, m_formatter, m_aufmaße.Count, m_rabatt)
            Forecast_wb.Close(True)
        End If

    End Sub

    Public Sub Projekteinstellungen(ByRef i_wb As Workbook)
        Dim frmEigenschaften As New frmProjektEigenschaften(Me)
        frmEigenschaften.ShowDialog()
        Return
    End Sub


    'Getter für m_RL und m_LV und Datentypen

    Public Function GetLVName() As String
        Return m_lv.Dateiname
    End Function

    Public Function GetRLName() As String
        Return m_rl.Dateiname
    End Function

    Public Function GetLVPfad() As String
        ' Dateiname holds only the file name; the path always comes from the project file's
        ' folder.
        Return Pfadname & "\" & m_lv.Dateiname
    End Function

    Public Function GetRLPfad() As String
        Return Pfadname & "\" & m_rl.Dateiname
    End Function
    Public Function GetForecastPfad() As String
        If m_forecast Is Nothing Then
            Return ""
        Else
            Return Pfadname & "\" & m_forecast.Dateiname
        End If
    End Function

    Public Function GetLV() As LV
        Return m_lv
    End Function

    Public Function GetRL() As RL
        Return m_rl
    End Function

    Public Function GetLayout() As AufmaßLayout
        Return m_aufmaßLayout
    End Function

    Public Function GetFormatter() As OZFormatter
        Return m_formatter
    End Function


    ''' <summary>
    ''' Gibt die Anzahl aller geöffneten Aufmaße im Projekt zurück.
    ''' </summary>
    ''' <returns>Anzahl geöffneter Aufmaßdateien</returns>
    ''' <remarks>Wird aufgerufen zum Test, ob im Projekt ein weiters Aufmaß offen ist und 
    ''' vor dem Add-In-Close() nicht geschlossen wurde.</remarks>
    Private Function AnzahlOffeneAufmaße() As Integer
        Dim Anzahl As Integer = 0
        'Iteration über alle Verweiselemente und zählen der AufmaßOffen-elemente.
        For Each aufmass As Aufmaß In m_aufmaße.Values
            If TypeOf aufmass Is AufmaßOffen Then Anzahl += 1
        Next
        'Ergebnis zurückgeben
        Return Anzahl
    End Function

    Public Property Rabatt() As Double
        Get
            Return m_rabatt
        End Get
        Set(ByVal value As Double)
            m_rabatt = value
        End Set
    End Property

    ''' <summary>
    ''' Liest aus der m_strProjektdatei die pfadinformation aus
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Pfadname() As String
        Get
            Return WorksheetFunktionen.ExtrahierePfadName(m_strProjektdatei)
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Namen der privaten m_projektdatei
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Projektdatei() As String
        Get
            Return m_strProjektdatei
        End Get
    End Property

    Public Shared Function EnthältProjektDatei(ByRef i_projektdatei As String, ByRef i_wb As Workbook) As Boolean
        ' This loads the whole project file, including the layout from the template folder, just
        ' to test membership. The load throws if the template is missing.
        Dim geladenesProjekt As Projekt = XmlDeserialize(i_projektdatei)
        Return geladenesProjekt.EnthältDatei(i_wb)
    End Function

    Public Sub SetzeAufmassAbgeschlossen(ByRef i_wb As Workbook, ByRef i_value As Boolean)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then
            aufm.Abgeschlossen = i_value
            'Aktualisiere Aufmaßdok-Eigenschaft
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            aufm.Speichern()
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            aufm.UpdateWorkbookSperrung()
            ' Locking a measurement blocks sheet changes in lower-numbered ones, so all open
            ' measurements are rechecked.
            AktualisiereAufmassBlattSperrStatus()
            ' Only locking, not unlocking, writes this measurement's sums into the forecast.
            If aufm.Abgeschlossen Then
                'Forecast-Daten in Forecast_Datei schreiben
                ForecastWerteSchreiben(i_wb)
            End If
        End If
    End Sub

    Public Function IstAufmassAbgeschlossen(ByRef i_wb As Workbook) As Boolean
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then
            Return aufm.Abgeschlossen
        Else
            ' Closed or unknown workbooks report False, not their stored state.
            Return False
        End If
    End Function

    Public Function EnthältDatei(ByRef i_wb As Workbook) As Boolean
        If m_aufmaße.Contains(i_wb.Name) Then
            Return True
        ElseIf m_lv.Dateiname = i_wb.Name Then
            Return True
        ElseIf m_rl.Dateiname = i_wb.Name Then
            Return True
        ElseIf Benutzereinstellungen.GetInstance().KommentareSiemens AndAlso Not m_forecast Is Nothing AndAlso m_forecast.Dateiname = i_wb.Name Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Without an argument this counts the sheets of all measurements; with one, only those with a
    ''' lower number. Measurements 1 and 2 with 5 and 7 sheets give 12 for measurement 3.
    ''' </summary>
    Private Function GetGesamtBlattZahlBisAufmaß(Optional ByVal i_aufm As Aufmaß = Nothing) As Integer
        Dim gesamtBlattzahl As Integer = 0

        If i_aufm Is Nothing Then
            'Anzahl Blätter aller Aufmaße zuammenzählen
            For Each aufm As Aufmaß In m_aufmaße.Values
                gesamtBlattzahl += aufm.GetBlattZahl
            Next
        Else
            For Each aufm As Aufmaß In m_aufmaße.Values
                'Anzahl Blätter aller Aufmaße VOR dieser Nummer zusammenzählen
                If aufm.GetAufmaßNummer < i_aufm.GetAufmaßNummer Then
                    gesamtBlattzahl += aufm.GetBlattZahl
                End If
            Next
        End If
        Return gesamtBlattzahl
    End Function

    ''' <summary>
    ''' Interpretiert den Pfadstring der .amxml-datei
    ''' als Projektnamen und gibt diesen als String zurück
    ''' </summary>
    ''' <returns>Gibt den gelesenen Projektnamen zurück.</returns>
    ''' <remarks></remarks>
    Public Function GetProjektNameFromAMXMLFile() As String
        ' A project file Neubau.amxml gives the name Neubau.
        Return WorksheetFunktionen.EntferneDateiEndung(WorksheetFunktionen.ExtrahiereDateiName(m_strProjektdatei))
    End Function

    Public Function NeuesAufmaß(ByRef i_wb As Workbook) As AufmaßOffen
        Dim aufm As AufmaßOffen
        Dim aufmnummer As Integer
        Dim gesamtblattzahl As Integer
        Dim druckdatei As String
        Dim druckpfad As String

        m_logger.SendeDebugNachricht("Projekt", "Neues Aufmaß", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        m_logger.AktualisiereBerechnungsStatus("Neues Aufmaß wird erstellt")

        'Aufmaßvorlage öffnen
        i_wb = GlobaleVariablen.g_ExcelApplication.ÖffneAufmaßVorlage(m_aufmaßLayout.Vorlage)
        'Objekt erstellen
        aufm = New AufmaßOffen(i_wb, m_aufmaßLayout)
        'AufmaßNummer vergeben, Dateiname festlegen und Werte eintragen, Datei speichern
        'Dateinamen aus Projektname, BV und AN generieren
        Dim strProjektname As String = WorksheetFunktionen.ExtrahiereDateiName(m_strProjektdatei)
        ' The next number is the count plus one. This assumes the numbers run from 1 without gaps.
        aufmnummer = m_aufmaße.Count + 1
        'Gesamtaufmaßblattzahlen zusammenzählen
        gesamtblattzahl = GetGesamtBlattZahlBisAufmaß() + 1


        m_logger.SendeDebugNachricht("Projekt: NeuesAufmaß", "Setze Werte: " & _
                                     i_wb.Name, _
                                     Nachrichtensteuerung.NachrichtenStil.Hinweis)

        'Werte einsetzen
        aufm.SetzeWerte(aufmnummer, ProjektName, AN1, AN2, BV1, BV2)
        ' gesamtblattzahl is all existing sheets plus one. With Startblatt 1 and ten existing
        ' sheets the new measurement starts at sheet 11; with Startblatt 5 it starts at sheet 15.
        aufm.BlaetterNummerieren(gesamtblattzahl + m_startblatt - 1)

        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
            druckdatei = ProjektName & "_" & "Aufmaß" & aufmnummer.ToString & ".xls"
        Else
            druckdatei = "Aufmaß" & aufmnummer.ToString & "_" & ProjektName & ".xls"
        End If

        ' EindeutigerDateiname appends _1, _2 and so on, so an existing file with the same
        ' measurement number is never overwritten.
        druckpfad = EindeutigerDateiname(Pfadname & "\" & druckdatei)

        'mit Fehlern markierte Blätter wieder normal einfärben
        aufm.BlattfehlerMarkieren()
        ' SaveAs changes i_wb.Name. The hashtable entry below is keyed by that name, so it can
        ' only be added after the save.
        i_wb.SaveAs(druckpfad)
        i_wb.Application.Calculate()

        'Neues Aufmaß-Objekt zuweisen.
        m_aufmaße.Add(i_wb.Name, aufm)

        'Sammle die Überträge bis zum vorherigen Aufmaß und trage sie in das vorhergehende Übertragsfeld ein.
        'Die vorhergehende Übertragssumme muss aus dem vorigen Aufmaß abgerufen werden.
        'Übertrag wird als letztes eingetragen, da das Eintragen von Positionen sonst durcheinander kommt.

        If Benutzereinstellungen.GetInstance().ÜbertragsVersion Then
            ' Carried-over totals are filled in only when the layout has an Übertrag block.
            ' SammleÜberträge runs after the new measurement was registered and removes it again
            ' by number, so only earlier measurements contribute.
            If m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.Übertrag).StartSpalte > 0 AndAlso _
               m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.Übertrag).StartZeile > 0 Then
                'Das Aufmaßblatt muss sich im Editiermodus befinden. es existierden aber noch keine Positionen, weshalb es weder gesperrt noch verschuetzt ist.
                Dim überträge As Dictionary(Of String, Double) = SammleÜberträge(aufm)
                aufm.SetzeÜbertragsListe(überträge)
                aufm.SetzeÜberträge(m_formatter)
            End If
        End If

        'Projektdatei serialisieren
        Me.XMLSerialize(m_strProjektdatei)

        m_frmAuswertung = Nothing
        Return aufm
    End Function

    ''' <summary>
    ''' Übergibt dem Workbookobjekt eine Druckdatei mit der Seitennummerierung.
    ''' Diese Suchfunktion macht es möglich ein Neues Blatt in der Mitte einzufügen.
    ''' Vorhergehende Blattnummern werden dabei nicht verändert. Übergibt die Methode 
    ''' Bei der Nummerierung Workbook.Druckdatei("DruckVorschau")
    ''' </summary>
    ''' <param name="i_wb">Das Workbook an welchem die Blätter nummieriert und Exportiert werden sollen</param>
    ''' <remarks></remarks>
    Public Sub NeuesBlatt(ByVal i_wb As Workbook)

        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)

        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            m_logger.SendeDebugNachricht("Projekt", "Neues Blatt: " & i_wb.Name & " in Liste vorhanden als Offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            aufm.NeuesBlatt(True, True)
        Else    'Aufmaß ist nicht in der Liste eingetragen => Aufmaß kann geöffnet werden.
            m_logger.SendeDebugNachricht("Projekt", "Neues Blatt: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
        Return
    End Sub

    ''' <summary>
    ''' Private Methode die im Aufmaß das aktuelle Blatt löscht und Das vorhergehende Blatt benennt.
    ''' Dabei müssen alle Löschschritte für sämtliche- Worksheets gebunden werden. Angefangen unten
    ''' hinten nach oben vorne. Nacheinander:
    ''' Berechnungen in Positionszeile vor dem Editieren müssen auf hart kodierte Werte 
    ''' geändert werden und hinterher wieder fromel werden.
    ''' Pos-Nummer vorheriges Blatt: +=Anzahl der Pos nächstes Blatt -1
    ''' Summenformel in funktion Berechnen Aktualisieren
    ''' VorherigesBblatt wird zwischengespeichert
    ''' Wert in Zwischensumme vorhergehendes Blatt übernehmen
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub BlattLoeschen(ByVal i_wb As Workbook)

        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)

        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            m_logger.SendeDebugNachricht("Projekt", "Blatt löschen: " & i_wb.Name & " in Liste vorhanden als Offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            aufm.BlattLoeschen()
        Else    'Aufmaß ist nicht in der Liste eingetragen => Aufmaß kann geöffnet werden.
            m_logger.SendeDebugNachricht("Projekt", "Blatt löschen: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
        Return
    End Sub

    ''' <summary>
    ''' Schickt Meldung wenn Kopiervorgang nur Teilweise oder gar nicht erfolgt
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub BlattKopieren(ByVal i_wb As Workbook)

        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)

        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            m_logger.SendeDebugNachricht("Projekt", "Blatt kopieren: " & i_wb.Name & " in Liste vorhanden als Offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            ' The project file is rewritten only when the copy result asks for saving.
            If aufm.BlattKopieren(m_formatter) = AufmaßOffen.KopierResultat.Speichern Then
                Me.XMLSerialize(m_strProjektdatei)
            End If
        Else    'Aufmaß ist nicht in der Liste eingetragen => Aufmaß kann geöffnet werden.
            m_logger.SendeDebugNachricht("Projekt", "Blatt kopieren: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If

        Return
    End Sub

    ''' <summary>
    ''' The lookup is by Workbook.Name. A key holding an AufmaßGeschlossen also returns Nothing, so
    ''' callers cannot tell a closed measurement from an unknown workbook.
    ''' </summary>
    Private Function FindeAufmaßOffen(ByRef i_wb As Workbook) As AufmaßOffen
        If m_aufmaße.Contains(i_wb.Name) Then
            Dim o As Object = m_aufmaße.Item(i_wb.Name)
            If TypeOf (o) Is AufmaßOffen Then
                Return o
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Private Function FindeAufmaßGeschlossen(ByRef i_dateiname As String) As AufmaßGeschlossen
        If m_aufmaße.Contains(i_dateiname) Then
            Dim o As Object = m_aufmaße.Item(i_dateiname)
            If TypeOf (o) Is AufmaßGeschlossen Then
                Return o
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    'Getter und Setter
    Public Property BV1() As String
        Get
            Return m_bauvorhaben1
        End Get
        Set(ByVal Value As String)
            m_bauvorhaben1 = Value
        End Set
    End Property

    Public Property BV2() As String
        Get
            Return m_bauvorhaben2
        End Get
        Set(ByVal Value As String)
            m_bauvorhaben2 = Value
        End Set
    End Property

    Public Property Startblatt() As Integer
        Get
            Return m_startblatt
        End Get
        Set(ByVal Value As Integer)
            m_startblatt = Value
        End Set
    End Property

    Public Property ProjektName() As String
        Get
            Return m_projektname
        End Get
        Set(ByVal Value As String)
            m_projektname = Value
        End Set
    End Property

    Public Property AN1() As String
        Get
            Return m_auftragnehmer1
        End Get
        Set(ByVal Value As String)
            m_auftragnehmer1 = Value
        End Set
    End Property

    Public Property AN2() As String
        Get
            Return m_auftragnehmer2
        End Get
        Set(ByVal Value As String)
            m_auftragnehmer2 = Value
        End Set
    End Property

    Public Shared Function XmlDeserialize(ByVal Dateiname As String) As Projekt
        Dim Deserializer As New XmlSerializer(GetType(Projekt))
        Dim projekt As Projekt

        Using fileReader As New IO.StreamReader(Dateiname)
            projekt = CType(Deserializer.Deserialize(fileReader), Projekt)
        End Using
        ' The path is not part of the XML, so it is set from the file that was read.
        projekt.m_strProjektdatei = Dateiname

        ' Files without a Name element get the file name without its extension as project name.
        If projekt.ProjektName Is Nothing Then projekt.ProjektName = projekt.GetProjektNameFromAMXMLFile()
        Return projekt
    End Function

    'Methoden Öffnen und Schließen
    Public Sub OeffneAufmass(ByRef i_aufmaß As AufmaßOffen)
        Dim aufmGeschlossen As AufmaßGeschlossen = FindeAufmaßGeschlossen(i_aufmaß.GetDateiname)

        m_logger.SendeDebugNachricht("Projekt", "Öffne Aufmaß " & i_aufmaß.GetDateiname, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird geöffnet")

        If Not aufmGeschlossen Is Nothing Then    'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon geöffnet oder geschlossen sein.
            m_logger.SendeDebugNachricht("Projekt", "Aufmaß " & i_aufmaß.GetDateiname & " in Liste vorhanden als Geschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            'Es kann schon ein Aufmaß-Objekt vorhanden sein, das von der "Geschlossenen Datei" abweicht.
            If i_aufmaß.GetDateiname <> aufmGeschlossen.GetDateiname Then
                'Unterschiedliche Dateinamen:
                If Not Dir(aufmGeschlossen.GetDateiname, FileAttribute.Normal) = "" Then
                    'In der gleichen Aufmaßnummer ist eine weitere Datei vorhanden. Es kann sich um eine Verwechslung handeln.
                    m_logger.SendeNutzerNachricht("Es gibt mehrere Dateien mit dieser Aufmaßnummer! Entfernen Sie eine der Dateien aus dem Ordner um Verwechslungen zu vermeiden!", Nachrichtensteuerung.NachrichtenStil.Warnung)
                    m_logger.SendeDebugNachricht("Projekt", "Aufmaß " & i_aufmaß.GetDateiname & " Es gibt mehrere Dateien mit dieser Aufmaßnummer!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                End If
            End If
            ' The open object takes over the locked state stored in the project file for this
            ' entry.
            i_aufmaß.Abgeschlossen = aufmGeschlossen.Abgeschlossen
            ' The closed entry is replaced by the open one. Hashtable.Add throws on an existing
            ' key, hence the Remove first.
            m_aufmaße.Remove(i_aufmaß.GetDateiname)
            m_aufmaße.Add(i_aufmaß.GetDateiname, i_aufmaß) 'Der neue Key ist der Dateiname der Offenen Datei.
            If Benutzereinstellungen.GetInstance().ÜbertragsVersion Then
                If m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.Übertrag).StartSpalte > 0 AndAlso _
                    m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.Übertrag).StartZeile > 0 Then
                    '///////////////////////////////////
                    'Überträge laden?
                    If Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort("Überträge jetzt laden?", _
                        Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Ja Then
                        Dim überträge As Dictionary(Of String, Double) = SammleÜberträge(i_aufmaß)
                        i_aufmaß.SetzeÜbertragsListe(überträge)
                        i_aufmaß.SetzeÜberträge(m_formatter)
                    End If
                End If

            End If
            i_aufmaß.Zwischensumme(m_formatter, True)
            ' The start sheet is the total sheet count of all lower-numbered measurements plus
            ' Startblatt. If earlier measurements hold 12 sheets and Startblatt is 1, this
            ' measurement begins at sheet 13.
            i_aufmaß.Oeffnen(GetGesamtBlattZahlBisAufmaß(i_aufmaß) + m_startblatt)

            i_aufmaß.SetzeWerteProjektNameANBV(ProjektName, AN1, AN2, BV1, BV2)

            If Not Benutzereinstellungen.GetInstance().KommentareSiemens Then
                ' Numbers run from 1 to Count, so a number below Count means a newer measurement
                ' exists. The Exit Sub only skips the rest; opening is already done at this point.
                If Benutzereinstellungen.GetInstance().AufmaßAbgeschlossenWarnung AndAlso _
                    i_aufmaß.GetAufmaßNummer < m_aufmaße.Count Then
                    m_logger.SendeNutzerNachricht("Es gibt bereits neuere Aufmaße im Projekt. " & _
                                  "Dieses Aufmaß ist abgeschlossen und Änderungen " & _
                                  "bedürfen einer neuen Abrechnung.", _
                                  Nachrichtensteuerung.NachrichtenStil.Warnung)
                    Exit Sub
                End If
            Else
                ' With the Rabatt/Forecast setting on, a locked measurement, or one followed by a
                ' locked one, stays open but with sheet insertion and deletion blocked.
                If i_aufmaß.Abgeschlossen Then
                    i_aufmaß.BlätterGesperrt = True
                    m_logger.SendeNutzerNachricht("Dieses Aufmaß ist gesperrt und kann nicht geändert werden.", Nachrichtensteuerung.NachrichtenStil.Warnung)
                    Return
                ElseIf Not BlätterEinfügenLöschenErlaubt(i_aufmaß) Then
                    i_aufmaß.BlätterGesperrt = True
                    m_logger.SendeNutzerNachricht("Das Erstellen neuer Aufmaßblätter ist blockiert, da ein neueres Aufmaß gesperrt ist.", Nachrichtensteuerung.NachrichtenStil.Warnung)
                    Return
                End If
            End If



        ElseIf m_aufmaße.Contains(i_aufmaß.GetDateiname) Then    'also kann Aufmaß nicht als AufmaßGeschlossen geöffnet bzw. als Aufmaß offen geöffnet werden. 
            m_logger.SendeDebugNachricht("Projekt", "Aufmaß " & i_aufmaß.GetDateiname & " als OFFEN in Liste vorhanden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        Else
            m_logger.SendeDebugNachricht("Projekt", "Aufmaß " & i_aufmaß.GetDateiname & " nicht in Liste vorhanden!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            m_aufmaße.Add(i_aufmaß.GetDateiname, i_aufmaß)
            If Benutzereinstellungen.GetInstance().ÜbertragsVersion Then
                '///////////////////////////////////
                'Überträge laden?
                If Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort("Überträge jetzt laden?", _
                    Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Ja Then
                    Dim überträge As Dictionary(Of String, Double) = SammleÜberträge(i_aufmaß)
                    i_aufmaß.SetzeÜbertragsListe(überträge)
                    i_aufmaß.SetzeÜberträge(m_formatter)
                End If
            End If
            i_aufmaß.Zwischensumme(m_formatter, True)
            ' A workbook not yet in the project starts at Startblatt, whatever sheets other
            ' measurements hold.
            i_aufmaß.Oeffnen(m_startblatt)
            i_aufmaß.SetzeWerteProjektNameANBV(ProjektName, AN1, AN2, BV1, BV2)
        End If
        Return
    End Sub

    Private Function SammleÜberträge(ByRef i_aufmaß As AufmaßOffen) As Dictionary(Of String, Double)
        'Sammle die Überträge bis zum vorherigen Aufmaß und trage sie in das vorhergehende Übertragsfeld ein.
        'Die vorhergehende Übertragssumme muss aus dem vorigen Aufmaß abgerufen werden.
        'Übertrag wird als letztes eingetragen, da das Eintragen von Positionen sonst durcheinander kommt.
        Dim i_fehlerliste As New List(Of String)
        Dim einzulesendeAufmaße As List(Of Aufmaß) = GetAufmaßeArray()
        ' Keeps only the measurements numbered below i_aufmaß. This relies on GetAufmaßeArray
        ' putting number n at index n-1 with no gaps. With five measurements and i_aufmaß number
        ' 3, it removes three entries from index 2 and leaves numbers 1 and 2. In NeuesAufmaß the
        ' new measurement is already registered at this point and is cut off here like every later
        ' one.
        einzulesendeAufmaße.RemoveRange(i_aufmaß.GetAufmaßNummer - 1, einzulesendeAufmaße.Count - i_aufmaß.GetAufmaßNummer + 1)

        Dim vorigesAufmaßDatensammlung As AbstrakteDatensammlung = SammleDaten(m_aufmaßLayout, False, i_fehlerliste, Nothing, Nothing, False, einzulesendeAufmaße)

        Dim summiereRaumDekorierer As AbstrakteDatensammlung = New SummiereRaum(vorigesAufmaßDatensammlung)

        Dim SummiereBlattDekorierer As AbstrakteDatensammlung = New SummiereBlatt(summiereRaumDekorierer)

        Dim SummiereAufmassDekorierer As New SummiereAufmaß(SummiereBlattDekorierer)

        'Auswerten self
        SummiereAufmassDekorierer.Auswerten()

        'Ergebnisdaten von dekorierer holen
        Dim vorigeÜberträge As List(Of AuswertePosition) = SummiereAufmassDekorierer.GetDaten()
        'Überträge abfragen

        Dim ret As New Dictionary(Of String, Double)

        For Each posi As AuswertePosition In vorigeÜberträge
            ret.Add(posi.GetAttribut(Of AttributOrdnungszahlGAEB)().Wert, posi.GetAttribut(Of AttributMengeAufmaß).Wert)
        Next

        Return ret
    End Function

    Public Function SchließeDatei(ByRef i_wb As Workbook, Optional ByVal nurFürProjekt As Boolean = False) As Boolean
        Dim wbtyp As WorkbookTyp = GetWorkbookTyp(i_wb)
        Dim aufm As AufmaßOffen
        Dim aufmgeschlossen As AufmaßGeschlossen
        Select Case wbtyp
            Case WorkbookTyp.Aufmaß
                aufm = FindeAufmaßOffen(i_wb)
                If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen 
                    m_logger.SendeDebugNachricht("Projekt", "Aufmaß schließen: " & i_wb.Name & " in Liste vorhanden als Offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                Else    'Aufmaß ist nicht in der Liste eingetragen => Aufmaß kann geöffnet werden.
                    m_logger.SendeDebugNachricht("Projekt", "Aufmaß schließen: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
                End If

                ' The entry becomes an AufmaßGeschlossen under the same key before the workbook
                ' closes. Later events for that workbook then find no open measurement.
                aufmgeschlossen = Aufmaß.Offen2Geschlossen(aufm)
                m_aufmaße.Remove(i_wb.Name)
                m_aufmaße.Add(i_wb.Name, aufmgeschlossen)

                m_logger.SendeDebugNachricht("Projekt", "Aufmaß schließen: " & i_wb.Name & " wird geschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                ' With nurFürProjekt only the project state changes, and the workbook is left for
                ' the caller to close.
                If Not nurFürProjekt Then
                    aufm.Schließen()
                End If
            Case WorkbookTyp.LV
                m_logger.SendeDebugNachricht("Projekt", "LV schließen: " & i_wb.Name & " wird geschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                If Not nurFürProjekt Then
                    i_wb.Close(False)
                End If

                HandleLVSchließen()


            Case WorkbookTyp.RL
                m_logger.SendeDebugNachricht("Projekt", "RL schließen: " & i_wb.Name & " wird geschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                m_rl.Workbook = Nothing
                If Not nurFürProjekt Then
                    i_wb.Close(False)
                End If

                HandleRLSchließen()

            Case WorkbookTyp.Forecast
                m_logger.SendeDebugNachricht("Projekt", "Forecast schließen: " & i_wb.Name & " wird geschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                m_forecast.Workbook = Nothing
                If Not nurFürProjekt Then
                    i_wb.Close(False)
                End If

                HandleForecastSchließen()

        End Select
        m_frmAuswertung = Nothing
        'Prüfen ob Projekt abgeschlossen ist:

        m_logger.SendeDebugNachricht("Projekt", "Es sind noch " & AnzahlOffeneAufmaße() & ", Aufmaße, " & _
            CInt(Not m_rl.Workbook Is Nothing).ToString() & " RL und " & CInt(Not m_lv.Workbook Is Nothing).ToString() & " LV im Projekt offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        ' Returns True once no measurement is open and neither the LV nor the RL workbook is open.
        ' An open forecast does not count.
        If AnzahlOffeneAufmaße() = 0 AndAlso _
           m_lv.Workbook Is Nothing AndAlso m_rl.Workbook Is Nothing Then
            Return True
        Else
            m_logger.SendeDebugNachricht("Projekt", "Es sind noch " & AnzahlOffeneAufmaße() & ", Aufmaße, " & _
            CInt(Not m_rl.Workbook Is Nothing).ToString() & " RL und " & CInt(Not m_lv.Workbook Is Nothing).ToString() & " LV im Projekt offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Raumauswahl sucht in Target nach Zeile und Spalte des Raumnummernfeldes und Bezieht Gewählte
    ''' Raumnummer aus RaumNummer-Combobox. Wählt das passende Aufmaß anhand der Workbook-Metadaten aus
    ''' und Übergibt den Job an aufmass.Raumauswahl.
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <param name="i_sh"></param>
    ''' <param name="i_target"></param>
    ''' <remarks>sinnvoll währe diese methode als Pivat zu deklarieren und aus dem HandleRaumauswahl aufzurufen.</remarks>
    Public Sub Raumauswahl(ByRef i_wb As Workbook, ByRef i_sh As Worksheet, ByRef i_target As Range, ByRef i_raum As String)
        'Aufmaß suchen
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        Dim checkRaum As Raum = m_rl.StringToRaum(i_raum)
        'Neue Verfahrensweise zu finden der zelle mit dem Zugehörigen RaumKey
        If Not aufm Is Nothing Then   'Aufmaß konnte gefunden werden
            For Each cll As Range In i_target
                ' GetZelleFürKeyEintrag returns the row and column of the room number cell that
                ' belongs to cll. A row of 0 or less means cll lies outside such a block.
                Dim indexArray As Integer() = m_aufmaßLayout.GetZelleFürKeyEintrag(cll, AufmaßLayout.ZellArt.RaumNummer)
                'Prüfen ob eine Zelle gefunden wurde
                If indexArray(0) > 0 Then
                    Dim raumNummerCell As Range = i_sh.Cells(indexArray(0), indexArray(1))
                    aufm.FülleRaumfelder(i_sh, raumNummerCell, checkRaum)
                End If
            Next
            'entfehlermarkieren
            aufm.BlattfehlerMarkieren(i_sh)
        End If
        Return
    End Sub

    Public Sub KommentarEinfuegen(ByRef i_wb As Workbook, ByRef i_sh As Worksheet, ByRef i_target As Range)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then
            If aufm.Abgeschlossen Then
                m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Else
                For Each cll As Range In i_target
                    Dim zart As AufmaßLayout.ZellArt = m_aufmaßLayout.GetZellArt(cll)
                    'Einfügen für Zell Arten: Aufmaß Menge, Raum Nummer oder LV-Position
                    If zart = AufmaßLayout.ZellArt.AufmaßMenge OrElse zart = AufmaßLayout.ZellArt.RaumNummer OrElse zart = AufmaßLayout.ZellArt.LVPosition Then
                        aufm.KommentarEinfuegen(i_sh, cll)
                    End If
                Next
                'entfehlermarkieren
                aufm.BlattfehlerMarkieren(i_sh)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Die Methode Positionsauswahl berechnet den Index der Position anhand der GetPositionOZFormatiert
    ''' Methode indem der String an die Methode übergeben wird. Der Job wird zum Schluss aus an die Posi-
    ''' tionsfeld_lost_focus weitergegeben.
    ''' </summary>
    ''' <param name="i_wb">übergibt das Workbookelement um die Aufmaßnummer festzustellen</param>
    ''' <param name="i_sh">übergibt das Sheetelement um das postionsfeld zu bestimmen</param>
    ''' <param name="i_target"></param>
    ''' <param name="i_position"></param>
    ''' <remarks>Übergibt den POsitionsindex an das richtige Aufmaß weiter</remarks>
    Public Sub Positionsauswahl(ByRef i_wb As Workbook, ByRef i_sh As Worksheet, _
                        ByRef i_target As Range, ByRef i_position As String)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        Dim checkPosition As LVPosition = m_lv.StringToPosition(i_position, m_formatter)
        'Neue Verfahrensweise zu finden der zelle mit dem Zugehörigen PositionsKey

        If Not aufm Is Nothing Then   'Aufmaß konnte gefunden werden
            For Each cll As Range In i_target
                Dim indexArray As Integer() = m_aufmaßLayout.GetZelleFürKeyEintrag(cll, AufmaßLayout.ZellArt.LVPosition)
                'Prüfen ob eine Zelle gefunden wurde
                If indexArray(0) > 0 Then
                    Dim posiCell As Range = i_sh.Cells(indexArray(0), indexArray(1))
                    aufm.FülleLVPositionsfelder(i_sh, posiCell, checkPosition)
                End If
            Next
            'entfehlermarkieren
            aufm.BlattfehlerMarkieren(i_sh)
        End If

        Return
    End Sub

    ''' <summary>
    ''' Behandlungsroutine sucht nach dem i_wb am i_sh-Objekt und löst mit dem 
    ''' i_target-Objekt den weiterleitungsvorgang an das Aufmaßobjekt aus.
    ''' </summary>
    ''' <param name="i_wb">Objekt zum bestimmen von aufmaßnummer</param>
    ''' <param name="i_sh">Objekt für das bestimmen der Blattnummer</param>
    ''' <param name="i_target">Zelle für das bestimmen von Zellart</param>
    ''' <remarks></remarks>
    Public Function DateiSheetChange(ByRef i_wb As Workbook, _
                        ByVal i_sh As Worksheet, _
                         ByVal i_target As Range, _
                         ByVal i_many As Boolean) As Boolean

        Dim wbtyp As WorkbookTyp = GetWorkbookTyp(i_wb)
        Dim checkRaum As Raum
        Dim checkPosition As LVPosition
        Dim Position As String
        Dim aufm As AufmaßOffen
        Dim cellposi, cellzahl As Double
        Dim antwort As Nachrichtensteuerung.Antwort

        Select Case wbtyp
            Case WorkbookTyp.Aufmaß
                'Aufmaß raussuchen
                aufm = FindeAufmaßOffen(i_wb)
                If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen 
                    m_logger.SendeDebugNachricht("Projekt DateiSheetChange", "Zellart " & m_aufmaßLayout.GetZellArt(i_target).ToString(), Nachrichtensteuerung.NachrichtenStil.Hinweis)

                    'veränderteWerte in Datensammlung aktualisieren. Dirty-Flag auf Wahr setzen.
                    aufm.DIRTYFLAG = True

                    ' The dirty flag above is set for every change, including cells of kinds not
                    ' handled here.
                    Select Case m_aufmaßLayout.GetZellArt(i_target)

                        Case AufmaßLayout.ZellArt.LVPosition
                            Position = WorksheetFunktionen.GetCellValueAsString(i_sh, i_target.Row, i_target.Column)
                            If Position.Trim = "" Then
                                aufm.LöscheLVPositionsfelder(i_sh, i_target)
                                Return True
                            Else
                                ' With an empty LV every OZ is accepted unchecked. The same holds
                                ' for rooms with an empty room list below.
                                If m_lv.AnzahlPositionen = 0 Then Return True
                                Try
                                    checkPosition = m_lv.GetPositionOZFormatiert(Position, m_formatter)
                                Catch
                                    m_logger.SendeNutzerNachricht(Nachrichtensteuerung.FehlertextOZNichtInLV(Position), Nachrichtensteuerung.NachrichtenStil.Fehler)
                                    ' False is returned only after an error message: for an OZ not
                                    ' in the LV, a room not in the RL, or an invalid OZ format in
                                    ' the LV sheet.
                                    Return False
                                End Try
                                aufm.FülleLVPositionsfelder(i_sh, i_target, checkPosition)
                            End If

                        Case AufmaßLayout.ZellArt.RaumNummer
                            Dim raumnummer As String = WorksheetFunktionen.GetCellValueAsString(i_sh, i_target.Row, i_target.Column)
                            If raumnummer.Trim = "" Then Return True
                            If m_rl.AnzahlRäume = 0 Then Return True
                            Try
                                checkRaum = m_rl.GetRaumAusNummer(raumnummer)
                            Catch
                                'Meldung ausgeben und Exit
                                m_logger.SendeNutzerNachricht("Der eingetragene Raum ist unzulässig, da er nicht in der Raumliste enthalten ist!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                                Return False
                            End Try
                            'Aufmaß raussuchen und Komponenten ausfüllen
                            aufm.FülleRaumfelder(i_sh, i_target, checkRaum)

                        Case AufmaßLayout.ZellArt.AufmaßMenge

                            ' A cell that reads as empty is cleared to "".
                            If WorksheetFunktionen.GetCellValueAsString(i_sh, i_target.Row, i_target.Column) = "" Then
                                i_target.Value = ""
                            Else
                                ' Formulas are kept. A typed value is written back as the Double
                                ' that GetCellValueAsDouble returns for it.
                                If i_target.HasFormula Then
                                    Return True
                                Else
                                    i_target.Value = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, i_target.Column)
                                    Return True
                                End If
                            End If

                    End Select
                Else
                    'Meldung Aufmaß ist nicht in Liste
                    m_logger.SendeDebugNachricht("Projekt DateiSheetChange", _
                                                 i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", _
                                                 Nachrichtensteuerung.NachrichtenStil.Fehler)
                    Return True
                End If

            Case WorkbookTyp.LV
                Select Case i_target.Column
                    'Summenformel für preise eingeben
                    Case 1 'StrÖZ&Stichwort
                        ' A change spanning several cells in column 1 or 6 is stopped through
                        ' StopSheetChangeException. Columns 3 and 5 are recalculated per row.
                        If i_many Then Throw New GlobaleVariablen.StopSheetChangeException
                        Dim ozstring As String = WorksheetFunktionen.GetCellValueAsString(i_sh, i_target.Row, i_target.Column)
                        If ozstring.Trim = "" Then Return True
                        Try
                            ' This only validates the OZ format; the converted value is discarded.
                            m_formatter.Formatted2GAEB(ozstring, False)
                            Return True
                        Catch ex As OZFormatter.InvalidFormatException
                            m_logger.SendeNutzerNachricht(ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                            Return False
                        End Try
                    ' Column 6 is kept equal to column 3 times column 5; for example, 4 and 12.50
                    ' give 50.00. Changing column 3 or 5 corrects column 6 without asking.
                    Case 3, 5
                        cellposi = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, 5)
                        cellzahl = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, 3)
                        Dim cellpreis As Double = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, 6)
                        If cellposi * cellzahl <> cellpreis Then
                            'schreibe cellzahl * cellposi in cell preis
                            CType(i_sh.Cells(i_target.Row, 6), Range).Value = _
                                cellposi * cellzahl
                        End If

                        Return True
                    Case 6 'Gesamtpreis
                        If i_many Then Throw New GlobaleVariablen.StopSheetChangeException
                        cellposi = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, 5)
                        cellzahl = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, 3)
                        Dim cellpreis As Double = WorksheetFunktionen.GetCellValueAsDouble(i_sh, i_target.Row, 6)
                        ' A typed total that differs is corrected only if the user agrees.
                        ' Otherwise it stays as typed and True is still returned. The comparison
                        ' is exact on Double values.
                        If cellposi * cellzahl <> cellpreis Then
                            antwort = m_logger.ErwarteNutzerAntwort("Der eingegebene Gesamtpreis entspricht nicht dem Produkt aus " & _
                                "Anzahl und Einzelpreis! Soll die Eingabe auf " & _
                                (cellposi * cellzahl).ToString(Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString) & _
                                " korrigiert werden?", Nachrichtensteuerung.AntwortArt.JaNein)

                            If antwort = Nachrichtensteuerung.Antwort.Ja Then
                                CType(i_sh.Cells(i_target.Row, 6), Range).Value = _
                                    cellposi * cellzahl
                                Return True

                            Else
                                'Ihre Eingabe wurde nicht vollständig übernommen. 
                                'Bitte überprüfen Sie anschließend die eingegebene Position.
                                Return True
                            End If
                        Else
                            Return True
                        End If
                End Select

            ' Room list changes are accepted without checks.
            Case WorkbookTyp.RL


                Select Case i_target.Column
                    Case Else
                        Return True
                End Select

        End Select
        Return True
    End Function

    Public Function DateiSheetChangeLoeschen(ByRef i_wb As Workbook, _
                        ByVal i_sh As Worksheet, _
                         ByVal i_target As Range) As Boolean

        Dim wbtyp As WorkbookTyp = GetWorkbookTyp(i_wb)
        Dim aufm As AufmaßOffen



        Select Case wbtyp
            Case WorkbookTyp.Aufmaß
                'Aufmaß raussuchen
                aufm = FindeAufmaßOffen(i_wb)
                If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen 
                    m_logger.SendeDebugNachricht("Projekt DateiSheetChange", "Zellart " & m_aufmaßLayout.GetZellArt(i_target).ToString(), Nachrichtensteuerung.NachrichtenStil.Hinweis)

                    'veränderteWerte in Datensammlung aktualisieren. Dirty-Flag auf Wahr setzen.
                    aufm.DIRTYFLAG = True
                    'Das Löschen von LV-Positionen

                    For Each cll As Range In i_target.Cells
                        ' Only LV position cells clear their dependent fields. Comments are
                        ' removed from every cleared cell.
                        Select Case m_aufmaßLayout.GetZellArt(cll)
                            Case AufmaßLayout.ZellArt.LVPosition
                                aufm.LöscheLVPositionsfelder(i_sh, cll)
                        End Select
                        'Dieser Code entfernt das Kommentarfeld dass beim Einfügen einer Position als Kommentar erzeigt wurde.
                        If Not cll.Comment Is Nothing Then
                            i_sh.Unprotect()
                            cll.Comment.Delete()
                            i_sh.Protect()
                        End If
                    Next

                Else
                    ' Returns False only for a measurement workbook not registered as open. Other
                    ' workbook types always give True.
                    Return False
                End If

            Case Else
        End Select
        Return True

    End Function

    ''' <summary>
    ''' Speichert eine geöffnete Datei
    ''' </summary>
    ''' <param name="i_wb">Übergabeparameter zur Wkb-Zuordnung</param>
    ''' <param name="i_dateiname">neuer Dateiname</param>
    ''' <param name="i_wbTyp">Typ des speichernden Workbooks</param>
    ''' <remarks>wird aufgerufen von ctrsproj.Click</remarks>
    Public Sub SpeichereDateiUnter(ByRef i_wb As Workbook, ByRef i_dateiname As String, ByRef i_wbTyp As WorkbookTyp)
        m_logger.SendeDebugNachricht("Projekt", i_wbTyp.ToString & " speichern unter " & i_dateiname, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Select Case i_wbTyp
            Case WorkbookTyp.LV
                i_wb.SaveAs(i_dateiname)
                ' i_dateiname becomes Dateiname. The object is then reloaded through GetLVPfad,
                ' GetRLPfad or GetForecastPfad, which prefix Pfadname.
                m_lv.Dateiname = i_dateiname
                LVAktualisieren()
            Case WorkbookTyp.RL
                i_wb.SaveAs(i_dateiname)
                m_rl.Dateiname = i_dateiname
                RLAktualisieren()
            Case WorkbookTyp.Forecast
                i_wb.SaveAs(i_dateiname)
                m_forecast.Dateiname = i_dateiname
                ' Saving the forecast reloads the LV first, because the forecast is synchronised
                ' against it.
                LVAktualisieren()
                ForecastAktualisieren()
            Case WorkbookTyp.Aufmaß
                Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
                If Not aufm Is Nothing Then
                    ' The key is the file name, which SpeichernUnter changes. The entry is
                    ' therefore removed first and re-added under the new name.
                    m_aufmaße.Remove(aufm.GetDateiname)
                    aufm.SpeichernUnter(i_dateiname)
                    m_aufmaße.Add(aufm.GetDateiname, aufm)
                Else
                    m_logger.SendeDebugNachricht("Projekt", _
                                                 "Aufmaß speichern: " & i_wb.Name & _
                                                 " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", _
                                                  Nachrichtensteuerung.NachrichtenStil.Fehler)
                    Return
                End If
        End Select
        'Projektdatei serialisieren
        XMLSerialize(m_strProjektdatei)

        m_frmAuswertung = Nothing
    End Sub

    Public Sub SpeichereDatei(ByRef i_wb As Workbook, ByVal i_wbTyp As WorkbookTyp)

        m_logger.SendeDebugNachricht("Projekt", i_wbTyp.ToString & " speichern ", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Select Case i_wbTyp
            Case WorkbookTyp.LV
                LVAktualisieren()
                i_wb.Save()
            Case WorkbookTyp.RL
                RLAktualisieren()
                i_wb.Save()
            Case WorkbookTyp.Forecast
                'Forecast Aktualisieren
                LVAktualisieren()
                ForecastAktualisieren()
                i_wb.Save()
            Case WorkbookTyp.Aufmaß
                'Finde das richtige Aufmaß objekt
                Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
                If Not aufm Is Nothing Then
                    ' Subtotals are refreshed before the save. Sheet numbers of later measurements
                    ' are updated after it.
                    aufm.Zwischensumme(m_formatter, False)
                    aufm.Speichern()

                    AufmaßeBlattnummernAktualisieren(aufm)

                Else
                    m_logger.SendeDebugNachricht("Projekt", "Aufmaß speichern: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    Return
                End If

        End Select

        'Projektdatei serialisieren
        XMLSerialize(m_strProjektdatei)

        m_frmAuswertung = Nothing
    End Sub

    ''' <summary>
    ''' Blattnummern der folgenden Aufmaße aktualisieren
    ''' </summary>
    ''' <param name="i_aufmaß">Ausgangsaufmaß</param>
    ''' <remarks></remarks>
    Private Sub AufmaßeBlattnummernAktualisieren(ByRef i_aufmaß As AufmaßOffen)
        ' This runs only when BLATTFLAG marks a change in sheets; the flag is cleared at the end.
        If i_aufmaß.BLATTFLAG Then
            m_logger.AktualisiereBerechnungsStatus("Aufmaßblätter werden nummeriert")
            'Nur wenn Neue Blätter im Aufmaß Aktualisieren.
            'Prüfen ob es neue Blätter gegeben hat.
            Dim aufmaßObjektInfoArray(m_aufmaße.Count - i_aufmaß.GetAufmaßNummer - 1) As Aufmaß
            For Each aufmaß As Aufmaß In m_aufmaße.Values
                If aufmaß.GetAufmaßNummer > i_aufmaß.GetAufmaßNummer Then
                    aufmaßObjektInfoArray( _
                        aufmaß.GetAufmaßNummer - i_aufmaß.GetAufmaßNummer - 1) = aufmaß
                End If
            Next
            'Die nächste Blattnummer berechnen
            Dim neueBlatnummer As Integer = i_aufmaß.GetStartBlattAusWorkbook + i_aufmaß.GetBlattZahl
            Dim aufm As AufmaßOffen
            Dim aufmg As AufmaßGeschlossen

            GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = False

            For i As Integer = 0 To aufmaßObjektInfoArray.GetUpperBound(0)
                If TypeOf aufmaßObjektInfoArray(i) Is AufmaßOffen Then
                    aufm = CType(aufmaßObjektInfoArray(i), AufmaßOffen)
                    'nummerieren
                    aufm.BlaetterNummerieren(neueBlatnummer)
                    neueBlatnummer = neueBlatnummer + aufm.GetBlattZahl

                ElseIf TypeOf aufmaßObjektInfoArray(i) Is AufmaßGeschlossen Then
                    'Workbook öffnen
                    aufmg = CType(aufmaßObjektInfoArray(i), AufmaßGeschlossen)
                    ' Workbooks.Open makes the opened file the ActiveWorkbook. The numbering, the
                    ' sheet count and the close below reach it only through ActiveWorkbook.
                    Try
                        'Workbook wieder öffnen
                        GlobaleVariablen.g_ExcelApplication.Workbooks.Open( _
                            Pfadname & "\" & aufmg.GetDateiname)

                        'Workbook nummerieren
                        AufmaßOffen.BlaetterNummerieren(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, neueBlatnummer)
                        ' A closed measurement advances the counter by every sheet of its
                        ' workbook, not by GetBlattZahl. If opening or numbering fails, the catch
                        ' only logs and the counter does not move, so the following measurements
                        ' continue from the same number.
                        neueBlatnummer += GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Sheets.Count

                        'Schließen
                        GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Close(True)
                    Catch
                        m_logger.SendeDebugNachricht("AufmaßeBlattnummernAktualisieren", _
                                                     "Fehler bei geschlossenem Aufmaß öffnen und nummerieren " & i.ToString(), _
                                                     Nachrichtensteuerung.NachrichtenStil.Fehler)
                    End Try
                End If
            Next
            GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = True
            i_aufmaß.BLATTFLAG = False

        End If
    End Sub

    Public Sub XMLSerialize(ByVal i_dateiname As String)
        ' StreamWriter truncates the file on creation. A .bak copy is therefore made first and
        ' copied back if serialisation fails.
        If IO.File.Exists(i_dateiname) Then
            IO.File.Copy(i_dateiname, i_dateiname & ".bak", True)
        End If

        ' Me.GetType is Projekt, so WriteXml above defines the file format.
        Dim Serializer As New XmlSerializer(Me.GetType)

        Dim FileWrite As New Global.System.IO.StreamWriter(i_dateiname)
        Try
            Serializer.Serialize(FileWrite, Me)
            FileWrite.Flush()
            FileWrite.Close()
        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Beim Speichern des Projekts ist folgender Fehler aufgetreten: " & ex.Message() & "!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Try
                FileWrite.Close()
            Catch
            End Try
            If IO.File.Exists(i_dateiname & ".bak") Then
                IO.File.Copy(i_dateiname & ".bak", i_dateiname, True)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Importiert Aufmaßseiten aus geschlossenen Aufmaßdateien über aufmass.import
    ''' </summary>
    ''' <param name="i_dateien"></param>
    ''' <remarks></remarks>
    Public Sub ImportiereAufmaße(ByVal i_dateien As String(), ByRef i_wb As Workbook, ByVal i_stromkreisimport As Boolean)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        Dim aktuellesWb As Workbook = Nothing

        If aufm Is Nothing Then
            m_logger.SendeDebugNachricht("Projekt", "ImportiereAufmaße: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Projekt, Importiere Aufmaße: " + i_wb.Name + " nicht in Liste vorhanden oder vorhanden als geschlossen.")
        End If

        If aufm.Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return
        End If

        m_logger.SendeDebugNachricht("Projekt", "ImportiereAufmaße: " & i_wb.Name & " in Liste vorhanden als Offen!", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        'Sachen aus den aufmaßobjekten einlesen
        Dim vorherigesWb As Workbook

        Dim Stopuhr As New Stopwatch()
        Stopuhr.Start()
        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = False


        ' The first file goes into i_wb. Each further file gets its own new measurement.
        For i As Integer = 0 To i_dateien.GetUpperBound(0)
            'neues Aufmaß öffnen und das aktuelle Workbook aktualisieren
            If i > 0 Then
                vorherigesWb = aktuellesWb
                SpeichereDatei(vorherigesWb, WorkbookTyp.Aufmaß)
                ' NeuesAufmaß replaces aktuellesWb through ByRef. The previous workbook is saved
                ' before and closed only after, so it is still registered as open while the new
                ' measurement collects carried-over totals, if those are enabled.
                aufm = NeuesAufmaß(aktuellesWb)
                SchließeDatei(vorherigesWb, False)
            Else
                aktuellesWb = i_wb
            End If

            'Arbeitsmappe öffnen
            Dim importWb As Workbook
            m_logger.AktualisiereBerechnungsStatus("Aufmaß " & (i + 1).ToString & " von " & i_dateien.Length.ToString & " wird importiert")
            ' The source is opened read-only and closed below without saving.
            importWb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(i_dateien(i), , True)
            m_logger.SendeDebugNachricht("Projekt", "ImportiereAufmaß: " & importWb.Name, Nachrichtensteuerung.NachrichtenStil.Hinweis)
            aufm.ImportiereAufmaß(importWb, i_stromkreisimport)
            ' aktuellesWb is refreshed from aufm after each import. That workbook is what the next
            ' round saves and closes and what is saved at the end.
            aktuellesWb = aufm.GetWorkbook()

            'AufmaßWorkbook schließen
            importWb.Close(False)
        Next

        'speichern
        SpeichereDatei(aktuellesWb, WorkbookTyp.Aufmaß)

        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = True

        Stopuhr.Stop()
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht(Stopuhr.ElapsedMilliseconds.ToString, "Time Import alt:", Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

    Public Sub Zwischensumme(ByVal i_wb As Workbook)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then
            aufm.Zwischensumme(Me.m_formatter, True)
        End If
    End Sub

    Public Sub LVImportierenGAEB(ByVal i_wb As Workbook, ByVal i_datei As String)
        Dim lv_wb As Workbook
        Dim neu As Boolean = False

        'alten Dateinamen speichern
        Dim altName As String = m_lv.Dateiname
        Dim altWb As Workbook = m_lv.Workbook

        'LV aus i_datei einlesen
        m_logger.AktualisiereBerechnungsStatus("LV wird importiert")
        ' The LV is read into the existing object; its name and workbook reference are restored
        ' afterwards.
        LVFabrik.LVEinlesen(m_lv, i_datei, m_formatter)
        'und alten namen wieder zuweisen
        m_lv.Dateiname = altName
        m_lv.Workbook = altWb

        'In i_wb oder neue LV-Datei drucken
        If GetWorkbookTyp(i_wb) = WorkbookTyp.LV Then
            Me.m_lv.PrintToWorksheet(i_wb.Sheets(1), m_formatter, 1)
            i_wb.Save()
        Else
            Try
                ' Workbooks(name) throws when the LV file is not open. It is then opened, printed,
                ' saved and closed again, while an already open one is only saved.
                lv_wb = GlobaleVariablen.g_ExcelApplication.Workbooks(GetLVName)
            Catch ex As Exception
                lv_wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(GetLVPfad())
                neu = True
            End Try
            Me.m_lv.PrintToWorksheet(lv_wb.Sheets(1), m_formatter, 1)
            If neu Then lv_wb.Close(True) Else lv_wb.Save()
        End If

        ' LVAktualisieren reads the printed file back, so the LV object matches what the sheet
        ' holds.
        LVAktualisieren()
        'ProjektXML
        XMLSerialize(m_strProjektdatei)
    End Sub

    Public Sub LVImportierenText(ByVal i_wb As Workbook, ByVal i_datei As String)
        Dim lv_wb As Workbook
        Dim neu As Boolean = False

        'alten Namen der LV-Datei speichern
        Dim liste As List(Of String) = New List(Of String)
        Dim altName As String = m_lv.Dateiname
        Dim altWb As Workbook = m_lv.Workbook

        'Nach Einlesen muss nachher das Workbook geöffnet oder aktiviert sein und gespeichert werden.

        'LV aus i_datei einlesen
        m_logger.AktualisiereBerechnungsStatus("LV wird importiert")

        'In i_wb oder neue LV-Datei drucken
        If GetWorkbookTyp(i_wb) = WorkbookTyp.LV Then
            ' The text reader also gets the LV sheet. Name and workbook reference are restored
            ' only after printing.
            LVFabrik.LVEinlesenText(m_lv, i_wb.Sheets(1), i_datei, m_formatter, liste)
            Me.m_lv.PrintToWorksheet(i_wb.Sheets(1), m_formatter, 1)
            i_wb.Save()
        Else
            Try
                lv_wb = GlobaleVariablen.g_ExcelApplication.Workbooks(GetLVName)
            Catch ex As Exception
                lv_wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(GetLVPfad())
                neu = True
            End Try

            LVFabrik.LVEinlesenText(m_lv, lv_wb.Sheets(1), i_datei, m_formatter, liste)

            Me.m_lv.PrintToWorksheet(lv_wb.Sheets(1), m_formatter, 1)
            If neu Then lv_wb.Close(True) Else lv_wb.Save()
        End If

        'Namen wieder zurückweisen.
        m_lv.Dateiname = altName
        m_lv.Workbook = altWb

        If liste.Count > 0 Then
            Nachrichtensteuerung.GetInstance.SendeNutzerFehlerlisteNachricht("Folgende LV-Positionen konnten nicht importiert werden! Eventuell müssen Sie das OZ-Format ändern und den Import wiederholen. ", liste, Nothing)
        End If

    End Sub

    Public Sub DAImportieren(ByVal i_wb As Workbook, ByVal i_datei As String)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            If aufm.Abgeschlossen Then
                m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Else
                Dim importierer As DA11Importeur
                Dim ds As AbstrakteDatensammlung
                Dim dekorierer As AbstrakteDatensammlung
                Dim fehlerListe As List(Of String)
                Dim fehlerzeilenNummer As Integer

                fehlerListe = New List(Of String)
                importierer = New DA11Importeur(i_datei)
                ds = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)
                m_logger.AktualisiereBerechnungsStatus("Lese Datei ein")
                fehlerzeilenNummer = importierer.Importiere(ds, fehlerListe)

                'fehlerbehandelung, exit bei -1
                If fehlerzeilenNummer <> -1 Then
                    If fehlerzeilenNummer = 0 Then
                        m_logger.SendeNutzerNachricht("Es konnten keine Daten importiert werden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                        If fehlerListe.Count > 0 Then
                            m_logger.SendeNutzerFehlerlisteNachricht("Folgende Zeilen der Datei konnten nicht importiert werden:", fehlerListe, Nothing)
                        End If
                    Else
                        'Auswertung der Daten
                        dekorierer = New LVRLDekorierer(ds)
                        dekorierer.Auswerten()

                        m_logger.AktualisiereBerechnungsStatus("Schreibe Daten in Aufmaßblätter")
                        aufm.ImportiereDaten(ds)

                        If fehlerListe.Count > 0 Then
                            m_logger.SendeNutzerFehlerlisteNachricht("Folgende Zeilen der Datei konnten nicht importiert werden:", fehlerListe, Nothing)
                        End If
                        PrüfePositionen()
                        PrüfeRäume()
                        'Überträge aktualisieren
                        Zwischensumme(i_wb)
                    End If
                End If
            End If
        End If
        Return
    End Sub

    ''' <summary>
    ''' Druckvorschau
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub AufmaßDruckvorschau(ByVal i_wb As Workbook)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            aufm.Druckvorschau(m_formatter)
            Return
        End If

        'Nur geöffnetes AufmaßOffen kann gedruckt werden
        Return
    End Sub

    ''' <summary>
    ''' Formaterauswahl
    ''' </summary>
    ''' <param name="frmOptionenForm"></param>
    ''' <remarks></remarks>
    Public Sub ÄndereFormatter(ByVal frmOptionenForm As frmOptions)


        Dim tmpForm As OZFormatter = Nothing

        ' Formatter aus Einstellungen je nach Norm anlegen und alle Eigenschaften übernehmen

        Select Case frmOptionenForm.cbxNorm.SelectedIndex
            Case 0
                tmpForm = New OZFormatter90(frmOptionenForm)
            Case 1
                tmpForm = New OZFormatter2000(frmOptionenForm)
            Case 2
                tmpForm = New OZFormatter2000XML(frmOptionenForm)
        End Select

        ' A formatter with the same mask is taken without asking. Otherwise it is taken unless the
        ' user answers Nein. OrElse keeps the question from appearing when the masks match.
        If tmpForm.GetMaskStringFormat = m_formatter.GetMaskStringFormat OrElse
            m_logger.ErwarteNutzerAntwort("Das gewählte OZ-Format ist nicht mit dem alten OZ-Format des Projekts kompatibel. " & _
                "Wenn die Änderung des Formats durchgeführt wird, können Positionen in den bestehenden Aufmaßen ungültig werden. " & _
                "Soll das OZ-Format trotzdem geändert werden?", Nachrichtensteuerung.AntwortArt.JaNein) <> Nachrichtensteuerung.Antwort.Nein Then

            m_formatter = tmpForm
            ' LVAktualisieren rereads the LV file with the new formatter and checks all open
            ' measurements against it.
            LVAktualisieren()

        End If

    End Sub


    ''' <summary>
    ''' Gibt m_aufmassliste als Array zurück.
    ''' Diese Funktion wird häufig benötigt, und wird an verschiedene andere Funktionen durchgereicht
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAufmaßeArray() As List(Of Aufmaß)
        ' Returns a new list, so callers may remove entries without touching m_aufmaße.
        Dim ret As New List(Of Aufmaß)

        For Each aufm As Aufmaß In m_aufmaße.Values
            ret.Add(aufm)
        Next

        ' Sorted with the default comparison of Aufmaß. SammleÜberträge relies on this placing
        ' number n at index n-1.
        ret.Sort()

        Return ret
    End Function

    ''' <summary>
    ''' Import der Raumliste aus einer Tabelle
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <param name="i_datei"></param>
    ''' <remarks></remarks>
    Public Sub RLImportieren(ByVal i_wb As Workbook, ByVal i_datei As String)
        Dim Antwort As Nachrichtensteuerung.Antwort
        Dim rl_wb As Workbook
        Dim neu As Boolean = False
        'fehlerliste importieren

        Dim importliste As List(Of String) = New List(Of String)
        Dim mitÜberschrift As Boolean

        ' The overwrite question comes only when rooms already exist. A Nein ends without any
        ' change.
        If m_rl.AnzahlRäume > 0 Then
            Antwort = m_logger.ErwarteNutzerAntwort("Es ist bereits eine Raumliste vorhanden. " & _
            "Soll die Raumliste überschrieben werden?", Nachrichtensteuerung.AntwortArt.JaNein)
            If Antwort = Nachrichtensteuerung.Antwort.Nein Then
                Exit Sub
            End If
        End If

        Antwort = m_logger.ErwarteNutzerAntwort("Enthält die zu importierende Datei Spaltenüberschriften?", _
                                                    Nachrichtensteuerung.AntwortArt.JaNein)

        If Antwort = Nachrichtensteuerung.Antwort.Ja Then
            mitÜberschrift = True
        Else
            mitÜberschrift = False
        End If

        m_logger.AktualisiereBerechnungsStatus("Raumliste wird importiert")

        'alten Namen der Raumliste.xls-Datei speichern

        Dim altName As String = m_rl.Dateiname
        Dim altWb As Workbook = m_rl.Workbook

        'RL aus i_datei einlesen
        m_rl = RL.RLEinlesen(i_datei, "", mitÜberschrift, importliste)

        If importliste.Count > 0 Then
            m_logger.SendeNutzerFehlerlisteNachricht("Folgende Räume konnten nicht importiert werden:", importliste, Nothing)
        End If

        'alten Namen zurückweisen
        m_rl.Dateiname = altName
        m_rl.Workbook = altWb

        'In i_wb oder neue Raumliste_Datei drucken
        If GetWorkbookTyp(i_wb) = WorkbookTyp.RL Then
            Me.m_rl.PrintToWorksheet(i_wb.Sheets(1))
            i_wb.Save()
        Else
            Try
                rl_wb = GlobaleVariablen.g_ExcelApplication.Workbooks(GetRLName)
            Catch ex As Exception
                rl_wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(GetRLPfad())
                neu = True
            End Try


            Me.m_rl.PrintToWorksheet(rl_wb.Sheets(1))
            If neu Then rl_wb.Close(True) Else rl_wb.Save()
        End If

    End Sub

    ''' <summary>
    ''' DateiÖffnen Behandlungsroutine für das sofortige Laden der LV nach manueller Öffnung von LV_Xyz.xls.
    ''' </summary>
    ''' <param name="i_wb">Geöffnetes LV-Workbook</param>
    ''' <remarks></remarks>
    Public Sub HandleLVÖffnen(ByVal i_wb As Workbook)
        m_lv.Workbook = i_wb
    End Sub

    ''' <summary>
    ''' Dateischließen Behandlungsroutine um nach manueller Schließung von LV_Xyz.xls gerecht zu werden.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub HandleLVSchließen()
        m_lv.Workbook = Nothing
    End Sub

    ''' <summary>
    ''' DateiÖffnen Behandlungsroutine für die Forecast-Datei.
    ''' </summary>
    ''' <param name="i_wb">Geöffnetes Forecast-Workbook</param>
    ''' <remarks></remarks>
    Public Sub HandleForecastÖffnen(ByVal i_wb As Workbook)
        m_forecast.Workbook = i_wb
    End Sub
    '''<summary>
    ''' wie lv
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub HandleRLÖffnen(ByVal i_wb As Workbook)
        m_rl.Workbook = i_wb
    End Sub

    ''' <summary>
    ''' Schließen Behandlungsroutine für die Forecast-Datei
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub HandleForecastSchließen()
        m_forecast.Workbook = Nothing
    End Sub

    '''<summary>
    ''' wie Lv
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub HandleRLSchließen()
        m_rl.Workbook = Nothing
    End Sub

    ''' <summary>
    ''' AM-Anzeigen Makro
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AMAnzeigen()

        Dim bolEvents As Boolean

        With GlobaleVariablen.g_ExcelApplication
            bolEvents = .EnableEvents
            ' Events are switched on so that the add-in's open and activate handlers run for this
            ' workbook. The previous state is restored afterwards.
            .EnableEvents = True
            Try
                ' Workbooks.Item throws when the file is not open, and also for the empty name
                ' held before any measurement workbook was left.
                CType(.Workbooks.Item(m_letztesAufmaßWbName), _Workbook).Activate()

            Catch ex As Exception

                If m_letztesAufmaßWbName = "" Then
                    m_logger.SendeNutzerNachricht("Es ist noch kein Aufmaß zum Projekt geöffnet!", Nachrichtensteuerung.NachrichtenStil.Warnung)
                Else
                    Try
                        .Workbooks.Open(Pfadname & "\" & m_letztesAufmaßWbName)
                    Catch ex1 As Exception
                        m_logger.SendeNutzerNachricht("Die Datei " & Pfadname & "\" & m_letztesAufmaßWbName & " kann nicht geöffnet werden!", Nachrichtensteuerung.NachrichtenStil.Warnung)
                    End Try
                End If
            End Try

            .EnableEvents = bolEvents
        End With
        Return

    End Sub

    ''' <summary>
    ''' LV-Anzeigen Makro (nicht anpassbar)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LVAnzeigen()

        Dim bolEvents As Boolean

        With GlobaleVariablen.g_ExcelApplication
            bolEvents = .EnableEvents
            .EnableEvents = True
            If m_lv.IstOffen Then
                CType(m_lv.Workbook, _Workbook).Activate()
            Else
                ' After opening, the LV number formats are applied.
                .Workbooks.Open(GetLVPfad)
                m_lv.ZahlenFormatieren()
            End If

            .EnableEvents = bolEvents
        End With
        Return
    End Sub

    ''' <summary>
    ''' Gibt True zurück, wenn LV offen ist
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LVOffen() As Boolean
        Return m_lv.IstOffen()
    End Function

    Public Function RLOffen() As Boolean
        Return m_rl.IstOffen()
    End Function

    Public Function ForecastOffen() As Boolean
        If m_forecast Is Nothing Then
            Return False
        Else
            Return m_forecast.IstOffen()
        End If
    End Function

    Public Sub ImportiereAufmaßBlätter(ByRef i_wb As Workbook, ByRef i_importWorkbook As Workbook)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen 
            If aufm.Abgeschlossen Then
                m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Else
                Dim sheetNames As List(Of String)
                sheetNames = New List(Of String)

                For Each sh As Worksheet In i_importWorkbook.Sheets
                    sheetNames.Add(sh.Name)
                Next


                ' The selection indices are 0-based while Sheets is 1-based, hence i + 1 below.
                Dim Auswahl As List(Of Integer) = m_logger.ErhalteNutzerMehrfachAuswahl("Zu importierende Blätter auswählen:", sheetNames, True)


                If Not Auswahl Is Nothing Then
                    'LayoutList holen
                    Dim layoutList As New List(Of String)
                    Dim c As Integer = 0
                    Dim defaultIndex As Integer = 0
                    Dim x As Integer
                    Dim sourceLayout As AufmaßLayout
                    Dim tmpStr As String

                    ' The list offers the target's own layout plus every template layout
                    ' compatible with it. defaultIndex is the position of the target's own layout
                    ' in that list.
                    For Each datei As String In WorksheetFunktionen.GetFiles( _
                            GlobaleVariablen.g_ExcelApplication.GetVorlagenPfad, ".xml")

                        'Deserialisieren 
                        sourceLayout = AufmaßLayout.XMLDeserialize(datei)

                        'Namen extrahieren
                        tmpStr = WorksheetFunktionen.EntferneDateiEndung(WorksheetFunktionen.ExtrahiereDateiName(datei))

                        'Checken ob er dem Aufmaßlayout von aufm entspricht
                        If tmpStr = aufm.GetLayout.Vorlage Then
                            layoutList.Add("wie Zielaufmaß (" & tmpStr & ")")
                            'Markieren als Default
                            defaultIndex = c
                            'Counter um eins erhöhen
                            c += 1
                        ElseIf aufm.GetLayout.KompatibelZuLayout(sourceLayout) Then
                            'Wenn das andere Layout kompatibel zum Layout ist
                            'in die layoutlist hinzufügen
                            layoutList.Add(tmpStr)
                            'Counter um eins erhöhen
                            c += 1
                        End If
                    Next

                    'Das layout auswählen lassen anhand von layoutlist
                    x = m_logger.ErhalteNutzerAuswahl("Welches Layout haben die zu importierenden Blätter?", _
                                layoutList, defaultIndex)


                    'Import muss nun erfolgen gemäß Layout, Auswahl und i_wb
                    If x <> -1 Then
                        'von x und defaultindex layout festlegen
                        If x = defaultIndex Then
                            ' The default entry is shown with a prefix and cannot serve as a file
                            ' name, so the target's layout object is taken instead.
                            sourceLayout = aufm.GetLayout
                        Else
                            ' Other entries are bare template names, giving name plus .xml in the
                            ' template folder.
                            sourceLayout = AufmaßLayout.XMLDeserialize( _
                                GlobaleVariablen.g_ExcelApplication.GetVorlagenPfad & layoutList(x) & ".xml")
                        End If


                        ' A failure stops the remaining sheets but keeps those already imported.
                        ' The checks and carried-over totals below still run.
                        Try
                            For Each i As Integer In Auswahl
                                aufm.ImportiereAufmaßBlatt( _
                                    i_importWorkbook.Sheets(i + 1), _
                                    sourceLayout)
                            Next
                        Catch ex As Exception
                            m_logger.SendeDebugException(ex)
                            m_logger.SendeNutzerNachricht("Der Import ist möglicherweise unvollständig. Fehler: " & _
                                ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                        End Try


                        'PrüfePositionen und PrüfeRäume:
                        Dim unzulässigeRäume As New List(Of String)
                        aufm.PrüfeRäume(m_rl, unzulässigeRäume)
                        aufm.PrüfePositionen(m_formatter, m_lv, unzulässigeRäume)
                        If unzulässigeRäume.Count > 0 Then
                            m_logger.SendeNutzerFehlerlisteNachricht("Folgende Räume und Positionen im Aufmaß sind unzulässig:", unzulässigeRäume, Nothing)
                        End If

                        If Benutzereinstellungen.GetInstance().ÜbertragsVersion AndAlso _
                        m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.Übertrag).StartSpalte > 0 AndAlso _
                        m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.Übertrag).StartZeile > 0 Then
                            aufm.SetzeÜberträge(m_formatter)
                        End If
                    End If

                End If
            End If
        Else    'Aufmaß ist nicht in der Liste eingetragen => Aufmaß kann geöffnet werden.
            m_logger.SendeDebugNachricht("Projekt", "ImportiereAufmaßBlätter: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Das Aufmaß ist nicht im Projekt vorhanden oder geschlossen.")
        End If
        Return

    End Sub

    Public Sub ForecastAnzeigen()
        If m_forecast Is Nothing Then
            m_logger.SendeNutzerNachricht("Zu diesem Projekt gibt es keinen Forecast.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If
        Dim bolEvents As Boolean
        With GlobaleVariablen.g_ExcelApplication
            bolEvents = .EnableEvents
            .EnableEvents = True
            If m_forecast.IstOffen Then
                CType(m_forecast.Workbook, _Workbook).Activate()
            Else
                .Workbooks.Open(GetForecastPfad)
            End If

            .EnableEvents = bolEvents
        End With
        Return
    End Sub

    Public Sub RLAnzeigen()
        Dim bolEvents As Boolean
        With GlobaleVariablen.g_ExcelApplication
            bolEvents = .EnableEvents
            .EnableEvents = True
            If m_rl.IstOffen() Then
                CType(m_rl.Workbook, _Workbook).Activate()

            Else
                .Workbooks.Open(GetRLPfad)

            End If
            .EnableEvents = bolEvents
        End With
        Return
    End Sub

    ''' <summary>
    ''' Exports a Csv-File, using aufmass.export.datensammlung
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub ExportiereDA11(ByRef i_wb As Workbook, ByVal i_dateiname As String, ByVal i_mitraum As Boolean, ByVal i_2009 As Boolean, ByVal i_nullen As Boolean, ByVal i_kommentar As Boolean, ByVal i_formeln As Boolean)
        '1. Exportdatei füllen --- in Punkt 2 enthalten
        '2. Datei exportieren
        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird exportiert")
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            Dim ds As AbstrakteDatensammlung
            Dim dekorierer As AbstrakteDatensammlung

            'Daten sammeln
            ds = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)
            Dim fehlerListe As New List(Of String)
            ' Only the open measurement in i_wb is collected; other measurements are not read.
            aufm.DatenSammeln(ds, m_formatter, fehlerListe, Nothing, Nothing, False, i_nullen, i_formeln, i_kommentar)
            'Dekorierer
            If i_mitraum Then
                dekorierer = New LVRLDekorierer(ds)
            Else
                dekorierer = New LVRLDekorierer(New SummiereRaum(ds))
            End If
            dekorierer.Auswerten()

            m_logger.AktualisiereBerechnungsStatus("DA11 Datei wird erzeugt")
            'eigentlicher Export
            Call New DA11Exporteur(i_dateiname, m_formatter, BV1 & ", " & BV2, m_aufmaßLayout, i_2009, i_kommentar).Exportiere(dekorierer, fehlerListe)
            'fehlerbehandlung
            If fehlerListe.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht oder nur unvollständig exportiert werden:", fehlerListe, Nothing)
            End If

            If Benutzereinstellungen.GetInstance().KommentareSiemens Then
                ' The protocol is offered only with the Rabatt/Forecast setting on and room detail
                ' exported.
                If i_mitraum Then
                    If Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort( _
                    "Der DA11-Export ist abgeschlossen!" & vbCrLf & vbCrLf & _
                    "Soll das Aufmaßprotokoll zur DA11-Datei erstellt werden? " & _
                    "Falls Ja, wählen Sie bitte im nächsten Schritt " & _
                    "die LV-GAEB-Datei zum Einlesen der LV-Bezeichnung aus.", _
                    Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Ja Then
                        AufmaßprotokollErstellen(aufm, dekorierer)
                    End If
                End If
            End If

        Else    'Aufmaß ist nicht in der Liste eingetragen
            m_logger.SendeDebugNachricht("Projekt", "ExportiereDA11: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
    End Sub

    Public Sub AufmaßprotokollErstellen(ByRef i_aufmaß As AufmaßOffen, ByRef i_dsExport As AbstrakteDatensammlung)
        Dim openLV As New OpenFileDialog
        openLV.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
        openLV.Filter = "GAEB81/83/86-Dateien (*.D81;*.D83;*.D86;*.P81;*.P83;*.P86;*.X81;*.X83;*.X86)| *.D81;*.D83;*.D86;*.P81;*.P83;*.P86;*.X81;*.X83;*.X86| Alle Dateien (*.*)|*.*"
        openLV.FilterIndex = 1
        openLV.Title = "LV-Datei zum Einlesen der LV-Bezeichnung wählen"
        If openLV.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If

        GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
        m_logger.AktualisiereBerechnungsStatus("Aufmaßprotokoll wird erstellt")

        Dim lvBez As String = ""
        Dim vgString As String = ""
        ' A failed read of the LV description only shows a message. The protocol is still created,
        ' with empty texts.
        Try
            LVFabrik.LVBezeichnungEinlesen(openLV.FileName, lvBez, vgString)
        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Fehler beim Einlesen der Bezeichnung aus der LV-Datei: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try

        ' Sheets are deleted from the last down to 2 so the remaining indexes stay valid; exactly
        ' one sheet is left.
        Dim wbProtokoll As Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Add()

        'Prüfung dass Protokoll genau eine Worksheet hat.
        For x As Integer = wbProtokoll.Sheets.Count To 2 Step -1
            CType(wbProtokoll.Sheets(x), Worksheet).Delete()
        Next

        Dim Wsh As Worksheet = CType(wbProtokoll.Sheets(1), Worksheet)
        Dim ausw As Auswertung = New AuswertungAufmaßProtokoll()

        With Wsh
            .DisplayPageBreaks = False
            .ResetAllPageBreaks()
            .Name = "Aufmaßprotokoll Nr. " & i_aufmaß.GetAufmaßNummer.ToString
        End With

        'Methode, die ein Arbeitsblatt füllt
        ausw.PrintToWorksheet(i_dsExport, Wsh, i_aufmaß.GetAufmaßNummer.ToString & vbCrLf & vgString, i_aufmaß.GetAufmaßDatum, Me)

        With Wsh
            .DisplayPageBreaks = True
        End With

    End Sub

    ''' <summary>
    ''' Exports a Csv-File, using aufmass.export.datensammlung
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub ExportiereDA11S(ByRef i_wb As Workbook, ByVal i_dateiname As String, ByVal i_2009 As Boolean, ByVal i_nullen As Boolean)
        '1. Exportdatei füllen --- in Punkt 2 enthalten
        '2. Datei exportieren
        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird exportiert")
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            Dim ds As AbstrakteDatensammlung
            Dim dekorierer As AbstrakteDatensammlung

            'Daten sammeln
            ds = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)

            Dim fehlerListe As New List(Of String)
            ' DA11S always collects formulas and never comments, whatever the caller chose.
            aufm.DatenSammeln(ds, m_formatter, fehlerListe, Nothing, Nothing, False, i_nullen, True, False)
            'Dekorierer
            dekorierer = New LVRLDekorierer(ds)

            dekorierer.Auswerten()

            m_logger.AktualisiereBerechnungsStatus("DA11S Datei wird erzeugt")
            'eigentlicher Export
            Call New DA11SExporteur(i_dateiname, m_formatter, BV1 & ", " & BV2, m_aufmaßLayout, i_2009).Exportiere(dekorierer, fehlerListe)
            'fehlerbehandlung
            If fehlerListe.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht oder nur unvollständig exportiert werden:", fehlerListe, Nothing)
            End If

        Else    'Aufmaß ist nicht in der Liste eingetragen
            m_logger.SendeDebugNachricht("Projekt", "ExportiereDA11S: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
    End Sub

    ''' <summary>
    ''' Exportiert eine DA11 Datei für kostenlose Aufträge (Excel Import/Export)
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub ExportiereDA11E(ByRef i_wb As Workbook, ByVal i_dateiname As String, ByVal i_mitraum As Boolean, ByVal i_2009 As Boolean, ByVal i_nullen As Boolean, ByVal i_kommentar As Boolean)
        '1. Exportdatei füllen --- in Punkt 2 enthalten
        '2. Datei exportieren
        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird exportiert")
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            Dim ds As AbstrakteDatensammlung
            Dim dekorierer As AbstrakteDatensammlung

            'Daten sammeln
            ds = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)

            Dim fehlerListe As New List(Of String)
            aufm.DatenSammeln(ds, m_formatter, fehlerListe, Nothing, Nothing, False, i_nullen, False, i_kommentar)

            'Dekorierer
            If i_mitraum Then
                dekorierer = New LVRLDekorierer(ds)
            Else
                dekorierer = New LVRLDekorierer(New SummiereRaum(ds))
            End If
            dekorierer.Auswerten()

            m_logger.AktualisiereBerechnungsStatus("DA11E Datei wird erzeugt")
            'eigentlicher Export
            Call New DA11EExporteur(i_dateiname, m_formatter, BV1 & ", " & BV2, m_aufmaßLayout, i_2009, i_kommentar).Exportiere(dekorierer, fehlerListe)
            'fehlerbehandlung
            If fehlerListe.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht oder nur unvollständig exportiert werden:", fehlerListe, Nothing)
            End If

        Else    'Aufmaß ist nicht in der Liste eingetragen
            m_logger.SendeDebugNachricht("Projekt", "ExportiereDA11E: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
    End Sub

    Public Sub ExportiereDA12(ByRef i_wb As Workbook, ByVal i_dateiname As String)
        '1. Exportdatei füllen --- in Punkt 2 enthalten
        '2. Datei exportieren
        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird exportiert")
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            Dim ds As AbstrakteDatensammlung
            Dim dekorierer As AbstrakteDatensammlung

            'Daten sammeln
            ds = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)
            Dim fehlerListe As New List(Of String)
            ' DA12 collects without zeros, formulas or comments and always wraps the data in
            ' SummiereRaum.
            aufm.DatenSammeln(ds, m_formatter, fehlerListe, Nothing, Nothing, False, False, False, False)

            'Dekorierer
            dekorierer = New LVRLDekorierer(New SummiereRaum(ds))
            dekorierer.Auswerten()

            m_logger.AktualisiereBerechnungsStatus("DA12 Datei wird erzeugt")
            'eigentlicher Export
            Call New DA12Exporteur(i_dateiname, m_formatter, BV1 & ", " & BV2, m_aufmaßLayout).Exportiere(dekorierer, fehlerListe)
            'fehlerbehandlung
            If fehlerListe.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht oder nur unvollständig exportiert werden:", fehlerListe, Nothing)
            End If

        Else    'Aufmaß ist nicht in der Liste eingetragen
            m_logger.SendeDebugNachricht("Projekt", "ExportiereDA12: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
    End Sub

    Public Sub ExportiereX31(ByRef i_wb As Workbook, ByVal i_dateiname As String, ByVal i_kommentar As Boolean, ByVal i_formeln As Boolean, ByVal i_2009 As Boolean, ByVal i_nullen As Boolean)
        m_logger.AktualisiereBerechnungsStatus("Aufmaß wird exportiert")
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then   'Aufmaß ist bereits in Liste eingetragen => Aufmaß kann schon als geschlossen oder als offen darin stehen
            Dim ds As AbstrakteDatensammlung
            Dim dekorierer As AbstrakteDatensammlung

            'Daten sammeln
            ds = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)
            Dim fehlerListe As New List(Of String)
            aufm.DatenSammeln(ds, m_formatter, fehlerListe, Nothing, Nothing, False, i_nullen, i_formeln, i_kommentar)
            'Dekorierer
            dekorierer = New LVRLDekorierer(ds)

            dekorierer.Auswerten()

            m_logger.AktualisiereBerechnungsStatus("X31-Datei wird erzeugt")
            'eigentlicher Export
            Call New X31Exporteur(i_dateiname, m_formatter, Me, m_aufmaßLayout, i_2009, i_kommentar, i_nullen).Exportiere(dekorierer, fehlerListe)
            'fehlerbehandlung
            If fehlerListe.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht oder nur unvollständig exportiert werden:", fehlerListe, Nothing)
            End If

            If Benutzereinstellungen.GetInstance().KommentareSiemens Then
                If (Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort("Der X31-Export ist abgeschlossen!" & vbCrLf & vbCrLf & _
                    "Soll das Aufmaßprotokoll zur X31-Datei erstellt werden? " & _
                    "Falls Ja, wählen Sie bitte im nächsten Schritt " & _
                    "die LV-GAEB-Datei zum Einlesen der LV-Bezeichnung aus.", _
                    Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Ja) Then
                    AufmaßprotokollErstellen(aufm, dekorierer)
                End If
            End If


        Else    'Aufmaß ist nicht in der Liste eingetragen
            m_logger.SendeDebugNachricht("Projekt", "ExportiereX31: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception
        End If
    End Sub

    ''' <summary>
    ''' Aktualiserungsprozedur für Blattnummern
    ''' </summary>
    ''' <param name="i_offset"></param>
    ''' <remarks></remarks>
    Public Sub BlattnummernAktualisieren(ByVal i_offset As Integer)

        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = False
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False

        m_logger.AktualisiereBerechnungsStatus("Aufmaßblätter werden neu nummeriert...")

        ' Every measurement's sheet numbers shift by i_offset. Open ones start from the number
        ' stored in their workbook. Closed ones start from the name of their first sheet, which
        ' must parse as a number: an offset of 2 turns a first sheet named 7 into 9.
        For Each aufm As Aufmaß In m_aufmaße.Values
            If TypeOf aufm Is AufmaßOffen Then
                CType(aufm, AufmaßOffen).BlaetterNummerieren( _
                    CType(aufm, AufmaßOffen).GetStartBlattAusWorkbook + i_offset)
                CType(aufm, AufmaßOffen).Speichern()
            Else
                Dim agesch As AufmaßGeschlossen = CType(aufm, AufmaßGeschlossen)
                ' A closed workbook that fails to open or renumber is only logged, and the others
                ' continue.
                Try
                    'Workbook wieder öffnen
                    GlobaleVariablen.g_ExcelApplication.Workbooks.Open( _
                        Pfadname & "\" & agesch.GetDateiname)

                    'Workbook nummerieren
                    AufmaßOffen.BlaetterNummerieren( _
                        GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                        CInt(CType(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Sheets(1), Worksheet).Name) + i_offset)


                    'Schließen
                    GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Close(True)
                Catch
                    m_logger.SendeDebugNachricht("BlattnummernAktualisieren", _
                                                 "Fehler bei geschlossenem Aufmaß öffnen und nummerieren ", _
                                                 Nachrichtensteuerung.NachrichtenStil.Fehler)
                End Try
            End If

        Next
        'Projekt-XML aktualisieren:
        XMLSerialize(m_strProjektdatei)

        ' Taskbar, screen updating and events are set back to True at the end, whatever they were
        ' before.
        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = True
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
        GlobaleVariablen.g_ExcelApplication.EnableEvents = True

        Nachrichtensteuerung.GetInstance.SchließeBerechnungsStatus()
    End Sub

    Public Sub AktualisiereANBV()
        For Each aufm As Aufmaß In m_aufmaße.Values
            If TypeOf aufm Is AufmaßOffen Then
                CType(aufm, AufmaßOffen).SetzeWerteProjektNameANBV(ProjektName, AN1, AN2, BV1, BV2)
            End If
        Next
    End Sub

    Public Function GetListeAufmaßOffen() As List(Of AufmaßOffen)
        Dim retList As New List(Of AufmaßOffen)

        For Each aufmaß As Aufmaß In m_aufmaße.Values
            If TypeOf aufmaß Is AufmaßOffen Then retList.Add(CType(aufmaß, AufmaßOffen))
        Next

        Return retList
    End Function

    ''' <summary>
    ''' Übernimmt die Positionen aus einem Bereich des momentan sichtbaren Workbooks (hier: LV-xls) in
    ''' das Aufmass (AufmaßOffen).
    ''' Sofern mehrere Aufmaße geöffnet sind, wird der Benutzer nach der Nr des Aufmaßes gefragt.
    ''' </summary>
    ''' <param name="i_wb">Workbook aus dem Positionen übernommen werden sollen</param>
    ''' <param name="i_selection">Zeilen- und Spaltenbereich des Workbooks aus dem Positionen übernommen werden
    ''' sollen.</param>
    ''' <returns>True: erfolgreich übernommen</returns>
    ''' <remarks></remarks>
    Public Function LVPositionenÜbernehmen(ByVal i_wb As Workbook, ByVal i_selection As Range) As Boolean
        Dim listeAufmOffen As List(Of AufmaßOffen) = GetListeAufmaßOffen()
        Dim table As Aufmaß
        Dim inhalt As String
        Dim posList As List(Of LVPosition)

        ' With no open measurement, a message is shown and the function returns False.
        Select Case listeAufmOffen.Count
            Case 0
                'Keine Aufmaße geöffnet
                m_logger.SendeNutzerNachricht("Es ist kein Aufmaß geöffnet!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                Exit Function
            Case 1
                'Ein Aufmaß geöffnet: das wird verwendet.
                table = listeAufmOffen.Item(0)
            Case Else
                'Mehr als ein Aufmaß geöffnet. Frage welche Aufmaße geöffnet sind.
                Dim listeAufmaßNr As New List(Of String)
                For Each aufm As AufmaßOffen In listeAufmOffen
                    listeAufmaßNr.Add(aufm.GetDateiname)
                Next
                listeAufmaßNr.Sort()
                Dim ret As Integer = m_logger.ErhalteNutzerAuswahl("In welches Aufmaß sollen die Positionen übernommen werden?", listeAufmaßNr, 0)
                If ret < 0 Then Return False
                ' The sorted entries are workbook names, because the hashtable key is
                ' Workbook.Name, so Workbooks(name) finds them.
                table = FindeAufmaßOffen(GlobaleVariablen.g_ExcelApplication.Workbooks(listeAufmaßNr.Item(ret)))
        End Select

        If CType(table, AufmaßOffen).Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return False
        End If

        Dim strings As List(Of String) = New List(Of String)
        Dim platzhalter As Boolean = False
        strings.Add("in neues Blatt")
        strings.Add("in letzte freie Positionszelle")

        'Logik: alle Positionen auf der Selection überprüfen, ob sie im
        'LV sind mit aktuellem formatter. Dann übertragen.
        If Nachrichtensteuerung.GetInstance.ErhalteNutzerAuswahl("Wo sollen die Positionen eingefügt werden?", strings, 0) = 0 Then
            platzhalter = True
        End If

        m_logger.AktualisiereBerechnungsStatus("Positionen werden übernommen")

        '2. erstellen einer liste an positionen durch Durchlaufen des Bereichs
        '3. Holen des jeweiligen Positionskeys in der ersten Spalte
        '4. Hinzufügen, wenn es sich um eine echte Position handelt, sonst ignorieren.

        posList = New List(Of LVPosition)

        ' Only column 1 of sheet 1 is read for each selected row, whatever columns were selected.
        ' Rows without an OZ known to the LV are skipped.
        For Each rw1 As Range In i_selection.Rows
            'Es wird nur die erste Spalte gebraucht.
            inhalt = WorksheetFunktionen.GetCellValueAsString(i_wb.Sheets(1), rw1.Row, 1)
            If m_lv.EnthältOZFormatiert(inhalt, m_formatter) Then
                posList.Add(m_lv.GetPositionOZFormatiert(inhalt, m_formatter))
            End If
        Next

        Return CType(table, AufmaßOffen).LVPositionenÜbernehmen(posList, platzhalter)
    End Function

    'Übernahme der Räume aus der Auswahl
    Public Function RäumeÜbernehmen(ByVal i_wb As Workbook, ByVal i_selection As Range) As Boolean
        Dim amList As List(Of AufmaßOffen) = GetListeAufmaßOffen()
        Dim aufm As Aufmaß
        Dim resultListe As List(Of Raum)
        Dim inhalt As String

        Select Case amList.Count
            Case 0
                'Keine Aufmaße geöffnet
                m_logger.SendeNutzerNachricht("Es ist kein Aufmaß geöffnet!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                Return False
            Case 1
                'Ein Aufmaß geöffnet: das wird verwendet.
                aufm = amList.Item(0)
            Case Else
                'Mehr als ein Aufmaß geöffnet. Frage welche Aufmaße geöffnet sind.
                Dim listeAufmaßNr As New List(Of String)
                For Each a As AufmaßOffen In amList
                    listeAufmaßNr.Add(a.GetDateiname)
                Next
                listeAufmaßNr.Sort()
                Dim ret As Integer = m_logger.ErhalteNutzerAuswahl("In welches Aufmaß sollen die Räume übernommen werden?", listeAufmaßNr, 0)
                If ret < 0 Then Return False
                aufm = FindeAufmaßOffen(GlobaleVariablen.g_ExcelApplication.Workbooks(listeAufmaßNr.Item(ret)))
        End Select

        If CType(aufm, AufmaßOffen).Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return False
        End If

        resultListe = New List(Of Raum)

        ' Only column 1 of sheet 1 is read, and unknown room numbers are skipped. True is returned
        ' once the rooms are handed over.
        For Each rw1 As Range In i_selection.Rows
            'Es wird nur die erste Spalte gebraucht.
            inhalt = WorksheetFunktionen.GetCellValueAsString(i_wb.Sheets(1), rw1.Row, 1)
            If m_rl.EnthältRaum(inhalt) Then
                resultListe.Add(m_rl.GetRaumAusNummer(inhalt))
            End If
        Next

        CType(aufm, AufmaßOffen).RäumeÜbernehmen(resultListe, m_formatter)

        Return True
    End Function

    Public Sub HandleWorkbookDeactivate(ByVal i_wb As Workbook)
        ' Remembers the last measurement workbook left, so AMAnzeigen can return to it.
        If WorkbookTyp.Aufmaß = GetWorkbookTyp(i_wb) Then
            m_letztesAufmaßWbName = i_wb.Name
        End If
    End Sub

#Region "Auswertungsfunktionen"

    ''' <summary>
    ''' Sammelt Daten für Auswertung und Export
    ''' </summary>
    ''' <param name="i_mitRäume"></param>
    ''' <param name="i_fehlerliste"></param>
    ''' <param name="i_filterRäume"></param>
    ''' <param name="i_filterPositionen"></param>
    ''' <param name="i_filterAND"></param>
    ''' <param name="i_aufmaße"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SammleDaten(ByRef i_layout As AufmaßLayout, ByVal i_mitRäume As Boolean, ByRef i_fehlerliste As List(Of String), _
            ByRef i_filterRäume As SortedSet(Of String), ByRef i_filterPositionen As SortedSet(Of String), _
            ByVal i_filterAND As Boolean, Optional ByRef i_aufmaße As List(Of Aufmaß) = Nothing) As AbstrakteDatensammlung
        Dim watch As New Stopwatch()

        watch.Start()

        Dim aufmaße As List(Of Aufmaß)
        If i_aufmaße Is Nothing Then
            aufmaße = GetAufmaßeArray()
        Else
            aufmaße = i_aufmaße
        End If

        Dim aufm As AufmaßOffen
        Dim aufmgesch As AufmaßGeschlossen
        Dim tmpDatensammlung As AbstrakteDatensammlung

        tmpDatensammlung = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)

        Dim tmpwb As Workbook = Nothing
        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = False

        ' Open measurements are read directly. Closed ones are opened, read through a temporary
        ' AufmaßOffen with i_layout, and closed again with saving.
        For Each tmpaufm As Aufmaß In aufmaße
            If TypeOf (tmpaufm) Is AufmaßOffen Then
                aufm = CType(tmpaufm, AufmaßOffen)
                ' With rooms, the room filter and the AND switch apply. Without rooms, only the
                ' position filter applies and sums per position are collected.
                If i_mitRäume Then
                    aufm.DatenSammeln(tmpDatensammlung, m_formatter, i_fehlerliste, i_filterPositionen, i_filterRäume, i_filterAND, False, False, False)
                Else
                    aufm.DatenSummenSammeln(tmpDatensammlung, m_formatter, i_fehlerliste, i_filterPositionen, False)
                End If
            ElseIf TypeOf (tmpaufm) Is AufmaßGeschlossen Then
                aufmgesch = CType(tmpaufm, AufmaßGeschlossen)
                tmpwb = ÖffneGeschlossenesAufmaß(aufmgesch)
                aufm = New AufmaßOffen(tmpwb, i_layout)
                If i_mitRäume Then
                    aufm.DatenSammeln(tmpDatensammlung, m_formatter, i_fehlerliste, i_filterPositionen, i_filterRäume, i_filterAND, False, False, False)
                Else
                    aufm.DatenSummenSammeln(tmpDatensammlung, m_formatter, i_fehlerliste, i_filterPositionen, False)
                End If
                tmpwb.Close(True)
            End If
        Next

        watch.Stop()

        m_logger.SendeDebugNachricht("Datensammlung in ms", watch.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = True

        Return tmpDatensammlung
    End Function

    ''' <summary>
    ''' Öffnet ein Aufmaß, das nicht vom Projekt geöffnet ist
    ''' </summary>
    ''' <param name="i_aufmaßGeschlossen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ÖffneGeschlossenesAufmaß(ByVal i_aufmaßGeschlossen As AufmaßGeschlossen) As Workbook
        Dim tmpwb As Workbook = Nothing
        Try
            tmpwb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(Pfadname & "\" & i_aufmaßGeschlossen.GetDateiname)
        Catch
            'Datei kann nicht geöffnet werden
            'Öffne Dialog
            Dim tmpScreenRefresh As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating
            tmpwb = Nothing
            ' The file dialog repeats until a chosen file opens. Cancel throws and aborts the
            ' whole collection. The chosen file is only read; the project keeps the stored file
            ' name.
            While tmpwb Is Nothing
                ' Screen updating is forced on while the dialog is shown and restored afterwards.
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SendeNutzerNachricht("Die Datei " & Pfadname & "\" & i_aufmaßGeschlossen.GetDateiname & " für Aufmaß Nummer " & i_aufmaßGeschlossen.GetAufmaßNummer & " konnte nicht gefunden werden. Bitten wählen Sie die zugehörige Aufmaßdatei aus!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                Dim fileDialog As New OpenFileDialog
                fileDialog.InitialDirectory = Pfadname
                fileDialog.Filter = "Excel-Dateien (*.xls)|*.xls|Alle Dateien (*.*)|*.*"
                If fileDialog.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                    GlobaleVariablen.g_ExcelApplication.ScreenUpdating = tmpScreenRefresh
                    Throw New Exception("Die Daten konnten nicht eingelesen werden.")
                End If
                Try
                    tmpwb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(fileDialog.FileName)
                Catch
                    tmpwb = Nothing
                End Try
            End While


            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = tmpScreenRefresh
            Windows.Forms.Application.DoEvents()

        End Try

        Return tmpwb
    End Function

    Public Sub ForecastWerteSchreiben(ByRef i_wb As Workbook)

        If Not m_forecast Is Nothing Then

            Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
            If Not aufm Is Nothing Then
                'Auswertungsfabrik erstellen
                Dim auswertungsfabrik As New Auswertungsfabrik()

                'Daten sammeln, Vorgehensweise analog zu PrintToWorksheet
                Dim ds As AbstrakteDatensammlung = New Datensammlung(m_lv, m_rl, m_aufmaßLayout, m_formatter)

                Dim fehlerListe As New List(Of String)
                ' Only the sums of this measurement are added to the forecast, without room
                ' detail.
                aufm.DatenSummenSammeln(ds, m_formatter, fehlerListe, Nothing, False)

                'Aufmaßdaten entsprechend in forecast platzieren
                m_forecast.AufmassDatenHinzufügen(ds)

                'In die forecast-datei schreiben
                If Not ForecastOffen() Then
                    Dim Forecast_wb As Workbook
                    Forecast_wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(GetForecastPfad)
                    m_forecast.PrintToWorksheet(Forecast_wb.Sheets(1), m_lv, m_formatter, m_aufmaße.Count, m_rabatt)
                    Forecast_wb.Close(True)
                Else
                    m_forecast.PrintToWorksheet(m_forecast.Workbook.Sheets(1), m_lv, m_formatter, m_aufmaße.Count, m_rabatt)
                    m_forecast.Workbook.Save()
                End If

                'Fehlerliste übergeben
                If fehlerListe.Count > 0 Then
                    m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht in den Forecast übernommen werden:", fehlerListe, Nothing)
                End If
            Else    'Aufmaß ist nicht in der Liste eingetragen
                m_logger.SendeDebugNachricht("Projekt", _
                    "ExportiereDA11: " & i_wb.Name & " nicht in Liste vorhanden oder vorhanden als GESCHLOSSEN", _
                    Nachrichtensteuerung.NachrichtenStil.Fehler)
                Throw New Exception
            End If
        End If

    End Sub


    ''' <summary>
    ''' Fragt mit Hilfe des FrmAuswertung ab:
    ''' - welches Aufmaßblatt
    ''' - welche Auswertung
    ''' - welche Räume
    ''' - welches Filterkriterium
    ''' 
    ''' Die drei Komponenten werden an Klassen weitergeleitet:
    ''' - AuswertungsFabrik um die Auswertung zu erzeugen
    ''' - Datensammlung um die Daten zu sammeln
    ''' - Dekorierer um Daten umzuformatieren (Räume, Summen der Positionen usw.)
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <remarks></remarks>
    Public Sub Auswertung(ByRef i_wb As Workbook)
        Dim af As Auswertungsfabrik = New Auswertungsfabrik
        ' The form is created once and reused until one of the operations that reset
        ' m_frmAuswertung runs.
        If m_frmAuswertung Is Nothing Then
            m_frmAuswertung = New frmAuswertung(Me, af)
        End If

        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
        If m_frmAuswertung.ShowDialog <> DialogResult.Cancel Then
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()

            Dim aufmList As List(Of Aufmaß) = m_frmAuswertung.GetAufmaßListe()

            'Datum und Aufmassnummern festlegen
            Dim datum As String
            Dim aufmnummern As String

            ' A single measurement gives its own date; several give today's date.
            If aufmList.Count = 1 Then
                aufmnummern = " von Aufmaß Nr. "
                datum = aufmList.Item(0).GetAufmaßDatum()
            Else
                aufmnummern = " der Aufmaße Nr. "
                datum = System.DateTime.Today.ToShortDateString()
            End If
            aufmnummern = aufmnummern & m_frmAuswertung.GetAufmaßNummernString

            'Liste der ausgewählten Auswertungsmethoden
            Dim listeAuswertungMethoden As List(Of String) = m_frmAuswertung.GetAuswerteArtList()

            'Checkbox "alle Auswertung in ein Workbook"
            Dim allesInEinArbeitsmappe As Boolean = m_frmAuswertung.AlleAuswertungenInEineArbeitsmappe()

            'Checkbox leere Positionen ausblenden
            Dim leerePositionenAusblenden As Boolean = m_frmAuswertung.LeerePositionenAusblenden()

            'Checkbox leere Räume ausblenden
            Dim leereRäumeAusblenden As Boolean = m_frmAuswertung.LeereRäumeAusblenden()

            '////////////////////////////////////////
            'Sollen Räume ausgewertet werden?
            Dim räumeSoll As Boolean = False
            Dim fehlerliste As New List(Of String)
            Dim positionenFilter As Boolean = m_frmAuswertung.cbxPositionenWählen.Checked
            Dim räumeFilter As Boolean = m_frmAuswertung.cbxRäumeWählen.Checked
            Dim andFilter As Boolean = m_frmAuswertung.FilterAND


            If positionenFilter AndAlso räumeFilter Then
                'Sowohl Raeume als auch Positionen gewaehlt:
                aufmnummern = aufmnummern & vbCr & " (ausgew. Positionen und Räume)"
            ElseIf positionenFilter Then
                aufmnummern = aufmnummern & vbCr & " (ausgew. Positionen)"
            ElseIf räumeFilter Then
                aufmnummern = aufmnummern & vbCr & " (ausgew. Räume)"
            End If

            Dim räumeFilterList As SortedSet(Of String)
            If räumeFilter Then
                räumeFilterList = New SortedSet(Of String)
                For Each r As Raum In m_frmAuswertung.GetAuswerteRäume()
                    räumeFilterList.Add(r.RaumNummer)
                Next
                'räume
                räumeSoll = True
            Else
                räumeFilterList = Nothing
                'Prüfen ob Räume ausgewertet werden
                For Each methodenname As String In listeAuswertungMethoden
                    If af.EnthältAuswertungRäume(methodenname) Then
                        räumeSoll = True
                        Exit For
                    End If
                Next
            End If

            Dim positionenFilterList As SortedSet(Of String)
            If positionenFilter Then
                positionenFilterList = New SortedSet(Of String)
                'FilterList füllen
                For Each pos As LVPosition In m_frmAuswertung.GetAuswertePositionen()
                    positionenFilterList.Add(pos.OZFormat)
                Next
            Else
                positionenFilterList = Nothing
            End If

            '////////////////////////
            'Räume-Prüfung
            Dim einzigeDatensammlung As AbstrakteDatensammlung
            Dim einzigerAuswerteRaum As AuswertePosition

            ' Room-level data is collected only with a room filter or when one of the chosen
            ' methods evaluates rooms.
            If räumeSoll Then
                'Räume werden ausgewertet, also auch differenziert Daten sammeln:
                einzigeDatensammlung = SammleDaten(m_aufmaßLayout, räumeSoll, fehlerliste, räumeFilterList, positionenFilterList, andFilter, aufmList)

                ' The first entry serves as the reference for adding empty rooms and positions, so
                ' an empty collection ends here.
                If einzigeDatensammlung.GetDaten.Count = 0 Then
                    m_logger.SendeNutzerNachricht("Es wurden keine Daten zum Auswerten gefunden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    Exit Sub
                End If
                einzigerAuswerteRaum = einzigeDatensammlung.GetDaten.Item(0)
                If Not leereRäumeAusblenden Then
                    If Not räumeFilter Then
                        ' Without a room filter every room of the RL is added; with one, only the
                        ' chosen rooms. Empty rooms thus appear unless they are hidden.
                        einzigeDatensammlung.LeseRäumeAusListe(m_rl.GetRäume(), einzigerAuswerteRaum)
                    Else
                        If Not leereRäumeAusblenden Then
                            einzigeDatensammlung.LeseRäumeAusListe(m_frmAuswertung.GetAuswerteRäume(), einzigerAuswerteRaum)
                        End If
                    End If
                End If
            Else
                einzigeDatensammlung = SammleDaten(m_aufmaßLayout, räumeSoll, fehlerliste, räumeFilterList, positionenFilterList, andFilter, aufmList)
            End If

            If einzigeDatensammlung.GetDaten.Count = 0 Then
                m_logger.SendeNutzerNachricht("Es wurden keine Daten zum Auswerten gefunden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                Exit Sub
            End If
            einzigerAuswerteRaum = einzigeDatensammlung.GetDaten.Item(0)

            '/////////////////////////
            'LV: Positionen einlesen
            If Not leerePositionenAusblenden AndAlso Not positionenFilter Then
                ' As with rooms, all LV positions or only the chosen ones are added unless empty
                ' positions are hidden.
                einzigeDatensammlung.LesePositionenAusListe(m_lv.GetPositionen(), einzigerAuswerteRaum)
            ElseIf positionenFilter AndAlso Not leerePositionenAusblenden Then
                einzigeDatensammlung.LesePositionenAusListe(m_frmAuswertung.GetAuswertePositionen(), einzigerAuswerteRaum)
            End If

            '///////////////////
            'Für alle Auswahlpunkte: Arbeitsmappe erzeugen, wenn noetig
            'In diese drucken und Anzeigen

            m_logger.AktualisiereBerechnungsStatus("Neue Arbeitsmappe erzeugen")
            Dim neueArbeitsmappe As Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Add
            ' A fresh workbook keeps only its first sheet, deleted from the end.
            For x As Integer = neueArbeitsmappe.Sheets.Count To 2 Step -1
                CType(neueArbeitsmappe.Sheets(x), Worksheet).Delete()
            Next

            Dim sh As Worksheet = Nothing
            Dim auswertungCounter As Integer = 1
            Dim tmpEinzigeDatensammlung As AbstrakteDatensammlung
            'In jedem Durchlauf wird eine weitere Auswertung durchgeführt
            For Each methodenname As String In listeAuswertungMethoden
                ' In one workbook, each further method gets a sheet appended at the end. Otherwise
                ' each method gets its own workbook.
                If allesInEinArbeitsmappe Then
                    With neueArbeitsmappe
                        If auswertungCounter > 1 Then
                            'Neues letztes Blatt hinzufügen
                            sh = CType(.Sheets.Add(After:=neueArbeitsmappe.Sheets(.Sheets.Count)), Worksheet)
                        Else
                            'Nehme das erste worksheet
                            sh = CType(.Sheets(1), Worksheet)
                        End If
                    End With
                Else
                    If auswertungCounter > 1 Then
                        'Neue Arbeitsmappe erstellen
                        neueArbeitsmappe = GlobaleVariablen.g_ExcelApplication.Workbooks.Add
                        For x As Integer = neueArbeitsmappe.Sheets.Count To 2 Step -1
                            CType(neueArbeitsmappe.Sheets(x), Worksheet).Delete()
                        Next
                    End If

                    sh = CType(neueArbeitsmappe.Sheets(1), Worksheet)
                End If

                ' Each method starts from unchanged data. The collection passed to
                ' AuswertungErstellen is replaced afterwards by the copy made before it ran.
                tmpEinzigeDatensammlung = einzigeDatensammlung.GetCopy()

                With sh
                    .DisplayPageBreaks = False
                    .ResetAllPageBreaks()

                    .Name = "Auswertung " & auswertungCounter.ToString
                End With

                af.AuswertungErstellen(methodenname, einzigeDatensammlung, sh, aufmnummern, datum, Me)

                With sh
                    .DisplayPageBreaks = True
                End With

                einzigeDatensammlung = tmpEinzigeDatensammlung

                auswertungCounter += 1
            Next
            'Unzulaessige positionen behandeln
            If fehlerliste.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht( _
                    "Folgende Positionen konnten nicht ausgewertet werden:", fehlerliste, Nothing)
            End If

            'Arbeitsmappe wird aktiviert, um den Fokus nach oben zu bringen
            CType(neueArbeitsmappe, _Workbook).Activate()

        End If
    End Sub


#End Region


    ''' <summary>
    ''' Erstellt ein Baustellenaufmaß
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BaustellenAufmaßErstellen()
        Dim i_wb As Workbook
        Dim baustellenAufmaß As frmBaustellenaufmaß = New frmBaustellenaufmaß(m_lv, m_formatter, m_rl)
        If baustellenAufmaß.ShowDialog <> DialogResult.Cancel Then
            Dim posList As List(Of LVPosition) = baustellenAufmaß.GetPositionen()

            'Blattanzahl ermitteln:
            'Positionen pro Seite berechnen:
            Dim positionenImAufmaßBlock As Integer
            Dim raeumeimAufmaßBlock As Integer
            With m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
                ' The block is a single row or column, so its length is the larger side plus one.
                ' Rows 10 to 24 in one column give 15 positions per block.
                positionenImAufmaßBlock = Math.Max(.EndSpalte - .StartSpalte, .EndZeile - .StartZeile) + 1
            End With
            'Raumzeilen pro Seite berechnen
            With m_aufmaßLayout.GetZellBereich(AufmaßLayout.ZellArt.RaumNummer)
                raeumeimAufmaßBlock = Math.Max(.EndSpalte - .StartSpalte, .EndZeile - .StartZeile) + 1
            End With

            Dim raumliste As New List(Of Raum)
            Dim anzahlblaetter As Integer
            If baustellenAufmaß.RäumeUndPositionen Then
                raumliste = baustellenAufmaß.GetRäume
                ' This is an estimate used only for the warning below. 40 positions at 15 per
                ' block and 25 rooms at 10 per block give (2+1) times (2+1), which is 9 sheets.
                anzahlblaetter = (posList.Count \ positionenImAufmaßBlock + 1) * (raumliste.Count \ raeumeimAufmaßBlock + 1)
            Else
                anzahlblaetter = posList.Count \ positionenImAufmaßBlock + 1
            End If

            If anzahlblaetter > 100 Then
                If m_logger.ErwarteNutzerAntwort("Das Baustellenaufmaß wird " & anzahlblaetter & _
                     " Blätter enthalten. Das Erstellen kann einige Minuten in Anspruch nehmen. " & _
                     "Soll der Vorgang fortgesetzt werden?", _
                     Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                    Exit Sub
                End If
            End If

            Dim zähler As Integer = 1
            Dim aufmnummer As String = ""
            Dim endung As String = ".xls"
            'Sicherstellung der Einzigartigkeit des einzusetzenden Dateinamens
            Dim druckpfad, druckdatei As String
            druckpfad = Pfadname & "\Baustellenaufmaß"
            druckdatei = druckpfad
            ' If the user declines overwriting, _1, _2 and so on are appended until the name is
            ' free. Otherwise the existing file is overwritten.
            If IO.File.Exists(druckdatei & endung) Then
                If m_logger.ErwarteNutzerAntwort("Die Datei " & druckdatei & endung & " existiert bereits. Soll sie überschrieben werden?", Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                    While IO.File.Exists(druckdatei & endung)
                        aufmnummer = "_" & zähler.ToString()
                        druckdatei = druckpfad & aufmnummer
                        zähler += 1
                    End While
                End If
            End If

            GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()

            'Projekt erstellen
            m_logger.AktualisiereBerechnungsStatus("Baustellenaufmaß wird erstellt")

            'Arbeitsmappe öffnen

            i_wb = GlobaleVariablen.g_ExcelApplication.ÖffneAufmaßVorlage(m_aufmaßLayout.Vorlage)
            ' The site sheet uses the project layout but is never added to m_aufmaße and gets no
            ' measurement number.
            Dim baustellenaufmaßAufmaßOffen As AufmaßOffen
            'AufmaßOffen erstellen
            baustellenaufmaßAufmaßOffen = New AufmaßOffen(i_wb, m_aufmaßLayout)
            ' Alerts are off so that Excel does not ask before overwriting.
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False
            baustellenaufmaßAufmaßOffen.SpeichernUnter(druckdatei & endung)
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True

            posList.Sort()

            'Positionen einfügen
            baustellenaufmaßAufmaßOffen.LVPositionenÜbernehmen(posList, False)

            If baustellenAufmaß.RäumeUndPositionen Then 'Dann kommen hier noch Räume dazu.
                'Räume sortieren
                raumliste.Sort()

                'Räume einfügen und je nach Fall Blätter anlegen
                Dim listeIndexAb0 As New List(Of Integer)
                ' Rooms are spread over every sheet the position transfer created, indexed from 0.
                For i As Integer = 0 To baustellenaufmaßAufmaßOffen.GetBlattZahl - 1
                    listeIndexAb0.Add(i)
                Next
                baustellenaufmaßAufmaßOffen.RäumeInBlätterÜbernehmen(raumliste, m_formatter, listeIndexAb0, True, False)
            End If


            'Blätter nummerieren und blattdaten eintragen.
            baustellenaufmaßAufmaßOffen.BlaetterNummerieren(m_startblatt)

            baustellenaufmaßAufmaßOffen.SetzeWerteProjektNameANBV(ProjektName, AN1, AN2, BV1, BV2)

            'Nummer aus Blatt entsperren
            baustellenaufmaßAufmaßOffen.AufmaßNummernZelleEntsperren()

            'Aktives Aufmaßblatt bestimmen:
            baustellenaufmaßAufmaßOffen.ErstesBlattAktivieren()
            'Blätter entsperren
            baustellenaufmaßAufmaßOffen.BlätterEntsperren()


            baustellenaufmaßAufmaßOffen.Speichern()
        End If
    End Sub

    Private Function KopiereDateiInProjektordner(ByVal i_filename As String) As String
        'gleichen Pfad annehmen, aber dateiname zur projektdatei machen 
        'und checken ob die datei nun im Projektordner liegt--> wenn nicht, in den Projektordner kopieren
        Dim neuerDateiname As String = Me.Pfadname & "\" & WorksheetFunktionen.ExtrahiereDateiName(i_filename)
        ' Folders are compared as plain strings. A file elsewhere is copied under a unique name.
        ' The full path is returned in both cases.
        If Not WorksheetFunktionen.ExtrahierePfadName(i_filename) = Me.Pfadname Then
            m_logger.SendeNutzerNachricht("Die gewählte Datei befindet sich in einem anderen Ordner und wird jetzt in den Projektordner kopiert!", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            neuerDateiname = EindeutigerDateiname(neuerDateiname)
            IO.File.Copy(i_filename, neuerDateiname)
        End If

        Return neuerDateiname

    End Function

    ''' <summary>
    ''' gibt zu einem Dateinamen einen Dateinamen zurück, der zum Pfadname + dateiname nicht existiert, evtl. mit _1 ... _n Anhang
    ''' </summary>
    ''' <param name="i_filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EindeutigerDateiname(ByVal i_filename As String) As String
        Dim nameOhneEndung As String = WorksheetFunktionen.EntferneDateiEndung(i_filename)
        Dim endung As String = WorksheetFunktionen.ExtrahiereDateiEndung(i_filename)

        Dim anhang As String = ""
        Dim zaehler As Integer = 1
        Dim neuerName As String
        neuerName = nameOhneEndung

        ' The suffix goes before the extension. If Aufmaß1_X.xls exists the result is
        ' Aufmaß1_X_1.xls, and Aufmaß1_X_2.xls if that exists too.
        While IO.File.Exists(neuerName & endung)
            anhang = "_" & zaehler.ToString()
            neuerName = nameOhneEndung & anhang
            zaehler += 1
        End While

        Return neuerName & endung

    End Function

    Public Sub ÄndereLVDatei(ByRef i_filename As String)
        'Wenn die neue LV-Datei nicht im Projektordner ist, wird sie dorthin kopiert
        Dim lvNameOhnePfad As String = KopiereDateiInProjektordner(i_filename)

        'schreib den Namen in den LVName des Projekts
        If m_lv.IstOffen Then

            'LV-Datei schließen und neu öffnen mit neuem Namen
            SchließeDatei(CType(m_lv.Workbook, Workbook), False)
            ' Dateiname changes only after closing, because SchließeDatei recognises the LV
            ' workbook by its old name.
            m_lv.Dateiname = WorksheetFunktionen.ExtrahiereDateiName(lvNameOhnePfad)

            'LV aktualisieren
            LVAktualisieren()

            'LVAnzeigen
            LVAnzeigen()
        Else
            m_lv.Dateiname = WorksheetFunktionen.ExtrahiereDateiName(lvNameOhnePfad)
            'LV aktualisieren - Fehlerliste der unzulässigen Positionen ausgeben
            LVAktualisieren()
        End If


        'Serialisiere
        XMLSerialize(m_strProjektdatei)
        m_frmAuswertung = Nothing
    End Sub

    Public Sub ÄndereRLDatei(ByVal i_filename As String)
        Dim rlNameOhnePfad As String = KopiereDateiInProjektordner(i_filename)

        If m_rl.IstOffen Then
            'RL-Datei schließen und neu öffnen mit neuem Namen
            SchließeDatei(CType(m_rl.Workbook, Workbook), False)
            m_rl.Dateiname = WorksheetFunktionen.ExtrahiereDateiName(rlNameOhnePfad)


            'RL aktualisieren
            RLAktualisieren()


            'RLAnzeigen
            RLAnzeigen()
        Else
            m_rl.Dateiname = WorksheetFunktionen.ExtrahiereDateiName(rlNameOhnePfad)
            'RL aktualisieren - Fehlermeldung ausgeben wegen unzulässiger Räume
            RLAktualisieren()
        End If



        'Serialisiere
        XMLSerialize(m_strProjektdatei)
        m_frmAuswertung = Nothing
    End Sub

    ''' <summary>
    ''' NachkommaOperationen werden auf alle Aufmaße durchgeführt
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub NachkommastellenMengenÄndern()
        Dim aufmListe As List(Of AufmaßOffen) = GetListeAufmaßOffen()
        ' Only open measurements are reformatted; closed files keep their formats.
        For Each aufm As AufmaßOffen In aufmListe
            aufm.NachkommastellenMengenSetzen()
        Next

        m_lv.ZahlenFormatieren()

    End Sub

    Public Sub NachkommastellenPreiseÄndern()
        Dim aufmListe As List(Of AufmaßOffen) = GetListeAufmaßOffen()
        For Each aufm As AufmaßOffen In aufmListe
            aufm.NachkommastellenPreiseSetzen()
        Next

        m_lv.ZahlenFormatieren()
    End Sub

    ''' <summary>
    ''' Die Methode LöscheAufmaß löscht ein Aufmaß über seine Nummer.
    ''' Alle folgenden Aufmaßobjekte werden als Liste angelegt und
    ''' mittels AufmaßNummernAktualisieren die AufmaßNummern und Blattnummern aktualisiert.
    ''' </summary>
    ''' <param name="i_nummer"></param>
    ''' <remarks></remarks>
    Public Sub LöscheAufmaß(i_nummer As Integer, i_datei As String)
        Dim folgendeAufmaße() As Aufmaß
        Dim startBlatt As Integer

        Dim aufmAuf As AufmaßOffen
        Dim aufmGesch As AufmaßGeschlossen
        Dim wbAuf As Workbook

        Try
            wbAuf = GlobaleVariablen.g_ExcelApplication.Workbooks(WorksheetFunktionen.ExtrahiereDateiName(i_datei))
            aufmAuf = FindeAufmaßOffen(wbAuf)
            ' Workbooks(name) throws when the file is not open in Excel. The catch then opens it
            ' only to read the start sheet and closes it without saving.
            startBlatt = aufmAuf.GetStartBlattAusWorkbook
        Catch
            'Aufmaß geschlossen, also Startblatt berechnen
            aufmGesch = FindeAufmaßGeschlossen(i_datei)
            wbAuf = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(Pfadname & "\" & aufmGesch.GetDateiname)
            aufmAuf = New AufmaßOffen(wbAuf, m_aufmaßLayout)
            startBlatt = aufmAuf.GetStartBlattAusWorkbook
            wbAuf.Close(False)
        End Try


        ' Only the project entry is removed; the workbook file stays on disk. i_datei is used
        ' directly as the hashtable key here and in the closed lookup above, so it has to be the
        ' bare file name.
        m_aufmaße.Remove(i_datei)

        ' Count is already one lower after the Remove above. When later measurements exist, the
        ' array gets Count - i_nummer + 1 slots for numbers i_nummer+1 up to the old last number.
        ' With five measurements and number 2 deleted, Count is 4 and slots 0 to 2 hold numbers 3,
        ' 4 and 5. Each of them is shifted down by one and renumbered from the deleted one's start
        ' sheet.
        If i_nummer < m_aufmaße.Count + 1 Then
            'NummernArray berechnen
            ReDim folgendeAufmaße(m_aufmaße.Count - i_nummer)
            'Liste mit folgenden anlegen
            For Each aufm As Aufmaß In m_aufmaße.Values
                If aufm.GetAufmaßNummer > i_nummer Then
                    folgendeAufmaße(aufm.GetAufmaßNummer - i_nummer - 1) = aufm
                End If
            Next

            'Dritter Parameter der Methode muss die Startblattzahl sein.
            AufmaßNummernAktualisieren(folgendeAufmaße, -1, startBlatt)
        End If

        'Projekt-XML aktualisieren:
        XMLSerialize(m_strProjektdatei)

        m_frmAuswertung = Nothing

    End Sub

    ''' <summary>
    ''' i_startBlatt is ByRef and ends one past the last renumbered sheet.
    ''' </summary>
    Private Sub AufmaßNummernAktualisieren(ByVal p_aufmArray As Aufmaß(), ByVal i_differenz As Integer, ByRef i_startBlatt As Integer)

        m_logger.AktualisiereBerechnungsStatus("Aufmaßnummern werden aktualisiert")
        Dim aufmOffen As AufmaßOffen
        Dim aufmGeschlossen As AufmaßGeschlossen
        Dim wb As Workbook = Nothing

        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = False

        For x As Integer = 0 To p_aufmArray.GetUpperBound(0)
            If TypeOf p_aufmArray(x) Is AufmaßOffen Then
                aufmOffen = CType(p_aufmArray(x), AufmaßOffen)
                wb = Nothing
            ElseIf TypeOf p_aufmArray(x) Is AufmaßGeschlossen Then
                ' A closed measurement gets the new number twice: in its record, which is stored
                ' again under the same key, and in the workbook opened below.
                aufmGeschlossen = CType(p_aufmArray(x), AufmaßGeschlossen)

                'nummernzählung ändern
                aufmGeschlossen.SetNummer(aufmGeschlossen.GetAufmaßNummer + i_differenz)
                'm_aufmaße aktualisieren
                m_aufmaße.Remove(aufmGeschlossen.GetDateiname)
                m_aufmaße.Add(aufmGeschlossen.GetDateiname, aufmGeschlossen)
                'Aufmaß öffnen und neu nummerieren
                wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(Pfadname & "\" & aufmGeschlossen.GetDateiname)
                'AufmaßObjekt öffnen
                aufmOffen = New AufmaßOffen(wb, m_aufmaßLayout)
            Else
                ' Slots left empty in the array end up here, for example when the measurement
                ' numbers have gaps.
                Throw New Exception("Fehler beim Aktualisieren der Aufmaßnummern.")
            End If
            m_logger.SendeDebugNachricht("Nr aktualisieren", "Datei: " & aufmOffen.GetDateiname & " Nr auf " & (aufmOffen.GetAufmaßNummer + i_differenz).ToString & " setzen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            ' Open measurements are saved after renumbering. Workbooks opened here are saved on
            ' close.
            aufmOffen.SetzeAufmaßNummer(aufmOffen.GetAufmaßNummer + i_differenz)
            aufmOffen.BlaetterNummerieren(i_startBlatt)
            i_startBlatt += aufmOffen.GetBlattZahl

            If Not wb Is Nothing Then
                wb.Close(True)
            Else
                aufmOffen.Speichern()
            End If

        Next
        GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = True
    End Sub

    Public Sub AufmaßUmbenennen(ByVal i_dateinameMitPfad As String, ByVal i_dateinameNeuMitPfad As String)
        Dim dateiname As String = WorksheetFunktionen.ExtrahiereDateiName(i_dateinameMitPfad)
        Dim dateinameNeu As String = WorksheetFunktionen.ExtrahiereDateiName(i_dateinameNeuMitPfad)
        Dim wbOffen As Workbook
        Try
            wbOffen = GlobaleVariablen.g_ExcelApplication.Workbooks(dateiname)
        Catch ex As Exception
            wbOffen = Nothing
        End Try

        ' The new name must not already be a key in the project.
        If m_aufmaße.ContainsKey(dateinameNeu) Then
            m_logger.SendeNutzerNachricht("Eine Datei mit diesem Namen ist bereits Teil des Projekts. Bitte vergeben Sie einen anderen Dateinamen!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If

        If wbOffen Is Nothing Then 'Aufmaßgeschlossen
            'Dateiname in AufmaßDictionary als Key rausfinden und durch neuen ersetzen
            If IO.File.Exists(i_dateinameNeuMitPfad) Then
                IO.File.Delete(i_dateinameNeuMitPfad)
            End If

            IO.File.Move(i_dateinameMitPfad, i_dateinameNeuMitPfad)

            Dim aufm As AufmaßGeschlossen = CType(m_aufmaße.Item(dateiname), AufmaßGeschlossen)
            m_aufmaße.Remove(dateiname)
            aufm.SetDateiname(dateinameNeu)
            m_aufmaße.Add(dateinameNeu, aufm)
        Else 'aufmaßOffen
            'SpeichernUnter ausführen, alte Datei löschen.
            Dim aufmOf As AufmaßOffen = FindeAufmaßOffen(wbOffen)
            ' Alerts are off while the open workbook is saved under the new name. The old file is
            ' deleted afterwards.
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False
            aufmOf.SpeichernUnter(i_dateinameNeuMitPfad)
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
            m_aufmaße.Remove(dateiname)
            m_aufmaße.Add(dateinameNeu, aufmOf)
            'dateinameMitPfad Löschen
            IO.File.Delete(i_dateinameMitPfad)

            m_letztesAufmaßWbName = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Name
        End If

        'Projekt serialisieren.
        XMLSerialize(m_strProjektdatei)

        m_frmAuswertung = Nothing

    End Sub

    ''' <summary>
    ''' Fügt an der angegebenen Stelle des Projekts ein Aufmaß ein
    ''' </summary>
    ''' <param name="i_nummer"></param>
    ''' <param name="i_vor"></param>
    ''' <param name="i_datei"></param>
    ''' <param name="i_einfügeDatei"></param>
    ''' <remarks></remarks>
    Public Sub AufmaßEinfügenAnStelle(i_nummer As Integer, ByVal i_vor As Boolean, ByVal i_datei As String, ByVal i_einfügeDatei As String)

        'Sofern das Workbook nicht im Projektordner liegt, wird die Datei dorthin kopiert.
        i_einfügeDatei = KopiereDateiInProjektordner(i_einfügeDatei)
        Dim einfügeDateiNameNachKopieren As String = WorksheetFunktionen.ExtrahiereDateiName(i_einfügeDatei)

        ' The check uses the name after copying, because KopiereDateiInProjektordner may have
        ' given the copy a _n suffix. A name that is already a key is rejected before anything is
        ' renumbered.
        If m_aufmaße.ContainsKey(einfügeDateiNameNachKopieren) Then
            m_logger.SendeNutzerNachricht("Die ausgewählte Datei gehört bereits zum Projekt. Bitte wählen Sie eine andere Datei aus!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If

        Dim startBlatt As Integer
        Dim aufmAuf As AufmaßOffen
        Dim aufmgesch As AufmaßGeschlossen
        Dim wbAuf As Workbook

        Try
            wbAuf = GlobaleVariablen.g_ExcelApplication.Workbooks(WorksheetFunktionen.ExtrahiereDateiName(i_datei))
            aufmAuf = FindeAufmaßOffen(wbAuf)

            ' Inserted before the chosen measurement, the new one takes over its start sheet.
            ' Inserted after it, the new one starts right behind its last sheet.
            If i_vor Then
                'nummer.startblatt+Blattzahl berechnen
                startBlatt = aufmAuf.GetStartBlattAusWorkbook
            Else
                startBlatt = aufmAuf.GetStartBlattAusWorkbook + aufmAuf.GetBlattZahl
            End If

        Catch
            'Aufmaß geschlossen, also Startblatt berechnen
            aufmgesch = FindeAufmaßGeschlossen(i_datei)
            wbAuf = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(Pfadname & "\" & aufmgesch.GetDateiname)
            aufmAuf = New AufmaßOffen(wbAuf, m_aufmaßLayout)

            If i_vor Then
                'nummer.startblatt+Blattzahl berechnen
                startBlatt = aufmAuf.GetStartBlattAusWorkbook
            Else
                startBlatt = aufmAuf.GetStartBlattAusWorkbook + aufmAuf.GetBlattZahl
            End If

            wbAuf.Close(False)
        End Try

        'Quelldatei öffnen, in das Projekt übernehmen
        Dim insertAufmaßOffen As AufmaßOffen
        Dim amWorkbook As Workbook
        Dim istAufmOffen As Boolean
        Try
            amWorkbook = GlobaleVariablen.g_ExcelApplication.Workbooks(einfügeDateiNameNachKopieren)
            istAufmOffen = True
        Catch ex As Exception
            amWorkbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(i_einfügeDatei)
            istAufmOffen = False
        End Try

        insertAufmaßOffen = New AufmaßOffen(amWorkbook, m_aufmaßLayout)
        insertAufmaßOffen.BlaetterNummerieren(startBlatt)
        insertAufmaßOffen.SetzeWerteProjektNameANBV(ProjektName, AN1, AN2, BV1, BV2)

        'neue Werte setzen
        insertAufmaßOffen.SetzeAufmaßNummer(i_nummer)
        ' startBlatt now points at the first sheet after the inserted measurement. A start of 11
        ' with 3 sheets gives 14 for the measurement that held i_nummer before.
        startBlatt += insertAufmaßOffen.GetBlattZahl

        ' This runs only when inserting before the current end. The array covers numbers i_nummer
        ' up to Count. With four measurements and i_nummer 2 it has slots 0 to 2 for numbers 2, 3
        ' and 4, each shifted up by one and renumbered from the sheet after the inserted
        ' measurement.
        If i_nummer < m_aufmaße.Count + 1 Then
            'NummernArray berechnen

            Dim nachfolgendeAufmArray(m_aufmaße.Count - i_nummer) As Aufmaß
            'Liste mit folgenden anlegen
            For Each aufm As Aufmaß In m_aufmaße.Values
                If aufm.GetAufmaßNummer >= i_nummer Then
                    nachfolgendeAufmArray(aufm.GetAufmaßNummer - i_nummer) = aufm
                End If
            Next
            AufmaßNummernAktualisieren(nachfolgendeAufmArray, 1, startBlatt)
        End If


        ' The inserted measurement is added only after the shift, so it is not in the array above
        ' and keeps i_nummer.
        m_aufmaße.Add(einfügeDateiNameNachKopieren, insertAufmaßOffen)

        'Projekt-XML aktualisieren:

        XMLSerialize(m_strProjektdatei)
        'Speichert die Projektdatei nach dem Einfügen eines Aufmaßes

        If Not istAufmOffen Then
            ' A workbook opened only for the insertion is saved and closed through SchließeDatei,
            ' which also turns its new entry into an AufmaßGeschlossen. A workbook that was
            ' already open stays open and is saved through the measurement.
            amWorkbook.Save()
            SchließeDatei(amWorkbook)
        Else
            insertAufmaßOffen.Speichern()
        End If

        m_frmAuswertung = Nothing

    End Sub

    ''' <summary>
    ''' Behandlung Ändern von Formeln auf Werten
    ''' Aufgrund Vergleich
    ''' </summary>
    ''' <param name="i_wb"></param>
    ''' <param name="i_sheet"></param>
    ''' <remarks></remarks>
    Public Sub SheetFehlerFarbeAktualisieren(ByVal i_wb As Workbook, ByVal i_sheet As Worksheet)
        Dim aufm As AufmaßOffen = FindeAufmaßOffen(i_wb)
        If Not aufm Is Nothing Then
            aufm.BlattfehlerMarkieren(i_sheet)
        End If
    End Sub


End Class

'///////////////////////////////////////////
'End Modul Projekt
'///////////////////////////////////////////
