Module GetMemoryTotal
    Private Structure _MEMORYSTATUS
        Dim theLength As Integer
        Dim theLoad As Integer
        Dim theTotalPhysicalMemory As Integer
        Dim theAvailablePhysicalMemory As Integer
        Dim theTotalPageFileMemory As Integer
        Dim theAvailablePageFileMemory As Integer
        Dim theTotalVirtualMemory As Integer
        Dim theAvailableVirtualMemory As Integer
    End Structure

	Private Declare Unicode Sub GlobalMemoryStatus Lib "Kernel32" (ByRef theMemoryStatus As _MEMORYSTATUS)

    Public Function TotalRAM() As Integer
		' Leer memoria fisica instalada
        Dim memstat As New _MEMORYSTATUS
        GlobalMemoryStatus(memstat)
        ' Converts bytes to megabytes. The / gives a Double that CType rounds to the nearest whole
        ' number, e.g. 536870912 bytes gives 512.
        Return CType(memstat.theTotalPhysicalMemory / 1024 / 1024, Integer)
    End Function
End Module
