Imports QRCoder

''' <summary>
''' A QR code symbol of a text. QRCoder builds the symbol; Matrix holds its modules (1 dark, 0 light)
''' with QuietZone light modules on each side, and Size is the number of rows and columns.
''' </summary>
Public Class QRCode

    Public Enum vbQRErrorLevel
        vbQRErrorLevel_L
        vbQRErrorLevel_M
        vbQRErrorLevel_Q
        vbQRErrorLevel_H
    End Enum

    Public Enum vbQRVersion
        vbQRVersion_Auto
    End Enum

    Public Enum vbQRError
        vbQRError_OK
        vbQRError_Failed
    End Enum

    ''' <summary>
    ''' The finder patterns are 7 modules square.
    ''' </summary>
    Private Const FinderSize As Integer = 7

    ''' <summary>
    ''' QRCoder's level for each vbQRErrorLevel.
    ''' </summary>
    Private Shared ReadOnly EccLevels As QRCodeGenerator.ECCLevel() = {QRCodeGenerator.ECCLevel.L, QRCodeGenerator.ECCLevel.M, QRCodeGenerator.ECCLevel.Q, QRCodeGenerator.ECCLevel.H}

    Public Property ErrorLevel As vbQRErrorLevel
    ''' <summary>
    ''' Auto lets QRCoder choose the smallest version the text fits in.
    ''' </summary>
    Public Property Version As vbQRVersion
    ''' <summary>
    ''' QRCoder always applies the mask with the lowest penalty, whatever this says.
    ''' </summary>
    Public Property FindBestMask As Boolean
    ''' <summary>
    ''' Marks the dark modules of the three finder patterns with 2 instead of 1.
    ''' </summary>
    Public Property ShowMarkers As Boolean
    Public Property QuietZone As Integer
    ''' <summary>
    ''' Encodes the text as UTF-8 bytes; otherwise QRCoder takes ISO-8859-1 where the text allows it.
    ''' </summary>
    Public Property UTF8 As Boolean

    Private _size As Integer
    Private _matrix As Short(,)

    Public ReadOnly Property Size As Integer
        Get
            Return _size
        End Get
    End Property

    Public ReadOnly Property Matrix As Short(,)
        Get
            Return _matrix
        End Get
    End Property

    ''' <summary>
    ''' Builds the symbol of the text into Size and Matrix. A text too long for the error level (or
    ''' the version) gives vbQRError_Failed and leaves them as they were.
    ''' </summary>
    Public Function Encode(ByVal text As String) As vbQRError
        Dim data As QRCodeData
        Try
            Using generator As New QRCodeGenerator()
                data = generator.CreateQrCode(text, EccLevels(ErrorLevel), UTF8, False, QRCodeGenerator.EciMode.Default, If(Version = vbQRVersion.vbQRVersion_Auto, -1, CInt(Version)))
            End Using
        Catch ex As Exceptions.DataTooLongException
            Return vbQRError.vbQRError_Failed
        End Try

        ' QRCoder's module matrix carries a quiet zone of 4 modules on each side.
        Dim modules As Integer = 21 + (data.Version - 1) * 4
        Dim offset As Integer = (data.ModuleMatrix.Count - modules) \ 2
        _size = modules + 2 * QuietZone
        _matrix = New Short(_size - 1, _size - 1) {}
        For i As Integer = 0 To modules - 1
            For j As Integer = 0 To modules - 1
                If data.ModuleMatrix(offset + i)(offset + j) Then
                    Dim inFinder As Boolean = (i < FinderSize OrElse i >= modules - FinderSize) AndAlso j < FinderSize OrElse i < FinderSize AndAlso j >= modules - FinderSize
                    _matrix(QuietZone + i, QuietZone + j) = If(ShowMarkers AndAlso inFinder, 2, 1)
                End If
            Next
        Next
        data.Dispose()
        Return vbQRError.vbQRError_OK
    End Function

End Class
