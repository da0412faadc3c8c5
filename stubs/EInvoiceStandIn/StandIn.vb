' Stand-in for the GST e-invoicing API and the SaaS host, servers that can't be had here.
' "EInvoiceStandIn.exe <port> <quota>" listens on http://127.0.0.1:<port>/ and answers the POSTs
' that GetIRN sends: a path ending in /Invoice registers an invoice, /ewaybill makes an e-way bill
' for an IRN registered here, and /PostCustInvoice records a customer's invoice and answers the
' quota less the invoices recorded for that customer.
Module StandIn
    Private ReadOnly HeaderNames As String() = {"GSTIN", "CustomerName", "Username", "Password", "Source", "CustomerId", "APIId", "APISecret"}
    Private ReadOnly Irns As New HashSet(Of String)
    Private ReadOnly CustInvoices As New Dictionary(Of String, Integer)
    Private Quota As Integer
    Private AckNo As Long = 0
    Private EwbNo As Long = 0

    Sub Main(args As String())
        Quota = CInt(args(1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim reply As String
            Try
                Using reader As New IO.StreamReader(context.Request.InputStream)
                    reply = Answer(context.Request.Url.AbsolutePath, context.Request.Headers, reader.ReadToEnd())
                End Using
            Catch ex As Exception
                context.Response.StatusCode = 400
                reply = JsonConvert.SerializeObject(ex.Message)
            End Try
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(reply)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(path As String, headers As Specialized.NameValueCollection, body As String) As String
        If path.EndsWith("/PostCustInvoice") Then
            Dim custcode As String = CStr(JObject.Parse(JsonConvert.DeserializeObject(Of String)(body))("custcode"))
            CustInvoices(custcode) = If(CustInvoices.ContainsKey(custcode), CustInvoices(custcode), 0) + 1
            Return JsonConvert.SerializeObject(CStr(Quota - CustInvoices(custcode)))
        End If
        For Each name As String In HeaderNames
            If headers(name) Is Nothing Then Return Refuse("1001", "Header " & name & " is missing")
        Next
        If headers("Username") = "" Or headers("Password") = "" Then Return Refuse("1002", "Invalid username or password")
        Dim request As JObject
        Try
            request = JObject.Parse(body)
        Catch ex As JsonException
            Return Refuse("1003", "The request is not a JSON object: " & ex.Message)
        End Try
        If path.EndsWith("/Invoice") Then Return Invoice(request, headers("GSTIN"))
        If path.EndsWith("/ewaybill") Then Return EwayBill(request)
        Throw New ArgumentException("No such service: " & path)
    End Function

    ''' <summary>
    ''' The IRN is the SHA-256, in hex, of the supplier's GSTIN, the financial year of the document
    ''' date (April to March, as "2024-25"), the document type and the document number.
    ''' </summary>
    Private Function Invoice(request As JObject, gstin As String) As String
        Dim seller As String = CStr(request.SelectToken("SellerDtls.Gstin"))
        Dim docType As String = CStr(request.SelectToken("DocDtls.Typ"))
        Dim docNo As String = CStr(request.SelectToken("DocDtls.No"))
        Dim docDate As Date
        If seller Is Nothing Or docType Is Nothing Or docNo Is Nothing Or
            Not Date.TryParseExact(CStr(request.SelectToken("DocDtls.Dt")), "dd/MM/yyyy", Nothing, Globalization.DateTimeStyles.None, docDate) Then
            Return Refuse("2001", "SellerDtls.Gstin and DocDtls.Typ, No and Dt (dd/MM/yyyy) are required")
        End If
        If seller <> gstin Then Return Refuse("2002", "SellerDtls.Gstin does not match the GSTIN header")
        Dim firstYear As Integer = If(docDate.Month >= 4, docDate.Year, docDate.Year - 1)
        Dim financialYear As String = firstYear & "-" & ((firstYear + 1) Mod 100).ToString("00")
        Dim hash As Byte() = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(seller & financialYear & docType & docNo))
        Dim irn As String = BitConverter.ToString(hash).Replace("-", "").ToLower()
        If Not Irns.Add(irn) Then Return Refuse("2150", "Duplicate IRN: this document is already registered")
        AckNo += 1
        Return Success(New JObject From {{"AckNo", AckNo}, {"AckDt", Stamp(Now)}, {"Irn", irn}})
    End Function

    ''' <summary>The bill is valid for one day per 200 km of Distance or part of it.</summary>
    Private Function EwayBill(request As JObject) As String
        Dim distance As Double
        If Not Irns.Contains(CStr(request("Irn"))) Then Return Refuse("4002", "The IRN is not registered here")
        If Not Double.TryParse(CStr(request("Distance")), distance) Then Return Refuse("4003", "Distance in km is required")
        EwbNo += 1
        Dim issued As Date = Now
        Return Success(New JObject From {{"EwbNo", EwbNo}, {"EwbDt", Stamp(issued)}, {"EwbValidTill", Stamp(issued.AddDays(Math.Ceiling(distance / 200)))}})
    End Function

    Private Function Stamp(moment As Date) As String
        Return moment.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Private Function Success(responseData As JObject) As String
        Return New JObject From {{"status_cd", "1"}, {"response_data", responseData}}.ToString(Formatting.None)
    End Function

    Private Function Refuse(errorCode As String, errorMessage As String) As String
        Return New JObject From {{"status_cd", "0"}, {"Error", New JArray(New JObject From {{"ErrorCode", errorCode}, {"ErrorMessage", errorMessage}})}}.ToString(Formatting.None)
    End Function
End Module
