' Plain stand-in for the Ab3d.PowerToys 3D library (not available here): just enough for the WPF
' part to compile; it renders nothing.
Namespace Ab3d.Licensing.PowerToys
    ''' <summary>
    ''' Licence call of the library. The stand-in accepts no key: it records nothing and unlocks
    ''' nothing.
    ''' </summary>
    Public NotInheritable Class LicenseHelper

        Public Shared Sub SetLicense(licenseOwner As String, licenseType As String, license As String)
        End Sub

    End Class
End Namespace
