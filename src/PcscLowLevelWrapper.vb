''' <summary>
''' A typed signature for a call that fills a caller-supplied StringBuilder and returns a Short.
''' </summary>
Public Delegate Function Get_Version(ByVal sbuff As System.Text.StringBuilder) As Short
