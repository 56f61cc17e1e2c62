Module modVersion
    'These version numbers are made available for the About screen.

    Public Const FILE_VERSION As String = "1.0.0.0" 'VB major.minor.revision
    Public Const ASM_VERSION As String = "1.0.0.0"  'VB major.minor.revision
End Module
