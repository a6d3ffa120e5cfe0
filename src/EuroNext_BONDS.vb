Imports HtmlAgilityPack
Imports System.Net
Imports log4net

''' <summary>
''' Reads a bond's quote from the detailed quote of Euronext's live pages, for the bonds traded on
''' MOT (MIC MOTX) or EuroTLX (MIC ETLX). The page shows the last price in span id
''' 'header-instrument-price', its time in a div of class 'last-price-date-time' ("dd/mm/yyyy -
''' hh:mm"), and the other figures as label/value rows of table id 'detailed-quote': Change %,
''' Volume, Best Bid, Best Bid Volume, Best Ask, Best Ask Volume, High, Low, Previous Close.
''' Numbers are in English format ("1,250,000", "101.25", "+0.25%").
''' </summary>
Public Class EuroNext_BONDS
    Implements IMarketValues

    ''' <summary>
    ''' Starts at -1 and stays there only when the outer Try fails before the Volume step, as on a
    ''' failed page load or a missing table. A Volume row that is absent or does not parse gives 0
    ''' instead.
    ''' </summary>
    Private volume As Long = -1
    Private lastPrice As Double = 0.0
    Private referencePrice As Double = 0.0
    Private bidPrice As Double = 0.0
    Private bidvolume As Integer = 0
    Private askPrice As Double = 0.0
    Private askvolume As Integer = 0
    Private maxToday As Double = 0.0
    Private mintoday As Double = 0.0
    ''' <summary>
    ''' minyear, maxyear, lastvolume and OfficialPrice are never assigned in this class, so their
    ''' getters return the type's default 0, in line with their False flags.
    ''' </summary>
    Private minyear As Double
    Private maxyear As Double
    Private lastvolume As Integer
    ''' <summary>
    ''' Keeps DateTime.MinValue when the time div is missing or its text does not match the exact
    ''' pattern, since that parse failure is swallowed.
    ''' </summary>
    Private lastdatetime As DateTime
    Private OfficialPrice As Double
    ''' <summary>
    ''' Stays empty unless the outer Catch stores the exception's message; a failure in a single
    ''' field leaves it empty.
    ''' </summary>
    Private returnMessage As String = String.Empty
    Private Variation As Double

    ''' <summary>
    ''' Fixed for this source: no last trade's volume, official price or yearly range.
    ''' </summary>
    Private LastPriceAvailable As Boolean = True
    Private LastDateTimeAvailable As Boolean = True
    Private LastVolumeAvailable As Boolean = False
    Private officialPriceAvailable As Boolean = False
    Private ReferencepriceAvailable As Boolean = True
    Private VolumeAvailable As Boolean = True
    Private BidVolumeAvailable As Boolean = True
    Private BidPriceAvailable As Boolean = True
    Private AskVolumeAvailable As Boolean = True
    Private AskPriceAvailable As Boolean = True
    Private MinTodayAvailable As Boolean = True
    Private MaxTodayAvailable As Boolean = True
    Private MinYearAvailable As Boolean = False
    Private MaxYearAvailable As Boolean = False
    Private VariationAvailable As Boolean = True
    ''' <summary>
    ''' Maps each upper-cased row label of the quote table to its trimmed value text; it is filled
    ''' and read only inside the constructor.
    ''' </summary>
    Private ht As Hashtable

    ''' <summary>
    ''' Never changes from 0, even when the constructor fails, so an error shows only through
    ''' returnMessage.
    ''' </summary>
    Private returncode As Integer = 0

    ''' <summary>
    ''' All the work happens here, once per instance: one request, one table map, then each field
    ''' read in its own Try. One bad or missing value therefore zeroes that field alone, and the
    ''' rest still load.
    ''' </summary>
    Sub New(ByVal MarketCode As String, ByVal SegmentCode As String)
        Dim logger As ILog = LogManager.GetLogger("EuroNext_BONDS")
        logger.Debug("MarketCode -> " & MarketCode & " - SegmentCode -> " & SegmentCode)
        Try
            ' Only a SegmentCode equal to "EUROTLX" selects ETLX; any other value falls back to
            ' MOTX.
            Dim mic As String = If(SegmentCode = "EUROTLX", "ETLX", "MOTX")
            ' MarketCode goes into the path as given, without URL encoding, ahead of the hyphen
            ' and the MIC chosen above.
            Dim url As String = "https://live.euronext.com/en/ajax/getDetailedQuote/" & MarketCode & "-" & mic
            Dim web As New HtmlWeb
            ' This sets the protocol for the whole AppDomain and replaces any protocols allowed
            ' before, so it also governs every later HTTP request made in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' A network failure here throws to the outer Catch before any field is set, so all
            ' fields keep their initial values.
            Dim doc As HtmlDocument = web.Load(url)

            ' Labels are stored upper-cased; a page without the table ends here with an error.
            ht = New Hashtable
            ' Only rows with exactly two td cells count as label/value pairs, which skips header
            ' rows and rows of any other shape.
            For Each row As HtmlNode In doc.DocumentNode.SelectNodes("//table[@id='detailed-quote']//tr[count(td)=2]")
                ' The Hashtable compares keys by case, so labels are upper-cased once here and
                ' looked up below in upper case. When two rows share a label, the later row's
                ' value wins.
                ht(row.SelectSingleNode("td[1]").InnerText.Trim.ToUpper) = row.SelectSingleNode("td[2]").InnerText.Trim
            Next

            Try
                ' A missing span makes SelectSingleNode return Nothing and InnerText throw, which
                ' lands in the Catch and leaves the price 0.
                lastPrice = ParseNumber(doc.DocumentNode.SelectSingleNode("//span[@id='header-instrument-price']").InnerText)
            Catch ex As Exception
                lastPrice = 0
            End Try
            Try
                ' ParseExact needs a two-digit day, month, hour and minute, with the spaced hyphen
                ' between date and time. Any other text, or a missing div, leaves lastdatetime
                ' unchanged.
                lastdatetime = DateTime.ParseExact(doc.DocumentNode.SelectSingleNode("//div[contains(@class,'last-price-date-time')]").InnerText.Trim, "dd/MM/yyyy - HH:mm", Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
            End Try
            Try
                ' A missing label makes ht return Nothing and ToString throw, caught as 0. For
                ' "+0.25%" the plus and percent signs go and "0.25" parses to 0.25; "-1.10%" keeps
                ' its minus and gives -1.1.
                Variation = ParseNumber(ht("CHANGE %").ToString.Replace("+", "").Replace("%", ""))
            Catch ex As Exception
                Variation = 0
            End Try
            Try
                ' The Double is converted implicitly to Long, rounding to the nearest whole
                ' number; "1,250,000" gives 1250000.
                volume = ParseNumber(ht("VOLUME").ToString)
            Catch ex As Exception
                volume = 0
            End Try
            Try
                bidPrice = ParseNumber(ht("BEST BID").ToString)
            Catch ex As Exception
                bidPrice = 0
            End Try
            Try
                ' bidvolume is an Integer, so a value above Integer.MaxValue makes the conversion
                ' overflow, caught here as 0. The same holds for askvolume below.
                bidvolume = ParseNumber(ht("BEST BID VOLUME").ToString)
            Catch ex As Exception
                bidvolume = 0
            End Try
            Try
                askPrice = ParseNumber(ht("BEST ASK").ToString)
            Catch ex As Exception
                askPrice = 0
            End Try
            Try
                askvolume = ParseNumber(ht("BEST ASK VOLUME").ToString)
            Catch ex As Exception
                askvolume = 0
            End Try
            Try
                maxToday = ParseNumber(ht("HIGH").ToString)
            Catch ex As Exception
                maxToday = 0
            End Try
            Try
                mintoday = ParseNumber(ht("LOW").ToString)
            Catch ex As Exception
                mintoday = 0
            End Try
            Try
                referencePrice = ParseNumber(ht("PREVIOUS CLOSE").ToString)
            Catch ex As Exception
                referencePrice = 0
            End Try
        Catch ex As Exception
            ' Reached only when the page load or the table scan fails, before any field is read,
            ' so every field keeps its initial value. The exception text is logged and kept for
            ' GetReturnMessage.
            logger.Error("Errore durante la ricerca dei valori di mercato per il titolo " & MarketCode & " sul mercato " & SegmentCode)
            logger.Error("L'errore è il seguente: " & ex.Message)
            returnMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' English format to a number: thousands commas go and the dot becomes the comma that the
    ''' Italian format reads as decimal separator.
    ''' </summary>
    Private Shared Function ParseNumber(val As String) As Double
        ' For "1,250,000.50", removing the commas gives "1250000.50" and turning the dot into a
        ' comma gives "1250000,50", parsed as 1250000.5. A placeholder such as "-" throws
        ' FormatException and Nothing throws NullReferenceException; the callers catch both.
        Return Double.Parse(val.Trim.Replace(",", "").Replace(".", ","), Italian)
    End Function

    ''' <summary>
    ''' Getters only return what the constructor stored and none of them fetch again, so a fresh
    ''' quote needs a new instance.
    ''' </summary>
    Public Function GetVolume() As Long Implements IMarketValues.GetVolume
        Return volume
    End Function

    Public Function GetLastPrice() As Double Implements IMarketValues.GetLastPrice
        Return lastPrice
    End Function

    Public Function GetReferencePrice() As Double Implements IMarketValues.GetReferencePrice
        Return referencePrice
    End Function

    Public Function GetAskPrice() As Double Implements IMarketValues.GetAskPrice
        Return askPrice
    End Function

    Public Function GetBidPrice() As Double Implements IMarketValues.GetBidPrice
        Return bidPrice
    End Function

    Public Function GetMinToday() As Double Implements IMarketValues.GetMinToday
        Return mintoday
    End Function

    Public Function GetMaxToday() As Double Implements IMarketValues.GetMaxToday
        Return maxToday
    End Function

    Public Function GetBidvolume() As Integer Implements IMarketValues.GetBidvolume
        Return bidvolume
    End Function

    Public Function GetAskvolume() As Integer Implements IMarketValues.GetAskvolume
        Return askvolume
    End Function

    Public Function GetMinYear() As Double Implements IMarketValues.GetMinYear
        Return minyear
    End Function

    Public Function GetMaxYear() As Double Implements IMarketValues.GetMaxYear
        Return maxyear
    End Function

    Public Function GetLastDateTime() As Date Implements IMarketValues.GetLastDateTime
        Return lastdatetime
    End Function

    Public Function GetLastVolume() As Integer Implements IMarketValues.GetLastVolume
        Return lastvolume
    End Function

    Public Function GetOfficialPrice() As Double Implements IMarketValues.GetOfficialPrice
        Return OfficialPrice
    End Function

    Public Function GetVariation() As Double Implements IMarketValues.GetVariation
        Return Variation
    End Function

    Public Function GetReturnMessage() As String Implements IMarketValues.GetReturnMessage
        Return returnMessage
    End Function

    ''' <summary>
    ''' Each Is...Available returns a flag fixed at declaration, not whether the value was actually
    ''' read from this page.
    ''' </summary>
    Public Function IsLastPriceAvailable() As Boolean Implements IMarketValues.IsLastPriceAvailable
        Return LastPriceAvailable
    End Function

    Public Function IsLastDateTimeAvailable() As Boolean Implements IMarketValues.IsLastDateTimeAvailable
        Return LastDateTimeAvailable
    End Function

    Public Function IsLastVolumeAvailable() As Boolean Implements IMarketValues.IsLastVolumeAvailable
        Return LastVolumeAvailable
    End Function

    Public Function IsofficialPriceAvailable() As Boolean Implements IMarketValues.IsofficialPriceAvailable
        Return officialPriceAvailable
    End Function

    Public Function IsReferencepriceAvailable() As Boolean Implements IMarketValues.IsReferencepriceAvailable
        Return ReferencepriceAvailable
    End Function

    Public Function IsVolumeAvailable() As Boolean Implements IMarketValues.IsVolumeAvailable
        Return VolumeAvailable
    End Function

    Public Function IsBidVolumeAvailable() As Boolean Implements IMarketValues.IsBidVolumeAvailable
        Return BidVolumeAvailable
    End Function

    Public Function IsBidPriceAvailable() As Boolean Implements IMarketValues.IsBidPriceAvailable
        Return BidPriceAvailable
    End Function

    Public Function IsAskVolumeAvailable() As Boolean Implements IMarketValues.IsAskVolumeAvailable
        Return AskVolumeAvailable
    End Function

    Public Function IsAskPriceAvailable() As Boolean Implements IMarketValues.IsAskPriceAvailable
        Return AskPriceAvailable
    End Function

    Public Function IsMinTodayAvailable() As Boolean Implements IMarketValues.IsMinTodayAvailable
        Return MinTodayAvailable
    End Function

    Public Function IsMaxTodayAvailable() As Boolean Implements IMarketValues.IsMaxTodayAvailable
        Return MaxTodayAvailable
    End Function

    Public Function IsMinYearAvailable() As Boolean Implements IMarketValues.IsMinYearAvailable
        Return MinYearAvailable
    End Function

    Public Function IsMaxYearAvailable() As Boolean Implements IMarketValues.IsMaxYearAvailable
        Return MaxYearAvailable
    End Function

    Public Function IsVariationAvailable() As Boolean Implements IMarketValues.IsVariationAvailable
        Return VariationAvailable
    End Function

    Public Function GetReturnCode() As Integer Implements IMarketValues.GetReturnCode
        Return returncode
    End Function
End Class
