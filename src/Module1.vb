' Runs as an endless polling process that reads XML batch request files from an INBOX folder and
' dispatches each by its OPERATION element. SHIP files go to a Batch object and CANCEL files to a
' BatchCancel object; each is given the loaded document and the connection string str read at
' startup. A file is moved to BACKUP only after its batch call returns without an exception. A
' tray icon's Exit menu item is the means to stop the process.
Imports System.Xml
Imports System.IO

Module Module1
    Dim objSaveShipment As SaveShipment = New SaveShipment
    Public updateshippingcon As SqlClient.SqlConnection

    Public responsecount As Integer = 0
    Public count As Integer = 0
    Dim contextmenu As ContextMenu = New ContextMenu()
    Dim notify As NotifyIcon
    Public str As String = String.Empty

    Sub Main(ByVal args() As String)
        Try
            ' If the connection string cannot be read, this is printed and str stays empty. Each
            ' batch then fails to connect, and its file stays in INBOX.
            str = System.Configuration.ConfigurationManager.ConnectionStrings("xCarrierConnectionString").ConnectionString

        Catch ex As Exception
            Console.WriteLine("Error in reading connection string " & ex.Message)
        End Try

        notify = New NotifyIcon()
        notify.Icon = SystemIcons.Application
        contextmenu.MenuItems.Add("Exit", AddressOf Menu_OnExit)
        notify.ContextMenu = contextmenu
        notify.Visible = True

        ' Runs until the process ends, rescanning INBOX on each pass. An exception in one file
        ' leaves that file in INBOX, to be read again on the next pass, and the files after it
        ' are still read.
        While (True)
            ' Lets the tray icon's Exit click be handled, since the loop otherwise never yields to
            ' the message queue.
            Application.DoEvents()
            ' One document is reused for every file in a pass, and each Load replaces its content.
            Dim doc As XmlDocument = New XmlDocument
            Try
                Dim getSize As String = ""
                ' If INBOX is missing, GetFiles throws, the outer Catch reports it, and the next
                ' pass tries again.
                Dim di As New IO.DirectoryInfo("c:\Shipping\DORDANOR\SupplierBatchShipRequest\INBOX")
                Dim di2 As New IO.DirectoryInfo("c:\Shipping\DORDANOR\SupplierBatchShipRequest\BACKUP")

                ' Iterate through all the .xml file types
                For Each fi As IO.FileInfo In di.GetFiles("*.xml")
                    Try
                        ' Rounds bytes to kilobytes, so 1536 bytes gives 1.5, which rounds to 2,
                        ' and 2560 bytes gives 2.5, which rounds to the even value 2.
                        getSize = Math.Round(fi.Length / 1024).ToString
                        Console.WriteLine("File Name: {0}", fi.Name)
                        Console.WriteLine("File Full Name: {0}", fi.FullName)
                        Console.WriteLine("File Size (KB): {0}", getSize)
                        Console.WriteLine("File Extension: {0}", fi.Extension)
                        Console.WriteLine("Last Accessed: {0}", fi.LastAccessTime)
                        Console.WriteLine("Read Only: {0}", False.ToString)

                        doc.Load(fi.FullName)
                        Dim node As XmlNodeList = doc.GetElementsByTagName("OPERATION")
                        ' A file without an OPERATION or BATCHID element makes node(0) Nothing, so
                        ' InnerText throws and the file stays in INBOX.
                        Dim value As String = node(0).InnerText

                        Dim node2 As XmlNodeList = doc.GetElementsByTagName("BATCHID")
                        Dim batchid As String = node2(0).InnerText

                        ' ToUpper makes "ship" match too. Any value other than SHIP or CANCEL
                        ' takes neither branch, so that file is never moved and is read again on
                        ' every pass.
                        If value.ToUpper = "SHIP" Then
                            Dim objBatch As Batch = New Batch
                            objBatch.connectionstring = str
                            objBatch.xml = doc
                            Console.WriteLine("Entered in Ship method for " & batchid)
                            objBatch.statBatch()
                            ' File.Move throws if BACKUP already holds a file of this name,
                            ' leaving it in INBOX, so its batch runs again on the next pass.
                            System.IO.File.Move(fi.FullName, di2.FullName & "\" & fi.Name)
                        ElseIf value.ToUpper = "CANCEL" Then
                            Dim objBatchCancel As BatchCancel = New BatchCancel
                            objBatchCancel.connectionstring = str
                            objBatchCancel.xml = doc
                            Console.WriteLine("Entered in Cancel method")
                            objBatchCancel.statBatchCancel()
                            System.IO.File.Move(fi.FullName, di2.FullName & "\" & fi.Name)
                        End If
                    Catch e As Exception
                        Console.WriteLine("Error in reading xml" & e.Message)
                    End Try
                Next

            Catch e As Exception
                Console.WriteLine("Error in reading xml" & e.Message)
            End Try
        End While

    End Sub



    ''' <summary>
    ''' Hides and disposes the icon before End, so it is removed from the tray before the process
    ''' stops.
    ''' </summary>
    Private Sub Menu_OnExit(ByVal sender As Object, ByVal e As EventArgs)
        notify.Visible = False
        notify.Dispose()
        End
    End Sub
End Module
