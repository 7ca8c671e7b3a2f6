' Configures the change-language function with a language combo, and on construction makes the
' saved language current.
Namespace FunctionFlags
Public Class cChangeLanguage
    Inherits cBaseFunctionFlags

    Public Enum Flags
        None = 1
    End Enum

    ''' <summary>
    ''' Holds the language read from the record's first drop-down value.
    ''' </summary>
    Public m_eCountry As cUsrTxt.eCountrys

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()

        cUsrTxt.InitCombo(True, Me.m_objCombo1)

        Me.Combo1Enabled("Language:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Me.m_eCountry = Me.m_objRec.m_lDropDownVal1
            ' Assigned through the class name, so building this object switches the language for
            ' everything that reads cUsrTxt.Country, not just this instance.
            cUsrTxt.Country = Me.m_eCountry
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cChangeLanguage.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
