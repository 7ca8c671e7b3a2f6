' Holds no settings of its own; construction defers entirely to cBaseFunctionFlags.
Namespace FunctionFlags
Public Class cResetStockCountDown
    Inherits cBaseFunctionFlags

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

    End Sub
End Class
End Namespace
