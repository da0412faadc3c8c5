Imports Get_IRN

''' <summary>
''' Starts the stand-in for the e-invoicing API and the SaaS host on a free loopback port, and
''' lays GetIRN in a folder of its own whose settings are the shipped ones with every URL's host
''' pointed at the stand-in.
''' </summary>
Public Class StandInFixture
    Implements IDisposable
    Public Const Quota As Integer = 100
    Public ReadOnly Folder As String = NewFolder()
    Private ReadOnly Server As Process

    Public Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Server = Start(Path.Combine(OutputFolder, "EInvoiceStandIn.exe"), port & " " & Quota, redirect:=True)
        Server.StandardOutput.ReadLine()
        ' GetIRN runs from this folder, beside its own rewritten settings file rather than the
        ' shipped one.
        For Each name As String In {"GetIRN.exe", "Newtonsoft.Json.dll"}
            File.Copy(Path.Combine(OutputFolder, name), Path.Combine(Folder, name))
        Next
        Dim settings As String = File.ReadAllText(Path.Combine(OutputFolder, "GetIRN.exe.config"))
        File.WriteAllText(Path.Combine(Folder, "GetIRN.exe.config"), Text.RegularExpressions.Regex.Replace(settings, "https?://[^/""]+", "http://127.0.0.1:" & port))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.Dispose()
    End Sub
End Class

Public Class GetIRNTests
    Implements IClassFixture(Of StandInFixture)
    Private Const Gstin As String = "27AAACX1234A1Z5"
    Private ReadOnly StandIn As StandInFixture
    ''' <summary>
    ''' xunit builds a new instance of the class for each test, so each test's requests carry a new
    ''' customer GST value.
    ''' </summary>
    Private ReadOnly CustomerGst As String = "CUST" & Guid.NewGuid().ToString("N")

    Public Sub New(standIn As StandInFixture)
        Me.StandIn = standIn
    End Sub

    ''' <summary>Writes a request file, runs GetIRN on it and returns the result line's fields.</summary>
    Private Function GetIRN(body As String, type As String, Optional mode As String = "") As String()
        ' A new name for each call keeps the request and result files of different calls apart in
        ' the shared folder.
        Dim name As String = Guid.NewGuid().ToString("N")
        Dim request As String = Path.Combine(StandIn.Folder, name & ".req")
        Dim result As String = Path.Combine(StandIn.Folder, name & ".out")
        ' The request file is one line of pipe-separated fields, with the result file's path
        ' first; GetIRN's result line is split the same way below.
        File.WriteAllText(request, String.Join("|", result, CustomerGst, "C001", "BR01", "SL01", Gstin, "Example Traders", "apiuser", "apipass", body, "", "", type))
        Run(Path.Combine(StandIn.Folder, "GetIRN.exe"), """" & request & """ " & mode)
        Return File.ReadAllText(result).Split("|"c)
    End Function

    Private Function InvoiceJson(docNo As String) As String
        Return "{""DocDtls"":{""Typ"":""INV"",""No"":""" & docNo & """,""Dt"":""14/12/2026""},""SellerDtls"":{""Gstin"":""" & Gstin & """}}"
    End Function

    <Fact>
    Public Sub InvoiceGivesItsIrnAckNoAndTheRemainingCount()
        Dim first As String() = GetIRN(InvoiceJson(Guid.NewGuid().ToString("N")), "I")
        Assert.Equal("success", first(0))
        Assert.Matches("^[0-9a-f]{64}$", first(1))
        Assert.Equal({"C001", "BR01", "SL01", CStr(StandInFixture.Quota - 1)}, {first(2), first(3), first(4), first(6)})
        Dim second As String() = GetIRN(InvoiceJson(Guid.NewGuid().ToString("N")), "I", "T")
        Assert.Equal("success", second(0))
        Assert.NotEqual(first(1), second(1))
        Assert.Equal(CLng(first(5)) + 1, CLng(second(5)))
        Assert.Equal(CStr(StandInFixture.Quota - 2), second(6))
    End Sub

    <Fact>
    Public Sub EwayBillForAnIrnGivesItsNumberAndDates()
        Dim irn As String = GetIRN(InvoiceJson(Guid.NewGuid().ToString("N")), "I")(1)
        ' A distance of 450 km gives ceil(450 / 200) = 3 days, so the valid-till date falls three
        ' days after the bill date.
        Dim bill As String() = GetIRN("{""Irn"":""" & irn & """,""Distance"":450}", "E")
        Assert.Equal("success", bill(0))
        Assert.True(Long.TryParse(bill(1), Nothing))
        Assert.True(Date.Parse(bill(3)) > Date.Parse(bill(2)))
        Assert.Equal({"C001", "BR01", "SL01"}, bill.Skip(4))
    End Sub

    <Fact>
    Public Sub RefusedInvoiceGivesTheErrorAndTheRawReply()
        Dim invoice As String = InvoiceJson(Guid.NewGuid().ToString("N"))
        GetIRN(invoice, "I")
        Dim refused As String() = GetIRN(invoice, "I")
        Assert.Equal({"unsuccess", "C001", "BR01", "2150"}, refused.Take(4))
        Dim reply As JObject = JObject.Parse(refused(5))
        Assert.Equal("0", CStr(reply("status_cd")))
        Assert.Equal(refused(4), CStr(reply("Error")(0)("ErrorMessage")))
    End Sub
End Class

''' <summary>The helpers that Module1 holds for callers in the program.</summary>
Public Class TableHelperTests
    <Fact>
    Public Sub JsonToDataTableGivesARowForEachDeepestSegment()
        ' The array holds two objects, so there are two rows, each repeating the top-level "a";
        ' the numbers come back as Decimal.
        Dim table As DataTable = Module1.JSONToDataTable("{""a"":""x"",""b"":[{""c"":1},{""c"":2}]}")
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal({"x", "x"}, table.Rows.Cast(Of DataRow).Select(Function(row) CStr(row("a"))))
        Assert.Equal({1D, 2D}, table.Rows.Cast(Of DataRow).Select(Function(row) CDec(row("c"))))
    End Sub

    <Fact>
    Public Sub AddColumnsPlacesColumnsAfterOrBeforeAnotherWithTheirTypes()
        Dim table As New DataTable
        Module1.AddColumnsInDataTable(table, "A,B")
        ' "a" still finds column "A", so X and Y go between A and B.
        Module1.AddColumnsInDataTable(table, "X,Y", ColumnsAfter:="a")
        ' The "#integer" suffix sets the column's type; columns without one are String.
        Module1.AddColumnsInDataTable(table, "N#integer", ColumnsBefore:="A")
        Assert.Equal({"N", "A", "X", "Y", "B"}, table.Columns.Cast(Of DataColumn).Select(Function(column) column.ColumnName))
        Assert.Equal(GetType(Integer), table.Columns("N").DataType)
        Assert.Equal(GetType(String), table.Columns("X").DataType)
    End Sub

    <Fact>
    Public Sub AddRowUpdatesTheFirstMatchingRowOrAddsOne()
        Dim table As New DataTable
        Module1.AddColumnsInDataTable(table, "Id,Name")
        For Each row As String() In {({"1", "a"}), ({"2", "b"}), ({"2", "c"})}
            table.Rows.Add(row)
        Next
        ' The keys match in any casing, and only the first row with Id 2 changes, so "2c" stays.
        Module1.AddRowInDataTable(table, New Hashtable From {{"Id", "2"}, {"name", "z"}}, New Hashtable From {{"id", "2"}})
        ' No row has Id 3, so a row is added at the end.
        Module1.AddRowInDataTable(table, New Hashtable From {{"Id", "3"}, {"Name", "d"}}, New Hashtable From {{"Id", "3"}})
        Assert.Equal({"1a", "2z", "2c", "3d"}, table.Rows.Cast(Of DataRow).Select(Function(row) CStr(row(0)) & CStr(row(1))))
    End Sub

    <Fact>
    Public Sub AddItemKeepsTheFirstCasingOfAKey()
        Dim items As New Hashtable From {{"Name", 1}}
        ' The new value replaces the old one, but the key keeps the casing it was first added
        ' with.
        Module1.AddItemToHashTable(items, "NAME", 2)
        Assert.Equal({"Name"}, items.Keys.Cast(Of String))
        Assert.Equal(2, Module1.GetValueFromHashTable(items, "name"))
        Module1.AddItemToHashTable(items, "name", 3, ReplaceIfKeyExists:=False)
        Assert.Equal(2, items("Name"))
    End Sub

    <Fact>
    Public Sub ConvertHashTableGivesItsKeysAndValues()
        Dim items As New Hashtable From {{"a", 1}, {"b", 2}}
        ' Both arrays start empty and are read after the call, which fills them.
        Dim keys As String() = {}
        Dim values As Object() = {}
        Assert.True(Module1.ConvertHashTableToArrays(items, keys, values))
        ' Hashtable order is not fixed, so the keys are sorted before comparing.
        Assert.Equal({"a", "b"}, keys.OrderBy(Function(key) key))
        ' Each value must sit at the same index as its key.
        Assert.Equal(keys.Select(Function(key) items(key)), values)
    End Sub
End Class
