Imports System.Collections.Generic
Imports System.Xml

''' <summary>
''' Flattens a document into lists of values keyed by a lower-cased backslash path. The root
''' element is left out. For example, &lt;a&gt;&lt;b x="1"&gt;t&lt;/b&gt;&lt;/a&gt; gives "\b\"
''' = "t" and "\b\x" = "1".
''' </summary>
Public Class cSimpleXmlDecoder

    Public Class DecodeResult
        Public m_bError As Boolean
        Public m_szError As String = ""
    End Class

    Public Class NodeValues
        ''' <summary>
        ''' Values are kept in document order. Repeated elements append to the same list, and an
        ''' index picks one of them.
        ''' </summary>
        Public d As New List(Of String)

        Sub AddItem(ByVal szVal As String)
            d.Add(szVal)
        End Sub

        Function GetString(ByVal iIndex As Integer) As String

            ' An index past the end gives "" instead of throwing.
            If d.Count > iIndex Then

                Return d.Item(iIndex)

            Else

                Return ""

            End If

        End Function

    End Class

    Private m_szXML As String = ""

    Private m_arrNodes As New System.Collections.Generic.Dictionary(Of String, NodeValues)

    Private Sub AddNodeVal(ByRef arrNodes As Dictionary(Of String, NodeValues), ByVal szKey As String, ByVal szVal As String)

        Dim NodeVals As NodeValues

        ' Keys are stored in lower case, so lookups through GetNode ignore case.
        If arrNodes.ContainsKey(szKey.ToLower) Then
            NodeVals = arrNodes(szKey.ToLower)
        Else
            NodeVals = New NodeValues
            arrNodes.Add(szKey.ToLower, NodeVals)
        End If

        NodeVals.AddItem(szVal)

    End Sub

    Private Sub GetNodes(ByVal szPath As String, ByRef objDocEle As XmlNode, ByRef arrNodes As Dictionary(Of String, NodeValues))

        For Each objNode As XmlNode In objDocEle.ChildNodes

            Dim sznNodeName As String = szPath & objnode.Name & "\"

            If objNode.Attributes IsNot Nothing Then

                For Each objAttr As XmlAttribute In objNode.Attributes
                    AddNodeVal(arrNodes, sznNodeName & objAttr.Name, objAttr.Value)
                Next

            End If

            Select Case objNode.NodeType
                Case XmlNodeType.Attribute
                Case XmlNodeType.Element
                    ' InnerText joins the text of all descendants, so a parent's value
                    ' contains the text of all its children.
                    AddNodeVal(arrNodes, sznNodeName, objNode.InnerText)

                Case XmlNodeType.Text
            End Select

            GetNodes(sznNodeName, objNode, arrNodes)
        Next

    End Sub

    Function GetString(ByVal szNode As String, ByVal iArrIndex As Integer) As String

        Dim Node As NodeValues = GetNode(szNode)

        If Not Node Is Nothing Then

            Return Node.GetString(iArrIndex)

        Else

            Return String.Empty

        End If

    End Function

    Function GetNode(ByVal szNode As String) As NodeValues
        Dim NodeVal As NodeValues = Nothing

        If m_arrNodes.ContainsKey(szNode.ToLower) Then
            NodeVal = m_arrNodes(szNode.ToLower)
        End If


        ' This fallback lets callers leave off the trailing backslash. "\b" then finds the
        ' element value stored under "\b\".
        If (NodeVal Is Nothing) AndAlso m_arrNodes.ContainsKey(szNode.ToLower & "\") Then
            NodeVal = m_arrNodes(szNode.ToLower & "\")
        End If


        Return NodeVal
    End Function

    Function Decode(ByVal szXML As String) As DecodeResult

        Dim objRes As New DecodeResult

        Me.m_szXML = szXML

        Dim objXML As New System.Xml.XmlDocument
        ' With no resolver, external resources that the document refers to are not fetched.
        objXML.XmlResolver = Nothing

        ' A parse failure is reported in the result instead of being thrown, and no values are
        ' added.
        Try
            objXML.LoadXml(szXML)
        Catch ex As Exception
            objRes.m_bError = True
            objRes.m_szError = ex.Message
            objXML = Nothing
        End Try

        If Not objXML Is Nothing Then

            Dim objDocEle As XmlElement = objXML.DocumentElement

            If Not objDocEle Is Nothing Then

                GetNodes("\", objDocEle, m_arrNodes)

            End If

        End If

        Return objRes

    End Function

End Class
