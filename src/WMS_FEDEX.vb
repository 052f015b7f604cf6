Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Security
''' <summary>
''' One instance voids one FedEx parcel of a batch row. The caller sets d, TrackingNo, IsSupplier,
''' connectionstring and shippingurl (plus the batch and plant names) before calling
''' voidShipment_SOAP.
''' </summary>
Public Class WMS_FEDEX
    ''' <summary>
    ''' Gateway address the void request is posted to; when it is empty WebRequest.Create throws,
    ''' the Catch swallows it and nothing is sent or updated.
    ''' </summary>
    Public shippingurl As String = ""
    Public connectionstring As String = ""
    Public plant As New PLANTADDRESS
    Public account As New Accounts
    Public fbatchid As String = ""
    Public fPLANTID As String = ""
    Public service As String = ""
    ''' <summary>
    ''' The batch row being voided; it must have batchno, ID and ECS_SHIPPINGNO columns, or the
    ''' updates throw after the void was already sent.
    ''' </summary>
    Public d As DataRow
    Public TrackingNo As String = ""
    ''' <summary>
    ''' Only TRUE in any case selects the supplier batch table.
    ''' </summary>
    Public IsSupplier As String = ""
    Public SUPPLIER_PLANTID As String = ""
    ''' <summary>
    ''' Escapes every interpolated value, as in WMS_UPS.
    ''' </summary>
    Private Shared Function XmlText(ByVal value As Object) As String
        Return SecurityElement.Escape(Convert.ToString(value))
    End Function
    ''' <summary>
    ''' This method voids TrackingNo through the gateway, then sets the batch row status and, when the
    ''' void succeeded, cancels the supplier shipment, as WMS_UPS.voidShipment_SOAP does. All failures
    ''' are swallowed.
    ''' </summary>
    Public Sub voidShipment_SOAP()
        Try
            Dim xmlreq As String = ""
            ' The FedEx DeleteShipmentRequest is nested as live XML inside strContents1 of the
            ' outer processRequest envelope, not as escaped text; only TrackingNo and the tname
            ' parts are escaped.
            xmlreq += "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'  xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>"
            xmlreq += "<soap:Body>"
            xmlreq += "<processRequest xmlns='processRequest'>"
            xmlreq += "<strContents1>"
            xmlreq += "<FRequest>"
            xmlreq += "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v17='http://fedex.com/ws/ship/v17'>"
            xmlreq += "<soapenv:Body>"
            xmlreq += "<v17:DeleteShipmentRequest>"
            xmlreq += "<v17:TrackingId>"
            xmlreq += "<v17:TrackingIdType>FEDEX</v17:TrackingIdType>"
            xmlreq += "<v17:TrackingNumber>" & XmlText(TrackingNo) & "</v17:TrackingNumber>"
            xmlreq += "</v17:TrackingId>"
            xmlreq += "<v17:DeletionControl>DELETE_ALL_PACKAGES</v17:DeletionControl>"
            xmlreq += "</v17:DeleteShipmentRequest>"
            xmlreq += "</soapenv:Body>"
            xmlreq += "</soapenv:Envelope>"
            xmlreq += "</FRequest>"
            xmlreq += "</strContents1>"
            ' Names the gateway's file for this call: fbatchid B7 and fPLANTID P1 give
            ' FEDEX_VOID_B7_P1.xml.
            xmlreq += "<tname>FEDEX_VOID_" & XmlText(fbatchid) & "_" & XmlText(fPLANTID) & ".xml</tname>"
            xmlreq += "<isEncript/>"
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

            Dim w As Net.HttpWebRequest = Net.WebRequest.Create(shippingurl)
            ' With redirects off, a 3xx reply comes back as is and fails the OK check below, so
            ' nothing is updated; 4xx and 5xx replies make GetResponse throw into the Catch.
            w.AllowAutoRedirect = False
            w.Method = "POST"
            w.ContentType = "text/xml"
            Dim stream As Stream = w.GetRequestStream
            ' Encoding.Default is the machine's code page, and the content type names no charset.
            Dim byteRequest As Byte() = Encoding.Default.GetBytes(xmlreq)
            stream.Write(byteRequest, 0, byteRequest.Length)
            stream.Close()
            Dim hrep As HttpWebResponse = w.GetResponse()
            If hrep.StatusCode = HttpStatusCode.OK Then
                Dim response As String = ""
                Using sr As New StreamReader(hrep.GetResponseStream)
                    response = sr.ReadToEnd
                End Using
                hrep.Close()
                Dim doc As New System.Xml.XmlDocument()
                doc.LoadXml(response)
                ' The reply reports ERROR or FAILURE as its highest severity when the void failed;
                ' its first notification then carries the message.
                Dim error_From_cancelShipment As String = "Cancelled"
                ' Any other severity, such as WARNING or NOTE, counts as cancelled. A reply
                ' without HighestSeverity makes (0) Nothing, and the NullReferenceException skips
                ' both updates.
                Dim severity As String = doc.GetElementsByTagName("HighestSeverity")(0).InnerText
                If severity = "ERROR" OrElse severity = "FAILURE" Then
                    error_From_cancelShipment = doc.GetElementsByTagName("Message")(0).InnerText
                End If

                Using con As New SqlConnection(connectionstring)
                    Dim sqlStr As String = ""
                    If IsSupplier.ToUpper = "TRUE" Then
                        sqlStr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set status=@status where batchno=@batchno and ID=@id and tracking_no=@trackingno"
                    Else
                        sqlStr = "update XCARRIER_BATCH_SHIPMENTS set [Status] =@status  where batchno=@batchno and ID=@id and tracking_no=@trackingno  "
                    End If
                    con.Open()
                    Dim cmd As New SqlCommand(sqlStr, con)
                    ' The status column gets either Cancelled or FedEx's message text.
                    cmd.Parameters.AddWithValue("@status", error_From_cancelShipment)
                    cmd.Parameters.AddWithValue("@batchno", Convert.ToString(d("batchno")))
                    cmd.Parameters.AddWithValue("@id", Convert.ToString(d("ID")))
                    ' If keeps the parameter from being Nothing when TrackingNo was set to
                    ' Nothing.
                    cmd.Parameters.AddWithValue("@trackingno", If(TrackingNo, ""))
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using

                ' As in WMS_UPS, the supplier shipment is cancelled only when the void succeeded.
                If error_From_cancelShipment <> "Cancelled" Then Exit Try
                Using con As New SqlConnection(connectionstring)
                    ' Every shipment row with this SHIPPING_NUM is closed, with both date columns
                    ' set to the same moment.
                    Dim sqlquery As String = "UPDATE XCARRIER_SUPPLIER_SHIPMENTS SET SHIPMENT_STATUS ='Cancelled',[STATUS_CODE]='CAN',ACTIVE_SHIPMENT=0,SHIP_CANCELLED_DATE=@now, UPDATED_ON=@now WHERE SHIPPING_NUM=@shippingno "
                    con.Open()
                    Dim cmd As New SqlCommand(sqlquery, con)
                    cmd.Parameters.AddWithValue("@now", Date.Now)
                    cmd.Parameters.AddWithValue("@shippingno", Convert.ToString(d("ECS_SHIPPINGNO")))
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using
            End If
            ' Closes the response when the status was not OK; after a successful void it was
            ' already closed above, and a failed void leaves by Exit Try before here.
            hrep.Close()
        Catch ex As Exception

        End Try
    End Sub

End Class
