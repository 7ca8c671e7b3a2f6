' Holds sixteen flags for the KV redirect function, one per KV numbered 1 to 16, with no combos or
' values. Setup labels each slot "Disable KV n", enables the flag control and then hands over to
' the base setup. GetFlag returns the stored state for a given member.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cKVRedirect
        Inherits cBaseFunctionFlags

        ''' <summary>
        ''' Member values run from 1 to 16 with no gaps, matching the flag slots. DisableKV12 = 12
        ''' is slot 12 both when it is labelled and when it is read.
        ''' </summary>
        Public Enum Flags
            DisableKV01 = 1
            DisableKV02 = 2
            DisableKV03 = 3
            DisableKV04 = 4
            DisableKV05 = 5
            DisableKV06 = 6
            DisableKV07 = 7
            DisableKV08 = 8
            DisableKV09 = 9
            DisableKV10 = 10
            DisableKV11 = 11
            DisableKV12 = 12
            DisableKV13 = 13
            DisableKV14 = 14
            DisableKV15 = 15
            DisableKV16 = 16
        End Enum

        ''' <summary>
        ''' Indexes m_arrFlag1 directly by the enum value. For example, obj(Flags.DisableKV16)
        ''' returns element 16.
        ''' </summary>
        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' Existing descriptions are cleared before the sixteen labels below are written.
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.DisableKV01) = "Disable KV 1"
            m_objFlagsControl.FlagText(Flags.DisableKV02) = "Disable KV 2"
            m_objFlagsControl.FlagText(Flags.DisableKV03) = "Disable KV 3"
            m_objFlagsControl.FlagText(Flags.DisableKV04) = "Disable KV 4"
            m_objFlagsControl.FlagText(Flags.DisableKV05) = "Disable KV 5"
            m_objFlagsControl.FlagText(Flags.DisableKV06) = "Disable KV 6"
            m_objFlagsControl.FlagText(Flags.DisableKV07) = "Disable KV 7"
            m_objFlagsControl.FlagText(Flags.DisableKV08) = "Disable KV 8"
            m_objFlagsControl.FlagText(Flags.DisableKV09) = "Disable KV 9"
            m_objFlagsControl.FlagText(Flags.DisableKV10) = "Disable KV 10"
            m_objFlagsControl.FlagText(Flags.DisableKV11) = "Disable KV 11"
            m_objFlagsControl.FlagText(Flags.DisableKV12) = "Disable KV 12"
            m_objFlagsControl.FlagText(Flags.DisableKV13) = "Disable KV 13"
            m_objFlagsControl.FlagText(Flags.DisableKV14) = "Disable KV 14"
            m_objFlagsControl.FlagText(Flags.DisableKV15) = "Disable KV 15"
            m_objFlagsControl.FlagText(Flags.DisableKV16) = "Disable KV 16"
            Flags1Enabled(True)

            ' Called after labelling and enabling, so the base setup works with the finished flag
            ' control.
            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
            End If
        End Sub
    End Class
End Namespace
