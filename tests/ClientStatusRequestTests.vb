' The library keeps its list in modules, so these tests share one class and run one at a time.
Public Class ClientStatusRequestTests
    ''' <summary>
    ''' The same key is given to every request's prKey and to WriteList's encryption, so each list
    ''' written here decrypts when a request downloads it.
    ''' </summary>
    Shared ReadOnly Key As Integer() = {3, 1, 4, 1, 5, 9}
    ''' <summary>
    ''' Fields are separated by "~~" and the header names the columns; RefusedListsLeaveTheGoodOne
    ''' renames client_serial_code here to make a list the request refuses.
    ''' </summary>
    Const Header = "client_ID~~client_serial_code~~status~~client_city~~client_name~~Installer_Name~~expiration_date~~EnableDryContact~~local_ID"
    ''' <summary>
    ''' The rows are deliberately unsorted (IDs 7, 3, 12); DownloadsAndNumbersTheList expects that
    ''' order kept, client_ID padded to six digits, and local_ID renumbered 0, 1, 2 by position
    ''' whatever the last field holds.
    ''' </summary>
    Shared ReadOnly Clients As String() = {
        "7~~SN-2~~Status_Forever~~Haifa~~Acme~~Dan~~1-6-30~~True~~^^",
        "3~~SN-1~~Time_Limited~~Akko~~Beta~~Eli~~2-7-31~~False~~^^",
        "12~~SN-3~~Status_On~~Eilat~~Gamma~~Ron~~3-8-32~~True~~^^"}
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own empty folder; the trailing
    ''' separator lets names be appended with plain concatenation.
    ''' </summary>
    ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Counts Clients_List_Downloaded events from requests built by NewRequest, so tests can check
    ''' that exactly one event follows each successful download.
    ''' </summary>
    Dim Downloads As Integer

    ''' <summary>
    ''' The list lives in module fields shared by all tests, so it is cleared here; otherwise a test
    ''' could pass on a table left by an earlier one.
    ''' </summary>
    Sub New()
        Directory.CreateDirectory(Folder)
        dtClientList = Nothing
        dvClientList = Nothing
    End Sub

    ' Writes an encrypted list and returns its address.
    Function WriteList(name As String, tableName As String, header As String, ParamArray rows() As String) As String
        ' The text is the table name, "<<Table Name>>", the header, then each row, each followed
        ' by ">>". For example, WriteList("a", "15-3-29", H, "r1") encrypts "15-3-29<<Table
        ' Name>>H>>r1>>".
        Dim text = tableName & "<<Table Name>>" & header & ">>" & String.Join(">>", rows) & ">>"
        File.WriteAllText(Folder & name, ENECRYPTION(text, Key, False))
        Return New Uri(Folder & name).AbsoluteUri
    End Function

    Function NewRequest(address As String) As ClientStatusRequest
        ' prMainPath is where a successful download leaves its cached copy cl_lst.ttt, which
        ' LoadsTheCachedDownloadOffline reads back.
        Dim request As New ClientStatusRequest With {.prKey = Key, .prMainPath = Folder, .prWeb_Address = address}
        AddHandler request.Clients_List_Downloaded, Sub() Downloads += 1
        Return request
    End Function

    ''' <summary>
    ''' Processes pending messages in 10 ms steps until done() is true or the time runs out; it
    ''' never fails on timeout, so callers assert afterwards.
    ''' </summary>
    Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Double = 8)
        Dim limit = Now.AddSeconds(seconds)
        While Not done() AndAlso Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Sub Download(request As ClientStatusRequest, Optional seconds As Double = 8)
        ' Snapshotting the count means only an event raised by this request ends the wait.
        Dim before = Downloads
        request.clients_List_request()
        Pump(Function() Downloads > before, seconds)
        ' Pumping a little longer lets a late duplicate event be counted, which
        ' EachRequestRaisesOneEvent relies on.
        Pump(Function() False, 0.3)
    End Sub

    <Fact>
    Sub DownloadsAndNumbersTheList()
        Dim request = NewRequest(WriteList("list.txt", "15-3-29", Header, Clients))
        Download(request)
        Assert.Equal(1, Downloads)
        Assert.True(request.prClientsListDownloaded)
        Assert.True(request.prInternetConnction)
        Assert.Equal({"000007", "000003", "000012"}, dtClientList.Rows.Cast(Of DataRow).Select(Function(r) r("client_ID")))
        Assert.Equal({"000000", "000001", "000002"}, dtClientList.Rows.Cast(Of DataRow).Select(Function(r) r("local_ID")))
    End Sub

    <Fact>
    Sub FailedDownloadsRaiseNothingAndTheTimerGivesUp()
        ' A missing file raises no event and leaves both flags false.
        Dim request = NewRequest(New Uri(Folder & "missing.txt").AbsoluteUri)
        Download(request, 1)
        Assert.Equal(0, Downloads)
        Assert.False(request.prClientsListDownloaded)
        Assert.False(request.prInternetConnction)

        ' Port 0 picks a free port; the listener accepts connections but never answers, so the
        ' download must give up by itself within six seconds.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        request.prWeb_Address = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/cl_lst.txt"
        Download(request, 6)
        silent.Stop()
        Assert.Equal(0, Downloads)
        Assert.False(request.prClientsListDownloaded)
        Assert.False(request.prInternetConnction)

        ' The same request must recover after both failures.
        request.prWeb_Address = WriteList("list.txt", "15-3-29", Header, Clients)
        Download(request)
        Assert.Equal(1, Downloads)
        Assert.True(request.prInternetConnction)
    End Sub

    <Fact>
    Sub AnswersStatusBySerialCode()
        Dim request = NewRequest(WriteList("list.txt", "15-3-29", Header, Clients))
        Dim details = "", clientId = "", fileExpiry, clientExpiry As Date, dryContact As Boolean
        ' Before any list is loaded the answer is Status_No_File.
        Assert.Equal(Status_No_File, request.GetClientStatus("SN-2", details, fileExpiry, clientExpiry, clientId))
        Download(request)

        ' The spaces around the serial still match, and details lists the status, city, name,
        ' padded ID and installer, one per line.
        Assert.Equal(Status_Forever, request.GetClientStatus(" SN-2 ", details, fileExpiry, clientExpiry, clientId, dryContact))
        Assert.Equal("Status: Status_Forever" & vbCrLf & "Haifa" & vbCrLf & "Acme" & vbCrLf & "000007" & vbCrLf & "Dan" & vbCrLf, details)
        ' The table name "15-3-29" is read as day-month-year, giving 15 March 2029; the client's
        ' "1-6-30" gives 1 June 2030.
        Assert.Equal(New Date(2029, 3, 15), fileExpiry)
        Assert.Equal(New Date(2030, 6, 1), clientExpiry)
        Assert.Equal("000007", clientId)
        Assert.True(dryContact)

        ' An unknown serial, or a blank one, is unregistered, and details is cleared to "".
        Assert.Equal(Status_Unregistered, request.GetClientStatus("SN-9", details, fileExpiry, clientExpiry, clientId))
        Assert.Equal("", details)
        Assert.Equal(Status_Unregistered, request.GetClientStatus(" ", details, fileExpiry, clientExpiry, clientId))
    End Sub

    <Fact>
    Sub SavedListComesBackOfflineAndByDownload()
        ' The address names the file that SaveClientListTable writes below, so Download re-reads
        ' the saved list.
        Dim request = NewRequest(New Uri(Folder & "cl_lst.ttt").AbsoluteUri)
        dtClientList = CreateNewTable("15-3-29")
        dvClientList = dtClientList.DefaultView
        For Each serial In {"SN-1", "SN-2", "SN-3"}
            Dim client = dvClientList.AddNew()
            SetDefaultEvent(client)
            client(cn_client_ID) = Id_Format_INT(MaxID(cn_client_ID) + 1)
            client(cn_local_ID) = Id_Format_INT(dvClientList.Count - 1)
            client(cn_client_Serial_Code) = serial
            client(cn_status) = Status_Forever
            ' The multi-line comment checks that line breaks survive saving and loading.
            client(cn_Comments) = "first line" & vbCrLf & "second line"
            client.EndEdit()
        Next
        Dim saved = Dump(dtClientList)
        SaveClientListTable(Folder & "cl_lst.ttt")
        Assert.True(File.Exists(Folder & "cl_lst.ttt"))

        ' Setting prLocalFilename must leave an already loaded list unchanged.
        request.prLocalFilename = "cl_lst.ttt"
        Assert.Equal(saved, Dump(dtClientList))
        dtClientList = Nothing
        Download(request)
        Assert.Equal(saved, Dump(dtClientList))
        Dim fileExpiry As Date
        ' Literals passed as the output arguments simply discard those results.
        Assert.Equal(Status_Forever, request.GetClientStatus("SN-3", "", fileExpiry, Nothing, ""))
        Assert.Equal(New Date(2029, 3, 15), fileExpiry)
    End Sub

    ''' <summary>
    ''' Flattens the table name, column names and rows into text so two tables compare with one
    ''' Equal.
    ''' </summary>
    Shared Function Dump(list As DataTable) As String
        Return list.TableName & vbLf & String.Join(vbLf, list.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)) & vbLf &
            String.Join(vbLf, list.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Sub EachRequestRaisesOneEvent()
        Dim request = NewRequest(WriteList("list.txt", "15-3-29", Header, Clients))
        Download(request)
        Download(request)
        Assert.Equal(2, Downloads)
        Dim address = request.prWeb_Address
        ' A request to an unusable address must add no event, so the count rises by exactly one
        ' for the next good download.
        request.prWeb_Address = "no address"
        request.clients_List_request()
        request.prWeb_Address = address
        Download(request)
        Assert.Equal(3, Downloads)
    End Sub

    <Fact>
    Sub LoadsTheCachedDownloadOffline()
        Download(NewRequest(WriteList("list.txt", "15-3-29", Header, Clients)))
        Assert.True(File.Exists(Folder & "cl_lst.ttt"))
        dtClientList = Nothing
        dvClientList = Nothing
        ' With no address, setting prLocalFilename alone fills dtClientList from the cached
        ' download.
        Dim offline = NewRequest("")
        offline.prLocalFilename = "cl_lst.ttt"
        Assert.Equal(3, dtClientList.Rows.Count)
        Assert.Equal(Status_Forever, offline.GetClientStatus("SN-2", "", Nothing, Nothing, ""))
    End Sub

    <Fact>
    Sub StatusEventCarriesTheAnswer()
        Dim request = NewRequest(WriteList("list.txt", "15-3-29", Header, Clients))
        Download(request)
        Dim heard As Object() = Nothing
        AddHandler request.client_status_received,
            Sub(status, details, fileExpiry, clientExpiry, clientId, dryContact) heard = {status, details, fileExpiry, clientExpiry, clientId, dryContact}
        Dim detailsOut = "", clientIdOut = "", fileExpiryOut, clientExpiryOut As Date, dryContactOut As Boolean
        Dim answer = request.GetClientStatus("SN-1", detailsOut, fileExpiryOut, clientExpiryOut, clientIdOut, dryContactOut)
        Assert.Equal({answer, detailsOut, fileExpiryOut, clientExpiryOut, clientIdOut, dryContactOut}, heard)
    End Sub

    <Fact>
    Sub RefusedListsLeaveTheGoodOne()
        Dim request = NewRequest(WriteList("list.txt", "15-3-29", Header, Clients))
        Download(request)
        ' A list without the client_serial_code column, and then one with fewer rows, are both
        ' refused: no event, prClientsListDownloaded false, and the first list still answers with
        ' its 2029 file expiry.
        request.prWeb_Address = WriteList("noserial.txt", "1-1-30", Header.Replace("client_serial_code", "serial"), Clients)
        Download(request, 1)
        request.prWeb_Address = WriteList("tworows.txt", "1-1-30", Header, Clients(0), Clients(1))
        Download(request, 1)
        Assert.Equal(1, Downloads)
        Assert.False(request.prClientsListDownloaded)
        Dim fileExpiry As Date
        Assert.Equal(Status_On, request.GetClientStatus("SN-3", "", fileExpiry, Nothing, ""))
        Assert.Equal(New Date(2029, 3, 15), fileExpiry)
    End Sub

    <Fact>
    Sub EncryptsFetchesTextAndConvertsTicks()
        ' False encrypts and True decrypts; the round trip must keep the separators and a
        ' non-ASCII character intact.
        Dim encrypted = ENECRYPTION("a~~b>>ß", Key, False)
        Assert.NotEqual("a~~b>>ß", encrypted)
        Assert.Equal("a~~b>>ß", ENECRYPTION(encrypted, Key, True))

        File.WriteAllText(Folder & "page.txt", "hello")
        Assert.Equal("hello", GetTextFromUrl(New Uri(Folder & "page.txt").AbsoluteUri))
        ' A missing file yields "" rather than an exception.
        Assert.Equal("", GetTextFromUrl(New Uri(Folder & "missing.txt").AbsoluteUri))

        ' 3 days 2 h 5 min 30 s: days come back as 3, seconds as 266730, and the 4445.5 minutes as
        ' 4446.
        Dim span = New TimeSpan(3, 2, 5, 30)
        Assert.Equal(3, TicksToDays(span.Ticks))
        Assert.Equal(CLng(span.TotalSeconds), TicksToSeconds(span.Ticks))
        Assert.Equal(4446, TicksToMintues(span.Ticks))
    End Sub
End Class
