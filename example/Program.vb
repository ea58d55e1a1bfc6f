Imports System.Configuration
Imports System.Globalization
Imports System.Threading
Imports System.Drawing
Imports System.Windows.Forms
Imports Telbebex
Imports Telbebex.Common
Imports Telbebex.Common.CommonModule

''' <summary>
''' Stands in for the warehouse program: reads its settings, opens the database, creates the
''' configuration and either shows the print-settings window or prints one operation:
''' Example.exe [entryKey operType number [mode]], e.g. Example.exe Sale Sale 12.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim settings = ConfigurationManager.AppSettings
        ' The program runs in its country's culture with a point as decimal separator, since the
        ' print center writes amounts into its SQL as text.
        Dim culture As CultureInfo = CType(CultureInfo.GetCultureInfo(settings("Culture")).Clone(), CultureInfo)
        culture.NumberFormat.NumberDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture = culture
        Dim db As New Data.Database(settings("ConnectionString"))
        Dim config As New Setup.Configuration(db) With {
            .Country = CType([Enum].Parse(GetType(TCountry), settings("Country")), TCountry),
            .Language = CType([Enum].Parse(GetType(TLanguage), settings("Language")), TLanguage),
            .ActiveUserID = CInt(settings("ActiveUserID")),
            .LogoName = settings("LogoName"),
            .SmtpHost = settings("SmtpHost"),
            .SmtpPort = CInt(settings("SmtpPort"))}
        Delegates.SetMDITempStatusWithColor = Sub(text As String, color As Color) Console.WriteLine(text)

        If args.Length < 3 Then
            Application.Run(New Warehouse.Documents.PrintController(db, config))
        Else
            Dim operType As TOperType = CType([Enum].Parse(GetType(TOperType), args(1)), TOperType)
            Dim source As DataSet = New DocumentsSource(db, config).GetReceiptData(operType, CInt(args(2)))
            Dim mode As PrintAndSendEmail = PrintAndSendEmail.No
            If args.Length > 3 Then mode = CType([Enum].Parse(GetType(PrintAndSendEmail), args(3)), PrintAndSendEmail)
            Using center As New PrintCenter(source, db, config)
                center.Print(args(0), mode)
            End Using
        End If
    End Sub

End Module
