' Two providers scrape quotes from public web pages into the fields exposed through IMarketValues.
' Each class does all its work in the constructor: it loads the page with HtmlAgilityPack, picks
' text by XPath, rewrites the number text so that Double.Parse can read it in the Italian format,
' and stores the results in private fields. The getters only return those fields, so one instance
' holds one snapshot. A value that can't be found or parsed keeps its field default. The
' Is…Available methods tell callers which fields a provider fills at all, and GetReturnMessage
' carries load errors and, for Investing_IDX, an unknown code.
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports HtmlAgilityPack
Imports System.Net
Imports log4net

''' <summary>
''' Finds one index by its displayed name in the major-indices table and fills only the last price,
''' the day's high and low, the variation and the time, which are the fields whose flags start True
''' below.
''' </summary>
Public Class Investing_IDX
    Implements IMarketValues

    ''' <summary>
    ''' -1 marks a volume that was not read; this class never assigns it, so GetVolume always
    ''' returns -1 here.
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
    ''' Fields without an initializer start at 0.0, 0 or DateTime.MinValue, and the getters return
    ''' those values when nothing was parsed.
    ''' </summary>
    Private minyear As Double
    Private maxyear As Double
    Private lastvolume As Integer
    Private lastdatetime As DateTime
    Private OfficialPrice As Double
    Private returnMessage As String = String.Empty
    Private Variation As Double

    ''' <summary>
    ''' These flags are never reassigned after construction, so availability is fixed per class and
    ''' does not depend on what a given page yielded.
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
    Private MinTodayAvailable As Boolean = True
    Private MaxTodayAvailable As Boolean = True
    Private MinYearAvailable As Boolean = False
    Private MaxYearAvailable As Boolean = False
    Private VariationAvailable As Boolean = True


    Private returncode As Integer = 0

    ''' <summary>
    ''' MarketCode is compared with the first cell of each row, so it must be the index name exactly
    ''' as the table shows it, apart from letter case.
    ''' </summary>
    Sub New(ByVal MarketCode As String)

        Dim dataLink As String = "https://www.investing.com/indices/major-indices"
        Dim filteredValues As New List(Of String)
        ' In XPath, @class='…' compares the whole attribute string, so a renamed or reordered
        ' class on the site matches no cell and ends in the "not found" message.
        Dim XPathString As String = "//tr[@class='datatable-v2_row__hkEus dynamic-table-v2_row__ILVMx']//td"
        Dim web As New HtmlWeb
        ' ServicePointManager.SecurityProtocol applies to the whole process, so this assignment
        ' replaces the protocol set for every later connection made through it.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim doc As HtmlAgilityPack.HtmlDocument
        ' A page that can't be loaded is reported as the provider's error.
        Try
            doc = web.Load(dataLink)
        Catch ex As Exception
            returnMessage = ex.Message
            Exit Sub
        End Try
        ' SelectNodes returns Nothing when no cell matches the class names: no row is read then.
        Dim dataNode As HtmlNodeCollection = doc.DocumentNode.SelectNodes(XPathString)
        Dim result As Boolean
        ' On Nothing the If yields 0, so the upper bound is -1 and the loop body never runs.
        For i As Integer = 0 To If(dataNode?.Count, 0) - 1
            ' Empty cells are dropped, so the fixed offsets below hold only while every row gives
            ' exactly seven non-empty cells.
            If dataNode.Item(i).InnerText.Trim <> "" Then
                ' Encoded ampersands become plain "&" and the word "derived" is removed from every
                ' cell, so a name written with a plain ampersand can match the code.
                filteredValues.Add(dataNode.Item(i).InnerText.Trim.Replace("&amp;", "&").Replace("derived", ""))
            End If
        Next
        result = False
        ' Step 7 jumps from one row start to the next: offset 0 is the name, 1 the last price, 2
        ' the high, 3 the low, 5 the variation and 6 the time. Offset 4 is not read.
        For i As Integer = 0 To filteredValues.Count - 1 Step 7
            ' UCase on both sides makes the match case-insensitive: "abc" matches a row named
            ' "ABC".
            If UCase(MarketCode) = UCase(filteredValues.Item(i).Trim) Then
                result = True
                ' These Console lines only trace the matched cells and do not affect the stored
                ' values.
                Console.WriteLine(i & " Indice -> " & filteredValues.Item(i))
                Console.WriteLine(i & " Last   -> " & filteredValues.Item(i + 1))
                Try
                    ' Thousands commas are removed and the dot becomes a comma, so "4,512.30"
                    ' becomes "4512,30", which Double.Parse reads in the Italian format. Any
                    ' failure leaves 0.0.
                    lastPrice = Double.Parse(filteredValues.Item(i + 1).Replace(",", "").Replace(".", ","), Italian)
                Catch ex As Exception
                    lastPrice = 0.0
                End Try

                Console.WriteLine(i & " High   -> " & filteredValues.Item(i + 2))
                Try
                    maxToday = Double.Parse(filteredValues.Item(i + 2).Replace(",", "").Replace(".", ","), Italian)
                Catch ex As Exception
                    maxToday = 0.0
                End Try

                Console.WriteLine(i & " Low -   > " & filteredValues.Item(i + 3))
                Try
                    mintoday = Double.Parse(filteredValues.Item(i + 3).Replace(",", "").Replace(".", ","), Italian)
                Catch ex As Exception
                    mintoday = 0.0
                End Try

                Console.WriteLine(i & " var(%) -> " & filteredValues.Item(i + 5))
                Try
                    ' "+0.85%" loses its "+" and "%" and its dot becomes a comma, giving "0,85"
                    ' and so 0.85. "-1.20%" becomes "-1,20" and so -1.2.
                    Variation = Double.Parse(filteredValues.Item(i + 5).Replace(",", "").Replace(".", ",").Replace("+", "").Replace("%", ""), Italian)
                Catch ex As Exception
                    Variation = 0.0
                End Try

                Console.WriteLine(i & " Time   -> " & filteredValues.Item(i + 6))

                ' The third character tells the two formats apart: "dd/mm" is the date of a past
                ' close and "hh:mm:ss" is a time from today. Any other character leaves
                ' lastdatetime at DateTime.MinValue.
                Select Case filteredValues.Item(i + 6).Substring(2, 1)
                    Case "/"
                        'Era ultima chiusura
                        Try
                            ' These string-to-Integer assignments rely on implicit conversion, and
                            ' a non-numeric pair throws and is swallowed. The year is today's, or
                            ' last year's for a day still to come (a December close read in January).
                            Dim dd As Integer = filteredValues.Item(i + 6).Substring(0, 2)
                            Dim mm As Integer = filteredValues.Item(i + 6).Substring(3, 2)
                            ' An impossible date such as "31/02" makes the DateTime constructor
                            ' throw; the empty Catch then leaves lastdatetime at
                            ' DateTime.MinValue.
                            lastdatetime = New DateTime(DateTime.Today.Year, mm, dd, 0, 0, 0)
                            If lastdatetime > DateTime.Today Then lastdatetime = lastdatetime.AddYears(-1)
                        Catch ex As Exception

                        End Try
                        Exit Select

                    Case ":"
                        'Trade la data di oggi
                        Try
                            Dim hh As Integer = filteredValues.Item(i + 6).Substring(0, 2)
                            ' The site's time is six hours behind. A listed time of 18:00 or later
                            ' falls after midnight here, where it is read, so it wraps to today's
                            ' early hours: "13:05:20" becomes 19:05:20 and "19:00:00" 01:00:00.
                            hh = (hh + 6) Mod 24

                            Dim mm As Integer = filteredValues.Item(i + 6).Substring(3, 2)
                            Dim ss As Integer = filteredValues.Item(i + 6).Substring(6, 2)
                            ' Minutes and seconds are read from fixed positions 3 and 6, so the
                            ' cell must be a zero-padded "hh:mm:ss". The date part is always
                            ' today's.
                            lastdatetime = New DateTime(DateTime.Today.Year, DateTime.Today.Month, DateTime.Today.Day, hh, mm, ss)
                        Catch ex As Exception

                        End Try
                        Exit Select
                End Select
                ' The search stops at the first row whose name matches, so later rows with the
                ' same name are never read.
                Exit For
            End If
        Next
        ' A code that no row names is the provider's error, so no zeros are written as its values.
        If Not result Then returnMessage = "Strumento non trovato: " & MarketCode

    End Sub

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


    ''' <summary>
    ''' Empty after a successful lookup; otherwise holds the load exception's message or the
    ''' "Strumento non trovato" text with the code appended.
    ''' </summary>
    Public Function GetReturnMessage() As String Implements IMarketValues.GetReturnMessage
        Return returnMessage
    End Function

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
    ''' This class never assigns returncode, so the result is always 0.
    ''' </summary>
    Public Function GetReturnCode() As Integer Implements IMarketValues.GetReturnCode
        Return returncode
    End Function
End Class

''' <summary>
''' Reads one quote page, with MarketCode as the symbol. It fills the price, the percent change, the
''' day and 52-week ranges, the volume and the previous close. Each field is parsed in its own Try,
''' so a missing element leaves only that field at its default.
''' </summary>
Public Class Yahoo
    Implements IMarketValues

    ''' <summary>
    ''' Stays -1 when the volume element is missing or its text isn't a whole number.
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
    Private lastdatetime As DateTime
    Private OfficialPrice As Double
    Private returnMessage As String = String.Empty
    Private Variation As Double
    Private psegmentcode As String
    ''' <summary>
    ''' Set to 1 only in the Catch around the page load; each later Catch in the constructor assigns
    ''' 0.
    ''' </summary>
    Private returncode As Integer = 0

    Sub New(ByVal MarketCode As String)
        Dim doc As HtmlAgilityPack.HtmlDocument
        ' If Load fails, its error is the provider's message, and doc stays Nothing: every block
        ' below fails inside its own Try, leaving all fields at their defaults.
        Try
            ' MarketCode goes into the URL path as given, so it must be the symbol the site itself
            ' uses.
            Dim dataLink As String = "https://finance.yahoo.com/quote/" & MarketCode & "/"
            Dim web As New HtmlWeb
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            doc = web.Load(dataLink)
        Catch ex As Exception
            returncode = 1
            returnMessage = ex.Message
        End Try

        Try
            ' SelectSingleNode returns Nothing when no element matches, and reading InnerText on
            ' it then throws. The Catch swallows this, which is how every block below skips a
            ' field that is absent.
            Dim ltd As String = doc.DocumentNode.SelectSingleNode("//div[@slot='marketTimeNotice']//span").InnerText
            Console.WriteLine(ltd)

            ' formatLastTradeTime returns 1 January 2000 for any notice it can't read, so that
            ' date rather than DateTime.MinValue marks an unknown time.
            lastdatetime = formatLastTradeTime(ltd)
        Catch ex As Exception
            returncode = 0
        End Try

        Try
            Dim lp As String = doc.DocumentNode.SelectSingleNode("//div[@class='container svelte-mgkamr']//fin-streamer[@data-field='regularMarketPrice']").InnerText
            Console.WriteLine(lp)
            ' Thousands commas go and the dot becomes a comma (here and in the ranges and previous
            ' close), so Double.Parse reads the figure in the Italian format.
            lp = lp.Replace(",", "").Replace(".", ",")
            Console.WriteLine(lp)
            lastPrice = Double.Parse(lp, Italian)
        Catch ex As Exception
            returncode = 0
        End Try

        Try
            ' "(+1.23%)" loses its brackets, "+" and "%" and its dot becomes a comma, giving
            ' "1,23" and so 1.23. "(-0.45%)" gives -0.45.
            Dim vp As String = doc.DocumentNode.SelectSingleNode("//div[@class='container svelte-mgkamr']//fin-streamer[@data-field='regularMarketChangePercent']").InnerText
            Console.WriteLine(vp)
            vp = vp.Replace("(", "").Replace(")", "")
            vp = vp.Replace("+", "")
            vp = vp.Replace(".", ",").Replace("%", "")
            Console.WriteLine(vp)
            Variation = Double.Parse(vp, Italian)
        Catch ex As Exception
            returncode = 0
        End Try

        Try
            ' Text such as "4,480.10 - 4,512.30" gives "4480,10" and "4512,30", so mintoday is
            ' 4480.1 and maxToday is 4512.3.
            Dim dr As String = doc.DocumentNode.SelectSingleNode("//fin-streamer[@data-field='regularMarketDayRange']").InnerText
            Console.WriteLine(dr)
            ' Splits "low - high" on the hyphen, so bounds(0) is the day's low and bounds(1) the high. A
            ' failed high parse is ignored and leaves 0.0.
            Dim bounds As String() = dr.Split("-"c)
            Try
                mintoday = Double.Parse(bounds(0).Trim.Replace(",", "").Replace(".", ","), Italian)
            Catch ex As Exception
                returncode = 0
            End Try
            Try
                maxToday = Double.Parse(bounds(1).Trim.Replace(",", "").Replace(".", ","), Italian)
            Catch ex As Exception
            End Try
            Console.WriteLine(mintoday)
            Console.WriteLine(maxToday)
        Catch ex As Exception
            returncode = 0
        End Try

        Try
            ' The 52-week range follows the same split and normalization as the day range; here
            ' too a failed high parse leaves maxyear at 0.0.
            Dim yr As String = doc.DocumentNode.SelectSingleNode("//fin-streamer[@data-field='fiftyTwoWeekRange']").InnerText
            Console.WriteLine(yr)
            Dim bounds As String() = yr.Split("-"c)
            Try
                minyear = Double.Parse(bounds(0).Trim.Replace(",", "").Replace(".", ","), Italian)
            Catch ex As Exception
                returncode = 0
            End Try
            Try
                maxyear = Double.Parse(bounds(1).Trim.Replace(",", "").Replace(".", ","), Italian)
            Catch ex As Exception
            End Try
            Console.WriteLine(minyear)
            Console.WriteLine(maxyear)
        Catch ex As Exception
            returncode = 0
        End Try

        Try
            Dim vo As String = doc.DocumentNode.SelectSingleNode("//fin-streamer[@data-field='regularMarketVolume']").InnerText
            Console.WriteLine(vo)
            ' "3,456,789,012" becomes "3456789012", which Long.Parse reads with no thousands
            ' separators left.
            vo = vo.Replace(",", "")
            Console.WriteLine(vo)
            ' Parsed as a Long, as an index's volume can pass 2,147,483,647.
            volume = Long.Parse(vo)
        Catch ex As Exception
            returncode = 0
        End Try

        Try
            ' The previous close is stored as the reference price, with the same comma and dot
            ' rewriting as the last price.
            Dim pc As String = doc.DocumentNode.SelectSingleNode("//fin-streamer[@data-field='regularMarketPreviousClose']").InnerText
            Console.WriteLine(pc)
            pc = pc.Replace(",", "").Replace(".", ",")
            Console.WriteLine(pc)
            referencePrice = Double.Parse(pc, Italian)
        Catch ex As Exception
            returncode = 0
        End Try

    End Sub

    ''' <summary>
    ''' Turns a market-time notice such as "As of 10:35 AM EDT. Market Open." into today's date at
    ''' an adjusted hour. Any other notice, and any parse error, gives 1 January 2000.
    ''' </summary>
    Private Function formatLastTradeTime(val As String) As DateTime
        Try
            Dim result As DateTime

            ' IndexOf must be greater than 0, so the phrase has to appear after the first
            ' character; a notice that starts with it takes the Else branch.
            If val.IndexOf("Market Open") > 0 Then
                val = val.Replace("As of", "").Replace(". Market Open.", "").Trim

                ' After trimming, "10:35 AM EDT" splits into the time, the AM/PM marker and the
                ' zone. A notice with fewer than three parts throws at ar(2) and falls to the
                ' Catch.
                Dim ar() As String = val.Split(" "c)
                ' The hour is the text before the colon and the minutes are the two characters
                ' after it, so "9:05" gives 9 and 5.
                Dim hh As Integer = Integer.Parse(ar(0).Substring(0, ar(0).IndexOf(":")))
                Dim mm As Integer = Integer.Parse(ar(0).Substring(ar(0).IndexOf(":") + 1, 2))

                result = New DateTime(DateTime.Today.Year, DateTime.Today.Month, DateTime.Today.Day, hh, mm, 0)
                ' A PM hour below 12 gains 12 hours: "3:05 PM" becomes 15:05. A "12:xx PM" time
                ' keeps 12 as it is.
                If ar(1).Trim = "PM" And hh < 12 Then
                    result = result.AddHours(12)
                End If
                ' Only "EDT" moves the time, by 6 hours: "10:35 AM EDT" becomes 16:35. VB Case
                ' blocks don't fall through, so "GMT+2", "CEST" and any other zone keep the time
                ' as read. AddHours can cross midnight: "7:00 PM EDT" becomes 01:00 on the next
                ' day.
                Select Case ar(2).Trim
                    Case "GMT+2"
                    Case "CEST"
                    Case "EDT"
                        result = result.AddHours(6)
                End Select
            Else
                ' A notice without "Market Open" gets the fixed 1 January 2000 date, the same
                ' value the Catch returns.
                result = New DateTime(2000, 1, 1, 0, 0, 0)
            End If

            Return result
        Catch ex As Exception
            Return New DateTime(2000, 1, 1, 0, 0, 0)
        End Try

    End Function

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

    ''' <summary>
    ''' Empty unless the page load threw, in which case it holds that exception's message.
    ''' </summary>
    Public Function GetReturnMessage() As String Implements IMarketValues.GetReturnMessage
        Return returnMessage
    End Function

    ''' <summary>
    ''' Yahoo's flags are constants rather than fields, so a price that failed to parse is still
    ''' reported as available, with its default value 0.0.
    ''' </summary>
    Public Function IsLastPriceAvailable() As Boolean Implements IMarketValues.IsLastPriceAvailable
        Return True
    End Function

    Public Function IsLastDateTimeAvailable() As Boolean Implements IMarketValues.IsLastDateTimeAvailable
        ' The time is reported as unavailable even though the constructor tries to fill
        ' lastdatetime, so callers checking this flag ignore GetLastDateTime.
        Return False
    End Function

    Public Function IsLastVolumeAvailable() As Boolean Implements IMarketValues.IsLastVolumeAvailable
        Return False
    End Function

    Public Function IsofficialPriceAvailable() As Boolean Implements IMarketValues.IsofficialPriceAvailable
        Return False
    End Function

    Public Function IsReferencepriceAvailable() As Boolean Implements IMarketValues.IsReferencepriceAvailable
        Return True
    End Function

    Public Function IsVolumeAvailable() As Boolean Implements IMarketValues.IsVolumeAvailable
        Return True
    End Function

    Public Function IsBidVolumeAvailable() As Boolean Implements IMarketValues.IsBidVolumeAvailable
        Return False
    End Function

    Public Function IsBidPriceAvailable() As Boolean Implements IMarketValues.IsBidPriceAvailable
        Return False
    End Function

    Public Function IsAskVolumeAvailable() As Boolean Implements IMarketValues.IsAskVolumeAvailable
        Return False
    End Function

    Public Function IsAskPriceAvailable() As Boolean Implements IMarketValues.IsAskPriceAvailable
        Return False
    End Function

    Public Function IsMinTodayAvailable() As Boolean Implements IMarketValues.IsMinTodayAvailable
        Return True
    End Function

    Public Function IsMaxTodayAvailable() As Boolean Implements IMarketValues.IsMaxTodayAvailable
        Return True
    End Function

    ''' <summary>
    ''' The 52-week bounds count as available even when the range element was missing and both
    ''' values stayed 0.0.
    ''' </summary>
    Public Function IsMinYearAvailable() As Boolean Implements IMarketValues.IsMinYearAvailable
        Return True
    End Function

    Public Function IsMaxYearAvailable() As Boolean Implements IMarketValues.IsMaxYearAvailable
        Return True
    End Function

    Public Function IsVariationAvailable() As Boolean Implements IMarketValues.IsVariationAvailable
        Return True
    End Function

    ''' <summary>
    ''' Returns 1 only when the page load failed and no later Catch ran; in every other case it
    ''' returns 0.
    ''' </summary>
    Public Function GetReturnCode() As Integer Implements IMarketValues.GetReturnCode
        Return returncode
    End Function
End Class
