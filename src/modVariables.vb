Imports System.Net


''' <summary>
''' Holds state and constants shared by the client-list code: the saved-format separators, the main
''' path and shift key, the global client table and view, status and column-name strings, file
''' locations and interval labels.
''' </summary>
Public Module modVariables
    '<<Table Name>> ClientsList
    Friend Const sTab As String = "~~"
    ''' <summary>
    ''' Ends each header or row line in the saved text, while sTab separates the fields.
    ''' </summary>
    Friend Const sNewLine As String = ">>"
    Friend Const SepTableName As String = "<<Table Name>>"
    Friend myMainPath As String
    ''' <summary>
    ''' ENECRYPTION cycles through this key, so saving and loading must use the same values.
    ''' </summary>
    Friend myKey() As Integer
    Public dtClientList As DataTable
    ''' <summary>
    ''' MaxID reads this view of dtClientList; both are set to Nothing when the local file is
    ''' missing.
    ''' </summary>
    Public dvClientList As DataView



    Friend inv1 As Boolean

    Public Const Status_Off = "Status_Off"
    Public Const Status_On = "Status_On"
    Public Const Status_Time_Limited = "Time_Limited"
    Public Const Status_Warning = "Status_Warning"
    Public Const Status_Forever = "Status_Forever"
    Public Const Status_Unregistered = "Status_Unregistered"
    Public Const Status_No_File = "Status_No_File"

    '-------------------------------------------------------------
    Public Const cn_Contact_Name = "Contact_Name"
    ''' <summary>
    ''' These values are written into the saved header, so renaming one makes
    ''' AddColumnsToClientsTable add an empty column beside the old one.
    ''' </summary>
    Public Const cn_Phone_Num = "Phone_Num"
    Public Const cn_client_city = "client_city"
    Public Const cn_client_name = "client_name"
    Public Const cn_client_Serial_Code = "client_serial_code"
    Public Const cn_client_Email = "client_Email"
    Public Const cn_client_ID = "client_ID"
    Public Const cn_Installer_Name = "Installer_Name"
    Public Const cn_Comments = "Comments"
    Public Const cn_local_ID = "local_ID"
    Public Const cn_status = "status"
    Public Const cn_installation_date = "installation_date"
    Public Const cn_expiration_date = "expiration_date"
    Public Const cn_Service_Right = "Service_Right"
    Public Const cn_Service_Right_Date = "Service_Right_Date"
    '-----------------------------------------------------------------------------
    Public Const cn_installation_date_ymd = "installation_date_ymd"
    Public Const cn_expiration_date_ymd = "expiration_date_ymd"
    Public Const cn_Service_Right_ymd = "Service_Right_ymd"
    '-----------------------------------------------------------------------------
    Public Const cn_EnableDryContact = "EnableDryContact"

    Friend webClient As New WebClient
    Friend myWebAddress As String = "http://www.client-list.example/cl_lst.txt"
    Friend myLocalFilename As String = "cl_lst.ttt"

    ''' <summary>
    ''' When False, file read and write errors are neither shown nor retried.
    ''' </summary>
    Friend ShowMsgBox As Boolean = False
    '---------------------------------------------------

    Public Const One_Minute As String = "One Minute"
    Public Const One_Hour As String = "One Hour"
    Public Const Three_Hours As String = "Three_Hours"
    Public Const One_Day As String = "One Day"
    Public Const One_Week As String = "One Week"
    Public Const One_Month As String = "One Month"
    Public Sort_Column_Name As String = cn_local_ID


End Module
