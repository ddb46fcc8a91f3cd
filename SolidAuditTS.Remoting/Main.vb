Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Threading
Imports System.Runtime.Remoting

'Importing the License utility library.
Imports ZalveDor.License
Imports Microsoft.Win32
Imports SolidAuditTS.Resource

Imports SolidAuditTS.Remoting.Common

'
Public Class Main
    Inherits MarshalByRefObject


#Region " Declaration "
    '
    'Propertys holder
    Private colClientSession As Hashtable
    ''' <summary>
    ''' Late-bound data layer supplied through MainDatalayer. Every report, backup, restore and
    ''' error-log call goes through it, so it must be set before any of them runs.
    ''' </summary>
    Private m_MainDatalayer As Object
    ''' <summary>
    ''' Late-bound logger supplied through Logger. It is used only by the EventLoggerMode setter,
    ''' which calls StartModule or StopModule with the logger type.
    ''' </summary>
    Private m_Logger As Object
    ''' <summary>
    ''' Resource holder whose Res lookups supply every column caption and status text, keyed by
    ''' strings such as "Report.Log.Columns.Date".
    ''' </summary>
    Private m_MainResource As New Resource.Main
    Private m_starttime As DateTime
    ''' <summary>
    ''' License status pushed in by the host through StatusLicense. LicenseInfo(StatusLS) returns it
    ''' as an integer without consulting the license library again.
    ''' </summary>
    Private m_StatusLicense As ZalveDor.License.Main.StatusEnum
    '
    'Tracing members to event log.
    Public Delegate Sub TraceEvent(ByVal Text As String, ByVal Level As Byte, ByVal EventType As Byte)
    ''' <summary>
    ''' Callback the host assigns for tracing. Calls pass a level (1 for exceptions, 5 for progress
    ''' steps) and an event type (0 or 2). It is invoked without a null check, so an unassigned
    ''' TraceLog turns any traced path into a NullReferenceException.
    ''' </summary>
    Public TraceLog As TraceEvent
    '
#End Region

#Region " Contructors and Initialization "
    '
    Public Sub New()
        ' Runs whenever the host or the remoting layer creates an instance; the hash code in the
        ' trace output tells instances apart.
        System.Diagnostics.Trace.WriteLine("ServiceClass created without constructor. Instance hash is " + _
                    Me.GetHashCode.ToString)
        m_starttime = Date.Now
    End Sub
    '
    Public Function AreYouThere() As Boolean
        'Changing the language
        '
        Select Case LanguageMode
            ' Reads LanguageMode from the registry on every call and sets the calling thread's UI
            ' culture. Culture-dependent lookups made later on this thread then use that language;
            ' a stored value other than 0 or 1 leaves the culture as it was.
            Case LanguageSelectEnum.EnglishLS
                Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
            Case LanguageSelectEnum.SpanishLS
                Thread.CurrentThread.CurrentUICulture = New CultureInfo("es-ES")
        End Select
        '
        Return True
    End Function
    '
#End Region

#Region " Properties "
    '
    Public WriteOnly Property ClientSessions() As Hashtable
        Set(ByVal Value As Hashtable)
            ' The host owns this table and keeps it current. ActiveSessions enumerates it
            ' directly, so it must be set before that property is read; its values are read
            ' late-bound for SessionID, Username, State and similar members.
            colClientSession = Value
        End Set
    End Property
    '
    '
    Public WriteOnly Property MainDatalayer() As Object
        Set(ByVal Value As Object)
            m_MainDatalayer = Value
        End Set
    End Property
    '
    '
    Public WriteOnly Property Logger() As Object
        Set(ByVal Value As Object)
            m_Logger = Value
        End Set
    End Property

    Public WriteOnly Property StatusLicense() As ZalveDor.License.Main.StatusEnum
        Set(ByVal Value As ZalveDor.License.Main.StatusEnum)
            m_StatusLicense = Value
        End Set
    End Property
    '
    '  Este metodo va quedar obsoleto en la siguiente version con la nueva arquitectura
    Public ReadOnly Property ActiveSessions() As DataTable
        Get
            ' Builds a fresh table on each read: ten columns for the session grid, then one row
            ' per entry of the shared session table, with source IP and port looked up per session
            ' through the data layer.
            Dim aTable As New DataTable
            Dim SourceIP As String
            Dim SourcePort As Integer
            Dim aColumn As DataColumn
            Dim aRow As DataRow
            '
            'Creando la tabla
            '
            'Creando la columna image_index
            aColumn = New DataColumn()
            ' ImageIndex receives the session's SimpleState for icon selection and, unlike the
            ' other columns, gets no caption.
            aColumn.DataType = System.Type.GetType("System.Int32")
            aColumn.ColumnName = "ImageIndex"
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "User"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.Username")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            ' Create third column.
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "ConnectTime"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.ConnectTime")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "DisconnectTime"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.DisconnectTime")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            ' "ConputerName" is spelled this way in the column name, the resource key and the row
            ' assignment below, so all three must change together.
            aColumn.ColumnName = "ConputerName"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.ConputerName")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "Ip"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.Ip")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "State"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.State")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "Session"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.Session")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            ' ID holds the numeric session id, while the Session column holds the station name.
            aColumn.DataType = System.Type.GetType("System.Int32")
            aColumn.ColumnName = "ID"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.SessionId")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            'Agregando la informacion
            '
            ' Adding data to the table.
            Dim myEnumerator As IDictionaryEnumerator = colClientSession.GetEnumerator()
            '
            aColumn = New DataColumn
            ' These two columns are added after the enumerator is taken but before MoveNext is
            ' first called, so every row still gets them.
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "ClientIp"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.ClientIp")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)
            '
            aColumn = New DataColumn
            aColumn.DataType = System.Type.GetType("System.String")
            aColumn.ColumnName = "SourcePort"
            aColumn.AutoIncrement = False
            aColumn.Caption = m_MainResource.Res.GetString("Report.ActiveSessions.Columns.SourcePort")
            aColumn.ReadOnly = False
            aColumn.Unique = False
            ' Adding the Column to the table
            aTable.Columns.Add(aColumn)

            '
            While myEnumerator.MoveNext()
                ' Fills SourceIP and SourcePort by reference from the data layer before the row is
                ' built; the row copies them into Ip and SourcePort.
                Get_SourceIP(myEnumerator.Value.SessionID, myEnumerator.Value.ClientIpAddress, myEnumerator.Value.WinStationName, SourceIP, SourcePort)
                aRow = aTable.NewRow()
                '
                ' Inserting data yu are ready !
                aRow("ImageIndex") = myEnumerator.Value.SimpleState
                aRow("User") = myEnumerator.Value.Username
                aRow("ConnectTime") = FormatDataTime(myEnumerator.Value.ConnectTime)
                ' Passes the enumerator itself rather than its value, because FormatDisconnectTime
                ' reads both DisconnectTime and State from it.
                aRow("DisconnectTime") = FormatDisconnectTime(myEnumerator)
                aRow("Session") = myEnumerator.Value.WinStationName
                aRow("ID") = myEnumerator.Value.SessionID
                ' The state number picks the resource key: State 2 reads
                ' "Report.ActiveSessions.State.2", so each state value needs a matching resource
                ' entry.
                aRow("State") = m_MainResource.Res.GetString("Report.ActiveSessions.State." & myEnumerator.Value.State)
                aRow("Ip") = SourceIP
                aRow("SourcePort") = SourcePort
                aRow("ClientIp") = myEnumerator.Value.ClientIpAddress
                aRow("ConputerName") = myEnumerator.Value.ComputerName
                aTable.Rows.Add(aRow)
            End While
            Return aTable
        End Get
    End Property
    '
    Private Function FormatDataTime(ByVal DateValue As Object) As String
        ' A Nothing input comes back as Nothing. Anything else is converted with CDate and printed
        ' with the invariant "G" pattern, month/day/year then 24-hour time with seconds, so the
        ' text is the same whatever culture the server runs under.
        If DateValue Is Nothing Then
            Return DateValue
        End If
        Return CDate(DateValue).ToString("G", DateTimeFormatInfo.InvariantInfo)
    End Function
    '
    Private Function FormatDisconnectTime(ByVal myEnumerator As Object) As String
        ' An empty disconnect time or State 0 counts as active and shows the resource's active
        ' text instead of a time. A disconnect time is formatted only when both tests fail.
        If myEnumerator.Value.DisconnectTime = Nothing Or myEnumerator.Value.State = 0 Then '0 is active
            Return m_MainResource.Res.GetString("Report.ConnectionLog.String_Active")
        Else
            Return FormatDataTime(myEnumerator.Value.DisconnectTime)
        End If
    End Function
    '
    Private Function Get_SourceIP(ByVal SessionID As Integer, ByVal ClientIpAddress As String, ByVal WinStationName As String, ByRef SourceIP As String, ByRef SourcePort As Integer) As String
        ' A Nothing or empty station name (Visual Basic string comparison treats both alike)
        ' selects the lookup by session ID with the fixed 1900 date. Otherwise the lookup uses
        ' client IP and station name; either call writes its results through the ByRef SourceIP
        ' and SourcePort.
        If WinStationName = Nothing Then
            m_MainDatalayer.Connection1005_F(SessionID, #1/1/1900#, Nothing, SourceIP, SourcePort)
            'creando un nuevo metodo para recibir el IP y el Puerto del PC
        Else
            m_MainDatalayer.Connection_F(ClientIpAddress, WinStationName, SourceIP, SourcePort)
        End If
    End Function
    '
    '
    ' Este metodo va quedar obsoleto en la siguiente version con la nueva arquitectura
    Public ReadOnly Property AcessLog() As DataTable
        Get
            ' Builds the access-log table (id, Date, Time, EventID, Description) from the data
            ' layer's Connection_GA reader.
            Dim aTable As DataTable
            Dim aColumn As DataColumn
            Dim aRow As DataRow
            Dim Connection_GA As OleDbDataReader
            Try
                aTable = New DataTable
                'Creando la tabla
                'Creado la columna para el id del registro
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.Int32")
                aColumn.ColumnName = "id"
                ' id is read-only, which blocks edits once rows are in the table, and not unique,
                ' so repeated ids from the reader are accepted.
                aColumn.ReadOnly = True
                aColumn.Unique = False
                aTable.Columns.Add(aColumn)
                '
                Dim tmpDate As New DataColumn
                tmpDate.DataType = System.Type.GetType("System.String")
                tmpDate.ColumnName = "Date"
                tmpDate.AutoIncrement = False
                tmpDate.Caption = m_MainResource.Res.GetString("Report.Log.Columns.Date")
                tmpDate.ReadOnly = False
                tmpDate.Unique = False
                'Creando las columnas
                aTable.Columns.Add(tmpDate)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "Time"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.Log.Columns.Time")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                'Creando las columnas
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.Int32")
                aColumn.ColumnName = "EventID"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.Log.Columns.EventID")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "Description"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.Log.Columns.Description")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                '
                'Agregando la informacion
                '
                Connection_GA = m_MainDatalayer.Connection_GA
                While Connection_GA.Read
                    aRow = aTable.NewRow()
                    '
                    aRow("id") = Connection_GA.Item("Id_Connection")
                    ' One EventDatetime value is split into two invariant strings: "d" gives
                    ' month/day/year and "T" gives 24-hour hours:minutes:seconds.
                    aRow("Date") = CDate(Connection_GA.Item("EventDatetime")).ToString("d", DateTimeFormatInfo.InvariantInfo)
                    aRow("Time") = CDate(Connection_GA.Item("EventDatetime")).ToString("T", DateTimeFormatInfo.InvariantInfo)
                    aRow("EventID") = Connection_GA.Item("EventID")
                    aRow("Description") = Connection_GA.Item("Description")
                    '
                    ' Adding row to the table
                    aTable.Rows.Add(aRow)
                End While
                ' The reader is closed here and again in Finally; closing an already closed data
                ' reader has no further effect.
                Connection_GA.Close()
                AcessLog = aTable
            Catch ex As Exception
                ' Any failure is traced at level 1 and rethrown unchanged, so callers see the
                ' original exception while Finally still closes the reader.
                TraceLog.Invoke(ex.ToString(), 1, 0)
                Throw
            Finally
                ' Connection_GA is still Nothing if the failure came before the data layer
                ' returned a reader, hence the check.
                If Not Connection_GA Is Nothing Then
                    Connection_GA.Close()
                End If
            End Try
        End Get
    End Property
    '
    ' Este metodo va quedar obsoleto en la siguiente version con la nueva arquitectura
    Public ReadOnly Property ConnectionLog() As DataTable
        Get
            ' Builds the connection-log table. Each reader row passes through
            ' GetStatus_ConnectionLog, whose result fills both ImageIndex and the Status text.
            Dim aTable As DataTable
            Dim aColumn As DataColumn
            Dim aRow As DataRow
            Dim LogConnection_GA As OleDbDataReader
            Dim intStatus As Integer
            Try
                aTable = New DataTable
                'Creando la tabla
                'Creado la columna para el id del registro
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.Int32")
                aColumn.ColumnName = "id"
                aColumn.ReadOnly = True
                ' id is unique here, so a duplicate Id from the reader makes Rows.Add throw a
                ' ConstraintException, which the Catch traces and rethrows.
                aColumn.Unique = True
                aTable.Columns.Add(aColumn)
                '
                'Creado la columna Hidden para ImageIndex
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.Int32")
                aColumn.ColumnName = "ImageIndex"
                aColumn.ReadOnly = False
                aColumn.Unique = False
                'Creando las columnas
                aTable.Columns.Add(aColumn)
                '
                'Creado la columna Hidden para la Fecha
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "StartDate"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.StartDate")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                'Creando las columnas
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "Duration"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.Duration")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                'Creando las columnas
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "Username"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.Username")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "ComputerName"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.ComputerName")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "IPAddress"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.IPAddress")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                ' ClientIPAddress keeps the client address beside the source address held in
                ' IPAddress. Rows write it as "ClientIpAddress" and the id as "Id"; both work
                ' because DataRow column lookup falls back to a case-insensitive match.
                aColumn.DataType = System.Type.GetType("System.String")
                ' Hidden field to save old IP
                aColumn.ColumnName = "ClientIPAddress"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.ClientIPAddress")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "WinStationName"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.WinStationName")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                'Creado la columna Hidden para EndDate
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "EndDate"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.EndDate")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                'Creando las columnas
                aTable.Columns.Add(aColumn)
                '
                'Creando la columna Status
                aColumn = New DataColumn
                aColumn.DataType = System.Type.GetType("System.String")
                aColumn.ColumnName = "Status"
                aColumn.AutoIncrement = False
                aColumn.Caption = m_MainResource.Res.GetString("Report.ConnectionLog.Columns.Status")
                aColumn.ReadOnly = False
                aColumn.Unique = False
                ' Adding the Column to the table
                aTable.Columns.Add(aColumn)
                '
                'Agregando la informacion
                '
                LogConnection_GA = m_MainDatalayer.LogConnection_GA
                While LogConnection_GA.Read
                    ' Status is computed from the raw EndDate and Username values before any
                    ' formatting of the row.
                    intStatus = GetStatus_ConnectionLog(LogConnection_GA.Item("EndDate"), LogConnection_GA.Item("Username"))
                    'Agregando informacion
                    aRow = aTable.NewRow()
                    ' Inserting data yu are ready !
                    aRow("Id") = LogConnection_GA.Item("Id")
                    aRow("ImageIndex") = intStatus
                    '
                    If LogConnection_GA.Item("StartDate") Is DBNull.Value Then
                        aRow("StartDate") = LogConnection_GA.Item("StartDate")
                    Else
                        aRow("StartDate") = CDate(LogConnection_GA.Item("StartDate")).ToString("G", DateTimeFormatInfo.InvariantInfo)
                    End If
                    '
                    If LogConnection_GA.Item("EndDate") Is DBNull.Value Then
                        aRow("EndDate") = LogConnection_GA.Item("EndDate")
                    Else
                        aRow("EndDate") = CDate(LogConnection_GA.Item("EndDate")).ToString("G", DateTimeFormatInfo.InvariantInfo)
                    End If
                    '
                    If LogConnection_GA.Item("StartDate") Is DBNull.Value Or LogConnection_GA.Item("EndDate") Is DBNull.Value Then
                        aRow("Duration") = m_MainResource.Res.GetString("Report.ConnectionLog.String_Active")
                    Else
                        ' Both dates are present here. For example, a start of 08:00:00 and an end
                        ' of 09:02:05 on the same day give DateDiff 3725 seconds, which Duration
                        ' turns into "1:02:05"; spans over a day keep counting hours, so 93784
                        ' seconds gives "26:03:04".
                        aRow("Duration") = Duration(DateDiff(DateInterval.Second, LogConnection_GA.Item("StartDate"), LogConnection_GA.Item("EndDate")), 0)
                    End If
                    aRow("IPAddress") = LogConnection_GA.Item("SourceIpAddress")
                    aRow("ClientIpAddress") = LogConnection_GA.Item("ClientIpAddress")
                    aRow("WinStationName") = LogConnection_GA.Item("WinStationName")
                    aRow("Username") = LogConnection_GA.Item("Username")
                    aRow("ComputerName") = LogConnection_GA.Item("ComputerName")
                    ' The Status text key is "Report.ConnectionLog.Status." plus the code 1 to 4.
                    ' For example, a closed row with a user name reads
                    ' "Report.ConnectionLog.Status.1".
                    aRow("Status") = m_MainResource.Res.GetString("Report.ConnectionLog.Status." & intStatus)
                    '
                    ' Adding row to the table
                    aTable.Rows.Add(aRow)
                End While
                LogConnection_GA.Close()
                ConnectionLog = aTable
            Catch ex As Exception
                TraceLog.Invoke(ex.ToString(), 1, 0)
                Throw
            Finally
                If Not LogConnection_GA Is Nothing Then
                    LogConnection_GA.Close()
                End If
            End Try
        End Get
    End Property
    '
    Public Enum GetLicenseStatusEnum As Byte
        ''' <summary>
        ''' Selector for LicenseInfo. Members count up from 0, so UserNameLS is 1, CompanyNameLS 2
        ''' and LicenseQtyLS 3.
        ''' </summary>
        StatusLS = 0
        UserNameLS
        CompanyNameLS
        LicenseQtyLS
    End Enum
    '
    Default Public ReadOnly Property LicenseInfo(ByVal GetLicenseStatus As GetLicenseStatusEnum) As Object
        Get
            ' Default indexed property, so a client can write obj(GetLicenseStatusEnum.StatusLS).
            ' The status comes from the stored field; the other three cases build a new license
            ' object on each call and read one member, with the quantity returned as a string. A
            ' selector outside the enum falls out of the Select and returns Nothing.
            Dim aLicense As ZalveDor.License.Main
            '
            Select Case GetLicenseStatus
                Case GetLicenseStatusEnum.StatusLS
                    Return CInt(m_StatusLicense)
                Case GetLicenseStatusEnum.UserNameLS
                    aLicense = New ZalveDor.License.Main(2, "XXX", Nothing)
                    Return aLicense.Name
                Case GetLicenseStatusEnum.CompanyNameLS
                    aLicense = New ZalveDor.License.Main(2, "XXX", Nothing)
                    Return aLicense.Company
                Case GetLicenseStatusEnum.LicenseQtyLS
                    aLicense = New ZalveDor.License.Main(2, "XXX", Nothing)
                    Return CStr(aLicense.LicenseQty)
            End Select
        End Get
    End Property
    '
    '
    Public ReadOnly Property TrialDaysLeft() As Integer
        Get
            ' A new license object is built on every read, so the value is whatever the license
            ' library reports at that moment.
            Dim ALicence As New ZalveDor.License.Main(2, "XXX", Nothing)
            Return ALicence.TrialDaysLeft
        End Get
    End Property
    '
    '
    Public Property ServiceStartUpMode() As System.ServiceProcess.ServiceStartMode
        Get
            ' The service's Start value under the Services key holds the start type. Windows
            ' stores 2 for automatic, 3 for manual and 4 for disabled, which match the
            ' ServiceStartMode values, so the integer converts straight to the enum.
            Dim rk As RegistryKey
            Dim iType As Integer

            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\SolidAuditTS")
            iType = CInt(rk.GetValue("Start"))
            rk.Close()
            ServiceStartUpMode = iType
        End Get
        Set(ByVal iNewType As System.ServiceProcess.ServiceStartMode)
            ' Opens the key writable and stores the enum as an integer, so choosing Manual writes
            ' 3. Writing under LocalMachine needs administrative rights.
            Dim rk As RegistryKey
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\SolidAuditTS", True)
            rk.SetValue("Start", CInt(iNewType))
            rk.Close()
        End Set
    End Property
    '
    '
    Public ReadOnly Property LastBackupDate() As DateTime
        Get
            ' BackupDB writes this value after a successful copy. Before any backup the value is
            ' absent and Date.MinValue comes back; otherwise the stored text is converted back to
            ' a date on return.
            Dim rk As RegistryKey
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            LastBackupDate = rk.GetValue("LastBackupDate", Date.MinValue)
            rk.Close()
        End Get
    End Property
    '
    '
    Public Enum EventLoggerTypeEnum As Byte
        TextLoggerELT = 0
        MSSqlLoggerELT
    End Enum
    '
    Public Property EventLoggerMode(ByVal EventLoggerType As EventLoggerTypeEnum) As Boolean
        Get
            ' Only the text logger has a registry flag. When the key exists, the stored flag goes
            ' through CBool, so -1 or 1 read as True and 0 as False; any other logger type returns
            ' False.
            Dim rk As Microsoft.Win32.RegistryKey
            Dim Value As Boolean

            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            '
            If Not rk Is Nothing Then
                '
                Select Case EventLoggerType
                    Case EventLoggerTypeEnum.TextLoggerELT
                        Value = CBool(rk.GetValue("EventLoggerTypeEnum.TextLoggerELT", False))
                End Select
                '
                rk.Close()
                Return Value
                '
            Else
                ' A missing product key is created on first read and seeded with 0 for the text
                ' logger, so later reads find it and get False.
                rk = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
                '
                Select Case EventLoggerType
                    Case EventLoggerTypeEnum.TextLoggerELT
                        rk.SetValue("EventLoggerTypeEnum.TextLoggerELT", 0)
                End Select
                rk.Close()
                '
                Return False
                '
            End If
            '
        End Get
        '
        Set(ByVal Value As Boolean)
            Dim rk As Microsoft.Win32.RegistryKey
            '
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS", True)
            ' Turns the logger module on or off first, then records the choice. CInt(True) is -1
            ' in Visual Basic, so enabling writes -1 and disabling writes 0, and the getter reads
            ' both back correctly.
            Select Case EventLoggerType
                Case EventLoggerTypeEnum.TextLoggerELT
                    If Value Then
                        Me.m_Logger.StartModule(EventLoggerType)
                    Else
                        Me.m_Logger.StopModule(EventLoggerType)
                    End If
                    rk.SetValue("EventLoggerTypeEnum.TextLoggerELT", CInt(Value))
            End Select
            rk.Close()
        End Set
    End Property
    '
    Public Property TextEventLoggerPath() As String
        Get
            ' Returns Nothing when no path has been stored yet.
            Dim rk As Microsoft.Win32.RegistryKey
            Dim strTextEventLoggerPath As String

            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            strTextEventLoggerPath = rk.GetValue("TextEventLoggerPath", Nothing)
            rk.Close()
            Return strTextEventLoggerPath
        End Get
        Set(ByVal Value As String)
            Dim rk As Microsoft.Win32.RegistryKey
            '
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS", True)
            ' Stores the text as given; passing Nothing makes RegistryKey.SetValue throw
            ' ArgumentNullException.
            rk.SetValue("TextEventLoggerPath", Value)
            rk.Close()
        End Set
    End Property
    '
    '
    Public Enum LanguageSelectEnum As Byte
        ''' <summary>
        ''' Values of the Language registry setting. LanguageMode stores them, and both AreYouThere
        ''' and the LanguageMode setter map them to "en-US" or "es-ES".
        ''' </summary>
        EnglishLS = 0
        SpanishLS = 1
    End Enum
    '
    Public Property LanguageMode() As Byte
        Get
            '
            Dim rk As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            ' With no key or no Language value the result is 1, Spanish. The stored integer is
            ' narrowed with CByte, so a value above 255 throws an OverflowException.
            Dim Value As Int32
            '
            If Not rk Is Nothing Then
                Value = CInt(rk.GetValue("Language", LanguageSelectEnum.SpanishLS))
                rk.Close()
                Return CByte(Value)
            Else
                Return LanguageSelectEnum.SpanishLS
            End If
            '
        End Get
        Set(ByVal Value As Byte)
            Dim rk As Microsoft.Win32.RegistryKey
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS", True)
            ' Saves the choice first, then switches the UI culture of the current thread only;
            ' other threads pick it up when AreYouThere runs on them.
            rk.SetValue("Language", CInt(Value))
            rk.Close()
            '
            'cambiando el lenguaje
            Select Case Value
                Case LanguageSelectEnum.EnglishLS
                    Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
                Case LanguageSelectEnum.SpanishLS
                    Thread.CurrentThread.CurrentUICulture = New CultureInfo("es-ES")
            End Select
            '
        End Set
    End Property
    '
#End Region

#Region " Methods "
    '
    '   To know the server version
    Public Function IsClientVersionOkay(ByVal Version As String) As Boolean
        If "1.0.0" = Version.Trim Then
            Return True
        Else
            Return False
        End If
    End Function
    '
    '
    Public Function Proxy_Connection_F(ByVal GroupBy As String, _
                                 Optional ByVal DateFrom As DateTime = #1/1/1900#, _
                                 Optional ByVal DateTo As DateTime = #1/1/1900#) As DataTable
        ' Builds a three-column summary from the data layer's grouped query. The 1900 defaults are
        ' passed straight through, so the data layer decides what they mean.
        Dim myConnection As OleDbDataReader
        Dim ConnectionReport As DataTable
        Dim ConnectionCount As System.Data.DataColumn
        Dim ConnectionTime As System.Data.DataColumn
        Dim ConnectionGroupBy As System.Data.DataColumn
        Dim ConnectionRow As System.Data.DataRow
        '
        'Creando la tabla
        '
        ConnectionReport = New DataTable
        '
        ConnectionCount = New DataColumn
        ConnectionCount.DataType = System.Type.GetType("System.Int32")
        ConnectionCount.ColumnName = "ConnectionCount"
        ConnectionCount.AutoIncrement = False
        ConnectionCount.Caption = m_MainResource.Res.GetString("Report.ConnectionAnalisys.Columns.ConnectionCount")
        ConnectionCount.ReadOnly = False
        ConnectionCount.Unique = False
        'Creando las columnas
        ConnectionReport.Columns.Add(ConnectionCount)
        '
        ConnectionGroupBy = New DataColumn
        ConnectionGroupBy.DataType = System.Type.GetType("System.String")
        ConnectionGroupBy.ColumnName = "GroupBy"
        ConnectionGroupBy.AutoIncrement = False
        ConnectionGroupBy.Caption = m_MainResource.Res.GetString("Report.ConnectionAnalisys.Columns.GroupBy")
        ConnectionGroupBy.ReadOnly = False
        ConnectionGroupBy.Unique = False
        'Creando las columnas
        ConnectionReport.Columns.Add(ConnectionGroupBy)
        '
        ConnectionTime = New DataColumn
        ConnectionTime.DataType = System.Type.GetType("System.Int32")
        ConnectionTime.ColumnName = "ConnectionTime"
        ConnectionTime.AutoIncrement = False
        ConnectionTime.Caption = m_MainResource.Res.GetString("Report.ConnectionAnalisys.Columns.ConnectionTime")
        ConnectionTime.ReadOnly = False
        ConnectionTime.Unique = False
        'Creando las columnas
        ConnectionReport.Columns.Add(ConnectionTime)
        '
        'Resultados
        myConnection = m_MainDatalayer.Connection_F(GroupBy, DateFrom, DateTo)
        While myConnection.Read()
            ConnectionRow = ConnectionReport.NewRow()
            ConnectionRow("ConnectionCount") = myConnection.Item("ConnectionCount")
            ' A missing group key becomes the literal "Anonimo" and a missing time becomes 0. IIf
            ' evaluates both branches, which is harmless here because both are plain reads of the
            ' same item.
            ConnectionRow("GroupBy") = IIf((myConnection.Item("GroupBy") Is DBNull.Value), "Anonimo", myConnection.Item("GroupBy"))
            ConnectionRow("ConnectionTime") = IIf((myConnection.Item("ConnectionTime") Is DBNull.Value), 0, myConnection.Item("ConnectionTime"))
            ConnectionReport.Rows.Add(ConnectionRow)
        End While
        '
        'One important component !
        myConnection.Close()
        '
        Return ConnectionReport
    End Function
    '
    Function GetDirectories(ByVal oParentFullPath As String) As DirectoryInfo
        ' Returns a DirectoryInfo for the path without touching the disk; a path that doesn't
        ' exist still yields an object whose Exists is False.
        Return New DirectoryInfo(oParentFullPath)
    End Function
    '
    Public Sub BackupDB(ByVal DestFullPathName As String)
        ' Closes the data layer's connection, waits a second, copies the database file to the
        ' destination and records the backup time. Finally reopens the connection whether or not
        ' the copy worked.
        TraceLog.Invoke("Main.BackupDB() sub started...", 5, 2)
        Try
            'Important to avoid error
            TraceLog.Invoke(vbTab & "Trying closing database...", 5, 2)
            m_MainDatalayer.Conn_Close()
            TraceLog.Invoke(vbTab & "Closing database... success!", 5, 2)
            TraceLog.Invoke(vbTab & "Sleeping...", 5, 2)
            ' One-second pause between closing the connection and copying, giving the database
            ' file time to be released before FileCopy reads it.
            Thread.Sleep(1000)
            TraceLog.Invoke(vbTab & "FileSystem.FileCopy(" & m_MainDatalayer.DBFullFileName & ", " & DestFullPathName & ")", 5, 2)
            FileSystem.FileCopy(m_MainDatalayer.DBFullFileName, DestFullPathName)
            '
            'If it is successfully copied, then register the "Last Backup Date" in the Registry
            Dim rk As Microsoft.Win32.RegistryKey
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS", True)
            ' The date is written only after FileCopy returns, so a failed copy leaves the
            ' previous LastBackupDate in place.
            rk.SetValue("LastBackupDate", Date.Now)
            rk.Close()
        Catch oIOException As IOException
            TraceLog.Invoke(vbTab & oIOException.ToString(), 1, 0)
            ' I/O failures are raised again as VB6Exception 1001 carrying only the message; other
            ' exceptions are rethrown as they are.
            Throw New VB6Exception(1001, oIOException.Message)
        Catch oException As Exception
            TraceLog.Invoke(vbTab & oException.ToString(), 1, 0)
            Throw
        Finally
            'important, to release data base 
            TraceLog.Invoke(vbTab & "Openning database again for resume...", 5, 2)
            ' Runs on every path, so the data layer has an open connection again after any backup
            ' attempt.
            m_MainDatalayer.Conn_Open()
            TraceLog.Invoke("Main.BackupDB() sub ended...", 5, 2)
        End Try
    End Sub
    '
    Public Sub RestoreDB(ByVal DestFullPathName As String)
        '
        TraceLog.Invoke("Main.RestoreDB() sub started...", 5, 2)
        ' DestFullPathName is the backup file that is read here; the live database file is the one
        ' replaced. The connection is closed first, as in BackupDB.
        Try
            'Important to avoid error
            TraceLog.Invoke(vbTab & "Trying closing database...", 5, 2)
            TraceLog.Invoke(vbTab & "Conn status: " & m_MainDatalayer.State, 5, 2)
            m_MainDatalayer.Conn_Close()
            TraceLog.Invoke(vbTab & "Closing database... success!", 5, 2)
            TraceLog.Invoke(vbTab & "Sleeping...", 5, 2)
            Thread.Sleep(1000)

            TraceLog.Invoke(vbTab & "FileSystem.FileCopy(" & DestFullPathName & ", " & m_MainDatalayer.DBFullFileName & ")", 5, 2)
            'The backup is copied beside the database first: one that can't be read leaves the database as it is
            FileSystem.FileCopy(DestFullPathName, m_MainDatalayer.DBFullFileName & ".restore")

            ' The old file is deleted before the rename because Rename fails when the target name
            ' exists. If the copy above failed, execution never reaches this point and the
            ' database file stays as it was.
            If File.Exists(m_MainDatalayer.DBFullFileName) Then
                FileSystem.Kill(m_MainDatalayer.DBFullFileName)
            End If
            FileSystem.Rename(m_MainDatalayer.DBFullFileName & ".restore", m_MainDatalayer.DBFullFileName)
        Catch ex As Exception
            TraceLog.Invoke(ex.ToString(), 1, 0)
            Throw
        Finally
            'Important, to release data base 
            TraceLog.Invoke(vbTab & "Openning database again for resume...", 5, 2)
            ' Reopens the connection on every path, so after a successful restore the data layer
            ' works with the restored file.
            m_MainDatalayer.Conn_Open()
            TraceLog.Invoke("Main.RestoreDB() sub ended...", 5, 2)
        End Try
    End Sub
    '
    Public Sub ReportError(ByRef Id_ErrorLog As Integer, _
                            ByVal Id_ProductSubType As Integer, _
                            ByVal Id_ErrorType As Integer, _
                            ByVal DateTime As Date, _
                            ByVal Number As Integer, _
                            ByVal Description As String, _
                            ByVal ErrorProcedure As String, _
                            ByVal ErrorSource As String, _
                            ByVal AppVersion As String, _
                            ByVal Comments As String, _
                            ByVal CPU As String, _
                            ByVal Memory As Integer, _
                            ByVal OS As String, _
                            ByVal IPAddress As String, _
                            ByVal InternetExplorer As String, _
                            ByVal MachineName As String, _
                            ByVal Username As String)
        ' Forwards to the data layer's ErrorLog_A with Comments moved to the end of the argument
        ' list. Id_ErrorLog is passed by reference, so any value the data layer assigns reaches
        ' the caller.
        m_MainDatalayer.ErrorLog_A(Id_ErrorLog, Id_ProductSubType, Id_ErrorType, DateTime, _
                    Number, Description, ErrorProcedure, ErrorSource, AppVersion, CPU, Memory, OS, _
                    IPAddress, InternetExplorer, MachineName, Username, Comments)
    End Sub
    '
    Public Function ClearInternalDataBase() As Boolean
        '
        Try
            ' Any exception is swallowed and reported only as False, with nothing traced.
            m_MainDatalayer.ClearDataBase()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '
    ' PassWord Methods
    '
    Public ReadOnly Property IsBlankPassword() As Boolean
        Get
            ' True when the stored admin hash equals the MD5 of zero bytes. This also holds when
            ' no hash or no key is stored, because Get_Admin_MD5Password falls back to that same
            ' default.
            Return CompareHash(Get_Admin_MD5Password, cnMD5PasswordDefault)
        End Get
    End Property
    '
    Public Function IsValidLoginUser(ByVal UserName As String, ByVal MD5Password As Byte()) As Boolean
        Dim rk As Microsoft.Win32.RegistryKey
        Dim strAdminUser As String
        Dim Password As Byte()
        '
        rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
        '
        If Not rk Is Nothing Then
            Try
                ' The user name defaults to "Admin" when none is stored, and both names go through
                ' LCase, so "ADMIN" matches "admin". The password test compares the caller's hash
                ' with Get_Admin_MD5Password, which reads the key again; a missing key returns
                ' False even for a blank password.
                strAdminUser = rk.GetValue("Username", "Admin")
                Password = CType(rk.GetValue("MD5Password", Nothing), Byte())
                If Password Is Nothing Then Password = cnMD5PasswordDefault
                rk.Close()
                '
                If LCase(UserName) = LCase(strAdminUser) And CompareHash(Get_Admin_MD5Password, MD5Password) Then
                    Return True
                Else
                    Return False
                End If
                '
            Catch ex As Exception
                TraceLog.Invoke(ex.ToString(), 1, 0)
                Throw
            End Try
        Else
            Return False
        End If

    End Function
    '
    '
    Public Sub ChangeAdminAccount(Optional ByVal UserName As String = Nothing, Optional ByVal MD5Password As Byte() = Nothing)
        Dim rk As Microsoft.Win32.RegistryKey
        '
        rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS", True)
        '
        If Not rk Is Nothing Then
            Try
                ' Each argument is optional, and Nothing leaves that registry value unchanged, so
                ' the user name and password can be changed separately. A missing product key
                ' raises VB6Exception 1999.
                If Not UserName Is Nothing Then rk.SetValue("Username", UserName)
                ' Stores the hash as a binary value. Storing the MD5 of an empty byte array makes
                ' IsBlankPassword true again.
                If Not MD5Password Is Nothing Then rk.SetValue("MD5Password", MD5Password)
                rk.Close()
                TraceLog.Invoke("Main.ChangeAdminAccount(): Password & Username changed success!", 5, 2)
            Catch ex As Exception
                TraceLog.Invoke(ex.ToString(), 1, 0)
                Throw
            End Try
        Else
            Throw New VB6Exception(1999, "Error interno")
        End If
        '
    End Sub
    '
    Private ReadOnly Property Get_Admin_MD5Password() As Byte()
        Get
            ' A missing key and a missing MD5Password value both yield the blank-password hash, so
            ' a setup with nothing stored behaves as having an empty password.
            Dim rk As Microsoft.Win32.RegistryKey
            Dim Password As Byte()
            '
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ZalveDor\SolidAuditTS")
            '
            If Not rk Is Nothing Then
                Try
                    Password = CType(rk.GetValue("MD5Password", Nothing), Byte())
                    If Password Is Nothing Then Password = cnMD5PasswordDefault
                    rk.Close()
                    '
                    Return Password
                    '
                Catch ex As Exception
                    TraceLog.Invoke(ex.ToString(), 1, 0)
                    Throw
                End Try
            Else
                Return cnMD5PasswordDefault
            End If
        End Get
    End Property
    '
    Private Function GetStatus_ConnectionLog(ByVal oEndDate As Object, ByVal oUserName As Object) As Integer
        ' Maps an end date and a user name to codes 1 to 4. DBNull becomes Nothing, so a missing
        ' end date equals Date's default value and a missing or empty user name counts as absent.
        ' End date with user gives 1, end date without user gives 2, no end date with user gives
        ' 3, and neither gives 4.
        Dim EndDate As Date
        Dim UserName As String

        EndDate = CType(IIf((oEndDate Is DBNull.Value), Nothing, oEndDate), Date)
        UserName = CType(IIf((oUserName Is DBNull.Value), Nothing, oUserName), String)
        If EndDate <> Nothing Then
            If UserName <> Nothing Then
                Return 1 'OFFLINE_Not_New
            Else
                Return 2 'OFFLINE_Is_New
            End If
        Else
            If UserName <> Nothing Then
                Return 3 'Online
            Else
                Return 4 'Restarted
            End If
        End If
    End Function
    '
    Private Function CompareHash(ByVal tmpHash() As Byte, ByVal tmpNewHash() As Byte) As Boolean
        Dim i As Integer

        ' Arrays of different length skip the loop and return Boolean's default, False. Otherwise
        ' the loop stops at the first differing byte, and i reaches Length only when all bytes
        ' match. For example, two 16-byte hashes differing at index 3 leave i = 3 and give False,
        ' while two empty arrays leave i = 0 = Length and give True.
        If tmpNewHash.Length = tmpHash.Length Then
            For i = 0 To tmpNewHash.Length - 1
                If tmpNewHash(i) <> tmpHash(i) Then
                    Exit For
                End If
            Next

            If i = tmpNewHash.Length Then Return True
        End If
    End Function
    '
    ' Infinite Lifetime subs/functions
    Public Overrides Function InitializeLifetimeService() As Object
        ' Returning Nothing gives the remoting lease an infinite lifetime, so the object does not
        ' expire after idle time while the host process runs.
        Return Nothing
    End Function
    '
#End Region
    '
End Class

'
