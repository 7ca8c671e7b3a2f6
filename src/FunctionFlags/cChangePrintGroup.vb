' Configures the change-print-group function with one combo of print groups headed by "<Prompt For
' Group>"; the stored first drop-down value is copied into m_lPrintGroup when the object is built.
Namespace FunctionFlags


    Public Class cChangePrintGroup
        Inherits cBaseFunctionFlags

        'Change Print Group Flags
        Public Enum Flags
            Flag1 = 1
        End Enum

        ''' <summary>
        ''' Declared Integer though filled from the record's first drop-down value; left at 0 when
        ''' no record is supplied.
        ''' </summary>
        Public m_lPrintGroup As Integer
        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objPrintGroup As New cPrintGroup
            objPrintGroup.InitCombo(m_objCombo1, "<Prompt For Group>")

            Combo1Enabled("Print Group:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_lPrintGroup = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class


End Namespace
