' Configures the send-to-KPS function: one flag for a KP preview and a track-type combo whose
' leading entry is "ALL". The constructor converts the stored first drop-down value into
' m_eTrackType.
Namespace FunctionFlags


    Public Class cSendToKPS
        Inherits cBaseFunctionFlags

        'Send To KPS Flags
        Public Enum Flags
            ShowKPPreview = 1
        End Enum

        Public m_eTrackType As cTransaction.eTrackType

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.ShowKPPreview) = "Show KP Preview"
            Flags1Enabled(True)

            ' A shared method on cTransaction fills the combo, so no instance is created for it.
            cTransaction.InitTrackTypeCombo(m_objCombo1, "ALL")
            Combo1Enabled("Track Type:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' The stored number becomes the track-type enum directly, with no check that it
                ' names a member.
                m_eTrackType = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class


End Namespace
