' Configures the change-seating-area function: the first combo lists seating areas headed by
' "Prompt For Area", and a "Once Only" flag is captioned. The constructor copies the stored first
' drop-down value into m_lSeatingArea.
Namespace FunctionFlags
    Public Class cSeatingAreas
        Inherits cBaseFunctionFlags

        'change seating area flags
        Public Enum Flags
            OnceOnly = 1
        End Enum

        Public m_lSeatingArea As Integer

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            ' The combo is cleared and given a single 500-wide column before InitCombo fills it.
            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)

            Dim objSeatingAreas As New EposDatabase.cSeatingAreas
            objSeatingAreas.InitCombo(m_objCombo1, "Prompt For Area")

            Combo1Enabled("Area:")

            'flags

            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.OnceOnly) = "Once Only"

            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' Without a record the area stays 0.
                m_lSeatingArea = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class


End Namespace
