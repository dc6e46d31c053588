''' <summary>
''' Checks two calls that need no gateway: removing each comma-separated element from a DE55 string,
''' and masking all but the last four digits of a 16-digit card number while leaving a 15-digit one
''' whole.
''' </summary>
Public Class LocalTests

    Private ReadOnly Library As Object = CreateObject("NorsaRia.HTTPS")

    <Fact>
    Public Sub RemoveDE55TagTakesOutEachTagGiven()
        Assert.Equal("9F2701809F10", Library.RemoveDE55Tag("9F2701809F10950500000000009A03261215", "95050000000000,9A03261215"))
    End Sub

    <Fact>
    Public Sub MaskCardHolderNamePANShowsOnlyLastFourDigits()
        Assert.Equal("TAN/************1111", Library.MaskCardHolderNamePAN("TAN/4111111111111111", "4111111111111111"))
        Assert.Equal("TAN/411111111111111", Library.MaskCardHolderNamePAN("TAN/411111111111111", "411111111111111"))
    End Sub

End Class
