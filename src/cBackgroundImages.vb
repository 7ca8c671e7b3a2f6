' Registers the background image printing program in the program list; it defines no table or
' fields of its own.
Option Strict On
Option Explicit On

''' <summary>
''' Container For Holding Information For Printing Background Images
''' </summary>
''' <remarks></remarks>
Public Class cBackgroundImages
  Inherits EposDatabase.cRecordset

#Region "  Class Fields  "
  Private Shared m_CollProgramInfo As cCollection
#End Region


#Region " Overrides "

  Public Overrides ReadOnly Property ProgramInfo() As cCollection
    Get
      Return m_CollProgramInfo
    End Get
  End Property

  Public Overrides ReadOnly Property FieldInfo() As cCollection
    Get
      Return Nothing
    End Get
  End Property
#End Region

  Public Sub New()
    MyBase.New()

    Me.TableName = String.Empty

    ' The program entry is Shared and is added only when the first instance is constructed.
    If m_CollProgramInfo Is Nothing Then
      m_CollProgramInfo = New cCollection
      AddProg(cProgramItems.enumProgramOptions.eBackgroundImages, "Background Images", "", 0, True, False, False, True, False, True, False, True, String.Empty, True, String.Empty)
    End If
  End Sub
End Class
