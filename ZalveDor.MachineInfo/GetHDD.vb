Option Strict On

Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports System.Collections.CollectionBase
Imports System.IO
Imports System.Text
Imports System.Timers

Module GetHDD

    'Provee acceso al API GetVolumeInformationA para recuperar la
    '    etiqueta de volumen, el numero de serie, la longitud maxima de los nombres,
    '    y las llags del sistema de archivos de una unidad de disco.
    Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, _
        ByVal lpVolumeNameBuffer As StringBuilder, _
        ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, _
        ByRef lpMaximumComponentLength As Integer, _
        ByRef lpFileSystemFlags As Integer, _
        ByVal lpFileSystemNameBuffer As StringBuilder, _
        ByVal nFileSystemNameSize As Integer) As Integer

    Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer

    ''' <summary>
    ''' Returns the volume serial of the first drive, in GetLogicalDrives order, that GetDriveType
    ''' reports as fixed (3). Returns Nothing when there is no fixed drive.
    ''' </summary>
    Public Function GetSerial() As String
        Dim sTmp As String
        Dim sDriveArray() As String
        Dim nDrives As Integer
        Dim nRtn As Integer
        Dim sBuffer1 As New StringBuilder(256)
        Dim sBuffer2 As New StringBuilder(256)
        Dim nVSerNbr As Integer
        Dim nMCL As Integer
        Dim nJnk1 As Integer
        Dim nDrvType As Integer

        'Tomar las unidades instaladas
        sDriveArray = Directory.GetLogicalDrives()

        'Recorrer la matriz de unidades
        For nDrives = 0 To sDriveArray.Length - 1

            'recuperar sólo la unidad de disco primaria
            sTmp = sDriveArray(nDrives)

            'tomar el tipo de unidad de disco
            nDrvType = GetDriveType(sTmp)
            Select Case nDrvType
                Case 3 'unidad de disco duro
                    ' Only the serial is used; the label, maximum name length, flags and file
                    ' system name are discarded. The buffers hold 256 characters and 255 is passed
                    ' as their size.
                    nRtn = GetVolumeInformation(sTmp, sBuffer1, 255, nVSerNbr, nMCL, nJnk1, sBuffer2, 255)

                    If nRtn = 0 Then
                        ' A failed read raises an error instead of returning a serial of zero.
                        Err.Raise(999, "GetSerial", "GetVolumeInformation() Fail!", _
                                  Nothing, Nothing)
                    End If
                    ' CStr of a signed Integer: serials with the top bit set come out negative,
                    ' e.g. FFFFFFFF gives "-1".
                    GetSerial = CStr(nVSerNbr)
                    ' Stops at the first fixed drive, so later drives never affect the ID.
                    Exit For
            End Select
        Next nDrives
    End Function

End Module
