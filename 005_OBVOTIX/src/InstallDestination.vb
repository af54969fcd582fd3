''' <summary>
''' Lists the target locations a file can be installed to, ending with Unknown.
''' </summary>
Public Enum InstallDestination
    InstallDir
    CommonOCXs
    CommonDLLs
    CommonOther
    SystemDir
    GalRoot
    GalTablesGAL
    GalTablesClient
    Unknown
End Enum
