''' <summary>
''' The watchlist sheet's columns, in the order Button1_Click writes their headers.
''' </summary>
Public Enum wlcolumns
    UPDATE_TIME = 1
    DESCRIZIONE = 2
    CODICE_STRUMENTO = 3
    PROVIDER = 4
    NICKNAME = 5
    SEGMENTO_MERCATO = 6
    STATUS = 7
    PREZZO_ULTIMO = 8
    DATAORA_ULTIMO = 9
    VARIAZIONE = 10
    VOLUME_ULTIMO = 11
    BID_VOLUME = 12
    BID_PRICE = 13
    SPREAD = 14
    ASK_PRICE = 15
    ASK_VOLUME = 16
    VOLUME = 17
    PREZZO_UFFICIALE = 18
    PREZZO_DI_RIFERIMENTO = 19
    MIN_OGGI = 20
    MAX_OGGI = 21
    MIN_ANNO = 22
    MAX_ANNO = 23
    STOCASTICO_DAILY = 24
    STOCASTICO_YEAR = 25
    MESSAGGIO = 26
End Enum
