''' <summary>
''' Reads values out of a JSON text by dotted path, with names matched ignoring case:
''' "DOTOrder.Order.items" names a member, "DOTOrder.Order.items[2].Qty" a member of the third
''' element of an array. The getters taking (szRoot, x, szField) read szField of element x of the
''' array at szRoot, and those taking (szRoot, szField) read szField of the object at szRoot, so
''' the paths that GetValue hands back can be passed straight in. A missing member, a JSON null
''' or text that is not JSON reads as an empty string, or 0 and False from the typed getters.
''' </summary>
Public Class cSimpleJSONRead

    ''' <summary>
    ''' A member found by GetValue. m_szField is its path. For an array, m_iMaxArray is the index
    ''' of its last element and ArrayFields holds the path of each element in order; otherwise
    ''' m_iMaxArray is -1 and ArrayFields is empty.
    ''' </summary>
    Public Class cFieldRec
        Public m_szField As String = String.Empty
        Public m_iMaxArray As Integer = -1
        Private m_arrArrayFields As New List(Of String)

        Public ReadOnly Property ArrayFields() As List(Of String)
            Get
                Return m_arrArrayFields
            End Get
        End Property
    End Class

    Private m_objRoot As Newtonsoft.Json.Linq.JToken

    ''' <summary>
    ''' Dates and numbers are kept as the text the JSON carries, so "2024-03-05T10:00:00" reads
    ''' back unchanged and 12.50 reads back as "12.50".
    ''' </summary>
    Public Sub New(ByVal szJSON As String)
        m_objRoot = Nothing
        If szJSON IsNot Nothing AndAlso szJSON.Length > 0 Then
            Try
                Using objReader As New Newtonsoft.Json.JsonTextReader(New System.IO.StringReader(szJSON))
                    objReader.DateParseHandling = Newtonsoft.Json.DateParseHandling.None
                    objReader.FloatParseHandling = Newtonsoft.Json.FloatParseHandling.Decimal
                    m_objRoot = Newtonsoft.Json.Linq.JToken.ReadFrom(objReader)
                End Using
            Catch ex As Exception
                m_objRoot = Nothing
            End Try
        End If
    End Sub

#Region "Paths"

    Private Shared Function ElementPath(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As String
        Return szRoot & "[" & CStr(x) & "]." & szField
    End Function

    Private Shared Function MemberPath(ByVal szRoot As String, ByVal szField As String) As String
        Return szRoot & "." & szField
    End Function

    ''' <summary>
    ''' Nothing when any step of the path is missing.
    ''' </summary>
    Private Function Find(ByVal szPath As String) As Newtonsoft.Json.Linq.JToken
        Dim objToken As Newtonsoft.Json.Linq.JToken = m_objRoot
        If objToken Is Nothing OrElse szPath Is Nothing Then Return Nothing

        For Each szPart As String In szPath.Split("."c)
            ' "items[2][0]" is the member "items", then element 2, then element 0 of that.
            Dim arrIndexes() As String = szPart.Split("["c)
            Dim szName As String = arrIndexes(0).Trim()
            If szName.Length > 0 Then
                Dim objObject As Newtonsoft.Json.Linq.JObject = TryCast(objToken, Newtonsoft.Json.Linq.JObject)
                If objObject Is Nothing Then Return Nothing
                objToken = objObject.GetValue(szName, StringComparison.OrdinalIgnoreCase)
                If objToken Is Nothing Then Return Nothing
            End If
            For i As Integer = 1 To arrIndexes.Length - 1
                Dim objArray As Newtonsoft.Json.Linq.JArray = TryCast(objToken, Newtonsoft.Json.Linq.JArray)
                Dim iIndex As Integer = cUtilities.StringToInt(arrIndexes(i).TrimEnd("]"c))
                If objArray Is Nothing OrElse iIndex < 0 OrElse iIndex >= objArray.Count Then Return Nothing
                objToken = objArray(iIndex)
            Next
        Next

        Return objToken
    End Function

    ''' <summary>
    ''' A value's text as the JSON carries it; an object or array gives its JSON text.
    ''' </summary>
    Private Shared Function TokenText(ByVal objToken As Newtonsoft.Json.Linq.JToken) As String
        If objToken Is Nothing OrElse objToken.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return String.Empty
        Dim objValue As Newtonsoft.Json.Linq.JValue = TryCast(objToken, Newtonsoft.Json.Linq.JValue)
        If objValue IsNot Nothing Then
            Return Convert.ToString(objValue.Value, System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return objToken.ToString(Newtonsoft.Json.Formatting.None)
    End Function

#End Region

#Region "Text"

    Default Public ReadOnly Property Item(ByVal szPath As String) As String
        Get
            Return Value(szPath)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As String
        Get
            Return Value(szRoot, x, szField)
        End Get
    End Property

    Public Function Value(ByVal szPath As String) As String
        Return TokenText(Find(szPath))
    End Function

    Public Function Value(ByVal szRoot As String, ByVal szField As String) As String
        Return Value(MemberPath(szRoot, szField))
    End Function

    Public Function Value(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As String
        Return Value(ElementPath(szRoot, x, szField))
    End Function

    ''' <summary>
    ''' True when the member is missing or is a JSON null.
    ''' </summary>
    Public Function ISNull(ByVal szPath As String) As Boolean
        Dim objToken As Newtonsoft.Json.Linq.JToken = Find(szPath)
        Return objToken Is Nothing OrElse objToken.Type = Newtonsoft.Json.Linq.JTokenType.Null
    End Function

#End Region

#Region "Numbers and flags"

    ''' <summary>
    ''' Numbers are read with the invariant culture, as JSON writes them; text that is not a
    ''' number gives 0.
    ''' </summary>
    Public Function GetDouble(ByVal szPath As String) As Double
        Dim dValue As Double = 0
        If Not Double.TryParse(Value(szPath), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValue) Then
            dValue = 0
        End If
        Return dValue
    End Function

    Public Function GetDouble(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As Double
        Return GetDouble(ElementPath(szRoot, x, szField))
    End Function

    ''' <summary>
    ''' A fraction is rounded as CLng rounds it; a number beyond the Long range gives 0.
    ''' </summary>
    Public Function GetLong(ByVal szPath As String) As Long
        Try
            Return CLng(GetDouble(szPath))
        Catch ex As OverflowException
            Return 0
        End Try
    End Function

    Public Function GetLong(ByVal szRoot As String, ByVal szField As String) As Long
        Return GetLong(MemberPath(szRoot, szField))
    End Function

    Public Function GetLong(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As Long
        Return GetLong(ElementPath(szRoot, x, szField))
    End Function

    ''' <summary>
    ''' A number beyond the Integer range gives 0.
    ''' </summary>
    Public Function GetInteger(ByVal szPath As String) As Integer
        Dim lValue As Long = GetLong(szPath)
        If lValue > Integer.MaxValue OrElse lValue < Integer.MinValue Then Return 0
        Return CInt(lValue)
    End Function

    Public Function GetInteger(ByVal szRoot As String, ByVal szField As String) As Integer
        Return GetInteger(MemberPath(szRoot, szField))
    End Function

    Public Function GetInteger(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As Integer
        Return GetInteger(ElementPath(szRoot, x, szField))
    End Function

    ''' <summary>
    ''' true, "true", 1 and "1" give True, as cUtilities.StringToBool reads them.
    ''' </summary>
    Public Function GetBool(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As Boolean
        Return cUtilities.StringToBool(Value(szRoot, x, szField))
    End Function

#End Region

#Region "Arrays"

    ''' <summary>
    ''' Nothing when the member is missing.
    ''' </summary>
    Public Function GetValue(ByVal szPath As String) As cFieldRec
        Dim objToken As Newtonsoft.Json.Linq.JToken = Find(szPath)
        If objToken Is Nothing Then Return Nothing

        Dim objRec As New cFieldRec
        objRec.m_szField = szPath
        Dim objArray As Newtonsoft.Json.Linq.JArray = TryCast(objToken, Newtonsoft.Json.Linq.JArray)
        If objArray IsNot Nothing Then
            objRec.m_iMaxArray = objArray.Count - 1
            For x As Integer = 0 To objArray.Count - 1
                objRec.ArrayFields.Add(szPath & "[" & CStr(x) & "]")
            Next
        End If
        Return objRec
    End Function

    Public Function GetValue(ByVal szRoot As String, ByVal x As Integer, ByVal szField As String) As cFieldRec
        Return GetValue(ElementPath(szRoot, x, szField))
    End Function

    ''' <summary>
    ''' The text of each element of the array at szPath, in order. Nothing when the member is
    ''' missing or is not an array.
    ''' </summary>
    Public Function GetArray(ByVal szPath As String) As ArrayList
        Dim objArray As Newtonsoft.Json.Linq.JArray = TryCast(Find(szPath), Newtonsoft.Json.Linq.JArray)
        If objArray Is Nothing Then Return Nothing

        Dim arrValues As New ArrayList
        For Each objToken As Newtonsoft.Json.Linq.JToken In objArray
            arrValues.Add(TokenText(objToken))
        Next
        Return arrValues
    End Function

#End Region

End Class
