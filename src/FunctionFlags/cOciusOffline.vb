Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Namespace FunctionFlags
Public Class cOciusOffLine
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum


  ''' <summary>
  ''' Set only in the constructor, from the record's first double value rounded to a whole number.
  ''' It stays 0 when there is no record.
  ''' </summary>
  Public m_iOffLineMinutes As Integer

  ''' <summary>
  ''' Uses the enum value as the array index, so NONE reads m_arrFlag1(1), not slot 0.
  ''' </summary>
  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property


  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

    ' Relabels the first double value as offline minutes before the base setup runs.
    DoubleValue1Enabled(0, "OffLine Mins:")
    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' CType rounds half to even, so 2.5 gives 2 and 3.5 gives 4. Values beyond the Integer
            ' range throw.
            m_iOffLineMinutes = CType(m_objRec.m_dDoubleVal1, Integer)
        End If

    End Sub
End Class
End Namespace
