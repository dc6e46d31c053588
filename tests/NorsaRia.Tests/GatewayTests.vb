' Starts the stand-in gateway on a free port, points the library at it and makes one chip sale.
Public Class GatewayFixture
    Implements IDisposable

    Public Const CID As String = "M0001"
    Public Const SignatureKey As String = "S3cretKey"
    Public Const PAN As String = "4111111111111111"
    Public Const DE55 As String = "4F07A00000000310109F2701809F360200A1"

    Public ReadOnly Library As Object
    Private ReadOnly Gateway As HttpListener
    Public ReadOnly SaleResult As Integer
    Public PORemID, AuthCode, Tag91, OrderStatus As String

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port, and the probe is stopped so the
        ' gateway can take that port.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()

        ' The gateway is started and the URL is set before the library is created, using the same
        ' port and /int/cw/ prefix the listener registers.
        Gateway = CardGateway.Gateway.Start(Port, CID, SignatureKey)
        Environment.SetEnvironmentVariable("GATEWAY_URL", "http://127.0.0.1:" & Port & "/int/cw/")
        Library = CreateObject("NorsaRia.HTTPS")

        ' xUnit creates this fixture once for the whole test class, so several tests read this one
        ' sale's PORemID, AuthCode and status.
        SaleResult = Sale("CART1", "12.50", PAN, SignatureKey, PORemID, OrderStatus, AuthCode, Tag91)
    End Sub

    ''' <summary>
    ''' Every sale uses the same fixed value after the card number and the same DE55. The result is
    ''' the library's integer code, and the ByRef outputs are filled through late binding.
    ''' </summary>
    Public Function Sale(CartID As String, Amount As String, CardNumber As String, Key As String, ByRef SalePORemID As String, ByRef SaleStatus As String,
                         Optional ByRef SaleAuthCode As String = "", Optional ByRef SaleTag91 As String = "") As Integer
        Dim Tag71 = "", Tag72 = "", OrderMessage = ""
        Return Library.GetIssuerScripts(CID, CartID, "", Key, "MPOS", CardNumber, "9A1B2C3D4E5F6071", Amount, CardNumber & "=28122011234", "051", DE55,
                                        "buyer@example.com", "", SalePORemID, SaleAuthCode, Tag71, Tag72, SaleTag91, SaleStatus, OrderMessage)
    End Function

    ''' <summary>
    ''' Stops the listener returned by Start, which frees the port.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Gateway.Stop()
    End Sub

End Class

''' <summary>
''' All tests share one fixture and one gateway, and its orders persist between tests, so a test
''' that needs its own state makes its own sale with a new cart ID.
''' </summary>
Public Class GatewayTests
    Implements IClassFixture(Of GatewayFixture)

    Private ReadOnly Gateway As GatewayFixture
    Private ReadOnly Library As Object

    Public Sub New(Gateway As GatewayFixture)
        Me.Gateway = Gateway
        Library = Gateway.Library
    End Sub

    <Fact>
    Public Sub GetKeysDownloadsAllEightValues()
        Dim Values(7) As String
        Assert.Equal(0, Library.GetKeys(0, GatewayFixture.CID, GatewayFixture.SignatureKey, Values(0), Values(1), Values(2), Values(3), Values(4), Values(5), Values(6), Values(7)))
        ' The eight values alternate between key and check value, so one pattern accepts both: 6
        ' hex digits alone, or 6 plus 26, making the 32 hex digits of a 16-byte key.
        Assert.All(Values, Sub(Value) Assert.Matches("^[0-9A-F]{6}([0-9A-F]{26})?$", Value))
    End Sub

    <Fact>
    Public Sub WrongSignatureKeyIsRefused()
        Dim Values(7) As String
        Assert.Equal(-1, Library.GetKeys(0, GatewayFixture.CID, "WrongKey", Values(0), Values(1), Values(2), Values(3), Values(4), Values(5), Values(6), Values(7)))
        Dim PORemID = "", OrderStatus = ""
        ' A refused sale returns -1 and leaves PORemID as the empty string it started as.
        Assert.Equal(-1, Gateway.Sale("CART2", "1.00", GatewayFixture.PAN, "WrongKey", PORemID, OrderStatus))
        Assert.Equal("", PORemID)
    End Sub

    <Fact>
    Public Sub ChipSaleIsApprovedWithIssuerScripts()
        Assert.Equal(0, Gateway.SaleResult)
        Assert.Equal("88 - Transferred", Gateway.OrderStatus)
        Assert.NotEqual("", Gateway.PORemID)
        Assert.Matches("^[0-9]{6}$", Gateway.AuthCode)
        ' Tag 91 is expected as 20 hex digits, that is 10 bytes.
        Assert.Matches("^[0-9A-F]{20}$", Gateway.Tag91)
    End Sub

    <Fact>
    Public Sub CardNumberFailingLuhnIsDeclined()
        Dim PORemID = "", OrderStatus = ""
        ' Only the last digit differs from the fixture's card number. The call itself still
        ' returns 0, and the decline shows only in OrderStatus.
        Assert.Equal(0, Gateway.Sale("CART3", "5.00", "4111111111111112", GatewayFixture.SignatureKey, PORemID, OrderStatus))
        Assert.Equal("66 - Failed", OrderStatus)
    End Sub

    <Fact>
    Public Sub TCUploadIsAccepted()
        ' The DE55 sent back is the sale's DE55 with one more element appended.
        Assert.Equal(0, Library.TCUpload(GatewayFixture.SignatureKey, Gateway.PORemID, GatewayFixture.DE55 & "9F2608A1B2C3D4E5F60718"))
    End Sub

    <Fact>
    Public Sub GetTransactionDetailsDescribesTheSale()
        Dim TID = "", RRN = "", STAN = "", AuthIDResponse = "", MID = "", ApplId = "", ApplName = "", CardType = "", SignatureRequired = "", Status = "", Message = ""
        Library.GetTransactionDetails(GatewayFixture.SignatureKey, Gateway.PORemID, TID, RRN, STAN, AuthIDResponse, MID, ApplId, ApplName, CardType, SignatureRequired, Status, Message)
        ' ApplId is expected from the AID inside DE55, and CardType from the card number's leading
        ' 4.
        Assert.Equal({GatewayFixture.CID, Gateway.AuthCode, "A0000000031010", "VISA CREDIT", "Visa", "N", "88 - Transferred"},
                     {MID, AuthIDResponse, ApplId, ApplName, CardType, SignatureRequired, Status})
        Assert.NotEqual("", RRN)
        Assert.NotEqual("", STAN)
    End Sub

    <Fact>
    Public Sub GetEMVApplicationNameNamesTheAID()
        Assert.Equal("MASTERCARD", Library.GetEMVApplicationName("A0000000041010"))
    End Sub

    <Fact>
    Public Sub VoidTtransactionVoidsOnlyTheMatchingAmount()
        Dim PORemID = "", OrderStatus = ""
        Gateway.Sale("CART4", "20.00", GatewayFixture.PAN, GatewayFixture.SignatureKey, PORemID, OrderStatus)
        ' The mismatched 19.0 goes first, so the 20.0 call still finds the sale unvoided and can
        ' return status 0.
        Assert.DoesNotContain("""status"":""0""", Library.VoidTtransaction(GatewayFixture.CID, GatewayFixture.SignatureKey, PORemID, 19.0, "MYR", "CART4"))
        Assert.Contains("""status"":""0""", Library.VoidTtransaction(GatewayFixture.CID, GatewayFixture.SignatureKey, PORemID, 20.0, "MYR", "CART4"))

        Dim TID = "", RRN = "", STAN = "", AuthIDResponse = "", MID = "", ApplId = "", ApplName = "", CardType = "", SignatureRequired = "", Status = "", Message = ""
        Library.GetTransactionDetails(GatewayFixture.SignatureKey, PORemID, TID, RRN, STAN, AuthIDResponse, MID, ApplId, ApplName, CardType, SignatureRequired, Status, Message)
        Assert.Equal("Voided", Status)
    End Sub

    <Fact>
    Public Sub RequestSettlementCountsTheNewSale()
        ' This first call settles whatever the fixture and earlier tests left approved, so the
        ' second call counts only CART5: count 1, total 7.25.
        Library.RequestSettlement(GatewayFixture.CID, GatewayFixture.SignatureKey)
        Dim PORemID = "", OrderStatus = ""
        Gateway.Sale("CART5", "7.25", GatewayFixture.PAN, GatewayFixture.SignatureKey, PORemID, OrderStatus)
        Assert.Equal("{""status"":""0"",""count"":""1"",""total"":""7.25""}", Library.RequestSettlement(GatewayFixture.CID, GatewayFixture.SignatureKey))
    End Sub

    <Fact>
    Public Sub GetTransactionInfoListsTheSale()
        ' A window of one hour either side of now covers the fixture's sale. The match needs
        ' PORemID, CartID and Amount serialized in that order.
        Dim Report As String = Library.GetTransactionInfo(GatewayFixture.CID, GatewayFixture.SignatureKey, "SALE", Format(Now.AddHours(-1), "yyyy-MM-dd HH:mm:ss"), Format(Now.AddHours(1), "yyyy-MM-dd HH:mm:ss"))
        Assert.Contains("""PORemID"":""" & Gateway.PORemID & """,""CartID"":""CART1"",""Amount"":""12.50""", Report)
    End Sub

End Class
