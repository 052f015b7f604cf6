' Records a shipment and its packages in the ECS tables from values the caller first sets in the
' public fields. SaveShipment creates one package and one packing item per unit of QUANTITY,
' passing each handling unit from the package step to the item step through HandlingUnit. It then
' inserts the shipment, reads its new shipping number into ECSShippingNo and, when that number is
' positive, writes it back to the batch, package and ship request rows and, through SaveDocuments,
' to the document tables. ISSupplier picks supplier or regular tables in every step, and WriteLOG
' appends progress and errors to a text file.
#Region "Imports"
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
#End Region

''' <summary>
''' No connection or transaction is held across steps: every step opens its own SqlConnection, so a
''' row written by an earlier step stays when a later step fails. SaveShipment reads the public
''' fields and rewrites several of them (LOGIN_ID, TOTAL_WEIGHT, both freight fields, HandlingUnit,
''' ECSShippingNo), so one instance carries one shipment's values through a call.
''' </summary>
Public Class SaveShipment

    'Connection String
    Public connectionstring As String = String.Empty
    ''' <summary>
    ''' Must hold the shipment's document XML before SaveShipment runs; SaveDocuments reads every
    ''' DOCUMENT element from it once a positive shipping number is obtained. If it is Nothing,
    ''' SaveDocuments ends quietly in its empty outer Catch.
    ''' </summary>
    Public XMLForDcos As XmlDocument
    ''' <summary>
    ''' Compared after ToUpper with "TRUE", so "true" or "True" selects the supplier procedures and
    ''' tables, and any other text, including empty, selects the regular ones. Set to Nothing, each
    ''' ToUpper call would throw.
    ''' </summary>
    Public ISSupplier As String = String.Empty
    ''' <summary>
    ''' Starts at 0 and is set from the shipment insert's output parameter. The write-backs and
    ''' SaveDocuments all read it, so SaveDocuments called on its own uses whatever value is left
    ''' here.
    ''' </summary>
    Public ECSShippingNo As Integer = 0

    'variable declaration for Sending to ECS
    Public BatchAutoID As Integer = 0
    ''' <summary>
    ''' Overwritten on each loop pass with the newest handling unit. After the loop it holds the
    ''' last one created, and later error and console messages print that value.
    ''' </summary>
    Public HandlingUnit As String = String.Empty
    Public strPlantID As String = String.Empty
    Public strPackageweight As String = String.Empty
    Public strLoginID As String = String.Empty
    Public strCustomerID As String = String.Empty
    ''' <summary>
    ''' Sent as the item number of every packing item, so all units of one shipment share it, as
    ''' they share DESCRIPTION.
    ''' </summary>
    Public strItemNumber As String = String.Empty
    Public DELIVERY_NUM As String = String.Empty
    Public FEEDERSYSTEM_NAME As String = String.Empty
    ''' <summary>
    ''' Either empty or text that Convert.ToDateTime can parse in the current culture. Empty sends
    ''' null for the created-on and processed-date parameters, but in the ship request update an
    ''' empty value throws and that update is skipped.
    ''' </summary>
    Public CREATED_ON As String = String.Empty
    Public CARRIER_ID As String = String.Empty
    Public CARRIER_DESCRIPTION As String = String.Empty
    Public SERVICE_LEVEL_NAME As String = String.Empty
    Public THIRDPARTY_ACCOUNTNUM As String = String.Empty
    Public THIRDPARTY_ZIPCODE As String = String.Empty
    Public THIRDPARTY_COUNTRYCODE As String = String.Empty
    Public PO As String = String.Empty
    Public INVOICE As String = String.Empty
    Public REFERENCE As String = String.Empty
    Public REFERENCE1 As String = String.Empty
    Public REFERENCE2 As String = String.Empty
    Public CUSTOMEVALUE As String = String.Empty
    Public NOTES As String = String.Empty
    Public PAYMENT_TERM As String = String.Empty
    Public PAYMENT_CODE As String = String.Empty
    Public SHIPTO_COMPANY As String = String.Empty
    Public SHIPTO_CONTACT As String = String.Empty
    Public SHIPTO_ADDRESSLINE1 As String = String.Empty
    Public SHIPTO_ADDRESSLINE2 As String = String.Empty
    Public SHIPTO_ADDRESSLINE3 As String = String.Empty
    Public SHIPTO_CITY As String = String.Empty
    Public SHIPTO_STATE As String = String.Empty
    Public SHIPTO_COUNTRY As String = String.Empty
    Public SHIPTO_ZIPCODE As String = String.Empty
    Public SHIPTO_PHONE As String = String.Empty
    Public SHIPTO_FAX As String = String.Empty
    Public SHIPTO_EMAIL As String = String.Empty
    Public COMPANY_ID As String = String.Empty
    Public PLANT_ID As String = String.Empty
    Public SHIPFROM_COMPANY As String = String.Empty
    Public SHIPFROM_CONTACT As String = String.Empty
    Public SHIPFROM_ADDRESSLINE1 As String = String.Empty
    Public SHIPFROM_ADDRESSLINE2 As String = String.Empty
    Public SHIPFROM_ADDRESSLINE3 As String = String.Empty
    Public SHIPFROM_CITY As String = String.Empty
    Public SHIPFROM_STATE As String = String.Empty
    Public SHIPFROM_COUNTRY As String = String.Empty
    Public SHIPFROM_ZIPCODE As String = String.Empty
    Public SHIPFROM_PHONE As String = String.Empty
    Public SHIPFROM_FAX As String = String.Empty
    Public SHIPFROM_EMAIL As String = String.Empty
    Public PAYER_COMPANY As String = String.Empty
    Public PAYER_CONTACT As String = String.Empty
    Public PAYER_ADDRESSLINE1 As String = String.Empty
    Public PAYER_ADDRESSLINE2 As String = String.Empty
    Public PAYER_ADDRESSLINE3 As String = String.Empty
    Public PAYER_CITY As String = String.Empty
    Public PAYER_STATE As String = String.Empty
    Public PAYER_COUNTRY As String = String.Empty
    Public PAYER_ZIPCODE As String = String.Empty
    Public PAYER_PHONE As String = String.Empty
    Public PAYER_FAX As String = String.Empty
    Public PAYER_EMAIL As String = String.Empty
    Public ACCOUNT_NUMBER As String = String.Empty
    Public COST_CENTER As String = String.Empty
    Public SALES_ORDER As String = String.Empty
    Public SHIP_PROCESSED_DATE As String = String.Empty
    Public SHIP_DATE As String = String.Empty
    Public USER_EMAIL As String = String.Empty
    Public LATITUDE As String = String.Empty
    Public LONGITUTE As String = String.Empty
    Public MODE_OF_TRASPORT As String = String.Empty
    Public FEEDERSYSTEM_ID As String = String.Empty
    Public PLANT_NAME As String = String.Empty
    Public CREATED_BY As String = String.Empty
    Public POD_DATETIME As String = String.Empty
    Public POD_SIGNATURE As String = String.Empty
    ''' <summary>
    ''' Passed as text to the package and item steps but converted with Convert.ToInt32 for the
    ''' shipment, so there it must be empty or an integer. Empty is replaced by "0" in place.
    ''' </summary>
    Public LOGIN_ID As String = String.Empty
    ''' <summary>
    ''' Each package created and each package row updated gets this whole value as its weight; for
    ''' example, QUANTITY "3" and TOTAL_WEIGHT "12.5" give three packages of 12.5 each.
    ''' </summary>
    Public TOTAL_WEIGHT As String = String.Empty
    Public SUPPLIER_ID As String = String.Empty
    Public SHIPPER_COMPANY As String = String.Empty
    Public SHIPPER_CONTACT As String = String.Empty
    Public SHIPPER_ADDRESSLINE1 As String = String.Empty
    Public SHIPPER_ADDRESSLINE2 As String = String.Empty
    Public SHIPPER_ADDRESSLINE3 As String = String.Empty
    Public SHIPPER_CITY As String = String.Empty
    Public SHIPPER_STATE As String = String.Empty
    Public SHIPPER_COUNTRY As String = String.Empty
    Public SHIPPER_ZIPCODE As String = String.Empty
    Public SHIPPER_PHONE As String = String.Empty
    Public SHIPPER_FAX As String = String.Empty
    Public SHIPPER_EMAIL As String = String.Empty
    Public RoHS As String = String.Empty
    Public SHIPMENT_STATUS As String = String.Empty
    Public ACTIVE_SHIPMENT As String = String.Empty
    Public STATUS_CODE As String = String.Empty
    Public POD_STATUS As String = String.Empty
    Public TRACKING_NUMBER As String = String.Empty
    Public PICKUPCONFORMATION_NUM As String = String.Empty
    ''' <summary>
    ''' May arrive empty or prefixed with "USD"; the shipment step rewrites it in place to plain
    ''' numeric text before converting it.
    ''' </summary>
    Public PUBLISHED_FREIGHT As String = String.Empty
    ''' <summary>
    ''' Normalized the same way. The package and ship request updates convert it again afterwards,
    ''' so they rely on the shipment step having rewritten it first.
    ''' </summary>
    Public DISCOUNT_FREIGHT As String = String.Empty
    Public ORDER_TYPE As String = String.Empty
    Public SUPPLIER_PLANTID As String = String.Empty
    Public DESCRIPTION As String = String.Empty
    ''' <summary>
    ''' Number of packages to create, parsed with Convert.ToInt32 before any Try. Empty or
    ''' non-numeric text therefore throws straight out of SaveShipment with no log line, and "0"
    ''' creates no packages.
    ''' </summary>
    Public QUANTITY As String = String.Empty
    ''' <summary>
    ''' Comma-separated tracking numbers, matched by position to the comma-separated handling units
    ''' built in the loop; for example, "T1,T2" gives T1 to the first unit and T2 to the second.
    ''' </summary>
    Public TRACKINGNUMS As String = String.Empty

    'Save Items to the ECS
    Public Sub SaveShipment()
        ' Only the server is printed, never the credentials in the connection string.
        Console.WriteLine("Conection string in Save method" + New SqlConnectionStringBuilder(connectionstring).DataSource)
        ' Collects, comma-separated, only the units whose packing item was saved. A unit whose
        ' item insert failed is left out, so its package row gets no shipping number later.
        Dim HandlingIds As String = String.Empty
        ' One pass per unit: QUANTITY "3" runs index 0, 1 and 2, and each pass creates one package
        ' holding one item.
        For index As Integer = 0 To Convert.ToInt32(QUANTITY) - 1
#Region "Packaging"
            'Update In to ECS table
            Try
                ' Each step uses a fresh connection, which Using closes even when the call throws.
                Using con As New SqlConnection(connectionstring)
                    Dim cmd As New SqlCommand()

                    If (ISSupplier.ToUpper() = "TRUE") Then
                        cmd.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                    Else
                        cmd.CommandText = "USP_INSERT_XCARRIER_PACK_DETAILS"
                    End If

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@OPERATION", "INSERTPACKAGE")
                    ' GetMAXPackID opens its own connection before this one opens and runs again
                    ' on every pass, so it sees packages inserted in earlier passes. On any
                    ' failure it returns 0.
                    cmd.Parameters.AddWithValue("@ID", GetMAXPackID())
                    cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                    cmd.Parameters.AddWithValue("@PACKAGE_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                    ' Every package is sent with quantity 1, matching the single item inserted for
                    ' it below.
                    cmd.Parameters.AddWithValue("@TOTAL_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@LOGIN_ID", LOGIN_ID)
                    cmd.Parameters.AddWithValue("@CUSTOMER_ID", COMPANY_ID)

                    ' The procedure returns a handling unit through this output parameter. Its
                    ' value is read after ExecuteNonQuery, and Size 50 caps how many characters
                    ' come back.
                    Dim param3 As New SqlParameter()
                    param3.ParameterName = "@MAXHANDLING_UNIT"
                    param3.SqlDbType = SqlDbType.NVarChar
                    param3.Size = 50
                    param3.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(param3)
                    con.Open()
                    cmd.Connection = con
                    ' param3.Value holds the output only after this call completes.
                    cmd.ExecuteNonQuery()
                    ' HandlingUnit carries this package's handling unit into the packing-items
                    ' step that follows, so the two steps must stay in this order. If this call
                    ' fails, the packing-items step is skipped for this unit.
                    HandlingUnit = param3.Value.ToString()
                    con.Close()
                    WriteLOG("Handling Unit ID " + HandlingUnit)
                    Console.WriteLine("Package details saved and HAndling ID" + HandlingUnit)

                End Using

            Catch ex As Exception
                WriteLOG("Exception in saving Package details" + ex.Message)
                ' Skipping matters because HandlingUnit still holds the previous pass's value
                ' here; running the item step would attach this unit's item to that earlier
                ' package.
                Continue For
            End Try
#End Region

#Region "PackingItems Data"

            ' A failure here is only logged. The package row from the step above stays, and the
            ' loop goes on to the next unit.
            Try
                Using con As New SqlConnection(connectionstring)
                    Dim cmd As New SqlCommand()

                    If (ISSupplier.ToUpper() = "TRUE") Then
                        cmd.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                    Else
                        cmd.CommandText = "USP_INSERT_XCARRIER_PACK_DETAILS"
                    End If

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@OPERATION", "INSERTPACKINGITEMS")
                    cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                    cmd.Parameters.AddWithValue("@HANDLING_UNIT", HandlingUnit)
                    cmd.Parameters.AddWithValue("@ITEMNUM", strItemNumber)
                    cmd.Parameters.AddWithValue("@ITEM_DESCRIPTION", DESCRIPTION)
                    ' The total, balance and partial quantities are each 1, for the single unit in
                    ' this package.
                    cmd.Parameters.AddWithValue("@TOTALITEM_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@BALENCE_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@PARTIAL_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@LOGIN_ID", LOGIN_ID)

                    'Open Connection
                    con.Open()
                    cmd.Connection = con
                    cmd.ExecuteNonQuery()
                    con.Close()
                    Console.WriteLine("Done with saving packing items")
                    WriteLOG("Handling PackingItems Unit ID " + HandlingUnit)
                    ' Reached only after the item insert succeeds; units H1 and H3 saved with H2
                    ' failing give "H1,H3".
                    If HandlingIds.Length = 0 Then
                        HandlingIds = HandlingUnit
                    Else
                        HandlingIds = HandlingIds + "," + HandlingUnit
                    End If
                End Using

            Catch ex As Exception
                WriteLOG("Exception in saving Package item details" + ex.Message)
            End Try

#End Region


        Next

#Region "Shipment data"

        ' A failure anywhere in the shipment insert or the write-backs outside their own Try
        ' blocks is logged and thrown on to the caller.
        Try
            Using con As New SqlConnection(connectionstring)
                Dim cmd As New SqlCommand()

                If (ISSupplier.ToUpper() = "TRUE") Then
                    cmd.CommandText = "USP_CRUD_XCARRIER_SUPPLIER_BATCHSHIPMENTS_IN_ECS"
                Else
                    cmd.CommandText = "USP_CRUD_XCARRIER_BATCHSHIPMENTS_IN_ECS"
                End If

                cmd.CommandType = CommandType.StoredProcedure
                ' The shipment procedure takes @OPERATIONS, whereas the package procedures above
                ' take @OPERATION.
                cmd.Parameters.AddWithValue("@OPERATIONS", "INSERT")
                cmd.Parameters.AddWithValue("@DELIVERY_NUM", DELIVERY_NUM)
                cmd.Parameters.AddWithValue("@FEEDERSYSTEM_NAME", FEEDERSYSTEM_NAME)
                ' An empty CREATED_ON goes to the procedure as SQL null. Any other text must parse
                ' as a date, or the whole shipment insert throws.
                If CREATED_ON.Length = 0 Then
                    cmd.Parameters.AddWithValue("@CREATED_ON", DBNull.Value)
                Else

                    cmd.Parameters.AddWithValue("@CREATED_ON", Convert.ToDateTime(CREATED_ON))
                End If

                cmd.Parameters.AddWithValue("@CARRIER_ID", CARRIER_ID)
                cmd.Parameters.AddWithValue("@CARRIER_DESCRIPTION", CARRIER_DESCRIPTION)
                cmd.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", SERVICE_LEVEL_NAME)
                cmd.Parameters.AddWithValue("@THIRDPARTY_ACCOUNTNUM", THIRDPARTY_ACCOUNTNUM)
                cmd.Parameters.AddWithValue("@THIRDPARTY_ZIPCODE", THIRDPARTY_ZIPCODE)
                cmd.Parameters.AddWithValue("@THIRDPARTY_COUNTRYCODE", THIRDPARTY_COUNTRYCODE)
                cmd.Parameters.AddWithValue("@PO", PO)
                cmd.Parameters.AddWithValue("@INVOICE", INVOICE)
                cmd.Parameters.AddWithValue("@REFERENCE", REFERENCE)
                cmd.Parameters.AddWithValue("@REFERENCE1", REFERENCE1)
                cmd.Parameters.AddWithValue("@REFERENCE2", REFERENCE2)
                cmd.Parameters.AddWithValue("@CUSTOMEVALUE", CUSTOMEVALUE)
                cmd.Parameters.AddWithValue("@NOTES", NOTES)
                cmd.Parameters.AddWithValue("@PAYMENT_TERM", PAYMENT_TERM)
                cmd.Parameters.AddWithValue("@PAYMENT_CODE", PAYMENT_CODE)
                cmd.Parameters.AddWithValue("@SHIPTO_COMPANY", SHIPTO_COMPANY)
                cmd.Parameters.AddWithValue("@SHIPTO_CONTACT", SHIPTO_CONTACT)
                cmd.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE1", SHIPTO_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE2", SHIPTO_ADDRESSLINE2)
                cmd.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE3", SHIPTO_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@SHIPTO_CITY", SHIPTO_CITY)
                cmd.Parameters.AddWithValue("@SHIPTO_STATE", SHIPTO_STATE)
                cmd.Parameters.AddWithValue("@SHIPTO_COUNTRY", SHIPTO_COUNTRY)
                cmd.Parameters.AddWithValue("@SHIPTO_ZIPCODE", SHIPTO_ZIPCODE)
                cmd.Parameters.AddWithValue("@SHIPTO_PHONE", SHIPTO_PHONE)
                cmd.Parameters.AddWithValue("@SHIPTO_FAX", SHIPTO_FAX)
                cmd.Parameters.AddWithValue("@SHIPTO_EMAIL", SHIPTO_EMAIL)

                cmd.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                cmd.Parameters.AddWithValue("@SHIPFROM_COMPANY", SHIPFROM_COMPANY)
                cmd.Parameters.AddWithValue("@SHIPFROM_CONTACT", SHIPFROM_CONTACT)
                cmd.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE1", SHIPFROM_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE2", SHIPFROM_ADDRESSLINE2)

                cmd.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE3", SHIPFROM_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@SHIPFROM_CITY", SHIPFROM_CITY)
                cmd.Parameters.AddWithValue("@SHIPFROM_STATE", SHIPFROM_STATE)
                cmd.Parameters.AddWithValue("@SHIPFROM_COUNTRY", SHIPFROM_COUNTRY)
                cmd.Parameters.AddWithValue("@SHIPFROM_ZIPCODE", SHIPFROM_ZIPCODE)
                cmd.Parameters.AddWithValue("@SHIPFROM_PHONE", SHIPFROM_PHONE)
                cmd.Parameters.AddWithValue("@SHIPFROM_FAX", SHIPFROM_FAX)
                cmd.Parameters.AddWithValue("@SHIPFROM_EMAIL", SHIPFROM_EMAIL)
                cmd.Parameters.AddWithValue("@PAYER_COMPANY", PAYER_COMPANY)
                cmd.Parameters.AddWithValue("@PAYER_CONTACT", PAYER_CONTACT)
                cmd.Parameters.AddWithValue("@PAYER_ADDRESSLINE1", PAYER_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@PAYER_ADDRESSLINE2", PAYER_ADDRESSLINE2)

                cmd.Parameters.AddWithValue("@PAYER_ADDRESSLINE3", PAYER_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@PAYER_CITY", PAYER_CITY)
                cmd.Parameters.AddWithValue("@PAYER_STATE", PAYER_STATE)
                cmd.Parameters.AddWithValue("@PAYER_COUNTRY", PAYER_COUNTRY)
                cmd.Parameters.AddWithValue("@PAYER_ZIPCODE", PAYER_ZIPCODE)
                cmd.Parameters.AddWithValue("@PAYER_PHONE", PAYER_PHONE)
                cmd.Parameters.AddWithValue("@PAYER_FAX", PAYER_FAX)
                cmd.Parameters.AddWithValue("@PAYER_EMAIL", PAYER_EMAIL)
                cmd.Parameters.AddWithValue("@ACCOUNT_NUMBER", ACCOUNT_NUMBER)
                cmd.Parameters.AddWithValue("@COST_CENTER", COST_CENTER)
                cmd.Parameters.AddWithValue("@SALES_ORDER", SALES_ORDER)
                ' The processed date is also taken from CREATED_ON, with the same empty-to-null
                ' rule.
                If CREATED_ON.Length = 0 Then
                    cmd.Parameters.AddWithValue("@SHIP_PROCESSED_DATE", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@SHIP_PROCESSED_DATE", Convert.ToDateTime(CREATED_ON))
                End If

                ' Same empty-to-null rule, here for SHIP_DATE and below for POD_DATETIME.
                If SHIP_DATE.Length = 0 Then
                    cmd.Parameters.AddWithValue("@SHIP_DATE", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@SHIP_DATE", Convert.ToDateTime(SHIP_DATE))
                End If

                cmd.Parameters.AddWithValue("@USER_EMAIL", USER_EMAIL)
                cmd.Parameters.AddWithValue("@LATITUDE", LATITUDE)
                cmd.Parameters.AddWithValue("@LONGITUTE", LONGITUTE)
                cmd.Parameters.AddWithValue("@MODE_OF_TRASPORT", MODE_OF_TRASPORT)
                cmd.Parameters.AddWithValue("@FEEDERSYSTEM_ID", FEEDERSYSTEM_ID)
                cmd.Parameters.AddWithValue("@PLANT_NAME", PLANT_NAME)
                cmd.Parameters.AddWithValue("@CREATED_BY", CREATED_BY)
                cmd.Parameters.AddWithValue("@ORDER_TYPE", ORDER_TYPE)
                If POD_DATETIME.Length = 0 Then
                    cmd.Parameters.AddWithValue("@POD_DATETIME", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@POD_DATETIME", Convert.ToDateTime(POD_DATETIME))
                End If

                cmd.Parameters.AddWithValue("@POD_SIGNATURE", POD_SIGNATURE)
                ' LOGIN_ID is a String, so assigning 0 stores "0" through implicit conversion, and
                ' the field keeps that value after the call.
                If LOGIN_ID.Length = 0 Then
                    LOGIN_ID = 0
                End If

                cmd.Parameters.AddWithValue("@LOGIN_ID", Convert.ToInt32(LOGIN_ID))
                If TOTAL_WEIGHT.Length = 0 Then
                    ' Same implicit conversion as LOGIN_ID: an empty weight becomes "0" here. The
                    ' package step inside the loop has already run Convert.ToDecimal on
                    ' TOTAL_WEIGHT before this default applies, so an empty weight makes that step
                    ' throw. The throw is logged, and no package or packing item is created for that
                    ' unit.
                    TOTAL_WEIGHT = 0
                End If
                cmd.Parameters.AddWithValue("@TOTAL_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                cmd.Parameters.AddWithValue("@SHIPPER_COMPANY", SHIPPER_COMPANY)
                cmd.Parameters.AddWithValue("@SHIPPER_CONTACT", SHIPPER_CONTACT)
                cmd.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE1", SHIPPER_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE2", SHIPPER_ADDRESSLINE2)


                cmd.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE3", SHIPPER_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@SHIPPER_CITY", SHIPPER_CITY)
                cmd.Parameters.AddWithValue("@SHIPPER_STATE", SHIPPER_STATE)
                cmd.Parameters.AddWithValue("@SHIPPER_COUNTRY", SHIPPER_COUNTRY)
                cmd.Parameters.AddWithValue("@SHIPPER_ZIPCODE", SHIPPER_ZIPCODE)
                cmd.Parameters.AddWithValue("@SHIPPER_PHONE", SHIPPER_PHONE)
                cmd.Parameters.AddWithValue("@SHIPPER_FAX", SHIPPER_FAX)
                cmd.Parameters.AddWithValue("@SHIPPER_EMAIL", SHIPPER_EMAIL)
                cmd.Parameters.AddWithValue("@RoHS", RoHS)
                cmd.Parameters.AddWithValue("@SHIPMENT_STATUS", SHIPMENT_STATUS)
                ' Every shipment is inserted as active, with a null pickup confirmation number.
                cmd.Parameters.AddWithValue("@ACTIVE_SHIPMENT", True)

                cmd.Parameters.AddWithValue("@STATUS_CODE", STATUS_CODE)
                cmd.Parameters.AddWithValue("@POD_STATUS", POD_STATUS)
                cmd.Parameters.AddWithValue("@TRACKING_NUMBER", TRACKING_NUMBER)
                cmd.Parameters.AddWithValue("@PICKUPCONFORMATION_NUM", DBNull.Value)
                ' Only the supplier procedure receives @SUPPLIER_ID, taken from SUPPLIER_PLANTID;
                ' the regular procedure gets no such parameter.
                If (ISSupplier.ToUpper() = "TRUE") Then
                    cmd.Parameters.AddWithValue("@SUPPLIER_ID", SUPPLIER_PLANTID)
                End If
                ' Empty freight becomes "0" through implicit conversion, so Convert.ToDecimal
                ' below gets 0 rather than throwing on empty text.
                If PUBLISHED_FREIGHT.Length = 0 Then
                    PUBLISHED_FREIGHT = 0
                End If
                If DISCOUNT_FREIGHT.Length = 0 Then
                    DISCOUNT_FREIGHT = 0
                End If
                ' Replace removes every "USD" in the text, not only the prefix. "USD12.50" becomes
                ' "12.50" and converts to 12.50; text with other letters or symbols makes
                ' Convert.ToDecimal throw and ends the method through the outer Catch.
                If PUBLISHED_FREIGHT.StartsWith("USD") = True Then
                    PUBLISHED_FREIGHT = PUBLISHED_FREIGHT.Replace("USD", "")
                End If
                If DISCOUNT_FREIGHT.StartsWith("USD") = True Then
                    DISCOUNT_FREIGHT = DISCOUNT_FREIGHT.Replace("USD", "")
                End If
                ' Both freight values are converted using the current culture's number format.
                cmd.Parameters.AddWithValue("@PUBLISHED_FREIGHT", Convert.ToDecimal(PUBLISHED_FREIGHT))
                cmd.Parameters.AddWithValue("@DISCOUNT_FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))

                ' The new shipment's number comes back through this Int output parameter rather
                ' than a result set, so it is read only after ExecuteNonQuery.
                Dim param As New SqlParameter()
                param.ParameterName = "@SHIPPINGNUM_IDENTITY"
                param.SqlDbType = SqlDbType.Int
                param.Direction = ParameterDirection.Output
                cmd.Parameters.Add(param)
                con.Open()
                cmd.Connection = con
                cmd.ExecuteNonQuery()

                ' If the procedure leaves the output parameter as DBNull, this cast throws. The
                ' outer Catch then ends the method, and the batch, package, ship request and
                ' document updates do not run.
                ECSShippingNo = CType(param.Value, Integer)

                con.Close()
                Console.WriteLine("Got the shipping number" + Convert.ToString(ECSShippingNo))

            End Using

            'Update Shipping number to the Original table
            If ECSShippingNo > 0 Then
                ' The write-backs below run only when the shipping number is positive. Each has
                ' its own Try, so a failure in one is logged and the next still runs.
                Try
                    Using con As New SqlConnection(connectionstring)
                        Dim cmd As New SqlCommand()
                        Dim strSqlUPDATECommand As String = String.Empty
                        If (ISSupplier.ToUpper() = "TRUE") Then
                            ' Targets the batch row whose ID is BatchAutoID. If no row has that
                            ' ID, the update changes nothing and raises no error.
                            strSqlUPDATECommand = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set ECS_SHIPPINGNO='" & ECSShippingNo & "'  where  ID = " & BatchAutoID & ""
                        Else
                            strSqlUPDATECommand = "update XCARRIER_BATCH_SHIPMENTS set ECS_SHIPPINGNO='" & ECSShippingNo & "'  where  ID = " & BatchAutoID & ""
                        End If


                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = strSqlUPDATECommand

                        con.Open()
                        cmd.Connection = con
                        cmd.ExecuteNonQuery()

                        con.Close()
                        Console.WriteLine("Updated shipping number " + Convert.ToString(ECSShippingNo) + " into Batch table on ID" + Convert.ToString(BatchAutoID))
                    End Using

                Catch ex As Exception
                    WriteLOG("Exception in update SupplierBatchshipments" + ex.Message)
                End Try
#Region "Updating Packages Table"
                Try

                    ' An empty HandlingIds, when no unit was saved, splits into one empty entry,
                    ' so the loop still runs once with an empty handling unit.
                    Dim ValuesArr() As String = HandlingIds.Split(",")
                    'Check whether tracking is for each handling or for the total
                    Dim arrtrackings() As String = TRACKINGNUMS.Split(",")
                    ' A count mismatch is only logged; the loop still pairs units and tracking
                    ' numbers by position.
                    If ValuesArr.Length <> arrtrackings.Length Then
                        WriteLOG("Tracking numbers and Handling IDs mismatch for  " + HandlingIds + " " + TRACKINGNUMS)
                    End If
                    WriteLOG("Handling Ids count for the shipment number " + Convert.ToString(ECSShippingNo) + " " + Convert.ToString(ValuesArr.Length))
                    Dim incrementvalue As Integer = 0
                    For Each strHandlingId As String In ValuesArr
                        Using con As New SqlConnection(connectionstring)
                            Dim cmd As New SqlCommand()
                            Dim strSqlUPDATECommand As String = String.Empty
                            Dim Tracking As String = String.Empty
                            ' With fewer tracking numbers than units, the index runs past the
                            ' array and the empty Catch leaves Tracking empty. Units "H1,H2,H3"
                            ' with "T1" get T1, then empty, then empty.
                            Try
                                Tracking = arrtrackings(incrementvalue)
                            Catch ex As Exception
                            End Try

                            If (ISSupplier.ToUpper() = "TRUE") Then
                                ' LTL_NOOFBOXES and AUTOPACKFLAG are written as the literals '1'
                                ' and 'True', which VB string concatenation produces from 1 and
                                ' True.
                                strSqlUPDATECommand = "UPDATE XCARRIER_SUPPLIER_PACKAGE_MASTER SET SHIPPING_NUM=@SHIPPING_NUM,DELIVERY_NUM=@DELIVERY_NUM,PACKAGE_WEIGHT=@PACKAGE_WEIGHT,TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,DISCOUNT_FREIGHT=@DISCOUNT_FREIGHT,LTL_NOOFBOXES='" & 1 & "',AUTOPACKFLAG='" & True & "',SUPPLIER_PLANT_ID=@SUPPLIER_PLANT_ID  WHERE HANDLING_UNIT=@HANDLING_UNIT"
                                ' Only the supplier query has the @SUPPLIER_PLANT_ID placeholder,
                                ' so the parameter is added in this branch alone. The full query
                                ' text is also logged here.
                                cmd.Parameters.AddWithValue("@SUPPLIER_PLANT_ID", SUPPLIER_PLANTID)
                                WriteLOG("update query " + strSqlUPDATECommand)

                            Else
                                strSqlUPDATECommand = "UPDATE XCARRIER_PACKAGE_MASTER SET SHIPPING_NUM=@SHIPPING_NUM,DELIVERY_NUM=@DELIVERY_NUM,PACKAGE_WEIGHT=@PACKAGE_WEIGHT,TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,DISCOUNT_FREIGHT=@DISCOUNT_FREIGHT,LTL_NOOFBOXES='" & 1 & "',AUTOPACKFLAG='" & True & "' WHERE HANDLING_UNIT=@HANDLING_UNIT"
                            End If

                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = strSqlUPDATECommand
                            ' Each package row gets the shipment number, the whole TOTAL_WEIGHT
                            ' and the normalized DISCOUNT_FREIGHT, which fills both freight
                            ' columns.
                            cmd.Parameters.AddWithValue("@SHIPPING_NUM", ECSShippingNo)
                            cmd.Parameters.AddWithValue("@DELIVERY_NUM", DELIVERY_NUM)
                            cmd.Parameters.AddWithValue("@PACKAGE_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                            cmd.Parameters.AddWithValue("@TRACKING_NUM", Tracking)
                            cmd.Parameters.AddWithValue("@FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                            cmd.Parameters.AddWithValue("@DISCOUNT_FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                            cmd.Parameters.AddWithValue("@HANDLING_UNIT", strHandlingId)

                            con.Open()
                            cmd.Connection = con
                            ' A failed update is not caught per unit. It jumps to the Catch below,
                            ' so the remaining units in ValuesArr are not updated.
                            cmd.ExecuteNonQuery()

                            con.Close()
                            WriteLOG("Updating Track for Handling Id " + strHandlingId)
                            Console.WriteLine("Updated shipping number " + Convert.ToString(ECSShippingNo) + " into Package master table on ID" + strHandlingId)
                            Console.WriteLine("Packages query" + strSqlUPDATECommand)
                        End Using
                        incrementvalue = incrementvalue + 1
                    Next
                Catch ex As Exception
                    WriteLOG("Error in Updating shipping number " + Convert.ToString(ECSShippingNo) + " into Package master table on ID" + HandlingUnit)
                End Try

                'update Shipment Request table
                Try
                    Using con As New SqlConnection(connectionstring)
                        Dim cmd As New SqlCommand()
                        Dim strSqlUPDATECommand As String = String.Empty

                        ' The ship request is matched by DELIVERY_NUM as SHIPREQ_ID and marked
                        ' 'Shipped', using the shipment-level TRACKING_NUMBER rather than the
                        ' per-unit list.
                        strSqlUPDATECommand = "UPDATE   XCARRIER_SHIPREQUESTMASTER SET TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,STATUS='Shipped',UPDATED_BY=@UPDATED_BY,UPDATED_ON=@UPDATED_ON WHERE SHIPREQ_ID=@SHIPREQ_ID"
                        ' Both conversions run before the command is built. An empty CREATED_ON
                        ' makes Convert.ToDateTime throw here, so the Catch logs and this row is
                        ' left unchanged.
                        Dim freightValue As Decimal = Convert.ToDecimal(DISCOUNT_FREIGHT)
                        Dim updatedOn As DateTime = Convert.ToDateTime(CREATED_ON)

                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = strSqlUPDATECommand
                        cmd.Parameters.AddWithValue("@TRACKING_NUM", TRACKING_NUMBER)
                        cmd.Parameters.AddWithValue("@FREIGHT", freightValue)
                        cmd.Parameters.AddWithValue("@UPDATED_BY", CREATED_BY)
                        cmd.Parameters.AddWithValue("@UPDATED_ON", updatedOn)
                        cmd.Parameters.AddWithValue("@SHIPREQ_ID", DELIVERY_NUM)

                        con.Open()
                        cmd.Connection = con
                        cmd.ExecuteNonQuery()

                        con.Close()
                        Console.WriteLine("Updated Tracking number " + TRACKING_NUMBER + " into XCARRIER_SHIPREQUESTMASTER  table on ID" + DELIVERY_NUM)
                    End Using
                Catch ex As Exception
                    WriteLOG("Error in Updating Tracking number " + TRACKING_NUMBER + " into Package master table on ID" + DELIVERY_NUM)
                End Try
#End Region
                ' Documents are saved last and only with a positive shipping number, because every
                ' document and URL row stores ECSShippingNo.
                SaveDocuments(XMLForDcos)

            End If

        Catch ex As Exception
            WriteLOG("Exception in saving Shipment details" + ex.Message)
            Throw
        End Try
#End Region
    End Sub
    ''' <summary>
    ''' Reads the largest ID currently in the package master table (supplier or regular, per
    ''' ISSupplier) and returns it unchanged, so IDs up to 41 give 41. On an empty table MAX yields
    ''' SQL null and GetInt32 throws. The Catch then logs, and the function returns the Integer
    ''' default 0, as it does on any other failure.
    ''' </summary>
    Public Function GetMAXPackID() As Integer
        Try
            ' Uses its own connection, separate from the caller's, so it can run while
            ' SaveShipment is still adding parameters to its command.
            Using con As New SqlConnection(connectionstring)
                Dim strSqlDetailCommand As String = String.Empty

                If (ISSupplier.ToUpper() = "TRUE") Then
                    strSqlDetailCommand = "SELECT  max(ID) as PACKID FROM XCARRIER_SUPPLIER_PACKAGE_MASTER"
                Else
                    strSqlDetailCommand = "SELECT  max(ID) as PACKID FROM XCARRIER_PACKAGE_MASTER"
                End If

                Dim cmd2 = New SqlCommand(strSqlDetailCommand, con)
                cmd2.Connection = con
                cmd2.CommandType = CommandType.Text
                Dim RetMaxOrderID As Integer

                'Open connection
                con.Open()
                Dim MyReader2 As SqlDataReader = cmd2.ExecuteReader()

                ' MAX returns exactly one row even for an empty table, so this loop body runs
                ' once.
                If MyReader2.HasRows Then
                    While MyReader2.Read()
                        RetMaxOrderID = MyReader2.GetInt32(0)
                    End While
                End If

                MyReader2.Close()
                con.Close()
                Return RetMaxOrderID
            End Using

        Catch ex As Exception

            WriteLOG("Exception in get Max Id Function " + ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Inserts one document row for each DOCUMENT element anywhere in strText, then one URL row for
    ''' each DOCUMENTURL inside that element, all stamped with ECSShippingNo, PLANT_ID and
    ''' COMPANY_ID. Each document has its own Try, so a failure skips the rest of that document and
    ''' moves on to the next. The outer empty Catch swallows anything else, such as a Nothing
    ''' document.
    ''' </summary>
    Public Sub SaveDocuments(ByVal strText As XmlDocument)
        Try
            Dim nodelist As XmlNodeList
            nodelist = strText.GetElementsByTagName("DOCUMENT")
            ' For Each casts each node to XmlElement; GetElementsByTagName returns only elements,
            ' so the cast holds.
            For Each xEltitem As XmlElement In nodelist
                Try
                    Using con As New SqlConnection(connectionstring)

                        Dim cmd As New SqlCommand()

                        Dim strSQLIntsertCommand As String = String.Empty

                        If (ISSupplier.ToUpper() = "TRUE") Then
                            strSQLIntsertCommand = "INSERT INTO [XCARRIER_SUPPLIER_SHIPMENT_DOCUMENTS] (PLANT_ID,COMPANY_ID,DELIVERY_NUM,SHIPPING_NUM,DOCUMENT_PROVIDER,DOCUMENT_TYPE,DESCRIPTION,NO_OF_DOCUMENTS) values (@PLANT_ID,@COMPANY_ID,@DELIVERY_NUM,@SHIPPING_NUM,@DOCUMENT_PROVIDER,@DOCUMENT_TYPE,@DESCRIPTION,@NO_OF_DOCUMENTS)"
                        Else
                            strSQLIntsertCommand = "INSERT INTO [XCARRIER_SHIPMENT_DOCUMENTS] (PLANT_ID,COMPANY_ID,DELIVERY_NUM,SHIPPING_NUM,DOCUMENT_PROVIDER,DOCUMENT_TYPE,DESCRIPTION,NO_OF_DOCUMENTS) values (@PLANT_ID,@COMPANY_ID,@DELIVERY_NUM,@SHIPPING_NUM,@DOCUMENT_PROVIDER,@DOCUMENT_TYPE,@DESCRIPTION,@NO_OF_DOCUMENTS)"
                        End If

                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = strSQLIntsertCommand
                        cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                        cmd.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                        ' DELIVERY_NUM is stored with a leading space, so "D100" is saved as "
                        ' D100".
                        cmd.Parameters.AddWithValue("@DELIVERY_NUM", " " & DELIVERY_NUM)
                        cmd.Parameters.AddWithValue("@SHIPPING_NUM", ECSShippingNo)
                        ' Indexing an XmlElement by name returns its first child element with that
                        ' name, or Nothing. A missing child makes InnerText throw, and the Catch
                        ' below skips this document.
                        cmd.Parameters.AddWithValue("@DOCUMENT_PROVIDER", xEltitem("PROVIDER").InnerText)
                        cmd.Parameters.AddWithValue("@DOCUMENT_TYPE", xEltitem("DOCUMENTTYPE").InnerText)
                        cmd.Parameters.AddWithValue("@DESCRIPTION", xEltitem("DOCUMENTDESCRIPTION").InnerText)
                        cmd.Parameters.AddWithValue("@NO_OF_DOCUMENTS", xEltitem("NUMBEROFFOCUMENTS").InnerText)

                        con.Open()
                        cmd.Connection = con
                        cmd.ExecuteNonQuery()

                        con.Close()
                        Console.WriteLine("Updated shipping number " + Convert.ToString(ECSShippingNo) + " into Documents table on ID" + HandlingUnit)

                    End Using

                    Dim strDOCXml As String
                    ' Wrapping the element's inner XML in a new root and reparsing it limits the
                    ' DOCUMENTURL search to this document, so URLs from other DOCUMENT elements
                    ' are not repeated under it. The document row is already written by this
                    ' point, so a URL failure leaves it without some or all of its URLs.
                    strDOCXml = "<DOC>" + xEltitem.InnerXml + "</DOC>"
                    Dim ElementDOCXML As New XmlDocument()
                    ElementDOCXML.LoadXml(strDOCXml)
                    Dim DOCURLLIST As XmlNodeList
                    DOCURLLIST = ElementDOCXML.GetElementsByTagName("DOCUMENTURL")
                    ' An element with no DOCUMENTURL children gets only its document row.
                    For Each childelem As XmlElement In DOCURLLIST
                        Using con As New SqlConnection(connectionstring)
                            Dim cmd As New SqlCommand()

                            Dim strurl As String = childelem.InnerText
                            Dim SQLINSERTCOMMAND As String = String.Empty
                            If (ISSupplier.ToUpper() = "TRUE") Then
                                SQLINSERTCOMMAND = "INSERT INTO XCARRIER_SUPPLIER_SHIPMENT_DOCUMENT_URLS(SHIPPING_NUM,DOCUMENT_URL,PLANT_ID,COMPANY_ID,DESCRIPTION) values(@SHIPPING_NUM,@DOCUMENT_URL,@PLANT_ID,@COMPANY_ID,@DESCRIPTION)"
                            Else
                                SQLINSERTCOMMAND = "INSERT INTO XCARRIER_SHIPMENT_DOCUMENT_URLS(SHIPPING_NUM,DOCUMENT_URL,PLANT_ID,COMPANY_ID,DESCRIPTION) values(@SHIPPING_NUM,@DOCUMENT_URL,@PLANT_ID,@COMPANY_ID,@DESCRIPTION)"
                            End If

                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = SQLINSERTCOMMAND
                            cmd.Parameters.AddWithValue("@SHIPPING_NUM", ECSShippingNo)
                            cmd.Parameters.AddWithValue("@DOCUMENT_URL", strurl)
                            cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                            cmd.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                            ' Each URL row repeats the parent document's description.
                            cmd.Parameters.AddWithValue("@DESCRIPTION", xEltitem("DOCUMENTDESCRIPTION").InnerText)

                            con.Open()
                            cmd.Connection = con
                            cmd.ExecuteNonQuery()

                            con.Close()
                        End Using
                    Next
                Catch ex As Exception
                    WriteLOG("Error in Updating shipping number " + Convert.ToString(ECSShippingNo) + " into Package master table on ID" + HandlingUnit)
                End Try

            Next



        Catch ex As Exception

        End Try
    End Sub
#Region "write to log"
    ''' <summary>
    ''' Appends the text as one line to a fixed file, opening it in append mode and closing it on
    ''' every call. No timestamp or separator is added, so callers put the context into the text.
    ''' Any error while opening or writing goes only to the console and is not rethrown, so logging
    ''' failures do not reach the caller.
    ''' </summary>
    Public Sub WriteLOG(ByVal strLogText As String)

        Try

            Dim strFilePath As String = String.Empty
            strFilePath = "C:\Shipping\ECS\BatchShipLog.txt"

            Dim file As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strFilePath, True)
            file.WriteLine(strLogText)
            file.Close()

        Catch ex As Exception
            Console.WriteLine("Exception in writing log" + ex.Message)
        End Try
    End Sub

#End Region
End Class
