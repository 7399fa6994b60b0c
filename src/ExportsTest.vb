
''' <summary>
''' Exposes a shared InitDLL function that always returns zero and does nothing else.
''' </summary>
Public Class ExportsTest

    Public Shared Function InitDLL() As Long

        Return 0

    End Function

End Class
