Imports System.Runtime.CompilerServices

''' <summary>
''' Lets a cache lookup be tested inside a With block, as in With x.FindCache(n) ... If
''' .IsNotNothing Then.
''' </summary>
Public Module cObjectExtensions

    <Extension()>
    Public Function IsNotNothing(Of T As Class)(ByVal obj As T) As Boolean
        Return obj IsNot Nothing
    End Function

End Module
