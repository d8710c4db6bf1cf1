' Exposes a card-reader payment library to COM clients through one class: each gk method either
' forwards to a native export of ME30S.dll or builds an HTTPS helper object for gateway work. The
' class keeps no fields, and most device getters take no arguments, so they return whatever the
' native side holds from earlier calls such as connect and consume. Card data is masked or
' withheld before it is returned. Every gk method runs under On Error Resume Next, so errors never
' reach the COM caller; a failed call usually just leaves the return value at its default.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' ComClass turns the public members into the COM interface and event source, using the three
''' identifiers below.
''' </summary>
<ComClass(ME30S.ClassId, ME30S.InterfaceId, ME30S.EventsId)> _
Public Class ME30S

    ''' <summary>
    ''' These identifiers fix the class's COM registration; changing any of them makes existing
    ''' registered clients unable to find or bind to it.
    ''' </summary>
    Public Const ClassId As String = "F1337DA6-E72E-428D-991C-088C917CD825"
    Public Const InterfaceId As String = "2C8AC3E4-7651-45A3-B847-BDEF526D3879"
    Public Const EventsId As String = "B94CC020-0998-495E-A263-C3A29260B2EE"

    ''' <summary>
    ''' Strings cross the boundary as BSTRs in both directions, and every export returns its result
    ''' or status as a BSTR string, including the ones that only perform an action.
    ''' </summary>
    Private Declare Auto Function ME30SInit Lib "ME30S.dll" (<MarshalAs(UnmanagedType.BStr)> ByVal CID As String, <MarshalAs(UnmanagedType.BStr)> ByVal SignatureKey As String) As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SDestroy Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SConnect Lib "ME30S.dll" (<MarshalAs(UnmanagedType.BStr)> ByVal DeviceName As String, ByVal ConnectionType As Integer) As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetDeviceInfo Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SConsume Lib "ME30S.dll" (ByVal nAmount As Double, <MarshalAs(UnmanagedType.BStr)> ByVal sCartID As String, <MarshalAs(UnmanagedType.BStr)> ByVal sCallbackURL As String, <MarshalAs(UnmanagedType.BStr)> ByVal sEmail As String, ByVal DoNotSubmitToGateway As Integer, ByVal TestMode As Integer) As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetPAN Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetPIN Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetTrack2 Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetIssuerAndBrand Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetCardHolderName Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetDE55 Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetDE55TC Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetPOSEntryMode Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SGetOrderDetails Lib "ME30S.dll" (ByVal valueType As Integer) As <MarshalAs(UnmanagedType.BStr)> String
    Private Declare Auto Function ME30SReset Lib "ME30S.dll" () As <MarshalAs(UnmanagedType.BStr)> String

    ''' <summary>
    ''' COM creation needs a public parameterless constructor, which this provides.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the native status string unchanged; if the call raises, the error is swallowed and
    ''' the result stays Nothing.
    ''' </summary>
    Public Function gkInit(<MarshalAs(UnmanagedType.BStr)> ByVal CID As String, <MarshalAs(UnmanagedType.BStr)> ByVal SignatureKey As String) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkInit = ME30SInit(CID, SignatureKey)
    End Function

    Function gkDestroy() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkDestroy = ME30SDestroy()
    End Function

    Function gkConnect(<MarshalAs(UnmanagedType.BStr)> ByVal DeviceName As String, ByVal ConnectionType As Integer) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkConnect = ME30SConnect(DeviceName, ConnectionType)
    End Function

    Function gkGetDeviceInfo() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkGetDeviceInfo = ME30SGetDeviceInfo()
    End Function

    ''' <summary>
    ''' The two integer flags are passed straight through, so the caller decides whether the sale is
    ''' submitted to the gateway and whether test mode is used.
    ''' </summary>
    Public Function gkConsume(ByVal nAmount As Double, <MarshalAs(UnmanagedType.BStr)> ByVal sCartID As String, <MarshalAs(UnmanagedType.BStr)> ByVal sCallbackURL As String, <MarshalAs(UnmanagedType.BStr)> ByVal sEmail As String, ByVal iDoNotSubmitToGateway As Integer, ByVal iTestMode As Integer) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkConsume = ME30SConsume(nAmount, sCartID, sCallbackURL, sEmail, iDoNotSubmitToGateway, iTestMode)
    End Function

    Function gkGetPAN() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        Dim Result As String
        Result = ME30SGetPAN()
        ' Keeps only the last four characters, e.g. a 16-digit PAN becomes 12 asterisks followed
        ' by its last four digits.
        Result = StrDup(Len(Result) - 4, "*") + Right(Result, 4)
        gkGetPAN = Result
    End Function

    Function gkGetPIN() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        ' The native value is read but discarded, so callers always receive an empty string here;
        ' gkGetTrack2, gkGetDE55 and gkGetDE55TC follow the same pattern.
        ME30SGetPIN()
        gkGetPIN = ""
    End Function

    Function gkGetTrack2() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        ME30SGetTrack2()
        gkGetTrack2 = ""
    End Function

    Function gkGetIssuerAndBrand() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkGetIssuerAndBrand = ME30SGetIssuerAndBrand()
    End Function

    Function gkGetCardHolderName() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next

        Dim CardHolderName As String
        Dim PAN As String
        Dim arrCardHolderName() As String

        CardHolderName = ME30SGetCardHolderName()
        ' The raw PAN is fetched only to test the name; it is never returned.
        PAN = ME30SGetPAN()

        ' If the name contains the PAN, it is treated as raw track data.
        If PAN <> "" And InStr(1, CardHolderName, PAN, vbTextCompare) > 0 Then
            ' Track-style data has three caret-separated fields, e.g. "B4111...^HOLDER/CARD
            ' ^2512..." splits into three parts, and index 1 gives "HOLDER/CARD"; any other field
            ' count yields an empty name.
            arrCardHolderName = Split(CardHolderName, "^")
            If UBound(arrCardHolderName) = 2 Then
                CardHolderName = Trim(arrCardHolderName(1))
            Else
                CardHolderName = ""
            End If
        End If

        gkGetCardHolderName = Trim(CardHolderName)

    End Function

    Function gkGetDE55() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        ME30SGetDE55()
        gkGetDE55 = ""
    End Function

    Function gkGetDE55TC() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        ME30SGetDE55TC()
        gkGetDE55TC = ""
    End Function

    Function gkGetPOSEntryMode() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        ' Only the three listed native codes map to a label; any other code, including an empty
        ' one, returns an empty string.
        Select Case ME30SGetPOSEntryMode()
            Case "121"
                gkGetPOSEntryMode = "Magnetic Stripe"
            Case "151"
                gkGetPOSEntryMode = "Contact Chip"
            Case "171"
                gkGetPOSEntryMode = "Contactless"
            Case Else
                gkGetPOSEntryMode = ""
        End Select
    End Function

    Function gkReset() As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        gkReset = ME30SReset()
    End Function

    ''' <summary>
    ''' Status and Message are filled from the device only when OrderNumber is blank; AuthCode is
    ''' always replaced by AuthIDResponse afterwards, unless the lookup fails.
    ''' </summary>
    Sub gkGetOrderDetails(<MarshalAs(UnmanagedType.BStr)> ByVal SignatureKey As String, <MarshalAs(UnmanagedType.BStr)> ByRef OrderNumber As String, <MarshalAs(UnmanagedType.BStr)> ByRef Status As String, <MarshalAs(UnmanagedType.BStr)> ByRef AuthCode As String, <MarshalAs(UnmanagedType.BStr)> ByRef TID As String, <MarshalAs(UnmanagedType.BStr)> ByRef RRN As String, <MarshalAs(UnmanagedType.BStr)> ByRef STAN As String, <MarshalAs(UnmanagedType.BStr)> ByRef AuthIDResponse As String, <MarshalAs(UnmanagedType.BStr)> ByRef MID As String, <MarshalAs(UnmanagedType.BStr)> ByRef ApplId As String, <MarshalAs(UnmanagedType.BStr)> ByRef ApplName As String, <MarshalAs(UnmanagedType.BStr)> ByRef CardType As String, <MarshalAs(UnmanagedType.BStr)> ByRef SignatureRequired As String, <MarshalAs(UnmanagedType.BStr)> ByRef Message As String)
        On Error Resume Next

        ' A caller that supplies an order number skips the device reads, so its own Status and
        ' Message go to the gateway lookup.
        If Trim(OrderNumber) = "" Then
            ' The integer selects which order field the native side returns: 0 order number, 1
            ' status, 2 auth code, 3 message.
            OrderNumber = ME30SGetOrderDetails(0)
            Status = ME30SGetOrderDetails(1)
            AuthCode = ME30SGetOrderDetails(2)
            Message = ME30SGetOrderDetails(3)
        End If

        Dim oHTTPS As New BrivenixUtil.HTTPS
        ' Status and Message are passed ByRef again, so the gateway lookup gets the device values
        ' and may replace them. AuthCode is then overwritten by AuthIDResponse, unless the lookup
        ' fails: then Message tells why.
        oHTTPS.GetTransactionDetails(SignatureKey, OrderNumber, TID, RRN, STAN, AuthIDResponse, MID, ApplId, ApplName, CardType, SignatureRequired, Status, Message)
        ' Under Resume Next a raised error only sets Err, so this check is the one place a gateway
        ' failure becomes visible, through Message.
        If Err.Number <> 0 Then
            Message = Err.Description
            Exit Sub
        End If

        'Customize
        AuthCode = AuthIDResponse

    End Sub

    Function gkGetEMVApplicationName(<MarshalAs(UnmanagedType.BStr)> ByVal AID As String) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        Dim oHTTPS As New BrivenixUtil.HTTPS
        ' vbProperCase capitalises each word, e.g. "VISA CREDIT" becomes "Visa Credit".
        gkGetEMVApplicationName = StrConv(oHTTPS.GetEMVApplicationName(AID), vbProperCase)
    End Function

    Function gkVoidTransaction(<MarshalAs(UnmanagedType.BStr)> ByVal CID As String, <MarshalAs(UnmanagedType.BStr)> ByVal SignatureKey As String, <MarshalAs(UnmanagedType.BStr)> ByVal PORemID As String, ByVal Amount As Double, <MarshalAs(UnmanagedType.BStr)> ByVal CartID As String) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        Dim oHTTPS As New BrivenixUtil.HTTPS
        ' The currency code is fixed here rather than taken from the caller, so every void is sent
        ' in that currency.
        gkVoidTransaction = oHTTPS.VoidTtransaction(CID, SignatureKey, PORemID, Amount, "MYR", CartID)
    End Function

    Function gkRequestSettlement(<MarshalAs(UnmanagedType.BStr)> ByVal CID As String, <MarshalAs(UnmanagedType.BStr)> ByVal SignatureKey As String) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        Dim oHTTPS As New BrivenixUtil.HTTPS
        gkRequestSettlement = oHTTPS.RequestSettlement(CID, SignatureKey)
    End Function

    Function gkGetTransactionInfo(<MarshalAs(UnmanagedType.BStr)> ByVal CID As String, <MarshalAs(UnmanagedType.BStr)> ByVal SignatureKey As String, <MarshalAs(UnmanagedType.BStr)> ByVal InfoType As String, <MarshalAs(UnmanagedType.BStr)> ByVal StartDateTime As String, <MarshalAs(UnmanagedType.BStr)> ByVal EndDateTime As String) As <MarshalAs(UnmanagedType.BStr)> String
        On Error Resume Next
        Dim oHTTPS As New BrivenixUtil.HTTPS
        ' InfoType and the start and end strings go to the helper unparsed, so their format is
        ' whatever the helper accepts.
        gkGetTransactionInfo = oHTTPS.GetTransactionInfo(CID, SignatureKey, InfoType, StartDateTime, EndDateTime)
    End Function

End Class
