Imports System.IO
Imports Xunit

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Batch table that every Row helper call fills and every status query reads.
    ''' </summary>
    Private Const Supplier As String = "XCARRIER_SUPPLIER_BATCH_SHIPMENTS"

    <Fact>
    Public Sub GatewayErrorLandsInErrorDescAndSavesNoShipment()
        ' Four rows for order 5001: row 1 loses its postal code, row 3 gets a login that is not a
        ' number, and row 4 gets a request number too short for its order type, so only row 2 is
        ' left intact.
        Dim rows As String = ProgramRun.Row(Supplier, 1, "5001", "UPS", "Open").Replace("'43215'", "''") & ProgramRun.Row(Supplier, 2, "5001", "UPS", "Open") &
            ProgramRun.Row(Supplier, 3, "5001", "UPS", "Open").Replace("'P100','7'", "'P100','clerk'") & ProgramRun.Row(Supplier, 4, "5001", "UPS", "Open").Replace("'REQ4'", "'PW1'")
        Using run As New ProgramRun(rows)
            run.Drop("ship.xml", "SHIP", "5001", True, "Open")
            ' Moved being true shows the ship file was handled even though three of its four rows
            ' failed.
            Assert.True(run.Moved("ship.xml"))
            ' The row with no postal code keeps Open, gets no ECS shipping number, and carries the
            ' gateway's postal-code complaint in ERROR_DESC.
            Dim failed = run.Query("SELECT * FROM " & Supplier & " WHERE ID = 1").Single()
            Assert.Contains("ShipTo PostalCode", CStr(failed("ERROR_DESC")))
            Assert.Equal("Open", failed("Status"))
            Assert.IsType(Of DBNull)(failed("ECS_SHIPPINGNO"))
            Assert.Equal("Shipped", run.Value("SELECT Status FROM " & Supplier & " WHERE ID = 2"))
            ' GROUP_CONCAT over the whole shipment table gives exactly REQ2, so none of the
            ' failing rows saved a shipment record.
            Assert.Equal("REQ2", run.Value("SELECT GROUP_CONCAT(DELIVERY_NUM) FROM XCARRIER_SUPPLIER_SHIPMENTS"))
            ' A shipment that cannot be saved (a login that is not a number) and a request number
            ' too short for its order type are logged, not dropped.
            Assert.Contains("Exception in saving Shipment details", File.ReadAllText(Path.Combine(run.Folder, "c:/Shipping/ECS/BatchShipLog.txt")))
            Assert.Contains("Exception in UPS request", run.Printed())
        End Using
    End Sub

    <Fact>
    Public Sub RefusedVoidLeavesGatewayTextAsStatus()
        ' Both rows are already Shipped with tracking numbers the gateway rejects, and both
        ' shipment records start active with status code SPD.
        Dim rows As String = ProgramRun.Row(Supplier, 1, "7001", "UPS", "Shipped", ",Tracking_No,ECS_SHIPPINGNO", ",'1Z-NOT-VALID',1") &
            ProgramRun.Row(Supplier, 2, "7001", "FEDEX", "Shipped", ",Tracking_No,ECS_SHIPPINGNO", ",'12345',2") &
            "INSERT INTO XCARRIER_SUPPLIER_SHIPMENTS (SHIPPING_NUM,SHIPMENT_STATUS,STATUS_CODE,ACTIVE_SHIPMENT) VALUES (1,'Shipped','SPD',1),(2,'Shipped','SPD',1);"
        Using run As New ProgramRun(rows)
            run.Drop("cancel.xml", "CANCEL", "7001", True, "Shipped")
            Assert.True(run.Moved("cancel.xml"))
            ' A refused void puts the gateway's own message into Status instead of Cancelled.
            Assert.Equal({"Invalid tracking number: 1Z-NOT-VALID", "Invalid tracking number: 12345"},
                         run.Query("SELECT Status FROM " & Supplier & " ORDER BY ID").Select(Function(r) CStr(r("Status"))))
            ' The shipments are still live.
            Assert.Equal({"Shipped SPD 1", "Shipped SPD 1"}, run.Query("SELECT SHIPMENT_STATUS || ' ' || STATUS_CODE || ' ' || ACTIVE_SHIPMENT AS S FROM XCARRIER_SUPPLIER_SHIPMENTS").Select(Function(r) CStr(r("S"))))
        End Using
    End Sub

    <Fact>
    Public Sub BatchFiltersPickTheRowsTheyName()
        ' Row 1 is on Hold while the ship drop names Open, and rows 2 and 3 share order 7001 but
        ' differ by carrier.
        Dim rows As String = ProgramRun.Row(Supplier, 1, "5001", "UPS", "Hold") &
            ProgramRun.Row(Supplier, 2, "7001", "UPS", "Shipped", ",Tracking_No", ",'1ZS200000312345678'") &
            ProgramRun.Row(Supplier, 3, "7001", "FEDEX", "Shipped", ",Tracking_No", ",'794612345678'")
        Using run As New ProgramRun(rows)
            run.Drop("ship.xml", "SHIP", "5001", True, "Open")
            ' The cancel drop gives an empty status and names FEDEX, so of the two 7001 rows only
            ' row 3 should match.
            run.Drop("cancel.xml", "CANCEL", "7001", True, "", "FEDEX")
            Assert.True(run.Moved("ship.xml"))
            Assert.True(run.Moved("cancel.xml"))
            ' Row 1 is untouched, the UPS row stays Shipped and only the FEDEX row is cancelled.
            Assert.Equal({"Hold", "Shipped", "Cancelled"}, run.Query("SELECT Status FROM " & Supplier & " ORDER BY ID").Select(Function(r) CStr(r("Status"))))
        End Using
    End Sub
End Class
