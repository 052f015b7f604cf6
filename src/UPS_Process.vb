' Builds and sends one UPS shipment request for a single batch row, then records the result.
' Before calling processUPSRequest, a caller sets the public fields: d is the batch row read by
' column name, s supplies the service code, account and plant give credentials and company name,
' shippingurl is the endpoint, and IsSupplier picks supplier or regular handling. The method reads
' the row's item lines, writes one SOAP envelope that wraps a packing-slip block and a UPS
' ShipmentRequest, posts it, and parses the reply. An Error element in the reply stores its text
' on the batch row; otherwise tracking and freight are stored, the row is marked Shipped, and a
' SaveShipment object is filled and saved. Each call adds one to responsecount, whatever its
' outcome.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Security
Imports System.Text

''' <summary>
''' UPS Processing class
''' </summary>
Public Class UPS_Process
    Public printstr As String
    Public acsxml As String
    Public shipxml As String
    Public upsfreight As String
    ''' <summary>
    ''' The batch row that the request and the saved shipment read from. It must hold every column
    ''' the method names, such as ID, REQUESTNO, QTY, WEIGHT, batchno and the SHIPFROM and SHIPTO
    ''' columns. A missing column makes the indexer throw, and outside the inner Try blocks that
    ''' ends the call in the outer catch.
    ''' </summary>
    Public d As DataRow
    ''' <summary>
    ''' Read only for SERVICE_LEVEL_CODE, which becomes the UPS service code in the request.
    ''' </summary>
    Public s As DataRow
    ''' <summary>
    ''' Joined into the log file name after REF1, so REF1 "R9" and xcount "3" give
    ''' response_R9_3.xml.
    ''' </summary>
    Public xcount As String = ""
    ''' <summary>
    ''' Starts at zero for each new instance, so a caller that reuses one instance across rows can
    ''' read it as the number of rows attempted.
    ''' </summary>
    Public responsecount As Integer = 0
    Private labelpath As String = "C:\ShippingEngine\Labels\"
    ''' <summary>
    ''' The address the request is posted to. It is separate from account.UPSURL, which only travels
    ''' inside the body as the URL element. An empty or malformed value makes WebRequest.Create
    ''' throw before anything is sent, and the outer catch prints it.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Handed only to the SaveShipment object. The item query and the status updates in this class
    ''' connect through str instead.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' Only its company value is used: as the packing slip's ship-from company with " Inc" added,
    ''' as the bill-to company, and in the saved shipment's ship-from and shipper company fields.
    ''' </summary>
    Public plant As New PLANTADDRESS
    ''' <summary>
    ''' Supplies the URL element, the UPS user name and password in the security header, and the
    ''' account number. That number is used as shipper number, as billed account and as the saved
    ''' ACCOUNT_NUMBER.
    ''' </summary>
    Public account As New Accounts
    Public ubatchid As String = ""
    Public uPLANTID As String = ""
    ''' <summary>
    ''' Copied unchanged into the saved shipment.
    ''' </summary>
    Public CARRIER_ID As String = ""
    ''' <summary>
    ''' Compared after ToUpper with "TRUE", so "true" and "True" both select supplier handling, and
    ''' any other value, the default included, selects the regular path. Supplier handling adds
    ''' batch, supplier and date fields to the packing slip and renames the ship-to party. It also
    ''' adds two reference numbers to each package and updates XCARRIER_SUPPLIER_BATCH_SHIPMENTS
    ''' instead of XCARRIER_BATCH_SHIPMENTS.
    ''' </summary>
    Public IsSupplier As String = ""
    ''' <summary>
    ''' Passed to SaveShipment as it is.
    ''' </summary>
    Public SUPPLIER_PLANTID As String = ""
    ''' <summary>
    ''' Written to the service column in both status updates and to SERVICE_LEVEL_NAME. The UPS
    ''' service code in the request comes from s instead. A Nothing value goes into the updates as
    ''' an empty string.
    ''' </summary>
    Public service As String = ""
    ''' <summary>
    ''' SHIPDATE and SHIPTIME are joined with one space into SHIPDATETIME, EXPECTEDDT and the saved
    ''' SHIP_DATE.
    ''' </summary>
    Public SHIPDATE As String = ""
    Public SHIPTIME As String = ""
    ''' <summary>
    ''' Holds the comma-joined TrackingNumber values from a successful reply, which are handed to
    ''' the saved shipment as TRACKINGNUMS.
    ''' </summary>
    Private strTrackNums As String = String.Empty
    ''' <summary>
    ''' Created once per instance. It is filled on a successful reply, and then its SaveShipment is
    ''' called.
    ''' </summary>
    Private objSaveShipment As New SaveShipment

    ''' <summary>
    ''' Turns a value into text fit for element content. Nothing and DBNull become empty; anything
    ''' else goes through CStr and then SecurityElement.Escape, which replaces &amp;, &lt;, &gt;,
    ''' double quote and apostrophe. For example "A&amp;B &lt;Co&gt;" becomes "A&amp;amp;B
    ''' &amp;lt;Co&amp;gt;". Every row and field value placed in the envelope passes through here,
    ''' so markup characters in names or addresses cannot break the XML.
    ''' </summary>
    Private Shared Function XmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return SecurityElement.Escape(CStr(value))
    End Function
    ''' <summary>
    ''' To Process the UPS Request
    ''' </summary>
    Public Sub processUPSRequest()
        ' Every failure ends inside a Try. An exception outside the inner blocks falls to the
        ' outer catch, which prints it, so the method then returns without updating the row or
        ' saving.
        Try
            Dim updateStatus As String = ""
            Dim strWeight As String = "1.0"
            Dim strHeight As String = ""
            Dim strWidth As String = ""
            Dim strLength As String = ""
            Dim strAtt As String = String.Empty
            Using con1 As New SqlConnection(Module1.str)
                Try
                    Dim dimensionsstr As String = ("select * from XCARRIER_DIMENSION where [DIMENSION_Value]=@dimension")
                    Console.WriteLine()
                    Dim da As New SqlDataAdapter(dimensionsstr, con1)
                    da.SelectCommand.Parameters.AddWithValue("@dimension", d("DIMENSIONS").ToString)
                    Dim ds As New DataSet
                    da.Fill(ds)
                    If ds.Tables(0).Rows.Count > 0 Then
                        Try
                            strWeight = d("TOTALWEIGHT")
                            strWeight = FormatNumber(strWeight, 2)
                        Catch ex As Exception

                        End Try
                        Try
                            strLength = CInt(ds.Tables(0).Rows(0).Item("LENGTH"))
                            strWidth = CInt(ds.Tables(0).Rows(0).Item("WIDTH"))
                            strHeight = CInt(ds.Tables(0).Rows(0).Item("HEIGHT"))
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
            End Using
            ' Holds the item lines for the packing slip. If the query fails, the error is
            ' swallowed and the set has no table. Reading Tables(0) below then throws, that throw
            ' is swallowed too, and PACKAGES goes out empty.
            Dim ds1 As New DataSet
            Using con2 As New SqlClient.SqlConnection(str)
                Try
                    ' Item lines are matched on both the scanned batch and the request number, so
                    ' a batch with several requests lists only the lines of this row's request.
                    Dim sql As String = "SELECT MATERIALID,DESCRIPTION,QTY,NETPRICE,INVOICEAMOUNTTAX FROM XCARRIER_SUPPLIER_BATCH_SHIPMENTS WHERE ScannedBatchID=@batchid AND REQUESTNO=@requestno"
                    Console.WriteLine()
                    Dim da As New SqlClient.SqlDataAdapter(sql, con2)
                    da.SelectCommand.Parameters.AddWithValue("@batchid", d("ScannedBatchID").ToString)
                    da.SelectCommand.Parameters.AddWithValue("@requestno", d("REQUESTNO").ToString)
                    da.Fill(ds1)

                Catch ex As Exception

                End Try

            End Using
            Console.WriteLine("Came for carrier request at ID " & d("ID").ToString & " and delivery number " & d("REQUESTNO").ToString)
            ' The body is a SOAP call to processRequest. Its strContents1 element holds a second,
            ' complete UPS envelope as child markup, not as escaped text, so the whole body must
            ' stay one well-formed XML tree. Inside that inner envelope, a PWC block for the
            ' packing slip comes before the UPS header and body.
            updateStatus = "<soap:Envelope xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">"
            updateStatus += "<soap:Body><processRequest xmlns=""processRequest"">"
            updateStatus += "<strContents1><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:v1=""http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0"" xmlns:v11=""http://www.ups.com/XMLSchema/XOLTWS/Ship/v1.0"" xmlns:v12=""http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0"" xmlns:v13=""http://www.ups.com/XMLSchema/XOLTWS/IF/v1.0"">"
            updateStatus += "<PWC>"
            updateStatus += "<OriginalResponseRequired>1</OriginalResponseRequired>"
            updateStatus += "<PrinterID></PrinterID>"
            ' Only carried inside the body; the HTTP post itself goes to shippingurl.
            updateStatus += "<URL>" & XmlText(account.UPSURL) & "</URL>"
            updateStatus += "<ProxyAddress></ProxyAddress>"
            updateStatus += "<PortNo></PortNo>"
            updateStatus += "<NetWorkID></NetWorkID>"
            updateStatus += "<NetWorkPassword></NetWorkPassword>"
            updateStatus += "<VersionID></VersionID>"
            updateStatus += "<PrintCommercialInvoice></PrintCommercialInvoice>"
            updateStatus += "<ECSReports>"
            updateStatus += "<PackingSlipReport>"
            updateStatus += "<PACKINGSLIP_REQUEST>"
            updateStatus += "<PACKINGSLIPLOGOTYPE>" & XmlText(d("SHIPFROMCOMPANY")) & "</PACKINGSLIPLOGOTYPE>"
            updateStatus += "<TNAME>PACKINGSLIP1</TNAME>"
            ' Supplier rows add their packing-slip type, batch, supplier and date values. Regular
            ' rows send the same elements empty, so the slip has the same element set on both
            ' paths.
            If IsSupplier.ToUpper = "TRUE" Then
                updateStatus += "<PACKINGSLIPIMAGETYPE>" & XmlText(d("PACKINGSLIPTYPE")) & "</PACKINGSLIPIMAGETYPE>"
                updateStatus += "<BATCHID>" & XmlText(d("SCANNEDBATCHID")) & "</BATCHID>"
                updateStatus += "<SUPPLIER_ID>" & XmlText(d("SUPPLIER_ID")) & "</SUPPLIER_ID>"
                updateStatus += "<EXPECTED_DATE>" & XmlText(d("EXPECTED_DELIVERY_DATE")) & "</EXPECTED_DATE>"
                updateStatus += "<ORDER_DATE>" & XmlText(d("ORDER_DATE")) & "</ORDER_DATE>"
            Else
                updateStatus += "<PACKINGSLIPIMAGETYPE></PACKINGSLIPIMAGETYPE>"
                updateStatus += "<SUPPLIER_ID></SUPPLIER_ID>"
                updateStatus += "<BATCHID></BATCHID>"
                updateStatus += "<EXPECTED_DATE></EXPECTED_DATE>"
                updateStatus += "<ORDER_DATE></ORDER_DATE>"
            End If
            updateStatus += "<LOCATIONID></LOCATIONID>"
            updateStatus += "<FORMID>REGULAR</FORMID>"
            ' The packing slip's ship-from company is the plant company plus " Inc", while the
            ' bill-to company below is the plant company alone.
            updateStatus += "<SHIPFROMCOMPANY>" & XmlText(plant.company) & " Inc</SHIPFROMCOMPANY>"
            updateStatus += "<SHIPFROMCONTACT>" & XmlText(d("SHIPFROMCONTACT")) & "</SHIPFROMCONTACT>"
            updateStatus += "<SHIPFROMADDRESS1>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</SHIPFROMADDRESS1>"
            updateStatus += "<SHIPFROMADDRESS2>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</SHIPFROMADDRESS2>"
            updateStatus += "<SHIPFROMADDRESS3></SHIPFROMADDRESS3>"
            updateStatus += "<SHIPFROMCITY>" & XmlText(d("SHIPFROMCITY")) & "</SHIPFROMCITY>"
            updateStatus += "<SHIPFROMSTATE>" & XmlText(d("SHIPFROMSTATE")) & "</SHIPFROMSTATE>"
            updateStatus += "<SHIPFROMCOUNTRY>" & XmlText(d("SHIPFROMCOUNTRY")) & "</SHIPFROMCOUNTRY>"
            updateStatus += "<SHIPFROMZIP>" & XmlText(d("SHIPFROMZIPCODE")) & "</SHIPFROMZIP>"
            updateStatus += "<SHIPFROMPHONE>" & XmlText(d("SHIPFROMPHONE")) & "</SHIPFROMPHONE>"
            updateStatus += "<SHIPTOCOMPANY>" & XmlText(d("SHIPTOCOMPANY")) & "</SHIPTOCOMPANY>"
            updateStatus += "<SHIPTOCONTACT>" & XmlText(d("SHIPTOCONTACT")) & "</SHIPTOCONTACT>"
            updateStatus += "<SHIPTOADDRESS1>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</SHIPTOADDRESS1>"
            updateStatus += "<SHIPTOADDRESS2>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</SHIPTOADDRESS2>"
            updateStatus += "<SHIPTOADDRESS3></SHIPTOADDRESS3>"
            updateStatus += "<SHIPTOCITY>" & XmlText(d("SHIPTOCITY")) & "</SHIPTOCITY>"
            updateStatus += "<SHIPTOSTATE>" & XmlText(d("SHIPTOSTATE")) & "</SHIPTOSTATE>"
            updateStatus += "<SHIPTOCOUNTRY>" & XmlText(d("SHIPTOCOUNTRY")) & "</SHIPTOCOUNTRY>"
            updateStatus += "<SHIPTOZIP>" & XmlText(d("SHIPTOZIPCODE")) & "</SHIPTOZIP>"
            updateStatus += "<SHIPTOPHONE>" & XmlText(d("SHIPTOPHONE")) & "</SHIPTOPHONE>"
            updateStatus += "<Logo1>xCarrier.jpg</Logo1>"
            updateStatus += "<Logo2></Logo2>"
            ' The bill-to block repeats the ship-from contact, address and phone from the row,
            ' with the plant company as name, and PAYMENTTYPE below is Sender.
            updateStatus += "<BILLTOCOMPANY>" & XmlText(plant.company) & "</BILLTOCOMPANY>"
            updateStatus += "<BILLTOCONTACT>" & XmlText(d("SHIPFROMCONTACT")) & "</BILLTOCONTACT>"
            updateStatus += "<BILLTOADDRESS1>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</BILLTOADDRESS1>"
            updateStatus += "<BILLTOADDRESS2>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</BILLTOADDRESS2>"
            updateStatus += "<BILLTOADDRESS3></BILLTOADDRESS3>"
            updateStatus += "<BILLTOCITY>" & XmlText(d("SHIPFROMCITY")) & "</BILLTOCITY>"
            updateStatus += "<BILLTOSTATE>" & XmlText(d("SHIPFROMSTATE")) & "</BILLTOSTATE>"
            updateStatus += "<BILLTOCOUNTRY>" & XmlText(d("SHIPFROMCOUNTRY")) & "</BILLTOCOUNTRY>"
            updateStatus += "<BILLTOZIP>" & XmlText(d("SHIPFROMZIPCODE")) & "</BILLTOZIP>"
            updateStatus += "<BILLTOPHONE>" & XmlText(d("SHIPFROMPHONE")) & "</BILLTOPHONE>"
            ' Both times are SHIPDATE and SHIPTIME joined with a space, so "D" and "T" give "D T".
            updateStatus += "<SHIPDATETIME>" & XmlText(SHIPDATE & " " & SHIPTIME) & "</SHIPDATETIME>"
            updateStatus += "<EXPECTEDDT>" & XmlText(SHIPDATE & " " & SHIPTIME) & "</EXPECTEDDT>"
            updateStatus += "<DELIVERYNO>" & XmlText(d("REQUESTNO")) & "</DELIVERYNO>"
            updateStatus += "<PONO>" & XmlText(d("REQUESTNO")) & "</PONO>"
            updateStatus += "<INVOICENO></INVOICENO>"
            ' Supplier rows fill the sales order number, which also goes into each package's code
            ' 04 reference below.
            If IsSupplier.ToUpper = "TRUE" Then
                updateStatus += "<SALESORDERNUMBER>" & XmlText(d("SALESORDER_NO")) & "</SALESORDERNUMBER>"
            Else
                updateStatus += "<SALESORDERNUMBER></SALESORDERNUMBER>"
            End If
            updateStatus += "<CUSTOMERID>Process</CUSTOMERID>"
            updateStatus += "<SHIPVIACODE></SHIPVIACODE>"
            updateStatus += "<CUSTOMERNO></CUSTOMERNO>"
            updateStatus += "<PICKLIST></PICKLIST>"
            updateStatus += "<PAYMENTTYPE>Sender</PAYMENTTYPE>"
            updateStatus += "<CARRIER>UPS</CARRIER>"
            updateStatus += "<SERVICE>UPS Ground</SERVICE>"
            updateStatus += "<TRACKINGNO></TRACKINGNO>"
            updateStatus += "<SHIPPEDBY>QuabeNix</SHIPPEDBY>"
            ' QTY fills both totals here, and it also sets how many Package elements the UPS
            ' request gets below.
            updateStatus += "<TOTALPACKAGES>" & XmlText(d("QTY")) & "</TOTALPACKAGES>"
            updateStatus += "<TOTALQUANTITY>" & XmlText(d("QTY")) & "</TOTALQUANTITY>"
            ' Type 02 matches the packaging code each Package element is given in the UPS request.
            updateStatus += "<PACKAGETYPE>02</PACKAGETYPE>"
            updateStatus += "<SPECIALSERVICES></SPECIALSERVICES>"
            updateStatus += "<PACKINGLISTNOTES>" & XmlText(d("NOTESORREASON")) & "</PACKINGLISTNOTES>"
            updateStatus += "<RECEIVEDBY>ABC Logistics</RECEIVEDBY>"
            updateStatus += "<CUSTOMERNAME>" & XmlText(d("CUSTOMERNAME")) & "</CUSTOMERNAME>"
            updateStatus += "<PRODUCTNO>" & XmlText(d("MATERIALID")) & "</PRODUCTNO>"
            updateStatus += "<PACKAGES>"
            Try
                ' Adds one ITEMS element per item line, each with SNO 1. No item lines give an
                ' empty PACKAGES element.
                If ds1.Tables(0).Rows.Count > 0 Then
                    For j As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                        updateStatus += "<ITEMS>"
                        updateStatus += "<SNO>1</SNO>"
                        updateStatus += "<PRODUCTNO>" & XmlText(ds1.Tables(0).Rows(j).Item("MATERIALID")) & "</PRODUCTNO>"
                        updateStatus += "<DESCRIPTION>" & XmlText(ds1.Tables(0).Rows(j).Item("DESCRIPTION")) & "</DESCRIPTION>"
                        updateStatus += "<QUANTITY>" & XmlText(ds1.Tables(0).Rows(j).Item("QTY")) & "</QUANTITY>"
                        updateStatus += "<QTYPICKED></QTYPICKED>"
                        updateStatus += "<QTYBO></QTYBO>"
                        updateStatus += "<NETPRICE>" & XmlText(ds1.Tables(0).Rows(j).Item("NETPRICE")) & "</NETPRICE>"
                        updateStatus += "<INVOICEAMOUNTTAX>" & XmlText(ds1.Tables(0).Rows(j).Item("INVOICEAMOUNTTAX")) & "</INVOICEAMOUNTTAX>"
                        updateStatus += "</ITEMS>"
                    Next
                End If
            Catch ex As Exception

            End Try
            updateStatus += "</PACKAGES>"
            updateStatus += "</PACKINGSLIP_REQUEST>"
            updateStatus += "</PackingSlipReport>"
            updateStatus += "</ECSReports>"
            updateStatus += "</PWC>"
            ' The security header carries the account's user name and password, escaped like every
            ' other value.
            updateStatus += "<soapenv:Header>"
            updateStatus += "<v1:UPSSecurity>"
            updateStatus += "<v1:UsernameToken>"
            updateStatus += "<v1:Username>" & XmlText(account.UPSUserid) & "</v1:Username>"
            updateStatus += "<v1:Password>" & XmlText(account.UPSPassword) & "</v1:Password>"
            updateStatus += "</v1:UsernameToken>"
            updateStatus += "<v1:ServiceAccessToken>"
            updateStatus += "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            updateStatus += "</v1:ServiceAccessToken>"
            updateStatus += "</v1:UPSSecurity>"
            updateStatus += "</soapenv:Header>"
            updateStatus += "<soapenv:Body>"
            updateStatus += "<v11:ShipmentRequest>"
            updateStatus += "<v12:Request>"
            updateStatus += "<v12:RequestOption>nonvalidate</v12:RequestOption>"

            updateStatus += "</v12:Request>"
            updateStatus += "<v11:Shipment>"
            ' The row's DESCRIPTION serves as the shipment description and again as each package's
            ' description.
            updateStatus += "<v11:Description>" & XmlText(d("DESCRIPTION")) & "</v11:Description>"
            updateStatus += "<v11:Shipper>"
            updateStatus += "<v11:Name>" & XmlText(d("SHIPFROMCOMPANY")) & "</v11:Name>"
            updateStatus += "<v11:AttentionName>" & XmlText(d("SHIPFROMCONTACT")) & "</v11:AttentionName>"
            updateStatus += "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            updateStatus += "<v11:Phone>"
            updateStatus += "<v11:Number>" & XmlText(d("SHIPFROMPHONE")) & "</v11:Number>"
            updateStatus += "<v11:Extension></v11:Extension>"
            updateStatus += "</v11:Phone>"
            ' The same account number is the shipper number here and the billed account in
            ' PaymentInformation, where the single ShipmentCharge goes to BillShipper.
            updateStatus += "<v11:ShipperNumber>" & XmlText(account.UPSAccount) & "</v11:ShipperNumber>"
            updateStatus += "<v11:FaxNumber></v11:FaxNumber>"
            updateStatus += "<v11:EMailAddress>info@quabenix.example</v11:EMailAddress>"
            updateStatus += "<v11:Address>"
            updateStatus += "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</v11:AddressLine>"
            updateStatus += "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</v11:AddressLine>"
            updateStatus += "<v11:AddressLine></v11:AddressLine>"
            updateStatus += "<v11:City>" & XmlText(d("SHIPFROMCITY")) & "</v11:City>"
            updateStatus += "<v11:StateProvinceCode>" & XmlText(d("SHIPFROMSTATE")) & "</v11:StateProvinceCode>"
            updateStatus += "<v11:PostalCode>" & XmlText(d("SHIPFROMZIPCODE")) & "</v11:PostalCode>"
            updateStatus += "<v11:CountryCode>" & XmlText(d("SHIPFROMCOUNTRY")) & "</v11:CountryCode>"
            updateStatus += "</v11:Address>"
            updateStatus += "</v11:Shipper>"
            updateStatus += "<v11:ShipTo>"
            ' Supplier rows put a composed item and batch label in the ship-to Name and move the
            ' ship-to company to AttentionName, with a trailing space. Regular rows keep the
            ' company as name and the contact as attention.
            If IsSupplier.ToUpper = "TRUE" Then
                ' strAtt also feeds the tname file name below, and it stays empty for regular
                ' rows. For example, MATERIALID "M1", SCANNEDBATCHID "B2" and contact "DOCK" give
                ' " ITEM: M1 BATCH: B2 DOCK".
                strAtt = " ITEM: " & d("MATERIALID") & " BATCH: " & d("SCANNEDBATCHID") & " " & d("SHIPTOCONTACT")
                ' Values longer than 35 characters are cut to their first 34. A 39-character value
                ' becomes 34 characters, and one of exactly 35 is kept whole.
                If strAtt.Length > 35 Then
                    strAtt = strAtt.Substring(0, 34)
                End If
                updateStatus += "<v11:Name>" & XmlText(strAtt) & "</v11:Name>"
                updateStatus += "<v11:AttentionName>" & XmlText(d("SHIPTOCOMPANY")) & " </v11:AttentionName>"
            Else
                updateStatus += "<v11:Name>" & XmlText(d("SHIPTOCOMPANY")) & "</v11:Name>"
                updateStatus += "<v11:AttentionName>" & XmlText(d("SHIPTOCONTACT")) & "</v11:AttentionName>"
            End If


            updateStatus += "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            updateStatus += "<v11:Phone><v11:Number>" & XmlText(d("SHIPTOPHONE")) & "</v11:Number>"
            updateStatus += "<v11:Extension></v11:Extension>"
            updateStatus += "</v11:Phone>"
            updateStatus += "<v11:FaxNumber>"
            updateStatus += "</v11:FaxNumber>"
            updateStatus += "<v11:EMailAddress>shipper@shipping.example</v11:EMailAddress>"
            updateStatus += "<v11:Address>"
            updateStatus += "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</v11:AddressLine>"
            updateStatus += "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</v11:AddressLine>"
            updateStatus += "<v11:AddressLine></v11:AddressLine>"
            updateStatus += "<v11:City>" & XmlText(d("SHIPTOCITY")) & "</v11:City>"
            updateStatus += "<v11:StateProvinceCode>" & XmlText(d("SHIPTOSTATE")) & "</v11:StateProvinceCode>"
            updateStatus += "<v11:PostalCode>" & XmlText(d("SHIPTOZIPCODE")) & "</v11:PostalCode>"
            updateStatus += "<v11:CountryCode>" & XmlText(d("SHIPTOCOUNTRY")) & "</v11:CountryCode>"
            updateStatus += "</v11:Address>"
            updateStatus += "</v11:ShipTo>"
            ' The ShipFrom block repeats the shipper's row values, but with two address lines
            ' rather than three.
            updateStatus += "<v11:ShipFrom>"
            updateStatus += "<v11:Name>" & XmlText(d("SHIPFROMCOMPANY")) & "</v11:Name>"
            updateStatus += "<v11:AttentionName>" & XmlText(d("SHIPFROMCONTACT")) & "</v11:AttentionName>"
            updateStatus += "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            updateStatus += "<v11:Phone><v11:Number>" & XmlText(d("SHIPFROMPHONE")) & "</v11:Number>"
            updateStatus += "<v11:Extension></v11:Extension>"
            updateStatus += "</v11:Phone>"
            updateStatus += "<v11:FaxNumber>"
            updateStatus += "</v11:FaxNumber>"
            updateStatus += "<v11:Address>"
            updateStatus += "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</v11:AddressLine>"
            updateStatus += "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</v11:AddressLine>"
            updateStatus += "<v11:City>" & XmlText(d("SHIPFROMCITY")) & "</v11:City>"
            updateStatus += "<v11:StateProvinceCode>" & XmlText(d("SHIPFROMSTATE")) & "</v11:StateProvinceCode>"
            updateStatus += "<v11:PostalCode>" & XmlText(d("SHIPFROMZIPCODE")) & "</v11:PostalCode>"
            updateStatus += "<v11:CountryCode>" & XmlText(d("SHIPFROMCOUNTRY")) & "</v11:CountryCode>"
            updateStatus += "</v11:Address>"
            updateStatus += "</v11:ShipFrom>"
            updateStatus += "<v11:PaymentInformation>"
            updateStatus += "<v11:ShipmentCharge>"
            updateStatus += "<v11:Type>01</v11:Type>"
            updateStatus += "<v11:BillShipper>"
            updateStatus += "<v11:AccountNumber>" & XmlText(account.UPSAccount) & "</v11:AccountNumber>"
            updateStatus += "</v11:BillShipper>"
            updateStatus += "</v11:ShipmentCharge>"
            updateStatus += "</v11:PaymentInformation>"
            updateStatus += "<v11:ShipmentRatingOptions>"
            updateStatus += "<v11:NegotiatedRatesIndicator>"
            updateStatus += "</v11:NegotiatedRatesIndicator>"
            updateStatus += "</v11:ShipmentRatingOptions>"
            updateStatus += "<v11:Service>"
            ' The service level comes only from s. If s is Nothing, this line throws, the outer
            ' catch prints it, and nothing is sent.
            updateStatus += "<v11:Code>" & XmlText(s("SERVICE_LEVEL_CODE")) & "</v11:Code>"
            updateStatus += "</v11:Service>"
            updateStatus += "<v11:ShipmentServiceOptions>"
            updateStatus += "</v11:ShipmentServiceOptions>"
            ' Adds one Package element per unit of QTY, each with the row's WEIGHT in pounds and
            ' packaging code 02. QTY 3 and WEIGHT 5 give three 5-pound packages. QTY 0 adds none,
            ' and a QTY that cannot convert to an integer throws into the outer catch before
            ' anything is sent.
            For i As Integer = 0 To Convert.ToInt32(d("QTY")) - 1
                updateStatus += "<v11:Package>"
                updateStatus += "<v11:Description>" & XmlText(d("DESCRIPTION")) & "</v11:Description>"
                updateStatus += "<v11:Packaging>"
                updateStatus += "<v11:Code>02</v11:Code>"
                updateStatus += "</v11:Packaging><v11:PackageWeight>"
                updateStatus += "<v11:UnitOfMeasurement>"
                updateStatus += "<v11:Code>LBS</v11:Code>"
                updateStatus += "</v11:UnitOfMeasurement>"
                updateStatus += "<v11:Weight>" & XmlText(d("WEIGHT")) & "</v11:Weight>"
                updateStatus += "</v11:PackageWeight>"

                ' Supplier packages carry two reference numbers: code 03 with the request number
                ' and code 04 with the sales order number.
                If IsSupplier.ToUpper = "TRUE" Then
                    updateStatus += "<v11:ReferenceNumber>"
                    updateStatus += "<v11:Code>03</v11:Code>"
                    updateStatus += "<v11:Value>" & XmlText(d("REQUESTNO")) & "</v11:Value>"
                    updateStatus += "</v11:ReferenceNumber>"
                    updateStatus += "<v11:ReferenceNumber>"
                    updateStatus += "<v11:Code>04</v11:Code>"
                    updateStatus += "<v11:Value>" & XmlText(d("SALESORDER_NO")) & "</v11:Value>"
                    updateStatus += "</v11:ReferenceNumber>"
                End If

                updateStatus += "<v11:PackageServiceOptions>"
                updateStatus += "</v11:PackageServiceOptions>"
                updateStatus += "</v11:Package>"
            Next
            updateStatus += "</v11:Shipment>"
            ' Labels are asked for as GIF images on 4 by 6 stock.
            updateStatus += "<v11:LabelSpecification>"
            updateStatus += "<v11:LabelImageFormat>"
            updateStatus += "<v11:Code>GIF</v11:Code>"
            updateStatus += "</v11:LabelImageFormat>"
            updateStatus += "<v11:LabelStockSize>"
            updateStatus += "<v11:Height>4</v11:Height>"
            updateStatus += "<v11:Width>6</v11:Width>"
            updateStatus += "</v11:LabelStockSize></v11:LabelSpecification>"
            updateStatus += "</v11:ShipmentRequest>"
            updateStatus += "</soapenv:Body>"
            updateStatus += "</soapenv:Envelope>"
            updateStatus += "</strContents1>"
            ' The template name joins the row ID, strAtt with colons turned into underscores, and
            ' the Environment app setting. For ID 57, strAtt " ITEM: M1 BATCH: B2" and Environment
            ' "Prod", it is "XCARRIER_UPS_GIF_57_ ITEM_ M1 BATCH_ B2_Prod.xml". A regular row
            ' gives "XCARRIER_UPS_GIF_57__Prod.xml", and a missing setting adds nothing because VB
            ' joins Nothing as empty text.
            updateStatus += "<tname>" & XmlText("XCARRIER_UPS_GIF_" & d("ID").ToString & "_" & strAtt.Replace(":", "_") & "_" & System.Configuration.ConfigurationManager.AppSettings("Environment") & ".xml") & "</tname>"
            updateStatus += "<isEncript></isEncript>"
            updateStatus += "<opt1>xmlns=""processRequest""</opt1>"
            updateStatus += "<opt3></opt3>"
            updateStatus += "<opt4></opt4>"
            updateStatus += "<opt5></opt5>"
            updateStatus += "<opt6></opt6>"
            updateStatus += "<opt7></opt7>"
            updateStatus += "<opt8></opt8>"
            updateStatus += "<opt9></opt9>"
            updateStatus += "<opt10>Y</opt10>"
            updateStatus += "</processRequest>"
            updateStatus += "</soap:Body>"
            updateStatus += "</soap:Envelope>"
            ' Only WebException is caught here. That covers connection failures and any reply with
            ' a 4xx or 5xx status, which GetResponse raises instead of returning. Any other
            ' exception in this block goes to the outer catch.
            Try
                Console.WriteLine("Just before request at ID " & d("ID").ToString & " and delivery number " & d("REQUESTNO").ToString)
                Dim request As HttpWebRequest = WebRequest.Create(shippingurl)
                ' Redirects are not followed, so a 3xx reply comes back as a normal response whose
                ' status is not OK. It is closed without being read.
                request.AllowAutoRedirect = False
                request.Method = "POST"
                request.ContentType = "text/xml; charset=utf-8"
                ' Opening the request stream starts the connection, so an unreachable host raises
                ' its WebException here, before any bytes are written.
                Dim requestStream As IO.Stream = request.GetRequestStream()
                ' The body is sent in UTF-8, as ContentType declares, so names and addresses keep
                ' characters of any language.
                Dim byteArray As Byte() = Encoding.UTF8.GetBytes(updateStatus)
                requestStream.Write(byteArray, 0, byteArray.Length)
                ' The request stream is closed before GetResponse so the send is complete when the
                ' reply is requested. Any error from the Dispose that follows is ignored.
                requestStream.Close()
                Try
                    requestStream.Dispose()
                Catch ex As Exception

                End Try
                ' Blocks until the reply arrives or the request's timeout passes; a timeout comes
                ' back as a WebException.
                Dim response As HttpWebResponse = request.GetResponse()

                ' Only a 200 reply is read and parsed. Any other returned status skips the whole
                ' block.
                If response.StatusCode = HttpStatusCode.OK Then

                    Dim dataStream As IO.Stream = response.GetResponseStream()

                    ' StreamReader reads the reply as UTF-8 unless it starts with a byte order
                    ' mark for another encoding.
                    Dim encodedReader As New StreamReader(dataStream)
                    Dim data As String = encodedReader.ReadToEnd()
                    encodedReader.Close()
                    encodedReader.Dispose()
                    Dim doc As New XmlDocument
                    ' A body that is not well-formed XML throws XmlException here. That is not a
                    ' WebException, so only the outermost catch takes it and prints it.
                    doc.LoadXml(data)
                    Console.WriteLine("Got response at ID " & d("ID").ToString & " and delivery number " & d("REQUESTNO").ToString)
                    Try
                        ' Appends, not overwrites, the text built above, which at this point is
                        ' still the request envelope, to a file named from REF1 and xcount. A
                        ' missing folder or any other write error is ignored, and processing goes
                        ' on.
                        Using sw As StreamWriter = New StreamWriter("c:\Shipping\xml\response_" & d("REF1") & "_" & xcount & ".xml", True)
                            sw.WriteLine(updateStatus)
                        End Using
                    Catch ex As Exception

                    End Try
                    ' The reply is already parsed into doc, so closing the streams here does not
                    ' affect the element lookups below.
                    Try
                        dataStream.Close()
                        dataStream.Dispose()
                        response.Close()
                        response.Dispose()
                    Catch ex As Exception

                    End Try
                    ' These start empty. A success reply without TotalFreight leaves the freight
                    ' empty in both the update and the saved shipment.
                    Dim UPSFreightAmount As String = ""
                    Dim UPSTracking As String = ""
                    Dim UPSError As String = ""
                    ' GetElementsByTagName matches on the element's full name as written in the
                    ' reply, prefix included, and searches the whole document. Any matching Error
                    ' element selects the error path, and its InnerText joins the text of all its
                    ' child elements.
                    If doc.GetElementsByTagName("Error").Count > 0 Then
                        UPSError = doc.GetElementsByTagName("Error")(0).InnerText
                        ' The log names the row by batchno, while the other log lines use ID and
                        ' REQUESTNO.
                        Console.WriteLine("Error occured for " & d("batchno") & " message -" & UPSError)
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' The error path records carrier, service and error text. It leaves
                            ' status and tracking unchanged and saves no shipment.
                            updateStatus = ("update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set carrier='UPS', service=@service , ERROR_DESC=@errordesc " & " where batchno=@batchno and ID = @id")
                        Else
                            updateStatus = ("update XCARRIER_BATCH_SHIPMENTS set carrier='UPS', service=@service , ERROR_DESC=@errordesc " & " where batchno=@batchno and ID = @id")
                        End If
                        Try
                            ' Both updates connect through str, the same connection string the
                            ' item query used.
                            Using con As New SqlConnection(str)
                                con.Open()
                                Dim cmd As SqlCommand = New SqlCommand(updateStatus, con)
                                cmd.Parameters.AddWithValue("@service", If(service, ""))
                                cmd.Parameters.AddWithValue("@errordesc", UPSError)
                                cmd.Parameters.AddWithValue("@batchno", d("batchno").ToString)
                                ' The ID keeps the row's own type, and batchno is sent as text.
                                cmd.Parameters.AddWithValue("@id", d("ID"))
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                            Console.WriteLine("Updated at ID " & d("ID").ToString & " and delivery number " & d("REQUESTNO").ToString)
                        Catch ex As Exception
                            ' A failed error update is only printed, so the row can keep its
                            ' earlier values with no trace of this reply except the console.
                            Console.WriteLine("Error in update error status" & ex.Message)
                        End Try
                    Else
                        ' If the response has no MasterTracking element, the indexer returns
                        ' Nothing and reading InnerText throws. The outer catch prints that
                        ' exception, so the row gets neither a tracking number nor an error, and
                        ' no shipment is saved.
                        UPSTracking = doc.GetElementsByTagName("MasterTracking")(0).InnerText
                        ' Joins every TrackingNumber in the reply with commas, so three of them
                        ' give "T1,T2,T3".
                        For i As Integer = 0 To doc.GetElementsByTagName("TrackingNumber").Count - 1
                            If strTrackNums.Length = 0 Then
                                strTrackNums = doc.GetElementsByTagName("TrackingNumber")(i).InnerText
                            Else
                                strTrackNums = strTrackNums & "," & doc.GetElementsByTagName("TrackingNumber")(i).InnerText
                            End If
                        Next
                        Try
                            ' The freight text has "USD" removed, so a TotalFreight whose children
                            ' read USD and 12.50 gives "12.50". If the element is missing, the
                            ' error is swallowed and the amount stays empty.
                            UPSFreightAmount = doc.GetElementsByTagName("TotalFreight")(0).InnerText
                            UPSFreightAmount = UPSFreightAmount.Replace("USD", "")
                        Catch ex As Exception

                        End Try
                        Console.WriteLine("Came for Update query at ID " & d("ID").ToString & " and delivery number " & d("REQUESTNO").ToString)
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' The success update clears ERROR_DESC, so a row that failed on an
                            ' earlier run loses its old error text once it ships.
                            updateStatus = ("update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set carrier='UPS', service=@service " & ",ERROR_DESC='',Tracking_No =@tracking,Freight=@freight , status='Shipped' " & " where batchno=@batchno " & " and ID = @id")
                        Else
                            updateStatus = ("update XCARRIER_BATCH_SHIPMENTS set carrier='UPS', service=@service " & ",ERROR_DESC='',Tracking_No =@tracking,Freight=@freight , status='Shipped' " & " where batchno=@batchno " & " and ID = @id")
                        End If
                        ' A failed update is printed but does not stop the save below, so the
                        ' shipment can be saved while the row still lacks its tracking number and
                        ' Shipped status.
                        Try
                            Using con As New SqlConnection(str)
                                con.Open()
                                Dim cmd As SqlCommand = New SqlCommand(updateStatus, con)
                                cmd.Parameters.AddWithValue("@service", If(service, ""))
                                cmd.Parameters.AddWithValue("@tracking", UPSTracking)
                                cmd.Parameters.AddWithValue("@freight", UPSFreightAmount)
                                cmd.Parameters.AddWithValue("@batchno", d("batchno").ToString)
                                cmd.Parameters.AddWithValue("@id", d("ID"))
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                            ' Printed only when the update ran without throwing.
                            Console.WriteLine("Updated shipped status")
                        Catch ex As Exception
                            Console.WriteLine("Error in update shipped status" & ex.Message)
                        End Try
                        ' These assignments sit outside the Try below, so an exception here goes
                        ' to the outer catch. By then the batch row is already updated, and no
                        ' shipment is saved.
                        objSaveShipment.BatchAutoID = d("ID")
                        If Not IsDBNull(d("REQUESTNO")) Then
                            objSaveShipment.DELIVERY_NUM = d("REQUESTNO")
                        End If

                        ' The feeder system name is fixed to "Manual" on every save from this
                        ' path.
                        objSaveShipment.FEEDERSYSTEM_NAME = "Manual"
                        If Not IsDBNull(d("SHIPDATE")) Then
                            objSaveShipment.CREATED_ON = d("SHIPDATE")
                        End If
                        objSaveShipment.CARRIER_DESCRIPTION = "UPS"
                        ' Request numbers starting with "PW" take their third and fourth
                        ' characters as the order type, so "PWSO1234" gives "SO", and a shorter
                        ' number such as "PW1" throws. Other numbers give "PO" for supplier rows
                        ' and "DN" for regular ones.
                        If d("REQUESTNO").ToString.StartsWith("PW") Then
                            objSaveShipment.ORDER_TYPE = d("REQUESTNO").ToString.Substring(2, 2)
                        Else
                            If IsSupplier.ToUpper = "TRUE" Then
                                objSaveShipment.ORDER_TYPE = "PO"
                            Else
                                objSaveShipment.ORDER_TYPE = "DN"
                            End If
                        End If
                        Console.WriteLine("Before save objects fills")
                        ' Any exception while filling the object or saving is printed here. The
                        ' batch row keeps the status the update above gave it either way.
                        Try
                            objSaveShipment.SERVICE_LEVEL_NAME = service
                            objSaveShipment.THIRDPARTY_ACCOUNTNUM = ""
                            objSaveShipment.THIRDPARTY_ZIPCODE = ""
                            objSaveShipment.THIRDPARTY_COUNTRYCODE = ""
                            objSaveShipment.CARRIER_ID = CARRIER_ID
                            ' Each nullable column is copied only when it is not DBNull, so a null
                            ' leaves that property as it was.
                            If Not IsDBNull(d("PO")) Then
                                objSaveShipment.PO = d("PO")
                            End If
                            If Not IsDBNull(d("INVOICENO")) Then
                                objSaveShipment.INVOICE = d("INVOICENO")
                            End If
                            objSaveShipment.REFERENCE = ""
                            If Not IsDBNull(d("REF1")) Then
                                objSaveShipment.REFERENCE1 = d("REF1")
                            End If
                            If Not IsDBNull(d("REF2")) Then
                                objSaveShipment.REFERENCE2 = d("REF2")
                            End If
                            If Not IsDBNull(d("UNITVALUE")) Then
                                objSaveShipment.CUSTOMEVALUE = d("UNITVALUE")
                            End If
                            ' Payment term and code match the Sender payment type sent in the
                            ' packing slip.
                            objSaveShipment.PAYMENT_TERM = "Sender"
                            objSaveShipment.PAYMENT_CODE = "Sender"
                            If Not IsDBNull(d("SHIPTOCOMPANY")) Then
                                objSaveShipment.SHIPTO_COMPANY = d("SHIPTOCOMPANY")
                            End If
                            If Not IsDBNull(d("SHIPTOCONTACT")) Then
                                objSaveShipment.SHIPTO_CONTACT = d("SHIPTOCONTACT")
                            End If
                            If Not IsDBNull(d("SHIPTOADDRESSLINE1")) Then
                                objSaveShipment.SHIPTO_ADDRESSLINE1 = d("SHIPTOADDRESSLINE1")
                            End If
                            If Not IsDBNull(d("SHIPTOADDRESSLINE2")) Then
                                objSaveShipment.SHIPTO_ADDRESSLINE2 = d("SHIPTOADDRESSLINE2")
                            End If
                            If Not IsDBNull(d("SHIPTOADDRESSLINE3")) Then
                                objSaveShipment.SHIPTO_ADDRESSLINE3 = d("SHIPTOADDRESSLINE3")
                            End If
                            If Not IsDBNull(d("SHIPTOCITY")) Then
                                objSaveShipment.SHIPTO_CITY = d("SHIPTOCITY")
                            End If
                            If Not IsDBNull(d("SHIPTOSTATE")) Then
                                objSaveShipment.SHIPTO_STATE = d("SHIPTOSTATE")
                            End If
                            If Not IsDBNull(d("SHIPTOCOUNTRY")) Then
                                objSaveShipment.SHIPTO_COUNTRY = d("SHIPTOCOUNTRY")
                            End If
                            If Not IsDBNull(d("SHIPTOZIPCODE")) Then
                                objSaveShipment.SHIPTO_ZIPCODE = d("SHIPTOZIPCODE")
                            End If
                            If Not IsDBNull(d("SHIPTOPHONE")) Then
                                objSaveShipment.SHIPTO_PHONE = d("SHIPTOPHONE")
                            End If
                            objSaveShipment.SHIPTO_FAX = ""
                            If Not IsDBNull(d("SHIPTOEMAIL")) Then
                                objSaveShipment.SHIPTO_EMAIL = d("SHIPTOEMAIL")
                            End If
                            If Not IsDBNull(d("CUSTOMER_ID")) Then
                                objSaveShipment.COMPANY_ID = d("CUSTOMER_ID")
                            End If
                            If Not IsDBNull(d("PLANT_ID")) Then
                                objSaveShipment.PLANT_ID = d("PLANT_ID")
                            End If

                            ' Company names for ship-from and shipper come from plant, while
                            ' contact and address come from the row.
                            objSaveShipment.SHIPFROM_COMPANY = plant.company
                            If Not IsDBNull(d("SHIPFROMCONTACT")) Then
                                objSaveShipment.SHIPFROM_CONTACT = d("SHIPFROMCONTACT")
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE1")) Then
                                objSaveShipment.SHIPFROM_ADDRESSLINE1 = d("SHIPFROMADDRESSLINE1")
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE2")) Then
                                objSaveShipment.SHIPFROM_ADDRESSLINE2 = d("SHIPFROMADDRESSLINE2")
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE3")) Then
                                objSaveShipment.SHIPFROM_ADDRESSLINE3 = d("SHIPFROMADDRESSLINE3")
                            End If
                            If Not IsDBNull(d("SHIPFROMCITY")) Then
                                objSaveShipment.SHIPFROM_CITY = d("SHIPFROMCITY")
                            End If
                            If Not IsDBNull(d("SHIPFROMSTATE")) Then
                                objSaveShipment.SHIPFROM_STATE = d("SHIPFROMSTATE")
                            End If
                            If Not IsDBNull(d("SHIPFROMCOUNTRY")) Then
                                objSaveShipment.SHIPFROM_COUNTRY = d("SHIPFROMCOUNTRY")
                            End If
                            If Not IsDBNull(d("SHIPFROMZIPCODE")) Then
                                objSaveShipment.SHIPFROM_ZIPCODE = d("SHIPFROMZIPCODE")
                            End If
                            If Not IsDBNull(d("SHIPFROMPHONE")) Then
                                objSaveShipment.SHIPFROM_PHONE = d("SHIPFROMPHONE")
                            End If
                            objSaveShipment.SHIPFROM_FAX = ""
                            If Not IsDBNull(d("SHIPFROMEMAIL")) Then
                                objSaveShipment.SHIPFROM_EMAIL = d("SHIPFROMEMAIL")
                            End If
                            ' Payer fields are left empty, matching the Sender payment term above.
                            objSaveShipment.PAYER_COMPANY = ""
                            objSaveShipment.PAYER_CONTACT = ""
                            objSaveShipment.PAYER_ADDRESSLINE1 = ""
                            objSaveShipment.PAYER_ADDRESSLINE2 = ""
                            objSaveShipment.PAYER_ADDRESSLINE3 = ""
                            objSaveShipment.PAYER_CITY = ""
                            objSaveShipment.PAYER_STATE = ""
                            objSaveShipment.PAYER_COUNTRY = ""
                            objSaveShipment.PAYER_ZIPCODE = ""
                            objSaveShipment.PAYER_PHONE = ""
                            objSaveShipment.PAYER_FAX = ""
                            objSaveShipment.PAYER_EMAIL = ""
                            ' The same account number that was billed in the request.
                            objSaveShipment.ACCOUNT_NUMBER = account.UPSAccount
                            objSaveShipment.COST_CENTER = ""
                            objSaveShipment.SALES_ORDER = ""
                            objSaveShipment.SHIP_PROCESSED_DATE = ""
                            ' QUANTITY takes QTY as read from the row, the same value that set the
                            ' package count in the request.
                            objSaveShipment.QUANTITY = d("QTY")
                            If Not IsDBNull(d("SHIPDATE")) Then
                                ' SHIP_DATE uses the SHIPDATE and SHIPTIME fields, not the row's
                                ' value, but it is set only when the row's SHIPDATE column is not
                                ' null.
                                objSaveShipment.SHIP_DATE = SHIPDATE & " " & SHIPTIME
                            End If

                            objSaveShipment.USER_EMAIL = ""
                            objSaveShipment.LATITUDE = ""
                            objSaveShipment.LONGITUTE = ""
                            objSaveShipment.MODE_OF_TRASPORT = ""
                            objSaveShipment.FEEDERSYSTEM_ID = ""
                            If Not IsDBNull(d("PLANT_NAME")) Then
                                objSaveShipment.PLANT_NAME = d("PLANT_NAME")
                            End If
                            If Not IsDBNull(d("LOGIN_ID")) Then
                                objSaveShipment.CREATED_BY = d("LOGIN_ID")
                            End If
                            objSaveShipment.POD_DATETIME = ""
                            objSaveShipment.POD_SIGNATURE = ""
                            If Not IsDBNull(d("LOGIN_ID")) Then
                                objSaveShipment.LOGIN_ID = d("LOGIN_ID")
                            End If
                            ' TOTAL_WEIGHT receives the row's WEIGHT, the same figure each package
                            ' in the request was given.
                            objSaveShipment.TOTAL_WEIGHT = d("WEIGHT")
                            objSaveShipment.SUPPLIER_ID = ""
                            ' The shipper fields repeat the ship-from values: plant company, then
                            ' the row's contact, address, phone and email.
                            objSaveShipment.SHIPPER_COMPANY = plant.company
                            If Not IsDBNull(d("SHIPFROMCONTACT")) Then
                                objSaveShipment.SHIPPER_CONTACT = d("SHIPFROMCONTACT")
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE1")) Then
                                objSaveShipment.SHIPPER_ADDRESSLINE1 = d("SHIPFROMADDRESSLINE1")
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE2")) Then
                                objSaveShipment.SHIPPER_ADDRESSLINE2 = d("SHIPFROMADDRESSLINE2")
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE3")) Then
                                objSaveShipment.SHIPPER_ADDRESSLINE3 = d("SHIPFROMADDRESSLINE3")
                            End If
                            If Not IsDBNull(d("SHIPFROMCITY")) Then
                                objSaveShipment.SHIPPER_CITY = d("SHIPFROMCITY")
                            End If
                            If Not IsDBNull(d("SHIPFROMSTATE")) Then
                                objSaveShipment.SHIPPER_STATE = d("SHIPFROMSTATE")
                            End If
                            If Not IsDBNull(d("SHIPFROMCOUNTRY")) Then
                                objSaveShipment.SHIPPER_COUNTRY = d("SHIPFROMCOUNTRY")
                            End If
                            If Not IsDBNull(d("SHIPFROMZIPCODE")) Then
                                objSaveShipment.SHIPPER_ZIPCODE = d("SHIPFROMZIPCODE")
                            End If
                            If Not IsDBNull(d("SHIPFROMPHONE")) Then
                                objSaveShipment.SHIPPER_PHONE = d("SHIPFROMPHONE")
                            End If
                            objSaveShipment.SHIPPER_FAX = ""
                            If Not IsDBNull(d("SHIPFROMEMAIL")) Then
                                objSaveShipment.SHIPPER_EMAIL = d("SHIPFROMEMAIL")
                            End If
                            objSaveShipment.RoHS = ""
                            ' The saved record is marked active and shipped, with status code SPD.
                            objSaveShipment.ACTIVE_SHIPMENT = "true"
                            objSaveShipment.SHIPMENT_STATUS = "Shipped"
                            objSaveShipment.STATUS_CODE = "SPD"
                            objSaveShipment.POD_STATUS = "Shipped"
                            ' TRACKING_NUMBER holds the master tracking number, while TRACKINGNUMS
                            ' below holds the comma-joined list.
                            objSaveShipment.TRACKING_NUMBER = UPSTracking
                            objSaveShipment.PICKUPCONFORMATION_NUM = ""
                            ' Published and discount freight both get the one TotalFreight amount.
                            objSaveShipment.PUBLISHED_FREIGHT = UPSFreightAmount
                            objSaveShipment.DISCOUNT_FREIGHT = UPSFreightAmount
                            ' This is the only place the connectionstring field is used; the
                            ' object receives it before SaveShipment runs.
                            objSaveShipment.connectionstring = connectionstring
                            If Not IsDBNull(d("DESCRIPTION")) Then
                                objSaveShipment.DESCRIPTION = d("DESCRIPTION")
                            End If
                            If Not IsDBNull(d("MATERIALID")) Then
                                objSaveShipment.strItemNumber = d("MATERIALID")
                            End If

                            objSaveShipment.TRACKINGNUMS = strTrackNums
                            ' The raw IsSupplier text is passed on, not the upper-cased comparison
                            ' result.
                            objSaveShipment.ISSupplier = IsSupplier
                            objSaveShipment.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            If Not IsDBNull(d("NOTESORREASON")) Then
                                objSaveShipment.NOTES = d("NOTESORREASON")
                            End If

                            ' The parsed reply is handed over whole, so SaveShipment can read any
                            ' element of it.
                            objSaveShipment.XMLForDcos = doc
                            Console.WriteLine("Before save call")

                            ' Called last, after every property above is set, and only on the
                            ' success path.
                            objSaveShipment.SaveShipment()

                        Catch ex As Exception
                            Console.WriteLine("exception in Save objects" & ex.Message)
                        End Try

                    End If
                End If
                ' A response other than 200 is closed here; a 200 one was closed above.
                response.Close()
            Catch ex As System.Net.WebException
                ' The status is printed as its WebExceptionStatus number, such as 2 for a connect
                ' failure, 7 for a reply with an error status and 14 for a timeout.
                Console.WriteLine("Web exception occured for " & d("ID").ToString & _
                              " and delivery number " & d("REQUESTNO").ToString & " Exception is " & _
                              ex.Message & " Code is " & CInt(ex.Status))
            End Try
        Catch ex As Exception
            ' This catch receives any other exception, such as a missing row column, an XML parse
            ' error or a failed conversion. When the throw comes before the status updates, the
            ' row is left unchanged.
            Console.WriteLine("Exception in UPS request " & ex.Message)
        End Try
        ' This runs after the outer Try, so it counts every call, whatever the outcome, including
        ' calls that ended in an exception.
        responsecount = responsecount + 1
    End Sub

End Class
