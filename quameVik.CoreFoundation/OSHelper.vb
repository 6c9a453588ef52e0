''' <summary>
''' Maps the running Windows version to an OSType using only NT major version 6 and its minor
''' number: 6.0 Vista, 6.1 Windows 7, 6.2 Windows 8, 6.3 Windows 8.1. Any other platform or version,
''' such as 10.0 or 6.4, gives Unknown.
''' </summary>
Public Enum OSType
    Unknown
    WinVista
    Win7
    Win8
    Win81
End Enum

Public Class OSHelper
    ' 当前的Windows版本，其它系统为Unknown
    Public Shared ReadOnly Property OSType As OSType
        Get
            Dim osVer As OperatingSystem = Environment.OSVersion
            If osVer.Platform = PlatformID.Win32NT AndAlso osVer.Version.Major = 6 Then
                Select Case osVer.Version.Minor
                    Case 0
                        Return OSType.WinVista
                    Case 1
                        Return OSType.Win7
                    Case 2
                        Return OSType.Win8
                    Case 3
                        Return OSType.Win81
                End Select
            End If
            Return OSType.Unknown
        End Get
    End Property
End Class
