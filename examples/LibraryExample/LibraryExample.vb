Imports System.Security.Cryptography
Imports ZalveDor.MachineInfo.Main

''' <summary>
''' Calls each library the way its callers do; the first argument picks the library.
''' </summary>
Module LibraryExample

    ''' <summary>
    ''' Printed for an empty or unknown first argument; textlog needs both of its arguments, while
    ''' license may omit its subcommand.
    ''' </summary>
    Private Const USAGE As String = "LibraryExample machineinfo | license [start | notice | master | email <address>] | textlog <folder> <text> | master | remoting"

    Sub Main(ByVal args() As String)
        Try
            ' With no arguments the selector is an empty string, which matches no case and prints
            ' USAGE.
            Select Case If(args.Length > 0, args(0), "")
                Case "machineinfo"
                    Call MachineInfo()
                Case "license"
                    ' Missing values become empty strings; an empty or unknown subcommand runs no
                    ' action and only prints the status lines.
                    Call License(If(args.Length > 1, args(1), ""), If(args.Length > 2, args(2), ""))
                Case "textlog"
                    ' args(1) and args(2) are read directly, so with fewer than three arguments
                    ' the index error lands in the last catch and prints as "Error: ...".
                    Call TextLog(args(1), args(2))
                Case "master"
                    Call Master()
                Case "remoting"
                    Call Remoting()
                Case Else
                    Console.WriteLine(USAGE)
            End Select
        Catch ex As ZalveDor.License.LicenseException
            Console.WriteLine("Error " & ex.ErrorCode & ": " & ex.Message)
        Catch ex As ZalveDor.License.GeneralException
            Console.WriteLine("Error " & ex.Number & ": " & ex.Message)
        Catch ex As ZalveDor.MasterServer.Conn.GeneralException
            Console.WriteLine("Error " & ex.ErrorCode & ": " & ex.Message)
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub MachineInfo()
        Dim oMain As New ZalveDor.MachineInfo.Main("XXX")
        Console.WriteLine("License ID:     " & oMain.GetUniqueID(GetUniqueIDTypeEnum.License))
        Console.WriteLine("Trial ID:       " & oMain.GetUniqueID(GetUniqueIDTypeEnum.Trial))
        With oMain.MachineInfo
            Console.WriteLine("Adapter:        " & .GetEthernet_EthAddr & ", " & .GetEthernet_IpAddr)
            Console.WriteLine("Volume serial:  " & .GetHDD_GetSerial)
            Console.WriteLine("CPU:            " & .GetCPU_GetCPU & ", " & .GetCPU_GetVendor & ", " & .GetCPU_GetProcessorName & ", " & .GetCPU_GetSpeed & " MHz")
            Console.WriteLine("OS:             " & .GetWindows_OSVersion & ", " & .GetWindows_GetServicePackLevel & ", " & .GetWindows_IEVersion)
            Console.WriteLine("Memory:         " & .GetWindows_GetMemoryTotal & " MB")
            Console.WriteLine("User, machine:  " & .GetWindows_GetUserName & ", " & .GetWindows_GetMachineName)
        End With
    End Sub

    Private Sub License(ByVal Command As String, ByVal Address As String)
        Dim oLicense As New ZalveDor.License.Main(2, "XXX", "SolidAudit TS")
        Select Case Command
            Case "start"
                oLicense.StartLicensing()
            Case "notice"
                Console.WriteLine("OutOfTrial:  " & oLicense.OutOfTrial_Show())
                Console.WriteLine("Blocked:     " & oLicense.Blocked_Show())
                Console.WriteLine("CUIDChanged: " & oLicense.CUIDChanged_Show())
            Case "master"
                oLicense.StatusMaster(ZalveDor.License.Main.StatusMasterEnum.ProductActivateIdStatus)
            Case "email"
                ' The success line is printed only if ValidateEmail returns without throwing.
                Call New ZalveDor.License.Validate().ValidateEmail(Address)
                Console.WriteLine("Valid e-mail address: " & Address)
        End Select
        Console.WriteLine("Status:         " & oLicense.Status.ToString)
        Console.WriteLine("Name, company:  " & oLicense.Name & ", " & oLicense.Company)
        Console.WriteLine("Licences:       " & oLicense.LicenseQty)
        Console.WriteLine("Product ID:     " & oLicense.ProductId)
        Console.WriteLine("Trial days:     " & oLicense.TrialDaysLeft)
        Console.WriteLine("Machine ID:     " & oLicense(GetUniqueIDTypeEnum.License))
    End Sub

    Private Sub TextLog(ByVal Folder As String, ByVal Text As String)
        ' GetFullPath makes a relative folder absolute against the current directory, and the
        ' appended separator makes PathToLog always end with one; the shared path is set before
        ' the logger is started.
        SolidAuditTS.TextLogger.TextLogger.PathToLog = IO.Path.GetFullPath(Folder) & IO.Path.DirectorySeparatorChar
        SolidAuditTS.TextLogger.TextLogger.StartTextLogger()
        Dim oLogger As New SolidAuditTS.TextLogger.TextLogger
        ' The text is stamped with a 24-hour time and a tab, e.g. 14:05:09, then a tab, then the
        ' text.
        oLogger.TextLoggerEvent(Now.ToString("HH:mm:ss") & vbTab & Text)
        oLogger.StopTextLogger()
        Console.WriteLine("Logged to " & SolidAuditTS.TextLogger.TextLogger.PathToLog)
    End Sub

    Private Sub Master()
        Dim oConn As New ZalveDor.MasterServer.Conn.Main("XXX")
        ' Connect runs before the Try, so a failed connect skips the Finally and Disconnect; both
        ' commands below throw 6010 unless the server answered WELCOME.
        oConn.Connect()
        Console.WriteLine("Connected: " & oConn.Connected)
        Try
            ' A new Guid gives each run its own error log ID; Memory is 0 and the nine extra
            ' fields are Nothing.
            oConn.ReportError(Guid.NewGuid.ToString, "2", 2, 1, 3, Now, 1, "Example report", "LibraryExample.Master", "LibraryExample", "1.0.0", "Sent by the example", _
                "CPU", 0, "OS", "127.0.0.1", "IE", Environment.MachineName, Environment.UserName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Console.WriteLine("Error report sent")
            oConn.CheckLicenseStatus("2", New ZalveDor.MachineInfo.Main("XXX").GetUniqueID(GetUniqueIDTypeEnum.License))
            ' CheckLicenseStatus leaves the status in slot 0 of the result array, read here by
            ' index 0.
            Console.WriteLine("Licence status: " & oConn(0))
        Finally
            oConn.Disconnect()
        End Try
    End Sub

    Private Sub Remoting()
        Dim oMain As New SolidAuditTS.Remoting.Main
        ' Trace matches the delegate's three parameters and prints only the text, ignoring level
        ' and event type.
        oMain.TraceLog = AddressOf Trace
        Console.WriteLine("AreYouThere:     " & oMain.AreYouThere())
        ' Every value of GetLicenseStatusEnum is queried through the indexer; PadRight(17) lines
        ' the values up in one column.
        For Each oInfo As SolidAuditTS.Remoting.Main.GetLicenseStatusEnum In [Enum].GetValues(GetType(SolidAuditTS.Remoting.Main.GetLicenseStatusEnum))
            Console.WriteLine(oInfo.ToString.PadRight(17) & oMain(oInfo))
        Next
        Console.WriteLine("TrialDaysLeft:   " & oMain.TrialDaysLeft)
        Console.WriteLine("IsBlankPassword: " & oMain.IsBlankPassword)
        ' The password goes in as the MD5 hash of an empty byte array, not as text.
        Console.WriteLine("Admin, blank:    " & oMain.IsValidLoginUser("Admin", MD5.Create().ComputeHash(New Byte() {})))
        Console.WriteLine("LanguageMode:    " & oMain.LanguageMode)
        Console.WriteLine("Client 1.0.0:    " & oMain.IsClientVersionOkay("1.0.0"))
    End Sub

    Private Sub Trace(ByVal Text As String, ByVal Level As Byte, ByVal EventType As Byte)
        Console.WriteLine("trace: " & Text)
    End Sub

End Module
