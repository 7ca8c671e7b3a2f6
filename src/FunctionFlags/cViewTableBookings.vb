' Sets up viewing table bookings with one flag for showing unallocated bookings, which SetDefaults
' ticks and the indexer reads back. The constructor only hands the record to the base.
Namespace FunctionFlags
Public Class cViewTableBookings
    Inherits cBaseFunctionFlags

    Public Enum Flags
        ShowUnallocatedBookings = 1
    End Enum

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cViewTableBookings.Flags.ShowUnallocatedBookings) = "Show Unallocated Bookings"
        ' Base setup follows once the flag label is in place.
        Me.Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub

    ''' <summary>
    ''' The flag is set on the control passed in, not on m_objFlagsControl; the other controls are
    ''' left alone.
    ''' </summary>
    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        '/* Default to true */
        FlagsControl1.FlagValue(cViewTableBookings.Flags.ShowUnallocatedBookings) = True
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cViewTableBookings.Flags) As Boolean
        Get
            ' ShowUnallocatedBookings reads m_arrFlag1(1).
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
