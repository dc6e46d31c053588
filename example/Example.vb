' A point-of-sale program's part in one card sale: it creates the library as a COM caller does
' and walks the sale from the terminal's keys to settlement, printing each call's result.
Module Example

    Sub Main(Args() As String)
        ' With fewer than four arguments the program exits with code 1 before any library object
        ' is created.
        If Args.Length < 4 Then
            Console.WriteLine("Usage: Example.exe <CID> <SignatureKey> <Amount> <CardNumber>")
            Environment.Exit(1)
        End If

        Dim CID = Args(0), SignatureKey = Args(1), Amount = Args(2), PAN = Args(3)
        ' The object is late-bound by its ProgID, so each member is looked up at run time and out
        ' values come back in the variables passed.
        Dim Library As Object = CreateObject("NorsaRia.HTTPS")

        Dim MainKey = "", MainKeyCheck = "", PinKey = "", PinKeyCheck = "", TrackKey = "", TrackKeyCheck = "", MacKey = "", MacKeyCheck = ""
        ' Only the four check values are printed; the keys themselves stay in their variables.
        Console.WriteLine("GetKeys: " & Library.GetKeys(0, CID, SignatureKey, MainKey, MainKeyCheck, PinKey, PinKeyCheck, TrackKey, TrackKeyCheck, MacKey, MacKeyCheck) &
                          " MAINKEY_CHECKVALUE=" & MainKeyCheck & " PINKEY_CHECKVALUE=" & PinKeyCheck & " DATAKEY_CHECKVALUE=" & TrackKeyCheck & " MACKEY_CHECKVALUE=" & MacKeyCheck)

        ' Only the first digit decides, so any card number not beginning with 5 takes the second
        ' AID.
        Dim AID = If(PAN.StartsWith("5"), "A0000000041010", "A0000000031010")
        Console.WriteLine("GetEMVApplicationName(" & AID & "): " & Library.GetEMVApplicationName(AID))

        ' A small DE55: the AID (4F), the card number (5A, padded with F) and a TC (9F27 40).
        Dim PANTag = "5A" & ((PAN.Length + 1) \ 2).ToString("X2") & PAN & If(PAN.Length Mod 2 = 1, "F", "")
        ' 4F07 announces a 7-byte AID (14 hex digits), and 9F270140 is a one-byte 9F27 of 40. For
        ' example, a 16-digit PAN gives 5A08 and the digits, and a 15-digit one gives 5A08, the
        ' digits and F.
        Dim DE55 = "4F07" & AID & PANTag & "9F270140"
        ' The cart ID has one-second resolution, so two runs within the same second reuse it.
        Dim CartID = "POS" & Format(Now, "yyyyMMddHHmmss")

        Dim PORemID = "", AuthCode = "", Tag71 = "", Tag72 = "", Tag91 = "", OrderStatus = "", OrderMessage = ""
        ' PORemID, filled here, is the key that every later call uses to find this sale.
        Console.WriteLine("GetIssuerScripts: " & Library.GetIssuerScripts(CID, CartID, "", SignatureKey, "MPOS", PAN, "", Amount, PAN & "=28122011234", "051", DE55, "", "",
                                                                           PORemID, AuthCode, Tag71, Tag72, Tag91, OrderStatus, OrderMessage) &
                          " PORemID=" & PORemID & " AuthCode=" & AuthCode & " Tag91=" & Tag91 & " OrderStatus=" & OrderStatus & " OrderMessage=" & OrderMessage)

        Console.WriteLine("TCUpload: " & Library.TCUpload(SignatureKey, PORemID, DE55))

        Dim TID = "", RRN = "", STAN = "", AuthIDResponse = "", MID = "", ApplId = "", ApplName = "", CardType = "", SignatureRequired = "", Status = "", Message = ""
        Library.GetTransactionDetails(SignatureKey, PORemID, TID, RRN, STAN, AuthIDResponse, MID, ApplId, ApplName, CardType, SignatureRequired, Status, Message)
        Console.WriteLine("GetTransactionDetails: MID=" & MID & " TID=" & TID & " RRN=" & RRN & " STAN=" & STAN & " AuthIDResponse=" & AuthIDResponse & " CardType=" & CardType &
                          " ApplId=" & ApplId & " ApplName=" & ApplName & " SignatureRequired=" & SignatureRequired & " Status=" & Status & " Message=" & Message)

        Console.WriteLine("MaskCardHolderNamePAN: " & Library.MaskCardHolderNamePAN("CARDHOLDER/" & PAN, PAN))
        ' PANTag holds the whole 5A element (tag, length and value) as built above.
        Console.WriteLine("RemoveDE55Tag(" & DE55 & ", " & PANTag & "): " & Library.RemoveDE55Tag(DE55, PANTag))
        ' The window spans today, from midnight to the last second of the day.
        Console.WriteLine("GetTransactionInfo: " & Library.GetTransactionInfo(CID, SignatureKey, "SALE", Format(Today, "yyyy-MM-dd 00:00:00"), Format(Today, "yyyy-MM-dd 23:59:59")))
        ' CDbl reads Amount in the current culture, so its decimal separator must match that
        ' culture's.
        Console.WriteLine("VoidTtransaction: " & Library.VoidTtransaction(CID, SignatureKey, PORemID, CDbl(Amount), "MYR", CartID))
        Console.WriteLine("RequestSettlement: " & Library.RequestSettlement(CID, SignatureKey))
    End Sub

End Module
