' Answers questions about the sale held by this object: whether a track number, pager number,
' mobile number or table must still be entered, which media's change rules apply to a payment,
' whether certain line types are present, and several item counts. Every check walks the line
' items of the current transaction (Me.TransItems) or, when a bAllTransactions flag is set, every
' cTransactionItems in m_collTransactions, skipping Nothing entries and usually skipping
' error-corrected lines. The compulsory checks share one pattern. First, terminal flags and the
' clerk security record decide whether the rule applies at all. Then each live PLU line's sales
' group and major group are looked up through FindCache, and finally the PLU about to be added is
' checked the same way. Only ClearSeatAllocation writes to the lines; the other members only read
' them.
Partial Public Class cTransaction

    '************************************************************************************************
    'COMPULSORY
    '************************************************************************************************
    Public Function CompulsoryTrackNumber(ByVal objSecurity As cClerkSecurityRec, ByVal objCurrentPlu As cPLURec, ByVal bOnlyIfNotSentToKP As Boolean, ByVal objThisEcr As cEcrRec) As Boolean
        ' Returns True when a track number still has to be keyed in for this sale. objThisEcr must
        ' be set, because its Flag3 is read before anything else. The terminal flag
        ' eNoCompulsoryTrackNumbers switches the rule off entirely, and a missing clerk security
        ' record also means no prompt.
        If objThisEcr.Flag3(cEcrRec.eFlags3.eNoCompulsoryTrackNumbers) = True Then Return False
        If objSecurity Is Nothing Then Return False

        ' A track number already greater than zero satisfies the rule, so no group lookups are
        ' done.
        If Me.TrackNumber > 0 Then Return False

        Dim bCompulsory As Boolean = False

        ' The clerk security record holds a separate switch for each tracking mode, and any other
        ' mode never needs a track number. Example: with TrackType eTab and
        ' m_bCompulsoryTrackNumber_OnTabs False, the method returns False here even if every group
        ' on the sale demands a number.
        Select Case Me.TrackType
            Case eTrackType.eClerk
                bCompulsory = objSecurity.m_bCompulsoryTrackNumber_OnClerks
            Case eTrackType.eTable
                bCompulsory = objSecurity.m_bCompulsoryTrackNumber_OnTables
            Case eTrackType.eTab
                bCompulsory = objSecurity.m_bCompulsoryTrackNumber_OnTabs
            Case Else
                bCompulsory = False
        End Select

        If bCompulsory = False Then Return False

        ' Every lookup result is tested for Nothing, so a group that cannot be found simply fails
        ' to demand anything.
        Dim cSgDb As New cSalesGroups
        Dim SalesGroup As New cSalesGroupRec
        Dim cMgDb As New cMajorGroups
        Dim MajorGroup As New cMajorGroupRec

        'check transaction  ... 
        If Me.TransItems IsNot Nothing Then
            If Me.TransItems.Items IsNot Nothing Then
                ' Only live PLU lines take part; corrected lines and other line types, such as
                ' media, never make a track number compulsory.
                For Each oTrItem As cTransItem In Me.TransItems.Items
                    If oTrItem IsNot Nothing Then
                        If oTrItem.ErrorCorrected = False Then
                            If oTrItem.LineType = cTransItem.eLineTypes.ePLU Then
                                ' Lines carry their own sales and major group numbers, so the
                                ' lookups use the values stored on the line. A sales group that is
                                ' not found skips the whole line, including the major group test
                                ' below.
                                SalesGroup = cSgDb.FindCache(oTrItem.SalesGroup)
                                If SalesGroup IsNot Nothing Then
                                    If SalesGroup.CompulsoryTrackNumbers = True Then
                                        ' When bOnlyIfNotSentToKP is True, a live PLU line whose
                                        ' sales group demands a track number returns True if that
                                        ' line is flagged for any of printer slots 1 to 16;
                                        ' otherwise later lines and the current plu are checked.
                                        If bOnlyIfNotSentToKP = True Then
                                            'check if any printers wants it
                                            Dim bWantKP As Boolean = False
                                            ' The loop does not stop at the first flagged slot;
                                            ' one True among slots 1 to 16 is enough.
                                            For x As Integer = 1 To 16
                                                If oTrItem.WantKPSend(x) Then bWantKP = True
                                            Next
                                            If bWantKP Then Return True
                                        Else
                                            Return True
                                        End If
                                    End If

                                    'try major group
                                    MajorGroup = cMgDb.FindCache(oTrItem.MajorGroup)
                                    ' The major group is still tested when the sales group
                                    ' demanded a number but the line had no printer flag. Either
                                    ' group can therefore make the line count.
                                    If MajorGroup IsNot Nothing Then
                                        If MajorGroup.CompulsoryTrackNumbers = True Then
                                            ' The same rule applies when the major group demands
                                            ' it. A line not flagged for a printer does not
                                            ' decide the result.
                                            If bOnlyIfNotSentToKP = True Then
                                                'check if any printers wants it
                                                Dim bWantKP As Boolean = False
                                                For x As Integer = 1 To 16
                                                    If oTrItem.WantKPSend(x) Then bWantKP = True
                                                Next
                                                If bWantKP Then Return True
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        'finally check the current plu
        If objCurrentPlu IsNot Nothing Then
            ' The PLU being entered is not a line yet, so it has no printer flags to test. If its
            ' sales group, or the major group that group names, demands a track number, the result
            ' is True whatever bOnlyIfNotSentToKP says.
            SalesGroup = cSgDb.FindCache(objCurrentPlu.m_iSalesGroup)
            If SalesGroup IsNot Nothing Then
                If SalesGroup.CompulsoryTrackNumbers = True Then
                    Return True
                End If

                'try major group
                MajorGroup = cMgDb.FindCache(SalesGroup.m_iMajorGroup)
                ' Here the major group comes from the sales group record's m_iMajorGroup rather
                ' than from a line, so it is only reached when that sales group was found.
                If MajorGroup IsNot Nothing Then
                    If MajorGroup.CompulsoryTrackNumbers = True Then
                        Return True
                    End If
                End If
            End If
        End If

        ' Worked case: TrackType eTable with the tables switch on, TrackNumber 0 and
        ' bOnlyIfNotSentToKP True. There is one live PLU line whose sales group demands a number,
        ' but WantKPSend is False for all 16 slots. Its major group does not demand one, and
        ' objCurrentPlu is Nothing. Every test falls through, so the result is False.
        Return False
    End Function

    '************************************************************************************************
    'COMPULSORY
    '************************************************************************************************
    Public Function CompulsoryPagerNo(ByVal objSecurity As cClerkSecurityRec, ByVal objCurrentPlu As cPLURec, ByVal bOnlyIfNotSentToKP As Boolean, ByVal objThisEcr As cEcrRec) As Boolean
        ' Pager number version of CompulsoryTrackNumber. objThisEcr must be set,
        ' eNoCompulsoryPagerNo disables the rule, and a missing security record returns False.
        If objThisEcr.Flag3(cEcrRec.eFlags3.eNoCompulsoryPagerNo) = True Then Return False
        If objSecurity Is Nothing Then Return False

        'check if pagerno present
        Dim oPagerNo As cTransItem = GetLineItem(cTransItem.eLineTypes.ePagerNumber)
        ' An existing pager number line ends the check only while it is live. A line that has been
        ' error-corrected counts as no pager number, so the rule is evaluated in full.
        If oPagerNo IsNot Nothing Then
            If oPagerNo.ErrorCorrected = False Then
                Return False
            End If
        End If

        Dim bCompulsory As Boolean = False
        ' The tracking mode picks which of the three clerk security switches applies; clerk, table
        ' and tab are the only modes that can require a pager number.
        Select Case Me.TrackType
            Case eTrackType.eClerk
                bCompulsory = objSecurity.m_bCompulsoryPagerNo_OnClerks
            Case eTrackType.eTable
                bCompulsory = objSecurity.m_bCompulsoryPagerNo_OnTables
            Case eTrackType.eTab
                bCompulsory = objSecurity.m_bCompulsoryPagerNo_OnTabs
            Case Else
                bCompulsory = False
        End Select
        If bCompulsory = False Then Return False

        Dim cSgDb As New cSalesGroups
        Dim SalesGroup As New cSalesGroupRec
        Dim cMgDb As New cMajorGroups
        Dim MajorGroup As New cMajorGroupRec

        'check transaction  ... 
        If Me.TransItems IsNot Nothing Then
            If Me.TransItems.Items IsNot Nothing Then
                ' Only live PLU lines are examined. Each line's stored sales group number is used,
                ' and the CompulsoryPagerNo flag of that group decides.
                For Each oTrItem As cTransItem In Me.TransItems.Items
                    If oTrItem IsNot Nothing Then
                        If oTrItem.ErrorCorrected = False Then
                            If oTrItem.LineType = cTransItem.eLineTypes.ePLU Then
                                SalesGroup = cSgDb.FindCache(oTrItem.SalesGroup)
                                If SalesGroup IsNot Nothing Then
                                    If SalesGroup.CompulsoryPagerNo = True Then
                                        ' When bOnlyIfNotSentToKP is True, a live PLU line whose
                                        ' sales group demands a pager number returns True if that
                                        ' line is flagged for any of printer slots 1 to 16;
                                        ' otherwise later lines and the current plu are checked.
                                        If bOnlyIfNotSentToKP = True Then
                                            'check if any printers wants it
                                            Dim bWantKP As Boolean = False
                                            For x As Integer = 1 To 16
                                                If oTrItem.WantKPSend(x) Then bWantKP = True
                                            Next
                                            If bWantKP Then Return True
                                        Else
                                            Return True
                                        End If
                                    End If

                                    'try major group
                                    MajorGroup = cMgDb.FindCache(oTrItem.MajorGroup)
                                    If MajorGroup IsNot Nothing Then
                                        ' A major group demanding a pager number follows the same
                                        ' printer rule as the sales group above. The line's
                                        ' MajorGroup value is used directly, not the one the sales
                                        ' group names.
                                        If MajorGroup.CompulsoryPagerNo = True Then
                                            If bOnlyIfNotSentToKP = True Then
                                                'check if any printers wants it
                                                Dim bWantKP As Boolean = False
                                                For x As Integer = 1 To 16
                                                    If oTrItem.WantKPSend(x) Then bWantKP = True
                                                Next
                                                If bWantKP Then Return True
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        'finally check the current plu
        If objCurrentPlu IsNot Nothing Then
            ' The PLU about to be added is checked without regard to printer flags. Its major
            ' group is taken from the sales group record, so it is only examined when that record
            ' is found.
            SalesGroup = cSgDb.FindCache(objCurrentPlu.m_iSalesGroup)
            If SalesGroup IsNot Nothing Then
                If SalesGroup.CompulsoryPagerNo = True Then
                    Return True
                End If

                'try major group
                MajorGroup = cMgDb.FindCache(SalesGroup.m_iMajorGroup)
                If MajorGroup IsNot Nothing Then
                    If MajorGroup.CompulsoryPagerNo = True Then
                        Return True
                    End If
                End If
            End If
        End If

        ' Reached when no live PLU line and not the current PLU require a pager number, or when
        ' none of their groups could be looked up.
        Return False
    End Function


    '************************************************************************************************
    'COMPULSORY
    '************************************************************************************************
    Public Function CompulsoryMobileNo(ByVal objSecurity As cClerkSecurityRec, ByVal objCurrentPlu As cPLURec, ByVal bOnlyIfNotSentToKP As Boolean, ByVal objThisEcr As cEcrRec) As Boolean
        ' Mobile number version of CompulsoryPagerNo. objThisEcr must be set,
        ' eNoCompulsoryMobileNo switches the rule off, and no security record means no prompt.
        If objThisEcr.Flag3(cEcrRec.eFlags3.eNoCompulsoryMobileNo) = True Then Return False
        If objSecurity Is Nothing Then Return False

        'check if MobileNumberpresent

        Dim oMobileNumber As cTransItem = GetLineItem(cTransItem.eLineTypes.eMobileNumber)
        ' A live mobile number line ends the check with False. One that was error-corrected does
        ' not count, so the groups are examined as though no number had been entered.
        If oMobileNumber IsNot Nothing Then
            If oMobileNumber.ErrorCorrected = False Then
                Return False
            End If
        End If

        Dim bCompulsory As Boolean = False
        ' Clerk, table and tab tracking each have their own m_bCompulsoryMobileNo switch; any
        ' other TrackType returns False below.
        Select Case Me.TrackType
            Case eTrackType.eClerk
                bCompulsory = objSecurity.m_bCompulsoryMobileNo_OnClerks
            Case eTrackType.eTable
                bCompulsory = objSecurity.m_bCompulsoryMobileNo_OnTables
            Case eTrackType.eTab
                bCompulsory = objSecurity.m_bCompulsoryMobileNo_OnTabs
            Case Else
                bCompulsory = False
        End Select
        If bCompulsory = False Then Return False

        Dim cSgDb As New cSalesGroups
        Dim SalesGroup As New cSalesGroupRec
        Dim cMgDb As New cMajorGroups
        Dim MajorGroup As New cMajorGroupRec

        'check transaction  ... 
        If Me.TransItems IsNot Nothing Then
            If Me.TransItems.Items IsNot Nothing Then
                For Each oTrItem As cTransItem In Me.TransItems.Items
                    If oTrItem IsNot Nothing Then
                        If oTrItem.ErrorCorrected = False Then
                            If oTrItem.LineType = cTransItem.eLineTypes.ePLU Then
                                ' Lines are scanned in list order. The first line that satisfies
                                ' the rule returns True, so later lines are not looked up.
                                SalesGroup = cSgDb.FindCache(oTrItem.SalesGroup)
                                If SalesGroup IsNot Nothing Then
                                    If SalesGroup.CompulsoryMobileNo = True Then
                                        ' When bOnlyIfNotSentToKP is True, a live PLU line whose
                                        ' sales group demands a mobile number returns True if that
                                        ' line is flagged for any of printer slots 1 to 16;
                                        ' otherwise later lines and the current plu are checked.
                                        If bOnlyIfNotSentToKP = True Then
                                            'check if any printers wants it
                                            Dim bWantKP As Boolean = False
                                            For x As Integer = 1 To 16
                                                If oTrItem.WantKPSend(x) Then bWantKP = True
                                            Next
                                            If bWantKP Then Return True
                                        Else
                                            Return True
                                        End If
                                    End If

                                    'try major group
                                    MajorGroup = cMgDb.FindCache(oTrItem.MajorGroup)
                                    If MajorGroup IsNot Nothing Then
                                        ' The major group's CompulsoryMobileNo flag gets the same
                                        ' printer test. It is only reached when the line's sales
                                        ' group was found in the cache.
                                        If MajorGroup.CompulsoryMobileNo = True Then
                                            If bOnlyIfNotSentToKP = True Then
                                                'check if any printers wants it
                                                Dim bWantKP As Boolean = False
                                                For x As Integer = 1 To 16
                                                    If oTrItem.WantKPSend(x) Then bWantKP = True
                                                Next
                                                If bWantKP Then Return True
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        'finally check the current plu
        If objCurrentPlu IsNot Nothing Then
            ' The current PLU's groups decide on their own flags alone; bOnlyIfNotSentToKP has no
            ' effect here.
            SalesGroup = cSgDb.FindCache(objCurrentPlu.m_iSalesGroup)
            If SalesGroup IsNot Nothing Then
                If SalesGroup.CompulsoryMobileNo = True Then
                    Return True
                End If

                'try major group
                MajorGroup = cMgDb.FindCache(SalesGroup.m_iMajorGroup)
                If MajorGroup IsNot Nothing Then
                    If MajorGroup.CompulsoryMobileNo = True Then
                        Return True
                    End If
                End If
            End If
        End If

        ' False when nothing on the sale or the PLU being entered demands a mobile number.
        Return False
    End Function
    '************************************************************************************************

    Public Function CompulsoryTables(ByVal objSecurity As cClerkSecurityRec, ByVal objCurrentPlu As cPLURec, ByVal objEcrRec As cEcrRec) As Boolean
        ' Returns True when a table must be chosen before continuing. Unlike the number checks, it
        ' looks at no printer flags and at no existing table entry. objEcrRec must be set, and
        ' eNoCompulsoryTables disables the rule.
        If objEcrRec.Flag3(cEcrRec.eFlags3.eNoCompulsoryTables) = True Then Return False
        If objSecurity Is Nothing Then Return False

        'get this clerk's level of security
        Dim bOverideSeatArea As Boolean = False
        Dim bClerkHasSecurity As Boolean = False
        ' The terminal's CompulsoryTables mode decides who controls the rule. Under
        ' eClerkSecurityControl and any unlisted value, the clerk's m_bCompulsoryTables applies
        ' and the seating area is consulted. eTablesCompulsory forces the rule on but skips the
        ' seating area. eTablesNotCompulsory leaves bClerkHasSecurity False, so the method returns
        ' False.
        Select Case objEcrRec.CompulsoryTables
            Case cEcrRec.eCompulsoryTables.eClerkSecurityControl
                bOverideSeatArea = False
                bClerkHasSecurity = objSecurity.m_bCompulsoryTables
            Case cEcrRec.eCompulsoryTables.eTablesCompulsory
                bOverideSeatArea = True
                bClerkHasSecurity = True
            Case cEcrRec.eCompulsoryTables.eTablesNotCompulsory
                bOverideSeatArea = True
                bClerkHasSecurity = False
            Case Else
                bOverideSeatArea = False
                bClerkHasSecurity = objSecurity.m_bCompulsoryTables
        End Select

        If bClerkHasSecurity = True Then
            'get the seating area
            Dim lThisSeatingArea As Long
            ' The transaction's own seating area wins when it is positive; otherwise the terminal
            ' default is used. Example: with SeatingArea 0 and DefaultSeatArea 2, area 2 is looked
            ' up.
            If Me.SeatingArea > 0 Then
                lThisSeatingArea = Me.SeatingArea
            Else : lThisSeatingArea = objEcrRec.DefaultSeatArea
            End If

            'if not overiding then check the seatingarea next
            If bOverideSeatArea = False Then
                ' Only a positive area number is looked up. When both values are zero, no seating
                ' area can demand a table.
                If lThisSeatingArea > 0 Then
                    Dim cDb As New cSeatingAreas
                    Dim SeatingArea As cSeatingAreasRec = cDb.FindCache(lThisSeatingArea)
                    If SeatingArea IsNot Nothing Then
                        If SeatingArea.CompulsoryTables = True Then Return True   'gonna need a table then
                    End If
                End If
            End If

            'now check the plu
            'now check items for plu & sgr cyste
            If Me.TrackType = cTransaction.eTrackType.eClerk Then
                ' Line and PLU checks run only for clerk-tracked sales. For table or tab tracking,
                ' the result rests on the seating area alone. Under eTablesCompulsory, which skips
                ' the area, such sales therefore get False.
                Dim cSgDb As New cSalesGroups
                Dim SalesGroup As New cSalesGroupRec
                Dim cMgDb As New cMajorGroups
                Dim MajorGroup As New cMajorGroupRec
                Dim cPluDb As New cPlu
                Dim Plu As cPluRec

                'check transaction  ... 
                If Me.TransItems IsNot Nothing Then
                    If Me.TransItems.Items IsNot Nothing Then
                        ' Every live PLU line is examined in list order, and the first one that
                        ' demands a table returns True.
                        For Each oTrItem As cTransItem In Me.TransItems.Items
                            If oTrItem IsNot Nothing Then
                                If oTrItem.ErrorCorrected = False Then
                                    If oTrItem.LineType = cTransItem.eLineTypes.ePLU Then

                                        'check plu 
                                        Plu = cPluDb.FindCache(oTrItem.Offset)
                                        ' Offset is the key used to find the line's PLU record.
                                        ' The PLU's own flag is checked before its sales and major
                                        ' groups, and any one of the three demanding a table
                                        ' returns True.
                                        If Plu IsNot Nothing Then
                                            If Plu.CompulsoryTables = True Then
                                                Return True
                                            End If
                                        End If

                                        'check salesgroup
                                        SalesGroup = cSgDb.FindCache(oTrItem.SalesGroup)
                                        If SalesGroup IsNot Nothing Then
                                            If SalesGroup.CompulsoryTables = True Then
                                                Return True
                                            End If
                                        End If

                                        'try major group
                                        MajorGroup = cMgDb.FindCache(oTrItem.MajorGroup)
                                        If MajorGroup IsNot Nothing Then
                                            If MajorGroup.CompulsoryTables = True Then
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                'finally check the current plu
                If objCurrentPlu IsNot Nothing Then
                    ' The PLU being entered is checked in the same order: the PLU itself, then its
                    ' sales group, then the major group named by that sales group record. The
                    ' major group is therefore only reached when the sales group is found.
                    If objCurrentPlu.CompulsoryTables = True Then
                        Return True
                    Else
                        SalesGroup = cSgDb.FindCache(objCurrentPlu.m_iSalesGroup)
                        If SalesGroup IsNot Nothing Then
                            If SalesGroup.CompulsoryTables = True Then
                                Return True
                            Else
                                'try major group
                                MajorGroup = cMgDb.FindCache(SalesGroup.m_iMajorGroup)
                                If MajorGroup IsNot Nothing Then
                                    If MajorGroup.CompulsoryTables = True Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Example: mode eClerkSecurityControl with the clerk flag on, seating area 2 not
        ' compulsory, a sale tracked by clerk, and no line or PLU flagged. Every test falls
        ' through, so the result is False.
        Return False
    End Function

    '************************************************************************************************
    'CHANGE & MEDIA CONTROL
    '************************************************************************************************
    Public Function ChangeMedia(ByVal MediaRec As cMediaRec) As cMediaRec
        ' Chooses the media record whose change rules apply to this payment. The scan keeps
        ' overwriting ReturnMediaReqd, so the last live media line whose media gives change wins.
        ' Media with m_bNoChangeGiven set are passed over.
        Dim ReturnMediaReqd As cMediaRec = Nothing
        Dim cMDb As New cMedia
        Dim oMedia As cMediaRec

        'see if any of the items chosen cannot give change
        If Me.TransItems IsNot Nothing Then
            If Me.TransItems.Items IsNot Nothing Then
                For Each oTrItem As cTransItem In Me.TransItems.Items
                    If oTrItem IsNot Nothing Then
                        If oTrItem.ErrorCorrected = False Then
                            If oTrItem.LineType = cTransItem.eLineTypes.eMedia Then
                                ' For media lines, Offset is the key used to find the media
                                ' record.
                                oMedia = cMDb.FindCache(oTrItem.Offset)
                                If oMedia IsNot Nothing Then
                                    If oMedia.m_bNoChangeGiven = False Then
                                        ReturnMediaReqd = oMedia
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' When no tendered media on the sale can give change, the media being tendered now is
        ' used. MediaRec must then be set, because its m_lChangeMedia is read next.
        If ReturnMediaReqd Is Nothing Then ReturnMediaReqd = MediaRec

        'Make sure it obeys the change linkage
        If ReturnMediaReqd.m_lChangeMedia > 0 Then
            ' A positive m_lChangeMedia redirects change to the linked media, and the link is
            ' followed only once. Example: if the last change-giving line is media 3 with
            ' m_lChangeMedia 1, the result is the cached record for media 1. With m_lChangeMedia
            ' 0, media 3 itself is returned.
            ReturnMediaReqd = cMDb.FindCache(ReturnMediaReqd.m_lChangeMedia)
        Else
            Return ReturnMediaReqd
        End If

        Return ReturnMediaReqd
    End Function

    ''' <summary>
    ''' Removes seat numbers from the lines of every transaction in m_collTransactions,
    ''' error-corrected lines included. It then sets CurrentSeatNo to 0, which happens even when the
    ''' collection is Nothing.
    ''' </summary>
    Public Sub ClearSeatAllocation()
        If m_collTransactions IsNot Nothing Then
            If m_collTransactions.Items IsNot Nothing Then
                For Each TransItems As cTransactionItems In m_collTransactions.Items
                    For Each oItem As cTransItem In TransItems.Items.Items
                        If oItem IsNot Nothing Then
                            ' Only positive seat numbers are written back.
                            If oItem.SeatNo > 0 Then oItem.SeatNo = 0
                        End If
                    Next
                Next
            End If
        End If
        Me.CurrentSeatNo = 0
    End Sub

    ''' <summary>
    ''' True when the current transaction holds a live paid-out line. Error-corrected lines are
    ''' ignored, and the scan stops at the first match. Other transactions in m_collTransactions are
    ''' not consulted.
    ''' </summary>
    Public ReadOnly Property IsPaidOut() As Boolean
        Get
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                If oItem.LineType = cTransItem.eLineTypes.ePaidOut Then Return True
                            End If
                        End If
                    Next
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True only when the current transaction has a live eDRSPaidOut line and the live lines
    ''' flagged AddToSubTotal sum to less than zero. Example: lines of 2.50 and -5.00 plus a DRS
    ''' paid-out line total -2.50, which gives True. The same lines without the paid-out line give
    ''' False.
    ''' </summary>
    Public Function IsDRSNegatvieSale() As Boolean
        Dim dTotalValue As Decimal = 0
        Dim bDRSPaidOut As Boolean = False
        If Me.TransItems IsNot Nothing Then
            If Me.TransItems.Items IsNot Nothing Then
                For Each oItem As cTransItem In Me.TransItems.Items
                    If oItem IsNot Nothing Then
                        If oItem.ErrorCorrected = False Then
                            ' The whole list is always walked because the total needs every line.
                            ' The paid-out line adds to the total only if it is also flagged
                            ' AddToSubTotal.
                            If oItem.LineType = cTransItem.eLineTypes.eDRSPaidOut Then bDRSPaidOut = True
                            If oItem.AddToSubTotal = True Then
                                dTotalValue += oItem.TotalValue
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' An empty or fully corrected transaction sums to zero and so returns False.
        If bDRSPaidOut = True And dTotalValue < 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Same scan as IsPaidOut, looking for a live eDepositReceived line in the current transaction
    ''' only.
    ''' </summary>
    Public ReadOnly Property IsDepositTaken() As Boolean
        Get
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                If oItem.LineType = cTransItem.eLineTypes.eDepositReceived Then Return True
                            End If
                        End If
                    Next
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Same scan, looking for a live eLedgerSettleMent line; error-corrected settlements do not
    ''' count.
    ''' </summary>
    Public ReadOnly Property IsLedgerSettlement() As Boolean
        Get
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                If oItem.LineType = cTransItem.eLineTypes.eLedgerSettleMent Then Return True
                            End If
                        End If
                    Next
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Same scan, looking for a live ePaidIn line in the current transaction.
    ''' </summary>
    Public ReadOnly Property IsPaidIn() As Boolean
        Get
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                If oItem.LineType = cTransItem.eLineTypes.ePaidIn Then Return True
                            End If
                        End If
                    Next
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sums quantities for the subtotal count without filtering out error-corrected lines. With
    ''' bAllTransactions it walks every transaction in m_collTransactions, otherwise only the
    ''' current one, and cashed-off transactions are never left out.
    ''' </summary>
    Public Function SubTotalItemCountWithCorrections(ByVal bAllTransactions As Boolean) As Long
        Dim iPluCount As Long = 0

        If bAllTransactions = True Then
            If m_collTransactions IsNot Nothing Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each TransItems As cTransactionItems In m_collTransactions.Items
                        'add plu count
                        For Each oItem As cTransItem In TransItems.Items.Items
                            If oItem IsNot Nothing Then
                                ' Media lines always count; other lines count only when flagged
                                ' AddToSubTotal. The Else makes the two tests exclusive, so a
                                ' media line adds its quantity once. Example: a PLU of quantity 2
                                ' flagged AddToSubTotal plus one media line of quantity 1 gives 3.
                                If oItem.LineType = cTransItem.eLineTypes.eMedia Then
                                    iPluCount += oItem.Quantity
                                Else
                                    If oItem.AddToSubTotal = True Then iPluCount += oItem.Quantity
                                End If
                            End If
                        Next

                    Next
                End If
            End If
        Else
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            ' The same rule is applied to the current transaction's lines alone.
                            If oItem.LineType = cTransItem.eLineTypes.eMedia Then
                                iPluCount += oItem.Quantity
                            Else
                                If oItem.AddToSubTotal = True Then iPluCount += oItem.Quantity
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return iPluCount
    End Function

    ''' <summary>
    ''' Adds the Quantity of every line flagged AllowErrorCorrect, whether or not it is already
    ''' corrected. Cashed-off transactions are not skipped when bAllTransactions is set.
    ''' </summary>
    Public Function ItemsThatCanBeCorrected(ByVal bAllTransactions As Boolean) As Long
        Dim iPluCount As Long = 0
        If bAllTransactions = True Then
            If m_collTransactions IsNot Nothing Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each TransItems As cTransactionItems In m_collTransactions.Items
                        'add plu count
                        For Each oItem As cTransItem In TransItems.Items.Items
                            If oItem IsNot Nothing Then
                                If oItem.AllowErrorCorrect = True Then iPluCount += oItem.Quantity
                            End If
                        Next
                    Next
                End If
            End If
        Else
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.AllowErrorCorrect = True Then iPluCount += oItem.Quantity
                        End If
                    Next
                End If
            End If
        End If
        Return iPluCount
    End Function

    ''' <summary>
    ''' Sums the Quantity of live PLU lines. With bAllTransactions, each transaction in
    ''' m_collTransactions is walked, and with bDontIncludeCashedOffSales those marked CashedOff are
    ''' left out.
    ''' </summary>
    Public Function PluCount(ByVal bAllTransactions As Boolean, ByVal bDontIncludeCashedOffSales As Boolean) As Long
        Dim iPluCount As Long = 0
        Dim bInclude As Boolean

        If bAllTransactions = True Then
            ' Any exception while walking the collection is swallowed, so the count gathered up to
            ' that point is returned. The current-transaction branch has no such guard.
            Try
                If m_collTransactions IsNot Nothing Then
                    If m_collTransactions.Items IsNot Nothing Then
                        For Each TransItems As cTransactionItems In m_collTransactions.Items
                            'make sure we do not include cash off
                            bInclude = True
                            If bDontIncludeCashedOffSales = True Then
                                If TransItems.CashedOff = True Then bInclude = False
                            End If

                            If bInclude = True Then
                                'add plu count
                                For Each oItem As cTransItem In TransItems.Items.Items
                                    If oItem IsNot Nothing Then
                                        If oItem.ErrorCorrected = False Then
                                            If oItem.LineType = cTransItem.eLineTypes.ePLU Then iPluCount += oItem.Quantity
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try
        Else
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                If oItem.LineType = cTransItem.eLineTypes.ePLU Then iPluCount += oItem.Quantity
                            End If
                        End If
                    Next
                End If
            End If
        End If

        Return iPluCount
    End Function

    ''' <summary>
    ''' Sums by Quantity the live lines flagged AddToSubTotal in the current transaction only; media
    ''' lines are not added separately here. Me.TransItems must be set, because it is not checked
    ''' for Nothing.
    ''' </summary>
    Public Function SubTotalItemCount() As Long
        Dim lPluCount As Long = 0
        For Each oItem As cTransItem In Me.TransItems.Items
            If oItem IsNot Nothing Then
                If oItem.ErrorCorrected = False Then
                    If oItem.AddToSubTotal = True Then lPluCount += oItem.Quantity
                End If
            End If
        Next
        Return lPluCount
    End Function

    ''' <summary>
    ''' Counts live lines for the subtotal, optionally across all transactions and optionally
    ''' leaving out cashed-off ones.
    ''' </summary>
    Public Function SubTotalItemCount(ByVal bAllTransactions As Boolean, ByVal bDontIncludeCashedOffSales As Boolean) As Long
        Dim lPluCount As Long = 0
        Dim bInclude As Boolean

        If bAllTransactions = True Then
            If m_collTransactions IsNot Nothing Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each TransItems As cTransactionItems In m_collTransactions.Items
                        'make sure we do not include cash off
                        bInclude = True
                        If bDontIncludeCashedOffSales = True Then
                            If TransItems.CashedOff = True Then bInclude = False
                        End If

                        If bInclude = True Then
                            'add plu count
                            For Each oItem As cTransItem In TransItems.Items.Items
                                If oItem IsNot Nothing Then
                                    If oItem.ErrorCorrected = False Then
                                        ' The two tests are independent, so a media line that is
                                        ' also flagged AddToSubTotal adds its quantity twice.
                                        ' Example: a PLU of quantity 2 flagged AddToSubTotal and
                                        ' an unflagged media line of quantity 1 give 3. If the
                                        ' media line were flagged as well, the count would be 4.
                                        If oItem.AddToSubTotal = True Then lPluCount += oItem.Quantity
                                        If oItem.LineType = cTransItem.eLineTypes.eMedia Then lPluCount += oItem.Quantity
                                    End If
                                End If
                            Next
                        End If

                    Next
                End If
            End If
        Else
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                ' The current transaction follows the same two independent tests;
                                ' cashed-off filtering does not apply to it.
                                If oItem.AddToSubTotal = True Then lPluCount += oItem.Quantity
                                If oItem.LineType = cTransItem.eLineTypes.eMedia Then lPluCount += oItem.Quantity
                            End If
                        End If
                    Next
                End If
            End If
        End If

        Return lPluCount
    End Function

    ''' <summary>
    ''' Same count as the two-argument overload, except that lines of type exCludeItem are left out
    ''' before any other test.
    ''' </summary>
    Public Function SubTotalItemCount(ByVal bAllTransactions As Boolean, ByVal bDontIncludeCashedOffSales As Boolean, ByVal exCludeItem As cTransItem.eLineTypes) As Long
        Dim lPluCount As Long = 0
        Dim bInclude As Boolean
        Dim bDoAdd As Boolean

        If bAllTransactions = True Then
            If m_collTransactions IsNot Nothing Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each TransItems As cTransactionItems In m_collTransactions.Items
                        'make sure we do not include cash off
                        bInclude = True
                        If bDontIncludeCashedOffSales = True Then
                            If TransItems.CashedOff = True Then bInclude = False
                        End If

                        If bInclude = True Then
                            'add plu count
                            For Each oItem As cTransItem In TransItems.Items.Items
                                If oItem IsNot Nothing Then
                                    bDoAdd = True
                                    ' Nothing converts to the enum's zero value, so passing that
                                    ' value means no exclusion. A line type whose value is zero
                                    ' cannot be excluded this way.
                                    If exCludeItem <> Nothing Then
                                        If oItem.LineType = exCludeItem Then bDoAdd = False
                                    End If
                                    If bDoAdd = True Then
                                        If oItem.ErrorCorrected = False Then
                                            If oItem.AddToSubTotal = True Then lPluCount += oItem.Quantity
                                            If oItem.LineType = cTransItem.eLineTypes.eMedia Then lPluCount += oItem.Quantity
                                        End If
                                    End If
                                End If
                            Next
                        End If

                    Next
                End If
            End If
        Else
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            bDoAdd = True
                            If exCludeItem <> Nothing Then
                                ' An excluded line is skipped whether live or corrected, so it
                                ' adds nothing even if it is a media line.
                                If oItem.LineType = exCludeItem Then bDoAdd = False
                            End If
                            If bDoAdd = True Then
                                If oItem.ErrorCorrected = False Then
                                    If oItem.AddToSubTotal = True Then lPluCount += oItem.Quantity
                                    If oItem.LineType = cTransItem.eLineTypes.eMedia Then lPluCount += oItem.Quantity
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        Return lPluCount
    End Function

    ''' <summary>
    ''' Counts live eTrackStoreMarker lines at one per line, regardless of Quantity. It can run
    ''' across all transactions and can leave out cashed-off ones.
    ''' </summary>
    Public Function StoredCount(ByVal bAllTransactions As Boolean, ByVal bDontIncludeCashedOffSales As Boolean) As Long
        Dim iPluCount As Long = 0
        Dim bInclude As Boolean

        If bAllTransactions = True Then
            If m_collTransactions IsNot Nothing Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each TransItems As cTransactionItems In m_collTransactions.Items
                        'make sure we do not include cash off
                        bInclude = True
                        If bDontIncludeCashedOffSales = True Then
                            If TransItems.CashedOff = True Then bInclude = False
                        End If

                        If bInclude = True Then
                            'add plu count
                            For Each oItem As cTransItem In TransItems.Items.Items
                                If oItem IsNot Nothing Then
                                    If oItem.ErrorCorrected = False Then
                                        ' Only the marker line type is counted. Every other line,
                                        ' including PLU and media lines, adds nothing.
                                        If oItem.LineType = cTransItem.eLineTypes.eTrackStoreMarker Then iPluCount += 1
                                    End If
                                End If
                            Next
                        End If

                    Next
                End If
            End If
        Else
            If Me.TransItems IsNot Nothing Then
                If Me.TransItems.Items IsNot Nothing Then
                    For Each oItem As cTransItem In Me.TransItems.Items
                        If oItem IsNot Nothing Then
                            If oItem.ErrorCorrected = False Then
                                If oItem.LineType = cTransItem.eLineTypes.eTrackStoreMarker Then iPluCount += 1
                            End If
                        End If
                    Next
                End If
            End If
        End If

        Return iPluCount
    End Function

End Class
