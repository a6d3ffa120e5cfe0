' Adds an Excel ribbon with buttons to price instrument rows on a watchlist sheet, build a new
' watchlist sheet, and show product information. Each download button works out a set of sheet row
' numbers and hands each one to Pricing.Retrieve. The batch buttons skip rows whose
' instrument-code cell is empty. The constructor decides once, from today's date against a fixed
' cutoff, whether the isEnabled flag is set, and SetEnabled reports that flag to Office. Column
' positions come from the wlcolumns enum, so the header layout written by Button1_Click and the
' columns read by the download buttons stay in step.
Imports Microsoft.Office.Core
Imports System.Drawing
Imports log4net
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

<Runtime.InteropServices.ComVisible(True)> _
Public Class MyRibbon
    Implements Office.IRibbonExtensibility

    ''' <summary>
    ''' Holds the ribbon handle that Office passes to Ribbon_Load.
    ''' </summary>
    Private ribbon As Microsoft.Office.Core.IRibbonUI
    ''' <summary>
    ''' Starts False, so controls that ask SetEnabled stay disabled unless the constructor turns the
    ''' flag on.
    ''' </summary>
    Private isEnabled As Boolean = False

    Sub New()
        ' The cutoff is exclusive: on that day and after, the flag stays False.
        Dim endDate As New System.DateTime(2025, 12, 31) 'Giorno dopo l'ultimo giorno di erogazione
        If DateTime.Today < endDate Then
            ButtonsEnabled()
        Else
            ' Past the cutoff only a notice is shown; the object is still built, and the ribbon
            ' loads with the flag left False.
            MessageBox.Show("La versione attualmente installata è scaduta il " & endDate & ". E' necessario installare una versione più recente dell'applicazione.", "MarketValues", MessageBoxButtons.OK)
        End If
    End Sub

    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        ' The name is matched case-insensitively by GetResourceText. If no embedded resource has
        ' that name, Nothing is returned instead of ribbon XML.
        Return GetResourceText("MarketValues.MyRibbon.xml")
    End Function

    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        ribbon = ribbonUI
    End Sub

    ''' <summary>
    ''' Prices only the row of the active cell, whatever column it is in. The code cell is not
    ''' checked first, unlike in the batch buttons.
    ''' </summary>
    Public Sub Button2_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim rowSelect As Integer

        rowSelect = Globals.ThisAddIn.Application.ActiveCell.Row

        Pricing.Retrieve(rowSelect)
    End Sub

    Sub Button3_Click(control As IRibbonControl)

        'Inserisco controllo su presenza di foglio di lavoro
        Dim result As DialogResult = MessageBox.Show("Vuoi elaborare tutti gli strumenti?", "MarketValues", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result = DialogResult.Yes Then
            Dim excelWS As Excel.Worksheet

            excelWS = Globals.ThisAddIn.Application.ActiveSheet

            ' UsedRange.Rows.Count is a row count, not a row number. The loop below uses it as the
            ' last row to visit.
            Dim iRowCount As Integer = excelWS.UsedRange.Rows.Count

            ' Starts at row 2 because row 1 holds the headers that Button1_Click writes. With a
            ' used range of 10 rows, rows 2 to 10 are checked.
            Dim iIndex As Integer = 2
            While (iIndex <= iRowCount)
                ' Rows with an empty instrument code are skipped, so blank spacer rows inside the
                ' used range cost nothing.
                If excelWS.Cells(iIndex, wlcolumns.CODICE_STRUMENTO).value <> "" Then
                    Pricing.Retrieve(iIndex)
                End If
                iIndex += 1
            End While

        End If

    End Sub
    Sub Button6_Click(control As IRibbonControl)

        'Inserisco controllo su presenza di foglio di lavoro
        Dim result As DialogResult = MessageBox.Show("Vuoi elaborare tutti gli strumenti associati al provider attualmente selezionato?", "MarketValues", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result = DialogResult.Yes Then
            Dim excelWS As Excel.Worksheet

            excelWS = Globals.ThisAddIn.Application.ActiveSheet

            ' The provider to match is read from the active cell's row. Selecting any cell on a
            ' row with provider X prices every coded row whose provider equals X.
            Dim providerName As String = excelWS.Cells(Globals.ThisAddIn.Application.ActiveCell.Row, wlcolumns.PROVIDER).value

            Dim iRowCount As Integer = excelWS.UsedRange.Rows.Count

            Dim iIndex As Integer = 2
            While (iIndex <= iRowCount)
                ' The equality test uses the cell values as returned by Excel through late
                ' binding.
                If excelWS.Cells(iIndex, wlcolumns.PROVIDER).value = providerName Then
                    If excelWS.Cells(iIndex, wlcolumns.CODICE_STRUMENTO).value <> "" Then
                        Pricing.Retrieve(iIndex)
                    End If
                End If
                iIndex += 1
            End While

        End If

    End Sub

    Sub Button7_Click(control As IRibbonControl)
        ' Gets a log4net logger by the empty name. The Debug lines below show only if the logging
        ' configuration enables that level for it.
        Dim logger As ILog = LogManager.GetLogger("")
        Dim excelWS As Excel.Worksheet
        Dim rowStart As Integer
        Dim rowStop As Integer

        excelWS = Globals.ThisAddIn.Application.ActiveSheet

        With Globals.ThisAddIn.Application.Selection
            ' The first and last row numbers of the selection bound the loop. A selection over
            ' rows 5 to 8 visits rows 5, 6, 7 and 8, even when only a single column is selected.
            rowStart = .Rows(1).Row
            rowStop = .Rows(.Rows.Count).Row
        End With
        logger.Debug("Intervallo selezionato da riga " & rowStart & " a riga " & rowStop)
        ' Unlike the other batch buttons, this range may include row 1. A header row would be
        ' priced only if its code cell is not empty.
        For i As Integer = rowStart To rowStop
            If excelWS.Cells(i, wlcolumns.CODICE_STRUMENTO).value <> "" Then
                logger.Debug("Elaboro riga " & i)
                Pricing.Retrieve(i)
                logger.Debug("Riga " & i & " elaborata")
            End If
        Next
    End Sub

    Sub Button4_Click(control As IRibbonControl)
        ' Builds the About text line by line and shows it in one information box; nothing here
        ' reads the sheet or other state.
        Dim message As New System.Text.StringBuilder

        message.AppendLine("MarketValues")
        message.AppendLine("Versione: 1.0.11")
        message.AppendLine("Build date: 19/07/2024")
        message.AppendLine("Data scadenza: 31/03/2025")
        message.AppendLine("")
        message.AppendLine("Changelog:")
        message.AppendLine("1.0.11")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dei dati per il provider Borsa Italiana")
        message.AppendLine("1.0.10")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dei dati per il provider Investing_EXCR")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dei dati per il provider Investing_IDX")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dei dati per il provider Yahoo")
        message.AppendLine("[REMOVE] Eliminato il provider xe.com")
        message.AppendLine("[MAINTENANCE] Aggiornata la data di scadenza dell'applicazione")
        message.AppendLine("1.0.9")
        message.AppendLine("[NEW] Aggiunta la possibilità di acquisire i dati dei Buoni Ordinari del Tesoro(BOT)")
        message.AppendLine("1.0.8")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dei dati per il provider Investing_EXCR")
        message.AppendLine("1.0.7")
        message.AppendLine("[FIX] Risolto il problema che impediva per il segmento SEDEX il download di prezzo di riferimento, prezzo ufficiale, minimo dell'anno e massimo dell'anno")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dei dati per il provider Investing_EXCR")
        message.AppendLine("[MAINTENANCE] Aggiornata la data di scadenza dell'applicazione")
        message.AppendLine("1.0.6")
        message.AppendLine("[MAINTENANCE] Aggiornata la data di scadenza dell'applicazione")
        message.AppendLine("1.0.5")
        message.AppendLine("[NEW] Aggiunta la colonna NICKNAME")
        message.AppendLine("[FIX] Risolto il problema che impediva il download dell'ultimo prezzo per il provider Yahoo")
        message.AppendLine("1.0.4")
        message.AppendLine("[NEW] Aggiunto nuovo provider Yahoo per aquisire i dati delle azioni internazionali")
        message.AppendLine("[NEW] Aggiunta la colonna SPREAD")
        message.AppendLine("1.0.3")
        message.AppendLine("[NEW] Aggiunto nuovo provider Investing_EXCR per acquisire i dati dei cambi")
        message.AppendLine("[NEW] Aggiunte le colonne Oscillatore Stocastico Giornaliero ed Oscillatore Stocastico YTD")
        message.AppendLine("[FIX] Risolti alcuni problemi relativi al download dei dati dei mercati dell'EUROTLX")
        message.AppendLine("1.0.2")
        message.AppendLine("[NEW] Aggiunto provider Investing_IDX per acquisire i dati dei maggiori indici mondiali")
        MessageBox.Show(message.ToString, "MarketValues", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Sub Button5_Click(control As IRibbonControl)
        Dim sURL As String = "http://www.guide-site.example/marketvalues-guide.shtml"
        ' Process.Start with a URL passes it to the shell, which opens the page in the default
        ' browser.
        Process.Start(sURL)
    End Sub

    Sub Button1_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim excelWb As Excel.Workbook
        Dim excelWS As Excel.Worksheet

        excelWb = Globals.ThisAddIn.Application.ActiveWorkbook
        ' Worksheets.Add with no arguments inserts a new sheet before the active one. Excel makes
        ' the new sheet active, so later button clicks act on it.
        excelWS = excelWb.Worksheets.Add()

        ' Each header lands in the column number given by its wlcolumns value. Changing an enum
        ' value moves both the header and the cells the download buttons read.
        excelWS.Cells(1, wlcolumns.UPDATE_TIME).value = "Data/Ora aggiornamento"
        excelWS.Cells(1, wlcolumns.DESCRIZIONE).value = "Descrizione strumento"
        excelWS.Cells(1, wlcolumns.CODICE_STRUMENTO).value = "Codice strumento"
        excelWS.Cells(1, wlcolumns.NICKNAME).value = "Nickname"
        excelWS.Cells(1, wlcolumns.PROVIDER).value = "Provider"
        excelWS.Cells(1, wlcolumns.SEGMENTO_MERCATO).value = "Segmento/Mercato"
        excelWS.Cells(1, wlcolumns.STATUS).value = "Status"
        excelWS.Cells(1, wlcolumns.PREZZO_ULTIMO).value = "Prezzo ultimo"
        excelWS.Cells(1, wlcolumns.DATAORA_ULTIMO).value = "Data/Ora ultimo"
        excelWS.Cells(1, wlcolumns.VARIAZIONE).value = "Variazione"
        excelWS.Cells(1, wlcolumns.VOLUME_ULTIMO).value = "Volume ultimo"
        excelWS.Cells(1, wlcolumns.BID_VOLUME).value = "Volume denaro"
        excelWS.Cells(1, wlcolumns.BID_PRICE).value = "Prezzo denaro"
        excelWS.Cells(1, wlcolumns.SPREAD).value = "Spread"
        excelWS.Cells(1, wlcolumns.ASK_PRICE).value = "Prezzo lettera"
        excelWS.Cells(1, wlcolumns.ASK_VOLUME).value = "Volume lettera"
        excelWS.Cells(1, wlcolumns.VOLUME).value = "Volume"
        excelWS.Cells(1, wlcolumns.PREZZO_UFFICIALE).value = "Prezzo ufficiale"
        excelWS.Cells(1, wlcolumns.PREZZO_DI_RIFERIMENTO).value = "Prezzo di riferimento"
        excelWS.Cells(1, wlcolumns.MIN_OGGI).value = "Minimo"
        excelWS.Cells(1, wlcolumns.MAX_OGGI).value = "Massimo"
        excelWS.Cells(1, wlcolumns.MIN_ANNO).value = "Minimo nell'anno"
        excelWS.Cells(1, wlcolumns.MAX_ANNO).value = "Massimo nell'anno"
        excelWS.Cells(1, wlcolumns.STOCASTICO_DAILY).value = "Oscillatore stocastico giornaliero"
        excelWS.Cells(1, wlcolumns.STOCASTICO_YEAR).value = "Oscillatore stocastico YTD"
        excelWS.Cells(1, wlcolumns.MESSAGGIO).value = "Messaggio"

        ' Widths are set for the columns from DESCRIZIONE to MESSAGGIO.
        For index As wlcolumns = wlcolumns.DESCRIZIONE To wlcolumns.MESSAGGIO
            ' The loop variable is typed as wlcolumns, so each Case compares enum members
            ' directly. Columns with no explicit Case fall through to the default width.
            Select Case index
                Case wlcolumns.UPDATE_TIME, wlcolumns.DESCRIZIONE, wlcolumns.MESSAGGIO
                    excelWS.Columns(index).ColumnWidth = 30
                Case wlcolumns.SEGMENTO_MERCATO
                    excelWS.Columns(index).ColumnWidth = 23
                Case wlcolumns.CODICE_STRUMENTO, wlcolumns.DATAORA_ULTIMO
                    excelWS.Columns(index).ColumnWidth = 20
                Case wlcolumns.PROVIDER
                    excelWS.Columns(index).ColumnWidth = 15
                Case Else
                    ' The default width of 11 applies to every remaining column, mostly the
                    ' numeric price, volume and oscillator fields.
                    excelWS.Columns(index).ColumnWidth = 11
            End Select
        Next

        ' Styles the whole header row from UPDATE_TIME to MESSAGGIO in one Range call instead of
        ' cell by cell.
        With excelWS.Range(excelWS.Cells(1, wlcolumns.UPDATE_TIME), excelWS.Cells(1, wlcolumns.MESSAGGIO))
            .WrapText = True
            ' VB's RGB puts red in the low byte, which is the byte order Excel's Color property
            ' expects, so RGB(204, 255, 153) gives a light green fill.
            .Interior.Color = RGB(204, 255, 153)
            .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders.Color = RGB(100, 255, 100)
            .Borders.Weight = Excel.XlBorderWeight.xlThin
        End With

        ' The update-time column gets a header but is hidden.
        excelWS.Columns(wlcolumns.UPDATE_TIME).Hidden = True

    End Sub

    Function GetImage_Add(ByVal control As Office.IRibbonControl) As Bitmap
        ' Each callback returns a new Bitmap copy of the resource image.
        Return New Bitmap(My.Resources.Add)
    End Function

    Function GetImage_Info(ByVal control As Office.IRibbonControl) As Bitmap
        Return New Bitmap(My.Resources.Info)
    End Function

    Function GetImage_Help(ByVal control As Office.IRibbonControl) As Bitmap
        Return New Bitmap(My.Resources.Help)
    End Function

    Function GetImage_Help2(ByVal control As Office.IRibbonControl) As Bitmap
        ' Returns the same Help image as GetImage_Help, for a second control.
        Return New Bitmap(My.Resources.Help)
    End Function

    Function GetImage_DownloadOne(ByVal control As Office.IRibbonControl) As Bitmap
        Return New Bitmap(My.Resources.DownloadOne)
    End Function

    Function GetImage_DownloadAll(ByVal control As Office.IRibbonControl) As Bitmap
        Return New Bitmap(My.Resources.DownloadAll)
    End Function

    Function GetImage_DownloadSelected(ByVal control As Office.IRibbonControl) As Bitmap
        Return New Bitmap(My.Resources.DownloadSelected)
    End Function

    Function GetImage_DownloadProvider(ByVal control As Office.IRibbonControl) As Bitmap
        Return New Bitmap(My.Resources.DownloadProvider)
    End Function

    ''' <summary>
    ''' Scans every manifest resource name in order with an ordinal case-insensitive compare. The
    ''' first match is read to the end and returned as text.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' The Using block disposes the reader, and with it the resource stream, even
                ' though the method returns from inside the block.
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        ' Reached only when no resource name matches.
        Return Nothing
    End Function
    ''' <summary>
    ''' No return type is declared, so the Boolean flag is returned as Object. The control argument
    ''' is ignored, so every control that uses this callback gets the same answer.
    ''' </summary>
    Public Function SetEnabled(ByVal control As Office.IRibbonControl)
        Return isEnabled
    End Function

    ''' <summary>
    ''' In the code shown here, only the constructor calls this. Setting the flag later does not
    ''' refresh controls Office has already drawn, because the ribbon is not invalidated here.
    ''' </summary>
    Public Sub ButtonsEnabled()
        isEnabled = True
    End Sub
End Class
