' Json-serializable pairing of a new transaction item with its original.
Imports Newtonsoft.Json

<Serializable()> <JsonObjectAttribute(MemberSerialization.Fields)>
Public Class cTransferItems
    Public m_objNewItem As cTransItem
    Public m_objOriginalItem As cTransItem
End Class
