Imports Telbebex.Common
Imports Telbebex.Common.CommonModule

''' <summary>
''' Totals in words as DocumentsSource spells them: NumberToText.Convert(Math.Abs(total), language, country).
''' </summary>
Public Class AmountsInWordsTests

    ''' <summary>
    ''' Math.Abs is applied before conversion, so the sign of a total never reaches the words:
    ''' -123.45 is expected to give the same text as 123.45, with no word for minus.
    ''' </summary>
    Private Shared Function Words(ByVal total As Double, ByVal language As TLanguage, ByVal country As TCountry) As String
        Return NumberToText.Convert(Math.Abs(total), language, country)
    End Function

    <Fact>
    Public Sub EnglishSpellsDollarsAndCentsAndOtherCurrenciesInEnglish()
        Assert.Equal("one million dollars", Words(1000000, TLanguage.English, TCountry.USA))
        Assert.Equal("one hundred twenty-three dollars and forty-five cents", Words(-123.45, TLanguage.English, TCountry.USA))
        ' The language picks the words and the country picks the currency: English with Bulgaria
        ' spells lev and stotinka in English, and the lgSerbian case is still expected in English
        ' words.
        Assert.Equal("one lev and one stotinka", Words(1.01, TLanguage.English, TCountry.Bulgaria))
        Assert.Equal("twenty-one dinars", Words(21, TLanguage.lgSerbian, TCountry.Serbia))
    End Sub

    <Fact>
    Public Sub BulgarianAgreesInGenderAndPutsAndBeforeTheLastGroup()
        ' Bulgarian puts "и" before the last spoken group: 2021 reads two thousand twenty "и" one,
        ' and 1100 reads thousand "и" hundred, with no "one" before the thousand.
        Assert.Equal("две хиляди двадесет и един лева", Words(2021, TLanguage.lgBulgarian, TCountry.Bulgaria))
        Assert.Equal("хиляда и сто лева", Words(1100, TLanguage.lgBulgarian, TCountry.Bulgaria))
        ' Numerals agree with the noun they count: the masculine лев takes "един" and the feminine
        ' стотинка takes "една".
        Assert.Equal("един лев и една стотинка", Words(1.01, TLanguage.lgBulgarian, TCountry.Bulgaria))
        ' 21102.02 shows the agreement group by group: the thousands are feminine ("една хиляди"),
        ' the 102 leva masculine ("два"), and the two stotinki feminine ("две").
        Assert.Equal("двадесет и една хиляди сто и два лева и две стотинки", Words(21102.02, TLanguage.lgBulgarian, TCountry.Bulgaria))
    End Sub

    <Fact>
    Public Sub RussianSaysRovnoForWholeRoublesAndKopecksInDigits()
        ' Whole-rouble sums end in "ровно". The noun form follows the last number, so 21 takes the
        ' singular "рубль" while 11, a teen, takes "рублей".
        Assert.Equal("двадцать один рубль ровно", Words(21, TLanguage.lgRussian, TCountry.Russia))
        Assert.Equal("одиннадцать рублей ровно", Words(11, TLanguage.lgRussian, TCountry.Russia))
        ' Kopecks stay as two digits, so .02 appears as "02" with "копейки" and .89 as "89" with
        ' "копеек".
        Assert.Equal("две тысячи два рубля 02 копейки", Words(2002.02, TLanguage.lgRussian, TCountry.Russia))
        Assert.Equal("один миллион двести тридцать четыре тысячи пятьсот шестьдесят семь рублей 89 копеек", Words(1234567.89, TLanguage.lgRussian, TCountry.Russia))
    End Sub

    <Fact>
    Public Sub RussianInvoicesSpellTheirLineCountInTheNote()
        ' Invoice 100 + n holds sale 100 + n: n lines of one piece each, so the quantity is n too.
        Dim counts As Integer() = {1, 3, 5, 11}
        ' Each count n makes invoice 100 + n, zero-padded to ten digits, plus one operations
        ' insert of n identical one-piece rows joined into a single VALUES list.
        Dim db = DocumentsSourceTests.SampleDatabase(counts.SelectMany(Function(n) {
            $"INSERT INTO documents (Acct, OperType, InvoiceNumber, DocumentType, InvoiceDate) VALUES ({100 + n}, 2, '{100 + n:D10}', 0, '2024-03-15')",
            "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceOut, CurrencyID, LotID, Date) VALUES " &
            String.Join(", ", Enumerable.Repeat($"(2, {100 + n}, 1, 1, 1, 1, 1, 10, 1, 1, '2024-03-15')", n))}).ToArray())
        Dim config = NewConfiguration(db)
        config.Country = TCountry.Russia
        Dim documents As New DocumentsSource(db, config)

        ' Each header's Note holds the count of places and the count of positions, joined by "|".
        ' Both are n here because every line is one piece.
        Dim notes = counts.Select(Function(n) documents.GetInvoiceData(TOperType.Sale, (100 + n).ToString("D10"), False, 1, False).Tables("OperationHeader").Rows(0)("Note"))
        ' The forms follow Russian count agreement: 1 takes the nominative singular (neuter одно
        ' место, feminine одна позиция), 3 the genitive singular, and 5 and 11 the genitive
        ' plural.
        Assert.Equal({"одно место|одна позиция", "три места|три позиции", "пять мест|пять позиций", "одиннадцать мест|одиннадцать позиций"}, notes)
    End Sub

End Class
