' Configures storing to a fixed table or tab. Combo 1 offers a track type, and the constructor
' reads it into m_eTrackType, falling back to eNone if the conversion fails.
Namespace FunctionFlags
Public Class cStoreToFixedTableTab
    Inherits cBaseFunctionFlags

    Enum Flags
        NONE = 1
    End Enum

    Public m_eTrackType As cTransaction.eTrackType

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objCombo1.Items.Clear()
        Me.m_objCombo1.AddCol(1, 500)
        ' The data values are 0, 2 and 3; 1 is not offered.
        Me.m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("None", 0))
        Me.m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Table", 2))
        Me.m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Tab", 3))

        Me.Combo1Enabled("Track Type:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)


        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Try
                Me.m_eTrackType = Me.m_objRec.m_lDropDownVal1
            Catch objException As Exception
                ' Reached only when the conversion throws; with no record the field keeps its zero
                ' value instead.
                Me.m_eTrackType = cTransaction.eTrackType.eNone
            End Try
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cStoreToFixedTableTab.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
