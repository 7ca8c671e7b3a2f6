' Configures the receipt-history function, whose only setting is a data source. Combo 1 offers
' PosLink and Epos Manager, and the constructor casts the stored first drop-down value into
' m_eDataSource. No flags are labelled.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cReceiptHistory
        Inherits cBaseFunctionFlags

        Public Enum Flags
            NONE = 0
        End Enum

        ''' <summary>
        ''' Values are stored in the record as numbers: 0 is the PosLink row and 1 is the Epos
        ''' Manager row.
        ''' </summary>
        Public Enum eDatasource
            ePoslink = 0
            ePelviVio = 1
        End Enum


        Public m_eDataSource As eDatasource

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)


            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("PosLink", eDatasource.ePoslink))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Epos Manager", eDatasource.ePelviVio))

            Combo1Enabled("DataSource:")

            m_objFlagsControl.ClearFlagDescriptions()

            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)


            If Me.m_objRec Is Nothing = False Then
                ' The stored value is cast implicitly. With no record, the field stays 0, which is
                ' ePoslink.
                Me.m_eDataSource = Me.m_objRec.m_lDropDownVal1

            End If


        End Sub
    End Class
End Namespace
