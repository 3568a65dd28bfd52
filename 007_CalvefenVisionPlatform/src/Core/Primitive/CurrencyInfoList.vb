' Builds a fixed, read-only catalog of currency descriptors for the rest of the program to read.
' Callers go through GetList, which asks the CSLA data portal for a fetch. The portal creates the
' list through its private constructor and runs DataPortal_Fetch, which fills it from hard-coded
' calls to CurrencyInfo.GetObject rather than from any data store. During that fill the read-only
' lock is lifted and list-change notifications are muted. Both are restored at the end, so the
' list is sealed before GetList hands it back.
Namespace Core.Primitive
''' <summary>
''' Serializable lets the data portal move the filled list between the fetch and the caller by
''' serialization when the portal runs remotely, so every CurrencyInfo it holds has to serialize as
''' well.
''' </summary>
<Serializable()> _
Public NotInheritable Class CurrencyInfoList
    Inherits Csla.ReadOnlyListBase(Of CurrencyInfoList, CurrencyInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' No instance is cached here, so each call runs a new fetch and returns a separate list object
    ''' with the same entries in the same order. Callers that read the catalog often may want to
    ''' keep the returned list rather than call this repeatedly.
    ''' </summary>
    Public Shared Function GetList() As CurrencyInfoList

        ' Passing no criteria makes the portal call the parameterless DataPortal_Fetch below. An
        ' exception thrown during the fill comes back out of this call, wrapped by the portal,
        ' instead of returning a partly built list.
        Return Csla.DataPortal.Fetch(Of CurrencyInfoList)()

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The constructor is private, so outside code can only get a list through GetList. The data
    ''' portal still reaches it by reflection, which is why this parameterless constructor has to
    ''' remain.
    ''' </summary>
    Private Sub New()

        ' prevent direct creation

    End Sub

    ''' <summary>
    ''' The data portal matches this method by name and by its empty parameter list, because GetList
    ''' supplies no criteria. It reads no input, so every run produces the same entries. They are
    ''' added in alphabetical order of their three-letter codes, and that insertion order is the
    ''' order enumerators and bound controls see.
    ''' </summary>
    Private Sub DataPortal_Fetch()

        ' ReadOnlyListBase rejects Add while IsReadOnly is True, so the lock has to be lifted
        ' before the first entry. Without this line the first .Add below would throw and the fetch
        ' would fail.
        MyBase.IsReadOnly = False

        ' Muting notifications avoids raising one ListChanged event for every Add during the fill.
        ' The list was only just created by the portal, so nothing is listening yet anyway.
        RaiseListChangedEvents = False
        ' Inside the With block each .Add targets this list, builds one CurrencyInfo from a fixed
        ' set of arguments and appends it. Adding, removing or reordering lines here changes the
        ' catalog every caller receives.
        With Me
        
            ' Every entry passes its arguments in the same order: three-letter code, display name,
            ' symbol, an integer, two short punctuation strings, a main unit word, a subunit word,
            ' a fractional amount, and a final integer. A new entry has to keep these positions,
            ' since GetObject's signature alone decides how each value is read.
            .Add(CurrencyInfo.GetObject("AED", "UAE Dirham", "د.إ.‏", 2, ".", ",", _
                     "dirham", "fil", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("AFN", "Afghan Afghani", "؋", 2, ".", ",", _
                     "afghani", "pul", 0.01, 1))
                     
            ' Here the two punctuation strings come in the opposite order from the AED entry,
            ' comma first and then period. The pair varies from currency to currency, so copying a
            ' neighbouring entry when adding a new one can silently carry the wrong order across.
            .Add(CurrencyInfo.GetObject("ALL", "Albanian Lek", "Lek", 2, ",", ".", _
                     "lek", "qindarka", 0.01, 1))
                                  
            ' Where no subunit word is given, an empty string fills that position rather than
            ' Nothing. Many entries further down follow the same pattern.
            .Add(CurrencyInfo.GetObject("AMD", "Armenian Dram", "դր.", 2, ".", ",", _
                     "dram", "", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("ANG", "Netherlands Antillean Guilder", "ƒ", 2, ".", ",", _
                     "guilder", "cent", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("AOA", "Angolan Kwanza", "Kz", 2, ".", ",", _
                     "kwanza", "centimo", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("ARS", "Argentine Peso", "$", 2, ",", ".", _
                     "peso", "centavo", 0.01, 1))
                     
            ' Most entries with 2 in the integer position use 0.01 as the fractional amount, but
            ' this one uses 0.05. NZD is the only other entry with that pairing.
            .Add(CurrencyInfo.GetObject("AUD", "Australian Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.05, 1))
            
            .Add(CurrencyInfo.GetObject("AWG", "Aruban Guilder", "ƒ", 2, ".", ",", _
                     "guilder", "cent", 0.01, 1))
                                  
            ' A single space fills the second punctuation position here. BGN, CZK, EUR, NOK, PLN
            ' and several other entries do the same.
            .Add(CurrencyInfo.GetObject("AZM", "Azerbaijanian Manat", "man.", 2, ",", " ", _
                     "manat", "qepik", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("BAM", "Convertible Mark", "KM", 2, ",", ".", _
                     "mark", "", 0.01, 1))
            
            .Add(CurrencyInfo.GetObject("BBD", "Barbados Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BDT", "Bangladeshi Taka", "৳", 2, ".", ",", _
                     "taka", "paisa", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BGN", "Bulgarian Lev", "лв", 2, ",", " ", _
                     "lev", "stotinki", 0.01, 1))
                                  
            ' This entry pairs 3 in the integer position with 0.001 as the fractional amount. EGP,
            ' JOD, KWD and TND use the same pairing, and every entry with 3 here has 0.001.
            .Add(CurrencyInfo.GetObject("BHD", "Bahraini Dinar", "د.ب.‏", 3, ".", ",", _
                     "dinar", "fil", 0.001, 1))
                     
            ' With 0 in the integer position the fractional amount is 1. That holds for every zero
            ' entry in the list, for example CLF, ISK, JPY and KRW.
            .Add(CurrencyInfo.GetObject("BIF", "Burundi Franc", "FBu", 0, ".", ",", _
                     "franc", "centime", 1, 1))
                     
            .Add(CurrencyInfo.GetObject("BMD", "Bermudian Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BND", "Brunei Dollar", "$", 2, ",", ".", _
                     "dollar", "cent", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BOB", "Boliviano", "$b", 2, ",", ".", _
                     "boliviano", "centavo", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BRL", "Brazilian Real", "R$", 2, ",", ".", _
                     "real", "centavo", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BSD", "Bahamian Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BTN", "Bhutanese Ngultrum", "Nu.", 2, ".", ",", _
                     "ngultrum", "", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BWP", "Botswanan Pula", "P", 2, ".", ",", _
                     "pula", "thebe", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("BYR", "Belarusian Ruble", "р.", 2, ",", " ", _
                     "ruble", "kapeyaka", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("BZD", "Belize Dollar", "BZ$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("CAD", "Canadian Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("CDF", "Congolese Franc", "F", 2, ".", ",", _
                     "franc", "centime", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("CHF", "Swiss Franc", "SFr.", 2, ".", "", _
                     "franc", "centime", 0.01, 1))
         
            ' Like BIF, this entry pairs 0 with 1. It also leaves the subunit word empty, showing
            ' that the subunit word and the integer are set independently.
            .Add(CurrencyInfo.GetObject("CLF", "Unidades de fomento", "UF", 0, ".", ",", _
                     "fomento", "", 1, 1))
                                  
            .Add(CurrencyInfo.GetObject("CLP", "Chilean Peso", "$", 2, ",", ".", _
                     "peso", "centavo", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("CNY", "Chinese Yuan", "￥", 2, ".", ",", _
                     "yuan", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("COP", "Colombian Peso", "$", 2, ",", ".", _
                     "peso", "centavo", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("CRC", "Costa Rican Colon", "₡", 2, ",", ".", _
                     "colon", "", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("CSD", "Serbian Dinar", "Din.", 2, ",", ".", _
                     "dinar", "fil", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("CUP", "Cuban Peso", "$", 2, ".", ",", _
                     "peso", "centavo", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("CVE", "Cape Verde Escudo", "$", 2, ".", ",", _
                     "escudo", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("CZK", "Czech Koruna", "Kč", 2, ",", " ", _
                     "koruna", "", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("DJF", "Djibouti Franc", "Fdj", 0, ".", ",", _
                     "franc", "centime", 1, 1))
                     
            .Add(CurrencyInfo.GetObject("DKK", "Danish Krone", "kr", 2, ",", ".", _
                     "krone", "", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("DOP", "Dominican Peso", "RD$", 2, ".", ",", _
                     "peso", "centavo", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("DZD", "Algerian Dinar", "د.ج.‏", 2, ".", ",", _
                     "dinar", "fil", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("EEK", "Estonian Kroon", "kr", 2, ".", " ", _
                     "kroon", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("EGP", "Egyptian Pound", "ج.م.‏", 3, ".", ",", _
                     "pound", "pence", 0.001, 1))
                     
            .Add(CurrencyInfo.GetObject("ERN", "Eritrean Nakfa", "Nfk", 2, ".", ",", _
                     "nakfa", "", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("ETB", "Ethiopian Birr", "ETB", 2, ".", ",", _
                     "birr", "", 0.01, 1))
            
            ' Uses a comma, then a space, as its punctuation pair, with the common 2 and 0.01 and
            ' a final value of 1.
            .Add(CurrencyInfo.GetObject("EUR", "Euro", "€", 2, ",", " ", _
                     "euro", "cent", 0.01, 1))
                     
            .Add(CurrencyInfo.GetObject("FJD", "Fiji Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("FKP", "Falkland Islands Pound", "£", 2, ".", ",", _
                     "pound", "pence", 0.01, 1))
            
            .Add(CurrencyInfo.GetObject("GBP", "UK Pound", "£", 2, ".", ",", _
                     "pound", "pence", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("GEL", "Georgian Lari", "Lari", 2, ",", " ", _
                     "lari", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("GHS", "Ghanaian Cedi", "GH¢", 2, ".", ",", _
                     "cedi", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("GIP", "Gibraltar Pound", "£", 2, ".", ",", _
                     "pound", "pence", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("GMD", "Gambian Dalasi", "D", 2, ".", ",", _
                     "dalasi", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("GNF", "Guinea Franc", "FG", 0, ".", ",", _
                     "franc", "centime", 1, 1))
         
            .Add(CurrencyInfo.GetObject("GTQ", "Guatemalan Quetzal", "Q", 2, ".", ",", _
                     "quetzal", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("GYD", "Guyana Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("HKD", "Hong Kong Dollar", "HK$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("HNL", "Honduran Lempira", "L.", 2, ".", ",", _
                     "lempira", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("HRK", "Croatian Kuna", "kn", 2, ",", ".", _
                     "kuna", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("HTG", "Haitian Gourde", "G", 2, ".", ",", _
                     "gourde", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("HUF", "Hungarian Forint", "Ft", 2, ",", " ", _
                     "forint", "", 0.01, 1))
                                  
            ' The final integer here is 10000. It is one of only three entries whose last argument
            ' is not 1; LKR uses 100 and MYR uses 2.
            .Add(CurrencyInfo.GetObject("IDR", "Indonesian Rupiah", "Rp", 2, ",", ".", _
                     "rupiah", "", 0.01, 10000))
            
            .Add(CurrencyInfo.GetObject("ILS", "Israeli New Shekel", "₪", 2, ".", ",", _
                     "shekel", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("INR", "Indian Rupee", "रु", 2, ".", ",", _
                     "rupee", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("IQD", "Iraqi Dinar", "د.ع.‏", 2, ".", ",", _
                     "dinar", "fil", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("IRR", "Iranian Rial", "ريال", 2, "/", ",", _
                     "rial", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("ISK", "Icelandic Krona", "kr.", 0, ",", ".", _
                     "krona", "", 1, 1))
         
            .Add(CurrencyInfo.GetObject("JMD", "Jamaican Dollar", "J$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("JOD", "Jordanian Dinar", "د.ا.‏", 3, ".", ",", _
                     "dinar", "fil", 0.001, 1))
         
            ' Another zero-integer entry, pairing 0 with a fractional amount of 1 and an empty
            ' subunit word.
            .Add(CurrencyInfo.GetObject("JPY", "Japanese Yen", "¥", 0, ".", ",", _
                     "yen", "", 1, 1))
         
            .Add(CurrencyInfo.GetObject("KES", "Kenyan Shilling", "S", 2, ".", ",", _
                     "shilling", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("KGS", "Kyrgyzstani Som", "сом", 2, "-", " ", _
                     "som", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("KHR", "Cambodian Riel", "៛", 2, ".", ",", _
                     "riel", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("KMF", "Comoro Franc", "CF", 0, ".", ",", _
                     "franc", "centime", 1, 1))
         
            .Add(CurrencyInfo.GetObject("KPW", "North Korean Won", "₩", 2, ".", ",", _
                     "won", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("KRW", "South Korean Won", "₩", 0, ".", ",", _
                     "won", "", 1, 1))
         
            .Add(CurrencyInfo.GetObject("KWD", "Kuwaiti Dinar", "د.ك.‏", 3, ".", ",", _
                     "dinar", "fil", 0.001, 1))
         
            .Add(CurrencyInfo.GetObject("KYD", "Cayman Islands Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("KZT", "Kazakhstani Tenge", "Т", 2, "-", " ", _
                     "tenge", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("LAK", "Lao Kip", "₭", 2, ".", ",", _
                     "kip", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("LBP", "Lebanese Pound", "ل.ل.‏", 2, ".", ",", _
                     "pound", "pence", 0.01, 1))
         
            ' The final integer here is 100 instead of the usual 1. IDR and MYR are the other two
            ' entries that differ in that position.
            .Add(CurrencyInfo.GetObject("LKR", "Sri Lanka Rupee", "රු.", 2, ".", ",", _
                     "rupee", "", 0.01, 100))
         
            .Add(CurrencyInfo.GetObject("LRD", "Liberian Dollar", "L$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("LSL", "Lesotho Loti", "L", 2, ".", ",", _
                     "loti", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("LTL", "Lithuanian Lita", "Lt", 2, ",", ".", _
                     "lita", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("LVL", "Latvian Lat", "Ls", 2, ",", " ", _
                     "lat", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("LYD", "Libyan Dinar", "د.ل.‏", 2, ".", ",", _
                     "dinar", "fil", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MAD", "Moroccan Dirham", "د.م.‏", 2, ".", ",", _
                     "dirham", "fil", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MDL", "Moldovan Leu", "LEU", 2, ".", ",", _
                     "leu", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MGA", "Malagasy Ariary", "A", 0, ".", ",", _
                     "ariary", "", 1, 1))
         
            .Add(CurrencyInfo.GetObject("MKD", "Macedonian Denar", "ден.", 2, ",", ".", _
                     "denar", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MMK", "Myanma Kyat", "K", 2, ".", ",", _
                     "kyat", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MNT", "Mongolian Tugrik", "₮", 2, ",", " ", _
                     "tugrik", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MOP", "Macao Pataca", "MOP", 2, ".", ",", _
                     "pataca", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MRO", "Mauritanian Ouguiya", "UM", 2, ".", ",", _
                     "ouguiya", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MVR", "Maldivian Rufiyaa", "ރ.", 2, ".", ",", _
                     "rufiyaa", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MWK", "Malawian Kwacha", "MK", 2, ".", ",", _
                     "kwacha", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("MXN", "Mexican Peso", "$", 2, ".", ",", _
                     "peso", "centavo", 0.01, 1))
         
            ' The final integer here is 2, the smallest of the three values in that position that
            ' are not 1.
            .Add(CurrencyInfo.GetObject("MYR", "Malaysian Ringgit", "RM", 2, ".", ",", _
                     "ringgit", "", 0.01, 2))
         
            .Add(CurrencyInfo.GetObject("MZN", "Mozambican Metical", "MT", 2, ".", ",", _
                     "metical", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("NAD", "Namibian Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("NGN", "Nigerian Naira", "₦", 2, ".", ",", _
                     "naira", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("NIO", "Nicaraguan Cordoba Oro", "C$", 2, ".", ",", _
                     "oro", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("NOK", "Norwegian Krone", "kr", 2, ",", " ", _
                     "krone", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("NPR", "Nepalese Rupee", "रु", 2, ".", ",", _
                     "rupee", "", 0.01, 1))
         
            ' Shares the 0.05 fractional amount with AUD. Otherwise it follows the usual pattern
            ' of 2 in the integer position and 1 as the final value.
            .Add(CurrencyInfo.GetObject("NZD", "New Zealand Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.05, 1))
         
            .Add(CurrencyInfo.GetObject("OMR", "Omani Rial", "ر.ع.‏", 2, ".", ",", _
                     "rial", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("PAB", "Panamanian Balboa", "B/.", 2, ".", ",", _
                     "balboa", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("PEN", "Peruvian Nuevo Sol", "S/.", 2, ".", ",", _
                     "sol", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("PGK", "Papua New Guinean Kina", "K", 2, ".", ",", _
                     "kina", "toea", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("PHP", "Philippine Peso", "Php", 2, ".", ",", _
                     "peso", "centavo", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("PKR", "Pakistan Rupee", "Rs", 2, ".", ",", _
                     "rupee", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("PLN", "Polish Zloty", "zł", 2, ",", " ", _
                     "zloty", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("PYG", "Paraguay Guarani", "Gs", 2, ",", ".", _
                     "guarani", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("QAR", "Qatari Rial", "ر.ق.‏", 2, ".", ",", _
                     "rial", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("RON", "Romanian Leu", "lei", 2, ",", ".", _
                     "leu", "", 0.01, 1))
         
            ' Add does no duplicate check, so this entry and CSD both carry the display name
            ' Serbian Dinar under different codes. A lookup by display name alone cannot tell the
            ' two apart; the code distinguishes them.
            .Add(CurrencyInfo.GetObject("RSD", "Serbian Dinar", "Din.", 2, ",", ".", _
                     "dinar", "fil", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("RUB", "Russian Ruble", "с.", 2, ",", " ", _
                     "ruble", "kapeyaka", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("RWF", "Rwandan Franc", "RWF", 2, ",", " ", _
                     "franc", "centime", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SAR", "Saudi Riyal", "ر.س.‏", 2, ".", ",", _
                     "riyal", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SBD", "Solomon Islands Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SCR", "Seychelles Rupee", "SR", 2, ".", ",", _
                     "rupee", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SDD", "Sudanese Dinar", "LSd", 2, ".", ",", _
                     "dinar", "fil", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SEK", "Swedish Krona", "kr", 2, ",", ".", _
                     "krona", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SGD", "Singapore Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SHP", "Saint Helena Pound", "£", 2, ".", ",", _
                     "pound", "pence", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SLL", "Sierra Leonean Leone", "Le", 2, ".", ",", _
                     "leone", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SOS", "Somali Shilling", "S", 2, ".", ",", _
                     "shilling", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SRD", "Surinamese Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("STD", "Sao Tome and Principe Dobra", "Db", 2, ".", ",", _
                     "dobra", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SYP", "Syrian Pound", "ل.س.‏", 2, ".", ",", _
                     "pound", "pence", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("SZL", "Lilangeni", "L", 2, ".", ",", _
                     "lilangeni", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("THB", "Thai Baht", "฿", 2, ".", ",", _
                     "baht", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("TJS", "Tajikistani Somoni", "т.р.", 2, ";", " ", _
                     "somoni", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("TMT", "Turkmenistani Manat", "m.", 2, ",", " ", _
                     "manat", "qepik", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("TND", "Tunisian Dinar", "د.ت.‏", 3, ".", ",", _
                     "dinar", "fil", 0.001, 1))
         
            .Add(CurrencyInfo.GetObject("TOP", "Tongan Pa´anga", "T$", 2, ".", ",", _
                     "pa´anga", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("TRY", "Turkish Lira", "TL", 2, ",", ".", _
                     "lira", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("TTD", "Trinidad Dollar", "TT$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("TWD", "New Taiwan Dollar", "NT$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("TZS", "Tanzanian Shilling", "x/y", 2, ".", ",", _
                     "shilling", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("UAH", "Ukrainian Grivna", "грн.", 2, ",", " ", _
                     "grivna", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("UGX", "Ugandan Shilling", "Ush", 2, ".", ",", _
                     "shilling", "", 0.01, 1))
         
            ' A typical entry: 2 in the integer position, 0.01 as the fractional amount and 1 as
            ' the final integer, which is the pattern most of the list follows.
            .Add(CurrencyInfo.GetObject("USD", "US Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("UYU", "Uruguayan Peso", "$U", 2, ",", ".", _
                     "peso", "centavo", 0.01, 1))
                     
            ' A zero-integer entry with comma and space as its punctuation pair. The punctuation
            ' does not follow from the integer; each entry sets both independently.
            .Add(CurrencyInfo.GetObject("UZS", "Uzbekistan Som", "su'm", 0, ",", " ", _
                     "som", "", 1, 1))
                     
            .Add(CurrencyInfo.GetObject("VEF", "Venezuelan Bolivar", "Bs", 2, ",", ".", _
                     "bolivar", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("VND", "Vietnamese Dong", "₫", 2, ",", ".", _
                     "dong", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("VUV", "Vanuatuan Vatu", "Vt", 0, ".", ",", _
                     "vatu", "", 1, 1))
         
            .Add(CurrencyInfo.GetObject("WST", "Samoan Tala", "WS$", 2, ".", ",", _
                     "tala", "", 0.01, 1))
         
            ' XAF uses 0 and 1, while the XOF entry just below uses 2 and 0.01. Nothing in this
            ' method derives one entry's values from another's.
            .Add(CurrencyInfo.GetObject("XAF", "CFA Franc BEAC", "FCFA", 0, ".", ",", _
                     "beac", "", 1, 1))
         
            .Add(CurrencyInfo.GetObject("XCD", "East Caribbean Dollar", "$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("XOF", "CFA Franc BCEAO", "XOF", 2, ",", " ", _
                     "bceao", "", 0.01, 1))
                                  
            .Add(CurrencyInfo.GetObject("XPF", "CFP Franc", "F", 0, ".", ",", _
                     "franc", "centime", 1, 1))
         
            .Add(CurrencyInfo.GetObject("YER", "Yemeni Rial", "ر.ي.‏", 2, ".", ",", _
                     "rial", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("ZAR", "South African Rand", "R", 2, ".", ",", _
                     "rand", "", 0.01, 1))
         
            .Add(CurrencyInfo.GetObject("ZMK", "Zambian Kwacha", "ZK", 2, ".", ",", _
                     "kwacha", "", 0.01, 1))
         
            ' This is the last entry. New codes should be inserted at their alphabetical position
            ' to keep the list in code order.
            .Add(CurrencyInfo.GetObject("ZWD", "Zimbabwe Dollar", "Z$", 2, ".", ",", _
                     "dollar", "cent", 0.01, 1))
         
        End With
        ' Restoring the lock stops callers from adding, removing or clearing entries, so it must
        ' come after the last Add. If any GetObject call throws, execution never reaches this
        ' line, and the portal reports the failure rather than returning the list.
        MyBase.IsReadOnly = True
        ' Turns notifications back on so any later change would raise ListChanged. Switching the
        ' flag does not by itself announce the entries added above. They are already in place
        ' before any consumer first binds to the list.
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
