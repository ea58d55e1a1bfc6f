Imports Telbebex.Common
Imports Telbebex.Data

Namespace Setup

    ''' <summary>
    ''' The program's settings. The host creates it with its settings and the open database.
    ''' </summary>
    Public Class Configuration

        Public Enum TRevisionPaymentType
            PurchasePrice = 0
            SalePrice = 1
        End Enum

        Public Enum TTransferPrice
            purchasePrice = 0
            groupSalePrice = 1
        End Enum

        Public Enum TDiscountMethod
            UponEverySale = 0
            UponEveryDocument = 1
        End Enum

        Private ReadOnly m_dbApp As Database

        Public Sub New(ByVal dbApp As Database)
            m_dbApp = dbApp
            Active = Me
        End Sub

        ''' <summary>
        ''' The configuration the host created last; the mail sending takes its SMTP settings.
        ''' </summary>
        Friend Shared Property Active As Configuration

        Public Property Country As CommonModule.TCountry
        Public Property Language As CommonModule.TLanguage
        Public Property DatabaseType As CommonModule.TDBAccessType = CommonModule.TDBAccessType.dbMySQL
        Public Property ActiveUserID As Integer
        ''' <summary>
        ''' The program's folder, which holds Documents, Templates and UsersReports.
        ''' </summary>
        Public Property ApplicationPath As String = Application.StartupPath
        ''' <summary>
        ''' Path of the logo file; empty for none.
        ''' </summary>
        Public Property LogoName As String = String.Empty
        Public Property PrintPreview As Boolean
        Public Property DocStyle As CommonModule.TDocStyles
        ''' <summary>
        ''' The print settings of older versions, one node per operation type.
        ''' </summary>
        Public Property PrintController As String = String.Empty
        Public Property DecimalPlacesPrice As Integer = 2
        Public Property VATPrice As Boolean
        Public Property VATRegistration As Boolean = True
        Public Property HideDeliveryPrices As Boolean
        Public Property Lot As Boolean
        Public Property isRegulation18 As Boolean
        Public Property RevisionPaymentType As TRevisionPaymentType
        Public Property TransferPriceOut As TTransferPrice
        Public Property WriteOffByPriceOut As Boolean
        Public Property DiscountCalculation As TDiscountMethod
        Public Property SmtpHost As String = "127.0.0.1"
        Public Property SmtpPort As Integer = 25
        Public Property EmailFrom As String = "telbebex@localhost"

        Public ReadOnly Property ActiveCountryAbbreviation As String
            Get
                Select Case Country
                    Case CommonModule.TCountry.Bulgaria : Return "BG"
                    Case CommonModule.TCountry.USA : Return "US"
                    Case CommonModule.TCountry.Brasil : Return "BR"
                    Case CommonModule.TCountry.Colombia : Return "CO"
                    Case CommonModule.TCountry.Kenya : Return "KE"
                    Case CommonModule.TCountry.Zambia : Return "ZM"
                    Case CommonModule.TCountry.Russia : Return "RU"
                    Case CommonModule.TCountry.Belarus : Return "BY"
                    Case CommonModule.TCountry.Kazakhstan : Return "KZ"
                    Case CommonModule.TCountry.Armenia : Return "AM"
                    Case CommonModule.TCountry.Moldova : Return "MD"
                    Case CommonModule.TCountry.Greece : Return "GR"
                    Case CommonModule.TCountry.Macedonia : Return "MK"
                    Case CommonModule.TCountry.Canada : Return "CA"
                    Case CommonModule.TCountry.Ukraine : Return "UA"
                    Case Else : Return "RS"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The registration (company) the user works for, 0 when none.
        ''' </summary>
        Public Function GetObjectRegID(ByVal userID As Integer) As Integer
            Dim regID As Object = m_dbApp.ExecuteScalar("SELECT RegistrationID FROM users WHERE ID = ?", userID)
            If regID Is Nothing OrElse IsDBNull(regID) Then Return 0
            Return CInt(regID)
        End Function

        ''' <summary>
        ''' The auto-increment step of the database's ID columns.
        ''' </summary>
        Public Function GetAutoIncrementOffset(ByVal db As Database) As Integer
            Return CInt(db.ExecuteScalar("SELECT @@auto_increment_increment"))
        End Function

    End Class

End Namespace
