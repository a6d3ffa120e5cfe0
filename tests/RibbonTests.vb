Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in as the host loads it; the ribbon's callbacks are called directly, behind the expiry
''' check that disables the download buttons today.
''' </summary>
Public Class RibbonTests

    Private host As OfficeHost
    ''' <summary>
    ''' Field initializers run in declaration order. This one must come before ribbon, which reads
    ''' host.Ribbon, and it keeps the messages shown while the add-in loads.
    ''' </summary>
    Private ReadOnly startMessages As List(Of String) = Answering(DialogResult.OK, Sub() host = New OfficeHost())
    Private ReadOnly ribbon As MarketValues.MyRibbon = host.Ribbon

    Private ReadOnly Property Sheet As Excel.Worksheet
        Get
            Return host.Application.ActiveSheet
        End Get
    End Property

    <Fact>
    Public Sub StartShowsTheRibbonBehindTheExpiryCheck()
        Assert.Single(startMessages)
        Assert.StartsWith("MarketValues: La versione attualmente installata è scaduta", startMessages(0))
        ' Every on… and get… attribute in the custom UI XML must name a public method of MyRibbon,
        ' or the host could not call it.
        For Each callback In host.CustomUI.Descendants().Attributes().Where(Function(a) a.Name.LocalName.StartsWith("on") Or a.Name.LocalName.StartsWith("get")).Select(Function(a) a.Value).Distinct()
            Assert.NotNull(GetType(MarketValues.MyRibbon).GetMethod(callback))
        Next
        ' The reverse check: each public method that MyRibbon itself declares must be named by
        ' some attribute. GetCustomUI and ButtonsEnabled are excluded from this check.
        Dim named = host.CustomUI.Descendants().Attributes().Select(Function(a) a.Value).ToList()
        For Each method In GetType(MarketValues.MyRibbon).GetMethods().Where(Function(m) m.DeclaringType Is GetType(MarketValues.MyRibbon) And m.Name <> "GetCustomUI" And m.Name <> "ButtonsEnabled")
            Assert.Contains(method.Name, named)
        Next
        ' Each button's getImage callback, invoked through the host, must return a Bitmap.
        For Each button In host.Buttons
            Assert.IsType(Of Bitmap)(host.Callback(button.@getImage, Nothing))
        Next
        ' The expiry check leaves exactly five buttons disabled, and SetEnabled reports False.
        Assert.Equal(5, host.Buttons.Count(Function(b) Not host.IsEnabled(b)))
        Assert.False(ribbon.SetEnabled(Nothing))
    End Sub

    <Fact>
    Public Sub InfoShowsTheVersion()
        Dim shown = Answering(DialogResult.OK, Sub() host.Click("Button4"))
        Assert.Single(shown)
        Assert.StartsWith("MarketValues: MarketValues", shown(0))
        Assert.Contains("Versione: 1.0.11", shown(0))
    End Sub

    ''' <summary>
    ''' The new sheet goes in at position 1, before the active one, and becomes active. The other
    ''' sheet keeps its content. Columns 7 to 26 hold the headers that PricingTests.Update reads
    ''' back.
    ''' </summary>
    <Fact>
    Public Sub NewWatchlistAddsAHeaderSheetBeforeTheActiveOne()
        Dim first As Excel.Worksheet = Sheet
        first.Cells(1, 1) = "altro"
        ribbon.Button1_Click(Nothing)
        Assert.NotSame(first, Sheet)
        Assert.Same(Sheet, host.Application.ActiveWorkbook.Worksheets(1))
        Assert.Same(first, host.Application.ActiveWorkbook.Worksheets(2))
        Dim headers = Enumerable.Range(1, 26).Select(Function(c) CStr(Sheet.Cells(1, c).Value)).ToArray()
        Assert.Equal({"Data/Ora aggiornamento", "Descrizione strumento", "Codice strumento", "Provider", "Nickname", "Segmento/Mercato", "Status",
                      "Prezzo ultimo", "Data/Ora ultimo", "Variazione", "Volume ultimo", "Volume denaro", "Prezzo denaro", "Spread", "Prezzo lettera",
                      "Volume lettera", "Volume", "Prezzo ufficiale", "Prezzo di riferimento", "Minimo", "Massimo", "Minimo nell'anno",
                      "Massimo nell'anno", "Oscillatore stocastico giornaliero", "Oscillatore stocastico YTD", "Messaggio"}, headers)
        Assert.Null(Sheet.Cells(1, 27).Value)
        Assert.True(Sheet.Columns(1).Hidden)
        Assert.False(Sheet.Columns(2).Hidden)
        Assert.Equal(30, Sheet.Columns(26).ColumnWidth)
        Assert.Equal("altro", first.Cells(1, 1).Value)
    End Sub

    ''' <summary>
    ''' A watchlist whose rows 2 to 6 name providers that Pricing doesn't know, row 4 without a code:
    ''' the rows that an update processed are those marked "W".
    ''' </summary>
    Private Function UpdatedRows(update As Action) As Integer()
        ' Each call builds a new watchlist, so UpdatedRows can run twice in one test without the
        ' second run seeing the first run's marks.
        ribbon.Button1_Click(Nothing)
        ' Rows 2, 4 and 6 get ProviderA and rows 3 and 5 get ProviderB. Row 4 has no code, so
        ' every update must skip it.
        For r As Integer = 2 To 6
            If r <> 4 Then Sheet.Cells(r, 3) = "CODE" & r
            Sheet.Cells(r, 4) = If(r Mod 2 = 0, "ProviderA", "ProviderB")
        Next
        update()
        ' Scans rows 1 to 8 so that a stray mark on the header row or below the data would also
        ' show up.
        Dim marked = Enumerable.Range(1, 8).Where(Function(r) Equals(Sheet.Cells(r, 7).Value, "W")).ToArray()
        For Each r In marked
            Assert.Equal("Provider sconosciuto", Sheet.Cells(r, 26).Value)
        Next
        Return marked
    End Function

    <Fact>
    Public Sub UpdateActiveRowTakesTheActiveCellsRow()
        ' The active cell is in row 3, so only row 3 is processed; the column of the active cell
        ' does not matter.
        Assert.Equal({3}, UpdatedRows(Sub()
                                          host.Application.ActiveCell = Sheet.Cells(3, 8)
                                          ribbon.Button2_Click(Nothing)
                                      End Sub))
    End Sub

    <Fact>
    Public Sub UpdateAllTakesEveryRowWithACodeAfterYes()
        Dim shown As List(Of String) = Nothing
        ' After Yes, the rows processed are 2, 3, 5 and 6, with row 4 skipped for lacking a code.
        ' After No, nothing is processed.
        Assert.Equal({2, 3, 5, 6}, UpdatedRows(Sub() shown = Answering(DialogResult.Yes, Sub() ribbon.Button3_Click(Nothing))))
        Assert.Equal({"MarketValues: Vuoi elaborare tutti gli strumenti?"}, shown)
        Assert.Empty(UpdatedRows(Sub() Answering(DialogResult.No, Sub() ribbon.Button3_Click(Nothing))))
    End Sub

    <Fact>
    Public Sub UpdateProviderTakesTheRowsOfTheActiveRowsProvider()
        ' Row 6 names ProviderA, so rows 2 and 6 are processed. Row 4 also names ProviderA but has
        ' no code. A confirmation is answered Yes.
        Assert.Equal({2, 6}, UpdatedRows(Sub()
                                             host.Application.ActiveCell = Sheet.Cells(6, 1)
                                             Answering(DialogResult.Yes, Sub() ribbon.Button6_Click(Nothing))
                                         End Sub))
    End Sub

    <Fact>
    Public Sub UpdateSelectedTakesTheSelectedRowsWithACode()
        ' The selection covers rows 3 to 5 across columns 2 to 9. Only the rows count, and row 4
        ' drops out for lacking a code.
        Assert.Equal({3, 5}, UpdatedRows(Sub()
                                             host.Application.Selection = Sheet.Range(Sheet.Cells(3, 2), Sheet.Cells(5, 9))
                                             ribbon.Button7_Click(Nothing)
                                         End Sub))
    End Sub

End Class
