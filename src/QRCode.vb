''' <summary>
''' A QR code symbol of a text.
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

    Public Property ErrorLevel As vbQRErrorLevel
    Public Property Version As vbQRVersion
    Public Property FindBestMask As Boolean
    Public Property ShowMarkers As Boolean
    Public Property QuietZone As Integer
    Public Property UTF8 As Boolean
    Public ReadOnly Property Size As Integer
    Public ReadOnly Property Matrix As Short(,)

    Public Function Encode(ByVal text As String) As vbQRError
        Throw New NotImplementedException("QR codes: issue 4")
    End Function

End Class
