''' <summary>
''' Holds the SocketTools license key as an assembly-wide constant.
''' </summary>
Friend Module SocketToolsLicense

       Public Const SocketToolsLicenseKey As String = "YOUR_SOCKETTOOLS_LICENSE_KEY"

End Module
