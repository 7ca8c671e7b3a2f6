''' <summary>
''' SortTransacton wraps each item of arrItems with a compare value, sorts the wrappers using a
''' cTransSorterItem comparer set to SortOrder, and returns a new ArrayList of the items in that
''' order. With m_bIncCondiments, an item with no MainPlu compares on its own price plus the prices
''' of every item in the transaction that is not error-corrected and whose MainPlu.Key matches its
''' Key. For example, a 5.00 main with 0.50 and 1.00 condiments compares as 6.50. Any sort order
''' other than high-to-low sorts ascending, and m_arrItems is cleared and refilled on every call.
''' </summary>
Public Class cTransactionSorter

    Public m_bIncCondiments As Boolean
    Public m_arrItems As New ArrayList
    Public m_eSortOrder As cTransSorterItem.eSortOrder

    Public Property SortOrder() As cTransSorterItem.eSortOrder
        Get
            Return m_eSortOrder
        End Get
        Set(ByVal value As cTransSorterItem.eSortOrder)

            m_eSortOrder = value

        End Set
    End Property

    Public Function SortTransacton(ByVal objTrans As cTransaction, ByVal arrItems As ArrayList) As ArrayList

        m_arrItems.Clear()

        Dim objSortItem As cTransSorterItem
        Dim objNewItem As cTransSorterItem

        If m_bIncCondiments = True Then

            ' *** Make the sort array and add the main and it's condiments ***
            For Each objMain As cTransItem In arrItems

                Dim dCompareVal As Decimal = objMain.ItemPrice

                If objMain.MainPlu Is Nothing Then

                    ' *** It's probably a MAIN so add the main condiment prices ***
                    For Each objCondiment As cTransItem In objTrans.TransItems.Items

                        If objCondiment.ErrorCorrected = False Then

                            If objCondiment.MainPlu Is Nothing = False Then

                                If objMain.Key = objCondiment.MainPlu.Key Then

                                    dCompareVal += objCondiment.ItemPrice

                                End If

                            End If

                        End If

                    Next

                End If

                objSortItem = New cTransSorterItem
                objSortItem.m_objTransItem = objMain
                objSortItem.m_dCompareVal = dCompareVal
                Me.m_arrItems.Add(objSortItem)

            Next

        Else

            ' *** Make the sort array for just items ***
            For Each objMain As cTransItem In arrItems
                objSortItem = New cTransSorterItem
                objSortItem.m_objTransItem = objMain
                objSortItem.m_dCompareVal = objMain.ItemPrice
                Me.m_arrItems.Add(objSortItem)
            Next

        End If

        ' *** Sort them ***
        objNewItem = New cTransSorterItem
        objNewItem.m_eSortOrder = Me.SortOrder
        m_arrItems.Sort(objNewItem)

        ' *** Add them in order ***
        Dim objRet As New ArrayList

        Dim objSortedItem As cTransSorterItem

        For Each objSortedItem In m_arrItems
            objRet.Add(objSortedItem.m_objTransItem)
        Next

        Return objRet

    End Function

    Public Class cTransSorterItem
        Implements IComparer

        Public Enum eSortOrder
            eSortPriceLowToHigh = 1
            eSortPriceHighToLow = 2
        End Enum

        Public m_objTransItem As cTransItem
        Public m_dCompareVal As Decimal
        Public m_eSortOrder As eSortOrder

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            If (TypeOf x Is cTransSorterItem And TypeOf y Is cTransSorterItem) = False Then
                Throw New ArgumentException("Objects to compare must be of type 'cTransSorterItem'")
            End If

            Dim objX As cTransSorterItem = x
            Dim objY As cTransSorterItem = y

            Select Case Me.m_eSortOrder
                Case eSortOrder.eSortPriceLowToHigh
                    Return objX.m_dCompareVal.CompareTo(objY.m_dCompareVal)
                Case eSortOrder.eSortPriceHighToLow
                    Return objY.m_dCompareVal.CompareTo(objX.m_dCompareVal)
            End Select

            Return objX.m_dCompareVal.CompareTo(objY.m_dCompareVal)

        End Function

    End Class

End Class
