' Namespaces that the configuration tool (002) imports without using a type from them; each
' holds one empty module so that it exists in the library. (Common.Registry is declared in 002
' itself: a namespace of that name here would hide Microsoft.Win32.Registry from this library.)

Namespace TELDEDOR.HostTools.Common.CommonTypes
    Friend Module ConfigAppCommonTypesNamespace
    End Module
End Namespace

Namespace TELDEDOR.HostTools.Common.LicenseChecker
    Friend Module ConfigAppLicenseCheckerNamespace
    End Module
End Namespace
