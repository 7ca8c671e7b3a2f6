''' <summary>
''' Plu Prices lookup class
''' </summary>
''' <remarks></remarks>
Public Class cPluPricesRec

    ''' <summary>
    ''' PLU number and price level together pick the PluPrices row that WriteChanges updates.
    ''' </summary>
    Public m_lPluNo As Long
    Public m_iPriceLevel As Integer
    ''' <summary>
    ''' Maps modifier level to price, holding only non-zero prices. A missing level reads as 0, so a
    ''' zero price and no price look the same.
    ''' </summary>
    Private m_arrPrices As System.Collections.Generic.Dictionary(Of Byte, Double)
    ''' <summary>
    ''' Uses the same sparse scheme for the condiment price of each modifier level.
    ''' </summary>
    Private m_arrCondPrices As System.Collections.Generic.Dictionary(Of Byte, Double)
    ''' <summary>
    ''' Set by the setters only when a stored value actually changes. InitFromDatabase and
    ''' WriteChanges can clear it.
    ''' </summary>
    Private m_bChanged As Boolean
    ''' <summary>
    ''' Highest modifier level, matching the Mod01 to Mod18 and CondMod01 to CondMod18 columns.
    ''' </summary>
    Const MAX_MODIFIER As Short = 18

    Public Sub New()
        m_arrPrices = New System.Collections.Generic.Dictionary(Of Byte, Double)
        m_arrCondPrices = New System.Collections.Generic.Dictionary(Of Byte, Double)
    End Sub

    Public ReadOnly Property Changed() As Boolean
        Get
            Return m_bChanged
        End Get
    End Property

    ''' <summary>
    ''' Default property, so rec(3) reads level 3.
    ''' </summary>
    Default Public Property Price(ByVal iModLevel As Byte) As Double
        Get
            If m_arrPrices.ContainsKey(iModLevel) Then
                Return m_arrPrices(iModLevel)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Double)
            ' Setting a level to its current value changes nothing, and setting it to 0 removes
            ' it. Example: level 2 holds 1.5. Writing 1.5 leaves Changed alone, while writing 0
            ' removes the entry and sets Changed, after which level 2 reads 0.
            Try
                If m_arrPrices.ContainsKey(iModLevel) Then
                    If value <> m_arrPrices(iModLevel) Then
                        If value <> 0 Then
                            m_arrPrices(iModLevel) = value
                        Else
                            m_arrPrices.Remove(iModLevel)
                        End If
                        m_bChanged = True
                    End If
                Else
                    If value <> 0 Then
                        m_arrPrices.Add(iModLevel, value)
                        m_bChanged = True
                    End If
                End If
            Catch ex As System.Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same store, remove and change rules as Price, applied to m_arrCondPrices.
    ''' </summary>
    Public Property CondimentPrice(ByVal iModLevel As Byte) As Double
        Get
            If m_arrCondPrices.ContainsKey(iModLevel) Then
                Return m_arrCondPrices(iModLevel)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Double)
            If m_arrCondPrices.ContainsKey(iModLevel) Then
                If value <> m_arrCondPrices(iModLevel) Then
                    If value <> 0 Then
                        m_arrCondPrices(iModLevel) = value
                    Else
                        m_arrCondPrices.Remove(iModLevel)
                    End If
                    m_bChanged = True
                End If
            Else
                If value <> 0 Then
                    m_arrCondPrices.Add(iModLevel, value)
                    m_bChanged = True
                End If
            End If
        End Set
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Dim m As Integer
        m_lPluNo = dbRec.LongValue("PluNo")
        m_iPriceLevel = dbRec.IntValue("PriceLevel")
        ' Reads levels 1 to 18, padding the number to two digits, so m = 3 reads Mod03 and
        ' CondMod03. A zero column leaves the level absent.
        For m = 1 To MAX_MODIFIER
            Price(m) = dbRec.DoubleValue("Mod" & m.ToString.PadLeft(2, "0"))
            ' Condiment Items
            CondimentPrice(m) = dbRec.DoubleValue("CondMod" & m.ToString.PadLeft(2, "0"))
        Next
        ' The setters mark the record changed while loading, so the flag is cleared to show a
        ' freshly read record as unchanged.
        m_bChanged = False

    End Sub

    ''' <summary>
    ''' Writes all 36 price columns to the PluPrices row for this PLU and price level, adding the
    ''' row if none exists. Absent levels are written as 0. The write happens whether or not Changed
    ''' is set.
    ''' </summary>
    Public Function WriteChanges(ByVal bResetChanged As Boolean) As cWriteChangesResult
        Dim objRes As New cWriteChangesResult
        ' The flag is cleared before the write, so it stays False even if the write then fails.
        If bResetChanged Then m_bChanged = False
        Dim objPluPrices As New cPluPrices
        ' Open failure and Update failure both report through the result, using the description
        ' from GetLastError.
        If objPluPrices.Open("Select * from PluPrices Where PluNo = " & m_lPluNo & " AND PriceLevel = " & m_iPriceLevel, False) Then
            If objPluPrices.EOF Then
                objPluPrices.AddNew()
                objPluPrices.Fields("PluNo") = m_lPluNo
                objPluPrices.Fields("PriceLevel") = m_iPriceLevel
            Else
                objPluPrices.Edit()
            End If
            objPluPrices.Fields("Mod01") = Me.Price(1)
            objPluPrices.Fields("Mod02") = Me.Price(2)
            objPluPrices.Fields("Mod03") = Me.Price(3)
            objPluPrices.Fields("Mod04") = Me.Price(4)
            objPluPrices.Fields("Mod05") = Me.Price(5)
            objPluPrices.Fields("Mod06") = Me.Price(6)
            objPluPrices.Fields("Mod07") = Me.Price(7)
            objPluPrices.Fields("Mod08") = Me.Price(8)
            objPluPrices.Fields("Mod09") = Me.Price(9)
            objPluPrices.Fields("Mod10") = Me.Price(10)
            objPluPrices.Fields("Mod11") = Me.Price(11)
            objPluPrices.Fields("Mod12") = Me.Price(12)
            objPluPrices.Fields("Mod13") = Me.Price(13)
            objPluPrices.Fields("Mod14") = Me.Price(14)
            objPluPrices.Fields("Mod15") = Me.Price(15)
            objPluPrices.Fields("Mod16") = Me.Price(16)
            objPluPrices.Fields("Mod17") = Me.Price(17)
            objPluPrices.Fields("Mod18") = Me.Price(18)
            ' Condiment Items
            objPluPrices.Fields("CondMod01") = Me.CondimentPrice(1)
            objPluPrices.Fields("CondMod02") = Me.CondimentPrice(2)
            objPluPrices.Fields("CondMod03") = Me.CondimentPrice(3)
            objPluPrices.Fields("CondMod04") = Me.CondimentPrice(4)
            objPluPrices.Fields("CondMod05") = Me.CondimentPrice(5)
            objPluPrices.Fields("CondMod06") = Me.CondimentPrice(6)
            objPluPrices.Fields("CondMod07") = Me.CondimentPrice(7)
            objPluPrices.Fields("CondMod08") = Me.CondimentPrice(8)
            objPluPrices.Fields("CondMod09") = Me.CondimentPrice(9)
            objPluPrices.Fields("CondMod10") = Me.CondimentPrice(10)
            objPluPrices.Fields("CondMod11") = Me.CondimentPrice(11)
            objPluPrices.Fields("CondMod12") = Me.CondimentPrice(12)
            objPluPrices.Fields("CondMod13") = Me.CondimentPrice(13)
            objPluPrices.Fields("CondMod14") = Me.CondimentPrice(14)
            objPluPrices.Fields("CondMod15") = Me.CondimentPrice(15)
            objPluPrices.Fields("CondMod16") = Me.CondimentPrice(16)
            objPluPrices.Fields("CondMod17") = Me.CondimentPrice(17)
            objPluPrices.Fields("CondMod18") = Me.CondimentPrice(18)

            If objPluPrices.Update = False Then
                objRes.m_bError = True
                objRes.m_szError = objPluPrices.GetLastError.Description
            End If

            ' Close runs only when Open succeeded.
            objPluPrices.Close()
        Else
            objRes.m_bError = True
            objRes.m_szError = objPluPrices.GetLastError.Description
        End If

        Return objRes

    End Function

    ''' <summary>
    ''' Write changes return value class
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cWriteChangesResult
        ''' <summary>
        ''' m_bError False with an empty m_szError means the row was written.
        ''' </summary>
        Public m_bError As Boolean
        Public m_szError As String = String.Empty

    End Class

End Class
