' Collects a sheet's page layout in ExcelDruckLayout: header and footer parts, margins, print
' options, paper, scaling, print titles and print area. It turns these into argument lists for the
' Excel 4 macro functions PAGE.SETUP, SET.PRINT.AREA and SET.PRINT.TITLES. SeitenEinrichter runs
' those macros through ExecuteExcel4Macro on the given application. A macro command of 255
' characters or more is never sent, so the setup method first tries one complete PAGE.SETUP call
' and otherwise splits it into separate header, footer and rest calls. Over-long header or footer
' parts are written through the PageSetup object of the active sheet instead. Errors reach the
' user as messages from Nachrichtensteuerung rather than as exceptions.
Imports Microsoft.Office.Interop

Public Class ExcelDruckLayout

    ''' <summary>
    ''' Each of the six header and footer slots gets its own instance built from an empty text;
    ''' GetHeaderString and GetFooterString skip any slot whose ToTextString is empty.
    ''' </summary>
    Private m_LeftHead As New ExcelDruckLayoutString("", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
    Private m_CenterHead As New ExcelDruckLayoutString("", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
    Private m_RightHead As New ExcelDruckLayoutString("", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)

    Private m_LeftFoot As New ExcelDruckLayoutString("", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
    Private m_CenterFoot As New ExcelDruckLayoutString("", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
    Private m_RightFoot As New ExcelDruckLayoutString("", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)

    ''' <summary>
    ''' Margins are kept in inches and written into the macro text by GetRestString with a period as
    ''' decimal separator.
    ''' </summary>
    Private m_LeftMarginInches As Double = 0.6
    Private m_RightMarginInches As Double = 0.6
    Private m_TopMarginInches As Double = 0.8
    Private m_BottomMarginInches As Double = 0.8
    Private m_HeaderMarginInches As Double = 0.4
    Private m_FooterMarginInches As Double = 0.4

    Private m_PrintHeadings As Boolean = False
    Private m_PrintGridlines As Boolean = False
    ''' <summary>
    ''' xlPrintNoComments is written as False in the macro; any other location is written as its
    ''' numeric enum value.
    ''' </summary>
    Private m_PrintComments As Excel.XlPrintLocation = Excel.XlPrintLocation.xlPrintNoComments
    Private m_CenterHorizontally As Boolean = True
    Private m_CenterVertically As Boolean = False
    Private m_Orientation As Excel.XlPageOrientation = Excel.XlPageOrientation.xlPortrait
    Private m_Draft As Boolean = False
    Private m_PaperSize As Excel.XlPaperSize = Excel.XlPaperSize.xlPaperA4
    Private m_FirstPageNumber As Integer = 1
    Private m_Order As Excel.XlOrder = Excel.XlOrder.xlDownThenOver
    Private m_BlackAndWhite As Boolean = True
    ''' <summary>
    ''' -1 means no percentage zoom is set, so GetRestString writes the fit-to-pages array built
    ''' from m_FitToPagesWide and m_FitToPagesTall instead.
    ''' </summary>
    Private m_Zoom As Integer = -1
    ''' <summary>
    ''' Both title ranges are kept as R1C1 style text and stay empty until their setters run, which
    ''' makes GetPrintTitlesString pass an empty quoted string for that part.
    ''' </summary>
    Private m_TitleColumns As String = ""
    Private m_TitleRows As String = ""
    Private m_printArea As String = ""
    Private m_FitToPagesTall As Integer = 1
    Private m_FitToPagesWide As Integer = 1

    WriteOnly Property PrintArea() As String
        Set(ByVal Value As String)
            m_printArea = Value
        End Set
    End Property

    ''' <summary>
    ''' Expects at least two elements, first and last column; for example {1, 2} gives "C1:C2". A
    ''' shorter array throws an index exception.
    ''' </summary>
    WriteOnly Property TitleColumns() As Integer()
        Set(ByVal Value As Integer())
            m_TitleColumns = "C" & Value(0) & ":C" & Value(1)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as TitleColumns but for rows; {1, 3} gives "R1:R3".
    ''' </summary>
    WriteOnly Property TitleRows() As Integer()
        Set(ByVal Value As Integer())
            m_TitleRows = "R" & Value(0) & ":R" & Value(1)
        End Set
    End Property

    Public Property LeftHeader() As ExcelDruckLayoutString
        Get
            Return m_LeftHead
        End Get
        Set(ByVal Value As ExcelDruckLayoutString)
            m_LeftHead = Value
        End Set
    End Property
    Public Property CenterHeader() As ExcelDruckLayoutString
        Get
            Return m_CenterHead
        End Get
        Set(ByVal Value As ExcelDruckLayoutString)
            m_CenterHead = Value
        End Set
    End Property
    Public Property RightHeader() As ExcelDruckLayoutString
        Get
            Return m_RightHead
        End Get
        Set(ByVal Value As ExcelDruckLayoutString)
            m_RightHead = Value
        End Set
    End Property

    Public Property LeftFooter() As ExcelDruckLayoutString
        Get
            Return m_LeftFoot
        End Get
        Set(ByVal Value As ExcelDruckLayoutString)
            m_LeftFoot = Value
        End Set
    End Property
    Public Property CenterFooter() As ExcelDruckLayoutString
        Get
            Return m_CenterFoot
        End Get
        Set(ByVal Value As ExcelDruckLayoutString)
            m_CenterFoot = Value
        End Set
    End Property
    Public Property RightFooter() As ExcelDruckLayoutString
        Get
            Return m_RightFoot
        End Get
        Set(ByVal Value As ExcelDruckLayoutString)
            m_RightFoot = Value
        End Set
    End Property

    WriteOnly Property RightMargin() As Double
        Set(ByVal Value As Double)
            m_RightMarginInches = Value
        End Set
    End Property

    WriteOnly Property LeftMargin() As Double
        Set(ByVal Value As Double)
            m_LeftMarginInches = Value
        End Set
    End Property

    WriteOnly Property TopMargin() As Double
        Set(ByVal Value As Double)
            m_TopMarginInches = Value
        End Set
    End Property

    WriteOnly Property BottomMargin() As Double
        Set(ByVal Value As Double)
            m_BottomMarginInches = Value
        End Set
    End Property

    WriteOnly Property HeaderMargin() As Double
        Set(ByVal Value As Double)
            m_HeaderMarginInches = Value
        End Set
    End Property

    WriteOnly Property FooterMargin() As Double
        Set(ByVal Value As Double)
            m_FooterMarginInches = Value
        End Set
    End Property

    WriteOnly Property PrintHeadings() As Boolean
        Set(ByVal Value As Boolean)
            m_PrintHeadings = Value
        End Set
    End Property

    WriteOnly Property PrintGridlines() As Boolean
        Set(ByVal Value As Boolean)
            m_PrintGridlines = Value
        End Set
    End Property

    WriteOnly Property PrintComments() As Excel.XlPrintLocation
        Set(ByVal Value As Excel.XlPrintLocation)
            m_PrintComments = Value
        End Set
    End Property

    WriteOnly Property CenterHorizontally() As Boolean
        Set(ByVal Value As Boolean)
            m_CenterHorizontally = Value
        End Set
    End Property

    WriteOnly Property CenterVertically() As Boolean
        Set(ByVal Value As Boolean)
            m_CenterVertically = Value
        End Set
    End Property

    WriteOnly Property Orientation() As Excel.XlPageOrientation
        Set(ByVal Value As Excel.XlPageOrientation)
            m_Orientation = Value
        End Set
    End Property

    WriteOnly Property Draft() As Boolean
        Set(ByVal Value As Boolean)
            m_Draft = Value
        End Set
    End Property

    WriteOnly Property PaperSize() As Excel.XlPaperSize
        Set(ByVal Value As Excel.XlPaperSize)
            m_PaperSize = Value
        End Set
    End Property

    WriteOnly Property Order() As Excel.XlOrder
        Set(ByVal Value As Excel.XlOrder)
            m_Order = Value
        End Set
    End Property

    WriteOnly Property BlackAndWhite() As Boolean
        Set(ByVal Value As Boolean)
            m_BlackAndWhite = Value
        End Set
    End Property

    WriteOnly Property FitToPagesWide() As Integer
        Set(ByVal Value As Integer)
            m_FitToPagesWide = Value
        End Set
    End Property

    WriteOnly Property FitToPagesTall() As Integer
        Set(ByVal Value As Integer)
            m_FitToPagesTall = Value
        End Set
    End Property

    WriteOnly Property Zoom() As Integer
        Set(ByVal Value As Integer)
            m_Zoom = Value
        End Set
    End Property

    WriteOnly Property FirstPageNumber() As Integer
        Set(ByVal Value As Integer)
            m_FirstPageNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Rows come before columns, each quoted, e.g. "R1:R3", "C1:C2", ready to be used as the
    ''' argument list of SET.PRINT.TITLES.
    ''' </summary>
    Public Function GetPrintTitlesString() As String
        Return """" & m_TitleRows & """" & ", " & """" & m_TitleColumns & """"
    End Function

    ''' <summary>
    ''' Prefixes each non-empty part with its section code &amp;L, &amp;C or &amp;R and skips empty
    ''' parts. For example, left "A" with right "B" gives "&amp;LA&amp;RB". The result is wrapped in
    ''' quotes to form a macro string literal, and stays empty when all three parts are empty, so
    ''' the argument position is left blank.
    ''' </summary>
    Private Function GetHeaderString() As String
        Dim resultString As String = ""

        If m_LeftHead.ToTextString() <> "" Then
            resultString = "&L" + m_LeftHead.ToTextString()
        End If

        If (m_CenterHead.ToTextString() <> "") Then
            resultString = resultString + "&C" + m_CenterHead.ToTextString()
        End If

        If m_RightHead.ToTextString() <> "" Then
            resultString = resultString + "&R" + m_RightHead.ToTextString()
        End If

        If resultString <> "" Then
            resultString = """" + resultString + """"
        End If

        Return resultString
    End Function

    ''' <summary>
    ''' Builds the footer the same way as GetHeaderString, with the same section codes and quoting.
    ''' </summary>
    Private Function GetFooterString() As String


        Dim resultString As String = ""

        If m_LeftFoot.ToTextString() <> "" Then
            resultString = "&L" + m_LeftFoot.ToTextString()
        End If


        If m_CenterFoot.ToTextString() <> "" Then
            resultString = resultString + "&C" + m_CenterFoot.ToTextString()
        End If


        If m_RightFoot.ToTextString() <> "" Then
            resultString = resultString + "&R" + m_RightFoot.ToTextString()
        End If


        If (resultString <> "") Then
            resultString = """" + resultString + """"
        End If
        Return resultString
    End Function

    ''' <summary>
    ''' Places the header in the first PAGE.SETUP position; the trailing commas leave every other
    ''' position empty, so only the header is changed when this is sent alone.
    ''' </summary>
    Public Function GetPageSetupHeaderString() As String
        Return (GetHeaderString() & ",,,,,,,,,,,,,,,,,,,,")
    End Function

    ''' <summary>
    ''' The leading comma leaves the header position empty and puts the footer in the second
    ''' position.
    ''' </summary>
    Public Function GetPageSetupFooterString() As String
        Return ("," & GetFooterString() & ",,,,,,,,,,,,,,,,,,,")
    End Function

    ''' <summary>
    ''' The two leading commas skip the header and footer positions so the margins start at the
    ''' third position.
    ''' </summary>
    Public Function GetPageSetupRestString() As String
        Return ",," & GetRestString()
    End Function

    Private Function GetRestString() As String
        Dim commentsValue As String
        If (m_PrintComments = Excel.XlPrintLocation.xlPrintNoComments) Then
            commentsValue = "False"
        Else
            commentsValue = CInt(m_PrintComments).ToString()
        End If

        Dim zoomString As String
        ' Without a zoom, builds an array literal of width and height page counts. A non-positive
        ' count becomes #N/A, e.g. wide 1 and tall 0 give {1,#N/A}. A set zoom is written as a
        ' plain number.
        If (m_Zoom = -1) Then
            zoomString = "{"
            If (m_FitToPagesWide > 0) Then
                zoomString += m_FitToPagesWide.ToString()
            Else
                zoomString += "#N/A"
            End If
            zoomString += ","
            If (m_FitToPagesTall > 0) Then
                zoomString += m_FitToPagesTall.ToString()
            Else
                zoomString += "#N/A"
            End If
            zoomString += "}"
        Else
            zoomString = m_Zoom.ToString()
        End If

        ' The order of the values must match the PAGE.SETUP argument positions. ToString uses the
        ' current culture, so a margin of 0.6 may come out as "0,6" and would be split into two
        ' arguments; Replace turns it back into "0.6". Booleans are written as True or False and
        ' enums as integers. The double comma after the black-and-white flag leaves one position
        ' empty before the header margin.
        Return m_LeftMarginInches.ToString().Replace(",", ".") + "," +
            m_RightMarginInches.ToString.Replace(",", ".") + "," +
            m_TopMarginInches.ToString.Replace(",", ".") + "," +
            m_BottomMarginInches.ToString.Replace(",", ".") + "," +
            m_PrintHeadings.ToString() + "," +
            m_PrintGridlines.ToString() + "," +
            m_CenterHorizontally.ToString() + "," +
            m_CenterVertically.ToString() + "," +
            CInt(m_Orientation).ToString() + "," +
            CInt(m_PaperSize).ToString() + "," +
            zoomString + "," + m_FirstPageNumber.ToString() + "," + CInt(m_Order).ToString() + "," + m_BlackAndWhite.ToString() + ",," +
            m_HeaderMarginInches.ToString.Replace(",", ".") + "," +
            m_FooterMarginInches.ToString().Replace(",", ".") + "," +
            commentsValue + "," +
            m_Draft.ToString()
    End Function

    ''' <summary>
    ''' Combines header, footer and rest into one argument list; an empty header or footer leaves
    ''' its position blank, so only the remaining settings apply.
    ''' </summary>
    Public Function GetPageSetupCompleteString() As String
        Return GetHeaderString() + "," + GetFooterString() + "," + GetRestString()
    End Function

    ''' <summary>
    ''' Quotes the stored area, so an unset area is passed as an empty string literal.
    ''' </summary>
    Public Function GetPrintAreaString() As String
        Return "" & """" & m_printArea & """" & ""
    End Function

End Class

''' <summary>
''' stellt Funktionalitäten beim Einrichten der Seite bereit
''' </summary>
Public Class SeitenEinrichter

    ''' <summary>
    ''' richtet die aktive Seite gemäß der Layoutinformationen vollständig ein
    ''' </summary>
    Public Shared Sub AktiveSeiteEinrichtenPageSetup(ByRef i_app As Excel.Application, ByVal i_layout As ExcelDruckLayout)
        ' The complete command is tried first; only if it is too long does the method fall back to
        ' the split path below.
        Dim headerFooterRest As String
        headerFooterRest = "PAGE.SETUP(" & i_layout.GetPageSetupCompleteString & ")"

        Try
            ' At 255 characters or more the command is not sent as a whole, and header, footer and
            ' the remaining settings are applied one after another.
            If (headerFooterRest.Length >= 255) Then

                headerFooterRest = "PAGE.SETUP(" & i_layout.GetPageSetupHeaderString & ")"
                ' If the header-only command is too long, the header goes straight to the
                ' PageSetup of the active sheet of GlobaleVariablen.g_ExcelApplication, not
                ' through i_app.
                If (headerFooterRest.Length >= 245) Then
                    'in diesem fall darf die 255-Zeichen-Grenze nicht erreicht werden, aber der Befehl beansprucht dennoch eine 
                    'Reihe von Zeichen => in diesem Fall 245 maximale Anzahl Zeichen für den Header
                    'als letzter Schritt sollen PageSetup is Excel 2000 verwendet werden 
                    Dim setup As Excel.PageSetup = CType(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.ActiveSheet, Excel.Worksheet).PageSetup
                    ' Each doubled quote is collapsed to one, since these texts go directly into
                    ' the PageSetup property rather than inside a quoted macro literal.
                    Dim leftHead As String = i_layout.LeftHeader.ToTextString().Replace("""""", """")
                    Dim centerHead As String = i_layout.CenterHeader.ToTextString().Replace("""""", """")
                    Dim rightHead As String = i_layout.RightHeader.ToTextString().Replace("""""", """")
                    If leftHead.Length + centerHead.Length + rightHead.Length > 245 Then
                        ' The center part is never cut; left and right get half of what remains up
                        ' to 245. Example: center 45, left 150, right 100 gives maxEach 100. Right
                        ' is kept, and left becomes its first 97 characters plus "...", 245 in
                        ' total.
                        Dim maxEach As Integer = (245 - centerHead.Length) \ 2
                        If rightHead.Length > maxEach Then
                            ' Below 3 characters there is no room for the ellipsis, so the part is
                            ' cut to maxEach; if the center alone exceeds 245, maxEach is negative
                            ' and the part becomes empty.
                            rightHead = If(maxEach < 3, rightHead.Substring(0, Math.Max(maxEach, 0)), rightHead.Substring(0, maxEach - 3) + "...")
                        End If
                        If leftHead.Length > maxEach Then
                            leftHead = If(maxEach < 3, leftHead.Substring(0, Math.Max(maxEach, 0)), leftHead.Substring(0, maxEach - 3) + "...")
                        End If

                    End If

                    setup.LeftHeader = leftHead
                    setup.CenterHeader = centerHead
                    setup.RightHeader = rightHead

                Else
                    i_app.ExecuteExcel4Macro(headerFooterRest)
                End If
                ' The footer is handled on its own after the header; a too-long footer is written
                ' through PageSetup without any shortening.
                headerFooterRest = "PAGE.SETUP(" & i_layout.GetPageSetupFooterString() & ")"
                If headerFooterRest.Length >= 255 Then
                    Dim setup As Excel.PageSetup = CType(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.ActiveSheet, Excel.Worksheet).PageSetup
                    setup.LeftFooter = i_layout.LeftFooter.ToTextString().Replace("""""", """")
                    setup.CenterFooter = i_layout.CenterFooter.ToTextString().Replace("""""", """")
                    setup.RightFooter = i_layout.RightFooter.ToTextString().Replace("""""", """")
                Else
                    i_app.ExecuteExcel4Macro(headerFooterRest)
                End If
                ' The rest is the last step. If it is still too long, the user gets an error
                ' message and the margins and print options are not applied, while header and
                ' footer stay set.
                headerFooterRest = "PAGE.SETUP(" & i_layout.GetPageSetupRestString() & ")"
                If headerFooterRest.Length >= 255 Then
                    Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Die Seite konnte nicht eingerichtet werden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                Else
                    i_app.ExecuteExcel4Macro(headerFooterRest)
                End If
            Else    'alles in für ein Excel 4 macro
                i_app.ExecuteExcel4Macro(headerFooterRest)
            End If
        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Die Seite konnte nicht vollständig eingerichtet werden.", Nachrichtensteuerung.NachrichtenStil.Warnung)
        End Try

    End Sub


    ''' <summary>
    ''' stellt in der aktiven Seite den Druckbereich ein
    ''' </summary>
    Public Shared Sub AktiveSeiteEinrichtenPrintArea(ByRef i_app As Excel.Application, ByVal i_layout As ExcelDruckLayout)
        ' Passes the quoted print area string as the single argument of SET.PRINT.AREA.
        i_app.ExecuteExcel4Macro("SET.PRINT.AREA(" & i_layout.GetPrintAreaString() & ")")
    End Sub

    ''' <summary>
    ''' stellt in der aktiven Seite die Titelspalten- und Zeilen ein
    ''' </summary>
    Public Shared Sub AktiveSeiteEinrichtenPrintTitles(ByRef i_app As Excel.Application, ByVal i_layout As ExcelDruckLayout)
        ' Passes the quoted rows and columns from GetPrintTitlesString as the arguments of
        ' SET.PRINT.TITLES.
        i_app.ExecuteExcel4Macro("SET.PRINT.TITLES(" & i_layout.GetPrintTitlesString() & ")")
    End Sub

End Class
