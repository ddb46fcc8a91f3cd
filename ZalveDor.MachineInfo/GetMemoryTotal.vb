''' <summary>
''' Reports installed physical memory in megabytes. TotalRAM sets the length field to the
''' structure's marshaled size, lets GlobalMemoryStatusEx fill the structure, and divides total
''' physical bytes by 1024 twice, rounding to Integer; for example, 8,589,934,592 bytes gives 8192.
''' </summary>
Module GetMemoryTotal
    Private Structure _MEMORYSTATUS
        Dim theLength As Integer
        Dim theLoad As Integer
        Dim theTotalPhysicalMemory As Long
        Dim theAvailablePhysicalMemory As Long
        Dim theTotalPageFileMemory As Long
        Dim theAvailablePageFileMemory As Long
        Dim theTotalVirtualMemory As Long
        Dim theAvailableVirtualMemory As Long
        Dim theAvailableExtendedVirtualMemory As Long
    End Structure

	' The Ex form counts in 64 bits, so memory above 2 GB is reported in full.
	Private Declare Unicode Sub GlobalMemoryStatus Lib "Kernel32" Alias "GlobalMemoryStatusEx" (ByRef theMemoryStatus As _MEMORYSTATUS)

    Public Function TotalRAM() As Integer
		' Leer memoria fisica instalada
        Dim memstat As New _MEMORYSTATUS
        memstat.theLength = Runtime.InteropServices.Marshal.SizeOf(memstat)
        GlobalMemoryStatus(memstat)
        Return CType(memstat.theTotalPhysicalMemory / 1024 / 1024, Integer)
    End Function
End Module
