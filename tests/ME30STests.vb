Imports Xunit

Public Class ME30STests

    ''' <summary>
    ''' The in-memory gateway listens here, and the shared constructor points GATEWAY_URL at the
    ''' same prefix.
    ''' </summary>
    Private Const Prefix As String = "http://127.0.0.1:8086/"
    ''' <summary>
    ''' ME30S reads this pipe-separated card through ME30S_CARD. The tests below show what its
    ''' fields turn into: a masked PAN, the holder name, the entry mode, the brand and the ApplId.
    ''' </summary>
    Private Const Chip As String = "4111111111111111|JANE DOE|151|VISA|A0000000031010|Credit"

    ''' <summary>
    ''' A shared constructor runs once, before the first test, so every test talks to one gateway
    ''' whose sales persist. Tests that count sales therefore use their own CID, such as VOID or
    ''' SETTLE.
    ''' </summary>
    Shared Sub New()
        Gateway.Gateway.Start(Prefix, "KEY")
        Environment.SetEnvironmentVariable("GATEWAY_URL", Prefix)
    End Sub

    Private Shared Function Sale(ByVal Card As String, Optional ByVal CID As String = "CID", Optional ByVal Amount As Double = 5) As ME30S
        ' The card is taken from a process-wide variable, so it has to be set before each ME30S is
        ' built.
        Environment.SetEnvironmentVariable("ME30S_CARD", Card)
        Dim Terminal As New ME30S
        Terminal.gkInit(CID, "KEY")
        Assert.Equal("Approved", Terminal.gkConsume(Amount, "CART", "", "", 0, 1))
        Return Terminal
    End Function

    Private Shared Function Details(ByVal Terminal As ME30S, Optional ByVal OrderNumber As String = "") As String()
        ' D(0) is passed in as the order number to look up; left empty, the terminal's own order
        ' is used, as the \d{16} in later assertions shows.
        Dim D() As String = {OrderNumber, "", "", "", "", "", "", "", "", "", "", "", ""}
        Terminal.gkGetOrderDetails("KEY", D(0), D(1), D(2), D(3), D(4), D(5), D(6), D(7), D(8), D(9), D(10), D(11), D(12))
        Return D
    End Function

    <Fact>
    Public Sub SessionReportsTheDevice()
        Dim Terminal As New ME30S
        ' After gkDestroy, the device info falls back to an empty device name and connection type
        ' 0.
        Assert.Equal("Initialized Connected Device=ME30S-1 ConnectionType=2 Destroyed Device= ConnectionType=0", String.Join(" ", Terminal.gkInit("CID", "KEY"), Terminal.gkConnect("ME30S-1", 2), Terminal.gkGetDeviceInfo(), Terminal.gkDestroy(), Terminal.gkGetDeviceInfo()))
    End Sub

    <Fact>
    Public Sub ChipSaleGivesWhatAReceiptNeeds()
        Dim Terminal As ME30S = Sale(Chip)
        Assert.Equal("************1111 JANE DOE Contact Chip VISA", String.Join(" ", Terminal.gkGetPAN(), Terminal.gkGetCardHolderName(), Terminal.gkGetPOSEntryMode(), Terminal.gkGetIssuerAndBrand()))
        ' A chip sale here leaves the PIN, Track2 and both DE55 getters empty.
        Assert.Equal("", Terminal.gkGetPIN() & Terminal.gkGetTrack2() & Terminal.gkGetDE55() & Terminal.gkGetDE55TC())
        ' After gkReset, gkGetIssuerAndBrand returns an empty string, so only "Reset" remains.
        Assert.Equal("Reset", Terminal.gkReset() & Terminal.gkGetIssuerAndBrand())
    End Sub

    <Fact>
    Public Sub MagneticStripeNameIsReadFromTrackText()
        ' The name comes from between the '^' marks of the track text, and entry mode 121 reads as
        ' Magnetic Stripe.
        Dim Terminal As ME30S = Sale("4111111111111111|B4111111111111111^DOE/JOHN^2512|121|VISA||")
        Assert.Equal("DOE/JOHN Magnetic Stripe", Terminal.gkGetCardHolderName() & " " & Terminal.gkGetPOSEntryMode())
    End Sub

    <Fact>
    Public Sub OddCardDataGivesNoMaskNameOrEntryMode()
        ' A 3-digit PAN is left unmasked, a track with a single '^' gives no name, and an unknown
        ' entry mode gives an empty string.
        Dim Terminal As ME30S = Sale("123|B123^DOE/JOHN|999|VISA||")
        Assert.Equal("123", Terminal.gkGetPAN() & Terminal.gkGetCardHolderName() & Terminal.gkGetPOSEntryMode())
    End Sub

    <Fact>
    Public Sub SaleWithoutCardFailsAndIsUnknownToTheGateway()
        Environment.SetEnvironmentVariable("ME30S_CARD", Nothing)
        Dim Terminal As New ME30S
        Dim Consumed As String = Terminal.gkConsume(5, "CART", "", "", 0, 1), D() As String = Details(Terminal)
        ' The order number is still 16 digits even though the sale failed. The doubled space is
        ' the empty AuthCode in D(2).
        Assert.Matches("^Failed \d{16} Not Found  Unknown order$", String.Join(" ", Consumed, D(0), D(1), D(2), D(12)))
    End Sub

    <Fact>
    Public Sub OrderDetailsComeFromTheTerminalThenTheGateway()
        Dim Terminal As ME30S = Sale(Chip)
        ' \1 requires the AuthCode in D(2) to equal the AuthIDResponse in D(6). The 12-digit RRN
        ' is the gateway's yyMMdd date followed by the same 6-digit STAN.
        Assert.Matches("^\d{16} Approved (\d{6}) TCID \d{12} \d{6} \1 MCID A0000000031010 VISA CREDIT Credit N Transaction Approved$", String.Join(" ", Details(Terminal)))
        Dim Given() As String = Details(Terminal, "1")
        Assert.Equal("1 Not Found Unknown order", String.Join(" ", Given(0), Given(1), Given(12)))
        ' Nothing listens on port 1. The URL is restored before the assertion so that a failing
        ' assertion does not leave later tests pointing at it.
        Environment.SetEnvironmentVariable("GATEWAY_URL", "http://127.0.0.1:1/")
        Dim Offline() As String = Details(Terminal)
        Environment.SetEnvironmentVariable("GATEWAY_URL", Prefix)
        ' Status and AuthCode still come from the terminal, while the connection error is reported
        ' in the Message field.
        Assert.Matches("^Approved \d{6} Error: ConnectFailure", String.Join(" ", Offline(1), Offline(2), Offline(12)))
    End Sub

    <Fact>
    Public Sub EMVApplicationNameIsProperCased()
        ' The gateway stores "VISA CREDIT"; ME30S returns it proper-cased.
        Assert.Equal("Visa Credit", New ME30S().gkGetEMVApplicationName("A0000000031010"))
    End Sub

    <Fact>
    Public Sub VoidTransactionVoidsTheSaleInMYR()
        Dim Order As String = Details(Sale(Chip, "VOID", 12.3))(0)
        ' gkVoidTransaction takes no currency, yet the gateway refuses anything but MYR, so this
        ' passes only if ME30S sends MYR. The amount string must also match the one recorded at
        ' sale.
        Assert.Equal("Status=Voided" & vbLf & "Message=Order " & Order & " voided", New ME30S().gkVoidTransaction("VOID", "KEY", Order, 12.3, "CART"))
    End Sub

    <Fact>
    Public Sub SettlementAndTransactionInfoTakeTheSalesLeft()
        Dim Terminal As New ME30S
        ' The first 5.00 sale is voided, so only the 7.25 sale remains Approved.
        Terminal.gkVoidTransaction("SETTLE", "KEY", Details(Sale(Chip, "SETTLE"))(0), 5, "CART")
        Dim Order As String = Details(Sale(Chip, "SETTLE", 7.25))(0), Day As String = Now.ToString("yyyy-MM-dd ")
        Assert.Matches("^" & Order & " 7.25 \d{6} " & Day & "[0-9:]{8}$", Terminal.gkGetTransactionInfo("SETTLE", "KEY", "Approved", Day & "00:00:00", Day & "23:59:59"))
        ' Settlement runs last because it turns Approved sales into Settled, and they would then
        ' no longer match the Approved filter in gkGetTransactionInfo.
        Assert.Equal("Status=Settled" & vbLf & "Count=1" & vbLf & "Total=7.25", Terminal.gkRequestSettlement("SETTLE", "KEY"))
    End Sub

End Class
