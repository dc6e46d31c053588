' Stand-in for the card gateway (api.cardgateway.example), which can't be reached here.
' It serves one merchant at http://127.0.0.1:<port>/int/cw/, keeps its orders in memory
' and answers each page that NorsaRia.HTTPS posts to in the form that HTTPS parses.
' Run: mono CardGateway.exe <port> <CID> <SignatureKey>
Public Class Gateway

    Private Class Order
        Public PORemID, CID, CartID, Amount, CardNum, CardPin, POSEntryMode, DE55, DeviceSerialNo As String
        Public Time As Date
        Public Number As Integer
        Public Polls As Integer
        Public Status As String = "Processing"
        Public Message, AuthCode, Tag91 As String
        Public Settled As Boolean
    End Class

    Private Shared ReadOnly Applications As New Dictionary(Of String, String) From {
        {"A0000000031010", "VISA CREDIT"},
        {"A0000000032010", "VISA ELECTRON"},
        {"A0000000041010", "MASTERCARD"},
        {"A0000000043060", "MAESTRO"},
        {"A0000006150001", "MYDEBIT"}}

    Private Const Approved As String = "88 - Transferred"

    Private ReadOnly CID, SignatureKey As String
    Private ReadOnly Orders As New Dictionary(Of String, Order)
    Private ReadOnly Json As New JavaScriptSerializer()
    Private ReadOnly Random As New RNGCryptoServiceProvider()

    Public Shared Sub Main(Args() As String)
        If Args.Length < 3 Then
            Console.WriteLine("Usage: CardGateway.exe <port> <CID> <SignatureKey>")
            Environment.Exit(1)
        End If

        Start(CInt(Args(0)), Args(1), Args(2))
        Console.WriteLine("Card gateway stand-in at http://127.0.0.1:" & Args(0) & "/int/cw/ for CID " & Args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Serves the merchant on a background thread until the listener is stopped.
    Public Shared Function Start(Port As Integer, CID As String, SignatureKey As String) As HttpListener
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/int/cw/")
        Listener.Start()

        Dim Server As New Gateway(CID, SignatureKey)
        Dim Worker As New Thread(Sub() Server.Serve(Listener))
        Worker.IsBackground = True
        Worker.Start()

        Return Listener
    End Function

    Private Sub New(CID As String, SignatureKey As String)
        Me.CID = CID
        Me.SignatureKey = SignatureKey
    End Sub

    Private Sub Serve(Listener As HttpListener)
        While Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception When Not Listener.IsListening
                Exit While
            End Try

            Dim Body As String
            Using Reader As New IO.StreamReader(Context.Request.InputStream)
                Body = Reader.ReadToEnd()
            End Using

            Dim Answer As String
            Try
                Answer = Respond(IO.Path.GetFileNameWithoutExtension(Context.Request.Url.AbsolutePath), HttpUtility.ParseQueryString(Body))
            Catch ex As Exception
                Answer = JsonAnswer("status", "1", "message", ex.Message)
            End Try
            Dim Bytes = Encoding.UTF8.GetBytes(Answer)
            Context.Response.ContentLength64 = Bytes.Length
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        End While
    End Sub

    Private Function Respond(Page As String, Form As Specialized.NameValueCollection) As String
        Select Case Page
            Case "cw_getmposkeys"
                If Not Signed(Form("CID"), Form("Signature"), Form("DeviceID")) Then Return Refused()
                Dim Names = {"MAINKEY", "MAINKEY_CHECKVALUE", "WORKINGKEY_DATA_PIN", "PINKEY_CHECKVALUE",
                             "WORKINGKEY_DATA_TRACK", "DATAKEY_CHECKVALUE", "WORKINGKEY_DATA_MAC", "MACKEY_CHECKVALUE"}
                Dim Keys As New List(Of String)
                For I = 0 To Names.Length - 1 Step 2
                    Dim Key = RandomBytes(16)
                    Keys.Add(Names(I) & "=" & HexString(Key) & "&" & Names(I + 1) & "=" & CheckValue(Key))
                Next
                Return JsonAnswer("status", "0", "keys", Join(Keys.ToArray(), "&"))

            Case "cw_request_mpos"
                If Not Signed(Form("cid"), Form("signature"), Form("v_cartid"), Format(CDbl(Form("v_amount")), "0.00").Replace(".", ""), Form("v_currency")) Then Return Refused()
                Dim Sale As New Order With {.CID = Form("cid"), .CartID = Form("v_cartid"), .Amount = Form("v_amount"),
                    .CardNum = Form("v_cardnum"), .CardPin = Form("v_cardpin"), .POSEntryMode = Form("v_posentrymode"),
                    .DE55 = Form("v_de55"), .DeviceSerialNo = Form("deviceSerialNo"), .Time = Now, .Number = Orders.Count + 1}
                Sale.PORemID = Format(Sale.Number, "00000000")
                Orders.Add(Sale.PORemID, Sale)
                Return JsonAnswer("status", "0", "PORemID", Sale.PORemID)

            Case "cw_getissuerscripts"
                Dim Sale = Find(Form("PORemID"))
                If Sale Is Nothing Then Return JsonAnswer("status", "Unknown order")
                Sale.Polls += 1
                If Sale.Polls = 1 Then Return JsonAnswer("status", "Processing")
                If Sale.Status = "Processing" Then Authorise(Sale)
                If Sale.Status = Approved AndAlso Sale.Tag91 <> "" Then
                    Return JsonAnswer("status", "Pending Issuer Scripts", "actualStatus", Sale.Status, "IssuerScripts", "AuthCode=" & Sale.AuthCode & "&91=" & Sale.Tag91, "message", Sale.Message)
                End If
                Return JsonAnswer("status", Sale.Status, "message", Sale.Message)

            Case "cw_tcupload"
                Dim Sale = Find(Form("PORemID"))
                If Sale Is Nothing OrElse Not Signed(Nothing, Form("Signature"), Form("PORemID"), Form("DE55")) Then Return Refused()
                Sale.DE55 = Form("DE55")
                Return JsonAnswer("status", "OK")

            Case "cw_getemvapplicationname"
                Dim Name As String = ""
                Applications.TryGetValue(UCase(Trim(Form("AID"))), Name)
                Return Name

            Case "cw_gettxndetails"
                Dim Sale = Find(Form("PORemID"))
                If Sale Is Nothing OrElse Not Signed(Nothing, Form("Signature"), Form("PORemID")) Then Return "Status=Refused&Message=Unknown order or wrong signature"
                Dim ApplId = Applications.Keys.FirstOrDefault(Function(AID) InStr(Sale.DE55, AID, CompareMethod.Text) > 0)
                Return "MID=" & Sale.CID & "&TID=" & Sale.DeviceSerialNo & "&RRN=" & Format(Sale.Number, "000000000000") &
                    "&STAN=" & Format(Sale.Number, "000000") & "&AuthIDResponse=" & Sale.AuthCode &
                    "&CardType=" & If(Sale.CardNum Like "4*", "Visa", If(Sale.CardNum Like "5*", "Mastercard", "")) &
                    "&ApplId=" & ApplId & "&ApplName=" & If(ApplId Is Nothing, "", Applications(ApplId)) &
                    "&SignatureRequired=" & If(Sale.CardPin = "", "Y", "N") & "&Status=" & Sale.Status & "&Message=" & Sale.Message

            Case "cw_voidtransaction"
                If Not Signed(Form("cid"), Form("signature"), Form("oid"), Form("cartid"), Replace(Form("amt"), ".", ""), Form("cur")) Then Return Refused()
                Dim Sale = Find(Form("oid"))
                If Sale Is Nothing OrElse Sale.Status <> Approved Then Return JsonAnswer("status", "1", "message", "No approved transaction to void.")
                If Sale.Settled Then Return JsonAnswer("status", "1", "message", "The transaction is settled already.")
                If Sale.CartID <> Form("cartid") OrElse Format(CDbl(Sale.Amount), "0.00") <> Form("amt") Then
                    Return JsonAnswer("status", "1", "message", "Cart ID or amount does not match the transaction.")
                End If
                Sale.Status = "Voided"
                Sale.Message = "Voided: " & Form("RefundReason")
                Return JsonAnswer("status", "0", "message", "Transaction voided.")

            Case "cw_requestsettlement"
                If Not Signed(Form("cid"), Form("Signature")) Then Return Refused()
                Dim Batch = Orders.Values.Where(Function(Sale) Sale.Status = Approved AndAlso Not Sale.Settled).ToList()
                Batch.ForEach(Sub(Sale) Sale.Settled = True)
                Return JsonAnswer("status", "0", "count", CStr(Batch.Count), "total", Format(Batch.Sum(Function(Sale) CDbl(Sale.Amount)), "0.00"))

            Case "cw_gettxninfo"
                If Not Signed(Form("cid"), Form("Signature"), Form("InfoType"), Form("StartDate"), Form("EndDate")) Then Return Refused()
                Dim StartDate, EndDate As Date
                If Not Date.TryParseExact(Form("StartDate"), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, StartDate) OrElse
                   Not Date.TryParseExact(Form("EndDate"), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, EndDate) Then
                    Return JsonAnswer("status", "1", "message", "StartDate and EndDate must be yyyy-MM-dd HH:mm:ss.")
                End If
                Dim Wanted As String
                Select Case UCase(Form("InfoType"))
                    Case "SALE" : Wanted = Approved
                    Case "VOID" : Wanted = "Voided"
                    Case Else : Return JsonAnswer("status", "1", "message", "InfoType must be SALE or VOID.")
                End Select
                Dim Found = Orders.Values.Where(Function(Sale) Sale.Status = Wanted AndAlso Sale.Time >= StartDate AndAlso Sale.Time <= EndDate)
                Return Json.Serialize(New Dictionary(Of String, Object) From {{"status", "0"}, {"transactions", Found.Select(Function(Sale) New Dictionary(Of String, String) From {
                    {"PORemID", Sale.PORemID}, {"CartID", Sale.CartID}, {"Amount", Sale.Amount}, {"Time", Format(Sale.Time, "yyyy-MM-dd HH:mm:ss")}, {"Status", Sale.Status}}).ToArray()}})

            Case Else
                Return JsonAnswer("status", "1", "message", "Unknown page.")
        End Select
    End Function

    ' The issuer's answer: a card number failing the Luhn check is declined, any other approved.
    Private Sub Authorise(Sale As Order)
        If Not PassesLuhn(Sale.CardNum) Then
            Sale.Status = "66 - Failed"
            Sale.Message = "Invalid card number."
            Return
        End If

        Sale.Status = Approved
        Sale.Message = "Approved."
        Sale.AuthCode = Format(BitConverter.ToUInt32(RandomBytes(4), 0) Mod 1000000, "000000")
        If Sale.DE55 <> "" Then Sale.Tag91 = HexString(RandomBytes(8)) & "3030"
    End Sub

    Private Shared Function PassesLuhn(CardNum As String) As Boolean
        If CardNum = "" OrElse Not CardNum.All(AddressOf Char.IsDigit) Then Return False
        Dim Sum = 0
        For I = 0 To CardNum.Length - 1
            Dim Digit = Val(CardNum(CardNum.Length - 1 - I)) * If(I Mod 2 = 1, 2, 1)
            Sum += If(Digit > 9, Digit - 9, Digit)
        Next
        Return Sum Mod 10 = 0
    End Function

    ' The signature as HTTPS makes it: lower-case hex MD5 of the upper-cased, ';'-joined fields,
    ' the merchant's key first, then the CID where the page names the merchant.
    Private Function Signed(GivenCID As String, Signature As String, ParamArray Fields() As String) As Boolean
        If GivenCID IsNot Nothing Then
            If GivenCID <> CID Then Return False
            Fields = {GivenCID}.Concat(Fields).ToArray()
        End If

        Dim Data = UCase(Trim(SignatureKey) & ";" & Join(Fields.Select(Function(Field) Trim(Field)).ToArray(), ";"))
        Using Md5 As New MD5CryptoServiceProvider()
            Return LCase(HexString(Md5.ComputeHash(Encoding.UTF8.GetBytes(Data)))) = Signature
        End Using
    End Function

    Private Function Refused() As String
        Return JsonAnswer("status", "1", "message", "Wrong CID or signature.")
    End Function

    Private Function JsonAnswer(ParamArray NamesAndValues() As String) As String
        Dim Answer As New Dictionary(Of String, Object)
        For I = 0 To NamesAndValues.Length - 1 Step 2
            Answer(NamesAndValues(I)) = NamesAndValues(I + 1)
        Next
        Return Json.Serialize(Answer)
    End Function

    Private Function Find(PORemID As String) As Order
        Dim Sale As Order = Nothing
        Orders.TryGetValue(If(PORemID, ""), Sale)
        Return Sale
    End Function

    Private Function RandomBytes(Count As Integer) As Byte()
        Dim Bytes(Count - 1) As Byte
        Random.GetBytes(Bytes)
        Return Bytes
    End Function

    ' A key's check value: the first 3 bytes of its triple-DES encryption of 8 zero bytes.
    Private Shared Function CheckValue(Key() As Byte) As String
        Using Des = TripleDES.Create()
            Des.Key = Key
            Des.Mode = CipherMode.ECB
            Des.Padding = PaddingMode.None
            Return HexString(Des.CreateEncryptor().TransformFinalBlock(New Byte(7) {}, 0, 8)).Substring(0, 6)
        End Using
    End Function

    Private Shared Function HexString(Bytes() As Byte) As String
        Return BitConverter.ToString(Bytes).Replace("-", "")
    End Function

End Class
