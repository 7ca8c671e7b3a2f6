' Configures preset track pickup. Setup lists track presets from cPresetItemsDetail in combo 1
' under a "<NONE>" entry. Construction stores the chosen preset number in m_lPresetNo, and no
' flags are labelled.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cPresetTrackPickup
        Inherits cBaseFunctionFlags
        Public m_lPresetNo As Long

        Public Enum Flags
            NONE = 1
        End Enum

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)

            Dim objPresetItemsDetail As New cPresetItemsDetail
            ' The eTrackPresets type is passed so that the combo is filled with track presets.
            objPresetItemsDetail.InitCombo(cPresetItemsHead.eNumType.eTrackPresets, m_objCombo1, "<NONE>")

            Combo1Enabled("Preset Track No:")


            MyBase.InitSetupScreen(objrec)

        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
                ' Without a record, m_lPresetNo keeps its default of 0.
                Me.m_lPresetNo = Me.m_objRec.m_lDropDownVal1

            End If

        End Sub

    End Class

End Namespace
