''' <summary>
''' Writes link command records to a file through cSalesFileWriter, one line per command: the
''' command number, Chr(31) (ASCII unit separator), then the payload. The constructor stores the
''' terminal, session, business date, command and terminal record; Open then creates the writer and
''' picks the file type from the terminal record. AddLine writes only while a writer exists, and
''' Close or Cancel finishes the file and drops the writer. RecordEOS and
''' RecordPaymentSenseCloudInterface build a payload, call Open and add one line, leaving the file
''' open until the caller runs Close or Cancel.
''' </summary>
Public Class cPosLinkCommandFile
    Public Enum eNumPosLinkCommands
        eUnknown = 0
        ePaidOut = 1
        ePaidIn = 2
        eOpenTracks = 3 'DEFFERED SALES
        eWebVoucherFail = 4
        eEndOfSession = 5
        eWebVoucherFailGBK = 6
        eCompItem = 7
        eDeleteOpenTracks = 8
        eEFTInfo = 9
        eOpenTracksAtEOD = 10
        eSendExchangeRates = 11
        eOpenTracksDetail = 12
        eSendDeviceInfo = 13
    End Enum

    Private m_szAppPath As String = String.Empty
    Private m_iTerminalNo As Integer = 0
    Private m_iSessionNo As Integer = 0
    Private m_dtBusDate As Date
    Private m_objRenvaDexSendFile As cSalesFileWriter
    Private m_eCommand As eNumPosLinkCommands
    Private m_objThisEcr As cECRRec

    Public ReadOnly Property RenvaDexSendFile() As cSalesFileWriter
        Get
            Return Me.m_objRenvaDexSendFile
        End Get
    End Property
    ''' <summary>
    ''' Uses the hand-held type when the terminal record's SendSalesToTerminal is above 0, and the
    ''' ordinary sales type otherwise or when there is no terminal record. Each call replaces any
    ''' writer already held.
    ''' </summary>
    Public Function Open() As Boolean
        Dim bOK As Boolean
        Dim eType As cSalesFileWriter.eNumType = cSalesFileWriter.eNumType.eUnknown

        eType = cSalesFileWriter.eNumType.eSalesDataToSend
        If (Not (Me.m_objThisEcr Is Nothing)) Then
            If (Me.m_objThisEcr.SendSalesToTerminal > 0) Then
                eType = cSalesFileWriter.eNumType.eHandHeldSalesToSend
            End If
        End If

        Me.m_objRenvaDexSendFile = New cSalesFileWriter(eType, Me.m_szAppPath, Me.m_dtBusDate, Me.m_iTerminalNo, Me.m_iSessionNo, "cmd")

        bOK = Me.m_objRenvaDexSendFile.OpenFile
        Return (bOK)
    End Function
    Public Sub AddLine(ByVal szData As String)
        Dim szLine As String

        If Not (Me.m_objRenvaDexSendFile Is Nothing) Then
            ' E.g. command ePaidOut with data "ABC" writes "1", then Chr(31), then "ABC".
            szLine = CStr(Me.m_eCommand) & Chr(31) & szData
            Me.m_objRenvaDexSendFile.WriteLine(szLine)
        End If
    End Sub
    Public Sub Close()
        If Not (Me.m_objRenvaDexSendFile Is Nothing) Then
            Me.m_objRenvaDexSendFile.CloseFile()
            Me.m_objRenvaDexSendFile = Nothing
        End If
    End Sub
    Public Sub Cancel()
        If Not (Me.m_objRenvaDexSendFile Is Nothing) Then
            Me.m_objRenvaDexSendFile.CancelFile()
            Me.m_objRenvaDexSendFile = Nothing
        End If
    End Sub

    Public Sub New(ByVal szAppPath As String, ByVal iTerminalNo As Integer, ByVal dtBusDate As Date, ByVal eCommand As eNumPosLinkCommands, ByVal objThisEcr As cECRRec, ByVal iSessionNo As Integer)
        Me.m_szAppPath = szAppPath
        Me.m_iTerminalNo = iTerminalNo
        Me.m_dtBusDate = dtBusDate
        Me.m_eCommand = eCommand
        Me.m_objThisEcr = objThisEcr
        Me.m_iSessionNo = iSessionNo
    End Sub
    ''' <summary>
    ''' Payload fields are separated by Chr(31) and end with one. Returns True only when the file
    ''' opened and the line was added, and False for Nothing input.
    ''' </summary>
    Public Function RecordPaymentSenseCloudInterface(ByVal objRec As cInterfaces.cPaymentSenseCloud) As Boolean
        Dim bOK As Boolean
        Dim szCommand As String

        If (Not (objRec Is Nothing)) Then
            szCommand = CStr(33) & Chr(31) & _
            objRec.URL & Chr(31) & _
            CStr(objRec.TimeOut) & Chr(31) & _
            objRec.APIKey & Chr(31)

            If (Me.Open) Then
                Me.AddLine(szCommand)
                bOK = True
            End If
        End If

        Return bOK
    End Function
    Public Function RecordEOS(ByVal iEOSType As Integer, ByVal szSessionGUID As String, ByVal szLocationCode As String, ByVal iCurrentSessionNo As Integer, ByVal iNewSessionNo As Integer, ByVal iTillNo As Integer, ByVal dtBusDate As Date, ByVal arrSucessTills As ArrayList, ByVal bOnThisTerminal As Boolean, ByVal bSesssionsFromTill As Boolean) As Boolean
        Dim bOK As Boolean = False
        Dim szCommand As String
        Dim szSuccessTills As String = String.Empty

        ' Despite the comment, the current session number is written as 0 unless sessions come
        ' from a till.
        If Not (bSesssionsFromTill) Then   'IF SESSIONS ARE FROM A TILL, THEN WE DON'T NEED TO SAVE THE ACTUAL SESSION NUMBER
            iCurrentSessionNo = 0
        End If

        szCommand = iEOSType.ToString & Chr(31) & _
        szSessionGUID & Chr(31) & _
        szLocationCode & Chr(31) & _
        CStr(iCurrentSessionNo) & Chr(31) & _
        iTillNo.ToString & Chr(31) & _
        CStr(dtBusDate.Day) & Chr(31) & _
        CStr(dtBusDate.Month) & Chr(31) & _
        CStr(dtBusDate.Year) & Chr(31)

        'LOAD UP LIST OF SUCCESSFUL TILLS SEPARATED BY STX CHARACTERS
        If (Not (arrSucessTills Is Nothing)) AndAlso (arrSucessTills.Count > 0) Then
            ' Items are read late-bound, so each one must expose EcrNo at run time; e.g. tills 3
            ' and 7 become "3", Chr(2), "7".
            For Each objTill As Object In arrSucessTills
                If (szSuccessTills.Length > 0) Then szSuccessTills = szSuccessTills & Chr(2)
                szSuccessTills = szSuccessTills & objTill.EcrNo
            Next
        End If
        szCommand = szCommand & szSuccessTills & Chr(31)

        ' Only till-driven sessions append the new session number and the two flags; otherwise the
        ' line ends after the till list.
        If (bSesssionsFromTill) Then
            szCommand = szCommand & iNewSessionNo & Chr(31)
            szCommand = szCommand & CStr(bOnThisTerminal) & Chr(31)
            szCommand = szCommand & CStr(bSesssionsFromTill) & Chr(31)
        End If

        If (Me.Open) Then
            Me.AddLine(szCommand)
            bOK = True
        End If

        Return bOK
    End Function

End Class
