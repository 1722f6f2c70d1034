' Builds and maintains the add-in's Excel command-bar interface: five popups appended to the
' classic worksheet menu bar, and one toolbar with icon buttons, two caption labels and two combo
' boxes for picking an LV position and a room. The constructor creates every control once.
' Office2003MenüAktualisieren then shows, hides, enables and relabels them from the active
' workbook's type, the unlock state and two user settings, and it runs again through the
' MenüAktualisieren override. Menu entries are wired with AddHandler and toolbar controls with
' WithEvents, and both kinds forward to the same base-class click methods. The two combo boxes
' page through large string arrays in blocks of 997 entries using shared offset fields. Their
' Change handlers pass the chosen text to m_controler while Excel events are switched off.
Imports System.Math
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Office = Microsoft.Office
Imports AufmassAddIn.GlobaleVariablen

Partial Public Class BenutzerOberflaecheMenue
    Inherits BenutzerOberflaeche

#Region "Attribute"

    ''' <summary>
    ''' Menu entries created by MenueButtonEinfuegen. They are kept as fields so that
    ''' Office2003MenüAktualisieren can later change Visible, Enabled, State or Caption on some of
    ''' them, such as the import, register, lock and "show" entries.
    ''' </summary>
    Private mbLVPositionenUebernehmen As Office.Core.CommandBarButton
    Private mbRLRaeumeUebernehmen As Office.Core.CommandBarButton
    Private mbRegistrieren As Office.Core.CommandBarButton
    Private mbuttonAufmaßImport As Office.Core.CommandBarButton
    Private mbuttonLVImportAcad As Office.Core.CommandBarButton
    Private mbuttonLVImportGAEB As Office.Core.CommandBarButton
    Private mbuttonZwischensumme As Office.Core.CommandBarButton
    Private mbuttonAuswertung As Office.Core.CommandBarButton
    Private mbuttonRLImport As Office.Core.CommandBarButton
    Private mbuttonExportDA11Ekurz As Office.Core.CommandBarButton
    Private mbuttonExportDA11ERaum As Office.Core.CommandBarButton
    Private mbuttonExportDA11kurz As Office.Core.CommandBarButton
    Private mbuttonExportDA11Raum As Office.Core.CommandBarButton
    Private mbuttonBlattLöschen As Office.Core.CommandBarButton
    Private mbuttonNeuesBlatt As Office.Core.CommandBarButton
    Private mbuttonDrucken As Office.Core.CommandBarButton
    Private mbuttonDAImport As Office.Core.CommandBarButton
    Private mbuttonBlattImport As Office.Core.CommandBarButton
    Private mbuttonEinstellungen As Office.Core.CommandBarButton
    Private mbuttonInfo As Office.Core.CommandBarButton
    Private mbuttonBlattKopieren As Office.Core.CommandBarButton
    Private mbuttonNeuesAufmaß As Office.Core.CommandBarButton
    Private mbuttonNeuesProjekt As Office.Core.CommandBarButton
    Private mbuttonEPICEinstellungen As Office.Core.CommandBarButton
    Private mbuttonBaustellenaufmaß As Office.Core.CommandBarButton
    Private mbuttonKommentareInRaumfeldUebernehmen As Office.Core.CommandBarButton
    Private mbuttonRLAnzeigen As Office.Core.CommandBarButton
    Private mbuttonForecastAnzeigen As Office.Core.CommandBarButton
    Private mbuttonAMAnzeigen As Office.Core.CommandBarButton
    Private mbuttonLVAnzeigen As Office.Core.CommandBarButton
    Private mbuttonExportDA12kurz As Office.Core.CommandBarButton
    Private mbuttonExportDA11S As Office.Core.CommandBarButton
    Private mbuttonExportX31 As Office.Core.CommandBarButton
    Private mbuttonAufmassAbschließen As Office.Core.CommandBarButton

    ''' <summary>
    ''' Disabled caption-style buttons that act as the "Raum:" and "Position:" labels in front of
    ''' the combo boxes. AufmaßToolbarButtonsBlenden shows and hides them together with their combo
    ''' boxes.
    ''' </summary>
    Private lblRaum As Office.Core.CommandBarButton
    Private lblPosition As Office.Core.CommandBarButton
    ''' <summary>
    ''' The toolbar is created with the Temporary flag, so it and every control on it disappear when
    ''' Excel closes. They are rebuilt in full by the next constructor call.
    ''' </summary>
    Private myToolbar As Office.Core.CommandBar
    ''' <summary>
    ''' WithEvents lets the Handles clauses on Positionsauswahl and Raumauswahl receive each Change
    ''' of the two combo boxes.
    ''' </summary>
    Private WithEvents cbxPosition As Office.Core.CommandBarComboBox
    Private WithEvents cbxRaum As Office.Core.CommandBarComboBox
    ''' <summary>
    ''' Toolbar buttons whose Click is bound through Handles clauses further down.
    ''' m_btnForecastzeigen is only assigned when KommentareSiemens is set at construction;
    ''' otherwise it stays Nothing.
    ''' </summary>
    Private WithEvents m_btnAMzeigen As Office.Core.CommandBarButton
    Private WithEvents m_btnRLzeigen As Office.Core.CommandBarButton
    Private WithEvents m_btnLVzeigen As Office.Core.CommandBarButton
    Private WithEvents m_btnForecastzeigen As Office.Core.CommandBarButton
    Private WithEvents m_btnBlattLöschen As Office.Core.CommandBarButton
    Private WithEvents m_btnNeuesBlatt As Office.Core.CommandBarButton
    Private WithEvents m_btnKommentarEinfuegen As Office.Core.CommandBarButton
    Private WithEvents m_btnRLRäumeÜbernehmen As Office.Core.CommandBarButton
    Private WithEvents m_btnLVPosÜbernehmen As Office.Core.CommandBarButton
    Private WithEvents m_btnDrucken As Office.Core.CommandBarButton
    Private WithEvents m_btnZwischensumme As Office.Core.CommandBarButton
    Private WithEvents m_btnNächstesAufmaß As Office.Core.CommandBarButton

    ''' <summary>
    ''' Nested "Import" popup inside the Aufmaß menu. It holds the DA11 and sheet import entries.
    ''' </summary>
    Private mpunktImport As Office.Core.CommandBarPopup
    ''' <summary>
    ''' These are the top-level popups on the menu bar. The EPIC popup is made visible once in
    ''' MenüAnlegen, and the update routine never hides it. The other four follow the workbook type
    ''' and the unlock state.
    ''' </summary>
    Private puMenueUeberpunktEPIC As Office.Core.CommandBarPopup   'Popups, die die Editmenüpunkte enthalten
    Private puMenueUeberpunktProjekt As Office.Core.CommandBarPopup
    Private puMenueUeberpunktAufmaß As Office.Core.CommandBarPopup
    Private puMenueUeberpunktLV As Office.Core.CommandBarPopup
    Private puMenueUeberpunktRL As Office.Core.CommandBarPopup

    'Diese Konstruktion ist notwendig, damit man den Bereich scrollen kann, ohne den Auswahlwert zu ändern
    Private m_posOffset As Int32 = -1
    ''' <summary>
    ''' Paging offsets. An offset is the array index just before the first entry shown, so the
    ''' starting value -1 makes the first page begin at index 0. Each "vorherige"/"weitere" choice
    ''' moves the offset by MaxInDropdown - 3.
    ''' </summary>
    Private m_raumOffset As Int32 = -1
    ''' <summary>
    ''' Total number of rows allowed in a dropdown, including the prompt, "vorherige" and "weitere"
    ''' rows. That leaves 1000 - 3 = 997 data rows per page, which is also the paging step.
    ''' </summary>
    Private m_posMaxInDropdown As Int32 = 1000 'Maximalanzahl anzeigbarer Positionen im Dropdown
    Private m_raumMaxInDropdown As Int32 = 1000
    ''' <summary>
    ''' Full lists built by ToDropdownStringArray. They are kept between calls so that paging can
    ''' rebuild the visible page without asking the controller again.
    ''' </summary>
    Private m_arrLV() As String
    Private m_arrRL() As String

    ''' <summary>
    ''' These captions are also control values. The Change handlers compare the combo box Text
    ''' against them to tell the prompt and the paging rows from a real choice, so editing a string
    ''' changes both the display and the check.
    ''' </summary>
    Private m_vorherigePositionenString As String = "vorherige Positionen..."
    Private m_weiterePositionenString As String = "weitere Positionen..."
    Private m_positionWählen As String = "Position wählen"

    Private m_vorherigeRäumeString As String = "vorherige Räume..."
    Private m_weitereRäumeString As String = "weitere Räume..."
    Private m_raumWählen As String = "Raum wählen"

    ''' <summary>
    ''' Passed to LV.ToDropdownStringArray when the position list is built. The room list takes no
    ''' filter.
    ''' </summary>
    Private m_filtertext As String = ""
#End Region 'Attribute

#Region "Properties"

    ''' <summary>
    ''' Set in the constructor before any popup is added. MenueLeistePopupEinfuegen appends to this
    ''' bar.
    ''' </summary>
    Private menueleiste As Office.Core.CommandBar 'Referenz auf die Office-2003-Menueleiste


#End Region 'Properties

#Region "Methoden"

    'Konstruktor

    Public Sub New()

        'Im Konstruktor wird der Zeiger auf die Menüleiste und die Menüpunkte eingerichtet.
        'Aufgerufene Prozedur: MenüAnlegen. Hinzu kommt nur eine Initialisierung.

        MyBase.New()
        ' Must run before MenüAnlegen, because every top-level popup is added to this built-in
        ' Excel menu bar.
        Me.menueleiste = g_ExcelApplication.CommandBars.Item("Worksheet Menu Bar")
        ' Creates all menus and toolbar controls, then applies the first visibility pass for the
        ' currently active workbook.
        Me.MenüAnlegen()

    End Sub

#Region "Menü anlegen"

    ''' <summary>
    ''' Creates the toolbar first, because each area builder below adds its buttons to myToolbar. It
    ''' then builds the five menus and finally runs the visibility update, which touches controls
    ''' from every area and so must come last.
    ''' </summary>
    Private Sub MenüAnlegen()
        'Erzeugt das Aufmaß-Menü, d.h. die Button und Popupeinträge

        With g_ExcelApplication.CommandBars

            'Die gesamte Symbolleiste erzeugen
            myToolbar = .Add("EPIC Symbolleiste", MsoBarPosition.msoBarTop, , True)

            'Befehlsschaltflächen für die verschiedenen Arbeitsbereiche erzeugen
            LVMenüAnlegen()
            ' Each builder appends its popup at the right end of the menu bar and then adds its
            ' toolbar buttons. Both the popup order and the toolbar order therefore follow this
            ' call order: LV, RL, Aufmaß, Projekt, with EPIC last and without toolbar buttons.
            RLMenüAnlegen()
            AufmaßMenüAnlegen()
            ProjektMenüAnlegen()
            EPICMenüAnlegen()
            ' The EPIC popup stays visible from here on. New project, project import, settings,
            ' info and unlocking therefore remain reachable even with no project workbook open or
            ' without an unlock.
            puMenueUeberpunktEPIC.Visible = True

            'die Menüpunkte in der 2003-Menüleiste einhängen
            Office2003MenüAktualisieren()

            ' Logged only after all controls exist and the first visibility pass has succeeded.
            m_logger.SendeDebugNachricht("GUI", "AufmassmenueAnlegen fertig", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        End With
    End Sub

#Region "Menüpunkte anlegen"
    ''' <summary>
    ''' Hängt ein temporäres Popup an das Ende der Office-2003-Menüleiste an.
    ''' </summary>
    Private Function MenueLeistePopupEinfuegen(ByVal Caption As String) As Office.Core.CommandBarPopup
        ' With Temporary set, Office removes the popup when Excel closes. Entries added into it
        ' later need no Temporary flag of their own.
        Dim popup As Office.Core.CommandBarPopup = menueleiste.Controls.Add(Type:=Office.Core.MsoControlType.msoControlPopup, Temporary:=True)
        popup.Caption = Caption
        Return popup
    End Function

    ''' <summary>
    ''' Builds the LV popup with two import entries and the "take over marked positions" entry, then
    ''' the matching toolbar button. The menu entry and the toolbar button both end in
    ''' LVPositionenÜbernehmenClick.
    ''' </summary>
    Private Sub LVMenüAnlegen()
        puMenueUeberpunktLV = MenueLeistePopupEinfuegen("LV")
        mbuttonLVImportGAEB = MenueButtonEinfuegen(puMenueUeberpunktLV, "LV aus GAEB importieren")
        AddHandler mbuttonLVImportGAEB.Click, AddressOf mbLVImportierenGAEB_Click
        mbuttonLVImportAcad = MenueButtonEinfuegen(puMenueUeberpunktLV, "LV aus Textdatei importieren")
        AddHandler mbuttonLVImportAcad.Click, AddressOf mbLVImportierenAcad_Click
        ' The trailing True is BeginGroup, which draws a separator line above this entry.
        mbLVPositionenUebernehmen = MenueButtonEinfuegen(puMenueUeberpunktLV, "Markierte Positionen übernehmen", , , True)
        AddHandler mbLVPositionenUebernehmen.Click, AddressOf mbLVPositionenUebernehmen_Click
        LVToolbarButtonsAnlegen()
    End Sub

    ''' <summary>
    ''' Builds the RL popup with the Excel import and "take over marked rooms", then the RL toolbar
    ''' button. Both the menu entry and the button call RäumeÜbernehmenClick.
    ''' </summary>
    Private Sub RLMenüAnlegen()
        puMenueUeberpunktRL = MenueLeistePopupEinfuegen("RL")
        mbuttonRLImport = MenueButtonEinfuegen(puMenueUeberpunktRL, "RL aus Excel importieren")
        AddHandler mbuttonRLImport.Click, AddressOf mbRLImportExcel_Click
        mbRLRaeumeUebernehmen = MenueButtonEinfuegen(puMenueUeberpunktRL, "Markierte Räume übernehmen", , , True)
        AddHandler mbRLRaeumeUebernehmen.Click, AddressOf mbRLRaeumeUebernehmen_Click
        RLToolbarButtonsAnlegen()
    End Sub

    ''' <summary>
    ''' Builds the Aufmaß popup with the sheet commands, the lock entry and two nested popups.
    ''' Import holds DA11 and sheet import; Export holds seven export formats. It then adds the
    ''' Aufmaß part of the toolbar, including both combo boxes.
    ''' </summary>
    Private Sub AufmaßMenüAnlegen()
        puMenueUeberpunktAufmaß = MenueLeistePopupEinfuegen("Aufmaß")
        mbuttonNeuesBlatt = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Neues Blatt")
        AddHandler mbuttonNeuesBlatt.Click, AddressOf mbNeuesBlatt_Click
        mbuttonBlattLöschen = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Blatt löschen")
        AddHandler mbuttonBlattLöschen.Click, AddressOf mbBlattLoeschen_Click
        mbuttonBlattKopieren = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Blatt kopieren")
        AddHandler mbuttonBlattKopieren.Click, AddressOf mbBlattKopieren_Click
        mbuttonZwischensumme = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Zwischensumme")
        AddHandler mbuttonZwischensumme.Click, AddressOf mbZwischensumme_Click
        mbuttonDrucken = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Drucken")
        AddHandler mbuttonDrucken.Click, AddressOf mbAufmassDrucken_Click
        mbuttonKommentareInRaumfeldUebernehmen = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Kommentare in Raumfeld übernehmen", , , True)
        AddHandler mbuttonKommentareInRaumfeldUebernehmen.Click, AddressOf mbKommentareInRaumfeldUebernehmen_Click
        ' The caption and pressed state of this entry are rewritten on every update from
        ' IstAufmassAbgeschlossen. It is visible only with KommentareSiemens.
        mbuttonAufmassAbschließen = MenueButtonEinfuegen(puMenueUeberpunktAufmaß, "Aufmaß sperren")
        AddHandler mbuttonAufmassAbschließen.Click, AddressOf mbuttonAufmassAbschließen_Click
        ' The True starts a separator group, so Import and Export sit below a line. The Export
        ' popup is only a local, because the update routine never changes it.
        mpunktImport = MenuePopupEinfuegen(puMenueUeberpunktAufmaß, "Import", True)
        mbuttonDAImport = MenueButtonEinfuegen(mpunktImport, "DA11 importieren")
        AddHandler mbuttonDAImport.Click, AddressOf mbDAImport_Click
        mbuttonBlattImport = MenueButtonEinfuegen(mpunktImport, "Blätter importieren")
        AddHandler mbuttonBlattImport.Click, AddressOf mbAufmaßBlätterImport_Click
        Dim mpunktExport As Office.Core.CommandBarPopup = MenuePopupEinfuegen(puMenueUeberpunktAufmaß, "Export")
        mbuttonExportDA11Raum = MenueButtonEinfuegen(mpunktExport, "DA11 mit Räumen")
        ' The "with rooms" and "without rooms" entries share one base method. True or False
        ' selects the variant, and the DA11E pair below follows the same pattern.
        AddHandler mbuttonExportDA11Raum.Click, AddressOf mbExportDA11Raum_Click
        mbuttonExportDA11kurz = MenueButtonEinfuegen(mpunktExport, "DA11 ohne Räume")
        AddHandler mbuttonExportDA11kurz.Click, AddressOf mbExportDA11Kurz_Click
        mbuttonExportDA11ERaum = MenueButtonEinfuegen(mpunktExport, "DA11E mit Räumen")
        AddHandler mbuttonExportDA11ERaum.Click, AddressOf mbExportDA11ERaum_Click
        mbuttonExportDA11Ekurz = MenueButtonEinfuegen(mpunktExport, "DA11E ohne Räume")
        AddHandler mbuttonExportDA11Ekurz.Click, AddressOf mbExportDA11EKurz_Click
        mbuttonExportDA12kurz = MenueButtonEinfuegen(mpunktExport, "DA12")
        AddHandler mbuttonExportDA12kurz.Click, AddressOf mbExportDA12Kurz_Click
        ' DA11S is shown or hidden on each update depending on the DA11Siemens user setting.
        mbuttonExportDA11S = MenueButtonEinfuegen(mpunktExport, "DA11S")
        AddHandler mbuttonExportDA11S.Click, AddressOf mbExportDA11S_Click
        mbuttonExportX31 = MenueButtonEinfuegen(mpunktExport, "GAEB XML X31")
        AddHandler mbuttonExportX31.Click, AddressOf mbuttonExportX31_Click
        AufmaßToolbarButtonsAnlegen()
    End Sub

    ''' <summary>
    ''' Builds the Projekt popup with settings, next Aufmaß, the four "show" entries, evaluation and
    ''' site measurement, then the project toolbar buttons.
    ''' </summary>
    Private Sub ProjektMenüAnlegen()
        puMenueUeberpunktProjekt = MenueLeistePopupEinfuegen("Projekt")
        mbuttonEinstellungen = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "Projekteinstellungen")
        AddHandler mbuttonEinstellungen.Click, AddressOf mbEinstellungen_Click
        mbuttonNeuesAufmaß = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "Nächstes Aufmaß")
        AddHandler mbuttonNeuesAufmaß.Click, AddressOf mbNeuesAufmaß_Click
        ' The "show" entries are hidden while their own workbook type is active, because switching
        ' to the workbook already shown makes no sense. The Forecast entry is only handled when
        ' KommentareSiemens is set.
        mbuttonAMAnzeigen = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "Aufmaß anzeigen", , , True)
        AddHandler mbuttonAMAnzeigen.Click, AddressOf mbAMAnzeigen_Click
        mbuttonLVAnzeigen = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "LV anzeigen")
        AddHandler mbuttonLVAnzeigen.Click, AddressOf mbLVAnzeigen_Click
        mbuttonRLAnzeigen = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "RL anzeigen")
        AddHandler mbuttonRLAnzeigen.Click, AddressOf mbRLAnzeigen_Click
        mbuttonForecastAnzeigen = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "Forecast anzeigen")
        AddHandler mbuttonForecastAnzeigen.Click, AddressOf mbForecastAnzeigen_Click
        mbuttonAuswertung = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "Auswertung", , , True)
        AddHandler mbuttonAuswertung.Click, AddressOf mbAuswertung_Click
        mbuttonBaustellenaufmaß = MenueButtonEinfuegen(puMenueUeberpunktProjekt, "Baustellenaufmaß")
        AddHandler mbuttonBaustellenaufmaß.Click, AddressOf mbBaustellenaufmaß_Click
        ProjektToolbarButtonsAnlegen()
    End Sub

    ''' <summary>
    ''' Builds the always-visible EPIC popup. It adds no toolbar buttons.
    ''' </summary>
    Private Sub EPICMenüAnlegen()
        puMenueUeberpunktEPIC = MenueLeistePopupEinfuegen("EPIC Aufmaß")
        mbuttonNeuesProjekt = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "Neues Projekt")
        AddHandler mbuttonNeuesProjekt.Click, AddressOf mbNeuesProjekt_Click
        mbuttonAufmaßImport = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "Projekt importieren")
        AddHandler mbuttonAufmaßImport.Click, AddressOf mbAufmassImportieren_Click
        ' The two X31 entries are not stored in fields, so the update routine never changes their
        ' visibility or state.
        Dim mbuttonX31Export As Office.Core.CommandBarButton = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "X31 Export Aufmaßblätter", , , True)
        AddHandler mbuttonX31Export.Click, AddressOf mbIxdalinX31Export_Click
        Dim mbuttonX31Import As Office.Core.CommandBarButton = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "X31 Import Aufmaßblätter")
        AddHandler mbuttonX31Import.Click, AddressOf mbIxdalinX31Import_Click
        mbuttonEPICEinstellungen = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "Einstellungen", , , True)
        AddHandler mbuttonEPICEinstellungen.Click, AddressOf mbuttonEPICEinstellungen_Click
        mbuttonInfo = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "Info")
        AddHandler mbuttonInfo.Click, AddressOf mbInfo_Click
        ' Hidden by the update as soon as IstUnbegrenztFreigeschaltet reports an unlimited unlock.
        mbRegistrieren = MenueButtonEinfuegen(puMenueUeberpunktEPIC, "Freischalten")
        AddHandler mbRegistrieren.Click, AddressOf mbRegistrieren_Click
    End Sub
#End Region

#Region "Toolbar-Buttons anlegen"
    ''' <summary>
    ''' Shows the toolbar button only while an LV workbook is active. The update passes True only
    ''' for WorkbookTyp.LV.
    ''' </summary>
    Private Sub LVToolbarButtonsBlenden(ByVal i_ein As Boolean)
        'blendet die LV-Toolbar-Buttons ein bzw. aus
        m_btnLVPosÜbernehmen.Visible = i_ein
    End Sub

    ''' <summary>
    ''' This button uses the same FaceId as the RL button, so the two look alike. At most one of
    ''' them is visible at a time, because each is shown only for its own workbook type.
    ''' </summary>
    Private Sub LVToolbarButtonsAnlegen()

        With myToolbar.Controls

            'Positionen importieren
            m_btnLVPosÜbernehmen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnLVPosÜbernehmen
                .Caption = "Markierte Positionen übernehmen"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 159
                .BeginGroup = True
                .TooltipText = "Markierte Positionen übernehmen"
                .DescriptionText = "übernimmt die markierten Positionen in das Aufmaß"
                .Visible = True
            End With

        End With

    End Sub

    ''' <summary>
    ''' Counterpart of LVToolbarButtonsBlenden. The update passes True only for WorkbookTyp.RL.
    ''' </summary>
    Private Sub RLToolbarButtonsBlenden(ByVal i_ein As Boolean)
        'blendet die RL-Toolbar-Buttons ein bzw. aus
        m_btnRLRäumeÜbernehmen.Visible = i_ein

    End Sub

    ''' <summary>
    ''' Called by the update only when KommentareSiemens is set. Toolbar buttons added for Forecast
    ''' workbooks would be toggled here.
    ''' </summary>
    Private Sub ForecastToolbarButtonsBlenden(ByVal i_ein As Boolean)
        'blendet die Forecast-Toolbar-Buttons ein bzw. aus (noch keine Buttons vorhanden)
    End Sub

    ''' <summary>
    ''' Creates the single RL toolbar button. BeginGroup puts a separator before it on the toolbar.
    ''' </summary>
    Private Sub RLToolbarButtonsAnlegen()

        With myToolbar.Controls

            'RL-Räume übernehmen
            m_btnRLRäumeÜbernehmen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnRLRäumeÜbernehmen
                .Caption = "Markierte Räume übernehmen"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 159
                .BeginGroup = True
                .TooltipText = "Markierte Räume übernehmen"
                .DescriptionText = "übernimmt die markierten Räume in das Aufmaß"
                .Visible = True
            End With

        End With

    End Sub

    ''' <summary>
    ''' Adds, left to right, the position label and combo box, the room label and combo box, then
    ''' comment, new sheet, delete, print and subtotal. The labels and combo boxes are added without
    ''' Temporary but still vanish with the temporary toolbar.
    ''' </summary>
    Private Sub AufmaßToolbarButtonsAnlegen()

        With myToolbar.Controls

            'Position-Label
            lblPosition = .Add(Type:=Office.Core.MsoControlType.msoControlButton)
            With lblPosition
                .BeginGroup = True
                .Caption = "Position:"
                ' Disabled so that clicking does nothing. The caption style shows only the text,
                ' which makes the button work as a static label.
                .Enabled = False
                .Style = MsoButtonStyle.msoButtonCaption
            End With

            'Positionsauswahl-Dropdown
            cbxPosition = .Add(Type:=Office.Core.MsoControlType.msoControlComboBox)
            With cbxPosition
                ' The open list is wider than the 200-point box so that long entries stay
                ' readable. Entries are cut to 100 characters in PositionsauswahlAktualisieren.
                .DropDownWidth = 500
                .Caption = "Positionsauswahl"
                .DropDownLines = 20
                .Width = 200
                .Style = MsoComboStyle.msoComboNormal
                .DescriptionText = "Wählen Sie die einzufügende LV-Position aus"
            End With

            'Raum-Label
            lblRaum = .Add(Type:=Office.Core.MsoControlType.msoControlButton)
            With lblRaum
                .Caption = "Raum:"
                .Enabled = False
                .Style = MsoButtonStyle.msoButtonCaption

            End With

            'Raumauswahl-Dropdown
            cbxRaum = .Add(Type:=Office.Core.MsoControlType.msoControlComboBox)
            With cbxRaum
                .DropDownWidth = 300
                .Caption = "Raumauswahl"
                .DropDownLines = 20
                .Width = 200
                .Style = MsoComboStyle.msoComboNormal
                .DescriptionText = "Wählen Sie die einzufügende Raumnummer aus"
            End With

            'Kommentar eintragen
            m_btnKommentarEinfuegen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnKommentarEinfuegen
                .Caption = "Kommentar einfügen"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 1758
                .BeginGroup = True
                .TooltipText = "Kommentar zur markierten Zelle eintragen"
                .DescriptionText = "Kommentar einfügen"
                .Visible = True
            End With

            'Neues Aufmaß anlegen (Tabellenblatt kopieren)
            m_btnNeuesBlatt = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnNeuesBlatt
                .Caption = "Neues Blatt"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 583
                .BeginGroup = True
                .TooltipText = "Neues Aufmaßblatt anlegen"
                .DescriptionText = "Neues Aufmaßblatt anlegen"
                .Visible = True
            End With

            'Aufmaß löschen
            m_btnBlattLöschen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnBlattLöschen
                .Caption = "Blatt löschen"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 358
                .TooltipText = "Aufmaßblatt löschen"
                .DescriptionText = "Aufmaßblatt löschen"
                .Visible = True
            End With

            'Aufmaß drucken
            m_btnDrucken = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnDrucken
                .Caption = "Drucken"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 4
                .TooltipText = "Aufmaß drucken"
                .DescriptionText = "zeigt die Druckvorschau für das Aufmaß an"
                .Visible = True
            End With

            'zwischensumme berechnen
            m_btnZwischensumme = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnZwischensumme
                .Caption = "Zwischensumme"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 226
                .TooltipText = "Zwischensumme berechnen"
                .DescriptionText = "Zwischensumme berechnen"
                .Visible = True
            End With

        End With

    End Sub

    ''' <summary>
    ''' Shows or hides the whole Aufmaß block, including both labels and combo boxes. The update
    ''' calls it with True only for WorkbookTyp.Aufmaß.
    ''' </summary>
    Private Sub AufmaßToolbarButtonsBlenden(ByVal i_ein As Boolean)
        m_btnZwischensumme.Visible = i_ein
        m_btnDrucken.Visible = i_ein
        m_btnBlattLöschen.Visible = i_ein
        m_btnNeuesBlatt.Visible = i_ein
        ' Without KommentareSiemens the comment button is left as the update set it just before,
        ' which is hidden, so showing the Aufmaß block cannot reveal it. With the setting on but a
        ' non-Aufmaß workbook, this line hides it again.
        If Benutzereinstellungen.GetInstance.KommentareSiemens Then m_btnKommentarEinfuegen.Visible = i_ein
        lblRaum.Visible = i_ein
        cbxRaum.Visible = i_ein
        lblPosition.Visible = i_ein
        cbxPosition.Visible = i_ein
    End Sub

    ''' <summary>
    ''' Adds the Aufmaß, LV, RL and optional Forecast switch buttons plus "next Aufmaß". The Aufmaß
    ''' button starts a new toolbar group.
    ''' </summary>
    Private Sub ProjektToolbarButtonsAnlegen()

        With myToolbar.Controls

            'Aufmaß anzeigen
            m_btnAMzeigen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnAMzeigen
                .Caption = "Aufmaß"
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .FaceId = 3160
                .TooltipText = "zurück zum Aufmaß"
                .DescriptionText = "zeigt das Aufmaß an"
                .BeginGroup = True
                .Visible = True
            End With

            'LV anzeigen
            m_btnLVzeigen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnLVzeigen
                .Style = MsoButtonStyle.msoButtonCaption
                .Caption = "LV"
                .TooltipText = "LV anzeigen"
                .DescriptionText = "Zeigt das zugehörige LV an"
                .Visible = True
            End With

            'RL anzeigen
            m_btnRLzeigen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            With m_btnRLzeigen
                .Style = MsoButtonStyle.msoButtonCaption
                .Caption = "RL"
                .TooltipText = "Raumliste anzeigen"
                .DescriptionText = "Zeigt die zugehörige Raumliste an"
                .Visible = True
            End With

            'Forecast anzeigen
            If Benutzereinstellungen.GetInstance.KommentareSiemens Then
                ' Created only when KommentareSiemens is set. Every access to this field in this
                ' file is guarded by the same setting, which keeps it from being used while
                ' Nothing.
                m_btnForecastzeigen = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
                With m_btnForecastzeigen
                    .Style = MsoButtonStyle.msoButtonCaption
                    .Caption = "Forecast"
                    .TooltipText = "Forecast anzeigen"
                    .DescriptionText = "Zeigt die Forecast-Datei an"
                    .Visible = True
                End With
            End If

            'Nächstes Aufmaß erstellen (neues Aufmaßblatt aus einem Template heraus)
            m_btnNächstesAufmaß = .Add(Type:=Office.Core.MsoControlType.msoControlButton, Temporary:=True)
            ' Calls NeuesAufmaßClick, the same method as the "Nächstes Aufmaß" entry in the
            ' Projekt menu.
            With m_btnNächstesAufmaß
                .Caption = "Nächstes Aufmaß"
                .Style = MsoButtonStyle.msoButtonIcon
                .FaceId = 173
                .TooltipText = "Nächstes Aufmaß zum Projekt erstellen"
                .DescriptionText = "Nächstes Aufmaß zum Projekt erstellen"
                .Visible = True
            End With

        End With

    End Sub

    ''' <summary>
    ''' Toggles all project switch buttons together. The Forecast button is only touched when
    ''' KommentareSiemens is set, because only then does it exist.
    ''' </summary>
    Private Sub ProjektToolbarButtonsBlenden(ByVal i_ein As Boolean)
        'blendet die Projekt-Toolbar-Buttons ein bzw. aus
        m_btnAMzeigen.Visible = i_ein

        m_btnLVzeigen.Visible = i_ein

        m_btnRLzeigen.Visible = i_ein

        If Benutzereinstellungen.GetInstance().KommentareSiemens Then
            m_btnForecastzeigen.Visible = i_ein
        End If

        m_btnNächstesAufmaß.Visible = i_ein

    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Derives the visible state of all controls from three inputs: the workbook type, whether any
    ''' unlock exists, and the two user settings. It assigns each relevant property on every run
    ''' rather than relying on earlier state, so calling it repeatedly is fine and brings the
    ''' controls back in line.
    ''' </summary>
    Private Sub Office2003MenüAktualisieren()

        'entsprechend des WorkbookTypes werden alle Menüpunkte aktualisiert

        '1.Schritt: WorkbookTyp laden
        Dim Typ As Projekt.WorkbookTyp = Me.GetWorkbookTyp()
        ' Both values are computed before the Try. A failure while reading them is therefore not
        ' wrapped by the Catch below and reaches the caller unchanged.
        Dim FreischaltungVorhanden As Boolean = (m_freigeschaltetUnbegrenzt OrElse m_freischaltung.IstFreigeschaltet())

        Try

            'Kommentar-Button und Abschließen-Button sind nur mit Kommentarrechten sichtbar
            If Benutzereinstellungen.GetInstance.KommentareSiemens Then

                ' Set before the type-dependent block on purpose. For Aufmaß workbooks,
                ' AufmaßToolbarButtonsBlenden may change the comment button again, and the later
                ' assignment wins.
                m_btnKommentarEinfuegen.Visible = True
                mbuttonAufmassAbschließen.Visible = True

            Else
                'Kommentar-Button nur mit Kommentarerechten zu sehen
                m_btnKommentarEinfuegen.Visible = False
                mbuttonAufmassAbschließen.Visible = False

            End If

            'in den Abschließen-Button wird eingefügt, dass dieser gedrückt ist, wenn das Aufmass abgeschlossen ist
            If IstAufmassAbgeschlossen() Then
                ' msoButtonDown draws the entry as pressed. Together with the caption, this shows
                ' that the next click will unlock instead of lock.
                mbuttonAufmassAbschließen.State = MsoButtonState.msoButtonDown
                mbuttonAufmassAbschließen.Caption = "Aufmaß entsperren"
            Else
                mbuttonAufmassAbschließen.State = MsoButtonState.msoButtonUp
                mbuttonAufmassAbschließen.Caption = "Aufmaß sperren"
            End If

            'Aufmaß importieren: Ist man nicht freigeschaltet, kann man kein neues Aufmaß anlegen --> können wir nicht 
            'verständlich erklären, warum genau der Button jetzt disabled ist
            If Not FreischaltungVorhanden Then
                ' Without any unlock, new projects cannot be created or imported, so both entries
                ' stay visible but greyed out.
                mbuttonAufmaßImport.Enabled = False
                mbuttonNeuesProjekt.Enabled = False
            Else
                mbuttonAufmaßImport.Enabled = True
                mbuttonNeuesProjekt.Enabled = True
            End If

            If m_freischaltung.IstUnbegrenztFreigeschaltet() Then ' Die Freischaltung überschreibt alles
                mbRegistrieren.Visible = False
            Else
                ' Shown for users with no unlock or only a limited one, so that they can unlock
                ' further.
                mbRegistrieren.Visible = True
            End If

            'wenn wir freigeschaltet sind
            If FreischaltungVorhanden Then

                'Wenn kein gültiger Workbookyp anliegt, ist die gesamte Symbolleiste unsichtbar
                If Typ = Projekt.WorkbookTyp.Kein Then

                    'alle Elemente ausblenden
                    myToolbar.Visible = False
                    ' For WorkbookTyp.Kein the toolbar and the four area popups are hidden. The
                    ' blocks below still run for Kein and set button states, but those controls
                    ' sit inside hidden containers.
                    puMenueUeberpunktAufmaß.Visible = False
                    puMenueUeberpunktProjekt.Visible = False
                    puMenueUeberpunktLV.Visible = False
                    puMenueUeberpunktRL.Visible = False

                Else

                    'ansonsten ist die gesamte Symbolleiste sichtbar
                    myToolbar.Visible = True
                    ' The Projekt popup appears for any recognised workbook type. The Aufmaß, LV
                    ' and RL popups are decided separately below.
                    puMenueUeberpunktProjekt.Visible = True

                End If

                'das Aufmaß-Auswahlmenü einblenden, wenn wir ein Aufmaß haben
                If Typ = Projekt.WorkbookTyp.Aufmaß Then

                    'Menu einblenden
                    puMenueUeberpunktAufmaß.Visible = True

                    'Symbolleiste links einblenden
                    Me.PositionsAuswahlfeldFüllen()
                    ' Both combo boxes are refilled from the active workbook before the Aufmaß
                    ' block is shown, so switching workbooks always brings in that project's
                    ' positions and rooms.
                    Me.RaumAuswahlfeldFüllen()
                    Me.AufmaßToolbarButtonsBlenden(True)

                    'Projekt-Toolbar-Button ausblenden
                    Me.m_btnAMzeigen.Visible = False
                    mbuttonAMAnzeigen.Visible = False

                Else
                    'ansonsten Menü und Symbolleiste links ein- bzw. ausblenden
                    puMenueUeberpunktAufmaß.Visible = False
                    Me.AufmaßToolbarButtonsBlenden(False)

                    'Projekt-Toolbar-Button einblenden
                    Me.m_btnAMzeigen.Visible = True
                    mbuttonAMAnzeigen.Visible = True

                End If

                ' DA11S export is offered only with the DA11Siemens user setting. The setting is
                ' read on each update, so changing it takes effect on the next refresh.
                If Benutzereinstellungen.GetInstance().DA11Siemens Then
                    mbuttonExportDA11S.Visible = True
                Else
                    mbuttonExportDA11S.Visible = False
                End If

                'das LV-Auswahlmenü einblenden, wenn wir ein LV haben
                If Typ = Projekt.WorkbookTyp.LV Then

                    'Menüpunkte einblenden
                    puMenueUeberpunktLV.Visible = True

                    'Projekt-Toolbar-Button ausblenden
                    Me.m_btnLVzeigen.Visible = False
                    ' As with the Aufmaß, the entry and button that switch to the LV are hidden
                    ' while the LV itself is active.
                    Me.mbuttonLVAnzeigen.Visible = False

                    Me.LVToolbarButtonsBlenden(True)

                Else

                    'ansonsten Menüpunkte ausblenden
                    puMenueUeberpunktLV.Visible = False

                    'Projekt-Toolbar-Button einblenden
                    Me.m_btnLVzeigen.Visible = True
                    Me.mbuttonLVAnzeigen.Visible = True

                    Me.LVToolbarButtonsBlenden(False)

                End If

                'das RL-Auswahlmenü einblenden, wenn wir eine RL haben
                If Typ = Projekt.WorkbookTyp.RL Then

                    'Menüpunkte einblenden
                    puMenueUeberpunktRL.Visible = True

                    'Projekt-Toolbar-Button ausblenden
                    Me.m_btnRLzeigen.Visible = False
                    ' Same rule for the room list: its "show" controls are hidden while an RL
                    ' workbook is active.
                    Me.mbuttonRLAnzeigen.Visible = False

                    Me.RLToolbarButtonsBlenden(True)

                Else

                    'ansonsten Menüpunkte ausblenden
                    puMenueUeberpunktRL.Visible = False

                    'Projekt-Toolbar-Button einblenden
                    Me.m_btnRLzeigen.Visible = True
                    Me.mbuttonRLAnzeigen.Visible = True

                    Me.RLToolbarButtonsBlenden(False)

                End If

                'das Forecast-Auswahlmenü einblenden, wenn wir eine Forecast-Datei haben
                If Benutzereinstellungen.GetInstance().KommentareSiemens Then
                    ' Checked only inside the KommentareSiemens block, because without that
                    ' setting the Forecast button was never created.
                    If Typ = Projekt.WorkbookTyp.Forecast Then

                        'Projekt-Toolbar-Button ausblenden
                        Me.m_btnForecastzeigen.Visible = False
                        Me.mbuttonForecastAnzeigen.Visible = False

                        Me.ForecastToolbarButtonsBlenden(True)

                    Else

                        'Projekt-Toolbar-Button einblenden
                        Me.m_btnForecastzeigen.Visible = True
                        Me.mbuttonForecastAnzeigen.Visible = True

                        Me.ForecastToolbarButtonsBlenden(False)

                    End If
                End If

            Else 'wenn wir nicht freigeschaltet sind: Menüs ausblenden
                ' Without any unlock, only the EPIC popup remains among the menu-bar popups this
                ' class adds.
                puMenueUeberpunktAufmaß.Visible = False
                puMenueUeberpunktProjekt.Visible = False
                puMenueUeberpunktLV.Visible = False
                puMenueUeberpunktRL.Visible = False
            End If


        Catch ex As Exception
            ' Only the message is carried over, with a prefix naming this routine. The original
            ' exception object is not passed along.
            Throw New Exception("Office 2003 Menü aktualisieren: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a button to a popup and returns it so that the caller can attach a handler. Every
    ''' caller in this file keeps the caption style and the default FaceId of 0 and at most sets
    ''' BeginGroup.
    ''' </summary>
    Private Function MenueButtonEinfuegen(ByRef Elternpunkt As Office.Core.CommandBarPopup, ByRef Caption As String, Optional ByRef Style As Office.Core.MsoButtonStyle = Office.Core.MsoButtonStyle.msoButtonCaption, Optional ByRef FaceId As Integer = Nothing, Optional ByRef BeginGroup As Boolean = False) As Office.Core.CommandBarButton

        With Elternpunkt.Controls
            ' No Temporary flag is set here; the button lives inside a popup that the callers
            ' created as temporary or nested in one.
            Dim Subpunkt As Office.Core.CommandBarButton = .Add(Type:=Office.Core.MsoControlType.msoControlButton)
            With Subpunkt
                .Caption = Caption
                .Style = Style
                .FaceId = FaceId
                .BeginGroup = BeginGroup
            End With
            Return Subpunkt
        End With

    End Function

    ''' <summary>
    ''' Adds a nested popup. Buttons for it are then added through MenueButtonEinfuegen with the
    ''' returned popup as parent.
    ''' </summary>
    Private Function MenuePopupEinfuegen(ByVal Elternpunkt As Office.Core.CommandBarPopup, ByVal Caption As String, Optional ByVal BeginGroup As Boolean = False) As Office.Core.CommandBarPopup
        With Elternpunkt.Controls
            Dim Subpunkt As Office.Core.CommandBarPopup = .Add(Type:=Office.Core.MsoControlType.msoControlPopup)
            With Subpunkt
                .Caption = Caption
                .BeginGroup = BeginGroup
            End With
            Return Subpunkt
        End With
    End Function

    ''' <summary>
    ''' Rebuilds the visible page of the position list from m_arrLV and m_posOffset. Example with
    ''' 2500 entries and offset -1: 2501 &gt; 1000, so 997 rows for indices 0–996, followed by
    ''' "weitere". Going forward gives offset 996 (indices 997–1993), then offset 1993, where 507 ≤
    ''' 1000 gives 506 rows for 1994–2499 and no "weitere".
    ''' </summary>
    Private Sub PositionsauswahlAktualisieren()
        'Diese Konstruktion ist notwendig, damit man den Bereich scrollen kann, ohne den Auswahlwert zu ändern
        Dim arrMaxSize As Int32

        ' m_arrLV must already be filled. PositionsAuswahlfeldFüllen assigns it before calling
        ' here, and the paging rows only exist after such a fill.
        arrMaxSize = m_arrLV.Length
        Dim arrMaxInDropdown As Integer

        ' A page is full when more than 1000 rows would remain past the offset. It then shows 997
        ' data rows, leaving room for the prompt and both paging rows.
        If arrMaxSize - m_posOffset > m_posMaxInDropdown Then 'Es kommt als Erklärtext noch vorher und weitere Positionen ... dazu
            arrMaxInDropdown = m_posMaxInDropdown - 3
        Else
            ' Last or only page, where every remaining entry is shown. Example: 10 entries at
            ' offset -1 gives 10 - (-1) - 1 = 10 rows, indices 0–9, and no "weitere" row because
            ' 10 + (-1) + 1 = 10 is not less than 10.
            arrMaxInDropdown = arrMaxSize - m_posOffset - 1 'arraygröße - offset - eine leere zeile steht ja immer drin - überzählige Zeile
        End If

        Me.cbxPosition.Clear()

        'Erzeugen eines neuen Eintrags im Dropdown-Menu
        Me.cbxPosition.AddItem(m_positionWählen)

        'ggf. Erzeugen eines neuen Eintrags im Dropdown-Menu durch Betätigung der Schaltfläche vorherige Positionen..
        If m_posOffset > 1 Then
            ' Offset -1 marks the first page. Forward paging moves to 996, 1993 and so on, all
            ' above 1, so only later pages get a "vorherige" row.
            Me.cbxPosition.AddItem(m_vorherigePositionenString)
        End If

        Dim Zeichenkette As String
        'Füllen der Listeneinträge
        For i = 1 To arrMaxInDropdown
            ' Row i maps to array index i + offset. At offset -1, row 1 reads index 0.
            Zeichenkette = m_arrLV(i + m_posOffset)
            ' Cuts the entry to 100 characters. The Change handler later passes this shortened
            ' text, not the full array entry, to the controller.
            If Zeichenkette.Length > 100 Then Zeichenkette = Zeichenkette.Substring(0, 100)
            Me.cbxPosition.AddItem(Zeichenkette)
        Next

        'ggf. Erzeugen eines neuen Eintrags im Dropdown-Menu durch Betätigung der Schaltfläche Weitere Positionen..
        If arrMaxInDropdown + m_posOffset + 1 < arrMaxSize Then
            ' Added only when the last index shown, arrMaxInDropdown + offset, is still below the
            ' last array index. Example: 997 + (-1) + 1 = 997 < 2500 gives a "weitere" row.
            Me.cbxPosition.AddItem(m_weiterePositionenString)
        End If

        ' CommandBarComboBox.ListIndex counts from 1, so this selects the first row, the prompt
        ' text. After every rebuild the box shows the prompt instead of a position.
        Me.cbxPosition.ListIndex = 1

    End Sub

    ''' <summary>
    ''' Room counterpart of PositionsauswahlAktualisieren over m_arrRL and m_raumOffset, with the
    ''' same page size, paging step and index mapping.
    ''' </summary>
    Private Sub RaumauswahlAktualisieren()

        'Diese Konstruktion ist notwendig, damit man den Bereich scrollen kann, ohne den Auswahlwert zu ändern
        Dim arrMaxSize As Int32

        arrMaxSize = m_arrRL.Length

        Dim arrMaxInDropdown As Integer

        ' Full page: 997 room rows plus the prompt and the two paging rows fit the 1000-row limit.
        If arrMaxSize - m_raumOffset > m_raumMaxInDropdown Then 'Es kommt als Erklärtext noch vorher und weitere Räume ... dazu
            arrMaxInDropdown = m_raumMaxInDropdown - 3
        Else
            ' Last page: every remaining room from offset + 1 to the end of m_arrRL is listed.
            arrMaxInDropdown = arrMaxSize - m_raumOffset - 1 'arraygröße - offset - eine leere zeile steht ja immer drin - überzählige Zeile
        End If

        Me.cbxRaum.Clear()

        'Erzeugen eines neuen Eintrags im Dropdown-Menu
        Me.cbxRaum.AddItem(m_raumWählen)

        'ggf. Erzeugen eines neuen Eintrags im Dropdown-Menu durch Betätigung der Schaltfläche vorherige Räume..
        If m_raumOffset > 1 Then
            ' Only pages after the first, with offset 996, 1993 and so on, offer going back.
            Me.cbxRaum.AddItem(m_vorherigeRäumeString)
        End If

        Dim Zeichenkette As String
        'Füllen der Listeneinträge
        For i = 1 To arrMaxInDropdown
            ' Row i shows m_arrRL(i + offset), cut to 100 characters, and that shortened text is
            ' what Raumauswahl passes on.
            Zeichenkette = m_arrRL(i + m_raumOffset)
            If Zeichenkette.Length > 100 Then Zeichenkette = Zeichenkette.Substring(0, 100)
            Me.cbxRaum.AddItem(Zeichenkette)
        Next

        'ggf. Erzeugen eines neuen Eintrags im Dropdown-Menu durch Betätigung der Schaltfläche Weitere Räume..
        If arrMaxInDropdown + m_raumOffset + 1 < arrMaxSize Then
            ' Appears only while entries beyond the last shown index remain.
            Me.cbxRaum.AddItem(m_weitereRäumeString)
        End If

        ' Resets the display to the prompt row, which Raumauswahl ignores.
        Me.cbxRaum.ListIndex = 1

    End Sub

    ''' <summary>
    ''' Raumauswahl im Dropdown-Menü auswerten. Diese Prozedur wird immer bei der Auswahl eines Raums im Dropdownmenu aufgerufen
    ''' </summary>
    ''' <remarks>Wird durch eine Änderung im Raumauswahl-Dropdown ausgelöst</remarks>
    Private Sub Raumauswahl() Handles cbxRaum.Change
        'Raumauswahl
        g_ExcelApplication.EnableEvents = False

        ' The variables start as Nothing so that the Finally block releases only what was actually
        ' obtained. The paging branches leave all three at Nothing.
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rng As Microsoft.Office.Interop.Excel.Range = Nothing
        Try

            ' The prompt row means no choice, so nothing happens. This also makes a change event
            ' that arrives with the prompt text harmless.
            If Me.cbxRaum.Text <> m_raumWählen Then

                'Mit diesem Code wird die Offset-Konstruktion gesteuert, die das Browsen in einer liste ohne Auswahländerung erlaubt.
                If Me.cbxRaum.Text = m_vorherigeRäumeString Then
                    ' Goes back one page. Example: offset 996 - 997 = -1, the first page again.
                    ' The rebuilt list then replaces the paging row that was picked.
                    m_raumOffset -= (m_raumMaxInDropdown - 3)
                    Me.RaumauswahlAktualisieren()
                    ' Exit Try still passes through Finally, which turns events back on and shows
                    ' the prompt again.
                    Exit Try
                ElseIf Me.cbxRaum.Text = m_weitereRäumeString Then
                    m_raumOffset += (m_raumMaxInDropdown - 3)
                    Me.RaumauswahlAktualisieren()
                    Exit Try
                End If

                ' The controller receives the active workbook, sheet and selection, so the room is
                ' applied where the user has selected.
                wb = g_ExcelApplication.ActiveWorkbook
                ws = wb.ActiveSheet
                ' The selection is converted to a Range. A selection of another kind fails this
                ' conversion and ends in the Catch.
                rng = g_ExcelApplication.Selection

                ' The text passed on is the displayed entry, at most 100 characters, not the full
                ' array element.
                m_controler.Raumauswahl(wb, ws, rng, Me.cbxRaum.Text)

            End If

        Catch ex As Exception
            ' Errors are only logged and not rethrown, so a failed choice leaves the combo box
            ' working.
            Me.m_logger.SendeDebugNachricht("Raumauswahl", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            'Freigeben aller Ressourcen
            If rng IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(rng) Then Runtime.InteropServices.Marshal.ReleaseComObject(rng)
            ' Released innermost first, range, sheet and then workbook, so this handler's COM
            ' wrappers are not left open.
            If ws IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(ws) Then Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            If wb IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.ReleaseComObject(wb)
            ' Done in Finally so that a failure in the controller cannot leave Excel with events
            ' switched off.
            g_ExcelApplication.EnableEvents = True
            ' Shows the prompt again after every choice, so picking the same entry twice in a row
            ' still counts as a change.
            Me.cbxRaum.ListIndex = 1
        End Try

    End Sub


    ''' <summary>
    ''' Positionsauswahl im Dropdown-Menü auswerten. Diese Prozedur wird immer bei der Auswahl einer Position im Dropdownmenu links aufgerufen
    ''' </summary>
    ''' <remarks>Wird durch eine Änderung im Positionsauswahl-Dropdown ausgelöst</remarks>
    Private Sub Positionsauswahl() Handles cbxPosition.Change
        'Prozedur Auswahl der Position
        g_ExcelApplication.EnableEvents = False

        ' Same scheme as Raumauswahl, applied to the position combo box and
        ' Controler.Positionsauswahl.
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rng As Microsoft.Office.Interop.Excel.Range = Nothing
        Try


            ' The prompt row is ignored, and the two paging rows only move m_posOffset by 997 and
            ' rebuild the list.
            If Me.cbxPosition.Text <> m_positionWählen Then
                'Mit diesem Code wird die Offset-Konstruktion gesteuert, die das Browsen in einer liste ohne Auswahländerung erlaubt.
                If Me.cbxPosition.Text = m_vorherigePositionenString Then
                    ' Example: from offset 1993, one step back gives 996, showing indices
                    ' 997–1993.
                    m_posOffset -= (m_posMaxInDropdown - 3)
                    Me.PositionsauswahlAktualisieren()
                    Exit Try
                ElseIf Me.cbxPosition.Text = m_weiterePositionenString Then
                    ' Example: from offset -1, one step forward gives 996, so the next page starts
                    ' at index 997.
                    m_posOffset += (m_posMaxInDropdown - 3)
                    Me.PositionsauswahlAktualisieren()
                    Exit Try
                End If

                ' Active workbook, sheet and current selection tell the controller where to insert
                ' the position.
                wb = g_ExcelApplication.ActiveWorkbook
                ws = wb.ActiveSheet

                rng = g_ExcelApplication.Selection

                ' Passes the displayed text, shortened to 100 characters in
                ' PositionsauswahlAktualisieren.
                m_controler.Positionsauswahl(wb, ws, rng, Me.cbxPosition.Text)

            End If

        Catch ex As Exception
            ' Logged only; the exception is not rethrown to Office.
            Me.m_logger.SendeDebugNachricht("Positionsauswahl", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            ' Also runs after the Catch. An exception from the controller is logged, and
            ' events are still switched back on and the prompt is restored.
            If rng IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(rng) Then Runtime.InteropServices.Marshal.ReleaseComObject(rng)
            If ws IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(ws) Then Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            If wb IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.ReleaseComObject(wb)
            g_ExcelApplication.EnableEvents = True
            Me.cbxPosition.ListIndex = 1
        End Try

    End Sub

    ''' <summary>
    ''' The menu handlers below only forward to the base-class click methods. Toolbar buttons with
    ''' the same function call the same methods, so behaviour stays identical for menu and toolbar.
    ''' </summary>
    Private Sub mbAufmassDrucken_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.AufmaßDruckenClick()
    End Sub

    ''' <summary>
    ''' Menu entry "DA11 importieren" under Aufmaß &gt; Import.
    ''' </summary>
    Private Sub mbDAImport_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.DA11ImportierenClick()
    End Sub

    Private Sub mbAufmaßBlätterImport_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.AufmaßBlätterImportierenClick()
    End Sub

    Private Sub mbInfo_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.InfoClick()
    End Sub

    Private Sub mbEinstellungen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ProjektEinstellungenClick()
    End Sub

    Private Sub mbKommentareInRaumfeldUebernehmen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.KommentareInRaumfeldUebernehmenClick()
    End Sub

    Private Sub mbBaustellenaufmaß_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.BaustellenaufmaßErstellen()
    End Sub

    Private Sub mbAuswertung_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.Auswertung_Click()
    End Sub

    Private Sub mbAufmassImportieren_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ProjektImportierenClick()
    End Sub

    Private Sub mbIxdalinX31Export_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.IxdalinX31ExportClick()
    End Sub

    Private Sub mbIxdalinX31Import_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.IxdalinX31ImportClick()
    End Sub

    Private Sub mbRegistrieren_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.FreischaltenClick()
    End Sub

    Private Sub mbZwischensumme_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ZwischensummeClick()
    End Sub

    Private Sub mbLVImportierenGAEB_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.LVImportierenGAEBClick()
    End Sub

    Private Sub mbRLImportExcel_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.RLImportClick()
    End Sub

    Private Sub mbBlattLoeschen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.BlattLoeschenClick()
    End Sub

    Private Sub mbBlattKopieren_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.BlattKopierenClick()
    End Sub

    Private Sub mbNeuesAufmaß_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.NeuesAufmaßClick()
    End Sub

    ''' <summary>
    ''' True and False choose the variant with rooms or without rooms of the DA11E export.
    ''' </summary>
    Private Sub mbExportDA11ERaum_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportDA11EClick(True)
    End Sub

    Private Sub mbExportDA11EKurz_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportDA11EClick(False)
    End Sub

    Private Sub mbLVAnzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.LVAnzeigenClick()
    End Sub

    Private Sub mbRLAnzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.RLAnzeigenClick()
    End Sub

    Private Sub mbForecastAnzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ForecastAnzeigenClick()
    End Sub

    Private Sub mbAMAnzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.AMAnzeigenClick()
    End Sub

    Private Sub mbNeuesProjekt_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.NeuesProjektClick()
    End Sub

    ''' <summary>
    ''' DA11 export with rooms. The "ohne Räume" entry further down passes False to the same method.
    ''' </summary>
    Private Sub mbExportDA11Raum_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportDA11Click(True)
    End Sub

    Private Sub mbExportDA11S_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportDA11SClick()
    End Sub

    ''' <summary>
    ''' The X31 export from the Aufmaß export menu. The separate X31 entries in the EPIC menu use
    ''' IxdalinX31ExportClick instead.
    ''' </summary>
    Private Sub mbuttonExportX31_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportX31Click(True)
    End Sub

    ''' <summary>
    ''' After locking or unlocking, the menu is refreshed so that the entry's caption and pressed
    ''' state match the new IstAufmassAbgeschlossen result.
    ''' </summary>
    Private Sub mbuttonAufmassAbschließen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.AufmassAbschließenClick()
        Me.MenüAktualisieren()
    End Sub

    Private Sub mbExportDA11Kurz_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportDA11Click(False)
    End Sub

    Private Sub mbExportDA12Kurz_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.ExportDA12Click()
    End Sub

    Private Sub mbNeuesBlatt_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.NeuesBlattClick()
    End Sub

    Private Sub mbLVImportierenAcad_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.LVImportierenTextClick()
    End Sub

    ''' <summary>
    ''' füllt das Auswahlfeld mit den Positionen aus der LV-Datei
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub PositionsAuswahlfeldFüllen()
        ' Reads the LV belonging to the active workbook through the controller and turns it into
        ' the dropdown list, formatted with the workbook's formatter and filtered by m_filtertext.
        Dim wb As Office.Interop.Excel.Workbook

        'Aktives Sheet ist ContainerSheet für LV
        wb = g_ExcelApplication.ActiveWorkbook

        Try

            Dim aktuellesLV As LV = m_controler.AktuellesLV(wb)

            ' With no LV or an empty LV the box is emptied and paging is skipped. m_arrLV keeps
            ' whatever it held before.
            If aktuellesLV Is Nothing OrElse aktuellesLV.AnzahlPositionen = 0 Then
                Me.cbxPosition.Clear()
                Exit Try
            End If

            ' The formatter comes from the same workbook, so the entry text matches that project's
            ' format.
            Me.m_arrLV = aktuellesLV.ToDropdownStringArray(m_controler.AktuellerFormatter(wb), m_filtertext)

            ' m_posOffset is not reset here, so a refill shows the page at the current offset.
            Me.PositionsauswahlAktualisieren()

        Finally
            ' Released in Finally, so the workbook wrapper is dropped even when an empty LV left
            ' the Try early.
            If Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.ReleaseComObject(wb)
        End Try

    End Sub

    Private Sub mbLVPositionenUebernehmen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.LVPositionenÜbernehmenClick()
    End Sub

    Private Sub mbRLRaeumeUebernehmen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.RäumeÜbernehmenClick()
    End Sub

    ''' <summary>
    ''' Empties both combo boxes. The arrays and offsets stay as they are.
    ''' </summary>
    Protected Overrides Sub AuswahlfelderLöschen()
        Me.cbxPosition.Clear()
        Me.cbxRaum.Clear()
    End Sub

    ''' <summary>
    ''' Room counterpart of PositionsAuswahlfeldFüllen: the active workbook's RL is loaded through
    ''' the controller and shown as a paged list.
    ''' </summary>
    Protected Overrides Sub RaumAuswahlfeldFüllen()

        'Aktives Sheet ist ContainerSheet für RL
        Dim wb As Office.Interop.Excel.Workbook = g_ExcelApplication.ActiveWorkbook

        Try

            Dim aktuelleRL As RL = m_controler.AktuelleRL(wb)

            'abbrechen, wenn keine Räume verfügbar sind
            If aktuelleRL Is Nothing OrElse aktuelleRL.AnzahlRäume() = 0 Then
                ' Without rooms the box is left empty. The previous m_arrRL and m_raumOffset
                ' remain unchanged.
                Me.cbxRaum.Clear()
                Exit Try
            End If

            ' Rooms are converted without a formatter or filter, unlike positions.
            Me.m_arrRL = aktuelleRL.ToDropdownStringArray()
            Me.RaumauswahlAktualisieren()

        Finally
            If Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.ReleaseComObject(wb)
        End Try

    End Sub

    ''' <summary>
    ''' Base-class code that calls MenüAktualisieren lands here and runs the full visibility pass.
    ''' </summary>
    Protected Overrides Sub MenüAktualisieren()
        'Übersichtlichere Elternprozedur
        Office2003MenüAktualisieren()
    End Sub

    Private Sub mbuttonEPICEinstellungen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Me.EPICEinstellungenClick()
    End Sub

    ''' <summary>
    ''' The toolbar handlers below are bound through Handles on the WithEvents fields. Each one
    ''' calls the same base method as its menu counterpart, for example AMAnzeigenClick for both
    ''' "show Aufmaß" controls.
    ''' </summary>
    Private Sub m_btnAMzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnAMzeigen.Click
        Me.AMAnzeigenClick()
    End Sub

    Private Sub m_btnLVzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnLVzeigen.Click
        Me.LVAnzeigenClick()
    End Sub

    Private Sub m_btnRLzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnRLzeigen.Click
        Me.RLAnzeigenClick()
    End Sub

    Private Sub m_btnForecastzeigen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnForecastzeigen.Click
        Me.ForecastAnzeigenClick()
    End Sub

    Private Sub m_btnDrucken_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnDrucken.Click
        Me.AufmaßDruckenClick()
    End Sub

    Private Sub m_btnZwischensumme_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnZwischensumme.Click
        Me.ZwischensummeClick()
    End Sub

    ''' <summary>
    ''' "Nächstes Aufmaß" on the toolbar and in the Projekt menu both call NeuesAufmaßClick.
    ''' </summary>
    Private Sub m_btnNächstesAufmaß_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnNächstesAufmaß.Click
        Me.NeuesAufmaßClick()
    End Sub

    Private Sub m_btnBlattLöschen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnBlattLöschen.Click
        Me.BlattLoeschenClick()
    End Sub

    Private Sub m_btnNeuesBlatt_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnNeuesBlatt.Click
        Me.NeuesBlattClick()
    End Sub

    ''' <summary>
    ''' The comment button is visible only with KommentareSiemens. Only its toolbar form exists;
    ''' there is no menu entry.
    ''' </summary>
    Private Sub m_btnKommentarEinfuegen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnKommentarEinfuegen.Click
        Me.KommentarEinfuegenClick()
    End Sub

    ''' <summary>
    ''' Same action as the LV menu entry "Markierte Positionen übernehmen".
    ''' </summary>
    Private Sub m_btnLVPosÜbernehmen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnLVPosÜbernehmen.Click
        Me.LVPositionenÜbernehmenClick()
    End Sub

    ''' <summary>
    ''' Same action as the RL menu entry "Markierte Räume übernehmen".
    ''' </summary>
    Private Sub m_btnRLRäumeÜbernehmen_Click(ByVal Ctrl As Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnRLRäumeÜbernehmen.Click
        Me.RäumeÜbernehmenClick()
    End Sub

#End Region 'Methoden

End Class
