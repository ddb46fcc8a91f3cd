' Exposes the licensing API a host program calls, once the constructor has fixed the product
' number. Each property or action opens the stored license record for that product, reads or
' changes it, and turns failures into LicenseException. The record's location comes from the
' product number kept in the shared Common module, so every instance works on the number set by
' the most recent constructor. The Show methods open modal dialogs titled with the product name,
' and the registration dialogs are handed this instance. StatusMaster queries the master server,
' while BlockLicenseStatus only marks the local record blocked.
Imports ZalveDor.MasterServer.Conn
Imports ZalveDor.MasterServer

Public Class Main

    Public Event ErrorUpdateTrialPeriod(ByVal Status As StatusEnum)
    Public Enum ActivationMediumTypeEnum As Integer
        InternetMediumTE = 0
        FloppyDiskTE = 1
    End Enum
    Public Enum StatusEnum As Byte 'is waiting for registration
        isTrialModeSE = 0 'Período de pruebas vigente
        isNotInitializedSE = 1 'WARNING: ingreso la clave inválida
        isOutOfTrialSE = 2
        isLicensedSE = 3
        isChangedCuidSE = 4 'Se cambió el identificador de la maquina.
        isWaitingAuthFloppyDiskSE = 5 'Permiso para la instalación a petición por disquete
        isBlockedSE = 6 'La licencia fue bloqueada por el fabricante
    End Enum
    Public Enum StatusMasterEnum As Byte
        ProductActivateIdStatus = 0
        ProductActivateStatus = 1
    End Enum
    ''' <summary>
    ''' LicenseQty values that limit where a product runs; the service lets 99 run anywhere.
    ''' </summary>
    Public Enum LicenseEnum As Integer
        isWinXPBasic = 1
        isTSAppCompat = 2
    End Enum
    Public Enum ProductIdEnum As Short
        isSolidAudit_TS = 2
    End Enum
    Private m_ProductName As String

    ''' <summary>
    ''' Each read builds a fresh License, which loads the record at GetOffsetByProductName, so the
    ''' value reflects storage at that moment and nothing is cached between calls. A
    ''' LicenseException passes through unchanged; any other failure becomes code 9050 carrying only
    ''' the original message, not the exception itself. The other properties and actions below
    ''' follow the same load-and-wrap pattern.
    ''' </summary>
    Public ReadOnly Property Status() As StatusEnum
        Get
            Try
                Dim oLicense As New License(GetOffsetByProductName)
                Return oLicense.Status
            Catch ex As LicenseException
                Throw
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default property: indexing an instance with a kind computes the machine ID of that kind
    ''' through MachineInfo. Unlike the other members, every failure here, whatever its type, is
    ''' wrapped as 9050.
    ''' </summary>
    Default Public ReadOnly Property UniqueIdComputer(ByVal CUIDType As MachineInfo.Main.GetUniqueIDTypeEnum) As String
        Get
            'generamos el HashCode para identificar el computador 
            'unicamente
            Try
                Dim objMInfo As New MachineInfo.Main("XXX")
                Return objMInfo.GetUniqueID(CUIDType)
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property



    ''' <summary>
    ''' Returns the name given to the constructor, possibly Nothing; the dialogs opened below use it
    ''' as their title.
    ''' </summary>
    Public ReadOnly Property ProductByName() As String
        Get
            Return m_ProductName
        End Get

    End Property
    Public ReadOnly Property Name() As String
        Get
            Try
                Dim oLicense As New License(GetOffsetByProductName)
                Return oLicense.Name
            Catch ex As LicenseException
                Throw
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property
    Public ReadOnly Property Company() As String
        Get
            Try
                Dim oLicense As New License(GetOffsetByProductName)
                Return oLicense.Company
            Catch ex As LicenseException
                Throw
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property
    
    ''' <summary>
    ''' Returns the quantity last stored by UpdateLicenseQty, by the trial setters or by a
    ''' StatusMaster ID check.
    ''' </summary>
    Public ReadOnly Property LicenseQty() As Integer
        Get
            Try
                Dim oLicense As New License(GetOffsetByProductName)
                Return oLicense.LicenceQty
            Catch ex As LicenseException
                Throw
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property
    Public ReadOnly Property ProductId() As String
        Get
            Try
                Dim oLicense As New License(GetOffsetByProductName)
                Return oLicense.IdProduct
            Catch ex As LicenseException
                Throw
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property
    Public ReadOnly Property TrialDaysLeft() As Integer
        Get
            Try
                Dim oLicense As New License(GetOffsetByProductName)
                Return oLicense.TrialDaysLeft
            Catch ex As LicenseException
                Throw
            Catch ex As Exception
                Throw New LicenseException(9050, ex.Message)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' The activation code must equal the fixed constant once trimmed, or construction throws; a
    ''' Nothing code fails inside Trim with a NullReferenceException rather than a LicenseException.
    ''' The product number goes into module-level state shared by all instances, not into this
    ''' object.
    ''' </summary>
    Public Sub New(ByVal ProductNumber As Short, ByVal ActivateCode As String, Optional ByVal ProductName As String = Nothing)
        'Las API's PUBLICAS no invocan a ninguna funcion que requiera conexión a internet el 
        'activateCode = XXX para trabajar con las actuales Apis publicas

        Const ALLOWED_CODE As String = "XXX"
        If ActivateCode.Trim <> ALLOWED_CODE Then
            Throw New LicenseException(9050, "License is invalid!")
        End If

        Common.Id_ProductType = ProductNumber
        m_ProductName = ProductName
    End Sub
    ''' <summary>
    ''' Overwrites the stored quantity and saves it at once.
    ''' </summary>
    Public Sub UpdateLicenseQty(ByVal ProductUserLicenseQty As Integer)
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            Call oLicense.UpdateLicenseQty(ProductUserLicenseQty)
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the mode picker and goes on only after an OK close: to the trial form if the trial
    ''' option is checked, otherwise to the license form with TrialActivated passed along. Any
    ''' exception, including a LicenseException raised inside those forms, surfaces as code 9050.
    ''' </summary>
    Public Sub StartLicensing(Optional ByVal TrialOptionEnabled As Boolean = True, Optional ByVal TrialActivated As Boolean = False)
        Try
            Dim ofrm As New SelectLicenseMode
            With ofrm
                .Op_LicenseType_Trial.Enabled = TrialOptionEnabled
                .Text = Me.ProductByName
                .ShowDialog()
                If .DialogResult = DialogResult.OK Then
                    If .Op_LicenseType_Trial.Checked Then
                        RegistrationActivateTrial_Show()
                    Else
                        RegistrationActivate_Show(TrialActivated)
                    End If
                End If
            End With

        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the dialog modally and returns its Okey flag after it closes; Blocked_Show and
    ''' CUIDChanged_Show work the same way.
    ''' </summary>
    Public Function OutOfTrial_Show() As Boolean
        Dim oFrm As ZalveDor.License.OutOfTrial
        Try
            oFrm = New ZalveDor.License.OutOfTrial
            oFrm.Text = Me.ProductByName
            oFrm.ShowDialog()
            Return oFrm.Okey
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Function

    Public Function Blocked_Show() As Boolean
        Dim oFrm As ZalveDor.License.Blocked
        Try
            oFrm = New ZalveDor.License.Blocked
            oFrm.Text = Me.ProductByName
            oFrm.ShowDialog()
            Return oFrm.Okey
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Function

    Public Function CUIDChanged_Show() As Boolean
        Dim oFrm As ZalveDor.License.CUIDChanged
        Try
            oFrm = New ZalveDor.License.CUIDChanged
            oFrm.Text = Me.ProductByName
            oFrm.ShowDialog()
            Return oFrm.Okey
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Trial-mode registration form; it receives this instance as its License.
    ''' </summary>
    Public Sub RegistrationActivateTrial_Show()
        Dim oFrm As ZalveDor.License.RegistrationActivate
        Try
            oFrm = New ZalveDor.License.RegistrationActivate
            oFrm.FormMode = RegistrationActivate.FormModeEnum.TrialMode
            oFrm.License = Me
            oFrm.Text = Me.ProductByName
            oFrm.ShowDialog()
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same form in license mode, which additionally receives TrialActivated.
    ''' </summary>
    Public Sub RegistrationActivate_Show(Optional ByVal TrialActivated As Boolean = False)
        Dim oFrm As ZalveDor.License.RegistrationActivate
        Try
            oFrm = New ZalveDor.License.RegistrationActivate
            oFrm.FormMode = RegistrationActivate.FormModeEnum.LicenseMode
            oFrm.License = Me
            oFrm.Text = Me.ProductByName
            oFrm.TrialActivated = TrialActivated
            oFrm.ShowDialog()
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' RequestMode picks the server query. TrialMode selects which machine ID is sent, and for the
    ''' ID check it is also forwarded to the server.
    ''' </summary>
    Public Sub StatusMaster(ByVal RequestMode As StatusMasterEnum, Optional ByVal TrialMode As Boolean = False)
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            oLicense.StatusMaster(RequestMode, TrialMode)
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when loading or saving fails; True means the blocked code
    ''' was written.
    ''' </summary>
    Public Function BlockLicenseStatus() As Boolean
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            oLicense.BlockLicenseStatus()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each product number gets a 500-unit slot starting at 100: product 1 gives 100, product 2
    ''' gives 600, product 3 gives 1100. A product number of 0 would give -400.
    ''' </summary>
    Friend ReadOnly Property GetOffsetByProductName() As Long
        Get
            Return 100 + (Common.Id_ProductType - 1) * 500
        End Get
    End Property
    ''' <summary>
    ''' The Friend setters below are reachable only inside this assembly; each one loads, changes
    ''' and saves the record in a single call.
    ''' </summary>
    Friend Sub SetUserInfo(ByVal UserRegistered As String, ByVal Company As String)
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            Call oLicense.SetUserInfo(UserRegistered, Company)
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Ends the trial by setting TrialTimeout to 0, so Status from then on compares against the
    ''' License machine ID and reports licensed when it matches; the date stamps keep their old
    ''' values.
    ''' </summary>
    Friend Sub SetTrialPeriod2End(ByVal ProductKey As String, _
                                  ByVal LicensedUniqueMachineId As String, _
                                  ByVal ProductActivateStatus As Integer, _
                                  ByVal ProductUserLicenseQty As Integer, _
                                  ByVal IdProduct As String)
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            Call oLicense.SetTrialPeriod2End(ProductKey, LicensedUniqueMachineId, ProductActivateStatus, ProductUserLicenseQty, IdProduct)
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' TrialTimeout is a day count of at most 255; zero clears both date stamps and makes the
    ''' record a non-trial one.
    ''' </summary>
    Friend Sub SetTrialPeriod(ByVal TrialTimeout As Byte, _
                             ByVal ProductKey As String, _
                             ByVal LicensedUniqueMachineId As String, _
                             ByVal ProductActivateStatus As Integer, _
                             ByVal ProductUserLicenseQty As Integer, _
                             ByVal IdProduct As String)
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            Call oLicense.SetTrialPeriod(TrialTimeout, ProductKey, LicensedUniqueMachineId, ProductActivateStatus, ProductUserLicenseQty, IdProduct)
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' IntervalTime is in minutes; True means the trial end has been passed. See
    ''' License.UpdateTrialPeriod for how a clock that was set back is handled.
    ''' </summary>
    Public Function UpdateTrialPeriod(ByVal IntervalTime As Integer) As Boolean
        Try
            Dim oLicense As New License(GetOffsetByProductName)
            Return oLicense.UpdateTrialPeriod(IntervalTime)
        Catch ex As LicenseException
            Throw
        Catch ex As Exception
            Throw New LicenseException(9050, ex.Message)
        End Try
    End Function
End Class
