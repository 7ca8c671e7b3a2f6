' Configures printing a stock count: the category comes from the numeric field and the level from
' a number-masked text field, and the constructor reads both from the record.
Namespace FunctionFlags
Public Class cPrintStockCount
    Inherits cBaseFunctionFlags

    Enum Flags
        None = 1
    End Enum

    Public m_lCategory As Int64
    Public m_lLevelNum As Int64

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()

        Me.DoubleValue1Enabled(0, "Category:")
        Me.StringValue1Enabled("Level", CustomControl.InputBox.MaskOptions.eNumber, 6, 0)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            ' This conversion sits outside the Try, so only the level read falls back to 0.
            Me.m_lCategory = Me.m_objRec.m_dDoubleVal1

            Try
                ' A Nothing string throws here and is caught, which also gives level 0.
                If (Me.m_objRec.m_szStringVal1.Length > 0) Then
                    ' The implicit string conversion turns "12" into 12; text that is not a number
                    ' throws and is caught.
                    Me.m_lLevelNum = Me.m_objRec.m_szStringVal1
                Else
                    Me.m_lLevelNum = 0
                End If
            Catch objException As Exception
                Me.m_lLevelNum = 0
            End Try
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cPrintStockCount.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
