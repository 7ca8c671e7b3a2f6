' Holds the settings for a track list key. Combo 1 picks a track type from
' cTransaction.eTrackType, which is saved in DropDownVal1 and read back into m_eTrackType by the
' constructor, and two flags control opening and owner filtering. InitSetupScreen fills the combo,
' labels the flags, then runs the base setup.
Namespace FunctionFlags
Public Class cViewTracks
    Inherits cBaseFunctionFlags


    Public Enum Flags
        AllowOpen = 1
        OnlyShowMyOwnedTracks = 2
    End Enum

    Public m_eTrackType As cTransaction.eTrackType

    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Dim objCombo As CustomControl.ComboBoxExItem

        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)

        objCombo = New CustomControl.ComboBoxExItem
        ' The eNone track type is the entry captioned ALL.
        objCombo.ItemData = cTransaction.eTrackType.eNone
        objCombo.Text(1) = "ALL"
        m_objCombo1.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = cTransaction.eTrackType.eClerk
        objCombo.Text(1) = "Clerks"
        m_objCombo1.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = cTransaction.eTrackType.eTab
        objCombo.Text(1) = "Tabs"
        m_objCombo1.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = cTransaction.eTrackType.eTable
        objCombo.Text(1) = "Tables"
        m_objCombo1.Items.Add(objCombo)
        ' The four items are added before the combo is enabled and labelled, and the flag texts
        ' are set only after the old descriptions are cleared.
        Combo1Enabled("Track Type:")

        'flag options
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.AllowOpen) = "Allow Open"
        m_objFlagsControl.FlagText(Flags.OnlyShowMyOwnedTracks) = "Only Show My Owned Tracks"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If m_objRec Is Nothing = False Then
            ' With no record, m_eTrackType keeps its default value.
            m_eTrackType = m_objRec.m_lDropDownVal1
        End If
    End Sub

End Class
End Namespace
