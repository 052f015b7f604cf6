Imports System.Xml
Imports System.Data.SqlClient
''' <summary>
''' Ships every open parcel in one batch. Supplier parcels go through UPS_Process, each on its own
''' thread; other parcels go through WMS_UPS, one at a time.
''' </summary>
Public Class Batch
    ''' <summary>
    ''' Replaced by statBatch with the SHIPPINGENGINE_URL element before any parcel runs, then
    ''' handed to every parcel processor, so a value set by the caller does not survive the call.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Must be set before statBatch; the same string opens every query here and is passed to each
    ''' parcel processor, which opens its own connections with it.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' The batch document, loaded by the caller; every value is read from the first element of a
    ''' tag name anywhere in it, so later duplicates and nesting are not looked at.
    ''' </summary>
    Public xml As New XmlDocument
    ''' <summary>
    ''' One Accounts object for the whole batch: every UPS_Process and WMS_UPS gets this same
    ''' reference, including threads running at once. Being a field, it keeps values from an earlier
    ''' statBatch call on this instance when the credential query finds no row.
    ''' </summary>
    Dim accountobj As New Accounts
    ''' <summary>
    ''' One slot per batch row; only supplier UPS rows get a thread, so the other slots stay
    ''' Nothing.
    ''' </summary>
    Dim t() As Threading.Thread
    ''' <summary>
    ''' Reads the batch header from xml, loads the UPS credentials of the supplier plant, asks the
    ''' stored procedure for the batch rows, looks up each row's service level and dispatches it,
    ''' then waits for the started threads. Exceptions raised before the loop or while joining reach
    ''' the caller.
    ''' </summary>
    Public Sub statBatch()

        Dim constr As String = connectionstring
        ' Each GetElementsByTagName(...)(0) here runs before the Try, so a missing element throws
        ' to the caller, and the file stays in INBOX.
        Dim batchid As String = xml.GetElementsByTagName("BATCHID")(0).InnerText.Trim
        Dim plantid As String = xml.GetElementsByTagName("PLANTID")(0).InnerText
        shippingurl = xml.GetElementsByTagName("SHIPPINGENGINE_URL")(0).InnerText
        ' The element is read as spelled; only a value equal to TRUE in any case, such as true or
        ' True, takes the supplier path, while 1 or Yes takes the other.
        Dim strIsSupplier As String = xml.GetElementsByTagName("ISSUPPIER")(0).InnerText
        Dim SUPPLIER_PLANTID As String = xml.GetElementsByTagName("SUPPLIER_PLANTID")(0).InnerText
        Dim BATCHSEQNO As String = xml.GetElementsByTagName("AUTOID")(0).InnerText
        Dim CARRIERID As String = ""

        Try
            Dim sSQL As String = String.Empty
            Dim ds As New DataSet
            Dim sDa As New SqlDataAdapter
            Using oConn As New SqlConnection(constr)
                ' The credentials come from SUPPLIER_PLANTID on both paths, not from PLANTID.
                sSQL = "SELECT ACCOUNT_NUMBER,USER_ID,PASSWORD,URL_CONFIRM,CARRIERID,URL_ACCEPT,URLVOID FROM XCARRIER_SUPPLIER_CARRIER" & " " &
                       "WHERE PLANT_ID=@PLANT_ID  AND CARRIER = 'UPS'"
                sDa = New SqlDataAdapter(sSQL, oConn)
                sDa.SelectCommand.Parameters.AddWithValue("@PLANT_ID", SUPPLIER_PLANTID)
                ds = New DataSet
                sDa.Fill(ds)
            End Using
            ' Only the first UPS row for the supplier plant is used; each field has its own Try, as
            ' in BatchCancel.
            If ds.Tables(0).Rows.Count > 0 Then
                Try
                    ' Item gives an Object; a DBNull column fails the conversion to String and is
                    ' swallowed, so that field keeps its earlier value.
                    accountobj.UPSAccount = ds.Tables(0).Rows(0).Item("ACCOUNT_NUMBER")
                Catch ex As Exception

                End Try
                Try
                    accountobj.UPSUserid = ds.Tables(0).Rows(0).Item("USER_ID")
                Catch ex As Exception

                End Try
                Try
                    accountobj.UPSPassword = ds.Tables(0).Rows(0).Item("PASSWORD")
                Catch ex As Exception

                End Try
                Try
                    accountobj.UPSURL = ds.Tables(0).Rows(0).Item("URL_CONFIRM")
                Catch ex As Exception

                End Try
                Try
                    ' ToString turns DBNull into an empty string, so this field does not fail on a
                    ' null column.
                    CARRIERID = ds.Tables(0).Rows(0).Item("CARRIERID").ToString
                Catch ex As Exception

                End Try

                ds.Clear()
            End If

            Dim da As SqlDataAdapter
            Dim cmd As New SqlCommand
            Dim ds1 As New DataSet
            Dim batchdesc As String = xml.GetElementsByTagName("BATCHDESC")(0).InnerText.Trim
            Dim batchsrc As String = xml.GetElementsByTagName("BATCHSRC")(0).InnerText.Trim
            Dim carrier As String = xml.GetElementsByTagName("CARRIER")(0).InnerText.Trim
            Dim fromdate As String = xml.GetElementsByTagName("FROMDATE")(0).InnerText.Trim
            Dim todate As String = xml.GetElementsByTagName("TODATE")(0).InnerText.Trim
            Dim mstatus As String = xml.GetElementsByTagName("STATUS")(0).InnerText.Trim
            Using con As New SqlConnection(constr)
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    ' Both procedures get the same parameter set built below.
                    If strIsSupplier.ToUpper = "TRUE" Then
                        .CommandText = "USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA"
                    Else
                        .CommandText = "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA"
                    End If

                    ' A filter left empty in the document is not sent at all, so the procedure's
                    ' own default applies instead of an empty string.
                    If plantid.Length > 0 Then .Parameters.AddWithValue("@PLANT_ID", plantid)
                    ' Dates are sent as text with times appended: a FROMDATE of D and a TODATE of
                    ' D become D 00:00:00.000 and D 23:59:59.000, covering that whole day.
                    If fromdate.Length > 0 Then .Parameters.AddWithValue("@FROMDATE", fromdate & " 00:00:00.000")
                    If todate.Length > 0 Then .Parameters.AddWithValue("@TODATE", todate & " 23:59:59.000")
                    ' As in BatchCancel, the batch is named by the AUTOID element.
                    If batchid.Length > 0 Then .Parameters.AddWithValue("@BATCH_ID", BATCHSEQNO)
                    If batchdesc.Length > 0 Then .Parameters.AddWithValue("@BATCH_DESC", batchdesc)
                    If carrier.Length > 0 Then .Parameters.AddWithValue("@CARRIER", carrier)
                    If batchsrc.Length > 0 Then .Parameters.AddWithValue("@BATCH_SOURCE", batchsrc)
                    ' Unlike the filters above, STATUS is sent even when its element is empty.
                    .Parameters.AddWithValue("@STATUS", mstatus)
                    .Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")

                    .Connection = con

                End With

                da = New SqlDataAdapter(cmd)
                da.Fill(ds1)
                ' From here ds holds the batch rows, not the credential row.
                ds = ds1
            End Using

            ' The first row's ship date serves the whole batch; with no rows or no date it is "".
            Dim SHIPDATE As String = ""
            If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0).Item("SHIPDATE")) Then SHIPDATE = ds.Tables(0).Rows(0).Item("SHIPDATE")
            ' Every parcel of the batch gets the same processing time.
            Dim SHIPTIME As String = Now.ToString("HH:mm:ss")
            ' Sized to the row count; with no rows, ReDim t(-1) gives an empty array, so the join
            ' loop below does nothing.
            ReDim t(ds.Tables(0).Rows.Count - 1)

            For c As Integer = 0 To ds.Tables(0).Rows.Count - 1

                ' Any failure is caught per parcel, so one bad parcel does not stop the rest.
                Try
                    Dim d As DataRow = ds.Tables(0).Rows(c)
                    Dim Carrier1 As String = d("Carrier").ToString
                    Dim Service As String = d("Service").ToString
                    Dim ds_sl_name As New DataSet
                    Using oConn As New SqlConnection(constr)
                        Try
                            ' The service level is matched by plant, carrier and the row's Service
                            ' name; a failed lookup is swallowed and leaves a DataSet with no
                            ' table, so using it below throws and the per-parcel Catch skips the
                            ' row.
                            sSQL = "select * from XCARRIER_SERVICELEVEL" & " " &
                                   "where PLANT_ID=@PLANT_ID  AND CARRIER=@CARRIER  AND SERVICE_LEVEL_NAME=@SERVICE_LEVEL_NAME"
                            sDa = New SqlDataAdapter(sSQL, oConn)
                            sDa.SelectCommand.Parameters.AddWithValue("@PLANT_ID", plantid)
                            sDa.SelectCommand.Parameters.AddWithValue("@CARRIER", Carrier1)
                            sDa.SelectCommand.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", Service)
                            ds_sl_name = New DataSet
                            sDa.Fill(ds_sl_name)
                        Catch ex As Exception

                        End Try
                    End Using
                    ' Only UPS parcels are shipped; rows of any other carrier are passed over.
                    If Carrier1.ToUpper.StartsWith("UPS") Then
                        Dim plant As New PLANTADDRESS
                        plant.company = d("SHIPFROMCOMPANY").ToString
                        plant.contact = d("SHIPFROMCONTACT").ToString
                        plant.streetAddress1 = d("SHIPFROMADDRESSLINE1").ToString
                        plant.streetAddress2 = d("SHIPFROMADDRESSLINE2").ToString
                        plant.city = d("SHIPFROMCITY").ToString
                        plant.state = d("SHIPFROMSTATE").ToString
                        plant.zipcode = d("SHIPFROMZIPCODE").ToString
                        plant.country = d("SHIPFROMCOUNTRY").ToString
                        plant.Phone = d("SHIPFROMPHONE").ToString
                        plant.email = d("SHIPFROMEMAIL").ToString
                        If strIsSupplier.ToUpper = "TRUE" Then
                            Dim objUPS As New UPS_Process
                            objUPS.d = d
                            ' Only the first service-level row is used; with no matching row
                            ' Rows(0) throws and the parcel is skipped before any thread is made.
                            objUPS.s = ds_sl_name.Tables(0).Rows(0)
                            objUPS.account = accountobj
                            objUPS.plant = plant
                            objUPS.IsSupplier = strIsSupplier
                            objUPS.SHIPDATE = SHIPDATE
                            objUPS.SHIPTIME = SHIPTIME
                            objUPS.connectionstring = connectionstring
                            objUPS.shippingurl = shippingurl
                            objUPS.ubatchid = batchid
                            objUPS.uPLANTID = plantid
                            objUPS.CARRIER_ID = CARRIERID
                            objUPS.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            objUPS.service = Service
                            ' The row's 1-based position: the third row gets 3.
                            objUPS.xcount = (c + 1).ToString
                            ' The thread is started and the loop goes on at once, so supplier
                            ' parcels run side by side while this method keeps dispatching.
                            t(c) = New Threading.Thread(AddressOf objUPS.processUPSRequest)
                            t(c).Start()
                        Else
                            Dim dups As New WMS_UPS
                            dups.d = d
                            ' This path passes the row's SERVICE_LEVEL_CODE, while the supplier
                            ' path passes the Service name and the whole service-level row.
                            dups.service = ds_sl_name.Tables(0).Rows(0).Item("SERVICE_LEVEL_CODE").ToString
                            dups.plant = plant
                            dups.account = accountobj
                            dups.connectionstring = connectionstring
                            dups.shippingurl = shippingurl
                            dups.ubatchid = batchid
                            dups.uPLANTID = plantid
                            ' Runs on this thread, so non-supplier parcels go one after another
                            ' and each finishes before the next row is read.
                            dups.processShipment_SOAP()
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next

            ' The file is moved only once every parcel of the batch is done.
            For Each th As Threading.Thread In t
                ' Nothing slots are rows that started no thread. Join waits without a time limit,
                ' so one hung parcel holds up the return.
                If th IsNot Nothing Then th.Join()
            Next

        Catch ex As Exception
            ' As in BatchCancel, a failure outside the per-parcel Try is thrown on, so the caller
            ' leaves the file in INBOX.
            Throw
        End Try
    End Sub

End Class
