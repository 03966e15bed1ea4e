Imports System.Net
Public Class ClientStatusRequest
#Region "Support Status"

    ''' <summary>
    ''' Raised at the end of every GetClientStatus call, including after an error, with the same
    ''' values the caller gets back through its ByRef arguments.
    ''' </summary>
    Public Event client_status_received(ByVal Client_Status As String, ByVal Details As String, ByVal File_Expiration_date As Date, ByVal Client_Expiration_date As Date, ByVal Client_ID As String, ByVal EnableDryContact As Boolean)

#End Region

#Region "Clients List"
    ''' <summary>
    ''' Cleared when each request starts and on any failure. Set True only after a downloaded list
    ''' passes UpdateDataTable and has been saved.
    ''' </summary>
    Dim myClientsListDownloaded As Boolean = False
    Public Event Clients_List_Downloaded()
    ''' <summary>
    ''' Becomes True only after a successful download. The timeout tick and a failed completion both
    ''' set it back to False.
    ''' </summary>
    Dim myInternetConnction As Boolean = False
#End Region
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread. It is enabled when a download starts and acts
    ''' as a 5000 ms limit on that download.
    ''' </summary>
    Dim TimeoutTimer As System.Windows.Forms.Timer
    Sub New()
        TimeoutTimer = New System.Windows.Forms.Timer
        TimeoutTimer.Interval = 5000
        TimeoutTimer.Enabled = False
        AddHandler TimeoutTimer.Tick, AddressOf TimeoutTimer_Tick
    End Sub

    ''' <summary>
    ''' Runs when a download has not finished within 5 seconds. CancelAsync still raises
    ''' DownloadStringCompleted, where reading e.Result throws and the Catch clears the flags again.
    ''' </summary>
    Private Sub TimeoutTimer_Tick()
        webClient.CancelAsync()
        myInternetConnction = False
        TimeoutTimer.Enabled = False
    End Sub
    ''' <summary>
    ''' Returns at once. The result arrives later through Clients_List_Downloaded and
    ''' prClientsListDownloaded, not as a return value.
    ''' </summary>
    Sub clients_List_request()
        myClientsListDownloaded = False
        DownloadStringInBackground(myWebAddress)
    End Sub
    Property prClientsListDownloaded As Boolean
        Get
            Return myClientsListDownloaded
        End Get
        Set(value As Boolean)
            myClientsListDownloaded = value
        End Set
    End Property

    Property prInternetConnction As Boolean
        Get
            Return myInternetConnction
        End Get
        Set(value As Boolean)
            myInternetConnction = value
        End Set
    End Property

    Private Sub DownloadStringInBackground(ByVal address As String)
        ' Removing the handler before adding it keeps a single subscription, so repeated requests
        ' do not run the completion handler more than once per download.
        RemoveHandler webClient.DownloadStringCompleted, AddressOf Clients_List_Download_Completed
        AddHandler webClient.DownloadStringCompleted,
            AddressOf Clients_List_Download_Completed
        TimeoutTimer.Enabled = True
        Try

            webClient.Encoding = System.Text.Encoding.UTF8

            ' Any exception here, such as an invalid address in the Uri constructor, is swallowed.
            ' The timer stays enabled and its tick clears the connection flag.
            webClient.DownloadStringAsync(New Uri(address))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Clients_List_Download_Completed(ByVal sender As Object,
        ByVal e As DownloadStringCompletedEventArgs)
        ' The handler unsubscribes itself, so each subscription handles one completion.
        RemoveHandler webClient.DownloadStringCompleted, AddressOf Clients_List_Download_Completed
        Try
            Dim EncryptedClientListStr As String

            ' e.Result throws if the download failed or was cancelled, which sends control to the
            ' Catch.
            EncryptedClientListStr = e.Result
            ' Only text that decrypts and validates is written to disk, and it is saved still
            ' encrypted, as received.
            If UpdateDataTable(EncryptedClientListStr) Then
                SaveUnicodeTextFile(myMainPath & myLocalFilename, EncryptedClientListStr)
                myClientsListDownloaded = True
                myInternetConnction = True
                RaiseEvent Clients_List_Downloaded()

            End If

        Catch ex As Exception
            myClientsListDownloaded = False
            myInternetConnction = False
        End Try
        ' Reached on both success and failure, so the timer never ticks after a completion it has
        ' already seen.
        TimeoutTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Decrypts, parses and validates the text, then replaces the shared dtClientList and
    ''' dvClientList. stage records how far it got, for the error message.
    ''' </summary>
    Private Function UpdateDataTable(ByVal EncryptedStr As String) As Boolean
        Dim stage As Integer
        Try
            Dim DecryptedClientListStr As String = ENECRYPTION(EncryptedStr, myKey, True)
            stage = 1
            Dim NewClientList As DataTable = ConvertStringToDataTable_WithoutTab(DecryptedClientListStr)
            Dim Conditions(2) As Boolean
            Conditions(0) = NewClientList.Columns.Contains("client_ID")
            Conditions(1) = NewClientList.Columns.Contains("client_serial_code")
            ' The list needs more than two rows: a list with exactly two rows is rejected.
            Conditions(2) = NewClientList.Rows.Count > 2
            ' Rejection happens before the assignment below, so the previously loaded table stays
            ' in place.
            If Not Conditions(0) Or Not Conditions(1) Or Not Conditions(2) Then
                UpdateDataTable = False
                Exit Function
            End If
            dtClientList = NewClientList

            stage = 2
            dvClientList = dtClientList.DefaultView
            stage = 3
            Dim idVal As Short
            Dim index As Short
            For index = 0 To dvClientList.Count - 1
                ' Val reads the leading number, so "0042" gives 42 and "12ab" gives 12. The ID is
                ' then rewritten through Id_Format_INT.
                idVal = Val(dvClientList(index)("client_ID"))
                dvClientList(index)("client_ID") = Id_Format_INT(idVal)
                ' local_ID takes the row's position in the default view at this moment.
                dvClientList(index)("local_ID") = Id_Format_INT(index)
            Next
            stage = 4
            ' Sorting on serial code lets GetClientStatus use Find on that column.
            dvClientList.Sort = "client_serial_code ASC"
            UpdateDataTable = True
        Catch ex As Exception
            MsgBox("UpdateDataTable stage=" & stage & vbCrLf & ex.Message & vbCrLf & EncryptedStr.Length.ToString)
            myClientsListDownloaded = False
            UpdateDataTable = False
        End Try
    End Function

    Property prWeb_Address As String
        Get
            Return myWebAddress
        End Get
        Set(value As String)
            myWebAddress = value
        End Set
    End Property

    Property prLocalFilename As String
        Get
            Return myLocalFilename
        End Get
        Set(value As String)
            myLocalFilename = value

            ' Setting the filename reloads the list immediately using myKey, so prKey must be set
            ' first. On failure both tables are set to Nothing, and GetClientStatus then returns
            ' "Status_No_File".
            Dim str = ReadLocalFile(myLocalFilename)
            If Not UpdateDataTable(str) Then
                dtClientList = Nothing
                dvClientList = Nothing
            End If

        End Set
    End Property

    Property prMainPath As String
        Get
            Return myMainPath
        End Get
        Set(value As String)
            myMainPath = value
        End Set
    End Property

    Property prKey As Integer()
        Get
            Return myKey
        End Get
        Set(value As Integer())
            myKey = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "Status_No_File" when no list is loaded. It returns "Status_Unregistered" for a
    ''' blank or unknown code, or when the status value is not above 0. Otherwise it returns the
    ''' row's status and fills the ByRef outputs.
    ''' </summary>
    Function GetClientStatus(ClientCode As String, ByRef Details As String, ByRef File_Expiration_date As Date, ByRef Client_Expiration_date As Date,
                         ByRef Client_ID As String, Optional ByRef EnableDryContact As Boolean = False) As String

        Try

            Dim MaxStatus As Integer = 0
            Dim result As String = "Status_Unregistered"
            Dim ClientStatus As String = ""
            Dim RowIndex As Integer
            Dim temStr As String
            Details = ""
            If dvClientList IsNot Nothing Then
                If ClientCode.Trim <> "" Then
                    ' DataView.Find searches the sort column, so the sort must be set before the
                    ' lookup.
                    dvClientList.Sort = "client_serial_code"

                    RowIndex = dvClientList.Find(ClientCode.Trim)
                    ' The file expiry date comes from the table's TableName. It is set for any
                    ' non-blank code, even one that is not found.
                    File_Expiration_date = ConvertStrToDate(dtClientList.TableName, "dmy")

                    If RowIndex >= 0 Then
                        ClientStatus = dvClientList(RowIndex)("status")

                        ' MaxStatus starts at 0, so a status whose numeric value is 0 or negative
                        ' leaves the result as "Status_Unregistered".
                        If GetNumericValue(ClientStatus) > MaxStatus Then
                            MaxStatus = GetNumericValue(ClientStatus)
                            result = ClientStatus
                            Client_Expiration_date = ConvertStrToDate(dvClientList(RowIndex)("expiration_date").ToString, "dmy")

                            temStr = dvClientList(RowIndex)("EnableDryContact").ToString
                            If temStr = "" Then temStr = "False"
                            Try
                                ' The string converts implicitly to Boolean: "True" and "False"
                                ' parse, and any other text throws and falls back to False.
                                EnableDryContact = temStr
                            Catch ex As Exception
                                EnableDryContact = False
                            End Try

                            Client_ID = dvClientList(RowIndex)("client_ID").ToString

                            Details = Details & "Status: " & ClientStatus & vbCrLf
                            Details = Details + (dvClientList(RowIndex)("client_city") + vbCrLf)
                            Details = Details + (dvClientList(RowIndex)("client_name") + vbCrLf)
                            Details = Details + (dvClientList(RowIndex)("client_ID") + vbCrLf)
                            Details = Details + (dvClientList(RowIndex)("Installer_Name") + vbCrLf)

                        End If
                    End If

                End If
                GetClientStatus = result
            Else
                GetClientStatus = "Status_No_File"
            End If

        Catch ex As Exception
            MsgBox(ex.Message, , "GetClientStatus")
            GetClientStatus = "Status_Unregistered"

        End Try
        ' Placed after the Try block so the event fires even when an exception was caught.
        RaiseEvent client_status_received(GetClientStatus, Details, File_Expiration_date, Client_Expiration_date, Client_ID, EnableDryContact)

    End Function

End Class
