' Stands in for the data handling OPOS input devices share (the scanner and card reader stand-ins
' beside this file): reads wait in a queue, DataCount counts them, and enabling data events hands
' the oldest one over, as the device's data event would, then switches data events off again.

Namespace Opos

    Public MustInherit Class OposInputDevice
        Inherits OposDevice

        Private m_arrQueue As New Queue(Of String())
        Private m_bDataEventEnabled As Boolean

        Public Property DecodeData() As Boolean

        Public ReadOnly Property DataCount() As Integer
            Get
                Return m_arrQueue.Count
            End Get
        End Property

        Public Property DataEventEnabled() As Boolean
            Get
                Return m_bDataEventEnabled
            End Get
            Set(ByVal value As Boolean)
                m_bDataEventEnabled = value
                If value AndAlso DeviceEnabled AndAlso m_arrQueue.Count > 0 Then
                    Deliver(m_arrQueue.Dequeue())
                    m_bDataEventEnabled = False
                End If
            End Set
        End Property

        Public Sub ClearInput()
            m_arrQueue.Clear()
        End Sub

        ''' <summary>
        ''' Queues one read as the device would; False when the device is not enabled to read.
        ''' </summary>
        Protected Function AddRead(ByVal arrData() As String) As Boolean
            If DeviceEnabled = False Then Return False
            m_arrQueue.Enqueue(arrData)
            Return True
        End Function

        ''' <summary>
        ''' Puts one read into the device's data properties.
        ''' </summary>
        Protected MustOverride Sub Deliver(ByVal arrData() As String)

    End Class

End Namespace
