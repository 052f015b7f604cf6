' Voids the shipped parcels of a batch described in the xml document by sending each one to a
' carrier-specific object. statBatchCancel needs xml and connectionstring set first. It loads the
' supplier plant's UPS credentials into accountobj, then asks a stored procedure for the batch's
' shipped parcels. For each parcel it looks up the service level code and hands the row, that code
' and the shared account and plant objects to WMS_FEDEX or WMS_UPS. An error on one parcel is
' caught so the rest still run, while failures in reading the request or loading the batch reach
' the caller.
Imports System.Xml
Imports System.Data.SqlClient
Public Class BatchCancel
    ''' <summary>
    ''' statBatchCancel overwrites this from SHIPPINGENGINE_URL and then copies it to each carrier
    ''' object.
    ''' </summary>
    Public shippingurl As String = ""
    Public connectionstring As String = ""
    ''' <summary>
    ''' Must hold the request before statBatchCancel runs. Each tag is read from its first match,
    ''' and a missing tag throws.
    ''' </summary>
    Public xml As New XmlDocument
    ''' <summary>
    ''' Passed as is to every carrier object. Nothing in this class fills its fields, so they stay
    ''' empty strings.
    ''' </summary>
    Private plantadd As New PLANTADDRESS
    ''' <summary>
    ''' One instance shared by all parcels in a run, filled once from the supplier plant's UPS row.
    ''' </summary>
    Dim accountobj As New Accounts
    Dim shipviaobj As New SHIPVIA
    Dim objSaveShipment As New SaveShipment
    ''' <summary>
    ''' Runs the whole cancel in one call. As a side effect it also sets shippingurl from the
    ''' request.
    ''' </summary>
    Public Sub statBatchCancel()

        Dim constr As String = connectionstring
        ' These reads sit outside the Try, so a missing tag throws straight to the caller before
        ' any database work.
        Dim batchid As String = xml.GetElementsByTagName("BATCHID")(0).InnerText.Trim
        Dim plantid As String = xml.GetElementsByTagName("PLANTID")(0).InnerText
        shippingurl = xml.GetElementsByTagName("SHIPPINGENGINE_URL")(0).InnerText
        Dim strIsSupplier As String = xml.GetElementsByTagName("ISSUPPIER")(0).InnerText
        Dim SUPPLIER_PLANTID As String = xml.GetElementsByTagName("SUPPLIER_PLANTID")(0).InnerText
        Dim BATCHSEQNO As String = xml.GetElementsByTagName("AUTOID")(0).InnerText
        Dim t() As Threading.Thread

        Try
            Dim sSQL As String = String.Empty
            Dim ds As New DataSet
            Dim sDa As New SqlDataAdapter
            Using oConn As New SqlConnection(constr)
                ' Credentials are looked up by SUPPLIER_PLANTID, not PLANTID, and only the first
                ' matching UPS row is used.
                sSQL = "SELECT ACCOUNT_NUMBER,USER_ID,PASSWORD,URL_CONFIRM,CARRIERID,URL_ACCEPT,URLVOID FROM XCARRIER_SUPPLIER_CARRIER" & " " &
                       "WHERE PLANT_ID=@PLANT_ID  AND CARRIER = 'UPS'"
                sDa = New SqlDataAdapter(sSQL, oConn)
                sDa.SelectCommand.Parameters.AddWithValue("@PLANT_ID", SUPPLIER_PLANTID)
                ds = New DataSet
                sDa.Fill(ds)
            End Using
            ' With no row, accountobj keeps its empty strings. Each column is read in its own Try,
            ' so a null or unconvertible value leaves just that field empty.
            If ds.Tables(0).Rows.Count > 0 Then
                Try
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
                    accountobj.UPSURL = ds.Tables(0).Rows(0).Item("URLVOID")
                Catch ex As Exception

                End Try

                ds.Clear()
            End If

            Dim da As SqlDataAdapter
            Dim cmd As New SqlCommand
            Dim ds1 As New DataSet
            Dim operation As String = xml.GetElementsByTagName("OPERATION")(0).InnerText.Trim
            Dim batchdesc As String = xml.GetElementsByTagName("BATCHDESC")(0).InnerText.Trim
            Dim batchsrc As String = xml.GetElementsByTagName("BATCHSRC")(0).InnerText.Trim
            Dim carrier As String = xml.GetElementsByTagName("CARRIER")(0).InnerText.Trim
            Dim fromdate As String = xml.GetElementsByTagName("FROMDATE")(0).InnerText.Trim
            Dim todate As String = xml.GetElementsByTagName("TODATE")(0).InnerText.Trim
            Dim mstatus As String = xml.GetElementsByTagName("STATUS")(0).InnerText.Trim
            Using con As New SqlConnection(constr)
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    ' The comparison ignores case, so "true" or "True" picks the supplier
                    ' procedure, and anything else, including empty, picks the standard one.
                    If strIsSupplier.ToUpper = "TRUE" Then
                        .CommandText = "USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA"
                    Else
                        .CommandText = "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA"
                    End If



                    ' A parameter whose source value is empty is left out of the call entirely
                    ' rather than passed as an empty string.
                    If plantid.Length > 0 Then .Parameters.AddWithValue("@PLANT_ID", plantid)

                    ' The suffixes stretch the range over whole days: FROMDATE d and TODATE e
                    ' become d 00:00:00.000 through e 23:59:59.000.
                    If fromdate.Length > 0 Then .Parameters.AddWithValue("@FROMDATE", fromdate & " 00:00:00.000")
                    If todate.Length > 0 Then .Parameters.AddWithValue("@TODATE", todate & " 23:59:59.000")
                    ' The check tests BATCHID, but the value sent is the AUTOID read into
                    ' BATCHSEQNO.
                    If batchid.Length > 0 Then .Parameters.AddWithValue("@BATCH_ID", BATCHSEQNO)
                    If batchdesc.Length > 0 Then .Parameters.AddWithValue("@BATCH_DESC", batchdesc)
                    If carrier.Length > 0 Then .Parameters.AddWithValue("@CARRIER", carrier)
                    If batchsrc.Length > 0 Then .Parameters.AddWithValue("@BATCH_SOURCE", batchsrc)
                    ' These two values are fixed here rather than taken from the request's STATUS
                    ' and OPERATION tags.
                    .Parameters.AddWithValue("@STATUS", "Shipped")
                    .Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")


                    .Connection = con

                End With

                da = New SqlDataAdapter(cmd)
                da.Fill(ds1)
                ds = ds1
            End Using

            ReDim Preserve t(ds.Tables(0).Rows.Count)

            ' An empty result ends the method with nothing voided.
            If ds.Tables(0).Rows.Count > 0 Then
                Dim SHIPDATE As String = ds.Tables(0).Rows(0).Item("SHIPDATE").ToString
                For c As Integer = 0 To ds.Tables(0).Rows.Count - 1

                    Try
                        Dim Carrier1 As String = String.Empty
                        Dim Tracking_No As String = String.Empty
                        Dim Service As String = String.Empty
                        ' The columns are read in order, so if one is missing, the fields after it
                        ' stay empty. For example, a missing Tracking_No also leaves Service
                        ' empty.
                        Try
                            Carrier1 = ds.Tables(0).Rows(c).Item("Carrier").ToString
                            Tracking_No = ds.Tables(0).Rows(c).Item("Tracking_No").ToString
                            Service = ds.Tables(0).Rows(c).Item("Service").ToString
                        Catch ex As Exception
                        End Try
                        Dim ds_sl_name As New DataSet
                        Using oConn As New SqlConnection(constr)
                            ' If this query fails, ds_sl_name has no table, so the Tables(0) read
                            ' in either carrier branch throws and the per-parcel Catch skips that
                            ' parcel.
                            Try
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
                        ' Matching is on the upper-cased prefix, so "FedEx Ground" takes the FedEx
                        ' branch and "UPS Ground" the UPS branch. Any other carrier is passed over
                        ' without a call.
                        Dim upper_carrier As String = Carrier1.ToUpper
                        If upper_carrier.StartsWith("FEDEX") Then
                            Dim dfedex As New WMS_FEDEX
                            dfedex.d = ds.Tables(0).Rows(c)
                            ' A lookup with no rows makes Rows(0) throw here, so the parcel is
                            ' skipped before voidShipment_SOAP runs.
                            dfedex.service = ds_sl_name.Tables(0).Rows(0).Item("SERVICE_LEVEL_CODE").ToString
                            dfedex.plant = plantadd
                            ' The credentials in accountobj came from the UPS row, yet the FedEx
                            ' object receives them too.
                            dfedex.account = accountobj
                            dfedex.fbatchid = batchid
                            dfedex.fPLANTID = plantid
                            dfedex.connectionstring = connectionstring
                            dfedex.shippingurl = shippingurl
                            dfedex.TrackingNo = Tracking_No
                            dfedex.IsSupplier = strIsSupplier
                            dfedex.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            dfedex.voidShipment_SOAP()
                        ElseIf upper_carrier.StartsWith("UPS") Then
                            Dim dups As New WMS_UPS
                            dups.d = ds.Tables(0).Rows(c)
                            dups.service = ds_sl_name.Tables(0).Rows(0).Item("SERVICE_LEVEL_CODE").ToString
                            dups.plant = plantadd
                            dups.account = accountobj
                            dups.connectionstring = connectionstring
                            dups.shippingurl = shippingurl
                            ' This gets BATCHID itself, whereas the stored procedure received
                            ' AUTOID.
                            dups.ubatchid = batchid
                            dups.uPLANTID = plantid
                            dups.TrackingNo = Tracking_No
                            dups.IsSupplier = strIsSupplier
                            dups.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            dups.voidShipment_SOAP()
                        End If
                    Catch ex As Exception

                    End Try


                Next

            End If

        Catch ex As Exception
            ' A failure outside the per-parcel Try, such as the database being unreachable, is
            ' thrown on, so the caller leaves the file in INBOX.
            Throw
        End Try
    End Sub

End Class

''' <summary>
''' Plant address handed to the carrier objects. Every field starts as an empty string, so an unset
''' field reads as empty rather than Nothing.
''' </summary>
Public Class PLANTADDRESS
    Public company As String = ""
    Public contact As String = ""
    Public streetAddress1 As String = ""
    Public streetAddress2 As String = ""
    Public city As String = ""
    Public state As String = ""
    Public zipcode As String = ""
    Public country As String = ""
    Public Phone As String = ""
    Public email As String = ""
End Class

''' <summary>
''' The plant's UPS account, read from XCARRIER_SUPPLIER_CARRIER. Fields start as empty strings, like
''' PLANTADDRESS's.
''' </summary>
Public Class Accounts
    ''' <summary>
    ''' statBatchCancel fills these from ACCOUNT_NUMBER, USER_ID, PASSWORD and URLVOID. A failing
    ''' column read leaves that field's empty default.
    ''' </summary>
    Public UPSAccount As String = ""
    Public UPSUserid As String = ""
    Public UPSPassword As String = ""
    Public UPSURL As String = ""
End Class
