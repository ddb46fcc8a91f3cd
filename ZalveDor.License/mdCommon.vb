' Holds the internal license-record logic and shared helpers behind Main. License wraps one
' ClassOne record at a file offset: its constructor loads the record, each setter changes fields
' and saves immediately, and Status derives the license state from the stored machine ID, trial
' timeout and date stamps. StatusMaster asks the master server and writes the answer into the same
' record. Common keeps the current product number, the blocked code 99, resource-based error texts
' and message-box display for GeneralException. LicenseException and GeneralException each carry a
' number plus a message held in their own field.
Imports System.Exception
Imports System.Resources
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Data

''' <summary>
''' Carries a numeric code alongside its message. The base constructor is never given the message,
''' so it is held here and returned through the Message override.
''' </summary>
Public Class LicenseException
    Inherits System.Exception

    Private m_ErrorCode As Integer
    Private m_Message As String   'Local copy

    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return m_ErrorCode
        End Get
    End Property
    Public Sub New(ByVal ErrorCode As Integer, ByVal Message As String)

        m_ErrorCode = ErrorCode
        m_Message = Message
    End Sub
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property
End Class

Friend Class License
    ''' <summary>
    ''' Loaded in the constructor; every property reads it and every setter writes back through
    ''' SaveData, so one License reflects storage only as of its creation.
    ''' </summary>
    Private oClassONE As ClassOne

    Friend ReadOnly Property Name() As String
        Get
            Return oClassONE.UserRegistered
        End Get
    End Property
    Friend ReadOnly Property Company() As String
        Get
            Return oClassONE.Company
        End Get
    End Property
    
   
    Friend ReadOnly Property LicenceQty() As Integer
        Get
            Return oClassONE.ProductUserLicenseQty
        End Get
    End Property
    Friend ReadOnly Property IdProduct() As String
        Get
            Return oClassONE.IdProduct
        End Get
    End Property
    ''' <summary>
    ''' DateDiff with "d" counts day boundaries crossed and goes negative once the end has passed.
    ''' When the clock reads earlier than the last run, counting starts from the last run, so
    ''' setting the clock back adds no days: with the end 10 days after the last run and the clock
    ''' moved back 3 days, the result stays 10 rather than 13.
    ''' </summary>
    Friend ReadOnly Property TrialDaysLeft() As Integer
        Get

            If Now > oClassONE.DateStampLastRun Then
                Return DateDiff("d", Now, oClassONE.DateStampTrialEnd)
            Else
                Return DateDiff("d", oClassONE.DateStampLastRun, oClassONE.DateStampTrialEnd)
            End If
        End Get
    End Property


    
    ''' <summary>
    ''' Same machine-ID computation as Main's default property but without exception wrapping;
    ''' Status and StatusMaster call it.
    ''' </summary>
    Friend Default ReadOnly Property UniqueIdComputer(ByVal CUIDType As MachineInfo.Main.GetUniqueIDTypeEnum) As String
        Get
            'generamos el HashCode para identificar el computador 
            'unicamente
            Dim objMInfo As New MachineInfo.Main("XXX")
            Return objMInfo.GetUniqueID(CUIDType)
        End Get
    End Property

    ''' <summary>
    ''' FileOffset comes from Main.GetOffsetByProductName; any failure in LoadData propagates out of
    ''' construction.
    ''' </summary>
    Sub New(ByVal FileOffset As Long)
        oClassONE = New ClassOne(FileOffset)
        Call oClassONE.LoadData()
    End Sub
    Friend Sub SetUserInfo(ByVal UserRegistered As String, ByVal Company As String)
        oClassONE.UserRegistered = UserRegistered
        oClassONE.Company = Company
        Call oClassONE.SaveData()
    End Sub
    Friend Sub UpdateLicenseQty(ByVal ProductUserLicenseQty As Integer)

        oClassONE.ProductUserLicenseQty = ProductUserLicenseQty
        Call oClassONE.SaveData()
    End Sub
    Friend Sub SetTrialPeriod2End(ByVal ProductKey As String, ByVal LicensedUniqueMachineId As String, ByVal ProductActivateStatus As Integer, ByVal ProductUserLicenseQty As Integer, ByVal IdProduct As String)
        oClassONE.TrialTimeout = 0
        oClassONE.ProductKey = ProductKey
        oClassONE.LicensedUniqueMachineId = LicensedUniqueMachineId
        oClassONE.ProductUserLicenseQty = ProductUserLicenseQty
        oClassONE.ProductActivateStatus = ProductActivateStatus
        oClassONE.IdProduct = IdProduct
        Call oClassONE.SaveData()
    End Sub

    Friend Sub SetTrialPeriod(ByVal TrialTimeout As Byte, _
                                ByVal ProductKey As String, _
                                ByVal LicensedUniqueMachineId As String, _
                                ByVal ProductActivateStatus As Integer, _
                                ByVal ProductUserLicenseQty As Integer, _
                                ByVal IdProduct As String)
        ' CType(Nothing, Date) is Date's default value; Status consults the stamps only while
        ' TrialTimeout is above 0.
        If TrialTimeout = 0 Then
            oClassONE.DateStampTrialEnd = CType(Nothing, Date)
            oClassONE.DateStampLastRun = CType(Nothing, Date)
        Else
            ' Example: a TrialTimeout of 30 makes the trial end 30 days from now, with the
            ' last-run stamp set to now.
            oClassONE.DateStampTrialEnd = DateAdd("d", TrialTimeout, Now)
            oClassONE.DateStampLastRun = Now
        End If
        oClassONE.ProductKey = ProductKey
        oClassONE.LicensedUniqueMachineId = LicensedUniqueMachineId
        oClassONE.ProductUserLicenseQty = ProductUserLicenseQty
        oClassONE.ProductActivateStatus = ProductActivateStatus
        oClassONE.IdProduct = IdProduct
        ' A nonzero value is what makes Status treat the record as a trial bound to the Trial
        ' machine ID.
        oClassONE.TrialTimeout = TrialTimeout
        Call oClassONE.SaveData()
    End Sub
    Friend Sub BlockLicenseStatus()
        ' Status tests for this value first, so a blocked record outranks every other state.
        oClassONE.ProductActivateStatus = BLOCK_CODE_LICENSE
        Call oClassONE.SaveData()
    End Sub

    Friend Function UpdateTrialPeriod(ByVal IntervalTime As Integer) As Boolean

        Dim NewDateLastRun As Date

        ' The stamp normally moves to now. When the clock is not later than the stamp, it is
        ' pushed forward by IntervalTime minutes instead, so it keeps growing: a stamp of 10:00, a
        ' clock reading 09:00 and an interval of 30 give 10:30. The stamp is saved before the
        ' check; if it is not past the trial end, the function falls through and returns False.
        NewDateLastRun = oClassONE.DateStampLastRun

        If Now > NewDateLastRun Then
            NewDateLastRun = Now
        Else
            NewDateLastRun = DateAdd(DateInterval.Minute, IntervalTime, NewDateLastRun)
        End If

        oClassONE.DateStampLastRun = NewDateLastRun

        Call oClassONE.SaveData()

        If NewDateLastRun > oClassONE.DateStampTrialEnd Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Blocked first, then no machine ID stored, then a machine ID of another machine (the Trial ID while
    ''' the trial runs, the License ID after it ended), then the trial, out of it once its end has
    ''' passed by the clock or by the last-run stamp; otherwise licensed.
    ''' </summary>
    Friend ReadOnly Property Status() As Main.StatusEnum
        Get
            If oClassONE.ProductActivateStatus = BLOCK_CODE_LICENSE Then Return Main.StatusEnum.isBlockedSE
            If oClassONE.LicensedUniqueMachineId = Nothing Then Return Main.StatusEnum.isNotInitializedSE
            If oClassONE.LicensedUniqueMachineId <> UniqueIdComputer(CUIDType(oClassONE.TrialTimeout > 0)) Then Return Main.StatusEnum.isChangedCuidSE
            If oClassONE.TrialTimeout > 0 Then
                ' Or evaluates both sides. The second side catches a clock set back behind the
                ' trial end while the last-run stamp, pushed forward by UpdateTrialPeriod, is
                ' already past it.
                If Now > oClassONE.DateStampTrialEnd Or oClassONE.DateStampLastRun > oClassONE.DateStampTrialEnd Then
                    Return Main.StatusEnum.isOutOfTrialSE
                End If
                Return Main.StatusEnum.isTrialModeSE
            End If
            Return Main.StatusEnum.isLicensedSE
        End Get
    End Property

    ''' <summary>
    ''' Asks the master server and stores its answer as the setters do; a blocked answer goes through
    ''' BlockLicenseStatus. A refusal comes back as the server's GeneralException.
    ''' </summary>
    Friend Sub StatusMaster(ByVal RequestMode As Main.StatusMasterEnum, ByVal TrialMode As Boolean)
        ' The machine ID is computed before connecting. Connect sits outside the Try, so
        ' Disconnect in Finally runs only once a connection was made.
        Dim oMasterServerConn As New ZalveDor.MasterServer.Conn.Main("XXX")
        Dim UniqueMachineId As String = UniqueIdComputer(CUIDType(TrialMode))

        Call oMasterServerConn.Connect()
        Try
            Select Case RequestMode
                Case Main.StatusMasterEnum.ProductActivateIdStatus
                    Call oMasterServerConn.CheckLicenseStatus(oClassONE.IdProduct, UniqueMachineId, TrialMode)
                Case Main.StatusMasterEnum.ProductActivateStatus
                    Call oMasterServerConn.RequestActivateStatus(Common.Id_ProductType, oClassONE.ProductKey, UniqueMachineId)
            End Select

            ' The reply is read by index: field 0 is the activation status in both modes, and
            ' field 1 is the licensed quantity only for the ID check. A status of 99 goes through
            ' BlockLicenseStatus, which saves on its own.
            If CInt(oMasterServerConn(0)) = BLOCK_CODE_LICENSE Then
                Call BlockLicenseStatus()
            Else
                oClassONE.ProductActivateStatus = CInt(oMasterServerConn(0))
                If RequestMode = Main.StatusMasterEnum.ProductActivateIdStatus Then
                    oClassONE.ProductUserLicenseQty = CInt(oMasterServerConn(1))
                End If
                Call oClassONE.SaveData()
            End If
        Finally
            Call oMasterServerConn.Disconnect()
        End Try
    End Sub

End Class

Friend Module Common
    ''' <summary>
    ''' The code Main uses when wrapping unexpected exceptions.
    ''' </summary>
    Public Const UNKNOW_ERROR_CODE As Integer = 9050
    ''' <summary>
    ''' Set by Main's constructor; being module-level, it is shared by every Main and License in the
    ''' process.
    ''' </summary>
    Private m_ProductNumber As Short
    ''' <summary>
    ''' Stored as ProductActivateStatus to mark a blocked license, and compared with the master
    ''' server's reply.
    ''' </summary>
    Public Const BLOCK_CODE_LICENSE As Integer = 99

    ''' <summary>
    ''' Same value as the base written as a literal in Main.GetOffsetByProductName.
    ''' </summary>
    Public Const BASE_OFFSET As Integer = 100

    ''' <summary>
    ''' The machine ID a trial is bound to, or the one a licence is.
    ''' </summary>
    Public Function CUIDType(ByVal TrialMode As Boolean) As MachineInfo.Main.GetUniqueIDTypeEnum
        If TrialMode Then Return MachineInfo.Main.GetUniqueIDTypeEnum.Trial
        Return MachineInfo.Main.GetUniqueIDTypeEnum.License
    End Function

    Private objMainResource As ResourceManager
    ''' <summary>
    ''' Created on first access and reused afterwards; reads the MyResources resources of the
    ''' executing assembly.
    ''' </summary>
    Public ReadOnly Property m_MainResource() As ResourceManager
        Get
            If objMainResource Is Nothing Then
                objMainResource = New ResourceManager("ZalveDor.License.MyResources", Assembly.GetExecutingAssembly())
            End If
            Return objMainResource
        End Get
    End Property

    ''' <summary>
    ''' Information and Warning show only the message with their own icon; Fatal also puts the error
    ''' number in front of it.
    ''' </summary>
    Public Sub HandleExcepcion(ByVal ex As ZalveDor.License.GeneralException)
        With ex
            Select Case .ExceptionType
                Case ZalveDor.License.GeneralException.GeneralExceptionTypeEnum.Information
                    Call MsgBox(.Message, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ZalveDor registración")
                Case ZalveDor.License.GeneralException.GeneralExceptionTypeEnum.Warning
                    Call MsgBox(.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ZalveDor registración")
                Case ZalveDor.License.GeneralException.GeneralExceptionTypeEnum.Fatal
                    Call MsgBox(.Number & " - " & .Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "ZalveDor registración")
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Looks up the text stored as "Error_" plus the number and fills the %Param1% and %Param2%
    ''' placeholders. Comparing a string with Nothing treats Nothing as empty, so an empty argument
    ''' is skipped too. Example: 2004 with "4", as CheckTextSize passes for a minimum length, puts 4
    ''' in place of %Param1%.
    ''' </summary>
    Public Function ParseErrorText(ByVal ErrorNumber As Integer, Optional ByVal Param1 As String = Nothing, Optional ByVal Param2 As String = Nothing) As String

        Dim strError As String

        strError = Common.m_MainResource.GetString("Error_" & CStr(ErrorNumber))

        If Param1 <> Nothing Then
            strError = Replace(strError, "%Param1%", Param1)
        End If
        If Param2 <> Nothing Then
            strError = Replace(strError, "%Param2%", Param2)
        End If

        Return strError
    End Function
    Friend Property Id_ProductType() As Short
        Get
            Return m_ProductNumber
        End Get
        Set(ByVal Value As Short)
            m_ProductNumber = Value
        End Set
    End Property
End Module

Public Class GeneralException
    Inherits System.Exception
    Private m_Number As Integer
    Private m_Message As String   'Local copy
    Private m_ExceptionType As GeneralExceptionTypeEnum

    Public Enum GeneralExceptionTypeEnum As Integer
        Information = 0
        Warning = 1
        Fatal = 2
    End Enum
    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property
    Public ReadOnly Property ExceptionType() As GeneralExceptionTypeEnum
        Get
            Return m_ExceptionType
        End Get

    End Property
    ''' <summary>
    ''' ExceptionType defaults to Information, which HandleExcepcion shows without the number.
    ''' </summary>
    Public Sub New(ByVal Number As Integer, ByVal Message As String, Optional ByVal ExceptionType As GeneralExceptionTypeEnum = GeneralExceptionTypeEnum.Information)
        m_Number = Number
        m_Message = Message
        m_ExceptionType = ExceptionType
    End Sub
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property


End Class
