' Holds sixteen flags for the KP redirect function, one per KP numbered 1 to 16, with no combos or
' numeric values. The setup screen gives each flag slot a "Disable KP n" label and enables the
' flag control before the base setup runs. GetFlag reads a stored state back by enum value.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cKPRedirect
        Inherits cBaseFunctionFlags

        ''' <summary>
        ''' Each member's value is both its KP number and its flag slot. So DisableKP07 = 7 labels
        ''' slot 7, and GetFlag(DisableKP07) reads m_arrFlag1(7).
        ''' </summary>
        Public Enum Flags
            DisableKP01 = 1
            DisableKP02 = 2
            DisableKP03 = 3
            DisableKP04 = 4
            DisableKP05 = 5
            DisableKP06 = 6
            DisableKP07 = 7
            DisableKP08 = 8
            DisableKP09 = 9
            DisableKP10 = 10
            DisableKP11 = 11
            DisableKP12 = 12
            DisableKP13 = 13
            DisableKP14 = 14
            DisableKP15 = 15
            DisableKP16 = 16
        End Enum

        ''' <summary>
        ''' This is the default property, so callers can write obj(Flags.DisableKP03). The enum
        ''' value goes straight into m_arrFlag1 as the index.
        ''' </summary>
        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.DisableKP01) = "Disable KP 1"
            m_objFlagsControl.FlagText(Flags.DisableKP02) = "Disable KP 2"
            m_objFlagsControl.FlagText(Flags.DisableKP03) = "Disable KP 3"
            m_objFlagsControl.FlagText(Flags.DisableKP04) = "Disable KP 4"
            m_objFlagsControl.FlagText(Flags.DisableKP05) = "Disable KP 5"
            m_objFlagsControl.FlagText(Flags.DisableKP06) = "Disable KP 6"
            m_objFlagsControl.FlagText(Flags.DisableKP07) = "Disable KP 7"
            m_objFlagsControl.FlagText(Flags.DisableKP08) = "Disable KP 8"
            m_objFlagsControl.FlagText(Flags.DisableKP09) = "Disable KP 9"
            m_objFlagsControl.FlagText(Flags.DisableKP10) = "Disable KP 10"
            m_objFlagsControl.FlagText(Flags.DisableKP11) = "Disable KP 11"
            m_objFlagsControl.FlagText(Flags.DisableKP12) = "Disable KP 12"
            m_objFlagsControl.FlagText(Flags.DisableKP13) = "Disable KP 13"
            m_objFlagsControl.FlagText(Flags.DisableKP14) = "Disable KP 14"
            m_objFlagsControl.FlagText(Flags.DisableKP15) = "Disable KP 15"
            m_objFlagsControl.FlagText(Flags.DisableKP16) = "Disable KP 16"
            Flags1Enabled(True)

            ' The base setup runs last, after all sixteen labels exist and the flag control is
            ' enabled.
            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
            End If
        End Sub
    End Class
End Namespace
