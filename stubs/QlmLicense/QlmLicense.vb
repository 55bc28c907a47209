' Stand-in for the QLM licence library (InteractiveStudios.QlmLicenseLib.QlmLicense): it always refuses.
' No key is valid, no feature is enabled and no days are left.
Namespace InteractiveStudios.QlmLicenseLib

    Public Enum ELicenseStatus
        EKeyInvalid = 8
    End Enum

    Public Class QlmLicense

        Public Sub DefineProduct(ByVal productId As Integer, ByVal productName As String, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal encryptionKey As String, ByVal productGuid As String)
        End Sub

        Public Function ValidateLicense(ByVal licenseKey As String) As String
            Return "The licence key is not valid"
        End Function

        Public Function GetStatus() As ELicenseStatus
            Return ELicenseStatus.EKeyInvalid
        End Function

        Public Function IsFeatureEnabledEx(ByVal featureSetId As Integer, ByVal featureId As Integer) As Boolean
            Return False
        End Function

        Public ReadOnly Property DaysLeft As Integer
            Get
                Return 0
            End Get
        End Property

    End Class

End Namespace
