Imports System
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Net
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Management
Imports System.Windows.Forms


''' <summary>
''' Wraps a card payment gateway for COM clients. Each public method builds a URL-encoded form body
''' and POSTs it to an endpoint name appended to GatewayURL. Most methods sign the body with an MD5
''' digest of the caller's signature key joined with request fields by ";", uppercased and rendered
''' as lowercase hex. GetIssuerScripts submits a payment, polls for its outcome and returns the
''' PORemID that TCUpload, GetTransactionDetails and VoidTtransaction take as input.
''' Integer-returning methods give 0 on success and -1 on failure and log through LogMessage, while
''' string-returning methods hand back the raw response body. The only shared state is the read-only
''' GatewayURL, plus the process-wide TLS 1.2 setting that each call applies.
''' </summary>
<ComClass(HTTPS.ClassId, HTTPS.InterfaceId, HTTPS.EventsId)> _
Public Class HTTPS

    ''' <summary>
    ''' The three GUIDs are passed to the ComClass attribute and fix the class, interface and events
    ''' identities that COM clients bind to, so changing any of them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "F1337DA6-E72E-428D-991C-088C917CD824"
    Public Const InterfaceId As String = "2C8AC3E4-7651-45A3-B847-BDEF526D3878"
    Public Const EventsId As String = "B94CC020-0998-495E-A263-C3A29260B2ED"

    ''' <summary>
    ''' Base address that every endpoint name is joined to by plain concatenation, so it must end
    ''' with "/". It is set once in the constructor and never changed.
    ''' </summary>
    Private ReadOnly GatewayURL As String

    Public Sub New()
        MyBase.New()

        ' A GATEWAY_URL environment variable overrides the built-in base. An unset or empty
        ' variable falls back to the default below.
        GatewayURL = Environment.GetEnvironmentVariable("GATEWAY_URL")

        If String.IsNullOrEmpty(GatewayURL) Then
            GatewayURL = "https://api.cardgateway.example/int/cw/"
        End If
    End Sub

    ''' <summary>
    ''' Finds the serial number of the physical disk that holds the volume with the given drive
    ''' letter. It returns the empty string when no disk matches.
    ''' </summary>
    Private Function GetDriveManufacturerSerialNumber(Optional DriveLetter As String = "C") As String
        ' WMI errors are skipped rather than raised, so the caller is never interrupted by a
        ' failed query.
        On Error Resume Next

        Dim objWMIService As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        Dim objItem As ManagementObject
        Dim objLogicalDisk As ManagementObject
        Dim objPartition As ManagementObject

        ' Walks from each physical disk to its partitions, and from each partition to its logical
        ' disks, through WMI associations. The serial number lives on the physical disk, while the
        ' drive letter lives on the logical disk.
        For Each objItem In objWMIService.Get

            Dim objPartitions = objItem.GetRelated("Win32_DiskPartition")

            For Each objPartition In objPartitions

                Dim objLogicalDisks = objPartition.GetRelated("Win32_LogicalDisk")

                For Each objLogicalDisk In objLogicalDisks

                    ' Name looks like "C:", so only its first character is compared,
                    ' case-insensitively: "c" matches "C:". The first match wins.
                    If UCase(Left(objLogicalDisk("Name"), 1)) = UCase(DriveLetter) Then
                        Return objItem.GetPropertyValue("SerialNumber").ToString
                    End If
                Next
            Next
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Appends one line of the form "yyyy-MM-dd HH:mm:ss message" to a log file beside the
    ''' executable. On Error Resume Next keeps a failed write from disturbing the calling operation.
    ''' </summary>
    Private Sub LogMessage(Message As String)
        On Error Resume Next

        File.AppendAllText(Path.Combine(Application.StartupPath, "NorsaRia.log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Message & vbCrLf)
    End Sub

    ''' <summary>
    ''' Fetches key values and check values for this device and returns them through the ByRef
    ''' arguments. It returns 0 on success and -1 on an empty response, a status other than "0", or
    ''' any exception. The outputs are cleared only after a non-empty response arrives, so a network
    ''' failure leaves the caller's values untouched.
    ''' </summary>
    Public Function GetKeys(TestMode As Integer _
                            , CID As String, SignatureKey As String _
                            , ByRef MAINKEY As String, ByRef MAINKEY_CHECKVALUE As String _
                            , ByRef WORKINGKEY_DATA_PIN As String, ByRef PINKEY_CHECKVALUE As String _
                            , ByRef WORKINGKEY_DATA_TRACK As String, ByRef DATAKEY_CHECKVALUE As String _
                            , ByRef WORKINGKEY_DATA_MAC As String, ByRef MACKEY_CHECKVALUE As String) As Integer

        Try

            LogMessage("Get MPOS key started.")

            Dim DeviceSerialNo As String
            ' The C: drive's physical serial number serves as the device identity. It is sent as
            ' DeviceID and also folded into the signature, so both carry the same value.
            DeviceSerialNo = GetDriveManufacturerSerialNumber("C")

            Dim SignatureData As String
            ' Fields are trimmed, joined with ";" and uppercased before hashing. For example, key
            ' "abc", CID "m01" and serial "xy9" give "ABC;M01;XY9".
            SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(CID) & ";" & Trim(DeviceSerialNo))

            Dim Md5gen As MD5CryptoServiceProvider
            Md5gen = New MD5CryptoServiceProvider

            Dim data() As Byte
            data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

            ' BitConverter renders the 16-byte digest as "AB-CD-...". Dropping the hyphens and
            ' lowercasing yields a 32-character lowercase hex string, the form every method here
            ' sends as its signature.
            SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

            ' SecurityProtocol is process-wide, so this setting also applies to any other web
            ' request the host makes. Every method sets it again before connecting.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim ParamList As String

            ' Each value is URL-encoded so that "&", "=" or spaces inside it cannot break the form
            ' body.
            ParamList = _
                "CID=" & HttpUtility.UrlEncode(CID) & _
                "&DeviceID=" & HttpUtility.UrlEncode(DeviceSerialNo) & _
                "&Signature=" & HttpUtility.UrlEncode(SignatureData)

            Dim PostURL As String
            PostURL = GatewayURL & "cw_getmposkeys.aspx"

            Dim Request As WebRequest = WebRequest.Create(PostURL)

            Dim serverResponse As String = ""

            Try

                Dim buf As Byte()
                buf = Encoding.UTF8.GetBytes(ParamList)

                ' Timeout is in milliseconds, so 120000 allows two minutes for the request.
                Request.Timeout = 120000

                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                ' ContentLength is the byte count of the UTF-8 body, not its character count. It
                ' must be set before the request stream is opened.
                Request.ContentLength = buf.Length

                Using stream As Stream = Request.GetRequestStream()

                    LogMessage("Writing to network stream.")

                    stream.Write(buf, 0, buf.Length)
                    stream.Close()
                End Using

                ' For an HTTP error status or a timeout, GetResponse throws; the outer Catch turns
                ' that into -1.
                Using response As WebResponse = Request.GetResponse()

                    Using rstream As Stream = response.GetResponseStream()

                        Using sr As StreamReader = New StreamReader(rstream)

                            LogMessage("Reading network response.")

                            serverResponse = sr.ReadToEnd()
                            sr.Close()
                        End Using

                        rstream.Close()
                    End Using

                    response.Close()
                End Using

            Finally
                Request = Nothing
            End Try

            ' A blank body is treated as a failure before any parsing is attempted.
            If String.IsNullOrEmpty(serverResponse) Then
                LogMessage("Server response is empty.")
                GetKeys = -1
                Exit Function
            End If

            LogMessage("Parsing server response.")

            ' Clearing here means any key the response omits comes back empty rather than stale.
            MAINKEY = ""
            MAINKEY_CHECKVALUE = ""
            WORKINGKEY_DATA_PIN = ""
            PINKEY_CHECKVALUE = ""
            WORKINGKEY_DATA_TRACK = ""
            DATAKEY_CHECKVALUE = ""
            WORKINGKEY_DATA_MAC = ""
            MACKEY_CHECKVALUE = ""

            Dim js = New JavaScriptSerializer()
            ' The response is JSON carrying "status" and "keys". A missing field or malformed JSON
            ' throws, and the Catch turns that into -1.
            Dim dic As Dictionary(Of String, Object) = _
                js.Deserialize(Of Dictionary(Of String, Object))(serverResponse)

            ' Only status "0" counts as success. The comparison is late-bound because the
            ' dictionary holds Object values.
            If dic("status") <> "0" Then
                GetKeys = -1
                Exit Function
            End If

            ' keys is itself an "&"-joined list such as "MAINKEY=1A2B&PINKEY_CHECKVALUE=3C". That
            ' example splits into two entries, and each entry then splits at "=" into a name and a
            ' value.
            Dim Keys() As String = Split(dic("keys"), "&")
            Dim K() As String
            Dim I As Integer

            For I = 0 To UBound(Keys)

                K = Split(Keys(I), "=")

                ' Unknown names are ignored. An entry without "=" makes K(1) throw, which ends in
                ' -1. A value containing "=" keeps only the text before its next "=".
                Select Case K(0)

                Case "MAINKEY"
                    MAINKEY = K(1)
                Case "MAINKEY_CHECKVALUE"
                    MAINKEY_CHECKVALUE = K(1)
                Case "WORKINGKEY_DATA_PIN"
                    WORKINGKEY_DATA_PIN = K(1)
                Case "PINKEY_CHECKVALUE"
                    PINKEY_CHECKVALUE = K(1)
                Case "WORKINGKEY_DATA_TRACK"
                    WORKINGKEY_DATA_TRACK = K(1)
                Case "DATAKEY_CHECKVALUE"
                    DATAKEY_CHECKVALUE = K(1)
                Case "WORKINGKEY_DATA_MAC"
                    WORKINGKEY_DATA_MAC = K(1)
                Case "MACKEY_CHECKVALUE"
                    MACKEY_CHECKVALUE = K(1)
                End Select
            Next

            LogMessage("Get MPOS key successful.")

            GetKeys = 0

        Catch ex As Exception
            ' Message and stack trace go to the log, while the caller sees only -1.
            LogMessage(ex.Message & " " & ex.StackTrace)
            GetKeys = -1
        End Try

    End Function

    ''' <summary>
    ''' Submits a payment, then polls for its outcome. It returns 0 once a terminal or issuer-script
    ''' status arrives within the polling window, and -1 otherwise. A 0 result does not mean
    ''' approval, so callers must read OrderStatus. PORemID, returned by the gateway, is the value
    ''' later passed to TCUpload, GetTransactionDetails and VoidTtransaction.
    ''' </summary>
    Public Function GetIssuerScripts( _
                            CID As String _
                            , CartID As String _
                            , CallbackURL As String _
                            , SignatureKey As String _
                            , pMode As String _
                            , PAN As String _
                            , PIN As String _
                            , amount As String _
                            , Track2 As String _
                            , POSEntryMode As String _
                            , DE55 As String _
                            , Email As String _
                            , DeviceSerialNo As String _
                            , ByRef PORemID As String _
                            , ByRef AuthCode As String _
                            , ByRef Tag71 As String _
                            , ByRef Tag72 As String _
                            , ByRef Tag91 As String, ByRef OrderStatus As String _
                            , ByRef OrderMessage As String) As Integer


        Try

            LogMessage("Payment request started.")

            ' All outputs are cleared first, so on -1 they are empty or hold only what was parsed
            ' before the failure.
            PORemID = ""
            AuthCode = ""
            Tag71 = ""
            Tag72 = ""
            Tag91 = ""
            OrderStatus = ""
            OrderMessage = ""

            Dim SignatureData As String

            ' The amount is signed in minor units with a fixed currency: "12.5" becomes "12.50",
            ' then "1250", giving "KEY;CID;CART;1250;MYR". A non-numeric amount makes CDbl throw,
            ' which ends in -1. v_amount below sends the amount exactly as passed, not in this
            ' form.
            SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(CID) & ";" & Trim(CartID) & ";" & Format(CDbl(amount), "0.00").Replace(".", "") & ";MYR")

            Dim Md5gen As MD5CryptoServiceProvider
            Md5gen = New MD5CryptoServiceProvider

            Dim data() As Byte
            data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

            SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim ParamList As String

            ' Fields with no terminal data, such as addresses and names, are sent as "-". The
            ' product fields describe a single item whose price is the whole amount.
            ParamList = _
                  "v_pmode=" & HttpUtility.UrlEncode(pMode) & _
                  "&v_cartid=" & HttpUtility.UrlEncode(CartID) & _
                  "&v_amount=" & HttpUtility.UrlEncode(amount) & _
                  "&v_currency=" & HttpUtility.UrlEncode("MYR") & _
                  "&v_shipstreet=" & HttpUtility.UrlEncode("-") & _
                  "&v_shipcity=" & HttpUtility.UrlEncode("-") & _
                  "&v_shipstate=" & HttpUtility.UrlEncode("-") & _
                  "&v_shippost=" & HttpUtility.UrlEncode("-") & _
                  "&v_shipcountry=" & HttpUtility.UrlEncode("-") & _
                  "&v_shipphone=" & HttpUtility.UrlEncode("-") & _
                  "&v_billstreet=" & HttpUtility.UrlEncode("-") & _
                  "&v_billcity=" & HttpUtility.UrlEncode("-") & _
                  "&v_billstate=" & HttpUtility.UrlEncode("-") & _
                  "&v_billpost=" & HttpUtility.UrlEncode("-") & _
                  "&v_billcountry=" & HttpUtility.UrlEncode("-") & _
                  "&v_billphone=" & HttpUtility.UrlEncode("-") & _
                  "&v_billemail=" & HttpUtility.UrlEncode(Email) & _
                  "&v_firstname=" & HttpUtility.UrlEncode("-") & _
                  "&v_lastname=" & HttpUtility.UrlEncode("-") & _
                  "&cid=" & HttpUtility.UrlEncode(CID) & _
                  "&v_cardnum=" & HttpUtility.UrlEncode(PAN) & _
                  "&v_cvv2=" & HttpUtility.UrlEncode("") & _
                  "&v_month=" & HttpUtility.UrlEncode("") & _
                  "&v_year=" & HttpUtility.UrlEncode("") & _
                  "&v_cardpin=" & HttpUtility.UrlEncode(PIN) & _
                  "&v_cardtrack2=" & HttpUtility.UrlEncode(Track2) & _
                  "&v_posentrymode=" & HttpUtility.UrlEncode(POSEntryMode) & _
                  "&v_de55=" & HttpUtility.UrlEncode(DE55) & _
                  "&v_card_holder_last=" & HttpUtility.UrlEncode("-") & _
                  "&v_card_holder=" & HttpUtility.UrlEncode("-") & _
                  "&v_productno=" & HttpUtility.UrlEncode("1") & _
                  "&v_productcode=" & HttpUtility.UrlEncode("P1") & _
                  "&v_productdesc=" & HttpUtility.UrlEncode("MPOS Payment") & _
                  "&v_productqty=" & HttpUtility.UrlEncode("1") & _
                  "&v_productunitprice=" & HttpUtility.UrlEncode(amount) & _
                  "&v_subamount=" & HttpUtility.UrlEncode(amount) & _
                  "&v_productPriceCurrency=" & HttpUtility.UrlEncode("MYR") & _
                  "&callbackURL=" & HttpUtility.UrlEncode(CallbackURL) & _
                  "&returnURL=" & HttpUtility.UrlEncode("") & _
                  "&signature=" & HttpUtility.UrlEncode(SignatureData) & _
                  "&deviceSerialNo=" & HttpUtility.UrlEncode(DeviceSerialNo)

            Dim PostURL As String
            PostURL = GatewayURL & "cw_request_mpos.aspx"

            Dim Request As WebRequest = WebRequest.Create(PostURL)

            Dim serverResponse As String = ""

            Try

                Dim buf As Byte()
                buf = Encoding.UTF8.GetBytes(ParamList)

                Request.Timeout = 120000

                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                Request.ContentLength = buf.Length

                Using stream As Stream = Request.GetRequestStream()

                    LogMessage("Write to network stream.")

                    stream.Write(buf, 0, buf.Length)
                    stream.Close()
                End Using

                Using response As WebResponse = Request.GetResponse()

                    Using rstream As Stream = response.GetResponseStream()

                        Using sr As StreamReader = New StreamReader(rstream)

                            LogMessage("Reading network response.")

                            serverResponse = sr.ReadToEnd()
                            sr.Close()
                        End Using

                        rstream.Close()
                    End Using

                    response.Close()
                End Using

            Finally
                Request = Nothing
            End Try


            If String.IsNullOrEmpty(serverResponse) Then

                LogMessage("Empty server response.")

                GetIssuerScripts = -1
                Exit Function
            End If

            LogMessage("Parsing server response.")

            Dim JSRes = New JavaScriptSerializer()
            Dim DicRes As Dictionary(Of String, Object) = _
                JSRes.Deserialize(Of Dictionary(Of String, Object))(serverResponse)

            ' A status other than "0" ends the call with -1 without any polling.
            If DicRes("status") <> "0" Then
                GetIssuerScripts = -1
                Exit Function
            End If

            PORemID = DicRes("PORemID")

            ' A blank PORemID leaves nothing to poll for, so the call fails.
            If Trim(PORemID) = "" Then
                LogMessage("Invalid PORemID.")
                GetIssuerScripts = -1
                Exit Function
            End If

            Dim Timeout As Date
            Dim IsFinished As Boolean


            ' The 120-second window starts once the payment is accepted. It is checked only
            ' between polls, so one slow poll can run up to its own two-minute timeout past the
            ' deadline.
            Timeout = Now.AddSeconds(120)
            IsFinished = False


            ' The poll body carries only PORemID and is reused unchanged on every iteration.
            ParamList = "PORemID=" & HttpUtility.UrlEncode(PORemID)


            ' Loops until a recognised status sets IsFinished or the deadline passes.
            While (Date.Compare(Timeout, Now) > 0 And Not IsFinished)

                LogMessage("Issuer script request started.")

                ' A fresh WebRequest is created for each poll, because a WebRequest instance sends
                ' only once.
                Request = WebRequest.Create(GatewayURL & "cw_getissuerscripts.aspx")

                serverResponse = ""

                Try

                    Dim buf As Byte()
                    buf = Encoding.UTF8.GetBytes(ParamList)

                    Request.Timeout = 120000

                    Request.Method = "POST"
                    Request.ContentType = "application/x-www-form-urlencoded"
                    Request.ContentLength = buf.Length

                    Using stream As Stream = Request.GetRequestStream()

                        LogMessage("Writing to network stream.")

                        stream.Write(buf, 0, buf.Length)
                        stream.Close()
                    End Using

                    Using response As WebResponse = Request.GetResponse()

                        Using rstream As Stream = response.GetResponseStream()


                            Using sr As StreamReader = New StreamReader(rstream)

                                LogMessage("Reading server response.")

                                serverResponse = sr.ReadToEnd()
                                sr.Close()
                            End Using

                            rstream.Close()
                        End Using

                        response.Close()
                    End Using

                Finally
                    Request = Nothing
                End Try


                ' An empty poll answer aborts the call at once instead of retrying.
                If String.IsNullOrEmpty(serverResponse) Then
                    LogMessage("Empty server response.")
                    GetIssuerScripts = -1
                    Exit Function
                End If

                LogMessage("Parsing server response.")

                Dim dic As Dictionary(Of String, Object) = _
                    JSRes.Deserialize(Of Dictionary(Of String, Object))(serverResponse)

                LogMessage("Payment status : " & dic("status") & ".")

                ' Status strings are matched exactly, including spaces and case. Any other status
                ' counts as still in progress.
                Select Case dic("status")

                    ' Terminal outcomes copy the status to OrderStatus as is and return no issuer
                    ' data.
                    Case "88 - Transferred", "66 - Failed", "Processing Reversal"

                        OrderStatus = dic("status")

                        If dic.ContainsKey("message") Then
                            OrderMessage = dic("message")
                        End If

                        IsFinished = True

                    ' Issuer data arrives as pairs like "AuthCode=..&71=..&72=..&91=..", and only
                    ' those four names are kept. OrderStatus is taken from actualStatus, because
                    ' status here only reports that scripts are pending.
                    Case "Pending Issuer Scripts"

                        Dim IssuerScripts As String
                        IssuerScripts = dic("IssuerScripts")

                        Dim Scripts() As String
                        Scripts = Split(IssuerScripts, "&")

                        Dim Param() As String
                        Dim I As Integer

                        For I = 0 To UBound(Scripts)
                            Param = Split(Scripts(I), "=")

                            Select Case Param(0)
                                Case "AuthCode"
                                    AuthCode = Param(1)
                                Case "71"
                                    Tag71 = Param(1)
                                Case "72"
                                    Tag72 = Param(1)
                                Case "91"
                                    Tag91 = Param(1)
                            End Select
                        Next


                        OrderStatus = dic("actualStatus")

                        If dic.ContainsKey("message") Then
                            OrderMessage = dic("message")
                        End If
                        IsFinished = True

                    Case Else

                        ' Waits five seconds before the next poll while pumping the message loop
                        ' with Application.DoEvents. This keeps a Windows Forms host responsive,
                        ' but it also lets UI events run inside this call.
                        Dim EndWait As Date
                        EndWait = Now.AddSeconds(5)

                        While Date.Compare(Now, EndWait) < 0
                            Application.DoEvents()
                        End While


                End Select

            End While

            LogMessage("Payment request completed.")

            ' Leaving the loop without IsFinished means the deadline passed, which is reported as
            ' -1.
            If IsFinished Then
                GetIssuerScripts = 0
            Else
                GetIssuerScripts = -1
            End If


        Catch ex As Exception
            LogMessage(ex.Message & " " & ex.StackTrace)
            GetIssuerScripts = -1
        End Try


    End Function

    ''' <summary>
    ''' Posts DE55 for the order named by PORemID and retries every five seconds for up to 120
    ''' seconds until the reply status is "OK". It returns 0 on "OK" and -1 on timeout, an empty
    ''' response or an exception. The signature covers key, PORemID and DE55; it is built once and
    ''' reused on every attempt.
    ''' </summary>
    Public Function TCUpload(SignatureKey As String _
                            , PORemID As String _
                            , DE55 As String) As Integer


        Try

            LogMessage("TC upload started.")

            Dim Timeout As Date
            Dim IsFinished As Boolean

            Dim SignatureData As String
            Dim ParamList As String

            Timeout = Now.AddSeconds(120)
            IsFinished = False

            SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(PORemID) & ";" & Trim(DE55))

            Dim Md5gen As MD5CryptoServiceProvider
            Md5gen = New MD5CryptoServiceProvider

            Dim data() As Byte
            data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

            SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ParamList = _
                "PORemID=" & HttpUtility.UrlEncode(PORemID) & _
                "&DE55=" & HttpUtility.UrlEncode(DE55) & _
                "&Signature=" & HttpUtility.UrlEncode(SignatureData)

            ' Any non-OK status is retried. An exception from any attempt leaves the loop and
            ' returns -1 with no further try.
            While (Date.Compare(Timeout, Now) > 0 And Not IsFinished)

                Dim buf As Byte()
                buf = Encoding.UTF8.GetBytes(ParamList)

                Dim Request As WebRequest
                Request = WebRequest.Create(GatewayURL & "cw_tcupload.aspx")

                Dim serverResponse As String

                Try
                    Request.Timeout = 120000

                    Request.Method = "POST"
                    Request.ContentType = "application/x-www-form-urlencoded"
                    Request.ContentLength = buf.Length

                    Using stream As Stream = Request.GetRequestStream()
                        stream.Write(buf, 0, buf.Length)
                        stream.Close()
                    End Using

                    Using response As WebResponse = Request.GetResponse()

                        Using rstream As Stream = response.GetResponseStream()

                            Using sr As StreamReader = New StreamReader(rstream)
                                serverResponse = sr.ReadToEnd()
                                sr.Close()
                            End Using

                            rstream.Close()
                        End Using

                        response.Close()
                    End Using

                Finally
                    Request = Nothing
                End Try

                ' An empty reply stops retrying and fails immediately.
                If String.IsNullOrEmpty(serverResponse) Then
                    LogMessage("Empty server response.")
                    TCUpload = -1
                    Exit Function
                End If


                Dim js = New JavaScriptSerializer()
                Dim dic As Dictionary(Of String, Object) = _
                    js.Deserialize(Of Dictionary(Of String, Object))(serverResponse)

                ' Only the exact string "OK" ends the loop; this endpoint does not use the "0"
                ' convention of the others.
                If dic("status") = "OK" Then
                    IsFinished = True
                Else
                    Dim EndWait As Date
                    EndWait = Now.AddSeconds(5)

                    While Date.Compare(Now, EndWait) < 0
                        Application.DoEvents()
                    End While
                End If

            End While


            LogMessage("TC upload completed.")

            If IsFinished Then
                TCUpload = 0
            Else
                TCUpload = -1
            End If


        Catch ex As Exception
            LogMessage(ex.Message & " " & ex.StackTrace)
            TCUpload = -1
        End Try

    End Function
    ''' <summary>
    ''' Looks up a name for AID with an unsigned request and returns the response body as is. On
    ''' Error Resume Next means a failed step does not raise, and the remaining steps run on.
    ''' </summary>
    Public Function GetEMVApplicationName(AID As String) As String
        On Error Resume Next

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim ParamList As String

        ParamList = "AID=" & HttpUtility.UrlEncode(AID)

        Dim PostURL As String
        PostURL = GatewayURL & "cw_getemvapplicationname.aspx"

        Dim Request As WebRequest = WebRequest.Create(PostURL)
        Request.Timeout = 120000
        Request.Method = "POST"

        Dim buf As Byte() = Encoding.UTF8.GetBytes(ParamList)

        Request.ContentType = "application/x-www-form-urlencoded"
        Request.ContentLength = buf.Length

        Dim stream As Stream = Request.GetRequestStream()
        stream.Write(buf, 0, buf.Length)
        stream.Close()

        Dim response As WebResponse = Request.GetResponse()

        stream = response.GetResponseStream()

        Dim sr As StreamReader = New StreamReader(stream)

        Dim ServerResponse As String
        ServerResponse = sr.ReadToEnd()

        sr.Close()
        stream.Close()
        response.Close()

        Request = Nothing

        GetEMVApplicationName = ServerResponse

    End Function

    ''' <summary>
    ''' Fetches details for PORemID and returns them through the ByRef arguments. Unlike the JSON
    ''' endpoints, this response is parsed as "name=value" pairs joined by "&amp;". Errors are not
    ''' reported, because On Error Resume Next lets the call run to its end.
    ''' </summary>
    Public Sub GetTransactionDetails(SignatureKey As String _
                        , PORemID As String _
                        , ByRef TID As String _
                        , ByRef RRN As String _
                        , ByRef STAN As String _
                        , ByRef AuthIDResponse As String _
                        , ByRef MID As String _
                        , ByRef ApplId As String _
                        , ByRef ApplName As String _
                        , ByRef CardType As String _
                        , ByRef SignatureRequired As String _
                        , ByRef Status As String _
                        , ByRef Message As String)

        On Error Resume Next

        Dim SignatureData As String

        ' Clearing first makes a failed or partial response yield empty strings rather than the
        ' caller's earlier values.
        MID = ""
        TID = ""
        RRN = ""
        STAN = ""
        AuthIDResponse = ""
        CardType = ""
        ApplId = ""
        ApplName = ""
        SignatureRequired = ""
        Status = ""
        Message = ""

        ' Only key and PORemID are signed: "abc" and "p1" give "ABC;P1" before hashing.
        SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(PORemID))

        Dim Md5gen As MD5CryptoServiceProvider
        Md5gen = New MD5CryptoServiceProvider

        Dim data() As Byte
        data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

        SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim ParamList As String
            
        ParamList = _
            "PORemID=" & HttpUtility.UrlEncode(PORemID) & _
            "&Signature=" & HttpUtility.UrlEncode(SignatureData)

        Dim PostURL As String
        PostURL = GatewayURL & "cw_gettxndetails.aspx"

        Dim Request As WebRequest = WebRequest.Create(PostURL)
        Request.Timeout = 120000
        Request.Method = "POST"

        Dim buf As Byte() = Encoding.UTF8.GetBytes(ParamList)

        Request.ContentType = "application/x-www-form-urlencoded"
        Request.ContentLength = buf.Length

        Dim stream As Stream = Request.GetRequestStream()
        stream.Write(buf, 0, buf.Length)
        stream.Close()

        Dim response As WebResponse = Request.GetResponse()

        stream = response.GetResponseStream()

        Dim sr As StreamReader = New StreamReader(stream)

        Dim ServerResponse As String
        ServerResponse = sr.ReadToEnd()

        sr.Close()
        stream.Close()
        response.Close()

        Request = Nothing


        Dim KeyDetail() As String
        KeyDetail = Split(ServerResponse, "&")
        
        Dim DE() As String

        For i = 0 To UBound(KeyDetail)

            DE = Split(KeyDetail(i), "=")

            ' Only entries with exactly one "=" are used, so "TID=123" is read. A value that
            ' itself contains "=", or an entry with no "=", is skipped rather than causing an
            ' error.
            If UBound(DE) = 1 Then
                Select Case DE(0)

                    Case "MID"
                        MID = DE(1)
                    Case "TID"
                        TID = DE(1)
                    Case "RRN"
                        RRN = DE(1)
                    Case "STAN"
                        STAN = DE(1)
                    Case "CardType"
                        CardType = DE(1)
                    Case "AuthIDResponse"
                        AuthIDResponse = DE(1)
                    Case "ApplId"
                        ApplId = DE(1)
                    Case "ApplName"
                        ApplName = DE(1)
                    Case "SignatureRequired"
                        SignatureRequired = DE(1)
                    Case "Status"
                        Status = DE(1)
                    Case "Message"
                        Message = DE(1)

                End Select
            End If
        Next

    End Sub

    ''' <summary>
    ''' Asks the gateway to void an order and returns the raw response body for the caller to
    ''' interpret. If an exception is caught, it is logged and the function ends with no assigned
    ''' result, so the caller receives Nothing.
    ''' </summary>
    Public Function VoidTtransaction(CID As String, SignatureKey As String, PORemID As String, Amount As Double, Currency As String, CartID As String) As String

        Try

            LogMessage("Void request started.")

            Dim SignatureData As String

            ' Amount appears in two forms: 25 is sent as amt "25.00" but signed as "2500".
            ' Currency is signed as trimmed text.
            SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(CID) & ";" & Trim(PORemID) & ";" & Trim(CartID) & ";" & Format(Amount, "0.00").Replace(".", "") & ";" & Trim(Currency))

            Dim Md5gen As MD5CryptoServiceProvider
            Md5gen = New MD5CryptoServiceProvider

            Dim data() As Byte
            data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

            SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim ParamList As String

            ' RefundReason is fixed, so every void carries the same label.
            ParamList = "cid=" & HttpUtility.UrlEncode(CID) & "&oid=" & HttpUtility.UrlEncode(PORemID) & "&amt=" & HttpUtility.UrlEncode(Format(Amount, "0.00")) & "&cur=" & HttpUtility.UrlEncode(Currency) & "&cartid=" & HttpUtility.UrlEncode(CartID) & "&signature=" & HttpUtility.UrlEncode(SignatureData) & "&RefundReason=" & HttpUtility.UrlEncode("Void Transaction")

            Dim buf As Byte() = Encoding.UTF8.GetBytes(ParamList)

            Dim Request As WebRequest = WebRequest.Create(GatewayURL & "cw_voidtransaction.aspx")

            Dim serverResponse As String

            Try
                Request.Timeout = 120000

                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                Request.ContentLength = buf.Length

                Using stream As Stream = Request.GetRequestStream()
                    stream.Write(buf, 0, buf.Length)
                    stream.Close()
                End Using

                Using response As WebResponse = Request.GetResponse()

                    Using rstream As Stream = response.GetResponseStream()

                        Using sr As StreamReader = New StreamReader(rstream)
                            serverResponse = sr.ReadToEnd()
                            sr.Close()
                        End Using

                        rstream.Close()
                    End Using

                    response.Close()
                End Using

            Finally
                Request = Nothing
            End Try

            LogMessage("Void request completed.")

            Return serverResponse

        Catch ex As Exception
            LogMessage(ex.Message & " " & ex.StackTrace)
        End Try


    End Function

    ''' <summary>
    ''' Requests settlement for CID, signed over key and CID, and returns the raw response body. A
    ''' caught exception is logged, and the function then returns Nothing.
    ''' </summary>
    Public Function RequestSettlement(CID As String, SignatureKey As String) As String

        Try

            LogMessage("Settlement request started.")

            Dim SignatureData As String

            SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(CID))

            Dim Md5gen As MD5CryptoServiceProvider
            Md5gen = New MD5CryptoServiceProvider

            Dim data() As Byte
            data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

            SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim ParamList As String

            ParamList = "cid=" & HttpUtility.UrlEncode(CID) & "&Signature=" & HttpUtility.UrlEncode(SignatureData)

            Dim serverResponse As String

            Dim buf As Byte() = Encoding.UTF8.GetBytes(ParamList)

            Dim Request As WebRequest = WebRequest.Create(GatewayURL & "cw_requestsettlement.aspx")

            Try
                Request.Timeout = 120000

                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                Request.ContentLength = buf.Length

                Using stream As Stream = Request.GetRequestStream()
                    stream.Write(buf, 0, buf.Length)
                    stream.Close()
                End Using

                Using response As WebResponse = Request.GetResponse()
                    Using rstream As Stream = response.GetResponseStream()

                        Using sr As StreamReader = New StreamReader(rstream)
                            serverResponse = sr.ReadToEnd()
                            sr.Close()
                        End Using

                    End Using
                    response.Close()
                End Using

            Finally
                Request = Nothing
            End Try

            LogMessage("Settlement request completed.")

            Return serverResponse

        Catch ex As Exception
            LogMessage(ex.Message & " " & ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Requests transaction information of kind InfoType between two caller-formatted date strings
    ''' and returns the raw body. The dates are signed as trimmed text, so the caller's exact format
    ''' goes into the signature.
    ''' </summary>
    Public Function GetTransactionInfo(CID As String, SignatureKey As String, InfoType As String, StartDateTime As String, EndDateTime As String) As String

        Try

            LogMessage("Transaction info request started.")

            Dim SignatureData As String

            SignatureData = UCase(Trim(SignatureKey) & ";" & Trim(CID) & ";" & Trim(InfoType) & ";" & Trim(StartDateTime) & ";" & Trim(EndDateTime))

            Dim Md5gen As MD5CryptoServiceProvider
            Md5gen = New MD5CryptoServiceProvider

            Dim data() As Byte
            data = Md5gen.ComputeHash(Encoding.UTF8.GetBytes(SignatureData))

            SignatureData = LCase(BitConverter.ToString(data).Replace("-", ""))

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim ParamList As String

            ParamList = "cid=" & HttpUtility.UrlEncode(CID) & "&InfoType=" & HttpUtility.UrlEncode(InfoType) & "&StartDate=" & HttpUtility.UrlEncode(StartDateTime) & "&EndDate=" & HttpUtility.UrlEncode(EndDateTime) & "&Signature=" & HttpUtility.UrlEncode(SignatureData)

            Dim buf As Byte() = Encoding.UTF8.GetBytes(ParamList)

            Dim Request As WebRequest = WebRequest.Create(GatewayURL & "cw_gettxninfo.aspx")

            Dim serverResponse As String = ""

            Try
                Request.Timeout = 120000

                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                Request.ContentLength = buf.Length

                Using stream As Stream = Request.GetRequestStream()
                    stream.Write(buf, 0, buf.Length)
                    stream.Close()
                End Using

                Using response As WebResponse = Request.GetResponse()

                    Using rstream As Stream = response.GetResponseStream()

                        Using sr As StreamReader = New StreamReader(rstream)

                            serverResponse = sr.ReadToEnd()
                            sr.Close()

                        End Using

                        rstream.Close()
                    End Using

                    response.Close()
                End Using

            Finally
                Request = Nothing
            End Try

            LogMessage("Transaction info request completed.")

            Return serverResponse

        Catch ex As Exception
            LogMessage(ex.Message & " " & ex.StackTrace)

            ' On failure the exception message is returned in place of a body. A caller gets a
            ' string either way and can tell the two apart only by content.
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Deletes every occurrence of each comma-separated entry of DataToRemove from DE55 by plain
    ''' text replacement, with no regard for tag boundaries. For example, "AA01BB02" with "AA01,CC"
    ''' gives "BB02". An empty entry makes Replace raise an error, which On Error Resume Next skips.
    ''' </summary>
    Public Function RemoveDE55Tag(DE55 As String, DataToRemove As String) As String

        On Error Resume Next

        Dim Header() As String
        Dim i As Integer

        Header = Split(DataToRemove, ",")

        For i = 0 To UBound(Header)
            DE55 = DE55.Replace(Header(i), "")
        Next

        Return DE55
    End Function
    ''' <summary>
    ''' Hides a PAN that appears inside CardHolderName, keeping its last four characters: a 16-digit
    ''' PAN becomes 12 asterisks followed by its final four digits. A PAN shorter than 16 characters
    ''' leaves the text unchanged.
    ''' </summary>
    Public Function MaskCardHolderNamePAN(CardHolderName As String, PAN As String) As String
        On Error Resume Next

        If Len(PAN) >= 16 Then
            Return CardHolderName.Replace(PAN, StrDup(Len(PAN) - 4, "*") & Right(PAN, 4))
        Else
            Return CardHolderName
        End If
    End Function
End Class
