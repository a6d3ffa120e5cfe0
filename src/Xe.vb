Imports HtmlAgilityPack
Imports System.Net
Imports log4net

''' <summary>
''' Reads the mid-market rate of a currency pair ("EUR/USD" or "EURUSD") from the currency converter
''' page for one unit of the first currency. The page shows the rate in a paragraph whose last digits
''' sit in a span of class 'faded-digits', followed by the name of the second currency
''' ("1.08<span class='faded-digits'>4231</span> US Dollars"), and the time of the rate in a line
''' "Mid-market rate at hh:mm UTC". Numbers are in English format.
''' </summary>
Public Class Xe
    Implements IMarketValues

    ''' <summary>
    ''' Never assigned here, so GetVolume returns -1. Every field except the rate and its time keeps
    ''' its initial value.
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
    Private minyear As Double
    Private maxyear As Double
    Private lastvolume As Integer
    ''' <summary>
    ''' Keeps DateTime.MinValue when the time line is missing or its time does not parse.
    ''' </summary>
    Private lastdatetime As DateTime
    Private OfficialPrice As Double
    ''' <summary>
    ''' Only the outer Catch sets it; a rate that fails to parse leaves it empty while the price is
    ''' 0.
    ''' </summary>
    Private returnMessage As String = String.Empty
    Private Variation As Double

    ''' <summary>
    ''' Fixed for this source: the converter gives only the rate and its time.
    ''' </summary>
    Private LastPriceAvailable As Boolean = True
    Private LastDateTimeAvailable As Boolean = True
    Private LastVolumeAvailable As Boolean = False
    Private officialPriceAvailable As Boolean = False
    Private ReferencepriceAvailable As Boolean = False
    Private VolumeAvailable As Boolean = False
    Private BidVolumeAvailable As Boolean = False
    Private BidPriceAvailable As Boolean = False
    Private AskVolumeAvailable As Boolean = False
    Private AskPriceAvailable As Boolean = False
    Private MinTodayAvailable As Boolean = False
    Private MaxTodayAvailable As Boolean = False
    Private MinYearAvailable As Boolean = False
    Private MaxYearAvailable As Boolean = False
    Private VariationAvailable As Boolean = False

    ''' <summary>
    ''' Stays 0 in every case; failures show only in returnMessage or as a price of 0.
    ''' </summary>
    Private returncode As Integer = 0

    ''' <summary>
    ''' One request is followed by two independent reads, the rate and its time, each in its own
    ''' Try, so one can fail while the other still loads.
    ''' </summary>
    Sub New(ByVal MarketCode As String)
        Dim logger As ILog = LogManager.GetLogger("Xe")
        Try
            ' Left and Right take three characters each, so "EUR/USD" and "EURUSD" both give
            ' From=EUR and To=USD. The codes are sent as given, in whatever case.
            Dim dataLink As String = "https://www.xe.com/currencyconverter/convert/?Amount=1&From=" & Left(MarketCode, 3) & "&To=" & Right(MarketCode, 3)
            Dim web As New HtmlWeb
            ' Sets the protocol for the whole AppDomain, replacing any protocols allowed before.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' A network failure throws to the outer Catch before either read, leaving the price 0
            ' and the time unset.
            Dim doc As HtmlDocument = web.Load(dataLink)

            Try
                ' "1.084231 US Dollars": the number before the first space.
                Dim rate As String = doc.DocumentNode.SelectSingleNode("//p[span[@class='faded-digits']]").InnerText.Trim
                ' InnerText of the p joins the plain and the faded digits, so "1.08" and "4231"
                ' give "1.084231", which becomes "1,084231" and parses as 1.084231. Text with no
                ' space makes IndexOf return -1, Substring throws, and the price is 0.
                lastPrice = Double.Parse(rate.Substring(0, rate.IndexOf(" ")).Replace(",", "").Replace(".", ","), Italian)
            Catch ex As Exception
                lastPrice = 0.0
            End Try

            Try
                ' The time is in UTC and of today.
                Dim notice As String = doc.DocumentNode.SelectSingleNode("//*[starts-with(normalize-space(text()), 'Mid-market rate at')]").InnerText
                ' normalize-space(text()) in the query tests the element's first text node, while
                ' InnerText here is all its text. "Mid-market rate at 14:25 UTC" leaves "14:25",
                ' which TimeSpan.Parse reads as 14 hours 25 minutes.
                Dim hhmm As String = notice.Replace("Mid-market rate at", "").Replace("UTC", "").Trim
                ' The shown time is put on the current UTC date, marked as UTC and turned into the
                ' machine's local time. For example, 14:25 UTC on a machine at UTC+1 gives 15:25
                ' local.
                lastdatetime = DateTime.SpecifyKind(DateTime.UtcNow.Date.Add(TimeSpan.Parse(hhmm)), DateTimeKind.Utc).ToLocalTime
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Reached only when the page load fails, since both reads catch their own errors. The
            ' fields keep their initial values, and the message is kept for GetReturnMessage.
            logger.Error("Errore durante la ricerca dei valori di mercato per il cambio " & MarketCode)
            logger.Error("L'errore è il seguente: " & ex.Message)
            returnMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Getters return what the constructor stored and never reload, so a newer rate needs a new
    ''' instance.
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
    ''' Flags are fixed at declaration. Only the last price and its time report True, even when
    ''' their read failed.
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
