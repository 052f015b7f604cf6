' Stand-in for the ECS API shipping gateway (…/ECSAPI/Service.asmx), for this machine only. It takes
' the SOAP processRequest envelopes that the program posts and answers the carrier request nested
' in strContents1: a UPS ShipmentRequest gets tracking numbers, freight and document URLs computed
' from it; UPS VoidShipmentRequest and FedEx DeleteShipmentRequest void a tracking number once.
' Labels and packing slips are not drawn: the documents name URLs only.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class EcsApiStandIn
    Private ReadOnly listener As New HttpListener
    Private ReadOnly issued As New HashSet(Of String)
    Private ReadOnly voided As New HashSet(Of String)
    Private ReadOnly random As New Random

    Public Sub New(ByVal prefix As String)
        listener.Prefixes.Add(prefix)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim th As New Threading.Thread(AddressOf Listen)
        th.IsBackground = True
        th.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(context))
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Handle(ByVal context As HttpListenerContext)
        Dim answer As String
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(New StreamReader(context.Request.InputStream).ReadToEnd())
            SyncLock voided
                answer = Reply(doc, context.Request.Url.GetLeftPart(UriPartial.Authority))
            End SyncLock
            context.Response.StatusCode = 200
        Catch ex As XmlException
            answer = "<Error>" & SecurityElement.Escape(ex.Message) & "</Error>"
            context.Response.StatusCode = 400
        End Try
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ' The first element below node named by each local name in turn, or Nothing.
    Private Shared Function Find(ByVal node As XmlNode, ByVal ParamArray names() As String) As XmlNode
        For Each name As String In names
            If node Is Nothing Then Return Nothing
            node = node.SelectSingleNode(".//*[local-name()='" & name & "']")
        Next
        Return node
    End Function

    Private Shared Function Text(ByVal node As XmlNode, ByVal ParamArray names() As String) As String
        Dim found As XmlNode = Find(node, names)
        Return If(found Is Nothing, "", found.InnerText.Trim())
    End Function

    Private Function Reply(ByVal doc As XmlDocument, ByVal host As String) As String
        Dim contents As XmlNode = Find(doc, "strContents1")
        If Find(contents, "ShipmentRequest") IsNot Nothing Then Return Ship(contents, Find(contents, "ShipmentRequest"), host)
        If Find(contents, "VoidShipmentRequest") IsNot Nothing Then
            ' Any number of the right form is voided once in this stub, even one it never issued,
            ' since only the voided set is checked; UPS and FedEx void only shipments they
            ' created.
            Dim err As String = Void(Text(contents, "VoidShipmentRequest", "ShipmentIdentificationNumber"), "^1Z[0-9A-Z]{16}$")
            If err = "" Then Return "<VoidShipmentResponse><Response><ResponseStatus><Code>1</Code><Description>Success</Description></ResponseStatus></Response><SummaryResult><Status><Code>1</Code><Description>Voided</Description></Status></SummaryResult></VoidShipmentResponse>"
            Return "<VoidShipmentResponse><Response><ResponseStatus><Code>0</Code><Description>Failure</Description></ResponseStatus><Error><ErrorSeverity>Hard</ErrorSeverity><ErrorCode>190117</ErrorCode><ErrorDescription>" & err & "</ErrorDescription></Error></Response></VoidShipmentResponse>"
        End If
        If Find(contents, "DeleteShipmentRequest") IsNot Nothing Then
            Dim err As String = Void(Text(contents, "DeleteShipmentRequest", "TrackingNumber"), "^[0-9]{12}([0-9]{3})?$")
            Dim severity As String = If(err = "", "SUCCESS", "ERROR")
            Return "<ShipmentReply><HighestSeverity>" & severity & "</HighestSeverity><Notifications><Severity>" & severity & "</Severity><Source>ship</Source><Code>" & If(err = "", "0000", "6058") & "</Code><Message>" & If(err = "", "Success", err) & "</Message></Notifications></ShipmentReply>"
        End If
        Return "<Error>No ShipmentRequest, VoidShipmentRequest or DeleteShipmentRequest in strContents1</Error>"
    End Function

    ' Voids a tracking number once; answers the error text, or "" when it is voided now.
    Private Function Void(ByVal trackingNumber As String, ByVal form As String) As String
        If Not Regex.IsMatch(trackingNumber, form) Then Return "Invalid tracking number: " & SecurityElement.Escape(trackingNumber)
        If Not voided.Add(trackingNumber) Then Return "The shipment " & trackingNumber & " has already been voided"
        Return ""
    End Function

    Private Function Ship(ByVal contents As XmlNode, ByVal request As XmlNode, ByVal host As String) As String
        Dim shipperNumber As String = Text(request, "Shipper", "ShipperNumber")
        Dim service As String = Text(request, "Service", "Code")
        Dim packages As XmlNodeList = request.SelectNodes(".//*[local-name()='Package']")
        Dim weights As New List(Of Decimal)
        Dim missing As New List(Of String)
        If shipperNumber = "" Then missing.Add("Shipper ShipperNumber")
        If Text(request, "ShipTo", "PostalCode") = "" Then missing.Add("ShipTo PostalCode")
        If Text(request, "ShipTo", "CountryCode") = "" Then missing.Add("ShipTo CountryCode")
        If service = "" Then missing.Add("Service Code")
        For Each package As XmlNode In packages
            Dim weight As Decimal
            If Not Decimal.TryParse(Text(package, "PackageWeight", "Weight"), NumberStyles.Number, CultureInfo.InvariantCulture, weight) OrElse weight <= 0 Then
                missing.Add("Package PackageWeight Weight above 0")
            End If
            weights.Add(weight)
        Next
        If packages.Count = 0 Then missing.Add("Package")
        If missing.Count > 0 Then
            Return "<ShipmentResponse><Error>Missing or invalid " & SecurityElement.Escape(String.Join(", ", missing.Distinct())) & "</Error></ShipmentResponse>"
        End If

        ' Rates by UPS service code: a charge per package and one per pound.
        Dim rates As New Dictionary(Of String, Decimal()) From {{"01", {28D, 2.9D}}, {"02", {16D, 1.8D}}, {"03", {9D, 0.85D}}, {"12", {12D, 1.3D}}}
        Dim rate As Decimal() = If(rates.ContainsKey(service), rates(service), {14D, 1.5D})
        Dim freight As Decimal = weights.Sum(Function(weight) rate(0) + rate(1) * weight)
        Dim prefix As String = "1Z" & (Regex.Replace(shipperNumber.ToUpper, "[^0-9A-Z]", "") & "000000").Substring(0, 6) & (Regex.Replace(service, "[^0-9]", "") & "00").Substring(0, 2)
        Dim numbers As New List(Of String)
        While numbers.Count < weights.Count
            ' The last eight characters are random digits in this stub, with no check digit as a
            ' real UPS 1Z number ends with.
            Dim number As String = prefix & random.Next(0, 100000000).ToString("D8")
            If issued.Add(number) Then numbers.Add(number)
        End While

        Dim answer As New StringBuilder
        answer.Append("<ShipmentResponse><Response><ResponseStatus><Code>1</Code><Description>Success</Description></ResponseStatus></Response><ShipmentResults>")
        answer.Append("<TotalFreight>USD" & freight.ToString("0.00", CultureInfo.InvariantCulture) & "</TotalFreight>")
        answer.Append("<MasterTracking>" & numbers(0) & "</MasterTracking>")
        For Each number As String In numbers
            answer.Append("<PackageResults><TrackingNumber>" & number & "</TrackingNumber></PackageResults>")
        Next
        answer.Append("</ShipmentResults><DOCUMENTS>")
        answer.Append("<DOCUMENT><PROVIDER>UPS</PROVIDER><DOCUMENTTYPE>LABEL</DOCUMENTTYPE><DOCUMENTDESCRIPTION>Shipping label</DOCUMENTDESCRIPTION><NUMBEROFFOCUMENTS>" & numbers.Count & "</NUMBEROFFOCUMENTS>")
        For Each number As String In numbers
            answer.Append("<DOCUMENTURL>" & host & "/ECSAPI/Documents/" & number & ".gif</DOCUMENTURL>")
        Next
        answer.Append("</DOCUMENT>")
        If Find(contents, "ECSReports") IsNot Nothing Then
            answer.Append("<DOCUMENT><PROVIDER>ECS</PROVIDER><DOCUMENTTYPE>PACKINGSLIP</DOCUMENTTYPE><DOCUMENTDESCRIPTION>Packing slip</DOCUMENTDESCRIPTION><NUMBEROFFOCUMENTS>1</NUMBEROFFOCUMENTS>")
            answer.Append("<DOCUMENTURL>" & host & "/ECSAPI/Documents/" & numbers(0) & "_PACKINGSLIP.pdf</DOCUMENTURL></DOCUMENT>")
        End If
        answer.Append("</DOCUMENTS></ShipmentResponse>")
        Return answer.ToString()
    End Function
End Class
