Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Telbebex.Common.CommonModule

''' <summary>
''' The QR code and the logo that AddLogoColumn puts into the header of sale 1 (DocumentsSourceTests'
''' sample); ZXing reads the code back.
''' </summary>
Public Class QRCodeTests

    ''' <summary>
    ''' Sale 1's header for the country with the given logo file, built in a day-first culture (the
    ''' header's ReceiptDate is parsed back in it) with a point as decimal separator.
    ''' </summary>
    Private Shared Function SaleHeader(ByVal country As TCountry, ByVal logo As Byte()) As DataRow
        Dim db = DocumentsSourceTests.SampleDatabase()
        Dim config = NewConfiguration(db)
        config.Country = country
        config.LogoName = Path.Combine(GetApplicationDataPath(), "logo.png")
        File.WriteAllBytes(config.LogoName, logo)
        Dim previous As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim culture As CultureInfo = CType(CultureInfo.GetCultureInfo("bg-BG").Clone(), CultureInfo)
        culture.NumberFormat.NumberDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture = culture
        Try
            Return New DocumentsSource(db, config).GetReceiptData(TOperType.Sale, 1).Tables("OperationHeader").Rows(0)
        Finally
            Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Function

    Private Shared Function QRText(ByVal image As Byte()) As String
        Using bitmap As New Bitmap(New MemoryStream(image))
            Return New ZXing.BarcodeReader().Decode(bitmap).Text
        End Using
    End Function

    <Fact>
    Public Sub BulgarianSaleCarriesTheODXCodeAndTheLogo()
        Dim header As DataRow = SaleHeader(TCountry.Bulgaria, {1, 2, 3})

        Dim text As String = QRText(header("PictureQR"))
        Assert.StartsWith("https://odx.bg/?Doc=", text)
        ' URL-safe Base64 of the Windows-1251 lines; the last digit counts the dropped "=".
        Dim token As String = text.Substring("https://odx.bg/?Doc=".Length)
        Dim base64 As String = token.Remove(token.Length - 1).Replace("-"c, "+"c).Replace("_"c, "/"c) & New String("="c, CInt(token.Substring(token.Length - 1)))
        ' Receipt (C:5) of 40.35 paid in cash (N:1): I to L are the 20% and 9% groups' SubTotal less
        ' VAT and their VAT; Q (no Reason) and M (no 0% group) are left out.
        Dim lines As String() = {"A:1", "B:BG", "C:5", "D:0000000001", "E:15.03.2024", "F:200000001", "G:100000001", "H:40.35",
            "I:16.00", "J:4.00", "K:13.65", "L:1.35", "N:1", "O:40.35", "P:BG80BNBG96611020345678", "R:Telbebex Ltd", "S:BG200000001"}
        Assert.Equal(String.Join(Environment.NewLine, lines) & Environment.NewLine, Encoding.GetEncoding(1251).GetString(Convert.FromBase64String(base64)))
        Assert.Equal(CType(header("PictureQR"), Byte()), File.ReadAllBytes(Path.Combine(GetApplicationDataPath(), "QRCodes", "Sale0000000001.png")))
        Assert.Equal(New Byte() {1, 2, 3}, CType(header("Picture"), Byte()))
    End Sub

    <Fact>
    Public Sub SerbianSaleCarriesTheTLVCode()
        Dim header As DataRow = SaleHeader(TCountry.Serbia, {1})

        ' Tag, length and text of the company, its VAT number, the first line's time, the total and
        ' the VAT, as bytes in Base64.
        Dim tlv As String = Encoding.UTF8.GetString(Convert.FromBase64String(QRText(header("PictureQR"))))
        Assert.Equal(ChrW(1) & ChrW(12) & "Telbebex Ltd" & ChrW(2) & ChrW(11) & "BG200000001" & ChrW(3) & ChrW(20) & "2024-03-15T10:20:00Z" &
                     ChrW(4) & ChrW(5) & "40.35" & ChrW(5) & ChrW(4) & "5.35", tlv)
    End Sub

End Class
