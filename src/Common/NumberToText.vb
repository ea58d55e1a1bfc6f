Namespace Common

    ''' <summary>
    ''' Spells an amount below a trillion in words with the currency of a country, rounded to cents.
    ''' Three forms are written out:
    ''' English: "one hundred twenty-three dollars and forty-five cents", "one dollar".
    ''' Bulgarian for Bulgaria: "сто двадесет и три лева и четиридесет и пет стотинки", "един лев".
    ''' Russian for Russia: "сто двадесет три рубля 45 копеек", "один рубль ровно" (the forms that
    ''' DocumentsSource replaces to spell counts).
    ''' Every other language, and Bulgarian or Russian with another country, falls back to the English
    ''' words with the country's currency in English (e.g. "twelve leva and fifty stotinki").
    ''' </summary>
    Public NotInheritable Class NumberToText

        Private Shared ReadOnly EnglishOnes As String() = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
            "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen"}
        Private Shared ReadOnly EnglishTens As String() = {"", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety"}
        Private Shared ReadOnly EnglishHundreds As String() = {"", "one hundred", "two hundred", "three hundred", "four hundred", "five hundred", "six hundred", "seven hundred", "eight hundred", "nine hundred"}
        Private Shared ReadOnly EnglishScales As String() = {"", " thousand", " million", " billion"}

        ''' <summary>
        ''' Currency and cent, singular and plural, in the order of TCountry.
        ''' </summary>
        Private Shared ReadOnly EnglishCurrencies As String(,) = {
            {"lev", "leva", "stotinka", "stotinki"},
            {"dollar", "dollars", "cent", "cents"},
            {"real", "reais", "centavo", "centavos"},
            {"peso", "pesos", "centavo", "centavos"},
            {"shilling", "shillings", "cent", "cents"},
            {"kwacha", "kwacha", "ngwee", "ngwee"},
            {"ruble", "rubles", "kopeck", "kopecks"},
            {"ruble", "rubles", "kopeck", "kopecks"},
            {"tenge", "tenge", "tiyn", "tiyn"},
            {"dram", "drams", "luma", "luma"},
            {"leu", "lei", "ban", "bani"},
            {"euro", "euros", "cent", "cents"},
            {"denar", "denars", "deni", "deni"},
            {"dollar", "dollars", "cent", "cents"},
            {"hryvnia", "hryvnias", "kopiyka", "kopiykas"},
            {"dinar", "dinars", "para", "paras"}}

        Private Shared ReadOnly BulgarianOnes As String() = {"нула", "един", "два", "три", "четири", "пет", "шест", "седем", "осем", "девет", "десет",
            "единадесет", "дванадесет", "тринадесет", "четиринадесет", "петнадесет", "шестнадесет", "седемнадесет", "осемнадесет", "деветнадесет"}
        Private Shared ReadOnly BulgarianTens As String() = {"", "", "двадесет", "тридесет", "четиридесет", "петдесет", "шестдесет", "седемдесет", "осемдесет", "деветдесет"}
        Private Shared ReadOnly BulgarianHundreds As String() = {"", "сто", "двеста", "триста", "четиристотин", "петстотин", "шестстотин", "седемстотин", "осемстотин", "деветстотин"}
        ''' <summary>
        ''' Singular and plural of each group of three digits above the units.
        ''' </summary>
        Private Shared ReadOnly BulgarianScales As String(,) = {{"хиляда", "хиляди"}, {"милион", "милиона"}, {"милиард", "милиарда"}}

        Private Shared ReadOnly RussianOnes As String() = {"ноль", "один", "два", "три", "четыре", "пять", "шесть", "семь", "восемь", "девять", "десять",
            "одиннадцать", "двенадцать", "тринадцать", "четырнадцать", "пятнадцать", "шестнадцать", "семнадцать", "восемнадцать", "девятнадцать"}
        Private Shared ReadOnly RussianTens As String() = {"", "", "двадцать", "тридцать", "сорок", "пятьдесят", "шестьдесят", "семьдесят", "восемьдесят", "девяносто"}
        Private Shared ReadOnly RussianHundreds As String() = {"", "сто", "двести", "триста", "четыреста", "пятьсот", "шестьсот", "семьсот", "восемьсот", "девятьсот"}
        ''' <summary>
        ''' The forms for 1, for 2 to 4 and for 5 and more of each group of three digits above the units.
        ''' </summary>
        Private Shared ReadOnly RussianScales As String(,) = {{"тысяча", "тысячи", "тысяч"}, {"миллион", "миллиона", "миллионов"}, {"миллиард", "миллиарда", "миллиардов"}}

        ''' <summary>
        ''' The amount in words with the country's currency.
        ''' </summary>
        Public Shared Function Convert(ByVal value As Double, ByVal language As CommonModule.TLanguage, ByVal country As CommonModule.TCountry) As String
            Dim amount As Decimal = Math.Round(CDec(value), 2, MidpointRounding.AwayFromZero)
            Dim whole As Long = CLng(Decimal.Truncate(amount))
            Dim cents As Integer = CInt((amount - whole) * 100)

            If language = CommonModule.TLanguage.lgBulgarian AndAlso country = CommonModule.TCountry.Bulgaria Then
                Dim text As String = SpellBulgarian(whole, False) & If(whole = 1, " лев", " лева")
                If cents = 0 Then Return text
                Return text & " и " & SpellBulgarian(cents, True) & If(cents = 1, " стотинка", " стотинки")
            End If

            If language = CommonModule.TLanguage.lgRussian AndAlso country = CommonModule.TCountry.Russia Then
                Dim text As String = SpellRussian(whole) & " " & RussianForm(whole, "рубль", "рубля", "рублей")
                If cents = 0 Then Return text & " ровно"
                Return text & " " & cents.ToString("00") & " " & RussianForm(cents, "копейка", "копейки", "копеек")
            End If

            Dim english As String = SpellEnglish(whole) & " " & EnglishCurrencies(country, If(whole = 1, 0, 1))
            If cents = 0 Then Return english
            Return english & " and " & SpellEnglish(cents) & " " & EnglishCurrencies(country, If(cents = 1, 2, 3))
        End Function

        ''' <summary>
        ''' Spells a number group by group of three digits, the highest first: group(n, scale, last)
        ''' spells a non-zero group, scale 0 for the units, last telling that it follows other groups
        ''' and only zero groups follow it.
        ''' </summary>
        Private Shared Function Spell(ByVal number As Long, ByVal zero As String, ByVal group As Func(Of Integer, Integer, Boolean, String)) As String
            If number = 0 Then Return zero
            Dim digits As New List(Of Integer)
            Do While number > 0
                digits.Add(CInt(number Mod 1000))
                number \= 1000
            Loop
            Dim parts As New List(Of String)
            For scale As Integer = digits.Count - 1 To 0 Step -1
                If digits(scale) = 0 Then Continue For
                parts.Add(group(digits(scale), scale, parts.Count > 0 AndAlso digits.Take(scale).All(Function(d) d = 0)))
            Next
            Return String.Join(" ", parts)
        End Function

        ''' <summary>
        ''' The hundreds, tens and ones words of a group below 1000; feminine, when not Nothing, holds
        ''' the words for 1 and 2 of a group that counts a feminine noun.
        ''' </summary>
        Private Shared Function GroupWords(ByVal n As Integer, ByVal ones As String(), ByVal tens As String(), ByVal hundreds As String(), ByVal feminine As String()) As List(Of String)
            Dim one As Func(Of Integer, String) = Function(d) If(feminine IsNot Nothing AndAlso d <= 2, feminine(d - 1), ones(d))
            Dim words As New List(Of String)
            If n >= 100 Then words.Add(hundreds(n \ 100))
            If n Mod 100 >= 20 Then
                words.Add(tens((n Mod 100) \ 10))
                If n Mod 10 > 0 Then words.Add(one(n Mod 10))
            ElseIf n Mod 100 > 0 Then
                words.Add(one(n Mod 100))
            End If
            Return words
        End Function

        Private Shared Function SpellEnglish(ByVal number As Long) As String
            Return Spell(number, EnglishOnes(0),
                Function(n, scale, last)
                    Dim words As List(Of String) = GroupWords(n, EnglishOnes, EnglishTens, EnglishHundreds, Nothing)
                    ' Tens and ones are hyphenated: "twenty-one".
                    If n Mod 100 > 20 AndAlso n Mod 10 > 0 Then
                        words(words.Count - 2) &= "-" & words(words.Count - 1)
                        words.RemoveAt(words.Count - 1)
                    End If
                    Return String.Join(" ", words) & EnglishScales(scale)
                End Function)
        End Function

        ''' <summary>
        ''' Bulgarian puts "и" before the last word of a group ("двадесет и едно") and before the
        ''' last group when that is a single word ("хиляда и сто", "един милион и две хиляди").
        ''' </summary>
        Private Shared Function SpellBulgarian(ByVal number As Long, ByVal feminine As Boolean) As String
            Return Spell(number, BulgarianOnes(0),
                Function(n, scale, last)
                    Dim words As List(Of String) = GroupWords(n, BulgarianOnes, BulgarianTens, BulgarianHundreds, If(If(scale = 0, feminine, scale = 1), {"една", "две"}, Nothing))
                    Dim text As String
                    If scale = 1 AndAlso n = 1 Then
                        text = BulgarianScales(0, 0)
                    Else
                        If words.Count > 1 Then words.Insert(words.Count - 1, "и")
                        text = String.Join(" ", words)
                        If scale > 0 Then text &= " " & BulgarianScales(scale - 1, If(n = 1, 0, 1))
                    End If
                    Return If(last AndAlso words.Count = 1, "и " & text, text)
                End Function)
        End Function

        Private Shared Function SpellRussian(ByVal number As Long) As String
            Return Spell(number, RussianOnes(0),
                Function(n, scale, last)
                    Dim words As List(Of String) = GroupWords(n, RussianOnes, RussianTens, RussianHundreds, If(scale = 1, {"одна", "две"}, Nothing))
                    If scale > 0 Then words.Add(RussianForm(n, RussianScales(scale - 1, 0), RussianScales(scale - 1, 1), RussianScales(scale - 1, 2)))
                    Return String.Join(" ", words)
                End Function)
        End Function

        ''' <summary>
        ''' The noun form after a number: 1, 21, 31… take one; 2–4, 22–24… take few; the rest,
        ''' 11–14 among them, take many.
        ''' </summary>
        Private Shared Function RussianForm(ByVal number As Long, ByVal one As String, ByVal few As String, ByVal many As String) As String
            If number Mod 100 >= 11 AndAlso number Mod 100 <= 14 Then Return many
            Select Case number Mod 10
                Case 1
                    Return one
                Case 2, 3, 4
                    Return few
                Case Else
                    Return many
            End Select
        End Function

    End Class

End Namespace
