' Books and voids single carrier shipments for one batch row by posting hand-built SOAP envelopes
' to the gateway at shippingurl and writing the outcome back to SQL Server. The caller fills the
' public fields first. connectionstring, shippingurl, plant, account, service and d are needed for
' booking, and voiding also reads TrackingNo and IsSupplier. processShipment_SOAP reads the
' package size from XCARRIER_DIMENSION, wraps a label layout, a packing slip and a UPS
' ShipmentRequest in one processRequest call, and stores the tracking number, freight and status
' on the row. voidShipment_SOAP sends a VoidShipmentRequest for TrackingNo, records the outcome
' and, on success, closes the supplier shipment. Neither method returns a result:
' processShipment_SOAP prints failures to the console and voidShipment_SOAP drops them, so
' outcomes show only in the database.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Security
Public Class WMS_UPS
    ''' <summary>
    ''' Gateway endpoint that both methods POST to; it is read at call time, so it must be set
    ''' before either call.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Used for the dimension lookup and for every status update; each query opens its own
    ''' connection from it.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' Shipper and ship-from data: company, contact, phone, address lines, city, state, zip and
    ''' country go into the label, the Shipper block and the ShipFrom block.
    ''' </summary>
    Public plant As New PLANTADDRESS
    ''' <summary>
    ''' Carrier credentials and settings: UPSURL goes into the gateway options, UPSUserid and
    ''' UPSPassword go into the security header, and UPSAccount is both the shipper number and the
    ''' billed account.
    ''' </summary>
    Public account As New Accounts
    ''' <summary>
    ''' Appears only in the console message when a shipment request fails.
    ''' </summary>
    Public ubatchid As String = ""
    Public uPLANTID As String = ""
    Public s As String = ""

    ''' <summary>
    ''' Raw carrier service code, sent as the Service Code; "03" is the one code that also gets a
    ''' display name on the packing slip.
    ''' </summary>
    Public service As String = ""
    Dim url As String = shippingurl
    Dim str As String = connectionstring
    Dim lindex As String = ""
    ''' <summary>
    ''' The batch row being shipped or voided; its named columns feed the addresses and keys, and
    ''' column 19 by position holds the dimension ID.
    ''' </summary>
    Public d As DataRow
    ''' <summary>
    ''' Shipment number that voidShipment_SOAP cancels; it must also match the row's tracking_no, or
    ''' the status update changes nothing.
    ''' </summary>
    Public TrackingNo As String = ""
    ''' <summary>
    ''' Compared as "TRUE" in any letter case to choose the supplier batch table when voiding.
    ''' </summary>
    Public IsSupplier As String = ""
    Public SUPPLIER_PLANTID As String = ""
    Dim objSaveShipment As New SaveShipment
    ''' <summary>
    ''' Turns any value into text that is safe inside an XML element. Convert.ToString gives an
    ''' empty string for Nothing or DBNull, and SecurityElement.Escape replaces &amp;, &lt;, &gt;,
    ''' quote and apostrophe with entities, so a company named A&amp;B is sent as A&amp;amp;B.
    ''' </summary>
    Private Shared Function XmlText(ByVal value As Object) As String
        Return SecurityElement.Escape(Convert.ToString(value))
    End Function
    ''' <summary>
    ''' Builds an ISO-like timestamp from a month/day/year string plus the current clock time. The
    ''' time of day always comes from Now, never from sdate.
    ''' </summary>
    Public Function getDate(ByVal sdate As String)
        ' Needs at least three parts split on "/", in the order month, day, year; fewer parts
        ' throw IndexOutOfRangeException and extra parts are ignored.
        Dim s As String() = sdate.Split("/")
        Dim y As String = s(2)
        Dim m As String = s(0)
        Dim d As String = s(1)
        Dim h As String = Now.Hour
        Dim mi As String = Now.Minute
        Dim se As String = Now.Second
        ' Padding applies only to a one-character part, so "03" stays as it is; Val("") is 0, so
        ' an empty part becomes "0".
        If Val(m) < 10 Then
            If m.Length < 2 Then
                m = "0" + m
            End If
        End If
        If Val(d) < 10 Then
            If d.Length < 2 Then
                d = "0" + d
            End If
        End If
        ' Hour, minute and second are padded whenever they are under 10, so an hour of 9 becomes
        ' "09".
        If Val(h) < 10 Then
            h = "0" + h
        End If
        If Val(mi) < 10 Then
            mi = "0" + mi
        End If
        If Val(se) < 10 Then
            se = "0" + se
        End If
        ' The year part is copied unchanged, so "3/7/yyyy" at 9:05:02 gives "yyyy-03-07T09:05:02".
        Return y + "-" + m + "-" + d + "T" + h + ":" + mi + ":" + se
    End Function
    ''' <summary>
    ''' Looks up the package size, builds the nested request, posts it, and on an HTTP 200 reply
    ''' writes the tracking number, freight and status to XCARRIER_BATCH_SHIPMENTS for d's batchno
    ''' and ID.
    ''' </summary>
    Public Sub processShipment_SOAP()
        ' This local variable shadows the field. Only code "03" gets a name; any other code leaves
        ' it empty. It is used only in the packing slip SERVICE element, while Me.service supplies
        ' the raw code.
        Dim service As String = ""
        Try
            If Me.service = "03" Then
                service = "UPS Ground"
            End If
        Catch ex As Exception

        End Try
        ' These are the defaults if the dimension lookup finds nothing or fails: a weight of
        ' "1.0", and an empty length, which leaves out the Dimensions block.
        Dim weight As String = "1.0"
        Dim length As String = ""
        Dim width As String = ""
        Dim height As String = ""
        Try
            Try
                '' PackageSpiecifiactions
                Dim str_sql As String = "select * from XCARRIER_DIMENSION where [DIMENSION_ID]=@dimensionid"
                Dim ds As New DataSet()
                Using con As New SqlConnection(connectionstring)
                    Dim da As New SqlDataAdapter(str_sql, con)
                    ' The dimension ID is taken by position 19, so the column order of d matters.
                    ' A row with fewer than 20 columns throws, and the catch below keeps the
                    ' defaults.
                    da.SelectCommand.Parameters.AddWithValue("@dimensionid", Convert.ToString(d.ItemArray(19)))
                    da.Fill(ds)
                    ' Only the first matching dimension row is used.
                    If ds.Tables(0).Rows.Count > 0 Then
                        Try
                            ' weight is a String, so the Double converts back to text, and
                            ' FormatNumber makes it two decimals: 2.5 becomes "2.50". A DBNull
                            ' WEIGHT throws and keeps "1.0".
                            weight = CDbl(ds.Tables(0).Rows(0)("WEIGHT"))
                            weight = FormatNumber(weight, 2)
                        Catch ex As Exception

                        End Try
                        Try
                            ' CInt rounds halves to even, so 10.5 becomes 10 and 11.5 becomes 12.
                            ' The three conversions run in order, so a DBNull WIDTH leaves length
                            ' set but width and height empty, and the Dimensions block below is
                            ' then dropped.
                            length = CInt(ds.Tables(0).Rows(0)("LENGTH"))
                            width = CInt(ds.Tables(0).Rows(0)("WIDTH"))
                            height = CInt(ds.Tables(0).Rows(0)("HEIGHT"))
                        Catch ex As Exception

                        End Try

                    End If
                End Using
            Catch ex As Exception

            End Try

            ' The outer envelope is a processRequest call. Its strContents1 carries the inner
            ' carrier envelope as child elements, followed by the tname file name and the opt1 to
            ' opt10 flags.
            Dim xmlRequest As String = ""
            xmlRequest += "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'  xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>"
            xmlRequest += "<soap:Body>"
            xmlRequest += "<processRequest xmlns='processRequest'>"
            xmlRequest += "<strContents1>"
            xmlRequest += "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v1='http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0' xmlns:v11='http://www.ups.com/XMLSchema/XOLTWS/Ship/v1.0' xmlns:v12='http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0' xmlns:v13='http://www.ups.com/XMLSchema/XOLTWS/IF/v1.0'>"
            ' Inside the inner envelope, this PWC block comes before soapenv:Header and holds
            ' gateway options, the label layout and the packing slip.
            xmlRequest += "<PWC xmlns='processRequest'>"
            xmlRequest += "<OriginalResponseRequired>1</OriginalResponseRequired>"
            xmlRequest += "<PrinterID></PrinterID>"
            xmlRequest += "<URL>" & XmlText(account.UPSURL) & "</URL>"
            xmlRequest += "<ProxyAddress />"
            xmlRequest += "<PortNo />"
            xmlRequest += "<NetWorkID />"
            xmlRequest += "<NetWorkPassword />"
            xmlRequest += "<VersionID />"
            xmlRequest += "<PrintCommercialInvoice />"
            ' Each PWC inside PWLabel is one drawing instruction, of TYPE STRING, LINE or BARCODE,
            ' with pixel coordinates. Ship-from text sits in the left column at X=30, ship-to text
            ' in the right column at X=420, and rows step 30 down from Y=30.
            Dim shipFromStr As String = ""
            shipFromStr += "<PWLabel>" & vbNewLine
            shipFromStr += "<PRINTERID></PRINTERID>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>Ship From:</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>30</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>" & XmlText(plant.company) & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>60</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>" & XmlText(plant.streetAddress1) & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>90</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>" & XmlText(plant.city) & ", " & XmlText(plant.state) & "   " & XmlText(plant.zipcode) & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>120</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>Ship To:</VALUE>"
            shipFromStr += "<X>420</X>"
            shipFromStr += "<Y>30</Y>"
            shipFromStr += "</PWC>"

            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</VALUE>"
            shipFromStr += "<X>420</X>"
            shipFromStr += "<Y>60</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>" & XmlText(d("SHIPTOADDRESSLINE2")) & vbNewLine & "" & "</VALUE>"
            shipFromStr += "<X>420</X>"
            shipFromStr += "<Y>90</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>" & XmlText(d("SHIPTOCITY")) & ", " & XmlText(d("SHIPTOSTATE")) & "  " & XmlText(d("SHIPTOZIPCODE")) & "</VALUE>"
            shipFromStr += "<X>420</X>"
            shipFromStr += "<Y>120</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            ' The country is fixed as US, here and in the ShipTo address.
            shipFromStr += "<VALUE>US</VALUE>"
            shipFromStr += "<X>420</X>"
            shipFromStr += "<Y>150</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>24</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>Customer: " & XmlText(d("SHIPTOADDRESSLINE1")) & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>560</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>24</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"
            ' The customer order label carries no number.
            shipFromStr += "<VALUE>Customer Order # : " & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>620</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>24</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"

            ' The column name "S# O# #" is looked up exactly as written.
            shipFromStr += "<VALUE>WM.com PO #: " & XmlText(d("S# O# #")) & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>680</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>REGULAR</STYLE>"
            shipFromStr += "</FONT>"
            ' The processing date comes from the clock as M/D/YYYY with no zero padding.
            shipFromStr += "<VALUE>Processing Date: " & Now.Month & "/" & Now.Day & "/" & Now.Year & "</VALUE>"
            shipFromStr += "<X>30</X>"
            shipFromStr += "<Y>740</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>25</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"
            shipFromStr += "<VALUE>Wal-Mart Associate Scan ASN Below</VALUE>"
            shipFromStr += "<X>90</X>"
            shipFromStr += "<Y>800</Y>"
            shipFromStr += "</PWC>"
            ' These LINE elements frame the page: edges at X 10 and 790 and at Y 10 and 1190, a
            ' divider at X=400 from Y 10 to 320 between the from and to columns, and rules across
            ' the page at Y 320, 560 and 880.
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>10</X>"
            shipFromStr += "<Y>10</Y>"
            shipFromStr += "<X1>790</X1>"
            shipFromStr += "<Y1>10</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>10</X>"
            shipFromStr += "<Y>1190</Y>"
            shipFromStr += "<X1>790</X1>"
            shipFromStr += "<Y1>1190</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>790</X>"
            shipFromStr += "<Y>10</Y>"
            shipFromStr += "<X1>790</X1>"
            shipFromStr += "<Y1>1190</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>10</X>"
            shipFromStr += "<Y>10</Y>"
            shipFromStr += "<X1>10</X1>"
            shipFromStr += "<Y1>1190</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>400</X>"
            shipFromStr += "<Y>10</Y>"
            shipFromStr += "<X1>400</X1>"
            shipFromStr += "<Y1>320</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>10</X>"
            shipFromStr += "<Y>320</Y>"
            shipFromStr += "<X1>790</X1>"
            shipFromStr += "<Y1>320</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>10</X>"
            shipFromStr += "<Y>560</Y>"
            shipFromStr += "<X1>790</X1>"
            shipFromStr += "<Y1>560</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>LINE</TYPE>"
            shipFromStr += "<SIZE>4</SIZE>"
            shipFromStr += "<X>10</X>"
            shipFromStr += "<Y>880</Y>"
            shipFromStr += "<X1>790</X1>"
            shipFromStr += "<Y1>880</Y1>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>STRING</TYPE>"
            shipFromStr += "<FONT>"
            shipFromStr += "<NAME>ARIAL</NAME>"
            shipFromStr += "<SIZE>20</SIZE>"
            shipFromStr += "<STYLE>BOLD</STYLE>"
            shipFromStr += "</FONT>"
            ' The same fixed value is printed as text at 240,960 and as a 700 by 160 barcode at
            ' 40,1000. It also appears between asterisks in the ASN element.
            shipFromStr += "<VALUE>00001719210002873894</VALUE>"
            shipFromStr += "<X>240</X>"
            shipFromStr += "<Y>960</Y>"
            shipFromStr += "</PWC>"
            shipFromStr += "<PWC>"
            shipFromStr += "<TYPE>BARCODE</TYPE>"
            shipFromStr += "<VALUE>00001719210002873894</VALUE>"
            shipFromStr += "<X>40</X>"
            shipFromStr += "<Y>1000</Y>"
            shipFromStr += "<WIDTH>700</WIDTH>"
            shipFromStr += "<HEIGHT>160</HEIGHT>"
            shipFromStr += "</PWC>"
            shipFromStr += "</PWLabel>"
            xmlRequest += shipFromStr
            ' Packing slip data: the order-by fields, order number and totals are empty, and there
            ' is one fixed item line.
            xmlRequest += "<ECSReports>"
            xmlRequest += "<WalmartPackingSlipReport>"
            xmlRequest += "<WalmartPACKINGSLIP>"
            xmlRequest += "<ORDERBYCOMPANY></ORDERBYCOMPANY>"
            xmlRequest += "<ORDERBYADDRESS1></ORDERBYADDRESS1>"
            xmlRequest += "<ORDERBYADDRESS2></ORDERBYADDRESS2>"
            xmlRequest += "<ORDERBYCITY></ORDERBYCITY>"
            xmlRequest += "<ORDERBYSTATE></ORDERBYSTATE>"
            xmlRequest += "<ORDERBYCOUNTRY></ORDERBYCOUNTRY>"
            xmlRequest += "<ORDERBYZIP></ORDERBYZIP>"
            xmlRequest += "<SHIPTOCOMPANY>" & XmlText(d("SHIPTOCOMPANY")) & "</SHIPTOCOMPANY>"
            ' SHIPTOADDRESS1 keeps a trailing space after the escaped value.
            xmlRequest += "<SHIPTOADDRESS1>" & XmlText(d("SHIPTOADDRESSLINE1")) & " </SHIPTOADDRESS1>"
            xmlRequest += "<SHIPTOADDRESS2>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</SHIPTOADDRESS2>"
            xmlRequest += "<SHIPTOCITY>" & XmlText(d("SHIPTOCITY")) & "</SHIPTOCITY>"
            xmlRequest += "<SHIPTOSTATE>" & XmlText(d("SHIPTOSTATE")) & "</SHIPTOSTATE>"
            xmlRequest += "<SHIPTOCOUNTRY>US</SHIPTOCOUNTRY>"
            xmlRequest += "<SHIPTOZIP>" & XmlText(d("SHIPTOZIPCODE")) & "</SHIPTOZIP>"
            ' SHIPDATE is Date.Now in the current culture's default text format, not getDate's
            ' format.
            xmlRequest += "<SHIPDATE>" & Date.Now & "</SHIPDATE>"
            xmlRequest += "<PONO>" & XmlText(d("PO")) & "</PONO>"
            xmlRequest += "<ORDERNO>" & "" & "</ORDERNO>"
            xmlRequest += "<CARRIER>" & "UPS" & "</CARRIER>"
            ' This value is not escaped; it is either empty or "UPS Ground".
            xmlRequest += "<SERVICE>" & service & "</SERVICE>"
            xmlRequest += "<SUBTOTAL></SUBTOTAL>"
            xmlRequest += "<SHIPPINGHANDLING>0.00</SHIPPINGHANDLING>"
            xmlRequest += "<SALESTAX></SALESTAX>"
            xmlRequest += "<SHIPMENTTOTAL></SHIPMENTTOTAL>"
            xmlRequest += "<ASN>*00001719210002873894*</ASN>"
            xmlRequest += "<RETURNBARCODE>*022319508101198*</RETURNBARCODE>"
            xmlRequest += "<PACKAGES>"
            xmlRequest += "<ITEMS>"
            xmlRequest += "<QUANTITY>1</QUANTITY>"
            xmlRequest += "<MODEL>1</MODEL>"
            xmlRequest += "<ITEMNO>1</ITEMNO>"
            xmlRequest += "<ITEMDESCRIPTION>Des</ITEMDESCRIPTION>"
            xmlRequest += "<UNITPRICE></UNITPRICE>"
            xmlRequest += "<TOTALPRICE></TOTALPRICE>"
            xmlRequest += "</ITEMS>"
            xmlRequest += "</PACKAGES>"
            xmlRequest += "</WalmartPACKINGSLIP>"
            xmlRequest += "</WalmartPackingSlipReport>"
            xmlRequest += "</ECSReports>"
            xmlRequest += "</PWC>"
            ' The security header takes the user ID and password from account, escaped.
            xmlRequest += "<soapenv:Header>"
            xmlRequest += "<v1:UPSSecurity>"
            xmlRequest += "<v1:UsernameToken>"
            xmlRequest += "<v1:Username>" & XmlText(account.UPSUserid) & "</v1:Username>"
            xmlRequest += "<v1:Password>" & XmlText(account.UPSPassword) & "</v1:Password>"
            xmlRequest += "</v1:UsernameToken>"
            xmlRequest += "<v1:ServiceAccessToken>"
            xmlRequest += "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            xmlRequest += "</v1:ServiceAccessToken>"
            xmlRequest += "</v1:UPSSecurity>"
            xmlRequest += "</soapenv:Header>"
            xmlRequest += "<soapenv:Body>"
            xmlRequest += "<v11:ShipmentRequest>"
            xmlRequest += "<v12:Request>"
            ' The nonvalidate option is sent as the request option.
            xmlRequest += "<v12:RequestOption>nonvalidate</v12:RequestOption>"
            xmlRequest += "</v12:Request>"
            xmlRequest += "<v11:Shipment>"
            xmlRequest += "<v11:Description>products</v11:Description>"
            ' Shipper and ShipFrom are both filled from plant, and ShipperNumber is
            ' account.UPSAccount.
            xmlRequest += "<v11:Shipper>"
            xmlRequest += "<v11:Name>" & XmlText(plant.company) & "</v11:Name>"
            xmlRequest += "<v11:AttentionName>" & XmlText(plant.contact) & "</v11:AttentionName>"
            xmlRequest += "<v11:TaxIdentificationNumber />"
            xmlRequest += "<v11:Phone>"
            xmlRequest += "<v11:Number>" & XmlText(plant.Phone) & "</v11:Number>"
            xmlRequest += "<v11:Extension />"
            xmlRequest += "</v11:Phone>"
            xmlRequest += "<v11:ShipperNumber>" & XmlText(account.UPSAccount) & "</v11:ShipperNumber>"
            xmlRequest += "<v11:FaxNumber />"
            xmlRequest += "<v11:EMailAddress />"
            xmlRequest += "<v11:Address>"
            xmlRequest += "<v11:AddressLine>" & XmlText(plant.streetAddress1) & "</v11:AddressLine>"
            xmlRequest += "<v11:AddressLine>" & XmlText(plant.streetAddress2) & "</v11:AddressLine>"
            xmlRequest += "<v11:AddressLine />"
            xmlRequest += "<v11:City>" & XmlText(plant.city) & "</v11:City>"
            xmlRequest += "<v11:StateProvinceCode>" & XmlText(plant.state) & "</v11:StateProvinceCode>"
            xmlRequest += "<v11:PostalCode>" & XmlText(plant.zipcode) & "</v11:PostalCode>"
            xmlRequest += "<v11:CountryCode>" & XmlText(plant.country) & "</v11:CountryCode>"
            xmlRequest += "</v11:Address>"
            xmlRequest += "</v11:Shipper>"
            xmlRequest += "<v11:ShipTo>"
            xmlRequest += "<v11:Name>" & XmlText(d("SHIPTOCOMPANY")) & "</v11:Name>"
            xmlRequest += "<v11:AttentionName>" & XmlText(d("SHIPTOCONTACT")) & "</v11:AttentionName>"
            xmlRequest += "<v11:TaxIdentificationNumber />"
            xmlRequest += "<v11:Phone>"
            ' The ship-to phone is a fixed ten-digit value, not a value from d.
            xmlRequest += "<v11:Number>9999999999</v11:Number>"
            xmlRequest += "<v11:Extension />"
            xmlRequest += "</v11:Phone>"
            xmlRequest += "<v11:FaxNumber />"
            xmlRequest += "<v11:EMailAddress />"
            xmlRequest += "<v11:Address>"
            xmlRequest += "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</v11:AddressLine>"
            xmlRequest += "<v11:AddressLine >" & XmlText(d("SHIPTOADDRESSLINE2")) & "</v11:AddressLine>"
            xmlRequest += "<v11:AddressLine />"
            xmlRequest += "<v11:City>" & XmlText(d("SHIPTOCITY")) & "</v11:City>"
            xmlRequest += "<v11:StateProvinceCode>" & XmlText(d("SHIPTOSTATE")) & "</v11:StateProvinceCode>"
            xmlRequest += "<v11:PostalCode>" & XmlText(d("SHIPTOZIPCODE")) & "</v11:PostalCode>"
            xmlRequest += "<v11:CountryCode>US</v11:CountryCode>"
            xmlRequest += "</v11:Address>"
            xmlRequest += "</v11:ShipTo>"
            xmlRequest += "<v11:ShipFrom>"
            xmlRequest += "<v11:Name>" & XmlText(plant.company) & "</v11:Name>"
            xmlRequest += "<v11:AttentionName>" & XmlText(plant.contact) & "</v11:AttentionName>"
            xmlRequest += "<v11:TaxIdentificationNumber />"
            xmlRequest += "<v11:Phone>"
            xmlRequest += "<v11:Number>" & XmlText(plant.Phone) & "</v11:Number>"
            xmlRequest += "<v11:Extension />"
            xmlRequest += "</v11:Phone>"
            xmlRequest += "<v11:FaxNumber />"
            xmlRequest += "<v11:Address>"
            xmlRequest += "<v11:AddressLine>" & XmlText(plant.streetAddress1) & "</v11:AddressLine>"
            xmlRequest += "<v11:AddressLine>" & XmlText(plant.streetAddress2) & "</v11:AddressLine>"
            xmlRequest += "<v11:City>" & XmlText(plant.city) & "</v11:City>"
            xmlRequest += "<v11:StateProvinceCode>" & XmlText(plant.state) & "</v11:StateProvinceCode>"
            xmlRequest += "<v11:PostalCode>" & XmlText(plant.zipcode) & "</v11:PostalCode>"
            xmlRequest += "<v11:CountryCode>" & XmlText(plant.country) & "</v11:CountryCode>"
            xmlRequest += "</v11:Address>"
            xmlRequest += "</v11:ShipFrom>"
            xmlRequest += "<v11:PaymentInformation>"
            xmlRequest += "<v11:ShipmentCharge>"
            ' Charge type 01 is billed to the shipper account held in account.UPSAccount.
            xmlRequest += "<v11:Type>01</v11:Type>"
            xmlRequest += "<v11:BillShipper>"
            xmlRequest += "<v11:AccountNumber>" & XmlText(account.UPSAccount) & "</v11:AccountNumber>"
            xmlRequest += "</v11:BillShipper>"
            xmlRequest += "</v11:ShipmentCharge>"
            xmlRequest += "</v11:PaymentInformation>"
            xmlRequest += "<v11:ShipmentRatingOptions>"
            xmlRequest += "<v11:NegotiatedRatesIndicator />"
            xmlRequest += "</v11:ShipmentRatingOptions>"
            xmlRequest += "<v11:Service>"
            ' The raw service code goes here, escaped, whatever its value.
            xmlRequest += "<v11:Code>" & XmlText(Me.service) & "</v11:Code>"
            xmlRequest += "</v11:Service>"
            xmlRequest += "<v11:ShipmentServiceOptions />"
            xmlRequest += "<v11:Package>"
            xmlRequest += "<v11:Description>Products</v11:Description>"
            xmlRequest += "<v11:Packaging>"
            xmlRequest += "<v11:Code>02</v11:Code>"
            xmlRequest += "</v11:Packaging>"

            ' The Dimensions block is added only when the lookup set length. Width or height left
            ' empty makes CInt("") throw, and the catch then drops the whole block rather than
            ' sending part of it.
            Dim dimstring As String = ""
            Try
                If length <> "" Then
                    dimstring += "<v11:Dimensions>"
                    dimstring += "<v11:UnitOfMeasurement>"
                    dimstring += "<v11:Code>IN</v11:Code>"
                    dimstring += "</v11:UnitOfMeasurement>"
                    dimstring += "<v11:Length>" & CInt(length) & "</v11:Length>"
                    dimstring += "<v11:Width>" & CInt(width) & "</v11:Width>"
                    dimstring += "<v11:Height>" & CInt(height) & "</v11:Height>"
                    dimstring += "</v11:Dimensions>"
                End If
            Catch ex As Exception
                dimstring = ""
            End Try

            xmlRequest += dimstring
            xmlRequest += "<v11:PackageWeight>"
            xmlRequest += "<v11:UnitOfMeasurement>"
            xmlRequest += "<v11:Code>LBS</v11:Code>"
            xmlRequest += "</v11:UnitOfMeasurement>"
            ' The weight is sent in pounds, either the looked-up value with two decimals or the
            ' "1.0" default.
            xmlRequest += "<v11:Weight>" & XmlText(weight) & "</v11:Weight>"
            xmlRequest += "</v11:PackageWeight>"
            ' Two reference numbers, codes 03 and 04, are sent with empty values.
            xmlRequest += "<v11:ReferenceNumber>"
            xmlRequest += "<v11:Code>03</v11:Code>"
            xmlRequest += "<v11:Value>" & "" & "</v11:Value>"
            xmlRequest += "</v11:ReferenceNumber>"
            xmlRequest += "<v11:ReferenceNumber>"
            xmlRequest += "<v11:Code>04</v11:Code>"
            xmlRequest += "<v11:Value></v11:Value>"
            xmlRequest += "</v11:ReferenceNumber>"
            xmlRequest += "<v11:PackageServiceOptions />"
            xmlRequest += "</v11:Package>"
            xmlRequest += "</v11:Shipment>"
            xmlRequest += "<v11:LabelSpecification>"
            xmlRequest += "<v11:LabelImageFormat>"
            ' The label is requested as a GIF on 4 by 6 stock.
            xmlRequest += "<v11:Code>GIF</v11:Code>"
            xmlRequest += "</v11:LabelImageFormat>"
            xmlRequest += "<v11:LabelStockSize>"
            xmlRequest += "<v11:Height>4</v11:Height>"
            xmlRequest += "<v11:Width>6</v11:Width>"
            xmlRequest += "</v11:LabelStockSize>"
            xmlRequest += "</v11:LabelSpecification>"
            xmlRequest += "</v11:ShipmentRequest>"
            xmlRequest += "</soapenv:Body>"
            xmlRequest += "</soapenv:Envelope>"

            xmlRequest += "</strContents1>"
            ' The file name becomes XCARRIER_UPS_ followed by the escaped BatchNo, then "_.xml".
            xmlRequest += "<tname>XCARRIER_UPS_" & XmlText(d("BatchNo")) & "_" & "" & ".xml</tname>"
            xmlRequest += "<isEncript/>"
            ' opt1 holds literal text with a leading space, and opt10 is set to Y.
            xmlRequest += "<opt1> xmlns='processRequest'</opt1>"
            xmlRequest += "<opt2></opt2>"
            xmlRequest += "<opt3/>"
            xmlRequest += "<opt4/>"
            xmlRequest += "<opt5/>"
            xmlRequest += "<opt6/>"
            xmlRequest += "<opt7/>"
            xmlRequest += "<opt8/>"
            xmlRequest += "<opt9/>"
            xmlRequest += "<opt10>Y</opt10>"
            xmlRequest += "</processRequest>"
            xmlRequest += "</soap:Body>"
            xmlRequest += "</soap:Envelope>"

            ' The request goes to the shippingurl field as it is at call time. With redirects off,
            ' a 3xx response comes back with a status other than OK and nothing is stored. A 4xx
            ' or 5xx response raises a WebException, which the outer catch prints.
            Dim w As Net.HttpWebRequest = Net.WebRequest.Create(shippingurl)
            w.AllowAutoRedirect = False
            w.Method = "POST"
            w.ContentType = "text/xml; charset=utf-8"

            ' The body is written and the stream closed before GetResponse, which sends the
            ' request.
            Dim stream As Stream = w.GetRequestStream
            ' The body is sent in UTF-8, as its content type says, so names and addresses keep
            ' characters of any language.
            Dim byteRequest As Byte() = Encoding.UTF8.GetBytes(xmlRequest)
            stream.Write(byteRequest, 0, byteRequest.Length)
            stream.Close()
            Dim hrep As HttpWebResponse = w.GetResponse()
            ' Any other status skips parsing and the database update.
            If hrep.StatusCode = HttpStatusCode.OK Then
                Dim st As Stream = hrep.GetResponseStream
                Dim sr As StreamReader = New StreamReader(st)
                Dim response As String = sr.ReadToEnd
                ' The body is read, so the response is closed here to free its connection.
                sr.Close()
                hrep.Close()

                Dim doc As New System.Xml.XmlDocument()
                ' A reply that is not well-formed XML throws here; the outer catch prints it and
                ' the row is left unchanged.
                doc.LoadXml(response)

                Dim trackingNumber As String = ""
                Dim FreightCost As String = ""
                Dim status As String = ""

                Try
                    ' GetElementsByTagName matches the full element name, so an Error element with
                    ' a prefix is not found. The first Error's InnerText joins the text of all its
                    ' descendants; with no Error, status becomes "Processed".
                    If doc.GetElementsByTagName("Error").Count > 0 Then
                        status = doc.GetElementsByTagName("Error")(0).InnerText
                    Else
                        status = "Processed"
                    End If
                Catch ex As Exception

                End Try

                Try
                    ' If there is no TrackingNumber, the indexer returns Nothing and reading
                    ' InnerText throws, which also skips the freight, so both stay empty. A
                    ' freight text such as "12.50USD" becomes "12.50".
                    trackingNumber = doc.GetElementsByTagName("TrackingNumber")(0).InnerText
                    FreightCost = doc.GetElementsByTagName("TotalFreight")(0).InnerText.Replace("USD", "")
                Catch ex As Exception

                End Try

                Try
                    FreightCost = FreightCost.Replace("USD", "")
                Catch ex As Exception

                End Try

                ' The WHERE clause matches on batchno and the row's ID, so each row keeps its own
                ' tracking number, freight and status. The update also runs when status holds
                ' error text, which then writes an empty tracking number and freight.
                Using con As New SqlConnection(connectionstring)
                    Try
                        Dim strupdate As String = "update XCARRIER_BATCH_SHIPMENTS set Tracking_No =@trackingno,Freight=@freight , status=@status  where batchno=@batchno and ID=@id "
                        Dim cmd As New SqlCommand(strupdate, con)
                        cmd.Parameters.AddWithValue("@trackingno", trackingNumber)
                        cmd.Parameters.AddWithValue("@freight", FreightCost)
                        cmd.Parameters.AddWithValue("@status", status)
                        cmd.Parameters.AddWithValue("@batchno", Convert.ToString(d("batchno")))
                        cmd.Parameters.AddWithValue("@id", Convert.ToString(d("ID")))
                        ' Failures in this update are dropped without any console message.
                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()
                    Catch ex As Exception

                    End Try

                End Using
            End If
            ' This Close also runs when the status was not OK, which releases the response on that
            ' path.
            hrep.Close()
        Catch ex As Exception
            ' A failure anywhere above, including the HTTP call or XML parsing, ends here with
            ' only a console line.
            Console.WriteLine("Error in shipment request for batch " & ubatchid & " " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' This method voids TrackingNo through the gateway, then sets the batch row status and, when the
    ''' void succeeded, cancels the supplier shipment. It needs d to have BatchNo, batchno, ID and
    ''' ECS_SHIPPINGNO. All failures are swallowed.
    ''' </summary>
    Public Sub voidShipment_SOAP()
        ' Maps the service code the same way as processShipment_SOAP, with only "03" getting a
        ' name.
        Dim service As String = ""
        Try
            If Me.service = "03" Then
                service = "UPS Ground"
            End If
        Catch ex As Exception

        End Try

        Try
            ' The layout differs from booking: the inner envelope is wrapped in URequest, and the
            ' PWC gateway options sit inside VoidShipmentRequest.
            Dim xmlreq As String = ""
            xmlreq += "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'  xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>"
            xmlreq += "<soap:Body>"
            xmlreq += "<processRequest xmlns='processRequest'>"
            xmlreq += "<strContents1>"
            xmlreq += "<URequest>"
            xmlreq += "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v1='http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0' xmlns:v11='http://www.ups.com/XMLSchema/XOLTWS/Void/v1.1' xmlns:v12='http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0'>"
            xmlreq += "<soapenv:Header>"
            xmlreq += "<v1:UPSSecurity>"
            xmlreq += "<v1:UsernameToken>"
            xmlreq += "<v1:Username>" & XmlText(account.UPSUserid) & "</v1:Username>"
            xmlreq += "<v1:Password>" & XmlText(account.UPSPassword) & "</v1:Password>"
            xmlreq += "</v1:UsernameToken>"
            xmlreq += "<v1:ServiceAccessToken>"
            xmlreq += "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            xmlreq += "</v1:ServiceAccessToken>"
            xmlreq += "</v1:UPSSecurity>"
            xmlreq += "</soapenv:Header>"
            xmlreq += "<soapenv:Body>"
            xmlreq += "<v11:VoidShipmentRequest>"
            xmlreq += "<PWC>"
            xmlreq += "<OriginalResponseRequired>1</OriginalResponseRequired>"
            xmlreq += "<PrinterID></PrinterID>"
            xmlreq += "<URL>" & XmlText(account.UPSURL) & "</URL>"
            xmlreq += "<ProxyAddress></ProxyAddress>"
            xmlreq += "<PortNo></PortNo>"
            xmlreq += "<NetWorkID></NetWorkID>"
            xmlreq += "<NetWorkPassword></NetWorkPassword>"
            xmlreq += "<VersionID></VersionID>"
            xmlreq += "<PrintCommercialInvoice></PrintCommercialInvoice>"
            xmlreq += "</PWC>"
            xmlreq += "<v12:Request>"
            ' RequestAction 1 and XpciVersion 1.0 are fixed values.
            xmlreq += "<v12:RequestAction>1</v12:RequestAction>"
            xmlreq += "<v12:TransactionReference>"
            xmlreq += "<v12:CustomerContext>"
            xmlreq += "</v12:CustomerContext>"
            xmlreq += "<v12:XpciVersion>1.0</v12:XpciVersion>"
            xmlreq += "</v12:TransactionReference>"
            xmlreq += "</v12:Request>"
            xmlreq += "<v11:VoidShipment>"
            ' TrackingNo is escaped, and Nothing is sent as an empty number.
            xmlreq += "<v11:ShipmentIdentificationNumber>" & XmlText(TrackingNo) & "</v11:ShipmentIdentificationNumber>"
            xmlreq += "</v11:VoidShipment>"
            xmlreq += "</v11:VoidShipmentRequest>"
            xmlreq += "</soapenv:Body>"
            xmlreq += "</soapenv:Envelope>"
            xmlreq += "</URequest>"
            xmlreq += "</strContents1>"
            ' The file name becomes SAP_GENERIC_VOID_ followed by the escaped BatchNo, then
            ' "_.xml".
            xmlreq += "<tname>SAP_GENERIC_VOID_" & XmlText(d("BatchNo")) & "_" & "" & ".xml</tname>"
            xmlreq += "<isEncript/>"
            ' Unlike booking, opt1 puts double quotes around processRequest.
            xmlreq += "<opt1> xmlns=" & ControlChars.Quote & "processRequest" & ControlChars.Quote & "</opt1>"
            xmlreq += "<opt2></opt2>"
            xmlreq += "<opt3/>"
            xmlreq += "<opt4/>"
            xmlreq += "<opt5/>"
            xmlreq += "<opt6/>"
            xmlreq += "<opt7/>"
            xmlreq += "<opt8/>"
            xmlreq += "<opt9/>"
            xmlreq += "<opt10>Y</opt10>"
            xmlreq += "</processRequest>"
            xmlreq += "</soap:Body>"
            xmlreq += "</soap:Envelope>"

            ' The void request goes to the shippingurl field, the batch's gateway.
            Dim w As Net.HttpWebRequest = Net.WebRequest.Create(shippingurl)
            w.AllowAutoRedirect = False
            w.Method = "POST"
            ' The content type names no charset, and the bytes come from Encoding.Default, the
            ' process's default encoding.
            w.ContentType = "text/xml"
            Dim stream As Stream = w.GetRequestStream
            Dim byteRequest As Byte() = Encoding.Default.GetBytes(xmlreq)
            stream.Write(byteRequest, 0, byteRequest.Length)
            ' Closing the stream completes the body before GetResponse; errors while closing are
            ' ignored.
            Try
                stream.Close()
                stream.Dispose()
            Catch ex As Exception

            End Try
            Dim hrep As HttpWebResponse = w.GetResponse()
            If hrep.StatusCode = HttpStatusCode.OK Then
                Dim st As Stream = hrep.GetResponseStream
                Dim sr As StreamReader = New StreamReader(st)
                Dim response As String = sr.ReadToEnd
                ' The body was already read into response, so the stream, reader and response can
                ' be closed before parsing.
                Try
                    hrep.Close()
                    hrep.Dispose()
                Catch ex As Exception

                End Try
                Try
                    st.Close()
                    st.Dispose()
                Catch ex As Exception

                End Try
                Try
                    sr.Close()
                    sr.Dispose()
                Catch ex As Exception

                End Try
                Dim doc As New System.Xml.XmlDocument()
                doc.LoadXml(response)
                Dim error_From_cancelShipment As String = ""
                Try
                    ' The XPath is absolute and has no prefix, so it matches only an Error under
                    ' Response under a root VoidShipmentResponse with no namespace. Any reply
                    ' without such a node counts as "Cancelled".
                    Dim errNode As XmlNodeList = doc.SelectNodes("/VoidShipmentResponse/Response/Error")
                    If errNode.Count >= 1 Then
                        ' If Error exists but has no ErrorDescription, SelectSingleNode returns
                        ' Nothing, the exception is caught, and the status stays empty, so the
                        ' supplier step below is skipped.
                        error_From_cancelShipment = doc.SelectSingleNode("/VoidShipmentResponse/Response/Error/ErrorDescription").InnerText
                    Else
                        error_From_cancelShipment = "Cancelled"
                    End If

                Catch ex As Exception

                End Try

                Using con As New SqlConnection(connectionstring)
                    Dim sqlStr As String = ""
                    Try
                        ' "true", "True" and "TRUE" all pick the supplier batch table; any other
                        ' value picks XCARRIER_BATCH_SHIPMENTS.
                        If IsSupplier.ToUpper = "TRUE" Then
                            sqlStr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set status=@status where batchno=@batchno and ID=@id and tracking_no=@trackingno"
                        Else
                            sqlStr = "update XCARRIER_BATCH_SHIPMENTS set [Status] =@status  where batchno=@batchno and ID=@id and tracking_no=@trackingno  "
                        End If
                    Catch ex As Exception

                    End Try

                    ' Errors from here on go to the outer catch, which drops them and skips the
                    ' supplier step.
                    con.Open()
                    Dim cmd As New SqlCommand(sqlStr, con)
                    cmd.Parameters.AddWithValue("@status", error_From_cancelShipment)
                    cmd.Parameters.AddWithValue("@batchno", Convert.ToString(d("batchno")))
                    cmd.Parameters.AddWithValue("@id", Convert.ToString(d("ID")))
                    ' Only a row whose tracking_no equals TrackingNo is updated; a row holding a
                    ' different number is left unchanged.
                    cmd.Parameters.AddWithValue("@trackingno", If(TrackingNo, ""))
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using

                Try
                    ' The supplier shipment is marked cancelled and inactive only when the void
                    ' succeeded; a refused void leaves it live.
                    If error_From_cancelShipment <> "Cancelled" Then Exit Try
                    Using con As New SqlConnection(connectionstring)
                        ' The cancel and update timestamps are placed in the SQL as Date.Now text
                        ' in the current culture, for the server to convert.
                        Dim sqlquery As String = "UPDATE XCARRIER_SUPPLIER_SHIPMENTS SET SHIPMENT_STATUS ='Cancelled',[STATUS_CODE]='CAN',ACTIVE_SHIPMENT=0,SHIP_CANCELLED_DATE='" & Date.Now & "', UPDATED_ON='" & Date.Now & "'" + "  WHERE SHIPPING_NUM=@shippingno "
                        con.Open()
                        Dim cmd As New SqlCommand(sqlquery, con)
                        ' Every supplier shipment with this shipping number is updated, not just
                        ' one row.
                        cmd.Parameters.AddWithValue("@shippingno", Convert.ToString(d("ECS_SHIPPINGNO")))
                        cmd.ExecuteNonQuery()
                        con.Close()
                    End Using
                Catch ex As Exception

                End Try
            End If
            ' This Close also runs when the status was not OK, which releases the response on that
            ' path.
            hrep.Close()
        Catch ex As Exception

        End Try
    End Sub

End Class
