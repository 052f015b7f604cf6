Imports Xunit

''' <summary>One test a job, through the built program and the stand-ins.</summary>
Public Class JobTests
    ''' <summary>
    ''' The ship tests pair Supplier rows with ISSUPPIER True and Store rows with ISSUPPIER False,
    ''' so the flag passed to Drop decides which of these two tables a batch file is expected to act
    ''' on.
    ''' </summary>
    Private Const Supplier As String = "XCARRIER_SUPPLIER_BATCH_SHIPMENTS"
    Private Const Store As String = "XCARRIER_BATCH_SHIPMENTS"

    <Fact>
    Public Sub StartMovesShipAndCancelFilesAndLeavesOthers()
        ' With no rows added, the database holds only the plant's carrier and service-level rows,
        ' so these batch files find no batch rows, yet a file still counts as done once it reaches
        ' BACKUP.
        Using run As New ProgramRun("")
            ' Files that fail come first: they stay in INBOX, and the files after them are still done.
            run.Drop("d-none.xml", Nothing, "5001", True, "Open")
            run.Drop("e-nobatch.xml", "SHIP", Nothing, True, "Open")
            ' A BACKUP file already named f-again.xml means the INBOX file of the same name is
            ' expected to stay where it is.
            run.Drop("f-again.xml", "SHIP", "9999", True, "Open", box:="BACKUP")
            run.Drop("f-again.xml", "SHIP", "9999", True, "Open")
            ' The operation is written in lower case here and the file is still done, so it is
            ' matched regardless of case.
            run.Drop("a-ship.xml", "ship", "5001", True, "Open")
            run.Drop("b-cancel.xml", "CANCEL", "7001", True, "Shipped")
            ' Moved checks up to 600 times, 100 ms apart, so each wait lasts at most about 60
            ' seconds before the assert fails.
            Assert.True(run.Moved("a-ship.xml"))
            Assert.True(run.Moved("b-cancel.xml"))
            ' This file is dropped only after both good files are done, and VOID is expected to
            ' leave it in INBOX.
            run.Drop("c-void.xml", "VOID", "5001", True, "Open")
            ' Nothing marks a file that is left alone, so a fixed three-second pause gives the
            ' program time to reach c-void.xml before the INBOX checks.
            Threading.Thread.Sleep(3000)
            For Each name As String In {"c-void.xml", "d-none.xml", "e-nobatch.xml", "f-again.xml"}
                Assert.True(run.InFolder("INBOX", name))
            Next
        End Using
        ' Without the connection string the batches cannot be done: that is printed, and the files stay.
        Using run As New ProgramRun("", "<configuration/>")
            ' The configuration given is empty, so the program has no connection string to read.
            run.Drop("a-ship.xml", "SHIP", "5001", True, "Open")
            run.Drop("b-cancel.xml", "CANCEL", "7001", True, "Shipped")
            Threading.Thread.Sleep(3000)
            Assert.True(run.InFolder("INBOX", "a-ship.xml"))
            Assert.True(run.InFolder("INBOX", "b-cancel.xml"))
            Assert.Contains("Error in reading connection string", run.Printed())
        End Using
    End Sub

    <Fact>
    Public Sub ShipSupplierBatchSavesEachUpsRowAsShipment()
        ' Replacing ",1,4.5," turns row 2's QTY of 1 into 2, since QTY is followed by WEIGHT 4.5.
        ' Row 3 is FEDEX in the same batch and is expected to be passed over.
        Dim rows As String = ProgramRun.Row(Supplier, 1, "5001", "UPS", "Open") &
            ProgramRun.Row(Supplier, 2, "5001", "UPS", "Open").Replace(",1,4.5,", ",2,4.5,") &
            ProgramRun.Row(Supplier, 3, "5001", "FEDEX", "Open") &
            "INSERT INTO XCARRIER_SHIPREQUESTMASTER (SHIPREQ_ID,STATUS) VALUES ('REQ1','Open'),('REQ2','Open');"
        Using run As New ProgramRun(rows)
            run.Drop("ship.xml", "SHIP", "5001", True, "Open")
            Assert.True(run.Moved("ship.xml"))
            ' ID < 3 selects the two UPS rows, 1 and 2.
            Dim shipped = run.Query("SELECT * FROM " & Supplier & " WHERE ID < 3 ORDER BY ID")
            Assert.NotEqual(shipped(0)("Tracking_No"), shipped(1)("Tracking_No"))
            For Each row In shipped
                Dim id As Integer = CInt(row("ID"))
                Assert.Equal("Shipped", row("Status"))
                Assert.Equal("", row("ERROR_DESC"))
                Assert.True(CDec(row("Freight")) > 0)
                ' ECS_SHIPPINGNO is what joins each batch row to its saved shipment, packages and
                ' documents.
                Dim shipment = run.Query("SELECT * FROM XCARRIER_SUPPLIER_SHIPMENTS WHERE SHIPPING_NUM = " & CInt(row("ECS_SHIPPINGNO"))).Single()
                Assert.Equal("REF" & id, shipment("REFERENCE1"))
                Assert.Equal(row("Tracking_No"), shipment("TRACKING_NUMBER"))
                Dim packages = run.Query("SELECT TRACKING_NUM, (SELECT COUNT(*) FROM XCARRIER_SUPPLIER_PACKING_ITEMS i WHERE i.HANDLING_UNIT = p.HANDLING_UNIT) AS ITEMS FROM XCARRIER_SUPPLIER_PACKAGE_MASTER p WHERE SHIPPING_NUM = " & CInt(row("ECS_SHIPPINGNO")))
                ' Packages track QTY: row 1 gives one distinct tracking number and row 2 gives
                ' two.
                Assert.Equal(id, packages.Select(Function(p) p("TRACKING_NUM")).Distinct().Count())
                ' SQLite returns COUNT(*) as a 64-bit integer, so the expected value is written as
                ' a Long.
                Assert.All(packages, Sub(p) Assert.Equal(1L, p("ITEMS")))
                Assert.Equal("2", run.Value("SELECT COUNT(*) FROM XCARRIER_SUPPLIER_SHIPMENT_DOCUMENTS WHERE SHIPPING_NUM = " & CInt(row("ECS_SHIPPINGNO"))))
                ' The URL count is one more than the package count: 2 for row 1 and 3 for row 2.
                Assert.Equal(CStr(id + 1), run.Value("SELECT COUNT(*) FROM XCARRIER_SUPPLIER_SHIPMENT_DOCUMENT_URLS WHERE SHIPPING_NUM = " & CInt(row("ECS_SHIPPINGNO"))))
                Assert.Equal("Shipped " & CStr(row("Tracking_No")), run.Value("SELECT STATUS || ' ' || TRACKING_NUM FROM XCARRIER_SHIPREQUESTMASTER WHERE SHIPREQ_ID = 'REQ" & id & "'"))
            Next
            ' Rows of other carriers are passed over.
            Assert.Equal("Open", run.Value("SELECT Status || IFNULL(Tracking_No, '') FROM " & Supplier & " WHERE ID = 3"))
            ' The plant's carrier row holds a password, and the printed output must never show it
            ' as a connection string part.
            Assert.DoesNotContain("Password=", run.Printed())
        End Using
    End Sub

    <Fact>
    Public Sub ShipStoreBatchGivesEachRowItsOwnTrackingNumber()
        Using run As New ProgramRun(ProgramRun.Row(Store, 1, "6001", "UPS", "Open") & ProgramRun.Row(Store, 2, "6001", "UPS", "Open"))
            run.Drop("ship.xml", "SHIP", "6001", False, "Open")
            Assert.True(run.Moved("ship.xml"))
            Dim rows = run.Query("SELECT Status, Tracking_No, Freight FROM " & Store)
            ' Store rows end in Processed, where supplier rows end in Shipped.
            Assert.All(rows, Sub(row) Assert.Equal("Processed", row("Status")))
            Assert.All(rows, Sub(row) Assert.StartsWith("1Z", CStr(row("Tracking_No"))))
            Assert.NotEqual(rows(0)("Tracking_No"), rows(1)("Tracking_No"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelBatchVoidsUpsAndFedexParcels()
        ' The extra columns link row 1 to shipment 1 and row 2 to shipment 2. Unlike SHIP, CANCEL
        ' acts on the FEDEX row too.
        Dim rows As String = ProgramRun.Row(Supplier, 1, "7001", "UPS", "Shipped", ",Tracking_No,ECS_SHIPPINGNO", ",'1ZS200000312345678',1") &
            ProgramRun.Row(Supplier, 2, "7001", "FEDEX", "Shipped", ",Tracking_No,ECS_SHIPPINGNO", ",'794612345678',2") &
            "INSERT INTO XCARRIER_SUPPLIER_SHIPMENTS (SHIPPING_NUM,SHIPMENT_STATUS,STATUS_CODE,ACTIVE_SHIPMENT) VALUES (1,'Shipped','SPD',1),(2,'Shipped','SPD',1);"
        Using run As New ProgramRun(rows)
            run.Drop("cancel.xml", "CANCEL", "7001", True, "Shipped")
            Assert.True(run.Moved("cancel.xml"))
            Assert.Equal({"Cancelled", "Cancelled"}, run.Query("SELECT Status FROM " & Supplier & " ORDER BY ID").Select(Function(r) CStr(r("Status"))))
            ' Each cancelled shipment gets status code CAN and ACTIVE_SHIPMENT 0.
            Assert.Equal({"Cancelled CAN 0", "Cancelled CAN 0"}, run.Query("SELECT SHIPMENT_STATUS || ' ' || STATUS_CODE || ' ' || ACTIVE_SHIPMENT AS S FROM XCARRIER_SUPPLIER_SHIPMENTS").Select(Function(r) CStr(r("S"))))
        End Using
    End Sub

    <Fact>
    Public Sub PublicHelpersMatchPrefixAndFormatDate()
        Dim via As New BatchShipmentThread.SHIPVIA
        ' With no shipviacode set, any lookup returns an empty string.
        Assert.Equal("", via.getCarrierAndService("UPS"))
        via.shipviacode = {"FEDEX GROUND", "UPS GROUND", "UPS NEXT DAY"}
        ' FEDEX GROUND does not begin with UPS, and UPS GROUND is returned ahead of UPS NEXT DAY,
        ' which also matches.
        Assert.Equal("UPS GROUND", via.getCarrierAndService("UPS"))
        Assert.Equal("", via.getCarrierAndService("DHL"))
        ' Month and day are padded to two digits: 3/7/2024 becomes 2024-03-07, followed by a T and
        ' the time.
        Assert.StartsWith("2024-03-07T", New BatchShipmentThread.WMS_UPS().getDate("3/7/2024"))
        ' The time must be three two-digit fields with nothing after them.
        Assert.Matches("^2024-11-25T\d\d:\d\d:\d\d$", New BatchShipmentThread.WMS_UPS().getDate("11/25/2024"))
    End Sub
End Class
