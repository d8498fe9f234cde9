' Each test starts the SQL Server stand-in on a free loopback port with the schema and the sample,
' then starts ixvoZo.exe with mono in a new empty working folder, as a user would.
Public Class ExportTests
    Private Const Connection As String = "Data~Source=127.0.0.1,PORT;Initial~Catalog=Sales;User~ID=sa;Password=sa"
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub WritesTheSampleInvoice()
        ' Single fails the fact unless exactly one file was written and its array holds exactly
        ' one document.
        Dim doc = JArray.Parse(Export(Connection & "!1").Single()).Single()
        Assert.Equal("S-101", CStr(doc("DocDtls")("No")))
        Assert.Equal("05/04/2023", CStr(doc("DocDtls")("Dt")))
        Dim seller = doc("SellerDtls")
        Assert.Equal("32", CStr(seller("Stcd")))
        Assert.Equal(682001, CInt(seller("Pin")))
        Assert.Equal("12 Main St,Kochi", CStr(seller("Addr1")))
        Assert.Equal(JTokenType.Null, seller("Ph").Type)
        Dim buyer = doc("BuyerDtls")
        Assert.Equal("4 Park Rd,Ernakulam", CStr(buyer("Addr1")))
        Assert.Equal(682016, CInt(buyer("Pin")))
        Assert.Equal("9876543210", CStr(buyer("Ph")))
        Assert.Equal(1234.5D, CDec(doc("ValDtls")("AssVal")))
        Assert.Equal(111.1D, CDec(doc("ValDtls")("CgstVal")))
        Dim items = doc("ItemList")
        Assert.Equal({"Rice", "Tea"}, items.Select(Function(item) CStr(item("PrdDesc"))))
        Assert.Equal("NOS", CStr(items(0)("Unit")))
        Assert.Equal(1000, CInt(items(0)("TotAmt")))
        Assert.Equal(300, CInt(items(1)("TotAmt")))
        Assert.Equal(7.5D, CDec(items(1)("CgstAmt")))
        Assert.Equal("0902", CStr(items(1)("HsnCd")))
    End Sub

    <Fact>
    Public Sub WritesADocumentForAnInvoiceWithNoRow()
        Dim doc = JArray.Parse(Export(Connection & "!999").Single()).Single()
        Assert.Empty(doc("ItemList"))
        Assert.Equal(JTokenType.Null, doc("DocDtls")("No").Type)
    End Sub

    <Fact>
    Public Sub WritesNoFileForAnArgumentWithoutSeparator()
        ' Export still needs a message box to appear here, so the program must show one even when
        ' it writes nothing.
        Assert.Empty(Export(Connection))
    End Sub

    ' Every run here ends at a message box; this waits for it, ends both processes and returns
    ' the JSON files that the run wrote.
    Private Function Export(argument As String) As String()
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(work)
        Dim server = Mono("SqlServerStandIn.exe", port & " db/schema.sql db/sample.sql", Bin)
        Try
            ' This waits for the Listening line, which is printed only after the .sql files are
            ' loaded, so the program never connects early.
            server.StandardOutput.ReadLine()
            Dim program = Mono("ixvoZo.exe", """" & argument.Replace("PORT", port) & """", work)
            ' xdotool with --sync blocks until a window named exactly OK exists, so its exit marks
            ' the message box.
            Dim box = Process.Start("xdotool", "search --sync --name ^OK$")
            Try
                Assert.True(box.WaitForExit(60000), "ixvoZo showed no message box")
            Finally
                If Not box.HasExited Then box.Kill()
                program.Kill()
            End Try
        Finally
            server.Kill()
        End Try
        ' The files are read only after the program has been killed, so it can no longer write to
        ' them.
        Return Directory.GetFiles(work, "*.json").Select(AddressOf File.ReadAllText).ToArray()
    End Function

    Private Function Mono(exe As String, arguments As String, folder As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Bin, exe) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder})
    End Function
End Class
