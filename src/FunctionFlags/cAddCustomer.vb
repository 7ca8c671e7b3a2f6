' Describes the setup options for adding a customer. InitSetupScreen labels three checkbox flags
' on the flags control and then hands over to the base setup. SetDefaults ticks only the
' customer-details flag. The default indexer reads a flag back from the base flag array by its
' enum value.
Namespace FunctionFlags
Public Class cAddCustomer
    Inherits cBaseFunctionFlags

    ''' <summary>
    ''' Values start at 1 and serve as the index into both FlagText and m_arrFlag1, so renumbering a
    ''' member would make it read a different slot.
    ''' </summary>
    Enum Flags
        PrintCustomerDetailsOnReceipt = 1
        ShowDirectionsOnReceipt = 2
        AddTrackName = 3
    End Enum

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        ' Clearing first means only the three labels set below remain.
        Me.m_objFlagsControl.ClearFlagDescriptions()

        Me.m_objFlagsControl.FlagText(cAddCustomer.Flags.PrintCustomerDetailsOnReceipt) = "Print Customer Details On Receipt"
        Me.m_objFlagsControl.FlagText(cAddCustomer.Flags.ShowDirectionsOnReceipt) = "Show Directions On Receipt"
        Me.m_objFlagsControl.FlagText(cAddCustomer.Flags.AddTrackName) = "Add Track Name"

        Me.Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        '/* Default to true */
        FlagsControl1.FlagValue(cAddCustomer.Flags.PrintCustomerDetailsOnReceipt) = True
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cAddCustomer.Flags) As Boolean
        Get
            ' Indexed directly by the enum's numeric value, so obj(Flags.AddTrackName) reads
            ' m_arrFlag1(3).
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
