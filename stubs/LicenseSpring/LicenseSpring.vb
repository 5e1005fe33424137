' Stand-in for the LicenseSpring library, which no package registry here serves. It keeps what
' LicenseConfigFactory hands it and makes no licence check.
Namespace LicenseSpring

    Public Class ExtendedOptions
        Public Property CollectNetworkInfo As Boolean
        ' Without an ID of the caller's, the machine's name stands for the hardware.
        Public Property HardwareID As String = System.Environment.MachineName
    End Class

    Public Class Configuration
        Public ReadOnly Property ApiKey As String
        Public ReadOnly Property SharedKey As String
        Public ReadOnly Property ProductCode As String
        Public ReadOnly Property AppName As String
        Public ReadOnly Property AppVersion As String
        Public ReadOnly Property ExtendedOptions As ExtendedOptions

        Public Sub New(apiKey As String, sharedKey As String, productCode As String, appName As String, appVersion As String, extendedOptions As ExtendedOptions)
            Me.ApiKey = apiKey
            Me.SharedKey = sharedKey
            Me.ProductCode = productCode
            Me.AppName = appName
            Me.AppVersion = appVersion
            Me.ExtendedOptions = extendedOptions
        End Sub
    End Class

End Namespace
