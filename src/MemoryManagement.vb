''' <summary>
''' Forces a full garbage collection and finalizer run, then on Windows NT platforms asks the OS to
''' trim this process's working set, ignoring any failure in either step.
''' </summary>
Public Class MemoryManagement

   Public Shared Sub FlushAllMemory()
      Dim hSelf As Process
      Try
         System.GC.Collect()
         System.GC.WaitForPendingFinalizers()
      Catch ex As Exception
      End Try

      hSelf = Process.GetCurrentProcess
      Try
         If System.Environment.OSVersion.Platform = PlatformID.Win32NT Then
            NativeMethods.SetProcessWorkingSetSize(hSelf.Handle, -1, -1)
         End If
      Catch ex As Exception
      End Try

      hSelf.Dispose()
      hSelf = Nothing

   End Sub


End Class
