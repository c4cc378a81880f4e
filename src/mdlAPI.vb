''' <summary>
''' Wraps kernel32 memory calls and offers routines that force a full garbage collection, wait for
''' finalizers, then ask Windows to trim the working set of this process and, in the second variant,
''' of other processes found by name. Callers just call FlushMemory or FlushMemory2, and no state is
''' kept between calls.
''' </summary>
Module mdlAPI


#Region "API работа со всей памятью"
    ''' <summary>
    ''' Passing -1 for both sizes asks Windows to remove as many pages as it can from the target
    ''' process's working set.
    ''' </summary>
    Public Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, ByVal minimumWorkingSetSize As IntPtr, ByVal maximumWorkingSetSize As IntPtr) As Integer
#End Region

#Region "Memory pressure"
    Private Declare Function VirtualFreeEx Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal lpAddress As IntPtr, ByVal dwSize As Integer, ByVal dwFreeType As AllocationType) As Boolean

    Public Declare Function VirtualAlloc Lib "kernel32.dll" (ByVal lpAddress As IntPtr, ByVal dwSize As UIntPtr, ByVal flAllocationType As AllocationType, ByVal flProtect As MemoryProtection) As IntPtr

    Public Declare Function VirtualFree Lib "kernel32.dll" (ByVal lpAddress As IntPtr, ByVal dwSize As UInteger, ByVal dwFreeType As FreeType) As Boolean

    ''' <summary>
    ''' Values match the Win32 MEM_* flags and are combined with Or, as Flush does with COMMIT and
    ''' RESERVE.
    ''' </summary>
    Public Enum AllocationType As UInteger
        COMMIT = &H1000
        RESERVE = &H2000
        RESET = &H80000
        TOP_DOWN = &H100000
        WRITE_WATCH = &H200000
        PHYSICAL = &H400000
        LARGE_PAGES = &H20000000
    End Enum

    Public Enum MemoryProtection As UInteger
        NOACCESS = &H1
        [READONLY] = &H2
        READWRITE = &H4
        WRITECOPY = &H8
        EXECUTE = &H10
        EXECUTE_READ = &H20
        EXECUTE_READWRITE = &H40
        EXECUTE_WRITECOPY = &H80
        GUARD_Modifierflag = &H100
        NOCACHE_Modifierflag = &H200
        WRITECOMBINE_Modifierflag = &H400
    End Enum

    Public Enum FreeType As UInteger
        MEM_DECOMMIT = &H4000
        MEM_RELEASE = &H8000
    End Enum


    Private Sub Flush()
        ' Reserves and commits 10 * 1024 * 1024 = 10,485,760 bytes in one call.
        Dim p As IntPtr = VirtualAlloc(IntPtr.Zero, CType(10UL * 1024UL * 1024UL, UIntPtr), AllocationType.COMMIT Or AllocationType.RESERVE, MemoryProtection.EXECUTE_READWRITE)
        ' With MEM_RELEASE the size must be 0, and the whole region reserved at p is freed.
        VirtualFree(p, 0, FreeType.MEM_RELEASE)
    End Sub


    Public Sub FlushMemory()
        Dim mem As Long = GC.GetTotalMemory(False)
        Call GC.Collect()
        ' Finalizers run only after Collect, so waiting here lets what they release be reclaimed
        ' before the trim.
        Call GC.WaitForPendingFinalizers()

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            'only works in Windows
            Call SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess.Handle, -1, -1)
        End If


    End Sub

    Public Sub FlushMemory2()
        Try
            Call GC.Collect()
            Call GC.WaitForPendingFinalizers()

            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                'only works in Windows
                Call SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1)
                ' Each process with this name gets the same trim; reading Handle can throw, for
                ' example without access, and the outer Catch then ends the loop silently.
                For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName("FactNaznLMSZ")
                    Call SetProcessWorkingSetSize(p.Handle, -1, -1)
                    p.Dispose()
                Next
            End If

        Catch ex As Exception

        End Try

    End Sub
#End Region

End Module
