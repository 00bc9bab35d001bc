Namespace TORVODEX_Constants
    Public Class Constants
        ''' <summary>
        ''' Tests expect the default log folder to end in TORVODEX\Suite.
        ''' </summary>
        Public Const COMPANY_NAME As String = "TORVODEX"
        Public Const SUITE_NAME As String = "Suite"
    End Class
End Namespace
