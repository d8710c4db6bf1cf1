''' <summary>A point-of-sale program's part. Usage: Example CID SIGNATUREKEY AMOUNT CARTID [AMOUNT CARTID ...]</summary>
Module Example

    Sub Main(ByVal Args() As String)
        ' Args(0) and Args(1) are required, so fewer than two arguments fails here; FirstOrder
        ' stays Nothing until the first sale's details are read.
        Dim CID As String = Args(0), SignatureKey As String = Args(1), FirstOrder As String = Nothing
        ' CreateObject binds to the registered class by its ProgID at run time, so every call on
        ' Terminal below is late-bound and resolved by name.
        Dim Terminal As Object = CreateObject("SylaZa.ME30S")
        Console.WriteLine("gkInit: " & Terminal.gkInit(CID, SignatureKey))
        Console.WriteLine("gkConnect: " & Terminal.gkConnect("ME30S", 1))
        Console.WriteLine("gkGetDeviceInfo: " & Terminal.gkGetDeviceInfo())
        ' Arguments after the first two are read as AMOUNT/CARTID pairs: with "C K 5 A 7.25 B"
        ' (length 6), i takes 2 and 4. A trailing unpaired argument is skipped, and with no pairs
        ' the loop does not run.
        For i As Integer = 2 To Args.Length - 2 Step 2
            ' CDbl parses the amount with the current culture.
            Console.WriteLine("gkConsume: " & Terminal.gkConsume(CDbl(Args(i)), Args(i + 1), "", "", 0, 0))
            For Each Job As String In {"gkGetPAN", "gkGetCardHolderName", "gkGetIssuerAndBrand", "gkGetPOSEntryMode", "gkGetPIN", "gkGetTrack2", "gkGetDE55", "gkGetDE55TC"}
                ' CallByName invokes each getter by its name, reading the card data left by the
                ' gkConsume call just above.
                Console.WriteLine(Job & ": " & CallByName(Terminal, Job, CallType.Method))
            Next
            ' OrderNumber, Status, AuthCode, TID, RRN, STAN, AuthIDResponse, MID, ApplId, ApplName, CardType, SignatureRequired, Message
            Dim D() As String = {"", "", "", "", "", "", "", "", "", "", "", "", ""}
            ' D is filled in the order listed above, so D(0) is the order number and D(8) the
            ' ApplId that is passed on as the AID.
            Terminal.gkGetOrderDetails(SignatureKey, D(0), D(1), D(2), D(3), D(4), D(5), D(6), D(7), D(8), D(9), D(10), D(11), D(12))
            Console.WriteLine("gkGetOrderDetails: " & String.Join(" | ", D))
            Console.WriteLine("gkGetEMVApplicationName: " & Terminal.gkGetEMVApplicationName(D(8)))
            ' Only the first sale's order number is kept, for the void below.
            If FirstOrder Is Nothing Then FirstOrder = D(0)
        Next
        ' The void reuses the first pair's amount and cart, Args(2) and Args(3), so at least one
        ' pair must have been given.
        Console.WriteLine("gkVoidTransaction: " & Terminal.gkVoidTransaction(CID, SignatureKey, FirstOrder, CDbl(Args(2)), Args(3)))
        ' The window is today's local date, from 00:00:00 to 23:59:59, and only Approved sales are
        ' asked for.
        Console.WriteLine("gkGetTransactionInfo: " & Terminal.gkGetTransactionInfo(CID, SignatureKey, "Approved", Today.ToString("yyyy-MM-dd 00:00:00"), Today.ToString("yyyy-MM-dd 23:59:59")))
        Console.WriteLine("gkRequestSettlement: " & Terminal.gkRequestSettlement(CID, SignatureKey))
        Console.WriteLine("gkReset: " & Terminal.gkReset())
        Console.WriteLine("gkDestroy: " & Terminal.gkDestroy())
    End Sub

End Module
