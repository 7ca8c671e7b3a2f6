' Holds one modifier row read by InitFromDatabase and returns its values through getters that
' correct out-of-range values when read and write the correction back into the field.
Imports CustomControl
Public Class cModifiersRec
   Private m_iModifierNo As Integer
   Private m_szDescription As String
   Private m_dModFactor As Double

   Private m_szItemPrefix As String
   Private m_szItemSuffix As String

   Public Sub New()

   End Sub

   Public ReadOnly Property ModifierNo() As Integer
      Get
         ' A stored 0 or negative number is read as 1.
         If m_iModifierNo < 1 Then m_iModifierNo = 1
         Return m_iModifierNo
      End Get
   End Property

   Public ReadOnly Property ItemPrefix() As String
      Get
         If m_szItemPrefix Is Nothing Then m_szItemPrefix = String.Empty
         Return m_szItemPrefix
      End Get
   End Property

   Public ReadOnly Property ItemSuffix() As String
      Get
         If m_szItemSuffix Is Nothing Then m_szItemSuffix = String.Empty
         Return m_szItemSuffix
      End Get
   End Property


   Public ReadOnly Property Factor() As Double
      Get
         ' Only negative factors are replaced, so a stored 0 is returned as 0.
         If m_dModFactor < 0 Then m_dModFactor = 1.0#
         Return m_dModFactor
      End Get
   End Property

   Public ReadOnly Property Description() As String
      Get
         If m_szDescription Is Nothing Then m_szDescription = String.Empty
         ' A modifier above 1 with a blank description reads as, e.g., "Modifier 3", while
         ' modifier 1, including a stored 0 raised to 1, keeps an empty description.
         If ModifierNo > 1 Then
            If m_szDescription.Length = 0 Then
               m_szDescription = "Modifier " & CStr(ModifierNo)
            End If
         End If
         Return m_szDescription
      End Get
   End Property


   Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
      m_iModifierNo = dbRec.IntValue("ModifierNo")
      m_szDescription = dbRec.StringValue("Description")
      m_dModFactor = dbRec.DoubleValue("Factor")
      m_szItemPrefix = dbRec.StringValue("ItemPrefix")
      m_szItemSuffix = dbRec.StringValue("ItemSuffix")
   End Sub

End Class
