''' <summary>
''' Refreshes one watchlist row of the active Excel sheet with market data from the provider named
''' in that row. Retrieve checks the header cells and a 30-second throttle, then picks an
''' IMarketValues implementation from the provider and segment cells and lets its constructor do the
''' fetch. It writes every figure, or "N/D" according to the availability flags, plus a bid/ask
''' spread and two stochastic ratios computed by the private helpers. The helpers return strings
''' that Retrieve parses back to numbers, so an "N/D" result raises an exception that a Catch turns
''' into an "N/D" cell.
''' </summary>
Public Class Pricing

    ''' <summary>
    ''' Handles one row number per call, and row 1 holds the headers and is never refreshed. Status
    ''' "W" marks a skipped row, "E" a provider error, and an empty status a successful update.
    ''' </summary>
    Public Shared Sub Retrieve(ByVal rownum As Integer)
        Dim mktValue As IMarketValues = Nothing

        Dim tempsheet As Microsoft.Office.Interop.Excel.Worksheet = Globals.ThisAddIn.Application.ActiveSheet
        ' Code, provider and segment are read before any check, so for row 1 they come from the
        ' header cells, but they are only used for later rows.
        Dim instrumentCode As String = tempsheet.Cells(rownum, wlcolumns.CODICE_STRUMENTO).value
        Dim ProviderName As String = tempsheet.Cells(rownum, wlcolumns.PROVIDER).value
        Dim segmentCode As String = tempsheet.Cells(rownum, wlcolumns.SEGMENTO_MERCATO).value

        ' Treats the sheet as a watchlist only when both header texts match exactly. Any other
        ' sheet gets a message box and no cell is changed.
        If tempsheet.Cells(1, wlcolumns.UPDATE_TIME).value = "Data/Ora aggiornamento" And tempsheet.Cells(1, wlcolumns.CODICE_STRUMENTO).value = "Codice strumento" Then
            If rownum > 1 Then
            ' IsUpToDate is True when the row's last update is less than 30 seconds old. A second
            ' request inside that window only writes the warning in the Else branch.
            If Not IsUpToDate(tempsheet.Cells(rownum, wlcolumns.UPDATE_TIME).value) Then
                ' Clears the cells from status to message before the fetch, so the outcome of an
                ' earlier run is not left beside a new one.
                tempsheet.Range(tempsheet.Cells(rownum, wlcolumns.STATUS), tempsheet.Cells(rownum, wlcolumns.MESSAGGIO)).ClearContents()

                ' Each Case builds a provider object whose constructor downloads the data. An
                ' unknown provider or segment exits with status "W" before any network call and
                ' leaves UPDATE_TIME untouched.
                Select Case ProviderName

                    Case "Borsa Italiana"

                        Select Case segmentCode
                            ' Bond segments go to the bond reader, and every other listed segment,
                            ' from exchange-traded products to shares and certificates, uses the
                            ' equities reader.
                            Case "BTP", "BOT", "CTZ", "CCT", "EUROMOT", "DOMESTICMOT", "EXTRAMOT", "EUROTLX-BOND"
                                mktValue = New BorsaItaliana_BONDS(instrumentCode, segmentCode)
                            Case "ETF", "ETC", "ETN"
                                mktValue = New BorsaItaliana_EQUITIES(instrumentCode, segmentCode)
                            Case "MTA", "AIM", "STAR", "GLOBAL EQUITY MARKET", "EUROTLX-EQUITY"
                                mktValue = New BorsaItaliana_EQUITIES(instrumentCode, segmentCode)
                            Case "EUROTLX-CERTIFICATE", "SEDEX"
                                mktValue = New BorsaItaliana_EQUITIES(instrumentCode, segmentCode)
                            Case Else
                                tempsheet.Cells(rownum, wlcolumns.STATUS) = "W"
                                tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = "Mercato/segmento sconosciuto"
                                Exit Sub
                        End Select

                    Case "Euronext"
                        ' Only these two segment codes are accepted for this provider; any other
                        ' segment is reported as unknown.
                        If segmentCode = "MOT" Or segmentCode = "EUROTLX" Then
                            mktValue = New EuroNext_BONDS(instrumentCode, segmentCode)
                        Else
                            tempsheet.Cells(rownum, wlcolumns.STATUS) = "W"
                            tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = "Mercato/segmento sconosciuto"
                            Exit Sub
                        End If
                    Case "Morningstar"
                        mktValue = New MorningStar(instrumentCode, segmentCode)
                    Case "Xe"
                        mktValue = New Xe(instrumentCode)
                    Case "Investing_IDX"
                        mktValue = New Investing_IDX(instrumentCode)
                    Case "Investing_EXCR"
                        mktValue = New Investing_EXCR(instrumentCode)
                    Case "Yahoo"
                        mktValue = New Yahoo(instrumentCode)
                    Case Else
                        tempsheet.Cells(rownum, wlcolumns.STATUS) = "W"
                        tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = "Provider sconosciuto"
                        Exit Sub
                End Select

                ' A non-empty return message means the fetch failed, so the row gets status "E"
                ' and the provider's text. No figures are written and UPDATE_TIME is not
                ' refreshed, so the row can be retried at once without the throttle.
                If mktValue.GetReturnMessage <> "" Then 'C'è stato un errore nel webservice
                    tempsheet.Cells(rownum, wlcolumns.STATUS) = "E"
                    tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = mktValue.GetReturnMessage
                Else
                    tempsheet.Cells(rownum, wlcolumns.STATUS) = "" 'Pulisce lo stato
                    tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = "" 'Pulisce il messaggio

                    'imposta i valori di mercato
                    tempsheet.Cells(rownum, wlcolumns.UPDATE_TIME) = Date.Now
                    ' Each figure is written only when its flag is set. Otherwise the cell gets
                    ' the text "N/D", so unavailable values never appear as 0.
                    If mktValue.IsLastPriceAvailable Then tempsheet.Cells(rownum, wlcolumns.PREZZO_ULTIMO) = mktValue.GetLastPrice Else tempsheet.Cells(rownum, wlcolumns.PREZZO_ULTIMO) = "N/D"
                    If mktValue.IsLastDateTimeAvailable Then tempsheet.Cells(rownum, wlcolumns.DATAORA_ULTIMO) = mktValue.GetLastDateTime Else tempsheet.Cells(rownum, wlcolumns.DATAORA_ULTIMO) = "N/D"
                    If mktValue.IsLastVolumeAvailable Then tempsheet.Cells(rownum, wlcolumns.VOLUME_ULTIMO) = mktValue.GetLastVolume Else tempsheet.Cells(rownum, wlcolumns.VOLUME_ULTIMO) = "N/D"
                    ' Providers return the variation in percent, and dividing by 100 stores it as
                    ' a fraction: 2 becomes 0.02.
                    If mktValue.IsVariationAvailable Then tempsheet.Cells(rownum, wlcolumns.VARIAZIONE) = mktValue.GetVariation / 100 Else tempsheet.Cells(rownum, wlcolumns.VARIAZIONE) = "N/D" 'Provvisorio
                    If mktValue.IsofficialPriceAvailable Then tempsheet.Cells(rownum, wlcolumns.PREZZO_UFFICIALE) = mktValue.GetOfficialPrice Else tempsheet.Cells(rownum, wlcolumns.PREZZO_UFFICIALE) = "N/D"
                    If mktValue.IsReferencepriceAvailable Then tempsheet.Cells(rownum, wlcolumns.PREZZO_DI_RIFERIMENTO) = mktValue.GetReferencePrice Else tempsheet.Cells(rownum, wlcolumns.PREZZO_DI_RIFERIMENTO) = "N/D"
                    If mktValue.IsVolumeAvailable Then tempsheet.Cells(rownum, wlcolumns.VOLUME) = mktValue.GetVolume Else tempsheet.Cells(rownum, wlcolumns.VOLUME) = "N/D"
                    If mktValue.IsBidVolumeAvailable Then tempsheet.Cells(rownum, wlcolumns.BID_VOLUME) = mktValue.GetBidvolume Else tempsheet.Cells(rownum, wlcolumns.BID_VOLUME) = "N/D"
                    If mktValue.IsBidPriceAvailable Then tempsheet.Cells(rownum, wlcolumns.BID_PRICE) = mktValue.GetBidPrice Else tempsheet.Cells(rownum, wlcolumns.BID_PRICE) = "N/D"
                    If mktValue.IsAskVolumeAvailable Then tempsheet.Cells(rownum, wlcolumns.ASK_VOLUME) = mktValue.GetAskvolume Else tempsheet.Cells(rownum, wlcolumns.ASK_VOLUME) = "N/D"
                    If mktValue.IsAskPriceAvailable Then tempsheet.Cells(rownum, wlcolumns.ASK_PRICE) = mktValue.GetAskPrice Else tempsheet.Cells(rownum, wlcolumns.ASK_PRICE) = "N/D"
                    If mktValue.IsMaxTodayAvailable Then tempsheet.Cells(rownum, wlcolumns.MAX_OGGI) = mktValue.GetMaxToday Else tempsheet.Cells(rownum, wlcolumns.MAX_OGGI) = "N/D"
                    If mktValue.IsMinTodayAvailable Then tempsheet.Cells(rownum, wlcolumns.MIN_OGGI) = mktValue.GetMinToday Else tempsheet.Cells(rownum, wlcolumns.MIN_OGGI) = "N/D"
                    If mktValue.IsMinYearAvailable Then tempsheet.Cells(rownum, wlcolumns.MIN_ANNO) = mktValue.GetMinYear Else tempsheet.Cells(rownum, wlcolumns.MIN_ANNO) = "N/D"
                    If mktValue.IsMaxYearAvailable Then tempsheet.Cells(rownum, wlcolumns.MAX_ANNO) = mktValue.GetMaxYear Else tempsheet.Cells(rownum, wlcolumns.MAX_ANNO) = "N/D"

                    'if both bid and offer prices are available on market values-> calculate spread
                    If mktValue.GetBidPrice > 0 And mktValue.GetAskPrice > 0 Then
                        Try
                            tempsheet.Cells(rownum, wlcolumns.SPREAD) = mktValue.GetAskPrice / mktValue.GetBidPrice - 1

                        Catch ex As Exception
                        End Try
                    Else
                        tempsheet.Cells(rownum, wlcolumns.SPREAD) = "N/D"
                    End If
                    'Bid price is the last price or the bid price if available
                    Dim bidprice As Double
                    ' Falls back to the last price when there is no bid. If that is unavailable
                    ' too, the value is 0, and both stochastic helpers return "N/D" because they
                    ' require a positive price.
                    If mktValue.IsBidPriceAvailable Then bidprice = mktValue.GetBidPrice Else bidprice = mktValue.GetLastPrice

                    'Stocastico Giornaliero Anno 
                    Try
                        ' The yearly ratio needs both yearly extremes. Today's range is added only
                        ' when both daily extremes exist; otherwise the three-argument overload is
                        ' used.
                        If mktValue.IsMaxYearAvailable And mktValue.IsMinYearAvailable Then
                            If mktValue.IsMaxTodayAvailable And mktValue.IsMinTodayAvailable Then
                                Try
                                    ' Double.Parse throws on an "N/D" result from the helper, and
                                    ' this Catch turns that into an "N/D" cell.
                                    tempsheet.Cells(rownum, wlcolumns.STOCASTICO_YEAR).value = Double.Parse(GetStocasticoYear(bidprice, mktValue.GetMaxYear, mktValue.GetMinYear, mktValue.GetMaxToday, mktValue.GetMinToday))
                                Catch ex As Exception
                                    tempsheet.Cells(rownum, wlcolumns.STOCASTICO_YEAR).value = "N/D"
                                End Try
                            Else
                                Try
                                    tempsheet.Cells(rownum, wlcolumns.STOCASTICO_YEAR).value = Double.Parse(GetStocasticoYear(bidprice, mktValue.GetMaxYear, mktValue.GetMinYear))
                                Catch ex As Exception
                                    tempsheet.Cells(rownum, wlcolumns.STOCASTICO_YEAR).value = "N/D"
                                End Try
                            End If
                        Else
                            tempsheet.Cells(rownum, wlcolumns.STOCASTICO_YEAR).value = "N/D"
                        End If
                    Catch ex As Exception
                        tempsheet.Cells(rownum, wlcolumns.STOCASTICO_YEAR).value = "N/D"
                    End Try

                    'Stocasico Giornaliero oggi
                    Try
                        ' Today's ratio needs both daily extremes, and the helper also answers
                        ' "N/D" when they are equal.
                        If mktValue.IsMaxTodayAvailable And mktValue.IsMinTodayAvailable Then
                            tempsheet.Cells(rownum, wlcolumns.STOCASTICO_DAILY).value = Double.Parse(GetStocasticoDaily(bidprice, mktValue.GetMinToday, mktValue.GetMaxToday))
                        Else
                            tempsheet.Cells(rownum, wlcolumns.STOCASTICO_DAILY).value = "N/D"
                        End If
                    Catch ex As Exception
                        tempsheet.Cells(rownum, wlcolumns.STOCASTICO_DAILY).value = "N/D"
                    End Try

                End If

            Else
                ' Throttle branch: the row was updated less than 30 seconds ago, so nothing is
                ' fetched and only the warning is written.
                tempsheet.Cells(rownum, wlcolumns.STATUS) = "W"
                Try
                    ' Shows the stored update time plus five minutes. If the cell does not parse
                    ' as a date, the fixed text below is written instead.
                    tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = "Dato scaricato meno di 5 minuti fa. Attendere le " & Date.Parse(tempsheet.Cells(rownum, wlcolumns.UPDATE_TIME).value).AddMinutes(5)

                Catch ex As Exception
                    tempsheet.Cells(rownum, wlcolumns.MESSAGGIO) = "Dato scaricato meno di 5 minuti fa. Attendere le 5 minuti tra una ricerca e l'altra"
                End Try

            End If
            End If
        Else
            MsgBox("Il foglio Excel corrente non sembra essere una watchlist", MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Empty cells and text that Date.Parse rejects count as out of date, so such rows are always
    ''' refreshed. For example, an update at 10:00:00 checked at 10:00:20 gives 10:00:30, which is
    ''' later than now, so the row counts as up to date and is skipped.
    ''' </summary>
    Private Shared Function IsUpToDate(ByVal val As String) As Boolean
        Dim response As Boolean
        If val = "" Then
            response = False
        Else
            Try
                If Date.Parse(val).AddSeconds(30) > Date.Now Then
                    response = True
                Else
                    response = False
                End If
            Catch ex As Exception
                response = False
            End Try
        End If
        Return response
    End Function

    ''' <summary>
    ''' Passes the yearly extremes again as today's range, which leaves the min and max unchanged,
    ''' so the result depends only on the year.
    ''' </summary>
    Private Shared Function GetStocasticoYear(ByVal CurrentPrice As Double, ByVal MaxYearPrice As Double, ByVal minyearPrice As Double) As String
        Return GetStocasticoYear(CurrentPrice, MaxYearPrice, minyearPrice, MaxYearPrice, minyearPrice)
    End Function

    ''' <summary>
    ''' Widens the yearly range with today's range and the current price, then places the price in
    ''' it on a 0 to 1 scale, rounded to two decimals. For example, price 12, year 10 to 20 and
    ''' today 11 to 13 give min 10 and max 20, so (12 - 10) / (20 - 10) = 0.2. Any non-positive
    ''' input returns "N/D".
    ''' </summary>
    Private Shared Function GetStocasticoYear(ByVal CurrentPrice As Double, ByVal MaxYearPrice As Double, ByVal minyearPrice As Double, ByVal maxtodayprice As Double, ByVal mintodayprice As Double) As String
        If CurrentPrice > 0 And MaxYearPrice > 0 And minyearPrice > 0 And maxtodayprice > 0 And mintodayprice > 0 Then
            Dim minprice As Double = Math.Min(CurrentPrice, minyearPrice)
            minprice = Math.Min(minprice, mintodayprice)
            Dim maxprice As Double = Math.Max(CurrentPrice, MaxYearPrice)
            maxprice = Math.Max(maxprice, maxtodayprice)
            ' The Double result is converted to String on return, and Retrieve parses it back.
            Return Math.Round(((CurrentPrice - minprice) / (maxprice - minprice)), 2)
        Else
            Return "N/D"
        End If
    End Function

    ''' <summary>
    ''' Places the current price inside today's range, widened to include the price itself. For
    ''' example, price 12.5 in a range of 12 to 13 gives 0.5, and a price of 13.5 moves the max to
    ''' 13.5 and gives 1.
    ''' </summary>
    Private Shared Function GetStocasticoDaily(ByVal CurrentPrice As Double, ByVal minTodayPrice As Double, ByVal MaxTodayPrice As Double) As String
        If CurrentPrice > 0 And MaxTodayPrice > 0 And minTodayPrice > 0 Then 'Vecchia condizione uguale a quella dell'anno
            ' Equal daily extremes return "N/D", even when the price differs from them and the
            ' widened range would not be zero.
            If minTodayPrice = MaxTodayPrice Then
                Return "N/D"
            Else
                Dim minprice As Double = Math.Min(CurrentPrice, minTodayPrice)
                Dim maxprice As Double = Math.Max(CurrentPrice, MaxTodayPrice)
                Return Math.Round(((CurrentPrice - minprice) / (maxprice - minprice)), 2)
            End If
        Else
            Return "N/D"
        End If
    End Function

End Class
