' Stands in for the OPOS cash drawer control object (ProgID Opos.CashDrawer): a drawer with no
' till. OpenDrawer opens it; CloseDrawer is the cashier pushing it shut.

Imports System.Runtime.InteropServices

Namespace Opos

    <ProgId("Opos.CashDrawer")>
    Public Class OposCashDrawer
        Inherits OposDevice

        Private m_bOpened As Boolean
        Private m_iOpenCount As Integer

        Public ReadOnly Property DrawerOpened() As Boolean
            Get
                Return m_bOpened
            End Get
        End Property

        ''' <summary>
        ''' How many times OpenDrawer opened the drawer.
        ''' </summary>
        Public ReadOnly Property OpenCount() As Integer
            Get
                Return m_iOpenCount
            End Get
        End Property

        Public Function OpenDrawer() As Integer
            Dim iRes As Integer = ReadyCode()
            If iRes = OPOS_SUCCESS Then
                m_bOpened = True
                m_iOpenCount += 1
            End If
            Return iRes
        End Function

        Public Sub CloseDrawer()
            m_bOpened = False
        End Sub

    End Class

End Namespace
