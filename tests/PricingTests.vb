Imports System.Windows.Forms
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Pricing.Retrieve on a watchlist made by the ribbon, as the update buttons call it, with the
''' providers reading the quote-site stand-in.
''' </summary>
Public Class PricingTests
    Implements IDisposable

    ''' <summary>
    ''' Assigned inside the constructor's Answering call, because creating the host shows a message
    ''' box that must be answered before the constructor can go on.
    ''' </summary>
    Private host As OfficeHost
    ''' <summary>
    ''' Each test registers its own quotes here with Add(provider, code, segment, quote); the
    ''' constructor clears Book so that no quote carries over from another test.
    ''' </summary>
    Private ReadOnly sites As QuoteSites = QuoteSites.Start()
    ''' <summary>
    ''' Today at 10:30. Success rows expect this value back in the time column, except where a
    ''' provider reports only the date.
    ''' </summary>
    Private Shared ReadOnly Time As Date = Date.Today.AddHours(10).AddMinutes(30)
    ''' <summary>
    ''' Captured when the instance is built, before any UseCulture call, so Dispose can put the
    ''' thread back to the culture the test started with.
    ''' </summary>
    Private ReadOnly startCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    ''' <summary>
    ''' A quote with every figure, bid 101.2 inside today's range 100.8 - 101.6.
    ''' </summary>
    Private Shared ReadOnly Bond As New Quote With {.Last = 101.25, .Time = Time, .Variation = 0.5, .LastVolume = 5000, .Volume = 1250000,
        .BidVolume = 20000, .Bid = 101.2, .Ask = 101.3, .AskVolume = 30000, .Official = 101.1, .Reference = 100.75,
        .MinToday = 100.8, .MaxToday = 101.6, .MinYear = 98.5, .MaxYear = 103.5}

    ''' <summary>
    ''' Builds a watchlist with the ribbon's first button, which makes it the active sheet, so row 2
    ''' of Sheet is an empty instrument row and row 1 holds the headers.
    ''' </summary>
    Public Sub New()
        Answering(DialogResult.OK, Sub() host = New OfficeHost())
        CType(host.Ribbon, MarketValues.MyRibbon).Button1_Click(Nothing)
        sites.Book.Clear()
    End Sub

    ''' <summary>
    ''' The jobs run under each culture that Windows may format numbers in: the Italian one and an
    ''' English, dot-decimal one.
    ''' </summary>
    Private Shared Sub UseCulture(name As String)
        ' Only the thread's CurrentCulture changes, which is the culture that number parsing and
        ' formatting follow. Each Theory runs once with a comma decimal and once with a dot
        ' decimal, and both runs must yield the same row.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo(name)
    End Sub

    ''' <summary>
    ''' Restores the culture so that a Theory case run under it-IT leaves no trace on later tests on
    ''' the same thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = startCulture
    End Sub

    ''' <summary>
    ''' Always the active sheet, so after NotAWatchlist switches sheets it points at the second
    ''' worksheet, not at the watchlist.
    ''' </summary>
    Private ReadOnly Property Sheet As Excel.Worksheet
        Get
            Return host.Application.ActiveSheet
        End Get
    End Property

    ''' <summary>
    ''' Updates row 2 and gives its columns STATUS to MESSAGGIO.
    ''' </summary>
    Private Function Update(code As String, provider As String, segment As String) As Object()
        ' Columns 3, 4 and 6 are the code, provider and segment headers; Retrieve reads its inputs
        ' from these cells.
        Sheet.Cells(2, 3) = code
        Sheet.Cells(2, 4) = provider
        Sheet.Cells(2, 6) = segment
        ' The argument is the row number; Retrieve writes the results into that row's own cells.
        MarketValues.Pricing.Retrieve(2)
        ' Range(7, 20) covers columns 7 to 26. Index 0 is Status, 1 to 18 are the figures, and 19
        ' is the message.
        Return Enumerable.Range(7, 20).Select(Function(c) Sheet.Cells(2, c).Value).ToArray()
    End Function

    ''' <summary>
    ''' The row of a source that gives every figure of the Bond quote.
    ''' </summary>
    Private Shared ReadOnly FullRow As Object() = {Nothing, 101.25, Time, 0.5 / 100, 5000, 20000, 101.2, 101.3 / 101.2 - 1, 101.3, 30000, 1250000L,
        101.1, 100.75, 100.8, 101.6, 98.5, 103.5, 0.5, 0.54, Nothing}

    ''' <summary>
    ''' On success the status is Nothing. Variation 0.5 arrives as the fraction 0.005, and the
    ''' spread is ask/bid - 1. Both oscillators use the bid: daily (101.2 - 100.8) / (101.6 - 100.8)
    ''' = 0.5, and YTD (101.2 - 98.5) / (103.5 - 98.5) = 0.54.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub BorsaItalianaBond(culture As String)
        UseCulture(culture)
        sites.Add("Borsa Italiana", "IT0005045270", "BTP", Bond)
        Assert.Equal(FullRow, Update("IT0005045270", "Borsa Italiana", "BTP"))
        ' Column 1 is the update time, written only when the fetch succeeds;
        ' ProviderErrorMarksTheRow checks that it stays empty on error.
        Assert.IsType(Of Date)(Sheet.Cells(2, 1).Value)
    End Sub

    ''' <summary>
    ''' The same quote under another segment must give the same row, so the segment affects only
    ''' which source is read.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub BorsaItalianaShare(culture As String)
        UseCulture(culture)
        sites.Add("Borsa Italiana", "IT0003128367", "MTA", Bond)
        Assert.Equal(FullRow, Update("IT0003128367", "Borsa Italiana", "MTA"))
    End Sub

    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub BorsaItalianaEtf(culture As String)
        UseCulture(culture)
        sites.Add("Borsa Italiana", "IE00B4L5Y983", "ETF", Bond)
        Assert.Equal(FullRow, Update("IE00B4L5Y983", "Borsa Italiana", "ETF"))
    End Sub

    ''' <summary>
    ''' This source gives no last volume, official price, or yearly range. Those columns read "N/D",
    ''' and so does the YTD oscillator, which needs the yearly range.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub EuronextBond(culture As String)
        UseCulture(culture)
        sites.Add("Euronext", "XS1234567890", "EUROTLX", Bond)
        Assert.Equal({Nothing, 101.25, Time, 0.5 / 100, "N/D", 20000, 101.2, 101.3 / 101.2 - 1, 101.3, 30000, 1250000L,
                      "N/D", 100.75, 100.8, 101.6, "N/D", "N/D", 0.5, "N/D", Nothing}, Update("XS1234567890", "Euronext", "EUROTLX"))
    End Sub

    ''' <summary>
    ''' The time column gets only the date, Date.Today rather than 10:30, even though the quote
    ''' carries Time.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub MorningstarFund(culture As String)
        UseCulture(culture)
        sites.Add("Morningstar", "F00000Y5W9", "", New Quote With {.Last = 12.34, .Variation = -1.25, .Time = Time})
        Assert.Equal({Nothing, 12.34, Date.Today, -1.25 / 100, "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D",
                      "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", Nothing}, Update("F00000Y5W9", "Morningstar", "FONDI"))

        ' Clearing column 1 first lets this second update through; otherwise it would be refused
        ' as a fetch made less than 5 minutes ago. The NaN last price and variation turn every
        ' figure into "N/D".
        sites.Add("Morningstar", "F000000000", "", New Quote With {.Last = Double.NaN, .Variation = Double.NaN})
        Sheet.Cells(2, 1) = Nothing
        Assert.Equal({Nothing, "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D",
                      "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", Nothing}, Update("F000000000", "Morningstar", "FONDI"))
    End Sub

    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub XeRate(culture As String)
        UseCulture(culture)
        sites.Add("Xe", "EUR/USD", "", New Quote With {.Last = 1.084231, .Time = Time})
        Assert.Equal({Nothing, 1.084231, Time, "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D",
                      "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", Nothing}, Update("EUR/USD", "Xe", ""))
    End Sub

    ''' <summary>
    ''' Asking before the table holds the index gives status "E" and the "not found" message. The
    ''' DAX row is added first so that the FTSE MIB figures must come from their own row. Daily
    ''' oscillator: (34500 - 34400) / (34600 - 34400) = 0.5.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub InvestingIndexFromItsRowOfTheTable(culture As String)
        UseCulture(culture)
        Dim noRows = Update("FTSE MIB", "Investing_IDX", "")
        Assert.Equal({"E", "Strumento non trovato: FTSE MIB"}, {noRows(0), noRows(19)})
        sites.Add("Investing", "DAX", "indices", New Quote With {.Last = 18234.5, .MaxToday = 18300, .MinToday = 18100, .Variation = 0.2, .Time = Time})
        sites.Add("Investing", "FTSE MIB", "indices", New Quote With {.Last = 34500, .MaxToday = 34600, .MinToday = 34400, .Variation = -0.35, .Reference = 34621.2, .Time = Time})
        Assert.Equal({Nothing, 34500.0, Time, -0.35 / 100, "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", "N/D",
                      "N/D", "N/D", 34400.0, 34600.0, "N/D", "N/D", 0.5, "N/D", Nothing}, Update("FTSE MIB", "Investing_IDX", ""))
    End Sub

    ''' <summary>
    ''' With no last price, the bid 1.0842 fills the last-price column, and the daily oscillator
    ''' uses it: (1.0842 - 1.082) / (1.086 - 1.082) = 0.55.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub InvestingExchangeRateFromItsRowOfTheTable(culture As String)
        UseCulture(culture)
        sites.Add("Investing", "GBP/USD", "currencies", New Quote With {.Bid = 1.2712, .Ask = 1.2714, .MaxToday = 1.275, .MinToday = 1.27, .Time = Time})
        sites.Add("Investing", "EUR/USD", "currencies", New Quote With {.Bid = 1.0842, .Ask = 1.0844, .MaxToday = 1.086, .MinToday = 1.082, .Variation = 0.12, .Time = Time})
        Assert.Equal({Nothing, 1.0842, Time, 0.12 / 100, "N/D", "N/D", 1.0842, 1.0844 / 1.0842 - 1, 1.0844, "N/D", "N/D",
                      "N/D", "N/D", 1.082, 1.086, "N/D", "N/D", Math.Round((1.0842 - 1.082) / (1.086 - 1.082), 2), "N/D", Nothing},
                     Update("EUR/USD", "Investing_EXCR", ""))
    End Sub

    ''' <summary>
    ''' The volume 3000000000 exceeds Int32.MaxValue (2147483647), so it must stay a Long. No quote
    ''' time is shown. The oscillators use the last price: daily (1234.56 - 1210.5) / 29.5 ≈ 0.82.
    ''' </summary>
    <Theory, InlineData("it-IT"), InlineData("en-US")>
    Public Sub YahooQuote(culture As String)
        UseCulture(culture)
        sites.Add("Yahoo", "AVGO", "", New Quote With {.Last = 1234.56, .Reference = 1220, .Volume = 3000000000L, .MinToday = 1210.5, .MaxToday = 1240,
                  .MinYear = 800.1, .MaxYear = 1300, .Variation = 1.2, .Time = Time})
        Assert.Equal({Nothing, 1234.56, "N/D", 1.2 / 100, "N/D", "N/D", "N/D", "N/D", "N/D", "N/D", 3000000000L,
                      "N/D", 1220.0, 1210.5, 1240.0, 800.1, 1300.0, Math.Round((1234.56 - 1210.5) / (1240 - 1210.5), 2), Math.Round((1234.56 - 800.1) / (1300 - 800.1), 2), Nothing},
                     Update("AVGO", "Yahoo", ""))
    End Sub

    ''' <summary>
    ''' Row 1 is the header row, and Retrieve(1) must leave its titles as they are.
    ''' </summary>
    <Fact>
    Public Sub RowsThatAreNotFetched()
        sites.Add("Borsa Italiana", "IT0005045270", "BTP", Bond)
        MarketValues.Pricing.Retrieve(1)
        Assert.Equal("Status", Sheet.Cells(1, 7).Value)
        Assert.Equal("Prezzo ultimo", Sheet.Cells(1, 8).Value)

        ' A second update of the same row right after a successful one is refused with status "W"
        ' and the wait message.
        Update("IT0005045270", "Borsa Italiana", "BTP")
        Dim again = Update("IT0005045270", "Borsa Italiana", "BTP")
        Assert.Equal("W", again(0))
        Assert.StartsWith("Dato scaricato meno di 5 minuti fa. Attendere le ", again(19))

        ' Column 1 is cleared so the 5-minute rule does not hide the unknown-segment case. That
        ' case writes "W" and its message but leaves all 18 figure columns empty.
        Sheet.Cells(2, 1) = Nothing
        Dim unknown = Update("IT0005045270", "Borsa Italiana", "NASDAQ")
        Assert.Equal({"W", "Mercato/segmento sconosciuto"}, {unknown(0), unknown(19)})
        Assert.All(unknown.Skip(1).Take(18), Sub(v) Assert.Null(v))
        Dim euronext = Update("XS1234567890", "Euronext", "EXTRAMOT")
        Assert.Equal({"W", "Mercato/segmento sconosciuto"}, {euronext(0), euronext(19)})
    End Sub

    ''' <summary>
    ''' Worksheets(2) is the sheet the constructor's new watchlist was inserted before; it has no
    ''' watchlist headers. Retrieve must show one message box and write nothing, either there or on
    ''' the watchlist.
    ''' </summary>
    <Fact>
    Public Sub NotAWatchlist()
        Dim watchlist As Excel.Worksheet = Sheet
        host.Application.ActiveWorkbook.ActiveSheet = host.Application.ActiveWorkbook.Worksheets(2)
        Sheet.Cells(2, 3) = "IT0005045270"
        Dim shown = Answering(DialogResult.OK, Sub() MarketValues.Pricing.Retrieve(2))
        Assert.Single(shown)
        Assert.EndsWith(": Il foglio Excel corrente non sembra essere una watchlist", shown(0))
        Assert.Null(Sheet.Cells(2, 7).Value)
        Assert.Null(watchlist.Cells(2, 7).Value)
    End Sub

    ''' <summary>
    ''' No quote is registered for this code, so the provider fails. The row gets "E", a message, no
    ''' figures, and no update time in column 1.
    ''' </summary>
    <Fact>
    Public Sub ProviderErrorMarksTheRow()
        Dim row = Update("IT0000000000", "Borsa Italiana", "BTP")
        Assert.Equal("E", row(0))
        Assert.False(String.IsNullOrEmpty(row(19)))
        Assert.All(row.Skip(1).Take(18), Sub(v) Assert.Null(v))
        Assert.Null(Sheet.Cells(2, 1).Value)
    End Sub

    ''' <summary>
    ''' MinToday equal to MaxToday makes the daily range zero, so the daily oscillator is "N/D"
    ''' instead of a division by zero. YTD is still (100 - 90) / (110 - 90) = 0.5.
    ''' </summary>
    <Fact>
    Public Sub DailyStochasticNeedsARange()
        sites.Add("Borsa Italiana", "IT0005045270", "BTP", New Quote With {.Last = 100, .Bid = 100, .Ask = 100.1, .MinToday = 100, .MaxToday = 100,
                  .MinYear = 90, .MaxYear = 110, .Time = Time})
        Dim row = Update("IT0005045270", "Borsa Italiana", "BTP")
        Assert.Equal("N/D", row(17))
        Assert.Equal(0.5, row(18))
    End Sub

End Class
