''' <summary>
''' A contract with a Boolean test for a Long offset, and a string check that returns an untyped
''' ArrayList.
''' </summary>
Public Interface IPluDietReq
    Function HasAllergen(lOffset As Long) As Boolean
    Function CheckRequirements(szCustomerDietData As String) As ArrayList
End Interface
