''' <summary>
''' The number and date format that the providers parse, whatever format Windows is set to: Borsa
''' Italiana's and Morningstar's pages show Italian figures ("101,25", "1.250.000"), and the other
''' providers turn their English figures into Italian ones before parsing.
''' </summary>
Friend Module QuoteFormat
    Friend ReadOnly Italian As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("it-IT")
End Module
