Namespace BrivenixUtil

    ''' <summary>The payment gateway's client: each call POSTs a form to GATEWAY_URL followed by its name.</summary>
    Public Class HTTPS

        ''' <summary>Reads Name=Value lines into those arguments; one not named keeps its value.</summary>
        Public Sub GetTransactionDetails(ByVal SignatureKey As String, ByVal OrderNumber As String, ByRef TID As String, ByRef RRN As String, ByRef STAN As String, ByRef AuthIDResponse As String, ByRef MID As String, ByRef ApplId As String, ByRef ApplName As String, ByRef CardType As String, ByRef SignatureRequired As String, ByRef Status As String, ByRef Message As String)
            ' The reply is split on LF only, so each line is expected to read Name=Value.
            For Each Line As String In Split(Post("GetTransactionDetails", SignatureKey, "OrderNumber", OrderNumber), vbLf)
                ' The value is everything after the first '=', so values may themselves contain
                ' '='. A line with no '=' gives its whole text as the value, but that text matches
                ' no name below.
                Dim Value As String = Line.Substring(Line.IndexOf("="c) + 1)
                ' Names are matched case-sensitively. Unknown names are ignored, and a repeated
                ' name leaves its last value.
                Select Case Split(Line, "=")(0)
                    Case "TID" : TID = Value
                    Case "RRN" : RRN = Value
                    Case "STAN" : STAN = Value
                    Case "AuthIDResponse" : AuthIDResponse = Value
                    Case "MID" : MID = Value
                    Case "ApplId" : ApplId = Value
                    Case "ApplName" : ApplName = Value
                    Case "CardType" : CardType = Value
                    Case "SignatureRequired" : SignatureRequired = Value
                    Case "Status" : Status = Value
                    Case "Message" : Message = Value
                End Select
            Next
        End Sub

        Public Function GetEMVApplicationName(ByVal AID As String) As String
            ' Passing Nothing as the key means Post adds no Signature field to this request.
            Return Post("GetEMVApplicationName", Nothing, "AID", AID)
        End Function

        Public Function VoidTtransaction(ByVal CID As String, ByVal SignatureKey As String, ByVal PORemID As String, ByVal Amount As Double, ByVal Currency As String, ByVal CartID As String) As String
            ' The amount is formatted with two decimals and the invariant culture, so 12.3 is sent
            ' as "12.30". The pair order here is also the order in which the signature
            ' concatenates the values.
            Return Post("VoidTtransaction", SignatureKey, "CID", CID, "PORemID", PORemID, "Amount", Amount.ToString("0.00", CultureInfo.InvariantCulture), "Currency", Currency, "CartID", CartID)
        End Function

        Public Function RequestSettlement(ByVal CID As String, ByVal SignatureKey As String) As String
            Return Post("RequestSettlement", SignatureKey, "CID", CID)
        End Function

        Public Function GetTransactionInfo(ByVal CID As String, ByVal SignatureKey As String, ByVal InfoType As String, ByVal StartDateTime As String, ByVal EndDateTime As String) As String
            Return Post("GetTransactionInfo", SignatureKey, "CID", CID, "InfoType", InfoType, "StartDateTime", StartDateTime, "EndDateTime", EndDateTime)
        End Function

        ''' <summary>Signature: the hex SHA-256 of SignatureKey and the values. The key is not sent.</summary>
        Private Function Post(ByVal Member As String, ByVal SignatureKey As String, ByVal ParamArray NamesAndValues() As String) As String
            Dim Form As New NameValueCollection
            ' The signed text is the key followed by the values alone, in argument order. For
            ' RequestSettlement("C1", "K") it is "KC1".
            Dim Signed As String = SignatureKey
            ' NamesAndValues must alternate name, value; an odd count makes NamesAndValues(i + 1)
            ' go out of range.
            For i As Integer = 0 To UBound(NamesAndValues) Step 2
                Form.Add(NamesAndValues(i), NamesAndValues(i + 1))
                Signed &= NamesAndValues(i + 1)
            Next
            If SignatureKey IsNot Nothing Then
                ' BitConverter gives uppercase hex with dashes; removing the dashes and
                ' lowercasing yields 64 lowercase hex characters.
                Form.Add("Signature", BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Signed))).Replace("-", "").ToLower())
            End If
            ' GATEWAY_URL is read on every call and joined directly to the member name, so it
            ' needs a trailing '/' and can be changed between calls. A failed connection surfaces
            ' as the WebException thrown by UploadValues.
            Return Encoding.UTF8.GetString(New WebClient().UploadValues(Environment.GetEnvironmentVariable("GATEWAY_URL") & Member, Form))
        End Function

    End Class

End Namespace
