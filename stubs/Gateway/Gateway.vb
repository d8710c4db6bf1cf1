''' <summary>A stand-in for the payment gateway, which cannot be reached from here: keeps in memory what it is told.</summary>
Public Module Gateway

    Private Class Sale
        Public Form As NameValueCollection, Status As String, Time As Date
    End Class

    Private ReadOnly Sales As New List(Of Sale)
    Private ReadOnly ApplicationNames As New Dictionary(Of String, String) From {{"A0000000031010", "VISA CREDIT"}}

    Sub Main(ByVal Args() As String)
        Start(Args(0), Args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal Prefix As String, ByVal SignatureKey As String)
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Call New Threading.Thread(Sub() Serve(Listener, SignatureKey)) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve(ByVal Listener As HttpListener, ByVal SignatureKey As String)
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Form As NameValueCollection = HttpUtility.ParseQueryString(New IO.StreamReader(Context.Request.InputStream).ReadToEnd())
            Dim Answer As Byte() = Encoding.UTF8.GetBytes(Reply(Context.Request.Url.Segments.Last(), Form, SignatureKey))
            Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
            Context.Response.Close()
        Loop
    End Sub

    Private Function Reply(ByVal Member As String, ByVal Form As NameValueCollection, ByVal SignatureKey As String) As String
        Dim Signed As String = SignatureKey & String.Concat(From Name In Form.AllKeys Where Name <> "Signature" Select Form(Name))
        If Member <> "Sale" AndAlso Member <> "GetEMVApplicationName" AndAlso Form("Signature") <> BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Signed))).Replace("-", "").ToLower() Then
            Return "Status=Refused" & vbLf & "Message=Signature does not match"
        End If
        Dim OfCID As List(Of Sale) = Sales.FindAll(Function(S) S.Form("CID") = Form("CID"))
        Select Case Member
            Case "Sale"
                Sales.Add(New Sale With {.Form = Form, .Status = "Approved", .Time = Now})
                Return "Status=Recorded"
            Case "GetTransactionDetails"
                Dim Found As Sale = Sales.Find(Function(S) S.Form("OrderNumber") = Form("OrderNumber"))
                If Found Is Nothing Then Return "Status=Not Found" & vbLf & "Message=Unknown order"
                Dim F As NameValueCollection = Found.Form, STAN As String = (Sales.IndexOf(Found) + 1).ToString("000000")
                Return String.Join(vbLf, "TID=T" & F("CID"), "RRN=" & Found.Time.ToString("yyMMdd") & STAN, "STAN=" & STAN, "AuthIDResponse=" & F("AuthCode"), "MID=M" & F("CID"), "ApplId=" & F("ApplId"),
                                   "ApplName=" & Reply("GetEMVApplicationName", New NameValueCollection From {{"AID", F("ApplId")}}, SignatureKey), "CardType=" & F("CardType"), "SignatureRequired=" & If(F("POSEntryMode") = "121", "Y", "N"), "Status=" & Found.Status, "Message=Transaction " & Found.Status)
            Case "GetEMVApplicationName"
                Dim Name As String = ""
                ApplicationNames.TryGetValue(UCase(Form("AID")), Name)
                Return Name
            Case "VoidTtransaction"
                Dim Found As Sale = OfCID.Find(Function(S) S.Form("OrderNumber") = Form("PORemID") AndAlso S.Form("Amount") = Form("Amount") AndAlso S.Status = "Approved")
                If Found Is Nothing OrElse Form("Currency") <> "MYR" Then Return "Status=Refused" & vbLf & "Message=No such sale"
                Found.Status = "Voided"
                Return "Status=Voided" & vbLf & "Message=Order " & Form("PORemID") & " voided"
            Case "RequestSettlement"
                Dim Settled As List(Of Sale) = OfCID.FindAll(Function(S) S.Status = "Approved")
                Settled.ForEach(Sub(S) S.Status = "Settled")
                Return "Status=Settled" & vbLf & "Count=" & Settled.Count & vbLf & "Total=" & Settled.Sum(Function(S) Val(S.Form("Amount"))).ToString("0.00", CultureInfo.InvariantCulture)
            Case "GetTransactionInfo"
                Return String.Join(vbLf, From S In OfCID Where S.Status = Form("InfoType") AndAlso S.Time >= CDate(Form("StartDateTime")) AndAlso S.Time <= CDate(Form("EndDateTime"))
                                         Select String.Join(" ", S.Form("OrderNumber"), S.Form("Amount"), S.Form("AuthCode"), S.Time.ToString("yyyy-MM-dd HH:mm:ss")))
        End Select
        Return "Status=Refused" & vbLf & "Message=Unknown call " & Member
    End Function

End Module
