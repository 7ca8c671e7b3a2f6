''' <summary>
''' Helpers callable on any record object, including a Nothing one.
''' </summary>
Public Module modRecordExtensions

    ''' <summary>
    ''' True when the record exists. An extension rather than a member, so that
    ''' "With objTable.FindCache(n) : If .IsNotNothing Then" works when FindCache finds nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function IsNotNothing(Of T As Class)(ByVal objRec As T) As Boolean
        Return objRec IsNot Nothing
    End Function

End Module
