Imports Xunit

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    Private Const Supplier As String = "XCARRIER_SUPPLIER_BATCH_SHIPMENTS"

    <Fact>
    Public Sub GatewayErrorLandsInErrorDescAndSavesNoShipment()
        Dim rows As String = ProgramRun.Row(Supplier, 1, "5001", "UPS", "Open").Replace("'43215'", "''") & ProgramRun.Row(Supplier, 2, "5001", "UPS", "Open")
        Using run As New ProgramRun(rows)
            run.Drop("ship.xml", "SHIP", "5001", True, "Open")
            Assert.True(run.Moved("ship.xml"))
            Dim failed = run.Query("SELECT * FROM " & Supplier & " WHERE ID = 1").Single()
            Assert.Contains("ShipTo PostalCode", CStr(failed("ERROR_DESC")))
            Assert.Equal("Open", failed("Status"))
            Assert.IsType(Of DBNull)(failed("ECS_SHIPPINGNO"))
            Assert.Equal("Shipped", run.Value("SELECT Status FROM " & Supplier & " WHERE ID = 2"))
            Assert.Equal("REQ2", run.Value("SELECT GROUP_CONCAT(DELIVERY_NUM) FROM XCARRIER_SUPPLIER_SHIPMENTS"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedVoidLeavesGatewayTextAsStatus()
        Dim rows As String = ProgramRun.Row(Supplier, 1, "7001", "UPS", "Shipped", ",Tracking_No", ",'1Z-NOT-VALID'") &
            ProgramRun.Row(Supplier, 2, "7001", "FEDEX", "Shipped", ",Tracking_No", ",'12345'")
        Using run As New ProgramRun(rows)
            run.Drop("cancel.xml", "CANCEL", "7001", True, "Shipped")
            Assert.True(run.Moved("cancel.xml"))
            Assert.Equal({"Invalid tracking number: 1Z-NOT-VALID", "Invalid tracking number: 12345"},
                         run.Query("SELECT Status FROM " & Supplier & " ORDER BY ID").Select(Function(r) CStr(r("Status"))))
        End Using
    End Sub

    <Fact>
    Public Sub BatchFiltersPickTheRowsTheyName()
        Dim rows As String = ProgramRun.Row(Supplier, 1, "5001", "UPS", "Hold") &
            ProgramRun.Row(Supplier, 2, "7001", "UPS", "Shipped", ",Tracking_No", ",'1ZS200000312345678'") &
            ProgramRun.Row(Supplier, 3, "7001", "FEDEX", "Shipped", ",Tracking_No", ",'794612345678'")
        Using run As New ProgramRun(rows)
            run.Drop("ship.xml", "SHIP", "5001", True, "Open")
            run.Drop("cancel.xml", "CANCEL", "7001", True, "", "FEDEX")
            Assert.True(run.Moved("ship.xml"))
            Assert.True(run.Moved("cancel.xml"))
            Assert.Equal({"Hold", "Shipped", "Cancelled"}, run.Query("SELECT Status FROM " & Supplier & " ORDER BY ID").Select(Function(r) CStr(r("Status"))))
        End Using
    End Sub
End Class
