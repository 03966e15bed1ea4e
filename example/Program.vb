' Builds a list of three clients and saves it into FOLDER, downloads it back from URL (the web host that serves FOLDER),
' and prints the status of each serial code given after them.
' Usage: Example.exe FOLDER URL SERIAL...
Module Program
    Dim Downloaded As Boolean

    Function Main(args As String()) As Integer
        Dim folder = args(0) & Path.DirectorySeparatorChar
        Dim request As New ClientStatusRequest With {.prKey = {3, 1, 4, 1, 5, 9}, .prMainPath = folder, .prWeb_Address = args(1)}
        AddHandler request.Clients_List_Downloaded, Sub() Downloaded = True

        dtClientList = CreateNewTable(Format(Now.AddMonths(6), "d-M-yy"))
        dvClientList = dtClientList.DefaultView
        For Each client In {"SN-1001 Status_Forever Haifa", "SN-1002 Time_Limited Akko", "SN-1003 Status_Off Eilat"}
            Dim fields = client.Split(" "c)
            Dim row = dvClientList.AddNew()
            SetDefaultEvent(row)
            row(cn_client_ID) = MaxID(cn_client_ID) + 1
            row(cn_client_Serial_Code) = fields(0)
            row(cn_status) = fields(1)
            row(cn_client_city) = fields(2)
            row.EndEdit()
        Next
        SaveClientListTable(folder & "cl_lst.txt")
        dtClientList = Nothing
        dvClientList = Nothing

        request.clients_List_request()
        Dim limit = Now.AddSeconds(6)
        While Not Downloaded AndAlso Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        If Not Downloaded Then
            Console.WriteLine("The client list was not downloaded from " & args(1))
            Return 1
        End If

        For Each serial In args.Skip(2)
            Dim details = "", clientId = "", fileExpiry, clientExpiry As Date
            Dim status = request.GetClientStatus(serial, details, fileExpiry, clientExpiry, clientId)
            Console.WriteLine(serial & ": " & status & If(clientId = "", "", ", client " & clientId & " until " & clientExpiry.ToString("yyyy-MM-dd")))
        Next
        Return 0
    End Function
End Module
