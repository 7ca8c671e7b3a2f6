' Configures a preset tender key. Setup fills combo 1 with media and combo 2 with CID choices, and
' adds a preset amount and two flags. The constructor copies the stored media, CID and amount into
' fields. Combo 2 holds two fixed rows ahead of the rows read from the CID types table.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cPresetTender
        Inherits cBaseFunctionFlags
        Public m_lMediaNo As Long
        ''' <summary>
        ''' Taken from m_lDropDownVal2, so it matches the item data in combo 2. A value of 0 is the
        ''' "Medias CID" row, -1 is the "Does Not Affect CID" row, and any other value is a CIDNo.
        ''' </summary>
        Public m_lCIDNo As Long
        Public m_dPresetAmount As Decimal

        Public Enum Flags
            AutoPrefixCurrencySymbol = 1
            AllowUserDescription = 2
        End Enum

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

            Dim objMedia As New cMedia
            Dim objCIDTypes As New cCIDTypes


            objMedia.InitCombo(m_objCombo1, "")

            ' The two fixed choices are added first, with ItemData 0 and -1, so they sit above
            ' every CID type.
            m_objCombo2.Items.Clear()
            m_objCombo2.AddCol(1, 425)
            Dim objItem As New CustomControl.ComboBoxExItem
            objItem.FormattedText(1) = "Medias CID"
            objItem.ItemData = 0
            m_objCombo2.Items.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.FormattedText(1) = "Does Not Affect CID"
            objItem.ItemData = -1
            m_objCombo2.Items.Add(objItem)

            ' CID types are read in CIDNo order. If Open fails, only the two fixed rows remain,
            ' and Close runs either way.
            If objCIDTypes.Open("SELECT CIDNo,Description FROM " & objCIDTypes.TableName & " ORDER BY CIDNo", True) Then
                While objCIDTypes.EOF = False
                    objItem = New CustomControl.ComboBoxExItem
                    objItem.FormattedText(1) = objCIDTypes.StringValue("Description")
                    objItem.ItemData = objCIDTypes.Fields("CIDNo", Nothing)
                    m_objCombo2.Items.Add(objItem)
                    objCIDTypes.MoveNext()
                End While
            End If
            objCIDTypes.Close()

            m_objFlagsControl.ClearFlagDescriptions()
            ' Slots 1 and 2 are numbered directly here. They equal Flags.AutoPrefixCurrencySymbol
            ' and Flags.AllowUserDescription.
            m_objFlagsControl.FlagText(1) = "Auto Prefix Currency Symbol"
            m_objFlagsControl.FlagText(2) = "Allow User Description"
            Flags1Enabled(True)
            DoubleValue1Enabled(2, "Preset Amount:")
            Combo1Enabled("Preset Media:")
            Combo2Enabled("CID Total:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
                Me.m_lMediaNo = Me.m_objRec.m_lDropDownVal1
                Me.m_lCIDNo = Me.m_objRec.m_lDropDownVal2
                Me.m_dPresetAmount = Me.m_objRec.m_dDoubleVal1
            End If

        End Sub

    End Class

End Namespace
