''' <summary>
''' Table class for ExternalDevices, one row per device type holding the settings of
''' cExternalDevicesRec (which writes them in UpdateDatabase).
''' </summary>
Public Class cExternalDevices
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        TableName = "ExternalDevices"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eExternalDevices, "External Devices", "frmExternalDevices", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' These column names must match cExternalDevicesRec.InitFromDatabase and UpdateDatabase.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("DeviceType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "DeviceType")
            AddField("CommsMode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CommsMode")
            AddField("ComPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ComPort")
            AddField("BaudRate", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "BaudRate")
            AddField("DTREnable", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "DTREnable")
            AddField("RTSEnable", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "RTSEnable")
            AddField("CardTagAsHex", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "CardTagAsHex")
            AddField("Parity", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Parity")
            AddField("StopBits", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "StopBits")
            AddField("HandShake", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "HandShake")
            AddField("DataBits", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DataBits")
            AddField("IPAddress", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "IPAddress")
            AddField("IPPort", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "IPPort")
            AddField("LongData1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "LongData1")
            AddField("StringData1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, "StringData1")
            AddField("ComboData1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ComboData1")
            AddField("USBPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "USBPort")
            AddField("CDPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CDPort")
            AddField("OPOSPort", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, "OPOSPort")
            AddField("AuthenticationKey", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, "AuthenticationKey")
            AddField("KeyType1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyType1")
            AddField("KeyNumber1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyNumber1")
            AddField("ReadBlockNumber1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReadBlockNumber1")
            AddField("ReadSector1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReadSector1")
            AddField("ReadStartPosition", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReadStartPosition")
            AddField("ReadLength", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReadLength")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields(0) As String
            szFields(0) = "DeviceType"
            AddIndex(1, szFields, False)
        End If
    End Sub

    ''' <summary>
    ''' The stored settings of one device type, read from the table. m_bFound tells whether a row
    ''' exists; without one the record has only its device type set and comms mode eNONE.
    ''' </summary>
    Public Function GetDeviceRec(ByVal eDeviceType As cExternalDevicesRec.eDeviceType) As cExternalDevicesRec
        Dim objRec As New cExternalDevicesRec
        objRec.m_eDeviceType = eDeviceType

        If Open("Select * From " & TableName & " Where DeviceType=" & CInt(eDeviceType), True) Then
            If Not EOF Then
                objRec.InitFromDatabase(Me)
                objRec.m_bFound = True
            End If
        End If
        Close()
        Return objRec
    End Function
End Class
