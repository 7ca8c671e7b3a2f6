' Refreshes the stored card employee list. GetCardEmployee reads the current records, passes them
' to the HO request routine and writes the list back, while ImportCardEmployee reads through the
' import reader and writes back without contacting HO. Both hold the CARDEMPLOYEE lock only around
' each database read or write, and return True only when every step succeeds.
Imports System.Net
Imports System.Web

Module basCardEmployeeData

    ''' <summary>
    ''' Passed to every lock and unlock call in this module, so each lockObject pairs with the
    ''' unlockObject that follows it.
    ''' </summary>
    Public gCardEmployeeThreadRef As Int32 = 0

    Public Function GetCardEmployee() As Boolean
        Dim clsCESel As cCardEmployeeSelection
        Dim arrCardEmployees As ArrayList
        Dim lCESResult As Int32
        Dim HOHttpOk As Boolean
        Dim bResult As Boolean

        GetCardEmployee = False

        ' Get the current card employees
        clsCESel = Nothing
        ' The lock is released right after the read and taken again for the write, so other
        ' threads may change the data while HO is being contacted.
        Call gObjectLocker.lockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        bResult = cardEmployeeDBRead(arrCardEmployees, clsCESel)

        Call gObjectLocker.unlockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        If bResult = False Then
            WriteToSystemEventLog("GetCardEmployee - Failed to read card employee data from DB")
            Exit Function
        End If

        ' Update these card employees via HO interface
        ServicePointManager.Expect100Continue = False
        ' A non-zero result is not always fatal: when HOHttpOk is True, the error code is logged
        ' and the list is still written back.
        lCESResult = S01002ReqCardEmployeeDataFromHO(arrCardEmployees, HOHttpOk)

        If lCESResult <> 0 Then
            If HOHttpOk Then
                WriteToSystemEventLog("GetCardEmployee - failed to contact HO over HTTP, instead we used the back-up server - Error (" & lCESResult & ") - " & GetS01002ResultString(lCESResult))
            Else
                ' Only a non-zero result with HOHttpOk False stops before the write, leaving
                ' stored data unchanged.
                WriteToEposErrorLog("GetCardEmployee",
                                    "Connection failure",
                                    "Failed to contact HO over HTTP")
                Exit Function
            End If
        End If

        ' Resave the card employee to the internal database and the SPT database
        Call gObjectLocker.lockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        ' A failed write returns False without logging here.
        bResult = cardEmployeeDBWrite(arrCardEmployees, BulkCopyMode.CLEARING_INSERT)

        Call gObjectLocker.unlockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        If bResult = False Then
            Exit Function
        End If

        GetCardEmployee = True

    End Function
    ' 20100315
    Public Function ImportCardEmployee() As Boolean
        Dim clsCESel As cCardEmployeeSelection
        Dim arrCardEmployees As ArrayList
        Dim bResult As Boolean

        ImportCardEmployee = False

        ' Get the current card employees
        clsCESel = Nothing

        Call gObjectLocker.lockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        ' Same lock, write and result rules as GetCardEmployee, without the HO exchange.
        bResult = ImportCardEmployeeDBRead(arrCardEmployees, clsCESel)

        Call gObjectLocker.unlockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        If bResult = False Then
            WriteToSystemEventLog("GetCardEmployee - Failed to read card employee data from DB")
            Exit Function
        End If

        Call gObjectLocker.lockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        bResult = cardEmployeeDBWrite(arrCardEmployees, BulkCopyMode.CLEARING_INSERT)

        Call gObjectLocker.unlockObject(enLockable.CARDEMPLOYEE, gCardEmployeeThreadRef)

        If bResult = False Then
            Exit Function
        End If

        ImportCardEmployee = True

    End Function
    ' END 20100315
End Module
