' Sets up opening a table with one flag, restricting it to tables on the planner, which is
' labelled in InitSetupScreen and read back through the indexer.
Namespace FunctionFlags
Public Class cOpenTable
    Inherits cBaseFunctionFlags

    Enum Flags
        OnlyAllowTableIfOnPlanner = 1
    End Enum

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cOpenTable.Flags.OnlyAllowTableIfOnPlanner) = "Only Allow Table If On Planner"
        Me.Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cOpenTable.Flags) As Boolean
        Get
            ' Flags.OnlyAllowTableIfOnPlanner reads slot 1.
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
