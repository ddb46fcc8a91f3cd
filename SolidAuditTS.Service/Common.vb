''' <summary>
''' Shared service-wide state and helpers. It holds the global instances (logger, remoting, TCP
''' connection, session tables, data layer), the license record, and settings such as the database
''' path and the language stored under HKLM. The helpers turn Win32 error codes into readable text
''' through FormatMessage and convert values between .NET and database forms. Because everything
''' lives at module level, every caller shares the same instances.
''' </summary>
Module Common

#Region "API"
    ''' <summary>
    ''' ANSI entry point that writes into the caller's preallocated string buffer and returns the
    ''' number of characters written, or 0 on failure.
    ''' </summary>
    Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByRef lpSource As Object, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer
    Private Const MAX_PATH As Long = 260
    Private Const LB_SETTABSTOPS As Long = &H192
    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Long = &H1000
    Private Const FORMAT_MESSAGE_IGNORE_INSERTS As Long = &H200
    Private Const FORMAT_MESSAGE_MAX_WIDTH_MASK As Long = &HFF
    Private Const FORMAT_MESSAGE_ARGUMENT_ARRAY As Long = &H2000
#End Region

#Region "License Variable"
    Structure License
        Dim ProductId As String
        Dim Status As ZalveDor.License.Main.StatusEnum
        Dim LicenseQty As Integer
    End Structure
    Public LicenseInfo As License
#End Region

#Region "Declare Common Varible "
    ''' <summary>
    ''' Builds the path by plain concatenation, so it relies on the base directory ending in a path
    ''' separator.
    ''' </summary>
    Public ReadOnly Property DBFullFileName() As String
        Get
            Return App_Path() + "SolidAuditTS.dat"
        End Get
    End Property
    Public Property LanguageMode() As Remoting.Main.LanguageSelectEnum
        Get
            ' OpenSubKey opens read-only and returns Nothing when the key is absent, which falls
            ' through to English.
            Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            If Not RegKey Is Nothing Then
                ' A missing Language value also yields EnglishLS through the GetValue default.
                Dim LangValue As Integer = CInt(RegKey.GetValue("Language", Remoting.Main.LanguageSelectEnum.EnglishLS))
                RegKey.Close()
                Return CType(LangValue, Remoting.Main.LanguageSelectEnum)
            Else
                Return Remoting.Main.LanguageSelectEnum.EnglishLS
            End If
        End Get
        Set(ByVal Value As Remoting.Main.LanguageSelectEnum)
            ' Opens the key for writing, creating it on a fresh install.
            ' Writing under HKLM needs administrative rights.
            Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            RegKey.SetValue("Language", CInt(Value))
            RegKey.Close()
        End Set
    End Property
    Public oLogonArray As New LogonArray
    Public gLogger As New Logger
    Public g_MainResource As Resource.Main
    Public gRemotingMain As New Remoting.Main
    Public hServer As Integer
    Public bIsWinXP As Boolean
    Public colClientSession As Hashtable
    Public colClientSessionBack As Hashtable
    Public gMainDatalayer As DataLayer
#End Region

#Region "New Net Management functions "
    Public gTCPConn As New TCPConnClass
    Public RdpListenPort As Integer
#End Region

#Region "Common Function"
    Public bGetTSAppCompat As Boolean
    ''' <summary>
    ''' The max-width mask makes FormatMessage drop the message's own line breaks. Left trims the
    ''' Space padding to the returned length. For example, msgID 1326 gives "1326,52E," followed by
    ''' the text, or "(No such error)" when the lookup returns 0.
    ''' </summary>
    Public Function GetErrorList(ByVal msgID As Long) As String
        Dim ccMsg As Long, sMsg As String, ReturnString As String
        sMsg = Space(MAX_PATH)
        ccMsg = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS Or FORMAT_MESSAGE_MAX_WIDTH_MASK, 0&, msgID, 0&, sMsg, Len(sMsg), 0)
        sMsg = Left(sMsg, ccMsg)
        ReturnString = CStr(msgID) & "," & Hex(msgID) & ","
        If Not ccMsg = 0& Then GetErrorList = ReturnString & sMsg Else GetErrorList = ReturnString & "(No such error)"
    End Function
    ''' <summary>
    ''' Without the width mask, the system text keeps its line breaks. The result puts the message
    ''' first and then "Dec: n,Hex: h"; a failed lookup adds an extra blank line.
    ''' </summary>
    Public Function GetSystemMessage(ByVal msgID&) As String
        Dim ccMsg&, sMsg$
        sMsg = Space(MAX_PATH)
        ccMsg = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS, 0&, msgID, 0&, sMsg, Len(sMsg), 0)
        sMsg = Left(sMsg, ccMsg)
        Dim ReturnMsg As String
        ReturnMsg = "Dec: " & CStr(msgID) & ",Hex: " & Hex(msgID)
        If Not ccMsg = 0& Then GetSystemMessage = sMsg & vbCrLf & ReturnMsg Else GetSystemMessage = "(No such error)" & vbCrLf & vbCrLf & ReturnMsg
    End Function
    ''' <summary>
    ''' Maps DBNull from database reads to Nothing and returns any other value unchanged, even
    ''' though the argument is ByRef.
    ''' </summary>
    Public Function ParseNull(ByRef Value As Object) As Object
        If Value Is DBNull.Value Then
            ParseNull = Nothing
        Else
            ParseNull = Value
        End If
    End Function
    ''' <summary>
    ''' Wraps the value in # as a date literal for SQL text. H gives a 24-hour clock without a
    ''' leading zero.
    ''' </summary>
    Public Function EncodeDate(ByVal DateValue As DateTime) As String
        Return "#" & Format(DateValue, "yyyy/MM/dd H:mm:ss") & "#"
    End Function
    ''' <summary>
    ''' A Nothing string becomes DBNull.Value for database writes; other strings pass through
    ''' unchanged.
    ''' </summary>
    Public Function EncodeNull(ByVal Value As String) As Object
        If Value = Nothing Then
            Return DBNull.Value
        Else
            Return Value
        End If
    End Function
    Public Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory()
    End Function

#End Region

#Region "Report Error to maste server Variable"
    Public Const cnReportErrorToMaster = True
    Public Const cnProductType = 2
#End Region

End Module
