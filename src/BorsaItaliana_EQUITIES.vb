' Scrapes one instrument's market data from the exchange's HTML detail page and exposes it through
' IMarketValues. All the work happens in the constructor. It picks the page URL from SegmentCode,
' passing MarketCode as the isin query value, and loads the page. It then gathers the label/value
' cells of the data table into ht, keyed by upper-case label, and fills each field from ht or from
' fixed XPath nodes, using labels that differ per segment. Each field has its own Try, so a
' missing or unparsable value falls back to 0 or clears a flag without stopping the others. The
' getters and Is...Available methods only return what the constructor stored and never fetch
' again.
Imports log4net
Imports System.Net
Imports HtmlAgilityPack


''' <summary>
''' Each instance holds a single snapshot taken when it is built, so getting fresh values means
''' building a new instance.
''' </summary>
Public Class BorsaItaliana_EQUITIES
    Implements IMarketValues

    ''' <summary>
    ''' Starts at -1 rather than 0, so GetVolume returns -1 when the constructor stops before the
    ''' volume step, while the same failure leaves the price fields at 0.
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
    Private minyear As Double
    Private maxyear As Double
    Private lastvolume As Integer
    Private lastdatetime As DateTime
    Private OfficialPrice As Double
    Private Variation As Double
    ''' <summary>
    ''' Stays empty unless the constructor's outer Catch runs, in which case it holds that
    ''' exception's message.
    ''' </summary>
    Private returnMessage As String = String.Empty


    'Questi valori servono a controllare se il provider supporta o meno quel determinato valore
    'il valore può essere true se il provider lo mette a disposizione
    'false se il provider non lo supporta, in tal caso quasi sicuramente il valore verrà impostato a zero
    'e l'export delle quotazioni mostrerà un valore vuoto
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
    ''' Maps each upper-cased label from the page's data table to its trimmed value text; filled
    ''' once in the constructor and read by most later steps.
    ''' </summary>
    Dim ht As Hashtable

    ''' <summary>
    ''' Nothing in the class assigns this, so GetReturnCode returns 0.
    ''' </summary>
    Private returncode As Integer = 0


    ''' <summary>
    ''' Does all fetching and parsing; exceptions raised inside the Try block never reach the
    ''' caller, because the outer Catch logs them and stores the message instead.
    ''' </summary>
    Public Sub New(ByVal MarketCode As String, ByVal SegmentCode As String)

        Dim Log As ILog = LogManager.GetLogger("BorsaItaliana_EQUITIES") ' questo è il logger....
        Log.Debug("MarketCode -> " & MarketCode & " - SegmentCode -> " & SegmentCode)
        Try
            Dim web As New HtmlWeb()
            Dim url As String = ""
            'ETF, MTA, AIM, STAR, Global market, EUROTLX-EQUITY, SEDEX
            Select Case SegmentCode
                Case "ETF"
                    'per i titolari di tipo azionario
                    url = "https://www.borsaitaliana.it/borsa/etf/dettaglio.html?isin=" & MarketCode & "&lang=it"
                Case "ETC", "ETN"
                    ' per i titoli di tipo obbligazionario
                    url = "https://www.borsaitaliana.it/borsa/etc-etn/dettaglio.html?isin=" & MarketCode & "&lang=it"
                Case "MTA"
                    'per i titolari di tipo azionario
                    url = "https://www.borsaitaliana.it/borsa/azioni/dati-completi.html?isin=" & MarketCode & "&lang=it"
                Case "AIM"
                    'per i titolari di tipo azionario AIM
                    url = "https://www.borsaitaliana.it/borsa/azioni/aim-italia/dati-completi.html?isin=" & MarketCode & "&lang=it"
                Case "STAR"
                    ' per i titoli di tipo azionario STAR questo viene rimappato sul MTA
                    url = "https://www.borsaitaliana.it/borsa/azioni/dati-completi.html?isin=" & MarketCode & "&lang=it"
                Case "GLOBAL EQUITY MARKET"
                    ' per i titoli di tipo GLOBAL EQUITY
                    url = "https://www.borsaitaliana.it/borsa/azioni/global-equity-market/dati-completi.html?isin=" & MarketCode & "&lang=it"
                Case "EUROTLX-EQUITY"
                    ' per i titoli EUROTLX-EQUITY non c'è il minimo e il massimo giornaliero ne il prezzo ufficiale
                    'SYX3.MU: NON ci sono ne minimo giornaliero ne massimo giornaliero ne prezzo ufficiale`
                    MinTodayAvailable = False
                    MaxTodayAvailable = False
                    officialPriceAvailable = False
                    url = "https://www.borsaitaliana.it/borsa/azioni/eurotlx/dati-completi.html?isin=" & MarketCode & "&lang=it"
                Case "SEDEX"
                    ' per i titoli SEDEX non c'è il volume, e probabilmente nemmeno gli altri dati
                    'SV4D.SG
                    VolumeAvailable = False
                    url = "https://www.borsaitaliana.it/borsa/cw-e-certificates/dati-mercato.html?isin=" & MarketCode & "&lang=it"
                Case "EUROTLX-CERTIFICATE"
                    ' per i titoli EUROTLX_CERTIFICATE non c'è il minimo e il massimo giornaliero ne il prezzo ufficiale
                    ' L183.F
                    MinTodayAvailable = False
                    MaxTodayAvailable = False
                    officialPriceAvailable = False
                    url = "https://www.borsaitaliana.it/borsa/cw-e-certificates/eurotlx/dati-completi.html?isin=" & MarketCode & "&lang=it"
            End Select

            Log.Debug("URL -> " & url)
            ht = New Hashtable
            ' per non avere un errore "funzionante" 
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' A synchronous fetch on the caller's thread; if it throws, control goes straight to
            ' the outer Catch and every field keeps its initial value.
            Dim doc = web.Load(url)
            Dim node As HtmlNode
            Dim i = 1
            Dim key = ""
            Dim value = ""

            Dim listNode As HtmlNodeCollection

            ' SelectNodes returns Nothing when no cell matches, so a page without this table makes
            ' the For Each throw and jumps to the outer Catch, skipping every field below.
            listNode = doc.DocumentNode.SelectNodes("//table[@class='m-table -clear-m']//tr/td")

            For Each node In listNode

                ' Cells are read as label/value pairs in document order: i starts at 1, so cell 1
                ' is a label, cell 2 its value, cell 3 the next label, and so on. A single extra
                ' or missing cell shifts every later pair out of step.
                If i Mod 2 = 1 Then
                    key = node.InnerText.Trim
                Else
                    value = node.InnerText.Trim
                    Try
                        ' Keys are upper-cased so lookups ignore case. InnerText keeps HTML
                        ' entities, so a label containing "&agrave;" is stored with "&AGRAVE;",
                        ' which is why later keys contain it. A repeated label makes Add throw,
                        ' and the empty Catch keeps the first value.
                        ht.Add(key.ToUpper, value)

                        Log.Debug("Nodo -> " & i & " - Chiave -> " & key & " - Valore -> " & value)
                        Console.WriteLine("Nodo -> " & i & " - Chiave -> " & key.ToUpper & " - Valore -> " & value)
                    Catch
                    End Try
                End If
                i = i + 1
            Next
            Try
                Select Case SegmentCode
                    Case "AIM", "MTA", "STAR", "GLOBAL EQUITY MARKET", "EUROTLX-EQUITY", "SEDEX", "EUROTLX-CERTIFICATE"
                        ' A missing label makes ht(...) return Nothing and ToString throw, and
                        ' each field's Catch then falls back to 0. Figures are parsed with the
                        ' Italian decimal and group separators that the page shows.
                        lastPrice = Double.Parse(ht("PREZZO ULTIMO CONTRATTO").ToString(), Italian)
                    Case "ETF", "ETC", "ETN"
                        ' For these segments the price comes from a fixed position in the page
                        ' layout instead of from ht; if the path matches nothing, SelectSingleNode
                        ' returns Nothing, InnerText throws, and the Catch sets 0.
                        lastPrice = Double.Parse(doc.DocumentNode.SelectSingleNode("//*[@id='fullcontainer']/main/section/div[4]/div[1]/article/div/div/div[2]/div/span[1]/strong").InnerText, Italian)
                End Select

            Catch ex As Exception
                Log.Error("Ultimo prezzo non trovato")
                Log.Error("L'errore è il seguente: " & ex.Message)
                lastPrice = 0
            End Try
            Log.Debug("Last Price -> " & lastPrice)


            Try
                Select Case SegmentCode
                    Case "ETF", "ETC", "ETN"
                        ' The label ends with a colon on some pages and not on others, so the
                        ' key differs per segment. A missing label or node makes the time
                        ' unavailable.
                        lastdatetime = ParseDataeOra(ht("DATA - ORA ULTIMO CONTRATTO").ToString())
                    Case "AIM", "MTA", "STAR", "GLOBAL EQUITY MARKET"
                        lastdatetime = ParseDataeOra(ht("DATA - ORA ULTIMO CONTRATTO:").ToString())
                    Case "EUROTLX-EQUITY"
                        ' This segment separates date and time with a non-breaking space instead
                        ' of a dash, hence the second parser.
                        lastdatetime = ParseDataeOra2(doc.DocumentNode.SelectSingleNode("//*[@id='fullcontainer']/main/section/div[4]/div[1]/article/div/div/div[3]/span[2]/strong").InnerText)
                    Case "SEDEX"
                        lastdatetime = ParseDataeOra(ht("DATA - ORA ULTIMO CONTRATTO").ToString())
                    Case "EUROTLX-CERTIFICATE"
                        lastdatetime = ParseDataeOra(ht("DATA - ORA ULTIMO CONTRATTO:").ToString())
                    Case ""
                End Select
            Catch ex As Exception
                ' Only the flag changes here. lastdatetime keeps the default DateTime when the
                ' exception came before a parser assigned it.
                LastDateTimeAvailable = False
            End Try
            Log.Debug("lastDateTime -> " & lastdatetime)
            'lastvolume
            Try
                Select Case SegmentCode
                    Case "ETF", "ETC", "ETN", "SEDEX"
                        ' The parsed Double is converted implicitly to the Integer field and
                        ' rounded to the nearest whole number; a value beyond Integer range throws
                        ' and the Catch sets 0.
                        lastvolume = Double.Parse(ht("VOLUME ULTIMO").ToString, Italian)
                    Case "AIM", "MTA", "STAR", "GLOBAL EQUITY MARKET"
                        lastvolume = Double.Parse(ht("QUANTIT&AGRAVE; ULTIMO").ToString, Italian)
                    Case "EUROTLX-EQUITY", "EUROTLX-CERTIFICATE"
                        lastvolume = Double.Parse(ht("QUANTIT&AGRAVE; ULTIMO CONTRATTO").ToString, Italian)
                End Select
            Catch ex As Exception
                lastvolume = 0
            End Try
            Log.Debug("Last volume -> " & lastvolume)

            Try
                Select Case SegmentCode
                    Case "SEDEX"
                        ' Only SEDEX parses the whole text directly; the other segments go through
                        ' ParsePrezzoData, which keeps only the text before the first space and
                        ' throws if there is none.
                        OfficialPrice = Double.Parse(ht("PREZZO UFFICIALE").ToString, Italian)
                    Case Else
                        OfficialPrice = ParsePrezzoData(ht("PREZZO UFFICIALE").ToString)
                End Select
            Catch ex As Exception
                OfficialPrice = 0
            End Try
            Log.Debug("official price -> " & OfficialPrice)

            Try
                Select Case SegmentCode
                    Case "EUROTLX-EQUITY", "EUROTLX-CERTIFICATE"
                        ' These two segments use a different label for the reference price, so
                        ' they need their own key.
                        referencePrice = Double.Parse(ht("PREZZO DI RIFERIMENTO DINAMICO").ToString, Italian)
                    Case "SEDEX"
                        referencePrice = Double.Parse(ht("PREZZO DI RIFERIMENTO").ToString, Italian)
                    Case Else
                        referencePrice = ParsePrezzoData(ht("PREZZO DI RIFERIMENTO").ToString)
                End Select

            Catch ex As Exception
                referencePrice = 0
            End Try

            'volume 

            Try
                Select Case SegmentCode
                    Case "AIM", "MTA", "STAR", "GLOBAL EQUITY MARKET"
                        ' Dots are removed as thousands separators, so "1.234.567" becomes
                        ' 1234567, parsed as a Long like the field.
                        volume = Long.Parse(ht("QUANTIT&AGRAVE; TOTALE").ToString.Replace(".", ""))
                    Case "ETF", "ETC", "ETN"
                        ' Long.Parse gets no culture, which works because only digits remain once
                        ' the dots are gone; a decimal comma would make it throw, and volume would
                        ' become 0.
                        volume = Long.Parse(ht("VOLUME TOTALE").ToString.Replace(".", ""))
                    Case "EUROTLX-EQUITY", "EUROTLX-CERTIFICATE"
                        volume = Long.Parse(ht("VOLUME GIORNALIERO").ToString.Replace(".", ""))
                    Case "SEDEX"
                        ' SEDEX always gets 0 here, in line with VolumeAvailable having been
                        ' cleared when its URL was chosen.
                        volume = 0
                    ' Segments not listed leave volume at its initial -1.
                    Case Else
                End Select


            Catch ex As Exception
                volume = 0
            End Try

            Try

                ' Read with the same label for every segment; a missing label gives 0.
                Variation = Double.Parse(ht("VAR %").ToString(), Italian)

            Catch ex As Exception
                Variation = 0
            End Try

            Select Case SegmentCode
                Case "EUROTLX-EQUITY", "EUROTLX-CERTIFICATE"
                    Try
                        ' The bid and ask values come from the first row of the second table,
                        ' selected by column position: for these two segments, cells 1 to 4 hold
                        ' bid volume, bid price, ask price and ask volume. Dots are removed first,
                        ' so "12.500" becomes 12500 before Integer.Parse.
                        bidvolume = Integer.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[1]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        bidvolume = 0
                    End Try
                    Try
                        bidPrice = Double.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[2]").InnerText, Italian)
                    Catch ex As Exception
                        bidPrice = 0
                    End Try
                    Try
                        askPrice = Double.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[3]").InnerText, Italian)
                    Catch ex As Exception
                        askPrice = 0
                    End Try
                    Try
                        askvolume = Integer.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[4]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        askvolume = 0
                    End Try

                Case Else
                    Try
                        ' Other segments have two extra cells at the start of the row, so the same
                        ' four values are read from cells 3 to 6.
                        bidvolume = Integer.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[3]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        bidvolume = 0
                    End Try
                    Try
                        bidPrice = Double.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[4]").InnerText, Italian)
                    Catch ex As Exception
                        bidPrice = 0
                    End Try
                    Try
                        askPrice = Double.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[5]").InnerText, Italian)
                    Catch ex As Exception
                        askPrice = 0
                    End Try
                    Try
                        askvolume = Integer.Parse(doc.DocumentNode.SelectSingleNode("//table[@class='m-table -responsive -clear-m']/tbody/tr[1]/td[6]").InnerText.Replace(".", ""))
                    Catch ex As Exception
                        askvolume = 0
                    End Try

            End Select

            Try
                ' Read with the same label for all segments, including EUROTLX-EQUITY and
                ' EUROTLX-CERTIFICATE, whose flags were cleared; a missing label gives 0.
                mintoday = Double.Parse(ht("MIN OGGI").ToString, Italian)
            Catch ex As Exception
                mintoday = 0
            End Try
            Log.Debug("Min today -> " & mintoday)
            Try
                maxToday = Double.Parse(ht("MAX OGGI").ToString, Italian)
            Catch ex As Exception
                maxToday = 0
            End Try
            Log.Debug("Max today -> " & maxToday)
            Try
                Select Case SegmentCode

                    Case "AIM", "MTA", "STAR", "GLOBAL EQUITY MARKET"
                        ' These segments go through ParsePrezzoData, so only the text before the
                        ' first space counts; the other segments parse the whole value text.
                        minyear = ParsePrezzoData(ht("MIN ANNO").ToString)
                    Case "ETF", "ETC", "ETN"
                        minyear = Double.Parse(ht("MIN ANNO").ToString, Italian)
                    Case "EUROTLX-EQUITY", "EUROTLX-CERTIFICATE"
                        ' These segments spell out the yearly extremes in full words, so the keys
                        ' differ here and in the maximum step below.
                        minyear = Double.Parse(ht("MINIMO DELL'ANNO").ToString, Italian)
                    Case "SEDEX"
                        minyear = Double.Parse(ht("MIN ANNO").ToString, Italian)
                    Case Else
                End Select
            Catch ex As Exception
                minyear = 0              'minyear
            End Try
            Log.Debug("Min year -> " & minyear)
            Try
                Select Case SegmentCode
                    Case "AIM", "MTA", "STAR", "GLOBAL EQUITY MARKET"
                        maxyear = ParsePrezzoData(ht("MAX ANNO").ToString)
                    Case "ETF", "ETC", "ETN"
                        maxyear = Double.Parse(ht("MAX ANNO").ToString, Italian)
                    Case "EUROTLX-EQUITY", "EUROTLX-CERTIFICATE"
                        maxyear = Double.Parse(ht("MASSIMO DELL'ANNO").ToString, Italian)
                    Case "SEDEX"
                        maxyear = Double.Parse(ht("MAX ANNO").ToString, Italian)
                    Case Else
                End Select
            Catch ex As Exception
                maxyear = 0              'maxyear
            End Try
            Log.Debug("Max year -> " & maxyear)
        Catch ex As Exception
            ' Reached for failures no field's own Try catches, such as a failed page load or a
            ' missing data table. Fields set before the failure keep their values, and later ones
            ' keep their initial values.
            Log.Error("Errore durante la ricerca dei valori di mercato per il titolo " & MarketCode & " sul mercato " & SegmentCode)
            Log.Error("L'errore è il seguente: " & ex.Message)
            returnMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when the constructor stopped before the volume step, and 0 when that step failed
    ''' or the segment is SEDEX.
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
    ''' <summary>
    ''' When no date could be parsed this is the default DateTime, or the fallback value set by
    ''' ParseDataeOra; check IsLastDateTimeAvailable before using it.
    ''' </summary>
    Public Function GetLastDateTime() As DateTime Implements IMarketValues.GetLastDateTime
        Return lastdatetime
    End Function
    Public Function GetLastVolume() As Integer Implements IMarketValues.GetLastVolume
        Return lastvolume
    End Function
    Public Function GetOfficialPrice() As Double Implements IMarketValues.GetOfficialPrice
        Return OfficialPrice
    End Function
    ''' <summary>
    ''' Empty unless the constructor's outer Catch ran; the getters still return whatever values
    ''' were set before the failure.
    ''' </summary>
    Public Function GetReturnMessage() As String Implements IMarketValues.GetReturnMessage
        Return returnMessage
    End Function
    Public Function GetVariation() As Double Implements IMarketValues.GetVariation
        Return Variation
    End Function

    ''' <summary>
    ''' Turns &amp;nbsp; into a space and parses only the text before the first space, so "3,25
    ''' xyz" gives 3.25, read in the Italian format. A text with no space makes IndexOf
    ''' return -1 and Substring throw outside the inner Try, so that exception reaches the
    ''' caller. Only an unparsable number returns 0 here.
    ''' </summary>
    Private Function ParsePrezzoData(val As String) As Double
        ' The page text keeps entities, so a non-breaking space arrives as the literal "&nbsp;"
        ' and must become a real space before IndexOf can find it.
        val = val.Replace("&nbsp;", " ")
        val = val.Substring(0, val.IndexOf(" ")).Trim
        Dim l As Double
        Try
            l = Double.Parse(val, Italian)
        Catch ex As Exception
            l = 0
        End Try
        Return l
    End Function
    ''' <summary>
    ''' Expects "dd/mm/yy - hh.mm.ss": the text before the first dash is the date, split on "/", and
    ''' the rest is the time, split on ".". The two-digit year string plus 2000 is numeric addition
    ''' in VB, so yy becomes 20yy. Text with no dash makes IndexOf return -1 and Substring throw
    ''' outside the Try, so the caller's Catch clears the flag. Text that splits but cannot form a
    ''' valid date gets the inner fallback instead. Besides returning the value, it also writes the
    ''' lastdatetime field.
    ''' </summary>
    Private Function ParseDataeOra(Val As String) As DateTime
        Dim DataStr = Val.Substring(0, Val.IndexOf("-")).Trim
        Dim TimeStr = Val.Substring(Val.IndexOf("-") + 1, Val.Length - (Val.IndexOf("-") + 1)).Trim

        Dim DataArr = DataStr.Split("/")
        Dim TimeArr = TimeStr.Split(".")
        Try
            lastdatetime = New DateTime(DataArr(2) + 2000, DataArr(1), DataArr(0), TimeArr(0), TimeArr(1), TimeArr(2))
        Catch ex As Exception
            lastdatetime = New DateTime(2000, 1, 1)
        End Try
        Return lastdatetime
    End Function
    ''' <summary>
    ''' Works like ParseDataeOra, except that date and time are split at the first space once
    ''' "&amp;nbsp;" is replaced. Text with no space throws to the caller, and the caller's Catch
    ''' clears LastDateTimeAvailable.
    ''' </summary>
    Private Function ParseDataeOra2(Val As String) As DateTime
        Val = Val.Replace("&nbsp;", " ")
        Dim DataStr = Val.Substring(0, Val.IndexOf(" ")).Trim
        Dim TimeStr = Val.Substring(Val.IndexOf(" ") + 1, Val.Length - (Val.IndexOf(" ") + 1)).Trim

        Dim DataArr = DataStr.Split("/")
        Dim TimeArr = TimeStr.Split(".")
        Try
            lastdatetime = New DateTime(DataArr(2) + 2000, DataArr(1), DataArr(0), TimeArr(0), TimeArr(1), TimeArr(2))
        Catch ex As Exception
            lastdatetime = New DateTime(2000, 1, 1)
        End Try
        Return lastdatetime
    End Function

    ''' <summary>
    ''' The flags change only in the constructor: the segment step clears some, and a failed date
    ''' lookup clears LastDateTimeAvailable. Every other flag stays True, whatever was parsed.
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
