' Stand-in for the quote web sites that MarketValues' providers read (Borsa Italiana, Euronext,
' Morningstar, Investing, Yahoo, Xe), which can't be reached here. It serves on 127.0.0.1 pages built
' from a quote book that its caller fills, in the markup and number format each provider reads, and
' routes the providers' https requests to itself, so their code runs unchanged.
Imports System.Globalization
Imports System.Net
Imports System.Text

''' <summary>
''' What a site shows of one instrument. Time is the last trade's time, in Italian time.
''' </summary>
Public Class Quote
    Public Last, Variation, Bid, Ask, Official, Reference, MinToday, MaxToday, MinYear, MaxYear As Double
    Public LastVolume, Volume, BidVolume, AskVolume As Long
    Public Time As Date
End Class

Public Class QuoteSites
    Implements IWebRequestCreate

    Private Shared ReadOnly Running As New Lazy(Of QuoteSites)(Function() New QuoteSites())

    ''' <summary>
    ''' Quotes by "site|segment|code"; the segment is "" where the site has none, and for Borsa
    ''' Italiana it is the page that shows the segment.
    ''' </summary>
    Public ReadOnly Book As New Dictionary(Of String, Quote)

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly port As Integer
    Private Shared ReadOnly Ita As CultureInfo = CultureInfo.GetCultureInfo("it-IT")
    Private Shared ReadOnly Eng As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Borsa Italiana's page of each segment, and the kind of page it is.
    ''' </summary>
    Private Shared ReadOnly BorsaPages As New Dictionary(Of String, String()) From {
        {"BTP", {"/borsa/obbligazioni/mot/btp/dati-completi.html", "MOT"}},
        {"BOT", {"/borsa/obbligazioni/mot/bot/dati-completi.html", "MOT"}},
        {"CTZ", {"/borsa/obbligazioni/mot/ctz/dati-completi.html", "MOT"}},
        {"CCT", {"/borsa/obbligazioni/mot/cct/dati-completi.html", "MOT"}},
        {"EUROMOT", {"/borsa/obbligazioni/mot/euro-obbligazioni/dati-completi.html", "MOT"}},
        {"DOMESTICMOT", {"/borsa/obbligazioni/mot/obbligazioni-in-euro/dati-completi.html", "MOT"}},
        {"EXTRAMOT", {"/borsa/obbligazioni/extramot/dati-completi.html", "MOT"}},
        {"PROFESSIONAL", {"/borsa/obbligazioni/segmento-professionale/dati-completi.html", "MOT"}},
        {"EXTRAMOTPRO3", {"/borsa/obbligazioni/extramot-procube/dati-completi.html", "MOT"}},
        {"EUROTLX", {"/borsa/obbligazioni/eurotlx/dati-completi.html", "TLX"}},
        {"ETF", {"/borsa/etf/dettaglio.html", "ETF"}},
        {"ETC", {"/borsa/etc-etn/dettaglio.html", "ETF"}},
        {"ETN", {"/borsa/etc-etn/dettaglio.html", "ETF"}},
        {"MTA", {"/borsa/azioni/dati-completi.html", "SHARE"}},
        {"STAR", {"/borsa/azioni/dati-completi.html", "SHARE"}},
        {"AIM", {"/borsa/azioni/aim-italia/dati-completi.html", "SHARE"}},
        {"GLOBAL EQUITY MARKET", {"/borsa/azioni/global-equity-market/dati-completi.html", "SHARE"}},
        {"EUROTLX-EQUITY", {"/borsa/azioni/eurotlx/dati-completi.html", "TLX"}},
        {"SEDEX", {"/borsa/cw-e-certificates/dati-mercato.html", "SEDEX"}},
        {"EUROTLX-CERTIFICATE", {"/borsa/cw-e-certificates/eurotlx/dati-completi.html", "TLX"}}}

    ''' <summary>
    ''' The label/value table of each kind of Borsa Italiana page: label=field pairs parted by "|",
    ''' where a field ending in "+" shows its date after the price.
    ''' </summary>
    Private Shared ReadOnly BorsaLabels As New Dictionary(Of String, String) From {
        {"MOT", "Prezzo ultimo contratto=last|Data - Ora ultimo contratto=time|Volume ultimo=lastvol|Prezzo ufficiale=official|Prezzo di riferimento=reference|Volume totale=volume|Var %=var|Min oggi=mintoday|Max oggi=maxtoday|Min anno=minyear|Max anno=maxyear"},
        {"TLX", "Prezzo ultimo contratto=last|Data - Ora ultimo contratto:=time|Quantit&agrave; ultimo contratto=lastvol|Prezzo di riferimento statico=reference|Prezzo di riferimento dinamico=reference|Volume giornaliero=volume|Var %=var|Min oggi=mintoday|Max oggi=maxtoday|Minimo dell'anno=minyear|Massimo dell'anno=maxyear"},
        {"ETF", "Data - Ora ultimo contratto=time|Volume ultimo=lastvol|Prezzo ufficiale=official+|Prezzo di riferimento=reference+|Volume totale=volume|Var %=var|Min oggi=mintoday|Max oggi=maxtoday|Min anno=minyear|Max anno=maxyear"},
        {"SHARE", "Prezzo ultimo contratto=last|Data - Ora ultimo contratto:=time|Quantit&agrave; ultimo=lastvol|Prezzo ufficiale=official+|Prezzo di riferimento=reference+|Quantit&agrave; totale=volume|Var %=var|Min oggi=mintoday|Max oggi=maxtoday|Min anno=minyear+|Max anno=maxyear+"},
        {"SEDEX", "Prezzo ultimo contratto=last|Data - Ora ultimo contratto=time|Volume ultimo=lastvol|Prezzo ufficiale=official|Prezzo di riferimento=reference|Var %=var|Min oggi=mintoday|Max oggi=maxtoday|Min anno=minyear|Max anno=maxyear"}}

    ''' <summary>
    ''' The one stand-in of this process: https prefixes can be routed only once.
    ''' </summary>
    Public Shared Function Start() As QuoteSites
        Return Running.Value
    End Function

    Private Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        For Each site In {"www.borsaitaliana.it", "live.euronext.com", "www.morningstar.it", "www.investing.com", "finance.yahoo.com", "www.xe.com"}
            WebRequest.RegisterPrefix("https://" & site & "/", Me)
        Next
        Dim server As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        server.Start()
    End Sub

    ''' <summary>
    ''' Puts a quote in the book. For Investing the segment is "indices" or "currencies"; for
    ''' Euronext "MOT" or "EUROTLX"; for Xe the code is a pair such as "EUR/USD".
    ''' </summary>
    Public Sub Add(site As String, code As String, segment As String, quote As Quote)
        If site = "Borsa Italiana" Then segment = BorsaPages(segment)(0)
        Book(site & "|" & segment & "|" & code) = quote
    End Sub

    Private Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
        Return WebRequest.CreateHttp("http://127.0.0.1:" & port & "/" & uri.Host & uri.PathAndQuery)
    End Function

    Private Sub Serve()
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim page As String = Nothing
            Try
                page = Render(context.Request.Url.AbsolutePath, context.Request.QueryString)
            Catch ex As KeyNotFoundException
            End Try
            If page Is Nothing Then
                context.Response.StatusCode = 404
                page = "<html><body><h1>404 Pagina non trovata</h1></body></html>"
            End If
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(page)
            context.Response.ContentType = "text/html; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' The page at a path ("/host/path"), or Nothing where the site has no such page. A code the
    ''' book doesn't hold throws KeyNotFoundException.
    ''' </summary>
    Private Function Render(path As String, query As Specialized.NameValueCollection) As String
        Dim host As String = path.Split("/"c)(1)
        path = path.Substring(host.Length + 1)
        Select Case host
            Case "www.borsaitaliana.it"
                Dim kind = BorsaPages.Values.FirstOrDefault(Function(p) p(0) = path)
                If kind Is Nothing Then Return Nothing
                Return BorsaItaliana(kind(1), Book("Borsa Italiana|" & path & "|" & query("isin")))
            Case "live.euronext.com"
                Dim product As String = path.Replace("/en/ajax/getDetailedQuote/", "")
                Dim segment As String = If(product.EndsWith("-ETLX"), "EUROTLX", "MOT")
                Return Euronext(Book("Euronext|" & segment & "|" & product.Substring(0, product.LastIndexOf("-"))))
            Case "www.morningstar.it"
                Return Morningstar(Book("Morningstar||" & query("id")))
            Case "www.investing.com"
                If path = "/indices/major-indices" Then Return Investing("indices")
                If path = "/currencies/streaming-forex-rates-majors" Then Return Investing("currencies")
            Case "finance.yahoo.com"
                Return Yahoo(Book("Yahoo||" & path.Replace("/quote/", "").TrimEnd("/"c)))
            Case "www.xe.com"
                Return Xe(query("To"), Book("Xe||" & query("From") & "/" & query("To")))
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Borsa Italiana, Italian numbers: the header with the last price and the time of the last
    ''' trade at fixed places, the label/value table of the page's kind, and the first level of the
    ''' book (bid volume, bid, ask, ask volume; after the level and an empty cell except on EuroTLX).
    ''' </summary>
    Private Function BorsaItaliana(kind As String, q As Quote) As String
        Dim html As New StringBuilder("<html><body><div id=""fullcontainer""><main><section><div></div><div></div><div></div>")
        html.Append("<div><div><article><div><div><div></div>")
        html.Append("<div><div><span><strong>" & q.Last.ToString("#,##0.00##", Ita) & "</strong></span></div></div>")
        html.Append("<div><span>Ultimo contratto</span><span><strong>" & q.Time.ToString("dd/MM/yy", Ita) & "&nbsp;" & q.Time.ToString("HH.mm.ss", Ita) & "</strong></span></div>")
        html.Append("</div></div></article></div></div></section></main></div><table class=""m-table -clear-m"">")
        For Each pair In BorsaLabels(kind).Split("|"c)
            Dim label As String = pair.Split("="c)(0), field As String = pair.Split("="c)(1)
            Dim value As String
            Select Case field.TrimEnd("+"c)
                Case "time" : value = q.Time.ToString("dd/MM/yy - HH.mm.ss", Ita)
                Case "lastvol" : value = q.LastVolume.ToString("#,##0", Ita)
                Case "volume" : value = q.Volume.ToString("#,##0", Ita)
                Case Else : value = Price(q, field.TrimEnd("+"c)).ToString("#,##0.00##", Ita)
            End Select
            If field.EndsWith("+") Then value &= " - " & q.Time.ToString("dd/MM/yy", Ita)
            html.Append("<tr><td>" & label & "</td><td>" & value & "</td></tr>")
        Next
        html.Append("</table><table class=""m-table -responsive -clear-m""><tbody><tr>")
        If kind <> "TLX" Then html.Append("<td>1</td><td></td>")
        html.Append("<td>" & q.BidVolume.ToString("#,##0", Ita) & "</td><td>" & q.Bid.ToString("#,##0.00##", Ita) & "</td>")
        html.Append("<td>" & q.Ask.ToString("#,##0.00##", Ita) & "</td><td>" & q.AskVolume.ToString("#,##0", Ita) & "</td>")
        Return html.Append("</tr></tbody></table></body></html>").ToString()
    End Function

    Private Shared Function Price(q As Quote, field As String) As Double
        Select Case field
            Case "last" : Return q.Last
            Case "official" : Return q.Official
            Case "reference" : Return q.Reference
            Case "var" : Return q.Variation
            Case "mintoday" : Return q.MinToday
            Case "maxtoday" : Return q.MaxToday
            Case "minyear" : Return q.MinYear
            Case Else : Return q.MaxYear
        End Select
    End Function

    ''' <summary>
    ''' Euronext's detailed quote, English numbers.
    ''' </summary>
    Private Function Euronext(q As Quote) As String
        Dim rows As New StringBuilder()
        For Each row In {"Change %", q.Variation.ToString("+0.00;-0.00;0.00", Eng) & "%", "Volume", q.Volume.ToString("#,##0", Eng),
                         "Best Bid", q.Bid.ToString("#,##0.00##", Eng), "Best Bid Volume", q.BidVolume.ToString("#,##0", Eng),
                         "Best Ask", q.Ask.ToString("#,##0.00##", Eng), "Best Ask Volume", q.AskVolume.ToString("#,##0", Eng),
                         "High", q.MaxToday.ToString("#,##0.00##", Eng), "Low", q.MinToday.ToString("#,##0.00##", Eng),
                         "Previous Close", q.Reference.ToString("#,##0.00##", Eng)}.Select(Function(s, i) If(i Mod 2 = 0, "<tr><td>" & s & "</td>", "<td>" & s & "</td></tr>"))
            rows.Append(row)
        Next
        Return "<div><span id=""header-instrument-price"">" & q.Last.ToString("#,##0.00##", Eng) & "</span>" &
               "<div class=""ml-2 last-price-date-time"">" & q.Time.ToString("dd/MM/yyyy - HH:mm", Eng) & "</div>" &
               "<table id=""detailed-quote"">" & rows.ToString() & "</table></div>"
    End Function

    ''' <summary>
    ''' Morningstar's fund snapshot, Italian numbers: the NAV with its date, then the last change. A
    ''' figure that is NaN, or no time, is shown as "-".
    ''' </summary>
    Private Function Morningstar(q As Quote) As String
        Return "<html><body><table class=""snapshotTextColor snapshotTextFontStyle snapshotTable overviewKeyStatsTable"">" &
               "<tr><td class=""titleBarHeading"" colspan=""3"">Statistiche Principali</td></tr>" &
               "<tr><td class=""line heading"">NAV<br /><span class=""heading"">" & If(q.Time = Nothing, "-", q.Time.ToString("dd/MM/yyyy", Ita)) & "</span></td><td class=""line""></td><td class=""line text"">" & If(Double.IsNaN(q.Last), "-", "EUR " & q.Last.ToString("0.00##", Ita)) & "</td></tr>" &
               "<tr><td class=""line heading"">Var.Ultima Quotazione</td><td class=""line""></td><td class=""line text"">" & If(Double.IsNaN(q.Variation), "-", q.Variation.ToString("0.00", Ita) & "%") & "</td></tr>" &
               "</table></body></html>"
    End Function

    ''' <summary>
    ''' Investing's table of one section, a row for each of its quotes, English numbers: for indices
    ''' name, last, high, low, change, change % and time; for currencies pair, bid, ask, high, low,
    ''' change, change % and time. The time of a trade of today is in the site's time, six hours
    ''' behind Italy; an earlier one shows its day.
    ''' </summary>
    Private Function Investing(section As String) As String
        Dim html As New StringBuilder("<html><body><table><tbody>")
        For Each entry In Book.Where(Function(e) e.Key.StartsWith("Investing|" & section & "|"))
            Dim q As Quote = entry.Value
            html.Append("<tr class=""datatable-v2_row__hkEus dynamic-table-v2_row__ILVMx""><td></td><td><a>" & entry.Key.Split("|"c)(2) & "</a></td>")
            Dim figures As Double() = If(section = "indices", {q.Last, q.MaxToday, q.MinToday}, {q.Bid, q.Ask, q.MaxToday, q.MinToday})
            For Each figure In figures
                html.Append("<td>" & figure.ToString("#,##0.00##", Eng) & "</td>")
            Next
            html.Append("<td>" & (q.Last - q.Reference).ToString("+#,##0.00##;-#,##0.00##;0.00", Eng) & "</td>")
            html.Append("<td>" & q.Variation.ToString("+0.00;-0.00;0.00", Eng) & "%</td>")
            html.Append("<td>" & If(q.Time.Date = Date.Today, q.Time.AddHours(-6).ToString("HH:mm:ss", Eng), q.Time.ToString("dd/MM", Eng)) & "</td></tr>")
        Next
        Return html.Append("</tbody></table></body></html>").ToString()
    End Function

    ''' <summary>
    ''' Yahoo's quote page, English numbers; the time is shown in New York time, six hours behind Italy.
    ''' </summary>
    Private Function Yahoo(q As Quote) As String
        Return "<html><body><div slot=""marketTimeNotice""><span>As of " & q.Time.AddHours(-6).ToString("h:mm tt", Eng) & " EDT. Market Open.</span></div>" &
               "<div class=""container svelte-mgkamr""><fin-streamer data-field=""regularMarketPrice"">" & q.Last.ToString("#,##0.00", Eng) & "</fin-streamer>" &
               "<fin-streamer data-field=""regularMarketChangePercent"">(" & q.Variation.ToString("+0.00;-0.00;0.00", Eng) & "%)</fin-streamer></div>" &
               "<fin-streamer data-field=""regularMarketDayRange"">" & q.MinToday.ToString("#,##0.00", Eng) & " - " & q.MaxToday.ToString("#,##0.00", Eng) & "</fin-streamer>" &
               "<fin-streamer data-field=""fiftyTwoWeekRange"">" & q.MinYear.ToString("#,##0.00", Eng) & " - " & q.MaxYear.ToString("#,##0.00", Eng) & "</fin-streamer>" &
               "<fin-streamer data-field=""regularMarketVolume"">" & q.Volume.ToString("#,##0", Eng) & "</fin-streamer>" &
               "<fin-streamer data-field=""regularMarketPreviousClose"">" & q.Reference.ToString("#,##0.00", Eng) & "</fin-streamer></body></html>"
    End Function

    ''' <summary>
    ''' Xe's converter for one unit, English numbers: the rate's last four digits faded, its time in UTC.
    ''' </summary>
    Private Function Xe(target As String, q As Quote) As String
        Dim rate As String = q.Last.ToString("#,##0.000000", Eng)
        Return "<html><body><p class=""result__BigRate"">" & rate.Substring(0, rate.Length - 4) & "<span class=""faded-digits"">" & rate.Substring(rate.Length - 4) & "</span> " & target & "</p>" &
               "<div>Mid-market rate at " & q.Time.ToUniversalTime().ToString("HH:mm", Eng) & " UTC</div></body></html>"
    End Function

End Class
