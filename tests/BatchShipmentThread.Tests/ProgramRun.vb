Imports System.Diagnostics
Imports System.IO
Imports Mono.Data.Sqlite
Imports Stubs

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One run of the built program as a user runs it: a working folder with the c:/Shipping folders,
''' the stand-ins on a database made from schema.sql and the test's own rows, and
''' BatchShipmentThread.exe under Mono with MONO_IOMAP=all. The gateway listens on port 8080, which
''' the batch files name, so a request sent anywhere else is not answered.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    ' The plant's UPS account and service levels, which every batch looks up.
    Private Const Plant As String =
        "INSERT INTO XCARRIER_SUPPLIER_CARRIER (PLANT_ID,CARRIER,CARRIERID,ACCOUNT_NUMBER,USER_ID,PASSWORD,URL_CONFIRM,URLVOID) VALUES ('S200','UPS','1','S2000A','user','secret','https://ship.example','https://void.example');" &
        "INSERT INTO XCARRIER_SERVICELEVEL VALUES ('P100','UPS','UPS Ground','03'),('P100','FEDEX','FedEx Ground','FEDEX_GROUND');"

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "bst-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sql As SqlServerStandIn
    Private ReadOnly api As New EcsApiStandIn("http://localhost:8080/ECSAPI/")
    Private ReadOnly program As Process
    Private ReadOnly output As New Text.StringBuilder

    ''' <summary>config, when given, is the program's configuration file in place of the built one.</summary>
    Public Sub New(ByVal rows As String, Optional ByVal config As String = Nothing)
        For Each box As String In {"INBOX", "BACKUP"}
            Directory.CreateDirectory(Path.Combine(Folder, "c:/Shipping/DORDANOR/SupplierBatchShipRequest", box))
        Next
        Directory.CreateDirectory(Path.Combine(Folder, "c:/Shipping/ECS"))
        Directory.CreateDirectory(Path.Combine(Folder, "c:/Shipping/xml"))
        Process.Start("ln", "-s c: " & Path.Combine(Folder, "C:")).WaitForExit()
        File.WriteAllText(Path.Combine(Folder, "rows.sql"), Plant & rows)
        SqlServerStandIn.CreateDatabase(Path.Combine(Folder, "ecs.db"), {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"), Path.Combine(Folder, "rows.sql")})
        sql = New SqlServerStandIn(Path.Combine(Folder, "ecs.db"), 1433)
        sql.Start()
        api.Start()
        Dim exe As String = GetType(BatchShipmentThread.Batch).Assembly.Location
        If config IsNot Nothing Then
            exe = Path.Combine(Folder, Path.GetFileName(exe))
            File.Copy(GetType(BatchShipmentThread.Batch).Assembly.Location, exe)
            File.WriteAllText(exe & ".config", config)
        End If
        Dim start As New ProcessStartInfo("mono", """" & exe & """")
        start.WorkingDirectory = Folder
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        program = Process.Start(start)
        AddHandler program.OutputDataReceived, Sub(sender, e)
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        program.BeginOutputReadLine()
    End Sub

    ''' <summary>What the program has printed so far.</summary>
    Public Function Printed() As String
        SyncLock output
            Return output.ToString()
        End SyncLock
    End Function

    ''' <summary>A batch row with what every job reads; more columns and values may follow.</summary>
    Public Shared Function Row(ByVal table As String, ByVal id As Integer, ByVal batch As String, ByVal carrier As String, ByVal status As String, Optional ByVal more As String = "", Optional ByVal values As String = "") As String
        Return "INSERT INTO " & table & " (ID,BatchNo,ScannedBatchID,REQUESTNO,Carrier,Service,Status,SHIPDATE,PLANT_ID,LOGIN_ID,QTY,WEIGHT,MATERIALID,REF1,SHIPTOZIPCODE,SHIPTOCOUNTRY" & more &
            ") VALUES (" & id & ",'" & batch & "','SB" & batch & "','REQ" & id & "','" & carrier & "','" & If(carrier = "UPS", "UPS Ground", "FedEx Ground") & "','" & status &
            "','2026-12-15','P100','7',1,4.5,'MAT" & id & "','REF" & id & "','43215','US'" & values & ");"
    End Function

    ''' <summary>Writes a batch file into INBOX, or the box named; Nothing as operation or batch leaves that element out.</summary>
    Public Sub Drop(ByVal name As String, ByVal operation As String, ByVal batch As String, ByVal supplier As Boolean, ByVal status As String, Optional ByVal carrier As String = "", Optional ByVal box As String = "INBOX")
        Dim op As String = If(operation Is Nothing, "", "<OPERATION>" & operation & "</OPERATION>")
        Dim id As String = If(batch Is Nothing, "", "<BATCHID>SB" & batch & "</BATCHID>")
        File.WriteAllText(Path.Combine(Folder, "c:/Shipping/DORDANOR/SupplierBatchShipRequest", box, name),
            "<BATCHREQUEST>" & op & id & "<PLANTID>P100</PLANTID><SHIPPINGENGINE_URL>http://localhost:8080/ECSAPI/Service.asmx</SHIPPINGENGINE_URL>" &
            "<ISSUPPIER>" & supplier & "</ISSUPPIER><SUPPLIER_PLANTID>S200</SUPPLIER_PLANTID><AUTOID>" & batch & "</AUTOID><BATCHDESC></BATCHDESC><BATCHSRC></BATCHSRC>" &
            "<CARRIER>" & carrier & "</CARRIER><FROMDATE>2026-12-01</FROMDATE><TODATE>2026-12-31</TODATE><STATUS>" & status & "</STATUS></BATCHREQUEST>")
    End Sub

    Public Function InFolder(ByVal box As String, ByVal name As String) As Boolean
        Return File.Exists(Path.Combine(Folder, "c:/Shipping/DORDANOR/SupplierBatchShipRequest", box, name))
    End Function

    ''' <summary>Waits until the program has moved the file to BACKUP, that is, has done its batch.</summary>
    Public Function Moved(ByVal name As String) As Boolean
        For i As Integer = 1 To 600
            If InFolder("BACKUP", name) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>Rows of a query on the database file, each column by name.</summary>
    Public Function Query(ByVal text As String) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Folder, "ecs.db"))
            con.Open()
            Using reader As SqliteDataReader = New SqliteCommand(text, con).ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    Public Function Value(ByVal text As String) As String
        Return Convert.ToString(Query(text).Single().Values.Single())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not program.HasExited Then program.Kill()
        program.WaitForExit()
        api.Stop()
        sql.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class
