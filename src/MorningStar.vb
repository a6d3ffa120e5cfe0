' Fetches one fund's snapshot page when constructed and exposes the parsed figures through the
' IMarketValues getters and availability flags. The constructor loads the page with
' HtmlAgilityPack, then reads the last price, its date and the variation from the key statistics
' table. Each read has its own Try, so one failed read leaves the others intact. A failed read
' only clears that value's flag, while a failure to load the page is kept in returnMessage. All
' the work happens in New, so every getter afterwards just returns stored state and never touches
' the network.
Imports HtmlAgilityPack

Public Class MorningStar
    Implements IMarketValues
    ''' <summary>
    ''' Only the last price, its date and the variation are ever assigned in this class. Every other
    ''' figure keeps its starting value, so volume stays -1 and the rest stay 0 or the Date default.
    ''' </summary>
    Dim volume As Long = -1
    Dim lastPrice As Double = 0
    Dim referencePrice As Double = 0
    Dim bidPrice As Double = 0
    Dim bidvolume As Integer = 0
    Dim askPrice As Double = 0
    Dim askvolume As Integer = 0
    Dim maxToday As Double = 0
    Dim mintoday As Double = 0
    Dim minyear As Double
    Dim maxyear As Double
    Dim lastvolume As Integer
    Dim lastdatetime As Date
    Dim OfficialPrice As Double
    ''' <summary>
    ''' Stays empty unless an outer step of the constructor throws. Pricing.Retrieve treats any
    ''' non-empty text as an error and writes no figures for the row.
    ''' </summary>
    Dim returnMessage As String = String.Empty
    Dim Variation As Double
    Dim psegmentcode As String
    ''' <summary>
    ''' LastPrice, LastDateTime and Variation are available unless the page doesn't give them: a value
    ''' that is missing or fails to parse turns its flag off, so Pricing writes "N/D" for it.
    ''' </summary>
    Dim LastPriceAvailable As Boolean = True
    Dim LastDateTimeAvailable As Boolean = True
    ''' <summary>
    ''' These flags start False and nothing in this class sets them True, so the matching figures
    ''' always report as unavailable.
    ''' </summary>
    Dim LastVolumeAvailable As Boolean = False
    Dim officialPriceAvailable As Boolean = False
    Dim ReferencepriceAvailable As Boolean = False
    Dim VolumeAvailable As Boolean = False
    Dim BidVolumeAvailable As Boolean = False
    Dim BidPriceAvailable As Boolean = False
    Dim AskVolumeAvailable As Boolean = False
    Dim AskPriceAvailable As Boolean = False
    Dim MinTodayAvailable As Boolean = False
    Dim MaxTodayAvailable As Boolean = False
    Dim MinYearAvailable As Boolean = False
    Dim MaxYearAvailable As Boolean = False
    Dim VariationAvailable As Boolean = True
    ''' <summary>
    ''' Never changed here, so GetReturnCode always returns 0; errors are signalled through
    ''' returnMessage instead.
    ''' </summary>
    Dim returncode As Integer = 0
    Public Sub New(ByVal MarketCode As String, ByVal SegmentCode As String)
        ' The logger name joins the declaring type and the current method name, so entries from
        ' the constructor are grouped under their own logger.
        Dim log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)
        log.Debug("MarketCode -> " & MarketCode & " - SegmentCode -> " & SegmentCode)
        psegmentcode = SegmentCode
        Try
            Dim Web As New HtmlWeb

            Dim url As String = "https://www.morningstar.it/it/funds/snapshot/snapshot.aspx?id=" & MarketCode


            ' Sets TLS 1.2 on the process-wide ServicePointManager before the HTTPS load. The
            ' setting also applies to any other connection the process opens afterwards.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            ' Load fetches and parses the page synchronously. If it throws, control jumps to the
            ' outer Catch and none of the three reads below run, so their flags stay True;
            ' Retrieve then sees returnMessage and does not read them.
            Dim Doc As HtmlDocument = Web.Load(url)

            Try
                ' The parse uses the Italian format after "EUR" is stripped, so "12,34 EUR"
                ' becomes "12,34" and reads as 12.34.
                lastPrice = Double.Parse(Doc.DocumentNode.SelectSingleNode("//table[@class='snapshotTextColor snapshotTextFontStyle snapshotTable overviewKeyStatsTable']//tr//td[@class='line text'][1]").InnerText.Replace("EUR", "").Trim(), Italian)
            Catch ex As Exception
                ' A missing node makes SelectSingleNode return Nothing, and the InnerText access
                ' then throws. Both a missing cell and unparseable text therefore end here with
                ' the flag cleared.
                lastPrice = 0.0
                LastPriceAvailable = False
            End Try
            log.Debug("Last Price -> " & lastPrice)

            ' A failed date read only clears the flag and leaves lastdatetime at its default Date
            ' value.
            Try
                ' The date is shown in the Italian format (dd/mm/yyyy).
                lastdatetime = Date.Parse(Doc.DocumentNode.SelectSingleNode("//table[@class='snapshotTextColor snapshotTextFontStyle snapshotTable overviewKeyStatsTable']//tr//span[@class='heading'][1]").InnerText, Italian)
            Catch ex As Exception
                LastDateTimeAvailable = False
            End Try

            Try
                ' Reads the first text cell of the table's third row, drops the percent sign and
                ' parses it with the same Italian format. A variation shown as 2 % is stored as 2,
                ' not 0.02, and Pricing divides by 100 when writing it.
                Variation = Double.Parse(Doc.DocumentNode.SelectSingleNode("//table[@class='snapshotTextColor snapshotTextFontStyle snapshotTable overviewKeyStatsTable']//tr[3]//td[@class='line text'][1]").InnerText.Replace("%", "").Trim(), Italian)
            Catch ex As Exception
                VariationAvailable = False
            End Try

        Catch ex As Exception
            ' Reached when creating the client, setting the protocol or loading the page throws,
            ' because each field read has its own Catch. The exception text becomes returnMessage.
            log.Error("Errore durante la ricerca dei valori di mercato per il titolo " & MarketCode & " sul mercato " & SegmentCode)
            log.Error("L'errore è il seguente: " & ex.Message)
            returnMessage = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' The getters below only return stored fields. Callers should check the matching
    ''' Is...Available flag first, because a value that was never read is still 0, or -1 for volume.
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
    ''' The flags report what New managed to parse, and only the last price, date and variation can
    ''' ever be True.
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
