' Builds one GST e-invoice JSON document for a single sales invoice read from SQL Server and
' writes it to a timestamped file. Main takes a connection string and an invoice id from the
' command line and reads the invoice header. While that header reader stays open, it opens further
' connections for the company, ledger, line-item and HSN lookups. It fills the nested property
' classes under one EInvoiceRoot, serializes that root with Newtonsoft.Json, wraps it in square
' brackets and passes it to ClsFileOperation for writing. Any exception in Main ends the run with
' a message box.
Imports System.Data.SqlClient
Imports System.IO
Module Module1
    Public Sub Main()
        Try

            ' Command() returns the text after the program name. Tildes become spaces before the
            ' split on "!", so Data~Source=srv;...!42 gives the connection string "Data
            ' Source=srv;..." in element 0 and the invoice id "42" in element 1.
            Dim arguments() As String = Split(Command().Replace("~", " "), "!")

            Dim invoiceList As List(Of EInvoiceRoot) = New List(Of EInvoiceRoot)
            Dim eInvoice As EInvoiceRoot = New EInvoiceRoot()
            Dim tranDetails As TranDtls = New TranDtls()
            Dim docDetails As DocDtls = New DocDtls()
            Dim sellerDetails As SellerDtls = New SellerDtls()
            Dim buyerDetails As BuyerDtls = New BuyerDtls()
            Dim valDetails As ValDtls = New ValDtls()
            Dim itemEntry As ItemList = New ItemList()
            ' invoiceList only ever gets this one root, and every later write goes to element 0.
            invoiceList.Add(New EInvoiceRoot())
            Dim sqlConn As SqlConnection = New SqlConnection(arguments(0))
            sqlConn.Open()
            Dim invoiceCommand As SqlCommand = New SqlCommand("Select *  from TBLSALES  where  INVID = @invid", sqlConn)
            invoiceCommand.Parameters.AddWithValue("@invid", arguments(1))
            Dim invoiceReader As SqlDataReader = invoiceCommand.ExecuteReader
            ' If several header rows share the INVID, each pass overwrites the header fields and
            ' appends that row's items again. If no row matches, the serialized root keeps only
            ' its defaults and null fields.
            While invoiceReader.Read

                invoiceList(0).TranDtls.TaxSch = "GST"
                invoiceList(0).TranDtls.SupTyp = "B2B"
                invoiceList(0).TranDtls.IgstOnIntra = "N"
                invoiceList(0).DocDtls.Typ = "INV"
                invoiceList(0).DocDtls.No = invoiceReader.Item("INVNO")
                ' The "/" in the format string is replaced by the current culture's date
                ' separator, so on a machine that uses "-" the Replace turns the output back into
                ' slash-separated dd/MM/yyyy.
                invoiceList(0).DocDtls.Dt = Replace(CDate(invoiceReader.Item("INVDATE")).ToString("dd/MM/yyyy"), "-", "/")
                invoiceList(0).BuyerDtls.Gstin = invoiceReader.Item("PARTYGSTIN")
                invoiceList(0).BuyerDtls.LglNm = invoiceReader.Item("Party")

                ' This needs its own connection because invoiceReader is still open on sqlConn, and a
                ' connection holds only one open reader here.
                Dim companyConn As SqlConnection = New SqlConnection(arguments(0))
                companyConn.Open()
                ' The query has no filter, so every company row is read and the last row's values
                ' are the ones that remain.
                Dim companyCommand As SqlCommand = New SqlCommand("Select *  from tblcompanyMaster ", companyConn)
                Dim companyReader As SqlDataReader = companyCommand.ExecuteReader
                While companyReader.Read

                    invoiceList(0).SellerDtls.Gstin = companyReader.Item("kgst")
                    invoiceList(0).SellerDtls.LglNm = companyReader.Item("CompanyName")
                    invoiceList(0).SellerDtls.Addr1 = companyReader.Item("Address").ToString.Replace(vbCrLf, ",").Replace(Environment.NewLine, ",")
                    invoiceList(0).SellerDtls.Loc = companyReader.Item("City")
                    ' Val reads the leading number and skips embedded spaces, so a postal code
                    ' stored as "682 001" becomes 682001 before being stored in the Integer Pin.
                    invoiceList(0).SellerDtls.Pin = Val(companyReader.Item("PostalCode"))
                    ' Keeps the text after the first " - ", so "Name - 07" gives "07". If the
                    ' value has no " - ", element 1 does not exist, and the outer Catch reports
                    ' the error.
                    invoiceList(0).SellerDtls.Stcd = Split(companyReader.Item("StateOrProvince"), " - ")(1)
                    ' A blank phone or email is left unset, so it serializes as null rather than
                    ' as an empty string.
                    If Trim(companyReader.Item("PhoneNumber")) <> "" Then
                        invoiceList(0).SellerDtls.Ph = companyReader.Item("PhoneNumber")
                    End If
                    If Trim(companyReader.Item("Email_Id")) <> "" Then
                        invoiceList(0).SellerDtls.Em = companyReader.Item("Email_Id")
                    End If
                End While
                companyConn.Close()

                ' Pos comes from the invoice row's stateid, while Stcd below comes from the ledger
                ' row's own stateid.
                invoiceList(0).BuyerDtls.Pos = invoiceReader.Item("stateid")
                'ADDING PARTY DETAILS 
                Dim ledgerConn As SqlConnection = New SqlConnection(arguments(0))
                ledgerConn.Open()
                Dim ledgerCommand As SqlCommand = New SqlCommand("Select *  from tblLedger  where  Lid = @lid", ledgerConn)
                ' The buyer's address block is looked up through the invoice's LedgerId. If no
                ' ledger row matches, these fields stay null.
                ledgerCommand.Parameters.AddWithValue("@lid", invoiceReader.Item("LedgerId"))
                Dim ledgerReader As SqlDataReader = ledgerCommand.ExecuteReader
                While ledgerReader.Read
                    invoiceList(0).BuyerDtls.Addr1 = Replace(Replace(ledgerReader.Item("address"), vbCrLf, ","), Environment.NewLine, ",")
                    invoiceList(0).BuyerDtls.Loc = ledgerReader.Item("Area")
                    invoiceList(0).BuyerDtls.Pin = ledgerReader.Item("Pincode")
                    invoiceList(0).BuyerDtls.Stcd = ledgerReader.Item("stateid")
                    invoiceList(0).BuyerDtls.Ph = ledgerReader.Item("MobileNo")
                    invoiceList(0).BuyerDtls.Em = ledgerReader.Item("emailaddress")
                End While
                ledgerConn.Close()

                ' Val returns a Double, which these Decimal properties keep with its fraction, so
                ' 1234.5 stays 1234.5.
                invoiceList(0).ValDtls.AssVal = Val(invoiceReader("GrossAmt"))
                invoiceList(0).ValDtls.IgstVal = Val(invoiceReader("IGSTTotal"))
                invoiceList(0).ValDtls.CgstVal = Val(invoiceReader("CGSTTotal"))
                invoiceList(0).ValDtls.SgstVal = Val(invoiceReader("CGSTTotal"))
                invoiceList(0).ValDtls.CesVal = Val(invoiceReader("Cessontax"))
                invoiceList(0).ValDtls.StCesVal = Val(invoiceReader("Floodcesstot"))
                invoiceList(0).ValDtls.Discount = Val(invoiceReader("ItemDiscountTotal"))
                ' Invoice-level other charges are always written as zero.
                invoiceList(0).ValDtls.OthChrg = 0
                invoiceList(0).ValDtls.RndOffAmt = Val(invoiceReader("roundoff"))
                invoiceList(0).ValDtls.TotInvVal = Val(invoiceReader("Billamt"))

                'InvoiceItems
                Dim itemConn As SqlConnection = New SqlConnection(arguments(0))
                itemConn.Open()
                ' This uses a separate connection because invoiceReader stays open on sqlConn. Rows
                ' come in slno order, which becomes the order of the JSON item list.
                Dim itemCommand As SqlCommand = New SqlCommand("Select *  from tblsalesitem , tblitemmaster   where tblitemmaster.Itemid = tblsalesitem.Itemid  and   invid = @invid order by slno ", itemConn)
                itemCommand.Parameters.AddWithValue("@invid", invoiceReader.Item("Invid"))
                Dim itemReader As SqlDataReader = itemCommand.ExecuteReader
                While itemReader.Read
                    ' Item rows with an empty ItemName are skipped and contribute nothing to the
                    ' item list.
                    If itemReader.Item("ItemName") <> "" Then
                        itemEntry.SlNo = itemReader.Item("Slno")
                        itemEntry.PrdDesc = itemReader.Item("ItemName")
                        itemEntry.IsServc = "N"
                        ' This is a third connection, since itemReader is still open on
                        ' itemConn.
                        Dim hsnConn As SqlConnection = New SqlConnection(arguments(0))
                        hsnConn.Open()
                        Dim hsnCommand As SqlCommand = New SqlCommand("Select hsncode  from tblhsncode  where    hsnid = @hsnid", hsnConn)
                        hsnCommand.Parameters.AddWithValue("@hsnid", itemReader.Item("hsnid"))
                        Dim hsnReader As SqlDataReader = hsnCommand.ExecuteReader
                        While hsnReader.Read
                            ' If no HSN row matches, HsnCd stays Nothing for this fresh ItemList
                            ' and serializes as null. If several rows match, the last one wins.
                            itemEntry.HsnCd = hsnReader.Item("hsncode")
                        End While
                        hsnConn.Close()
                        itemEntry.Qty = Val(itemReader.Item("QTY"))
                        ' Keeps only the text before the first hyphen. For "NOS-Numbers", InStr
                        ' gives 4, so Mid takes 3 characters and yields "NOS".
                        If itemReader.Item("unit").ToString.Contains("-") Then
                            itemEntry.Unit = Mid(itemReader.Item("unit"), 1, InStr(itemReader.Item("unit"), "-") - 1)
                        Else
                            itemEntry.Unit = itemReader.Item("unit")
                        End If

                        itemEntry.UnitPrice = Val(itemReader.Item("rate"))
                        ' For rate-inclusive lines, the discount is added back to the taxable
                        ' amount to give the gross. A taxable amount of 900 with a discount of 100
                        ' gives a TotAmt of 1000. Other lines use the stored Amount.
                        If Val(itemReader.Item("Rateinclusive")) = 1 Then
                            itemEntry.TotAmt = Val(itemReader.Item("ItaxableAmount")) + Val(itemReader.Item("IrateDiscount"))
                        Else
                            itemEntry.TotAmt = Val(itemReader.Item("Amount"))
                        End If
                        itemEntry.Discount = Val(itemReader.Item("IrateDiscount"))
                        itemEntry.PreTaxVal = 0
                        itemEntry.AssAmt = Val(itemReader.Item("ItaxableAmount"))
                        itemEntry.GstRt = Val(itemReader.Item("Taxper"))
                        itemEntry.IgstAmt = Val(itemReader.Item("IGSTTAXAMT"))
                        itemEntry.CgstAmt = Val(itemReader.Item("CGSTTAXAMT"))
                        itemEntry.SgstAmt = Val(itemReader.Item("SGSTTAXAMT"))


                        itemEntry.CesRt = Val(itemReader.Item("IcessPer"))
                        itemEntry.CesAmt = Val(itemReader.Item("Icessontax"))
                        itemEntry.CesNonAdvlAmt = 0
                        itemEntry.StateCesRt = Val(itemReader.Item("IfloodcessPer"))
                        itemEntry.StateCesAmt = Val(itemReader.Item("IfloodcessAmt"))
                        itemEntry.StateCesNonAdvlAmt = 0
                        itemEntry.OthChrg = 0
                        itemEntry.TotItemVal = Val(itemReader.Item("InetAmount"))
                        ' The list stores a reference to itemEntry. A new instance is created
                        ' right after the Add, so the next row does not overwrite an item already
                        ' in the list.
                        invoiceList(0).ItemList.Add(itemEntry)
                        itemEntry = New ItemList
                    End If
                End While
                itemConn.Close()
            End While
            sqlConn.Close()

            ' Only the single root is serialized. The brackets then turn it into a one-element
            ' JSON array.
            Dim Data As String = Newtonsoft.Json.JsonConvert.SerializeObject(invoiceList(0))
            If Data <> "" Then
                Data = "[" & Data & "]"
                Dim fileOp As ClsFileOperation = New ClsFileOperation()
                Try
                    ' A failure to create the folder is swallowed here. The write that follows
                    ' then reports its own error through FileOperation's message box.
                    If Not Directory.Exists("C:\RALNEZOData\EInvoice") Then
                        Directory.CreateDirectory("C:\RALNEZOData\EInvoice")
                    End If
                Catch ex As Exception

                End Try
                ' The name is built from Now.ToString with slashes, backslashes, colons, hyphens
                ' and spaces removed. It therefore depends on the culture's format, has one-second
                ' resolution, and a second run within the same second overwrites the file, since
                ' append is False.
                fileOp.FileOperation("C:\RALNEZOData\EInvoice\EInvoice" & Now.ToString.Replace("/", "").Replace("\", "").Replace(":", "").Replace("-", "").Replace(" ", "") & ".json", False, Data, False)
                ' Passing a folder path to Process.Start opens that folder in the Windows shell.
                Process.Start("C:\RALNEZOData\EInvoice")
            Else
                MsgBox("JSON creation failed", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ' Every failure above, including missing columns and lookup errors, ends here as a
            ' message box. No file is written in that case.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Public property names become JSON keys exactly as spelled. Object-typed properties that are
    ''' never assigned, such as RegRev and EcmGstin, serialize as null.
    ''' </summary>
    Public Class TranDtls
        Public Property TaxSch As String
        Public Property SupTyp As String
        Public Property IgstOnIntra As String
        Public Property RegRev As Object
        Public Property EcmGstin As Object
    End Class

    Public Class DocDtls
        Public Property Typ As String
        Public Property No As String
        Public Property Dt As String
    End Class

    ''' <summary>
    ''' TrdNm and Addr2 are never assigned and appear as null. Ph and Em are set only when the
    ''' company row has non-blank values.
    ''' </summary>
    Public Class SellerDtls
        Public Property Gstin As String
        Public Property LglNm As String
        Public Property TrdNm As Object
        Public Property Addr1 As String
        Public Property Addr2 As Object
        Public Property Loc As String
        Public Property Pin As Integer
        Public Property Stcd As String
        Public Property Ph As Object
        Public Property Em As Object
    End Class

    Public Class BuyerDtls
        Public Property Gstin As String
        Public Property LglNm As String
        Public Property TrdNm As Object
        Public Property Pos As String
        Public Property Addr1 As String
        Public Property Addr2 As Object
        Public Property Loc As String
        Public Property Pin As Long
        Public Property Stcd As String
        Public Property Ph As Object
        Public Property Em As Object
    End Class
    Public Class ValDtls
        ''' <summary>
        ''' Decimal amounts keep the paise of every rupee value placed here.
        ''' </summary>
        Public Property AssVal As Decimal
        Public Property IgstVal As Decimal
        Public Property CgstVal As Decimal
        Public Property SgstVal As Decimal
        Public Property CesVal As Decimal
        Public Property StCesVal As Decimal
        Public Property Discount As Decimal
        Public Property OthChrg As Integer
        Public Property RndOffAmt As Decimal
        Public Property TotInvVal As Decimal
    End Class

    Public Class ItemList
        Public Property SlNo As String
        Public Property PrdDesc As String
        Public Property IsServc As String
        Public Property HsnCd As String
        Public Property Qty As Decimal
        Public Property Unit As String
        Public Property UnitPrice As Decimal
        Public Property TotAmt As Decimal
        Public Property Discount As Decimal
        Public Property PreTaxVal As Integer
        Public Property AssAmt As Decimal
        Public Property GstRt As Decimal
        Public Property IgstAmt As Decimal
        Public Property CgstAmt As Decimal
        Public Property SgstAmt As Decimal
        Public Property CesRt As Decimal
        Public Property CesAmt As Decimal
        Public Property CesNonAdvlAmt As Integer
        Public Property StateCesRt As Decimal
        Public Property StateCesAmt As Decimal
        Public Property StateCesNonAdvlAmt As Integer
        Public Property OthChrg As Integer
        Public Property TotItemVal As Decimal
    End Class
    ''' <summary>
    ''' The nested objects and the item list are created with the root, so Main can assign their
    ''' properties directly without null checks. Version is never assigned and serializes as null.
    ''' </summary>
    Public Class EInvoiceRoot
        Public Property Version As String
        Public Property TranDtls As TranDtls = New TranDtls()
        Public Property DocDtls As DocDtls = New DocDtls()
        Public Property SellerDtls As SellerDtls = New SellerDtls()
        Public Property BuyerDtls As BuyerDtls = New BuyerDtls()
        Public Property ValDtls As ValDtls = New ValDtls()
        Public Property ItemList As New List(Of ItemList)
    End Class

    Public Class ClsFileOperation

        ''' <summary>
        ''' In read mode it returns the whole file text, or shows "File Not Exist" and returns an
        ''' empty string. In write mode it always returns an empty string and overwrites or appends
        ''' according to AppendFile. Errors in either mode are shown in a message box instead of
        ''' being thrown, so callers cannot tell success from failure by the return value.
        ''' </summary>
        Public Function FileOperation(ByVal filename As String, ByVal blnIsRead As Boolean, Optional ByVal WriteString As String = "", Optional ByVal AppendFile As Boolean = False) As String
            Dim returnString As String = ""
            Try

                If blnIsRead = True Then
                    If My.Computer.FileSystem.FileExists(filename) Then
                        Dim sr As New StreamReader(filename)
                        returnString = sr.ReadToEnd
                        sr.Close()
                        sr.Dispose()
                    Else
                        MsgBox("File Not Exist")
                    End If

                Else
                    If AppendFile = True Then
                        Dim sw As New StreamWriter(filename, True)
                        sw.Write(WriteString)
                        sw.Close()
                        sw.Dispose()
                    Else
                        ' StreamWriter with False truncates any existing file before writing,
                        ' using its default UTF-8 encoding.
                        Dim sw As New StreamWriter(filename, False)
                        sw.Write(WriteString)
                        sw.Close()
                        sw.Dispose()
                    End If

                End If
            Catch exStr As Exception
                MsgBox(exStr.Message)
            End Try

            Return returnString

        End Function

    End Class


End Module
