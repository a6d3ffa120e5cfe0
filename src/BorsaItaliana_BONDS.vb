' Scrapes one bond's market data from the Borsa Italiana "dati-completi" page and exposes it
' through the IMarketValues getters. The constructor does all the work. It maps the segment code
' to a page URL and loads the page with HtmlAgilityPack. It then pairs the label and value cells
' of the summary tables into a Hashtable and parses each figure, from that table or from fixed
' XPath positions, into private fields. Each figure is parsed in its own Try, so one bad value
' becomes 0 while the others still load; a failure outside those blocks ends the constructor and
' keeps its message for GetReturnMessage.
Imports log4net
Imports System.Reflection
Imports System.Net
Imports HtmlAgilityPack

''' <summary>
''' Data is fetched only once, in the constructor, and nothing refreshes it, so current figures need
''' a new instance.
''' </summary>
Public Class BorsaItaliana_BONDS

    Implements IMarketValues


    ''' <summary>
    ''' Starts at -1 rather than 0 because every failed volume parse writes 0, so -1 remains only
    ''' when the constructor stopped before reaching the volume step.
    ''' </summary>
    Private volume As Long = -1
    Private lastPrice As Double = 0
    Private referencePrice As Double = 0
    Private bidPrice As Double = 0
    Private bidvolume As Integer = 0
    Private askPrice As Double = 0
    Private askvolume As Integer = 0
    Private maxToday As Double = 0
    Private mintoday As Double = 0
    ''' <summary>
    ''' These fields have no initializer and keep their type defaults (0, or Date.MinValue for
    ''' lastdatetime) until the constructor assigns them.
    ''' </summary>
    Private minyear As Double
    Private maxyear As Double
    Private lastvolume As Integer
    Private lastdatetime As Date
    Private OfficialPrice As Double
    Private Variation As Double
    Private returnMessage As String = String.Empty
    ''' <summary>
    ''' All flags start True, and this class sets only two of them False: officialPriceAvailable for
    ''' EUROTLX and LastDateTimeAvailable when the time cannot be read. The rest report True even
    ''' when their value fell back to 0.
    ''' </summary>
    Private LastPriceAvailable As Boolean = True
    Private LastDateTimeAvailable As Boolean = True
    Private LastVolumeAvailable As Boolean = True
    Private officialPriceAvailable As Boolean = True
    Private ReferencepriceAvailable As Boolean = True
    Private VolumeAvailable As Boolean = True
    Private BidVolumeAvailable As Boolean = True
    Private BidPriceAvailable As Boolean = True
    Private AskVolumeAvailable As Boolean = True
    Private AskPriceAvailable As Boolean = True
    Private MinTodayAvailable As Boolean = True
    Private MaxTodayAvailable As Boolean = True
    Private MinYearAvailable As Boolean = True
    Private MaxYearAvailable As Boolean = True
    Private VariationAvailable As Boolean = True
    ''' <summary>
    ''' Maps each uppercased label cell to the trimmed text of the cell that follows it; it is
    ''' filled and read only inside the constructor.
    ''' </summary>
    Private ht As Hashtable

    ''' <summary>
    ''' Never assigned after initialization, so GetReturnCode always returns 0; failures show up
    ''' only through returnMessage.
    ''' </summary>
    Private returncode As Integer = 0

    ''' <summary>
    ''' MarketCode goes into the isin query parameter of the URL. SegmentCode selects the page and,
    ''' further down, which labels and table columns are read.
    ''' </summary>
    Sub New(ByVal MarketCode As String, ByVal SegmentCode As String)

        Dim logger As log4net.ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString() + "." + System.Reflection.MethodBase.GetCurrentMethod().Name)

        logger.Debug("MarketCode -> " + MarketCode + " - SegmentCode -> " + SegmentCode)

        ' Folding EUROTLX-BOND into EUROTLX here makes every later EUROTLX branch cover it as
        ' well.
        If SegmentCode = "EUROTLX-BOND" Then
            SegmentCode = "EUROTLX"
        End If

        Try

            Dim htmlWeb As New HtmlWeb()
            Dim url As String = ""


            ' Most segments accept two spellings, such as "BTP" and "MOT_BTP"; EXTRAMOTPRO3,
            ' EUROTLX and BOT accept one. Any other code leaves url empty.
            Select Case SegmentCode
                Case "BTP", "MOT_BTP"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/mot/btp/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "EUROMOT", "MOT_EURO"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/mot/euro-obbligazioni/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "DOMESTICMOT", "MOT_OBBEUR"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/mot/obbligazioni-in-euro/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "EXTRAMOT", "MOT_EXTRA"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/extramot/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "CTZ", "MOT_CTZ"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/mot/ctz/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "CCT", "MOT_CCT"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/mot/cct/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "PROFESSIONAL", "MOT_PROFES"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/segmento-professionale/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "EXTRAMOTPRO3"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/extramot-procube/dati-completi.html?isin={0}&lang=it", MarketCode)
                Case "EUROTLX"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/eurotlx/dati-completi.html?isin={0}&lang=it", MarketCode)
                    ' The official price parse further down still runs for EUROTLX and stores what
                    ' it finds, or 0; only the flag is changed.
                    officialPriceAvailable = False
                Case "BOT"
                    url = String.Format("https://www.borsaitaliana.it/borsa/obbligazioni/mot/bot/dati-completi.html?isin={0}&lang=it", MarketCode)
            End Select

            logger.Debug("URL -> " + url)

            ht = New Hashtable

            ' This is a process-wide setting. It is set before Load so the HTTPS request uses TLS
            ' 1.2, and it also applies to every later connection in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim document As HtmlDocument = htmlWeb.Load(url)
            ' Cells are counted from 1 across all matched tables, so an odd count is a label and
            ' an even count is its value.
            Dim contatore As Integer = 1
            Dim nodotitolo As String = ""
            Dim nodovalore As String = ""

            ' If no table matches, SelectNodes returns Nothing and the For Each throws, which
            ' lands in the outer Catch with volume still at -1.
            Dim nodes As HtmlNodeCollection = document.DocumentNode.SelectNodes("//table[@class='m-table -clear-m']//tr/td")
            For Each node As HtmlNode In nodes
                If contatore Mod 2 = 1 Then
                    nodotitolo = node.InnerText.Trim
                Else
                    nodovalore = node.InnerText.Trim
                    Try
                        ' Uppercasing the keys lets the lookups below use fixed uppercase labels.
                        ' For example, the cells "Min Oggi" and "99,80" give the key "MIN OGGI"
                        ' with the value "99,80". A repeated label makes Add throw, and the empty
                        ' Catch ignores it, so the first occurrence wins.
                        ht.Add(nodotitolo.ToUpper, nodovalore)
                        logger.Debug("Nodo -> " + contatore.ToString + " - Chiave -> " + nodotitolo + " - Valore -> " + nodovalore)
                        Console.WriteLine("Nodo -> " + contatore.ToString + " - Chiave -> " + nodotitolo + " - Valore -> " + nodovalore)
                    Catch

                    End Try
                End If

                contatore += 1

            Next

            Try
                ' A missing label gives Nothing, and ToString then throws, so 0 means either
                ' absent or unparsable. The page is requested with lang=it, so every figure is
                ' parsed in the Italian format: "101,25" reads as 101.25 whatever the thread culture.
                lastPrice = Double.Parse(ht.Item("PREZZO ULTIMO CONTRATTO").ToString, Italian)
            Catch ex As Exception
                lastPrice = 0
            End Try
            logger.Debug("Last Price -> " + lastPrice.ToString)

            Try

                Select Case SegmentCode
                    Case "EUROTLX"

                        ' The EUROTLX time comes from a fixed absolute path. If the page layout
                        ' moves it, SelectSingleNode returns Nothing, InnerText throws, and the
                        ' Catch marks the time unavailable.
                        Dim selectedNode As HtmlNode = document.DocumentNode.SelectSingleNode("//*[@id='fullcontainer']/main/section/div[4]/div[1]/article/div/div/div[3]/span[2]/strong")

                        lastdatetime = ParseDataeOra2(selectedNode.InnerText)

                    Case Else
                        ' If the label is missing, the time is reported unavailable. This is
                        ' separate from the 2000-01-01 fallback the parsers use for bad numbers.
                        lastdatetime = ParseDataeOra(ht.Item("DATA - ORA ULTIMO CONTRATTO").ToString)
                End Select

            Catch ex As Exception
                LastDateTimeAvailable = False
            End Try
            logger.Debug("Last Price -> " + lastPrice.ToString)

            Try
                Select Case SegmentCode
                    Case "EUROTLX"
                        ' The key keeps the page's HTML entity, uppercased, because InnerText
                        ' returns entities undecoded. Assigning the Double to the Integer field
                        ' rounds it, so "12,5" stores 12. A value beyond Integer range throws and
                        ' gives 0.
                        lastvolume = Double.Parse(ht.Item("QUANTIT&AGRAVE; ULTIMO CONTRATTO").ToString, Italian)
                    Case Else
                        lastvolume = Double.Parse(ht.Item("VOLUME ULTIMO").ToString, Italian)
                End Select

            Catch ex As Exception
                lastvolume = 0
            End Try
            logger.Debug("Last volume -> " + lastvolume.ToString)

            Try
                ' Runs for every segment, including EUROTLX, where the availability flag is
                ' already False.
                OfficialPrice = Double.Parse(ht.Item("PREZZO UFFICIALE").ToString, Italian)
            Catch ex As Exception
                OfficialPrice = 0
            End Try
            logger.Debug("official price -> " + OfficialPrice.ToString)

            ' The three listed segments never look up a reference price and always get 0. EUROTLX
            ' reads the static reference label instead of the plain one.
            Select Case SegmentCode
                Case "EXTRAMOT", "PROFESSIONAL", "EXTRAMOTPRO3"
                    referencePrice = 0
                Case "EUROTLX"
                    Try
                        referencePrice = Double.Parse(ht.Item("PREZZO DI RIFERIMENTO STATICO").ToString, Italian)
                    Catch ex As Exception
                        referencePrice = 0
                    End Try

                Case Else
                    Try
                        referencePrice = Double.Parse(ht.Item("PREZZO DI RIFERIMENTO").ToString, Italian)
                    Catch ex As Exception
                        referencePrice = 0
                    End Try

            End Select


            Select Case SegmentCode

                Case "EUROTLX"
                    Try
                        ' Dots are thousands separators and are removed first: "1.250.000" becomes
                        ' 1250000, parsed as a Long like the field.
                        volume = Long.Parse(ht.Item("VOLUME GIORNALIERO").ToString.Replace(".", ""))
                    Catch ex As Exception
                        volume = 0
                    End Try

                Case Else
                    Try
                        ' Dots are dropped the same way under the "VOLUME TOTALE" label; text with
                        ' a decimal comma fails Long.Parse and gives 0.
                        volume = Long.Parse(ht.Item("VOLUME TOTALE").ToString.Replace(".", ""))
                    Catch ex As Exception
                        volume = 0
                    End Try
            End Select


            Try
                ' The percentage is stored as shown on the page, not divided by 100: "-0,35"
                ' becomes -0.35.
                Variation = Double.Parse(ht.Item("VAR %").ToString, Italian)
            Catch ex As Exception
                Variation = 0
            End Try

            ' Bid and ask come from the first row of the order-book table, not from ht. Both
            ' layouts use the order bid quantity, bid price, ask price, ask quantity: EUROTLX has
            ' them in columns 1 to 4, other segments in columns 3 to 6. Quantities lose their dots
            ' as volume does; prices use the Italian format.
            Select Case SegmentCode

                Case "EUROTLX"
                    Try
                        bidvolume = Int32.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[1]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        bidvolume = 0
                    End Try
                    Try
                        bidPrice = Double.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[2]").InnerText, Italian)
                    Catch ex As Exception
                        bidPrice = 0
                    End Try
                    Try
                        askPrice = Double.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[3]").InnerText, Italian)
                    Catch ex As Exception
                        askPrice = 0
                    End Try
                    Try
                        askvolume = Int32.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[4]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        askvolume = 0
                    End Try
                Case Else
                    Try
                        bidvolume = Int32.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[3]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        bidvolume = 0
                    End Try
                    Try
                        bidPrice = Double.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[4]").InnerText, Italian)
                    Catch ex As Exception
                        bidPrice = 0
                    End Try
                    Try
                        askPrice = Double.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[5]").InnerText, Italian)
                    Catch ex As Exception
                        askPrice = 0
                    End Try
                    Try
                        askvolume = Int32.Parse(document.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[6]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        askvolume = 0
                    End Try
            End Select


            Try
                ' The daily range uses the same labels in every segment; a missing or unparsable
                ' label gives 0.
                mintoday = Double.Parse(ht.Item("MIN OGGI").ToString, Italian)
            Catch ex As Exception
                mintoday = 0
            End Try
            logger.Debug("Min today -> " + mintoday.ToString)

            Try
                maxToday = Double.Parse(ht.Item("MAX OGGI").ToString, Italian)
            Catch ex As Exception
                maxToday = 0
            End Try
            logger.Debug("Max today -> " + maxToday.ToString)

            ' EUROTLX pages spell out the yearly range labels, while other segments use the short
            ' "MIN ANNO" and "MAX ANNO".
            Select Case SegmentCode
                Case "EUROTLX"
                    Try
                        minyear = Double.Parse(ht.Item("MINIMO DELL'ANNO").ToString, Italian)
                    Catch ex As Exception
                        minyear = 0
                    End Try
                Case Else
                    Try
                        minyear = Double.Parse(ht.Item("MIN ANNO").ToString, Italian)
                    Catch ex As Exception
                        minyear = 0
                    End Try
            End Select
            logger.Debug("Min year -> " + minyear.ToString)


            Select Case SegmentCode
                Case "EUROTLX"
                    Try
                        maxyear = Double.Parse(ht.Item("MASSIMO DELL'ANNO").ToString, Italian)
                    Catch ex As Exception
                        maxyear = 0
                    End Try
                Case Else
                    Try
                        maxyear = Double.Parse(ht.Item("MAX ANNO").ToString, Italian)
                    Catch ex As Exception
                        maxyear = 0
                    End Try
            End Select
            logger.Debug("Max year -> " + maxyear.ToString)


        Catch ex As Exception

            ' These log messages are in Italian and name the ISIN and the segment exactly as
            ' received, after the EUROTLX-BOND rewrite.
            logger.Error("Errore durante la ricerca dei valori di mercato per il titolo " + MarketCode + " sul mercato " + SegmentCode)
            logger.Error("L'errore è il seguente: " + ex.Message)

            ' A non-empty returnMessage is the only failure signal. Fields parsed before the
            ' exception keep their values, and the rest keep their initial ones, such as volume at
            ' -1.
            returnMessage = ex.Message

        End Try

    End Sub

    ''' <summary>
    ''' This and the other Get methods return the stored field unchanged, so 0 can mean either a
    ''' real zero or a value the constructor could not read.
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

    Public Function GetReturnMessage() As String Implements IMarketValues.GetReturnMessage

        Return returnMessage

    End Function

    Public Function GetVariation() As Double Implements IMarketValues.GetVariation
        Return Variation
    End Function

    ''' <summary>
    ''' Expects "dd/MM/yy - HH.mm.ss". The text before the first "-" is the date and the text after
    ''' it is the time. The two-digit year has 2000 added; VB converts the string to a number for
    ''' "+". The time "17.30.05" becomes 17:30:05. Text with no "-" makes Substring throw outside
    ''' the Try, which sends the error to the constructor's Catch and marks the time unavailable.
    ''' </summary>
    Private Function ParseDataeOra(ByVal Val As String) As Date

        Dim data As String = Val.Substring(0, Val.IndexOf("-")).Trim
        Dim ora As String = Val.Substring(Val.IndexOf("-") + 1, Val.Length - (Val.IndexOf("-") + 1)).Trim

        Dim sdata() As String = data.Split("/")
        Dim sora() As String = ora.Split(".")

        Try
            ' Pieces that are missing or not numeric throw here and give the 2000-01-01 fallback.
            ' Like ParseDataeOra2, this assigns the lastdatetime field directly as well as
            ' returning it.
            lastdatetime = New Date(sdata(2) + 2000, CInt(sdata(1)), CInt(sdata(0)), CInt(sora(0)), CInt(sora(1)), CInt(sora(2)))
        Catch ex As Exception
            lastdatetime = New Date(2000, 1, 1)
        End Try

        Return lastdatetime

    End Function

    ''' <summary>
    ''' Same parsing as ParseDataeOra, but the date and time are split at the first space after
    ''' "&amp;nbsp;" entities are turned into spaces. Text with no space throws from Substring,
    ''' outside the Try.
    ''' </summary>
    Private Function ParseDataeOra2(ByVal Val As String) As Date

        Val = Val.Replace("&nbsp;", " ")
        Dim data As String = Val.Substring(0, Val.IndexOf(" ")).Trim
        Dim ora As String = Val.Substring(Val.IndexOf(" ") + 1, Val.Length - (Val.IndexOf(" ") + 1)).Trim

        Dim sdata() As String = data.Split("/")
        Dim sora() As String = ora.Split(".")

        Try
            lastdatetime = New Date(sdata(2) + 2000, CInt(sdata(1)), CInt(sdata(0)), CInt(sora(0)), CInt(sora(1)), CInt(sora(2)))
        Catch ex As Exception
            lastdatetime = New Date(2000, 1, 1)
        End Try

        Return lastdatetime

    End Function


    ''' <summary>
    ''' Because only two flags ever change, the Is...Available methods other than
    ''' IsofficialPriceAvailable and IsLastDateTimeAvailable always return True.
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

    ''' <summary>
    ''' Always 0 here; callers must check GetReturnMessage to detect a failed load.
    ''' </summary>
    Public Function GetReturnCode() As Integer Implements IMarketValues.GetReturnCode

        Return returncode

    End Function
End Class
