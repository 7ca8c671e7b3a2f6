''' <summary>
''' A recordset subclass whose TableName is left empty and whose FieldInfo is Nothing, with shared
''' helpers that list image files for each image category. The first constructor call builds one
''' shared program-info collection, and every later instance reuses it. GetImagePath maps a category
''' to a folder under the application path. InitArray and InitCombo both call GetImagePath, then add
''' a "&lt;NO IMAGE&gt;" entry followed by one entry per matching file name. InitArray accepts only
''' still-image extensions, while InitCombo also accepts video extensions.
''' </summary>
Public Class cImages
	Inherits EposDatabase.cRecordset
    ' properties
    Private Shared m_CollProgramInfo As EposDatabase.cCollection = Nothing

	''' <summary>
	''' Only eUNKNOWN is given a value; the rest count up from it, so eTablePlan is 1 and
	''' eReceiptImages is 11. Inserting a member shifts the value of every member after it.
	''' </summary>
	Public Enum eImageType As Integer
		eUNKNOWN	= 0
		eTablePlan	
		eKeyboard
		ePluNotes
		eScreenSaver
		ePrinterLogo
        eBioScan
        eRearDisplay
        eBackgroundImages
        eKiosk
        eKioskScreenSaver
        eReceiptImages
	End Enum

	''' <summary>
	''' Returns Nothing until the first instance has been constructed.
	''' </summary>
	Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
		Get
			Return m_CollProgramInfo
		End Get
	End Property
	''' <summary>
	''' Always Nothing; this recordset declares no fields.
	''' </summary>
	Public Overrides ReadOnly Property FieldInfo() As EposDatabase.cCollection
		Get
			Return Nothing
		End Get
	End Property

	' constructor
	Public Sub New()
		' initialise the property values
		TableName = String.Empty

		' The collection is shared, so only the first construction adds the program entry and
		' later instances skip this block.
		If m_CollProgramInfo Is Nothing Then
			m_CollProgramInfo = New EposDatabase.cCollection

			AddProg(EposDatabase.cProgramItems.enumProgramOptions.eImages, "Images", "", 0, True, False, False, True, False, True, False, True, String.Empty, True, String.Empty)
		End If
	End Sub

	''' <summary>
	''' Builds the path by plain concatenation, so szAppPath must already end with a backslash. For
	''' example, "C:\App\" with eKeyboard gives "C:\App\Images\Keyboard\". eBioScan points outside
	''' the Images folder.
	''' </summary>
	Public Shared Function GetImagePath(ByVal szAppPath As String, ByVal eNumImageType As eImageType) As String

        Dim szImagePath As String = String.Empty
        Select Case eNumImageType
            Case eImageType.eKeyboard
                szImagePath = szAppPath & "Images\Keyboard\"
            Case eImageType.ePluNotes
                szImagePath = szAppPath & "Images\PluNotes\"
            Case eImageType.eBioScan
                szImagePath = szAppPath & "BioTemplates\"
            Case eImageType.eTablePlan
                szImagePath = szAppPath & "Images\TablePlan\"
            Case eImageType.eScreenSaver
                szImagePath = szAppPath & "Images\ScreenSaver\"
            Case eImageType.eRearDisplay
                szImagePath = szAppPath & "Images\RearDisplay\"
            Case eImageType.ePrinterLogo
                szImagePath = szAppPath & "Images\PrinterLogo\"
            Case eImageType.eReceiptImages
                szImagePath = szAppPath & "Images\ReceiptImages\"
            Case eImageType.eKiosk
                szImagePath = szAppPath & "Images\Kiosk\"
            Case eImageType.eKioskScreenSaver
                szImagePath = szAppPath & "Images\KioskScreenSaver\"
            Case eImageType.eBackgroundImages
                ' Background images sit directly in the application folder, not in a subfolder.
                szImagePath = szAppPath
        End Select
        ' eUNKNOWN matches no case, so it returns an empty string.
        Return szImagePath
	End Function

    ''' <summary>
    ''' Appends to arr and never clears it, so calling it twice duplicates the entries; arr must
    ''' already exist.
    ''' </summary>
    Public Shared Sub InitArray(ByRef arr As ArrayList, ByVal szAppPath As String, ByVal eType As eImageType)

        'add blank first
        Dim objItem As New CustomControl.ComboBoxExItem
        ' Column 1 holds the display text; the empty ItemData lets callers recognise the no-image
        ' choice.
        objItem(1) = "<NO IMAGE>"
        objItem.ItemData = ""
        arr.Add(objItem)

        Dim szFolderPath As String = GetImagePath(szAppPath, eType)
        Dim szExtension As String = ""
        Dim bAdd As Boolean

        ' If the folder does not exist, the list holds only the placeholder.
        If cUtilities.DirectoryExists(szFolderPath) Then
            Dim szImages() As String = cUtilities.GetFilesEx(szFolderPath, "*.*")
            If szImages IsNot Nothing Then
                For Each szFile As String In szImages
                    ' The extension is lowercased, so "LOGO.PNG" matches ".png". A file with no
                    ' extension gives an empty string and is skipped.
                    szExtension = System.IO.Path.GetExtension(szFile).ToLower
                    Select Case szExtension
                        Case ".bmp"
                            bAdd = True
                        Case ".jpg"
                            bAdd = True
                        Case ".jpeg"
                            bAdd = True
                        Case ".png"
                            bAdd = True
                        Case ".gif"
                            bAdd = True
                        Case Else
                            bAdd = False
                    End Select

                    If bAdd Then
                        objItem = New CustomControl.ComboBoxExItem
                        objItem(1) = System.IO.Path.GetFileName(szFile)
                        ' Only the bare file name is kept, so callers must join it with
                        ' GetImagePath to open the file.
                        objItem.ItemData = System.IO.Path.GetFileName(szFile)
                        arr.Add(objItem)
                    End If
                Next
            End If
        End If

    End Sub

	''' <summary>
	''' Works like InitArray but adds straight to the combo's items, without clearing them first.
	''' </summary>
	Public Shared Sub InitCombo(ByVal objCombo As CustomControl.ComboBoxEx, ByVal szAppPath As String, ByVal eType As eImageType)
		

		'add blank first
		Dim objItem As New CustomControl.ComboBoxExItem
		objItem(1) = "<NO IMAGE>"
		objItem.ItemData = ""
		objCombo.Items.Add(objItem)

		Dim szFolderPath As String = GetImagePath(szAppPath, eType)
		Dim szExtension As String = ""
		Dim bAdd As Boolean

		If cUtilities.DirectoryExists(szFolderPath) Then
			Dim szImages() As String = cUtilities.GetFilesEx(szFolderPath, "*.*")
			If szImages IsNot Nothing Then
				For Each szFile As String In szImages
					szExtension = System.IO.Path.GetExtension(szFile).ToLower
                    Select Case szExtension
                        Case ".bmp"
                            bAdd = True
                        Case ".jpg"
                            bAdd = True
                        Case ".jpeg"
                            bAdd = True
                        Case ".png"
                            bAdd = True
                        Case ".gif"
                            bAdd = True
                        ' These video formats are accepted here but not in InitArray.
                        Case ".avi"
                            bAdd = True
                        Case ".mp4"
                            bAdd = True
                        Case ".mpg"
                            bAdd = True
                        Case ".wmv"
                            bAdd = True
                        Case Else
                            bAdd = False
                    End Select

					If bAdd Then
						objItem = New CustomControl.ComboBoxExItem
						objItem(1) = System.IO.Path.GetFileName(szFile)
						' As in InitArray, only the file name is stored, not the full path.
						objItem.ItemData = System.IO.Path.GetFileName(szFile)
						objCombo.Items.Add(objItem)
					End If
				Next
			End If
		End If

	End Sub

End Class
