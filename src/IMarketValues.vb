''' <summary>
''' What Pricing reads from a provider. Each provider fetches its page in the constructor; the
''' getters return what it stored, and each Is...Available tells whether the source gives that field.
''' </summary>
Public Interface IMarketValues
    Function GetVolume() As Long
    Function GetLastPrice() As Double
    Function GetReferencePrice() As Double
    Function GetAskPrice() As Double
    Function GetBidPrice() As Double
    Function GetMinToday() As Double
    Function GetMaxToday() As Double
    Function GetBidvolume() As Integer
    Function GetAskvolume() As Integer
    Function GetMinYear() As Double
    Function GetMaxYear() As Double
    Function GetLastDateTime() As Date
    Function GetLastVolume() As Integer
    Function GetOfficialPrice() As Double
    Function GetVariation() As Double
    Function GetReturnMessage() As String
    Function GetReturnCode() As Integer
    Function IsLastPriceAvailable() As Boolean
    Function IsLastDateTimeAvailable() As Boolean
    Function IsLastVolumeAvailable() As Boolean
    Function IsofficialPriceAvailable() As Boolean
    Function IsReferencepriceAvailable() As Boolean
    Function IsVolumeAvailable() As Boolean
    Function IsBidVolumeAvailable() As Boolean
    Function IsBidPriceAvailable() As Boolean
    Function IsAskVolumeAvailable() As Boolean
    Function IsAskPriceAvailable() As Boolean
    Function IsMinTodayAvailable() As Boolean
    Function IsMaxTodayAvailable() As Boolean
    Function IsMinYearAvailable() As Boolean
    Function IsMaxYearAvailable() As Boolean
    Function IsVariationAvailable() As Boolean
End Interface
