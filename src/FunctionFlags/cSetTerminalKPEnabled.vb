' Configures a function with sixteen enable flags, one per KP from 1 to 16, and no other settings.
' Setup labels them in a loop and enables the flag control. GetFlag returns each stored state by
' enum value.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cSetTerminalKPEnabled
        Inherits cBaseFunctionFlags

        Public Enum Flags
            Enable01 = 1
            Enable02 = 2
            Enable03 = 3
            Enable04 = 4
            Enable05 = 5
            Enable06 = 6
            Enable07 = 7
            Enable08 = 8
            Enable09 = 9
            Enable10 = 10
            Enable11 = 11
            Enable12 = 12
            Enable13 = 13
            Enable14 = 14
            Enable15 = 15
            Enable16 = 16
        End Enum

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objFlagsControl.ClearFlagDescriptions()
            Dim iCount As Integer
            ' The loop counter is both the slot number and the label suffix. So iCount = 5 labels
            ' slot 5 "Enable KP 5", which matches Flags.Enable05 = 5.
            For iCount = 1 To 16
                m_objFlagsControl.FlagText(iCount) = "Enable KP " & iCount
            Next
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
            End If
        End Sub
    End Class
End Namespace
