Option Explicit On
Option Strict On

Imports System.Xml.Serialization
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports System.web
Imports System.Linq

Partial Public Class cTransaction

    Private Function RoundTo10Or5(ByVal dblValue As Double) As Double

        Dim szValue As String
        Dim arrValue() As String
        Dim arrPart As Char()
        Dim i As Integer

        'if the value is < 0 then do a standard round down to dp
        If dblValue < 0 Then
            dblValue = RoundDown(dblValue, 2)
            i = 0
            Do
                arrValue = Format(dblValue, "#0.00000000").Split(New [Char]() {Microsoft.VisualBasic.ChrW(46)})
                If arrValue.Length <> 2 Then Exit Do
                Dim szDP As String = arrValue(1)
                szDP = szDP.PadLeft(2, Microsoft.VisualBasic.ChrW(48))
                If szDP.Length > 2 Then szDP = Mid$(szDP, 1, 2)

                arrPart = szDP.ToCharArray
                If CStr(arrPart(1)) = "0" OrElse CStr(arrPart(1)) = "5" Then Exit Do
                dblValue += 0.01

                i += 1
                If i > 10 Then Exit Do
            Loop
        Else
            dblValue = RoundUp(dblValue, 2)

            i = 0
            Do
                arrValue = dblValue.ToString("#0.00000000", System.Globalization.CultureInfo.InvariantCulture).Split(New [Char]() {Microsoft.VisualBasic.ChrW(46)})
                If arrValue.Length <> 2 Then Exit Do
                Dim szDP As String = arrValue(1)
                szDP = szDP.PadLeft(2, Microsoft.VisualBasic.ChrW(48))
                If szDP.Length > 2 Then szDP = Mid$(szDP, 1, 2)

                arrPart = szDP.ToCharArray
                If CStr(arrPart(1)) = "0" OrElse CStr(arrPart(1)) = "5" Then Exit Do
                dblValue += 0.01

                i += 1
                If i > 10 Then Exit Do
            Loop
        End If

        szValue = dblValue.ToString("#0.################")
        Try
            dblValue = CDbl(szValue)
        Catch ex As Exception
        End Try
        dblValue = Math.Round(dblValue, 2)

        Return dblValue
    End Function

    Private Function RoundUp(ByVal dblValue As Double, ByVal dp As Integer) As Double

        Dim blnNeg As Boolean
        Dim RoundedTemp As Double
        Dim RoundedValue As Double
        Dim RoundedString As String
        Dim szValue As String
        Dim arrValue() As String

        blnNeg = False
        RoundedValue = Nothing

        'Check the dp in the value provided.  If the number of decimal
        'places is equal to or less than dp, then return the value passed in.
        szValue = dblValue.ToString("#0.################", System.Globalization.CultureInfo.InvariantCulture)
        arrValue = szValue.Split(New [Char]() {Microsoft.VisualBasic.ChrW(46)}) 'Split value on decimal point
        If arrValue.Length = 2 Then
            If arrValue(1) IsNot Nothing AndAlso arrValue(1).Length <= dp Then
                Return dblValue
            End If
        End If

        If dblValue <> Nothing Then
            'we only do the calculations on the positive values
            If dblValue < 0 Then
                blnNeg = True
                dblValue = dblValue * (-1)
            End If

            RoundedTemp = Math.Ceiling(dblValue * 10 ^ dp) / (10 ^ dp)

            If blnNeg = True Then RoundedTemp = RoundedTemp * (-1)

            RoundedString = RoundedTemp.ToString("#0.################")

            Try
                RoundedValue = CDbl(RoundedString)
            Catch ex As Exception
                RoundedValue = RoundedTemp
            End Try
        End If

        Return RoundedValue
    End Function

    Public Function TenderedAmount() As Decimal

        Return TenderedAmount(0)

    End Function

    Public Function TenderedAmount(ByVal lMediaNo As Long) As Decimal
        Dim dValue As Double = 0

        If TransItems IsNot Nothing Then
            If TransItems.Items IsNot Nothing Then
                For Each objItem As eposDatabase.cTransItem In TransItems.Items
                    If Not objItem Is Nothing Then
                        If objItem.ErrorCorrected = False Then
                            If objItem.LineType = eposDatabase.cTransItem.eLineTypes.eMedia Then
                                If lMediaNo > 0 Then
                                    If objItem.Offset = lMediaNo Then
                                        dValue += objItem.TotalValue
                                    End If
                                Else
                                    dValue += objItem.TotalValue
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return CDec(dValue)
    End Function

    Public Function TenderedAmount(ByVal eMediaType As eposDatabase.cMediaRec.eNumMediaTypes) As Decimal
        Dim dValue As Double = 0

        If TransItems IsNot Nothing Then
            If TransItems.Items IsNot Nothing Then
                For Each objItem As eposDatabase.cTransItem In TransItems.Items
                    If Not objItem Is Nothing Then
                        If objItem.ErrorCorrected = False Then
                            If objItem.LineType = eposDatabase.cTransItem.eLineTypes.eMedia Then
                                If objItem.SalesGroup = eMediaType Then
                                    dValue += objItem.TotalValue
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        End If


        Return CDec(dValue)
    End Function

    Public Function TenderedAmount(ByVal eMediaType As cMediaRec.eNumMediaTypes, ByVal szCardNo As String) As Decimal
        Dim dValue As Double = 0

        If TransItems IsNot Nothing Then
            If TransItems.Items IsNot Nothing Then
                For Each objItem As eposDatabase.cTransItem In TransItems.Items
                    If Not objItem Is Nothing Then
                        If objItem.ErrorCorrected = False Then
                            If objItem.LineType = eposDatabase.cTransItem.eLineTypes.eMedia Then
                                If objItem.SalesGroup = eMediaType Then
                                    If objItem.CardNoUsed = szCardNo Then
                                        dValue += objItem.TotalValue
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        End If

        Return CDec(dValue)
    End Function

    Public Function BasketTotal(ByVal iAdjustmentGroup As Integer, ByVal bReturnAdjustedValue As Boolean, ByVal bExcludeItemMedias As Boolean) As cTransaction.cBasketTotalResult
        Dim objResult As New cBasketTotalResult

        Try

            If TransItems IsNot Nothing Then
                If TransItems.Items IsNot Nothing Then
                    'calculate the total on the basket
                    For Each objItem As eposDatabase.cTransItem In TransItems.Items

                        If Not objItem Is Nothing Then
                            If objItem.ErrorCorrected = False Then
                                If objItem.LineType = eposDatabase.cTransItem.eLineTypes.ePLU Then
                                    Dim bAddItem As Boolean = False

                                    'decide if we want to add the item or not
                                    If iAdjustmentGroup > 0 Then
                                        If objItem.UsesBasket(iAdjustmentGroup) = True Then bAddItem = True
                                    Else
                                        bAddItem = True
                                    End If

                                    If bAddItem = True Then
                                        objResult.m_lNoItemsSold += objItem.Quantity

                                        Dim dTemp As Decimal = Decimal.Zero
                                        If bReturnAdjustedValue Then
                                            dTemp = objItem.AdjustedValue(True)
                                        Else
                                            dTemp = CDec(objItem.TotalValue)
                                        End If

                                        If bExcludeItemMedias Then
                                            dTemp -= objItem.MediaPortionValue(Me)
                                        End If

                                        Dim dTempDRSTotal As Decimal = Decimal.Zero
                                        If objItem.DRSRate <> Decimal.Zero Then
                                            dTempDRSTotal = objItem.DRSRate * objItem.Quantity
                                        End If

                                        If dTemp <> Decimal.Zero Then
                                            objResult.m_dTotal += dTemp
                                            objResult.m_dDrsTotal += dTempDRSTotal

                                            Dim iCountItems As Integer
                                            If objResult.m_arrItems Is Nothing Then
                                                iCountItems = 0
                                            Else
                                                iCountItems = objResult.m_arrItems.Length
                                            End If

                                            ReDim Preserve objResult.m_arrItems(iCountItems)
                                            objResult.m_arrItems(iCountItems) = New cBasketTotalResult.cItem
                                            objResult.m_arrItems(iCountItems).m_objItem = objItem
                                            objResult.m_arrItems(iCountItems).m_dValue = dTemp
                                            objResult.m_arrItems(iCountItems).m_dDrsTotal = dTempDRSTotal
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                End If
            End If

        Catch
        End Try

        'Ensure the values are rounded to the nearest pence coin
        objResult.m_dTotal = Math.Round(objResult.m_dTotal, 2)

        Return objResult
    End Function


    Private Sub PortionDiscRemain(ByVal objAdjustment As cAdjustmentsItem,
                             ByVal szAdjustGUID As String,
                             ByVal arrItemsAdjusted As ArrayList,
                             ByRef dDiscRemain As Decimal,
                             ByRef dTotalCalcDisc As Decimal)
        If dDiscRemain <> Decimal.Zero Then
            If arrItemsAdjusted.Count > 0 Then
                For Each objItem As eposDatabase.cTransItem In arrItemsAdjusted
                    If dDiscRemain = Decimal.Zero Then Exit For

                    Dim dItemValue As Decimal
                    If objAdjustment.DontIncludeOtherDiscountValues Then
                        dItemValue = objItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
                    Else
                        dItemValue = objItem.AdjustedValue(True)
                    End If

                    dItemValue = Math.Round(dItemValue, 2)
                    If dItemValue <> Decimal.Zero Then
                        Dim dStdVal As Decimal = New Decimal(0.01)
                        Dim dTempDisc As Decimal

                        If RefundFlags.IsRefund Then dItemValue = dItemValue * Decimal.MinusOne

                        If dItemValue >= dStdVal Then
                            If dDiscRemain < Decimal.Zero Then
                                dTempDisc = dStdVal * Decimal.MinusOne
                            Else
                                dTempDisc = dStdVal
                            End If

                            If dTempDisc <> Decimal.Zero Then
                                If objItem.UpdateAdjustMentTotal(szAdjustGUID, dTempDisc) = True Then
                                    dTotalCalcDisc += dTempDisc
                                    dDiscRemain -= dTempDisc
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

End Class
