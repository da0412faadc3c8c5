' Reads a pipe-delimited request file named on the command line, posts the JSON body it carries to
' an e-invoice or e-way bill service, and writes one pipe-delimited result line to the path given
' in the request's first field. Main splits the fields and calls GenerateEInvoice, which picks the
' URL from app settings and the header set from the upload type and environment, then returns the
' raw reply. Main reads status_cd, Error and response_data from that reply, and after a successful
' invoice it appends the reply of GetRemainingIRN. The remaining functions are DataTable and
' Hashtable helpers that match keys and columns case-insensitively. JSONToDataTable drives them,
' and most of them show their own errors in a message box instead of throwing.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Module1
    Sub Main()

        ' GetCommandLineArgs puts the executable path at index 0, so index 1 is the request file
        ' and a count of 3 means a second argument, the environment, was passed.
        Dim arguments As String() = Environment.GetCommandLineArgs()
        Dim FilePath As String = arguments(1).Trim()
        Dim ApiEnvironment As String = "P"

        ' Any value other than "P" makes GenerateEInvoice use the test URL settings and test
        ' header values.
        If arguments.Count = 3 Then
            ApiEnvironment = arguments(2)
        End If

        Dim RequestText As String
        RequestText = File.ReadAllText(FilePath)

        Dim ary As String()
        ' The split does no escaping, so a pipe inside the JSON body shifts every later field.
        ' Fields 10 and 11 are not read. The file needs at least 13 fields, or the read of index
        ' 12 throws before the Try and no result file is written.
        ary = RequestText.Split("|")
        Dim ResultFilePath As String
        ResultFilePath = ary(0)
        Dim CustomerGST As String = ary(1)
        Dim CustId As String = ary(2)
        Dim CustBranch As String = ary(3)
        Dim SLID As String = ary(4)
        Dim SuppGstin As String = ary(5)
        Dim SuppName As String = ary(6)
        Dim Username As String = ary(7)
        Dim Password As String = ary(8)
        Dim BodyJson As String = ary(9)
        ' Main tests for "I" while GenerateEInvoice tests for "E". A value other than these two
        ' posts to the invoice URL but is reported in the e-way bill success format.
        Dim UploadType As String = ary(12)


        Dim result As String
        ' With the default "P", production endpoints are selected. A failed post throws, which
        ' produces an unsuccess line.
        Try
            ' Username and Password become GenerateEInvoice's sl_id and sl_pwd, which are sent as
            ' the Username and Password content headers.
            result = GenerateEInvoice(BodyJson, SuppGstin, SuppName, Username, Password, UploadType, ApiEnvironment)
            Dim deserialized As JObject = JObject.Parse(result)
            ' The -1 default sends a reply without status_cd into the unsuccess branch. A status
            ' of "1" given as text also converts to 1 through CInt.
            Dim status_cd As Integer = -1

            If deserialized.ContainsKey("status_cd") Then
                status_cd = CInt(deserialized("status_cd"))
            End If
            Dim ErrorList As New JArray

            Dim ErrorCode As String = ""
            Dim ErrorMessage As String = ""
            ' Only the first entry of the Error array is reported. An empty array makes Item(0)
            ' throw, so control moves to the Catch below.
            If deserialized.ContainsKey("Error") Then
                ErrorList = deserialized("Error")
                ErrorCode = ErrorList.Item(0).Item("ErrorCode")
                ErrorMessage = ErrorList.Item(0).Item("ErrorMessage")
            End If

            Dim InfoDtls As JToken = deserialized.Item("infodtls")
            ' The empty object lets the field reads in the success branch run when response_data
            ' is absent, rather than failing on a null object.
            Dim response_data As New JObject

            If deserialized.ContainsKey("response_data") Then
                response_data = deserialized.Item("response_data")
            End If


            ' Success lines have two shapes. An invoice gives
            ' "success|Irn|CustId|CustBranch|SLID|AckNo|remaining". An e-way bill gives
            ' "success|EwbNo|EwbDt|EwbValidTill|CustId|CustBranch|SLID".
            If status_cd = 1 Then
                If UploadType = "I" Then
                    Dim AckNo As String = ""
                    Dim irn_no As String = ""
                    AckNo = response_data("AckNo")
                    irn_no = response_data("Irn")
                    ' CustomerGST, CustId and CustBranch arrive as GetRemainingIRN's Custcode,
                    ' BillNo and billdt. If that call fails, its default "0" is what goes into the
                    ' line.
                    Dim RemInvcnt As String = GetRemainingIRN(CustomerGST, CustId, CustBranch).ToString()
                    result = "success|" & irn_no & "|" & CustId & "|" & CustBranch & "|" & SLID & "|" & AckNo & "|" & RemInvcnt

                Else
                    Dim ewaybillno As String = ""
                    Dim ewaybilldate As String = ""
                    Dim ewaybillvalid As String = ""
                    ewaybillno = response_data("EwbNo")
                    ewaybilldate = response_data("EwbDt")
                    ewaybillvalid = response_data("EwbValidTill")
                    result = "success|" & ewaybillno & "|" & ewaybilldate & "|" & ewaybillvalid & "|" & CustId & "|" & CustBranch & "|" & SLID
                End If
            Else
                ' Both branches build "unsuccess|CustId|CustBranch|ErrorCode|ErrorMessage|"
                ' followed by the whole raw reply, so the reader of the file can still inspect the
                ' full JSON.
                If (UploadType = "I") Then
                    result = "unsuccess" & "|" & CustId & "|" & CustBranch & "|" & ErrorCode & "|" & ErrorMessage & "|" & result
                Else
                    result = "unsuccess" & "|" & CustId & "|" & CustBranch & "|" & ErrorCode & "|" & ErrorMessage & "|" & result
                End If

            End If
        Catch ex As Exception
            ' The exception message takes the error-code position and the stack trace takes the
            ' message position. If GenerateEInvoice threw, result was never assigned, so the last
            ' field is empty. A JSON parse failure still carries the raw reply there.
            result = "unsuccess" & "|" & CustId & "|" & CustBranch & "|" & ex.Message & "|" & ex.StackTrace.ToString & "|" & result
        End Try
        ' The write happens outside the Try, so a result is written whether the call succeeded or
        ' failed. A bad result path throws unhandled.
        File.WriteAllText(ResultFilePath, result)
    End Sub


    ''' <summary>
    ''' Posts to "PostCustInvoice", relative to the SaaSApiUrl setting, and returns the reply body
    ''' with every double quote removed. For example, a body of "\"25\"" becomes 25. Any exception,
    ''' including a missing setting reaching New Uri, is shown and "0" is returned.
    ''' </summary>
    Private Function GetRemainingIRN(ByVal Custcode As String, ByVal BillNo As String, ByVal billdt As String) As String
        Dim result As String = "0"
        Dim path As String
        path = ConfigurationManager.AppSettings("SaaSApiUrl")
        Try
            Dim requestJson As String = ""
            ' The body is itself a JSON string literal whose content is the object text. For
            ' custcode A, invoiceno B and invoicedate C it reads
            ' "{\"custcode\":\"A\",\"invoiceno\":\"B\",\"invoicedate\":\"C\"}", including the
            ' outer quotes. The values are inserted without escaping.
            requestJson = """{\""custcode\"":\""" & Custcode & "\"",\""invoiceno\"":\""" & BillNo & "\"",\""invoicedate\"":\""" & billdt & "\""}"""
            Using client = New HttpClient()
                client.BaseAddress = New Uri(path)

                Dim stringContent As New StringContent(requestJson, System.Text.Encoding.UTF8, "application/json")
                ' The call blocks on .Result. The reply body is returned whatever the HTTP status
                ' is.
                Dim response As HttpResponseMessage = client.PostAsync("PostCustInvoice", stringContent).Result
                result = response.Content.ReadAsStringAsync().Result
                result = result.Replace("""", "")

            End Using
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString & " GetRemainingIRN")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the raw reply body. Main always passes environment, so the "T" default only applies
    ''' to other callers.
    ''' </summary>
    Private Function GenerateEInvoice(ByVal bodyJson As String, ByVal SuppGstin As String, ByVal suppname As String, ByVal sl_id As String, ByVal sl_pwd As String, ByVal uploadtype As String, Optional ByVal environment As String = "T") As String
        Dim result = ""
        Dim nic_Path As String = ""
        ' Each key is added exactly once per call. Hashtable.Add would throw on a duplicate.
        Dim headers As New Hashtable
        headers.Add("GSTIN", SuppGstin)
        headers.Add("CustomerName", suppname)
        headers.Add("Branch", "")
        headers.Add("Username", sl_id)
        headers.Add("Password", sl_pwd)
        headers.Add("Source", "API")

        ' There are four combinations. "E" with "P" uses EwayBillUrlP, and "E" with anything else
        ' uses EwayBillUrlT. Any other upload type with "P" uses InvoiceUrlP, and otherwise
        ' InvoiceUrlT.
        If uploadtype = "E" Then
            If environment = "P" Then


                nic_Path = ConfigurationManager.AppSettings("EwayBillUrlP")
                headers.Add("CustomerId", "<PROD_CUSTOMER_ID>")
                headers.Add("APIId", "<PROD_API_ID>")
                headers.Add("APISecret", "<PROD_API_SECRET>")
            Else
                nic_Path = ConfigurationManager.AppSettings("EwayBillUrlT")
                headers.Add("CustomerId", "<TEST_CUSTOMER_ID>")
                headers.Add("APIId", "<TEST_API_ID>")
                headers.Add("APISecret", "<TEST_API_SECRET>")
            End If
        Else
            If environment = "P" Then

                nic_Path = ConfigurationManager.AppSettings("InvoiceUrlP")
                headers.Add("CustomerId", "<PROD_CUSTOMER_ID>")
                headers.Add("APIId", "<PROD_API_ID>")
                headers.Add("APISecret", "<PROD_API_SECRET>")

            Else
                nic_Path = ConfigurationManager.AppSettings("InvoiceUrlT")
                headers.Add("CustomerId", "<TEST_CUSTOMER_ID>")
                headers.Add("APIId", "<TEST_API_ID>")
                headers.Add("APISecret", "<TEST_API_SECRET>")
            End If
        End If

        Using client = New HttpClient()
            ' A missing setting leaves nic_Path Nothing, so New Uri throws here. This is outside
            ' the inner Try, so Main's Catch receives the original exception.
            client.BaseAddress = New Uri(nic_Path)
            Dim stringContent As New StringContent(bodyJson, System.Text.Encoding.UTF8, "application/json")
            For i = 0 To headers.Keys.Count - 1
                ' The headers are attached to the content rather than the request, together with
                ' the JSON content type set above.
                stringContent.Headers.Add(headers.Keys(i), headers(headers.Keys(i)))
            Next
            Try

                ' An absolute URI here overrides BaseAddress. The reply body is kept for any HTTP
                ' status. If the post fails, its error is passed on to Main.
                Dim response As HttpResponseMessage = client.PostAsync(nic_Path, stringContent).Result
                result = response.Content.ReadAsStringAsync().Result
            Catch ex As Exception
                ' The wrapper message is the innermost exception's message plus a "
                ' GenerateEInvoice" marker, and it keeps the original as its inner exception. Main
                ' writes only the wrapper's message and stack trace.
                Throw New Exception(ex.GetBaseException().Message & "  GenerateEInvoice", ex)
            End Try

        End Using
        Return result
    End Function

    ''' <summary>
    ''' Works in two passes over the JSON text. The first pass cuts the text at every bracket into
    ''' entries of the form "text |  depth". The second pass splits each entry into name:value
    ''' pairs, adds any new columns, and adds a row for each entry at the deepest depth. For
    ''' {"a":1,"b":[{"c":"x"},{"c":"y"}]} the deepest entries are "c":"x" and "c":"y" at depth 3.
    ''' This yields two rows, a=1 c=x and a=1 c=y.
    ''' </summary>
    Public Function JSONToDataTable(ByRef JsonStr As String) As DataTable
        Dim LDt As New DataTable
        Dim Line2SplitList As New List(Of String)
        Dim Line2split As String = ""
        Dim LevelCount As Integer = 0
        Dim MaxLevelCount As Integer = 0
        ' The first entry, at depth 0, collects any text that comes before the first bracket.
        Line2SplitList.Add(Line2split & " |  " & LevelCount.ToString)
        Dim LStringOpen As Boolean = False
        For LCount As Integer = 0 To JsonStr.Count - 1
            Try
                Dim LChar As String = JsonStr.Chars(LCount)
                Select Case LChar
                    Case "["
                        ' An opening bracket saves the text gathered so far under the new, deeper
                        ' depth and starts a fresh segment. In the example, "a":1,"b": is stored
                        ' at depth 2.
                        LevelCount += 1
                        MaxLevelCount = IIf(LevelCount > MaxLevelCount, LevelCount, MaxLevelCount)
                        Line2SplitList.Add(Line2split & " |  " & LevelCount.ToString)
                        Line2split = ""
                        LStringOpen = False
                    Case "]"
                        ' A closing bracket overwrites the last entry with the text gathered since
                        ' then, at the inner depth. It then starts an empty entry at the outer
                        ' depth. Text between sibling objects, such as the separating comma, is
                        ' overwritten this way.
                        Line2SplitList(Line2SplitList.Count - 1) = Line2split & " |  " & LevelCount.ToString
                        Line2split = ""
                        LevelCount -= 1
                        Line2SplitList.Add(Line2split & " |  " & LevelCount.ToString)
                        LStringOpen = False
                    Case "{"
                        LevelCount += 1
                        MaxLevelCount = IIf(LevelCount > MaxLevelCount, LevelCount, MaxLevelCount)
                        Line2SplitList.Add(Line2split & " |  " & LevelCount.ToString)
                        Line2split = ""
                        LStringOpen = False
                    Case "}"
                        Line2SplitList(Line2SplitList.Count - 1) = Line2split & " |  " & LevelCount.ToString
                        Line2split = ""
                        LStringOpen = False
                        LevelCount -= 1
                        Line2SplitList.Add(Line2split & " |  " & LevelCount.ToString)
                    Case """"
                        ' The flag flips on every quote character, including a backslash-escaped
                        ' one.
                        LStringOpen = IIf(LStringOpen, False, True)
                        Line2split &= LChar
                    Case ","
                        ' A comma inside a quoted value becomes a space so the later comma split
                        ' keeps the value whole. For example, "x,y" is stored as "x y".
                        If LStringOpen = True Then
                            Line2split &= " "
                        Else
                            Line2split &= LChar
                        End If
                    Case Else
                        Line2split &= LChar
                End Select
            Catch ex As Exception
                MsgBox(ex.Message & " " & ex.StackTrace.ToString)
            End Try
        Next

        Dim ColumnsJoined As New Hashtable
        Dim LastLevel As Integer = 0
        For LCount As Integer = 0 To Line2SplitList.Count - 1
            Try
                Dim JsonArray As String() = Line2SplitList(LCount).Trim().Split("|")
                ' Each entry splits on the pipe into text and depth, so a pipe inside a value
                ' breaks the entry, and the catch below skips it.
                Dim LCurrentLevel As Int16 = CInt(JsonArray(1))
                LastLevel = IIf(LCurrentLevel > LastLevel, LCurrentLevel, LastLevel)

                Dim JsonColValFull As String() = JsonArray(0).Trim.Split(",")
                For FullCount As Integer = 0 To JsonColValFull.Count - 1
                    ' A value that contains a colon, such as a time like 10:30, splits into more
                    ' than two parts and is skipped.
                    Dim JsonColVal As String() = JsonColValFull(FullCount).Trim.Split(":")
                    If JsonColVal.Count = 2 Then
                        If JsonColVal(1).Trim.Length > 0 Then
                            Dim LColName As String = JsonColVal(0).Trim().Replace("""", "")
                            ' A value starting with a quote becomes String, and the text "null"
                            ' becomes object. Anything else is treated as Decimal, so true or
                            ' false make the conversion below throw. The catch then abandons the
                            ' rest of that entry.
                            Dim LDataType As String = IIf(JsonColVal(1).Trim.StartsWith(""""), "String", IIf(JsonColVal(1).ToLower = "null", "object", "Decimal"))

                            ' The first value seen for a column name fixes the column's type.
                            ' Later calls with the same name, in any casing, add nothing.
                            Call AddColumnsInDataTable(LDt, LColName, LDataType)
                            Select Case LDataType
                                Case "String"
                                    Call AddItemToHashTable(ColumnsJoined, LColName, JsonColVal(1).Trim.Replace("""", ""))
                                Case "object"
                                    ' Null is stored as a plain Object instance, not as DBNull.
                                    Call AddItemToHashTable(ColumnsJoined, LColName, New Object)
                                Case Else
                                    Call AddItemToHashTable(ColumnsJoined, LColName, CType(JsonColVal(1).Trim(), Decimal))
                            End Select
                        End If
                    End If
                Next
                ' ColumnsJoined is never cleared. Each row therefore carries the latest value seen
                ' for every column, including values from shallower entries and earlier siblings.
                If LCurrentLevel = MaxLevelCount Then
                    Call AddRowInDataTable(LDt, ColumnsJoined)
                End If
                LastLevel = 0
            Catch ex As Exception
                MsgBox(ex.Message & " " & ex.StackTrace.ToString)
            End Try
        Next

        Return LDt
    End Function
    ''' <summary>
    ''' ColumnNames is a comma list. Each name may carry its own type as name#type, or take one from
    ''' the matching position in ColumnTypes. The function returns Nothing when the two counts
    ''' differ and types were given. ColumnsAfter or ColumnsBefore sets where insertion starts, and
    ''' ColumnsBefore wins if both are set.
    ''' </summary>
    Public Function AddColumnsInDataTable(ByRef LDataTable As DataTable, ByVal ColumnNames As String, Optional ByVal ColumnTypes As String = "", Optional ByVal ColumnsAfter As String = "", Optional ByVal ColumnsBefore As String = "") As DataTable
        Try
            Dim ColNamesArray As String() = Split(ColumnNames, ",")
            Dim ColTypesArray As String() = Split(ColumnTypes, ",")
            If (ColNamesArray.Count <> ColTypesArray.Count) And ColumnTypes.Trim.Length > 0 Then
                MsgBox("No. of columns differs no. of column types", MsgBoxStyle.OkOnly, New Diagnostics.StackTrace(True))
                Return Nothing
            End If
            Dim ColumnIndex As Integer = -1
            If ColumnsAfter.Trim.Length > 0 Then
                ' An absent ColumnsAfter column gives -1 + 1 = 0, so the new columns are inserted
                ' at the front.
                ColumnIndex = CheckColumnInDataTable(ColumnsAfter, LDataTable) + 1
            End If

            If ColumnsBefore.Trim.Length > 0 Then
                ' A target column at position 3 gives ordinal 2. A target at 0 gives -1, which is
                ' reset to 0. An absent target gives -2, so the columns are appended at the end.
                ColumnIndex = CheckColumnInDataTable(ColumnsBefore, LDataTable) - 1
                If ColumnIndex = -1 Then ColumnIndex = 0
            End If
            For ColCount As Integer = 0 To ColNamesArray.Count - 1
                Dim ColDType As String = ""
                Dim ColumnName_DataType As String() = ColNamesArray(ColCount).Split("#")
                Dim ColName As String = ColumnName_DataType(0)
                If ColumnName_DataType.Count > 1 Then ColDType = ColumnName_DataType(1).Trim
                If (ColumnTypes.Trim.Length > 0) And (ColumnName_DataType.Count = 1) Then ColDType = ColTypesArray(ColCount).Trim
                If ColDType.ToLower = "system.integer" Or ColDType.ToLower = "integer" Then
                    ColDType = "Int32"
                End If

                ' For example, "Decimal" becomes "System.Decimal", and "integer" becomes "Int32"
                ' and then "System.Int32".
                If ColDType.ToLower.StartsWith("system.") = False And ColDType.Trim.Length > 0 Then ColDType = "System." & ColDType
                If CheckColumnInDataTable(ColName, LDataTable) = -1 Then
                    ' The first true case wins. ColDType > "" holds for any non-empty type name.
                    ' With throwOnError True, an unknown type name throws, and the outer catch
                    ' stops the remaining names.
                    Select Case True
                        Case (ColDType = "") And (ColumnIndex < 0)
                            LDataTable.Columns.Add(ColName.Trim)
                        Case (ColDType = "") And (ColumnIndex > -1)
                            LDataTable.Columns.Add(ColName).SetOrdinal(ColumnIndex)
                            ' Incrementing the index keeps several inserted names in their listed
                            ' order.
                            ColumnIndex += 1
                        Case (ColDType > "") And (ColumnIndex < 0)
                            LDataTable.Columns.Add(ColName.Trim(), Type.GetType(ColDType, True, True))
                        Case (ColDType > "") And (ColumnIndex > -1)
                            LDataTable.Columns.Add(ColName.Trim, Type.GetType(ColDType, False, True)).SetOrdinal(ColumnIndex)
                            ColumnIndex += 1
                            If ColumnIndex < 0 Then ColumnIndex = 0
                        Case Else
                            LDataTable.Columns.Add(ColName.Trim)
                    End Select
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return LDataTable
    End Function
    ''' <summary>
    ''' The match trims and ignores case. It returns the first matching position, or -1 when there
    ''' is none.
    ''' </summary>
    Public Function CheckColumnInDataTable(ByVal ColumnName As String, ByVal TableToBeSearched As DataTable) As Integer
        Dim ColumnIndex As Integer = -1
        Try
            For cCount As Integer = 0 To TableToBeSearched.Columns.Count - 1
                If LCase(ColumnName.Trim) = LCase(TableToBeSearched.Columns.Item(cCount).ColumnName) Then
                    ColumnIndex = cCount
                    Exit For
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return ColumnIndex
    End Function
    ''' <summary>
    ''' When CheckColumnValues matches an existing row, the first such row is updated in place and
    ''' no row is added. If a key is not a column, the exception skips the final Rows.Add, so
    ''' nothing is inserted.
    ''' </summary>
    Public Function AddRowInDataTable(ByRef LDataTable As DataTable, ByVal ColumnValues As Hashtable, Optional ByVal CheckColumnValues As Hashtable = Nothing) As DataTable
        Try
            Dim drow As DataRow = LDataTable.NewRow
            Dim LRowIndexes As Integer() = New Integer() {}
            If CheckColumnValues IsNot Nothing Then
                LRowIndexes = SearchDataTableRowIndex(LDataTable, CheckColumnValues, True)
            End If
            For cCount As Integer = 0 To ColumnValues.Keys.Count - 1
                Dim LColumnName As String = ColumnValues.Keys(cCount)
                Dim LColumnValue As Object = GetValueFromHashTable(ColumnValues, LColumnName)
                If LRowIndexes.Count = 0 Then
                    drow(LColumnName) = LColumnValue
                Else
                    LDataTable.Rows(LRowIndexes(0)).Item(LColumnName) = LColumnValue
                End If
            Next
            If LRowIndexes.Count = 0 Then LDataTable.Rows.Add(drow)
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return LDataTable
    End Function
    ''' <summary>
    ''' A row matches when every pair equals the cell's text, ignoring case. An empty pair table
    ''' therefore matches every row.
    ''' </summary>
    Public Function SearchDataTableRowIndex(ByRef LDataTable As DataTable, ByVal ColumnValuePair As Hashtable, Optional ByVal OnlyFirstIndex As Boolean = False) As Integer()
        Dim RowIndexList As New List(Of Integer)
        Try
            For rCount As Integer = 0 To LDataTable.Rows.Count - 1
                Dim Matched As Boolean = True
                For cvCount As Integer = 0 To ColumnValuePair.Count - 1
                    Dim LColName As String = LCase(ColumnValuePair.Keys(cvCount))
                    If LCase(LDataTable.Rows(rCount).Item(LColName).ToString) <> LCase(GetValueFromHashTable(ColumnValuePair, LColName).ToString) Then
                        Matched = False
                    End If
                    If Matched = False Then Exit For
                Next
                If Matched = True Then
                    RowIndexList.Add(rCount)
                    If OnlyFirstIndex = True Then Return RowIndexList.ToArray
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return RowIndexList.ToArray
    End Function
    ''' <summary>
    ''' Keys are matched ignoring case. The stored key's own casing is reused, so the case-sensitive
    ''' Hashtable updates the existing entry instead of adding "A" beside "a". With
    ''' ReplaceIfKeyExists False, the first value is kept.
    ''' </summary>
    Public Function AddItemToHashTable(ByRef HashTableControl As Hashtable, ByVal KeyValue As String, ByVal ItemValue As Object, Optional ByVal ReplaceIfKeyExists As Boolean = True) As Hashtable
        If HashTableControl Is Nothing Then Return Nothing
        Try
            Dim LMatchFound As Integer = -1
            For cCount As Integer = 0 To HashTableControl.Keys.Count - 1
                If LCase(HashTableControl.Keys(cCount).ToString) = LCase(KeyValue) Then
                    KeyValue = HashTableControl.Keys(cCount).ToString
                    LMatchFound = cCount
                    Exit For
                End If
            Next
            If LMatchFound = -1 Then
                HashTableControl.Add(KeyValue, ItemValue)
            Else
                If ReplaceIfKeyExists = True Then HashTableControl(KeyValue) = ItemValue
            End If
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return HashTableControl
    End Function
    ''' <summary>
    ''' Keys and values are appended after any existing elements in the passed arrays. Both arrays
    ''' must be non-Nothing, because ArrayAppend reads their Length. The function returns True even
    ''' when an error was caught.
    ''' </summary>
    Public Function ConvertHashTableToArrays(ByVal LHashTable As Hashtable, ByRef KeysArray() As String, ByRef ValuesArray() As Object) As Boolean
        Try
            ' ArrayAppend grows an Object array, which cannot be copied back into a String array.
            Dim LKeysArray As Object() = KeysArray
            For Counter As Integer = 0 To LHashTable.Count - 1
                ArrayAppend(LKeysArray, LHashTable.Keys(Counter))
                ArrayAppend(ValuesArray, LHashTable.Values(Counter))
            Next
            KeysArray = Array.ConvertAll(LKeysArray, Function(LKey) CStr(LKey))
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Finds the first key that matches after trimming and ignoring case. A missing key, Nothing or
    ''' DBNull is replaced by a default based on ReturnValueTypeIfNothing: "object" gives Nothing,
    ''' "string" gives "", "integer" gives -1, "date" gives 1 Jan 1900, "boolean" gives False, and
    ''' any other value gives "". A Nothing table is treated as empty.
    ''' </summary>
    Public Function GetValueFromHashTable(ByVal AHashTable As Hashtable, ByVal AKeyName As String, Optional ByVal ReturnValueTypeIfNothing As String = "Object") As Object
        Dim LKeyValue As Object = Nothing
        If AHashTable Is Nothing Then AHashTable = New Hashtable
        For Counter As Integer = 0 To AHashTable.Keys.Count - 1
            Dim LKeyName As String = AHashTable.Keys(Counter).ToString.Trim()
            If LCase(LKeyName) = LCase(AKeyName) Then
                LKeyValue = AHashTable(LKeyName)
                Exit For
            End If
        Next
        Try
            If IsDBNull(LKeyValue) Or LKeyValue Is Nothing Then
                Select Case True
                    Case LCase(ReturnValueTypeIfNothing) = "object"
                        LKeyValue = Nothing
                    Case LCase(ReturnValueTypeIfNothing) = "string"
                        LKeyValue = ""
                    Case LCase(ReturnValueTypeIfNothing) = "integer"
                        LKeyValue = -1
                    Case LCase(ReturnValueTypeIfNothing) = "date"
                        LKeyValue = #1/1/1900#
                    Case LCase(ReturnValueTypeIfNothing) = "boolean"
                        LKeyValue = False
                    Case Else
                        LKeyValue = ""
                End Select
            End If
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return LKeyValue
    End Function
    ''' <summary>
    ''' Grows the array by one and puts the value last. For example, {1,2} with 3 becomes {1,2,3}.
    ''' Because the array is passed ByRef, the caller's variable receives the new array. With
    ''' IgnoreIfExists, a value already found by Array.IndexOf is not added.
    ''' </summary>
    Public Function ArrayAppend(ByRef ArrayName() As Object, ByVal LastValue As Object, Optional ByVal IgnoreIfExists As Boolean = False) As Object()
        Try
            Dim Original As Integer = -1
            If IgnoreIfExists = True Then Original = Array.IndexOf(ArrayName, LastValue)
            If Original = -1 Then
                Dim n As Integer = ArrayName.Length
                ReDim Preserve ArrayName(n)
                ArrayName.SetValue(LastValue, n)
            End If
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace.ToString)
        End Try
        Return ArrayName

    End Function
End Module
