Imports System.Data
Imports System.Net
Imports System.IO

''' <summary>
''' Persists the shared client list as an encrypted delimited text file, rebuilds it, and holds the
''' helpers around it. SaveClientListTable flattens dtClientList into a header line plus one line
''' per row, using the separators from modVariables. It then shifts every character with ENECRYPTION
''' and myKey and writes the result through SaveUnicodeTextFile. ReadLocalFile and
''' OpenUnicodeTextFile read the raw text back, and ConvertStringToDataTable_WithoutTab parses
''' decoded text, undoing the "$$" and "^^" escapes and typing all-true/false columns as Boolean.
''' CreateNewTable and AddColumnsToClientsTable keep the column schema, SetDefaultEvent fills a new
''' row, and the date, ID and tick helpers convert values.
''' </summary>
Public Module modClientStatusRequest
    Public Sub SaveClientListTable(ByVal filename As String)
        Dim j As Short
        ' Values is reused first for the column names and then for each row's fields, so its
        ' length must equal the column count.
        Dim Values(dtClientList.Columns.Count - 1) As String
        For j = 0 To dtClientList.Columns.Count - 1
            Values(j) = dtClientList.Columns(j).ColumnName
        Next
        ' The header line is the table name, the table-name separator, then the column names
        ' joined by "~~" and ended by ">>". The parser splits on these same constants, so they
        ' must not appear inside names or values.
        Dim AllText As String = dtClientList.TableName & SepTableName & Join(Values, sTab) & sNewLine
        For Each Row As DataRow In dtClientList.Select()
            For j = 0 To dtClientList.Columns.Count - 1
                ' Line breaks become "$$" so each row stays on one line; the parser turns "$$"
                ' back into CRLF.
                Values(j) = Row(j).ToString.Replace(vbCrLf, "$$")
                ' Empty fields are written as "^^" and restored to empty by the parser.
                If Values(j) = "" Then Values(j) = "^^"
            Next
            AllText = AllText & Join(Values, sTab) & sNewLine
        Next
        ' Inv False adds the key to each character, so reading must call ENECRYPTION with Inv True
        ' and the same myKey.
        SaveUnicodeTextFile(filename, ENECRYPTION(AllText, myKey, False))
    End Sub
    Public Function CreateNewTable(ByVal NewName As String) As DataTable
        Dim Dt As New DataTable
        With Dt
            .TableName = NewName
        End With
        ' The table has no rows yet, so only the columns are created; the default values passed
        ' here are not stored on the columns for later rows.
        AddColumnsToClientsTable(Dt)
        Return Dt
    End Function
    Friend Sub AddColumnToTable(ByRef Dt As DataTable, ByVal NewColumnName As String, ByVal NewType As Type, ByVal DefaultValue As Object)
        Dim i As Short
        ' Existing columns are left untouched, so the schema can be reapplied to a table loaded
        ' from an older file. Only missing columns are added, and every existing row gets
        ' DefaultValue.
        If Not Dt.Columns.Contains(NewColumnName) Then
            Dt.Columns.Add(NewColumnName, NewType)
            For i = 0 To Dt.Rows.Count - 1
                Dt.Rows(i).Item(NewColumnName) = DefaultValue
            Next
        End If
    End Sub
    Public Sub AddColumnsToClientsTable(ByRef DT As DataTable)
        AddColumnToTable(DT, cn_Contact_Name, GetType(String), "")
        AddColumnToTable(DT, cn_Phone_Num, GetType(String), "")
        AddColumnToTable(DT, cn_client_city, GetType(String), "")
        AddColumnToTable(DT, cn_client_name, GetType(String), "")
        AddColumnToTable(DT, cn_client_Serial_Code, GetType(String), "")
        AddColumnToTable(DT, cn_client_Email, GetType(String), "")
        AddColumnToTable(DT, cn_Comments, GetType(String), "")
        AddColumnToTable(DT, cn_client_ID, GetType(String), "")
        AddColumnToTable(DT, cn_Installer_Name, GetType(String), "")
        AddColumnToTable(DT, cn_local_ID, GetType(String), "")
        AddColumnToTable(DT, cn_status, GetType(String), "")
        AddColumnToTable(DT, cn_installation_date, GetType(String), "")
        AddColumnToTable(DT, cn_expiration_date, GetType(String), "")
        ' Rows that predate this column get today's date in yy-mm-dd form; for example, 5 March
        ' 2024 becomes "24-03-05".
        AddColumnToTable(DT, cn_Service_Right_Date, GetType(String), ConvertDateToStr(Now, "ymd"))
        '-----------------------------------------------------------------------------
        AddColumnToTable(DT, cn_installation_date_ymd, GetType(String), "")
        AddColumnToTable(DT, cn_expiration_date_ymd, GetType(String), "")
        AddColumnToTable(DT, cn_Service_Right_ymd, GetType(String), "")
        '-----------------------------------------------------------------------------
        AddColumnToTable(DT, cn_Service_Right, GetType(String), "False")
        AddColumnToTable(DT, cn_EnableDryContact, GetType(String), "False")
    End Sub
    ''' <summary>
    ''' Expects two-digit years joined with "-": "ymd" reads "24-03-05" and the default order reads
    ''' "5-3-24", both as 5 March 2024. Any bad or missing part, or an invalid date, returns 9 Sep
    ''' 2999 instead of throwing.
    ''' </summary>
    Friend Function ConvertStrToDate(ByVal str As String, Optional ByVal Order As String = "dmy") As DateTime
        Dim SDate() As String
        Try
            SDate = str.Split("-")
            Select Case Order
                Case "ymd"
                    Return New DateTime(2000 + SDate(0), SDate(1), SDate(2))
                Case Else
                    Return New DateTime(2000 + SDate(2), SDate(1), SDate(0))
            End Select

        Catch ex As Exception
            Return New Date(2999, 9, 9)
        End Try
    End Function
    Friend Function ConvertDateToStr(ByVal selDate As DateTime, Optional ByVal Order As String = "dmy") As String
        Select Case Order
            Case "ymd"
                ' Fields are zero-padded, so strings for years 2000 to 2099 sort in date order as
                ' plain text.
                Return Format(selDate.Year - 2000, "00") & "-" & Format(selDate.Month, "00") & "-" & Format(selDate.Day, "00")
            Case Else
                ' There is no padding here: 5 March 2024 gives "5-3-24".
                Return selDate.Day.ToString & "-" & selDate.Month.ToString & "-" & (selDate.Year - 2000).ToString
        End Select

    End Function
    ''' <summary>
    ''' Sets today as the installation date and one year from now as the expiry and service-right
    ''' dates, with each in both dmy and ymd form, and sets both flags to "True".
    ''' </summary>
    Public Sub SetDefaultEvent(ByRef EventRowView As DataRowView)
        With EventRowView
            .Item(cn_Contact_Name) = ""
            .Item(cn_Phone_Num) = ""
            .Item(cn_client_city) = ""
            .Item(cn_client_name) = ""
            .Item(cn_client_Serial_Code) = ""
            .Item(cn_client_Email) = ""
            .Item(cn_Comments) = ""
            .Item(cn_client_ID) = ""
            .Item(cn_Installer_Name) = ""
            .Item(cn_local_ID) = ""
            .Item(cn_status) = ""
            .Item(cn_installation_date) = ConvertDateToStr(Now)
            .Item(cn_expiration_date) = ConvertDateToStr(Now.AddYears(1))
            .Item(cn_Service_Right_Date) = ConvertDateToStr(Now.AddYears(1))
            '-----------------------------------------------------------------------
            .Item(cn_installation_date_ymd) = ConvertDateToStr(Now, "ymd")
            .Item(cn_expiration_date_ymd) = ConvertDateToStr(Now.AddYears(1), "ymd")
            .Item(cn_Service_Right_ymd) = ConvertDateToStr(Now.AddYears(1), "ymd")
            '----------------------------------------------------------------------

            .Item(cn_Service_Right) = "True"
            .Item(cn_EnableDryContact) = "True"
        End With
    End Sub
    ''' <summary>
    ''' Scans the view, so rows hidden by its filter are ignored, and uses Val, so non-numeric text
    ''' counts as 0. Returns -1 for an empty view, so adding one gives 0 for the first ID.
    ''' </summary>
    Public Function MaxID(ByVal ColName As String) As Short
        Dim i As Short
        Dim NewID As Short
        Dim maxValue As Short = -1
        For i = 0 To dvClientList.Count - 1
            NewID = Val(dvClientList(i)(ColName).ToString)
            If NewID > maxValue Then maxValue = NewID
        Next
        Return maxValue
    End Function
    Public Function Id_Format_INT(ByVal id As Single) As String
        ' Pads to six digits; for example, 42 gives "000042".
        Return Format(id, "000000")
    End Function
    Friend Sub SaveUnicodeTextFile(ByVal FileName As String, ByVal Str As String)
        ' Retries only when ShowMsgBox is on and the user answers Yes; otherwise the error is
        ' dropped silently.
        While (True)
            Try
                ' FileMode.Create truncates an existing file, and WriteLine adds a line break
                ' after the text.
                Using myFile As New System.IO.FileStream(FileName, FileMode.Create, FileAccess.Write)
                    Dim writer As New System.IO.StreamWriter(myFile)
                    writer.WriteLine(Str)
                    writer.Close()
                    myFile.Close()
                    writer = Nothing
                End Using
            Catch ex As Exception
                If ShowMsgBox Then
                    If MsgBox(ex.Message & vbCr & vbLf & "SaveUnicodeTextFile" & Chr(13) & Chr(10) & FileName & vbCrLf & "Try again?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Continue While
                End If
            End Try
            Exit While
        End While
    End Sub
    Public Function GetTextFromUrl(ByVal URL As String) As String
        Try
            Dim weRequest As WebRequest
            Dim wrResponse As WebResponse
            Dim srReader As StreamReader
            ' Create a new webrequest to the URL passed in.
            weRequest = WebRequest.Create(URL)

            ' Get the response from the internet resource.
            wrResponse = weRequest.GetResponse()
            ' Disposing the response closes its stream; any failure, including in the request
            ' itself, yields an empty string.
            Using wrResponse
                ' Read the the HTML page designated by the URL.
                Dim fsStream As Stream = wrResponse.GetResponseStream()
                srReader = New StreamReader(fsStream)
                Return srReader.ReadToEnd
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Friend Function ConvertStringToDataTable_WithoutTab(ByVal AllText As String) As DataTable
        Dim i, j As Short
        Dim tmp_Dt As DataTable
        Dim Dt As New DataTable
        Dim tmpRows As DataRow
        Dim Rows() As String
        Dim tmpStr() As String
        Dim Cols() As String
        Dim flg As Boolean
        If AllText = "" Then Return Nothing
        '<<Table Name>> ClientsList
        tmpStr = Split(AllText, SepTableName)
        ' The table name is taken only when the separator occurs exactly once; otherwise the whole
        ' text is parsed as header plus rows and the name stays empty.
        If tmpStr.Length = 2 Then
            Dt.TableName = tmpStr(0)
            AllText = tmpStr(1)
        End If
        '--------------------------------------------------------
        Rows = Split(AllText, sNewLine)
        If Rows.Length = 0 Then Return Nothing
        Cols = Split(Rows(0), sTab)
        For i = 0 To UBound(Cols)
            If i > 0 Then
                ' A name equal to the one just before it gets "A" appended, since DataTable
                ' rejects duplicate names; only adjacent duplicates are handled this way.
                If Cols(i) = Cols(i - 1) Then
                    Cols(i) = Cols(i) & "A"
                End If
            End If
            Dt.Columns.Add(Cols(i), GetType(String))
        Next

        For i = 1 To UBound(Rows)
            tmpStr = Split(Rows(i), sTab)
            ' The first line with fewer fields than the header ends parsing, which also drops the
            ' trailing piece after the last ">>". Fields beyond the header's count are ignored.
            If UBound(tmpStr) < UBound(Cols) Then
                Exit For
            Else
                tmpRows = Dt.NewRow
                For j = 0 To Cols.Length - 1
                    ' Undoes the escapes from SaveClientListTable: "^^" goes back to empty and
                    ' "$$" back to CRLF.
                    If tmpStr(j) = "^^" Then tmpStr(j) = ""
                    tmpStr(j) = tmpStr(j).Replace("$$", vbCrLf)
                    tmpRows(j) = tmpStr(j)
                Next
                Dt.Rows.Add(tmpRows)
            End If

        Next

        ' Determine DataType
        tmp_Dt = New DataTable
        flg = True
        For j = 0 To Dt.Columns.Count - 1
            tmp_Dt.Columns.Add(Dt.Columns(j).ColumnName)
            flg = True
            For i = 0 To Dt.Rows.Count - 1
                Dim tmpRow As DataRow = Dt.Rows(i)
                ' A column counts as Boolean only if every value is "true" or "false", in any
                ' letter case.
                flg = flg And (tmpRow(j).ToString.ToLower = "true" Or tmpRow(j).ToString.ToLower = "false")
            Next
            ' An empty table keeps every column as String.
            If flg And Dt.Rows.Count > 0 Then
                tmp_Dt.Columns(j).DataType = GetType(Boolean)
            Else
                tmp_Dt.Columns(j).DataType = GetType(String)
            End If
        Next
        ' Create tmp_Dt table and Copy Dt to tmp_Dt
        For i = 0 To Dt.Rows.Count - 1
            ' Column types were fixed before any rows exist; copying then converts each
            ' "True"/"False" string on assignment into the Boolean columns.
            tmp_Dt.Rows.Add()
        Next
        For j = 0 To Dt.Columns.Count - 1
            For i = 0 To Dt.Rows.Count - 1
                tmp_Dt.Rows(i).Item(j) = Dt.Rows(i).Item(j)
            Next
        Next
        tmp_Dt.TableName = Dt.TableName
        Return tmp_Dt
    End Function
    Private Function OpenUnicodeTextFile(ByVal FileName As String) As String
        Dim MyStr As String = ""
        While (True)
            Try
                ' OpenOrCreate creates an empty file if none exists, which reads as an empty
                ' string.
                Dim myFile As New System.IO.FileStream(FileName, FileMode.OpenOrCreate, FileAccess.Read)
                Dim Reader As New System.IO.StreamReader(myFile)
                Dim Str As String = Reader.ReadToEnd
                myFile.Close()
                Reader.Close()
                Reader = Nothing
                myFile = Nothing
                MyStr = Str
            Catch ex As Exception
                If ShowMsgBox Then
                    ' Follows the same retry rule as SaveUnicodeTextFile; after a silent failure
                    ' the empty string is returned.
                    If MsgBox(ex.Message & vbCr & vbLf & FileName & vbCrLf & "Try again?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Continue While
                End If
            End Try
            Exit While
        End While
        Return MyStr
    End Function
    Friend Function ReadLocalFile(ByVal LocalFilename As String) As String
        ' myMainPath is joined by plain concatenation, so it must end with a path separator.
        Dim MyLocalFile As String = myMainPath & LocalFilename
        If My.Computer.FileSystem.FileExists(MyLocalFile) Then
            Return OpenUnicodeTextFile(MyLocalFile)
        Else
            MsgBox(LocalFilename & vbCr & vbLf & "File not found")
            ' A missing file clears the shared table and view, so callers must handle Nothing.
            modVariables.dtClientList = Nothing
            modVariables.dvClientList = Nothing
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Shifts each UTF-16 code by the key value at the same position, cycling through Key; with Key
    ''' {3,5}, "AB" becomes codes 68 and 71. Codes of 32000 or more are copied unchanged, and Inv
    ''' True subtracts instead. On an exception only the chunks already moved into sngStr are
    ''' returned.
    ''' </summary>
    Public Function ENECRYPTION(ByVal str As String, ByVal Key() As Integer, ByVal Inv As Boolean) As String
        Dim ind As Integer = -1
        Dim sngStr As String = ""
        Dim tmpStr As String = ""
        Dim i, j As Integer
        Try
            For j = 0 To str.Length - 1
                ind += 1
                If ind > Key.Length - 1 Then ind = 0
                i = AscW(str(j))
                If i < 32000 Then
                    If Inv Then
                        i -= Key(ind)
                    Else
                        i += Key(ind)
                    End If
                End If
                tmpStr = tmpStr & ChrW(i)
                If tmpStr.Length > 256 Then
                    sngStr += tmpStr
                    tmpStr = ""
                End If
            Next
            sngStr += tmpStr
        Catch ex As Exception
        End Try

        Return sngStr

    End Function
    Friend Function GetNumericValue(ByVal Status As String)

        Select Case Status

            ' Ranks statuses: Status_Forever gives 10, Status_Time_Limited gives 9, and any other
            ' value gives 8. The result is an Object since no return type is declared.
            Case Status_Forever
                Return 10
            Case Status_Time_Limited
                Return 9
            Case Else
                Return 8
        End Select
    End Function
    Public Function TicksToDays(Ticks As Long) As Integer
        ' The Double quotient is rounded on conversion; 864,000,000,000 ticks (one day) gives 1.
        TicksToDays = Ticks / TimeSpan.TicksPerSecond / 24 / 3600
    End Function
    Public Function TicksToSeconds(Ticks As Long) As Long
        Return Ticks / TimeSpan.TicksPerSecond
    End Function
    Public Function TicksToMintues(Ticks As Long) As Long
        ' 36,000,000,000 ticks is 3600 seconds, giving 60; fractional results are rounded, not
        ' truncated.
        Return Ticks / TimeSpan.TicksPerSecond / 60
    End Function

End Module
