''' <summary>
''' Copies each field of a Date into a Win32 SYSTEMTIME structure, logs the caller name and the new
''' hour, minute and second through cLog, then calls the Kernel32 SetLocalTime function to change
''' the machine's local clock. SetDeviceTime returns what SetLocalTime reports, or False if the call
''' throws. The structure fields must stay in this order because SetLocalTime reads them by position
''' as eight 16-bit values.
''' </summary>
Public Class DeviceDateTime
    Private Structure SYSTEMTIME
        Dim year As Short
        Dim month As Short
        Dim dayOfWeek As Short
        Dim day As Short
        Dim hour As Short
        Dim minute As Short
        Dim second As Short
        Dim milliseconds As Short
    End Structure

    Private Declare Function SetLocalTime Lib _
      "Kernel32.dll" (ByRef time As SYSTEMTIME) As Boolean

    ' *********************************
    'Sub SetDeviceTime 
    '
    'Purpose:
    '    set device time
    '
    '
    'Inputs:
    '
    '    p_NewDate = new date to set
    '
    'Return values:
    '     Boolean
    ' *********************************
    Public Function SetDeviceTime(ByVal szAppPath As String, ByVal p_NewDate As Date, ByVal szFromFunc As String) As Boolean
        Dim bRes As Boolean = True

        Dim st As SYSTEMTIME
        st.year = CShort(p_NewDate.Year)
        st.month = CShort(p_NewDate.Month)
        st.dayOfWeek = CShort(p_NewDate.DayOfWeek)
        st.day = CShort(p_NewDate.Day)
        st.hour = CShort(p_NewDate.Hour)
        st.minute = CShort(p_NewDate.Minute)
        st.second = CShort(p_NewDate.Second)
        st.milliseconds = CShort(p_NewDate.Millisecond)
        cLog.Log(szAppPath, cLog.eLogType.eTimeServer, "SetDeviceTime Call From Func: " & szFromFunc & " H: " & st.hour & " M: " & st.minute & " S: " & st.second)
        Try
            bRes = SetLocalTime(st)
        Catch ex As Exception
            bRes = False
        End Try

        Return bRes
    End Function
End Class
