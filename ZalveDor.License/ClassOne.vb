Imports System.IO

''' <summary>
''' The licence store: one binary file for every ZalveDor product in the machine-wide application
''' data folder, each product's record at its own offset (see Main.GetOffsetByProductName). A
''' missing file or record loads as empty values.
''' </summary>
Friend Class ClassOne

#Region " Declaration "
    ''' <summary>
    ''' Each product's slot is exactly 500 bytes from its offset: one marker byte, then the
    ''' serialized fields, so those fields may take at most 499 bytes.
    ''' </summary>
    Private Const RECORD_SIZE As Integer = 500
    ''' <summary>
    ''' LoadData treats any other first byte, including zeros left by padding, as no record, so the
    ''' fields keep their defaults.
    ''' </summary>
    Private Const RECORD_PRESENT As Byte = 1

    ''' <summary>
    ''' Byte position of this product's slot in the shared file, fixed at construction.
    ''' </summary>
    Private m_FileOffset As Long

    Public UserRegistered As String = ""
    Public Company As String = ""
    Public ProductUserLicenseQty As Integer
    Public IdProduct As String = ""
    Public ProductKey As String = ""
    Public LicensedUniqueMachineId As String = ""
    Public ProductActivateStatus As Integer
    Public TrialTimeout As Byte
    Public DateStampTrialEnd As Date
    Public DateStampLastRun As Date
#End Region

    Friend Shared ReadOnly Property FileName() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZalveDor", "License.dat")
        End Get
    End Property

    Public Sub New(ByVal FileOffset As Long)
        m_FileOffset = FileOffset
    End Sub

    Public Sub LoadData()
        If Not File.Exists(FileName) Then Exit Sub
        Dim Record(RECORD_SIZE - 1) As Byte
        Using oFile As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' A file too short to hold the whole slot counts as no record.
            If oFile.Length < m_FileOffset + RECORD_SIZE Then Exit Sub
            oFile.Position = m_FileOffset
            oFile.Read(Record, 0, RECORD_SIZE)
        End Using
        If Record(0) <> RECORD_PRESENT Then Exit Sub
        ' Reads skip the marker byte and must follow SaveData's write order exactly; reordering
        ' one side without the other misreads every later field.
        Using oReader As New BinaryReader(New MemoryStream(Record, 1, RECORD_SIZE - 1))
            UserRegistered = oReader.ReadString()
            Company = oReader.ReadString()
            ProductUserLicenseQty = oReader.ReadInt32()
            IdProduct = oReader.ReadString()
            ProductKey = oReader.ReadString()
            LicensedUniqueMachineId = oReader.ReadString()
            ProductActivateStatus = oReader.ReadInt32()
            TrialTimeout = oReader.ReadByte()
            ' ToBinary and FromBinary round-trip the Kind along with the ticks.
            DateStampTrialEnd = Date.FromBinary(oReader.ReadInt64())
            DateStampLastRun = Date.FromBinary(oReader.ReadInt64())
        End Using
    End Sub

    Public Sub SaveData()
        Dim oRecord As New MemoryStream
        Using oWriter As New BinaryWriter(oRecord)
            oWriter.Write(RECORD_PRESENT)
            ' A Nothing string is written as empty, because BinaryWriter.Write throws on a null
            ' string.
            oWriter.Write(If(UserRegistered, ""))
            oWriter.Write(If(Company, ""))
            oWriter.Write(ProductUserLicenseQty)
            oWriter.Write(If(IdProduct, ""))
            oWriter.Write(If(ProductKey, ""))
            oWriter.Write(If(LicensedUniqueMachineId, ""))
            oWriter.Write(ProductActivateStatus)
            oWriter.Write(TrialTimeout)
            oWriter.Write(DateStampTrialEnd.ToBinary())
            oWriter.Write(DateStampLastRun.ToBinary())
        End Using
        Dim Record() As Byte = oRecord.ToArray()
        ' Long names or keys fail here, before the file is opened, so the stored record stays
        ' intact.
        If Record.Length > RECORD_SIZE Then
            Throw New LicenseException(UNKNOW_ERROR_CODE, "The licence data doesn't fit its record.")
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(FileName))
        Using oFile As New FileStream(FileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            ' Zero padding up to the offset places the record in its slot, and any other product
            ' slots in that gap read as absent.
            If oFile.Length < m_FileOffset Then oFile.SetLength(m_FileOffset)
            oFile.Position = m_FileOffset
            oFile.Write(Record, 0, Record.Length)
            ' Padding to the slot's end keeps LoadData's length check passing, e.g. offset 100
            ' with a 120-byte record still leaves the file 600 bytes long.
            If oFile.Length < m_FileOffset + RECORD_SIZE Then oFile.SetLength(m_FileOffset + RECORD_SIZE)
        End Using
    End Sub

End Class
