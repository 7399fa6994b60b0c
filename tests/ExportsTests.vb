''' <summary>
''' Checks that ExportsTest.InitDLL returns zero, compared as a Long value.
''' </summary>
Public Class ExportsTests

    <Fact>
    Public Sub InitDLLReturnsZero()
        Assert.Equal(0L, ExportsTest.InitDLL())
    End Sub

End Class
