Namespace Licensing
    ''' <summary>
    ''' What AcquireLicense and Register return. LicHandle is what ReleaseLicense takes back.
    ''' </summary>
    Public Class LicenseInfo
        Public Property IsRegistered As Boolean
        Public Property LicType As LicenseType
        Public Property LicError As Exception
        Public Property LicHandle As Object
    End Class
End Namespace
