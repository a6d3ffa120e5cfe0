Imports HtmlAgilityPack
Imports System.Net
Imports log4net

''' <summary>
''' Reads one exchange rate such as "EUR/USD" from a shared page that lists the major currency pairs,
''' the way Investing_IDX reads its indices table. Each row of the table
''' (tr class 'datatable-v2_row__hkEus dynamic-table-v2_row__ILVMx') holds an empty flag cell, then
''' the pair, bid, ask, high, low, change, change % and time, in English number format ("1,234.5678",
''' "+0.25%"). The time is "hh:mm:ss" in the site's time, six hours behind Italy, for a rate of today,
''' or "dd/mm" for an earlier close.
''' </summary>
Public Class Investing_EXCR
    Implements IMarketValues

    ''' <summary>
    ''' Never assigned here, so GetVolume returns -1 for every pair; VolumeAvailable is False.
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
    ''' Keeps DateTime.MinValue when the pair is not found or its time cell fits neither form.
    ''' </summary>
    Private lastdatetime As DateTime
    Private OfficialPrice As Double
    ''' <summary>
    ''' Set to a not-found message or, on a page failure, to the exception text; it stays empty
    ''' after a successful match.
    ''' </summary>
    Private returnMessage As String = String.Empty
    Private Variation As Double

    ''' <summary>
    ''' Fixed for this source: the table gives bid and ask (the bid stands as the last price), the
    ''' day's range, the change and the time, but no volumes, yearly range or reference prices.
    ''' </summary>
    Private LastPriceAvailable As Boolean = True
    Private LastDateTimeAvailable As Boolean = True
    Private LastVolumeAvailable As Boolean = False
    Private officialPriceAvailable As Boolean = False
    Private ReferencepriceAvailable As Boolean = False
    Private VolumeAvailable As Boolean = False
    Private BidVolumeAvailable As Boolean = False
    Private BidPriceAvailable As Boolean = True
    Private AskVolumeAvailable As Boolean = False
    Private AskPriceAvailable As Boolean = True
    Private MinTodayAvailable As Boolean = True
    Private MaxTodayAvailable As Boolean = True
    Private MinYearAvailable As Boolean = False
    Private MaxYearAvailable As Boolean = False
    Private VariationAvailable As Boolean = True

    ''' <summary>
    ''' Stays 0 in every case, not-found included; only returnMessage signals a failure.
    ''' </summary>
    Private returncode As Integer = 0

    ''' <summary>
    ''' The one majors page is loaded for any MarketCode. The cell texts of all matching rows are
    ''' flattened into one list and scanned in steps of eight for the pair, and only the first
    ''' matching group is parsed.
    ''' </summary>
    Sub New(ByVal MarketCode As String)
        Dim logger As ILog = LogManager.GetLogger("Investing_EXCR")
        Try
            ' The same page serves every pair, so each instance downloads the whole table again,
            ' even when several pairs are read in a row.
            Dim dataLink As String = "https://www.investing.com/currencies/streaming-forex-rates-majors"
            Dim web As New HtmlWeb
            ' Sets the protocol for the whole AppDomain, replacing any protocols allowed before.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim doc As HtmlDocument = web.Load(dataLink)

            ' Empty cells are dropped, so each row yields eight values: pair, bid, ask, high, low, an
            ' unread change, change % and time.
            Dim values As New List(Of String)
            ' The class attribute must equal this whole string. If the page's classes change,
            ' SelectNodes returns Nothing, For Each throws, and the outer Catch records the error.
            For Each cell As HtmlNode In doc.DocumentNode.SelectNodes("//tr[@class='datatable-v2_row__hkEus dynamic-table-v2_row__ILVMx']//td")
                ' The eight-value stride holds only while the flag cell is the sole empty cell of
                ' a row; any other empty cell shifts every later row's values out of step.
                If cell.InnerText.Trim <> "" Then values.Add(cell.InnerText.Trim)
            Next

            Dim found As Boolean = False
            ' The upper bound Count - 8 keeps i + 7 in range and skips a trailing partial group.
            ' With 24 values i takes 0, 8 and 16; with fewer than 8 the loop does not run.
            For i As Integer = 0 To values.Count - 8 Step 8
                ' UCase on both sides makes the match case-insensitive but otherwise exact:
                ' "eur/usd" matches a row "EUR/USD", while "EURUSD" matches none.
                If UCase(MarketCode) = UCase(values(i)) Then
                    found = True
                    Try
                        ' lastPrice copies the bid only after the bid parses, so a bad bid leaves
                        ' both at 0. "1,234.5678" becomes "1234,5678" and parses as 1234.5678.
                        bidPrice = Double.Parse(values(i + 1).Replace(",", "").Replace(".", ","), Italian)
                        lastPrice = bidPrice
                    Catch ex As Exception
                    End Try
                    Try
                        askPrice = Double.Parse(values(i + 2).Replace(",", "").Replace(".", ","), Italian)
                    Catch ex As Exception
                    End Try
                    Try
                        maxToday = Double.Parse(values(i + 3).Replace(",", "").Replace(".", ","), Italian)
                    Catch ex As Exception
                    End Try
                    Try
                        mintoday = Double.Parse(values(i + 4).Replace(",", "").Replace(".", ","), Italian)
                    Catch ex As Exception
                    End Try
                    Try
                        ' values(i + 5), the absolute change, is skipped. "-0.25%" becomes "-0,25"
                        ' after the replacements and parses as -0.25.
                        Variation = Double.Parse(values(i + 6).Replace(",", "").Replace(".", ",").Replace("+", "").Replace("%", ""), Italian)
                    Catch ex As Exception
                    End Try
                    Try
                        ' A time of 18:00 or later is after midnight here, where it is read: today. A
                        ' day still to come (a December close read in January) is of last year.
                        If values(i + 7).Contains(":") Then
                            ' "14:30:00" plus six hours gives 20:30 today and stands. "19:15:00"
                            ' gives 01:15 of tomorrow, which the next line moves back a day to
                            ' 01:15 today.
                            lastdatetime = DateTime.Today.Add(TimeSpan.Parse(values(i + 7))).AddHours(6)
                            If lastdatetime.Date > DateTime.Today Then lastdatetime = lastdatetime.AddDays(-1)
                        Else
                            ' ParseExact with "dd/MM" gives midnight of that day in the current
                            ' year; a date after today is then moved back one year.
                            lastdatetime = DateTime.ParseExact(values(i + 7), "dd/MM", Globalization.CultureInfo.InvariantCulture)
                            If lastdatetime > DateTime.Today Then lastdatetime = lastdatetime.AddYears(-1)
                        End If
                    Catch ex As Exception
                    End Try
                    ' Only the first row naming the pair is read; a later duplicate row is
                    ' ignored.
                    Exit For
                End If
            Next
            ' A pair that no row names is the provider's error, so no zeros are written as its values.
            If Not found Then returnMessage = "Strumento non trovato: " & MarketCode
        Catch ex As Exception
            ' Reached only when the page load or the row selection fails, before the scan sets
            ' anything. Every field keeps its initial value, and the not-found check is skipped.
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
    ''' Each Is...Available returns a flag fixed at declaration. It does not say whether this
    ''' instance actually read the value; a pair that was not found still reports its bid as
    ''' available.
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
