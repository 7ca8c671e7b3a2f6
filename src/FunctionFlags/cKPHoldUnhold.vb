' Holds the settings of a function entry whose only setting is flag 1. The setup screen clears the
' flag captions, names flag 1, shows the flags control and then lets the base class load the
' record's flag number. Callers read the flag through the default property, for example
' obj(Flags.UnholdUnselectsAll).
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cKPHoldUnhold
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            UnholdUnselectsAll = 1
        End Enum

#End Region   'Enums

#Region "FlagAccessor"
        '------------------------------------------------------------------------------

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(CInt(eFlag))
            End Get
        End Property

#End Region   'FlagAccessor


#Region "Methods"
        '-------------------------------------------------------------------------------
        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' Clearing first removes captions left on the shared flags control by a previously
            ' set-up function.
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.UnholdUnselectsAll) = "UnHold UnSelects All"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)
        End Sub

#End Region

    End Class
End Namespace
