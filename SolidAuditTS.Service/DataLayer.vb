' Wraps one Jet OLE DB connection to an Access database file and offers insert, update and lookup
' routines over the ErrorLog, Connection and ConnectionEvents tables. Callers set the file path
' and credentials through the constructor or Conn_Open, must open the connection before any query,
' and end with Conn_Close, which disposes the connection so another Conn_Open is needed before
' further use. Every routine builds a fresh OleDbCommand on the shared mvarConnection. The
' reader-returning functions hand an open reader to the caller, who owns it and must close it.
' Dates are written into the SQL as literals through Common.EncodeDate, while most other values
' are bound as positional parameters, and inserts read the new autonumber back with SELECT
' @@IDENTITY on the same connection.
Imports System.Data.OleDb

Public Class DataLayer

    ''' <summary>
    ''' The one connection every routine uses. It is Nothing after Conn_Close, and also after the
    ''' three-argument constructor until Conn_Open runs, so State and every query throw during those
    ''' times.
    ''' </summary>
    Dim mvarConnection As OleDbConnection
    ''' <summary>
    ''' Credentials and path are kept from the constructor or the last Conn_Open so that the
    ''' parameterless Conn_Open can reconnect with them.
    ''' </summary>
    Dim mvarUsername As String
    Dim mvarPassword As String
    Dim mvarDataSource As String

    ''' <summary>
    ''' Read from the shared Common setting, not from the data source stored in this instance, so
    ''' the two are independent.
    ''' </summary>
    Public ReadOnly Property DBFullFileName() As String
        Get
            DBFullFileName = Common.DBFullFileName
        End Get
    End Property
    Public ReadOnly Property State() As System.Data.ConnectionState
        Get
            ' Throws if mvarConnection is Nothing, as happens after Conn_Close or after the
            ' three-argument constructor before any Conn_Open.
            State = mvarConnection.State
        End Get
    End Property
    ''' <summary>
    ''' Built from the stored fields on each read. For example, DataSource C:\a.mdb, user Admin and
    ''' no password give Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data
    ''' Source=C:\a.mdb;Mode=Share Exclusive;
    ''' </summary>
    Private ReadOnly Property ConnString() As String
        Get
            Dim myResult As String
            myResult = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=" & mvarUsername & ";"
            myResult = myResult & "Data Source=" & mvarDataSource & ";"
            ' Share Exclusive opens the file so that no other connection or process can open it
            ' while this one is open.
            myResult = myResult & "Mode=Share Exclusive;"
            ' The password part is added only for a non-empty password. VB string comparison
            ' treats vbNullString and "" as equal, so either one means no password.
            If mvarPassword <> vbNullString Then myResult = myResult & "Jet OLEDB:Database Password=" & mvarPassword & ";"

            ConnString = myResult
        End Get
    End Property
    ''' <summary>
    ''' Leaves a closed connection object so that State can be read, but stores no data source, so
    ''' the three-argument Conn_Open must be used afterwards.
    ''' </summary>
    Public Sub New()
        mvarConnection = New OleDbConnection
    End Sub
    ''' <summary>
    ''' Only stores the settings and creates no connection object. Call the parameterless Conn_Open
    ''' before State or any query.
    ''' </summary>
    Public Sub New(ByVal DataSource As String, ByVal Username As String, Optional ByVal Password As String = vbNullString)

        mvarDataSource = DataSource
        mvarUsername = Username
        mvarPassword = Password
    End Sub
    ''' <summary>
    ''' Replaces mvarConnection with a new connection and opens it. An earlier open connection is
    ''' not closed here, so call Conn_Close first. Open throws on a bad path or password, or when
    ''' the file is already held exclusively.
    ''' </summary>
    Public Sub Conn_Open(ByVal DataSource As String, ByVal Username As String, Optional ByVal Password As String = vbNullString)

        mvarDataSource = DataSource
        mvarUsername = Username
        mvarPassword = Password

        mvarConnection = New OleDbConnection(ConnString)
        mvarConnection.Open()
    End Sub
    ''' <summary>
    ''' Reconnects with the settings saved by the constructor or the last Conn_Open, which is how a
    ''' caller reopens after Conn_Close.
    ''' </summary>
    Public Sub Conn_Open()
        Conn_Open(mvarDataSource, mvarUsername, mvarPassword)
    End Sub
    ''' <summary>
    ''' Closing an already closed connection only logs a warning and carries on. Calling this twice
    ''' throws at the State check, because the first call leaves the field as Nothing.
    ''' </summary>
    Public Sub Conn_Close()
        If mvarConnection.State = ConnectionState.Closed Then
            TraceLog.TraceEvent("DataLayer::Conn_Close-->Connection with Database is already Closed", 1, TraceLog.EventTypeEnum.vbLogEventTypeWarning)
        End If
        mvarConnection.Close()
        If mvarConnection.State <> ConnectionState.Closed Then
            TraceLog.TraceEvent("DataLayer::Conn_Close-->Connection with Database is not Closed?!", 1, TraceLog.EventTypeEnum.vbLogEventTypeWarning)
        End If
        ' After Dispose, ReleaseObjectPool lets the OLE DB provider free pooled resources once no
        ' connection uses them, and GC.Collect forces a collection. The field is then cleared, so
        ' the instance needs Conn_Open before the next query.
        mvarConnection.Dispose()
        OleDb.OleDbConnection.ReleaseObjectPool()
        mvarConnection = Nothing
        GC.Collect()
    End Sub
#Region "ErrorLog"
    ''' <summary>
    ''' Inserts one ErrorLog row and returns its autonumber through the ByRef Id_ErrorLog. If the
    ''' identity read yields no row, the argument keeps the value the caller passed in.
    ''' </summary>
    Public Sub ErrorLog_A(ByRef Id_ErrorLog As Integer, ByVal Id_ProductSubType As Integer, ByVal Id_ErrorType As Integer, ByVal DateTime As Date, ByVal Number As Integer, _
                          ByVal Description As String, ByVal ErrorProcedure As String, ByVal ErrorSource As String, ByVal AppVersion As String, ByVal CPU As String, _
                          ByVal Memory As Integer, ByVal OS As String, ByVal IPAddress As String, ByVal InternetExplorer As String, ByVal MachineName As String, _
                          ByVal Username As String, ByVal Comments As String)
        Dim Cmd As New OleDbCommand
        Dim CmdGetID As New OleDbCommand
        Dim Prm As OleDb.OleDbParameter
        Dim rs As OleDbDataReader

        ' OLE DB binds parameters by position, not by name, so the Add calls below must follow the
        ' placeholder order in VALUES. DateTime is spliced in as an EncodeDate literal, which is
        ' why the parameters go straight from Id_ErrorType to Number.
        Cmd.CommandText = "INSERT INTO [ErrorLog] " & _
            "(Id_ProductSubType, Id_ErrorType, [DateTime], [Number], Description, ErrorProcedure, ErrorSource, AppVersion, CPU, Memory, OS, IPAddress, InternetExplorer, MachineName, Username, Comments) " & _
            "VALUES " & _
            "(@Id_ProductSubType, @Id_ErrorType, " & Common.EncodeDate(DateTime) & ", @Number, @Description, @ErrorProcedure, @ErrorSource, @AppVersion, @CPU, @Memory, @OS, @IPAddress, @InternetExplorer, @MachineName, @Username, @Comments)"

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Id_ProductSubType"
        Prm.OleDbType = OleDb.OleDbType.Integer
        Prm.Value = Id_ProductSubType
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Id_ErrorType"
        Prm.OleDbType = OleDb.OleDbType.Integer
        Prm.Value = Id_ErrorType
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Number"
        Prm.OleDbType = OleDb.OleDbType.Integer
        Prm.Value = Number
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Description"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 255
        ' Each text value goes through Common.EncodeNull before binding, and Size gives the
        ' declared maximum width, 255 here.
        Prm.Value = Common.EncodeNull(Description)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ErrorProcedure"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ErrorProcedure)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ErrorSource"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ErrorSource)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "AppVersion"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(AppVersion)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "CPU"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 100
        Prm.Value = Common.EncodeNull(CPU)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Memory"
        Prm.OleDbType = OleDb.OleDbType.Integer
        Prm.Value = Memory
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "OS"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 100
        Prm.Value = Common.EncodeNull(OS)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "IPAddress"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 15
        Prm.Value = Common.EncodeNull(IPAddress)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "InternetExplorer"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 80
        Prm.Value = Common.EncodeNull(InternetExplorer)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "MachineName"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(MachineName)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Username"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(Username)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Comments"
        ' Comments is the only value bound as VarChar rather than VarWChar, with a declared size
        ' of 10000.
        Prm.OleDbType = OleDb.OleDbType.VarChar
        Prm.Size = 10000
        Prm.Value = Common.EncodeNull(Comments)
        Cmd.Parameters.Add(Prm)

        ' The command runs on the shared connection, so Conn_Open must have succeeded before this
        ' call.
        Cmd.Connection = mvarConnection
        Cmd.ExecuteNonQuery()

        ' @@IDENTITY returns the last autonumber generated on this connection, so it is read on
        ' the same connection directly after the insert. Another insert on this connection in
        ' between would change the value returned.
        CmdGetID.Connection = mvarConnection
        CmdGetID.CommandText = "SELECT @@IDENTITY"
        rs = CmdGetID.ExecuteReader
        If rs.Read Then
            Id_ErrorLog = rs.GetInt32(0)
            TraceLog.TraceEvent("ErrorLog added to DB. Id: " & Id_ErrorLog, 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        End If
        rs.Close()
        CmdGetID.Dispose()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub
#End Region
#Region "Connection"
    ''' <summary>
    ''' Inserts one Connection row and returns its autonumber through Id_Connection, in the same way
    ''' as ErrorLog_A. A time argument equal to Nothing, the default Date at midnight of year 1, is
    ''' left out of both the column list and VALUES, so that column keeps its database default.
    ''' </summary>
    Public Sub Connection_A(ByRef Id_Connection As Integer, _
                            ByVal StartDate As Date, _
                            ByVal ClientIpAddress As String, _
                            ByVal WinStationName As String, _
                            ByVal Username As String, _
                            ByVal ComputerName As String, _
                            ByVal ColorDepth As String, _
                            ByVal ScreenResolution As String, _
                            ByVal EncryptionLevel As String, _
                            ByVal ClientType As String, _
                            ByVal ClientBuildNumber As String, _
                            ByVal ClientDirectory As String, _
                            ByVal SessionID As Integer, _
                            ByVal ConnectTime As Date, _
                            ByVal DisconnectTime As Date, _
                            ByVal LoginTime As Date, _
                            ByVal LastInputTime As Date, _
                            ByVal SourceIpAddress As String, _
                            ByVal SourcePort As Integer)
        Dim Cmd As New OleDbCommand
        Dim CmdGetID As New OleDbCommand
        Dim Prm As OleDb.OleDbParameter
        Dim rs As OleDbDataReader

        Cmd.CommandText = "INSERT INTO [Connection] " & _
                          "(StartDate, ClientIpAddress, WinStationName, Username, ComputerName, ColorDepth, ScreenResolution, EncryptionLevel, ClientType, ClientBuildNumber, ClientDirectory, SessionID, SourceIpAddress, SourcePort"
        ' These four tests and the four below run in the same order, so each optional column name
        ' lines up with its literal. With only LoginTime set, the lists end in ", SourcePort,
        ' LoginTime)" and ", @SourcePort, " followed by the EncodeDate text of LoginTime.
        If ConnectTime <> Nothing Then Cmd.CommandText &= ", ConnectTime"
        If DisconnectTime <> Nothing Then Cmd.CommandText &= ", DisconnectTime"
        If LoginTime <> Nothing Then Cmd.CommandText &= ", LoginTime"
        If LastInputTime <> Nothing Then Cmd.CommandText &= ", LastInputTime"
        ' StartDate opens VALUES as a literal, so the first positional parameter is
        ' ClientIpAddress, and the Add order below follows the placeholders from there.
        Cmd.CommandText &= ") " & _
                          "VALUES " & _
                          "(" & Common.EncodeDate(StartDate) & ", @ClientIpAddress, @WinStationName, @Username, @ComputerName, @ColorDepth, @ScreenResolution, @EncryptionLevel, @ClientType, @ClientBuildNumber, @ClientDirectory, @SessionID, @SourceIpAddress, @SourcePort"
        If ConnectTime <> Nothing Then Cmd.CommandText &= ", " & Common.EncodeDate(ConnectTime)
        If DisconnectTime <> Nothing Then Cmd.CommandText &= ", " & Common.EncodeDate(DisconnectTime)
        If LoginTime <> Nothing Then Cmd.CommandText &= ", " & Common.EncodeDate(LoginTime)
        If LastInputTime <> Nothing Then Cmd.CommandText &= ", " & Common.EncodeDate(LastInputTime)
        Cmd.CommandText &= ")"

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ClientIpAddress"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 15
        Prm.Value = Common.EncodeNull(ClientIpAddress)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "WinStationName"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(WinStationName)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "Username"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 100
        Prm.Value = Common.EncodeNull(Username)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ComputerName"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ComputerName)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ColorDepth"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ColorDepth)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ScreenResolution"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ScreenResolution)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "EncryptionLevel"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(EncryptionLevel)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ClientType"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ClientType)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ClientBuildNumber"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ClientBuildNumber)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "ClientDirectory"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 50
        Prm.Value = Common.EncodeNull(ClientDirectory)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "SessionID"
        Prm.OleDbType = OleDb.OleDbType.Integer
        Prm.Value = SessionID
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "SourceIpAddress"
        Prm.OleDbType = OleDb.OleDbType.VarWChar
        Prm.Size = 15
        Prm.Value = Common.EncodeNull(SourceIpAddress)
        Cmd.Parameters.Add(Prm)

        Prm = New System.Data.OleDb.OleDbParameter
        Prm.ParameterName = "SourcePort"
        Prm.OleDbType = OleDb.OleDbType.Integer
        Prm.Value = SourcePort
        Cmd.Parameters.Add(Prm)

        Cmd.Connection = mvarConnection
        ' After this insert, the identity read below must stay on the same connection to return
        ' this row's Id.
        Cmd.ExecuteNonQuery()

        CmdGetID.Connection = mvarConnection
        CmdGetID.CommandText = "SELECT @@IDENTITY"
        rs = CmdGetID.ExecuteReader
        If rs.Read Then
            Id_Connection = rs.GetInt32(0)
        End If
        rs.Close()
        CmdGetID.Dispose()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub
    ''' <summary>
    ''' Returns an open reader over all ConnectionEvents rows in EventDatetime order. The command is
    ''' disposed here, but the reader is returned open, and the caller must close it.
    ''' </summary>
    Public Function Connection_GA() As OleDbDataReader
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "SELECT * FROM [ConnectionEvents] ORDER BY EventDatetime"
        Cmd.Connection = mvarConnection
        Connection_GA = Cmd.ExecuteReader


        Cmd.Dispose()
        Cmd = Nothing
    End Function
    ''' <summary>
    ''' Returns an open reader over every Connection row, with no ORDER BY, so the row order is
    ''' whatever the provider returns. The caller closes it.
    ''' </summary>
    Public Function LogConnection_GA() As OleDbDataReader
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "SELECT * FROM [Connection]"
        Cmd.Connection = mvarConnection
        LogConnection_GA = Cmd.ExecuteReader

        Cmd.Dispose()
        Cmd = Nothing
    End Function
#End Region
#Region "ConnectionEvents"
#End Region
    ''' <summary>
    ''' Appends an event with the next per-connection index. Connection_F_Id_EventIndex returns the
    ''' highest existing index, or 0 when there is none, so the first event gets 1 and an existing
    ''' maximum of 4 gives 5.
    ''' </summary>
    Public Sub ConnectionEvents_A(ByVal Id_Connection As Integer, _
                                  ByVal EventDatetime As Date, _
                                  ByVal EventID As Integer, _
                                  ByVal Description As String)
        Dim Cmd As New OleDbCommand
        Dim Id_EventIndex As Integer
        Dim Prm As OleDbParameter

        Id_EventIndex = Connection_F_Id_EventIndex(Id_Connection) + 1

        ' EventDatetime is spliced in as a literal, so only Id_Connection, Id_EventIndex, EventID
        ' and Description are bound, in that positional order.
        Cmd.CommandText = "INSERT INTO [ConnectionEvents] " & _
        "(Id_Connection, Id_EventIndex, EventDatetime, EventID, Description) " & _
        "VALUES " & _
        "(@Id_Connection, @Id_EventIndex, " & Common.EncodeDate(EventDatetime) & ", @EventID, @Description)"

        Prm = New OleDbParameter
        Prm.ParameterName = "Id_Connection"
        Prm.OleDbType = OleDbType.Integer
        Prm.Value = Id_Connection
        Cmd.Parameters.Add(Prm)

        Prm = New OleDbParameter
        Prm.ParameterName = "Id_EventIndex"
        Prm.OleDbType = OleDbType.Integer
        Prm.Value = Id_EventIndex
        Cmd.Parameters.Add(Prm)

        Prm = New OleDbParameter
        Prm.ParameterName = "EventID"
        Prm.OleDbType = OleDbType.Integer
        Prm.Value = EventID
        Cmd.Parameters.Add(Prm)

        Prm = New OleDbParameter
        Prm.ParameterName = "Description"
        Prm.OleDbType = OleDbType.VarWChar
        Prm.Size = 255
        Prm.Value = Common.EncodeNull(Description)
        Cmd.Parameters.Add(Prm)

        Cmd.Connection = mvarConnection
        Cmd.ExecuteNonQuery()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub
    ''' <summary>
    ''' Both integers are concatenated straight into the SQL. An Id with no matching row updates
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub ConnectionWarningCode_UP(ByVal Id_Connection As Integer, ByVal WarningCode As Integer)
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "UPDATE [Connection] SET WarningCode = " & WarningCode & _
            " WHERE Id=" & Id_Connection
        Cmd.Connection = mvarConnection
        Cmd.ExecuteNonQuery()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub
    ''' <summary>
    ''' Setting EndDate marks a connection as ended. The open-row finders and ConnectionIntegrity_F
    ''' only consider rows where EndDate IS NULL, and the grouped report counts up to NOW() while
    ''' EndDate is missing.
    ''' </summary>
    Public Sub ConnectionEndDate_UP(ByVal Id_Connection As Integer, ByVal EndDatetime As DateTime)
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "UPDATE [Connection] SET EndDate = " & Common.EncodeDate(EndDatetime) & _
            " WHERE Id=" & Id_Connection
        Cmd.Connection = mvarConnection
        Cmd.ExecuteNonQuery()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub

    ''' <summary>
    ''' Access_Id is matched against Connection.Id. A Nothing Username is stored as an empty string
    ''' rather than NULL because of the If coalesce.
    ''' </summary>
    Public Sub ConnectionUsername_UP(ByVal Access_Id As Integer, ByVal Username As String)
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "UPDATE [Connection] SET Username = @Username" & _
            " WHERE Id=" & Access_Id
        Cmd.Parameters.Add("@Username", OleDbType.VarWChar).Value = If(Username, "")
        Cmd.Connection = mvarConnection
        Cmd.ExecuteNonQuery()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub
    ''' <summary>
    ''' Sets LoginTime afterwards. Connection_A leaves this column out when its LoginTime argument
    ''' is Nothing.
    ''' </summary>
    Public Sub ConnectionLoginTime_UP(ByVal Access_Id As Integer, ByVal LoginTime As Date)
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "UPDATE [Connection] SET LoginTime = " & Common.EncodeDate(LoginTime) & _
            " WHERE Id=" & Access_Id
        Cmd.Connection = mvarConnection
        Cmd.ExecuteNonQuery()

        Cmd.Dispose()
        Cmd = Nothing
    End Sub
    ''' <summary>
    ''' Finds an open Connection row (EndDate IS NULL) for a client address and window station and
    ''' returns its Id, or 0 when nothing matches. The ByRef source address and port are written
    ''' only on a match and otherwise keep their incoming values. With several matches, the first
    ''' row the reader returns wins, because there is no ORDER BY.
    ''' </summary>
    Public Function Connection_F(ByVal ClientIpAddress As String, ByVal WinStationName As String, _
                                 Optional ByRef SourceIpAddress As String = Nothing, _
                                 Optional ByRef SourcePort As Integer = 0) As Integer
        Dim Cmd As New OleDbCommand
        Dim Id_Connection As Integer
        Dim rsConnection As OleDbDataReader
        Dim myObject As Object

        ' SQL equality never matches NULL, so a Nothing WinStationName needs the separate IS NULL
        ' form. That form has one parameter fewer.
        If WinStationName Is Nothing Then
            Cmd.CommandText = "SELECT Id, SourceIpAddress, SourcePort  FROM [Connection] WHERE WinStationName IS NULL AND ClientIpAddress=@ClientIpAddress AND EndDate IS NULL"
        Else
            Cmd.CommandText = "SELECT Id, SourceIpAddress, SourcePort  FROM [Connection] WHERE WinStationName=@WinStationName AND ClientIpAddress=@ClientIpAddress AND EndDate IS NULL"
            Cmd.Parameters.Add("@WinStationName", OleDbType.VarWChar).Value = WinStationName
        End If
        ' This parameter is added after WinStationName so that positional binding matches the
        ' second query. A Nothing address becomes "", which matches rows storing an empty string
        ' but not NULL.
        Cmd.Parameters.Add("@ClientIpAddress", OleDbType.VarWChar).Value = If(ClientIpAddress, "")
        Cmd.Connection = mvarConnection
        rsConnection = Cmd.ExecuteReader()
        If rsConnection.Read() Then
            Id_Connection = rsConnection.Item("Id")
            ' The Object values from Common.ParseNull are assigned to String and Integer by
            ' implicit late conversion, which requires Option Strict Off.
            SourceIpAddress = Common.ParseNull(rsConnection.Item("SourceIpAddress"))
            SourcePort = Common.ParseNull(rsConnection.Item("SourcePort"))
        End If
        rsConnection.Close()

        Cmd.Dispose()
        Cmd = Nothing

        Connection_F = Id_Connection
    End Function
    ''' <summary>
    ''' Returns the newest open Connection row for a session, meaning the highest Id through TOP 1
    ''' with ORDER BY Id DESC, or 0 when none is open. The four ByRef outputs are written only on a
    ''' match.
    ''' </summary>
    Public Function Connection1005_F(ByVal SessionID As String, Optional ByRef LoginTime As Date = #1/1/1900#, _
                                     Optional ByRef WinStationName As String = Nothing, _
                                     Optional ByRef SourceIpAddress As String = Nothing, _
                                     Optional ByRef SourcePort As Integer = 0) As Integer
        Dim Cmd As New OleDbCommand
        Dim Id_Connection As Integer
        Dim rsConnection As OleDbDataReader

        Cmd.CommandText = "SELECT TOP 1 Id, LoginTime, WinStationName, SourceIpAddress, SourcePort FROM [Connection] WHERE SessionID=@SessionID" _
            & " AND EndDate IS NULL ORDER BY Id DESC"
        ' SessionID arrives as a String but is bound as an Integer parameter, so it has to hold a
        ' whole number for the conversion to succeed.
        Cmd.Parameters.Add("@SessionID", OleDbType.Integer).Value = SessionID

        Cmd.Connection = mvarConnection
        rsConnection = Cmd.ExecuteReader()
        If rsConnection.Read() Then
            Id_Connection = rsConnection.Item("Id")
            LoginTime = Common.ParseNull(rsConnection.Item("LoginTime"))
            WinStationName = Common.ParseNull(rsConnection.Item("WinStationName"))
            SourceIpAddress = Common.ParseNull(rsConnection.Item("SourceIpAddress"))
            SourcePort = Common.ParseNull(rsConnection.Item("SourcePort"))
        End If
        rsConnection.Close()

        Cmd.Dispose()
        Cmd = Nothing

        Connection1005_F = Id_Connection
    End Function
    ''' <summary>
    ''' Returns an open reader over every connection with no EndDate, giving Id, LoginTime and
    ''' WinStationName. The caller reads and closes it.
    ''' </summary>
    Public Function ConnectionIntegrity_F() As OleDbDataReader
        Dim Cmd As New OleDbCommand

        Cmd.CommandText = "SELECT Id, LoginTime, WinStationName FROM [Connection] WHERE EndDate IS NULL"
        Cmd.Connection = mvarConnection
        ConnectionIntegrity_F = Cmd.ExecuteReader()

        Cmd.Dispose()
        Cmd = Nothing
    End Function
    ''' <summary>
    ''' Returns the highest Connection Id present, or 0 when the table is empty. After deletes, this
    ''' can be lower than the next autonumber Jet assigns, because autonumbers are not reused.
    ''' </summary>
    Public Function GetLastAccessId() As Integer
        Dim Cmd As New OleDbCommand
        Dim Id_Connection As Integer
        Dim rsConnection As OleDbDataReader

        Cmd.CommandText = "SELECT TOP 1 Id FROM [Connection] ORDER BY Id DESC"
        Cmd.Connection = mvarConnection
        rsConnection = Cmd.ExecuteReader()
        If rsConnection.Read() Then
            Id_Connection = rsConnection.Item("Id")
        End If
        rsConnection.Close()

        Cmd.Dispose()
        Cmd = Nothing

        GetLastAccessId = Id_Connection
    End Function
    ''' <summary>
    ''' Unlike Connection1005_F, this ignores EndDate. It returns the newest row for the session
    ''' whether it has ended or not, passing back both LoginTime and EndDate, and returns 0 when the
    ''' session never appears.
    ''' </summary>
    Public Function Connection1006_F(ByVal SessionID As String, ByRef LoginTime As Date, ByRef EndDate As Date) As Integer
        Dim Cmd As New OleDbCommand
        Dim Id_Connection As Integer
        Dim rsConnection As OleDbDataReader

        Cmd.CommandText = "SELECT TOP 1 Id, LoginTime, EndDate FROM [Connection] WHERE SessionID=@SessionID ORDER BY Id DESC"
        Cmd.Parameters.Add("@SessionID", OleDbType.Integer).Value = SessionID

        Cmd.Connection = mvarConnection
        rsConnection = Cmd.ExecuteReader()
        If rsConnection.Read() Then
            Id_Connection = rsConnection.Item("Id")
            LoginTime = Common.ParseNull(rsConnection.Item("LoginTime"))
            EndDate = Common.ParseNull(rsConnection.Item("EndDate"))
        End If
        rsConnection.Close()

        Cmd.Dispose()
        Cmd = Nothing

        Connection1006_F = Id_Connection
    End Function
    ''' <summary>
    ''' Returns the highest Id_EventIndex recorded for a connection, or 0 when it has no events.
    ''' ConnectionEvents_A adds 1 to this to number the next event.
    ''' </summary>
    Public Function Connection_F_Id_EventIndex(ByVal Id_Connection As Integer) As Integer
        Dim Cmd As New OleDbCommand
        Dim Id_EventIndex As Integer
        Dim rsConnectionEvents As OleDbDataReader

        Cmd.CommandText = "SELECT TOP 1 Id_EventIndex FROM [ConnectionEvents] WHERE Id_Connection = " & Id_Connection & " ORDER BY Id_EventIndex DESC"
        Cmd.Connection = mvarConnection
        rsConnectionEvents = Cmd.ExecuteReader()
        If rsConnectionEvents.Read() Then
            Id_EventIndex = rsConnectionEvents.Item("Id_EventIndex")
        End If
        rsConnectionEvents.Close()

        Cmd.Dispose()
        Cmd = Nothing

        Connection_F_Id_EventIndex = Id_EventIndex
    End Function
    ''' <summary>
    ''' Groups Connection rows by the column named in GroupBy, giving a row count and the total
    ''' seconds connected for each value. A row that is still open counts up to the current time
    ''' through NOW(). The 1/1/1900 defaults mean that side of the date range is unbounded.
    ''' </summary>
    Public Function Connection_F(ByVal GroupBy As String, _
                                 Optional ByVal DateFrom As Date = #1/1/1900#, _
                                 Optional ByVal DateTo As Date = #1/1/1900#) As OleDbDataReader

        ' Moves DateTo forward by 23:59:59 so that BETWEEN covers its whole day: midnight becomes
        ' 23:59:59 of the same day. A DateTo of 10:00:00 would instead become 09:59:59 of the next
        ' day.
        If DateTo <> #1/1/1900# Then
            DateTo = DateTo.AddHours(23)
            DateTo = DateTo.AddMinutes(59)
            DateTo = DateTo.AddSeconds(59)
        End If

        ' GroupBy is placed inside [Connection.x] brackets, so it must name a Connection column.
        ' DATEDIFF with "s" counts seconds, so StartDate 10:00:00 and EndDate 10:30:00 add 1800 to
        ' ConnectionTime.
        Dim strSQL As String = "SELECT Count([Connection.Id]) AS ConnectionCount, [Connection." & GroupBy & "] AS GroupBy, Sum(DATEDIFF(""s"",[StartDate],IIF(IsNull([EndDate]),NOW(),[EndDate]))) AS ConnectionTime " & _
        "FROM [Connection] "
        ' There are four cases: both bounds use BETWEEN, DateFrom alone uses >=, DateTo alone uses
        ' <=, and neither adds no WHERE clause.
        If DateFrom <> #1/1/1900# Then
            strSQL &= "WHERE "
            If DateTo <> #1/1/1900# Then
                strSQL &= "([Connection.StartDate] BETWEEN " & Common.EncodeDate(DateFrom) & " AND " & Common.EncodeDate(DateTo) & ") "
            Else
                strSQL &= "([Connection.StartDate] >= " & Common.EncodeDate(DateFrom) & ") "
            End If
        Else
            If DateTo <> #1/1/1900# Then
                strSQL &= "WHERE ([Connection.StartDate] <= " & Common.EncodeDate(DateTo) & ") "
            End If
        End If
        strSQL &= "GROUP BY [Connection." & GroupBy & "];"

        Dim cmd As New OleDb.OleDbCommand(strSQL, mvarConnection)
        cmd.CommandType = CommandType.Text
        Dim ConnectionDescription As OleDb.OleDbDataReader
        ' If ExecuteReader throws, the exception is swallowed and the reader stays Nothing, so the
        ' function returns Nothing and callers must test for it before reading.
        Try
            ConnectionDescription = cmd.ExecuteReader()
        Catch ex As OleDbException
            If ConnectionDescription IsNot Nothing Then
                ConnectionDescription.Close()
            End If
            cmd.Dispose()
            cmd = Nothing
        Catch ex As Exception

        End Try
        If cmd IsNot Nothing Then
            cmd.Dispose()
        End If
        cmd = Nothing

        Connection_F = ConnectionDescription
    End Function
    ''' <summary>
    ''' Returns an open reader over ErrorLog, filtered by any mix of three optional criteria. The
    ''' defaults 0, -1 and 0 switch each filter off, so with all three defaults every row is
    ''' returned. A failure during execution is swallowed and Nothing is returned.
    ''' </summary>
    Friend Function ErrorLog_F(Optional ByVal Id_ErrorType As Byte = 0, Optional ByVal ReportedToMaster As Integer = -1, Optional ByVal Id_ErrorLog As Integer = 0) As OleDbDataReader
        Dim strSQL As String
        Dim CCond As Boolean
        Dim cmd As OleDbCommand
        Dim Rs As OleDbDataReader

        strSQL = "SELECT ErrorLog.* FROM ErrorLog"

        ' WHERE is added once if any filter is active, and CCond makes each later condition start
        ' with AND. For example, Id_ErrorType 3 with ReportedToMaster 0 gives " WHERE
        ' (ErrorLog.Id_ErrorType = 3) AND (ErrorLog.ReportedToMaster = 0)".
        If Id_ErrorLog <> 0 Or Id_ErrorType <> 0 Or ReportedToMaster <> -1 Then
            strSQL = strSQL & " WHERE"
        End If

        If Id_ErrorType <> 0 Then
            If CCond Then strSQL = strSQL & " AND" Else CCond = True
            ' A requested type of 1 widens the filter to types 1 and 2 together; any other value
            ' filters on that type alone.
            Select Case Id_ErrorType
                Case 1 'Application Error
                    strSQL = strSQL & " (ErrorLog.Id_ErrorType = 1 OR ErrorLog.Id_ErrorType = 2)"
                Case Else
                    strSQL = strSQL & " (ErrorLog.Id_ErrorType = " & Id_ErrorType & ")"
            End Select
        End If
        If ReportedToMaster <> -1 Then
            If CCond Then strSQL = strSQL & " AND" Else CCond = True
            strSQL = strSQL & " (ErrorLog.ReportedToMaster = " & ReportedToMaster & ")"
        End If
        If Id_ErrorLog <> 0 Then
            If CCond Then strSQL = strSQL & " AND" Else CCond = True
            strSQL = strSQL & " (ErrorLog.Id = " & Id_ErrorLog & ")"
        End If
        cmd = New OleDbCommand(strSQL, mvarConnection)
        cmd.CommandType = CommandType.Text
        Try
            Rs = cmd.ExecuteReader()

        Catch ex As OleDb.OleDbException
            If Rs IsNot Nothing Then Rs.Close()
        Catch ex As Exception
            If Rs IsNot Nothing Then Rs.Close()
        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return Rs
    End Function
#Region "ErrorLog"
    ''' <summary>
    ''' Sets ReportedToMaster on one ErrorLog row. The Id arrives as a String and is bound as
    ''' Numeric. A database error is caught and ignored, so the caller gets no sign of failure.
    ''' </summary>
    Public Sub ErrorLog_UPReportedToMaster(ByVal Id_ErrorLog As String, ByVal ReportedToMaster As Boolean)
        Dim cmd As New OleDbCommand("UPDATE ErrorLog SET ReportedToMaster = @ReportedToMaster " & _
                                    "WHERE Id = @Id_Error", mvarConnection)
        cmd.CommandType = CommandType.Text
        ' Parameters are added in the same order as their placeholders, which positional OLE DB
        ' binding depends on. The later lookups by name only set values and directions.
        cmd.Parameters.Add(New OleDbParameter("@ReportedToMaster", OleDb.OleDbType.Boolean))
        cmd.Parameters.Add(New OleDbParameter("@Id_Error", OleDb.OleDbType.Numeric))
        cmd.Parameters("@ReportedToMaster").Value = ReportedToMaster
        cmd.Parameters("@ReportedToMaster").Direction = ParameterDirection.Input
        cmd.Parameters("@Id_Error").Value = Id_ErrorLog
        cmd.Parameters("@Id_Error").Direction = ParameterDirection.Input
        Try
            cmd.ExecuteNonQuery()
        Catch ex As OleDbException

        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Deletes every Connection row. ConnectionEvents and ErrorLog are not touched here, and any
    ''' database error is swallowed.
    ''' </summary>
    Public Sub ClearDataBase()

        Dim cmd As New OleDbCommand("DELETE * FROM [Connection]", mvarConnection)
        cmd.CommandType = CommandType.Text
        Try

            cmd.ExecuteNonQuery()

        Catch ex As OleDbException

        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub

#Region "Others"
    ''' <summary>
    ''' Takes midnight of myDate's day and adds the ticks of TimeSerial over the time parts each
    ''' raised by 23:59:59. TimeSerial carries the overflow into a day, so midnight gives 23:59:59
    ''' the same day, and 10:00:00 gives 09:59:59 the next day.
    ''' </summary>
    Public Function Add23hs(ByVal myDate As Date) As Date
        Dim mydropsTime As Date
        mydropsTime = DateSerial(Year(myDate), Month(myDate), Day(myDate))
        mydropsTime = mydropsTime.AddTicks(TimeSerial(Hour(myDate) + 23, Minute(myDate) + 59, Second(myDate) + 59).Ticks)

        Return mydropsTime
    End Function

    ''' <summary>
    ''' Produces yyyy-MM-dd HH:mm:ss text with a 24-hour clock, so 2:07:09 PM becomes 14:07:09.
    ''' myResult starts as Nothing, which concatenates as an empty string.
    ''' </summary>
    Public Function ConvertDateToSQLString(ByVal myDate As Date) As String
        Dim myResult As String
        myResult = myResult & Format(myDate, "yyyy-MM-dd")
        myResult = myResult & " " & Format(myDate, "HH:mm:ss")
        ConvertDateToSQLString = myResult
    End Function
#End Region
End Class
