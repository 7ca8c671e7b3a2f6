Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.Web.HttpUtility

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe

Imports ICSharpCode.SharpZipLib


Partial Public Class cRecordset

#Region "Database Backup and restore"

	Public Overridable Function ReadDump(ByVal szFile As String, ByVal objProgBar As System.Windows.Forms.ProgressBar, _
																			 ByVal objLabel As System.Windows.Forms.Control, _
																			 ByVal arrDatabaseTypes As ArrayList, ByVal bDeleteFileWhenComplete As Boolean, _
																			 ByVal objThisEcr As cECRRec, _
																			 ByVal bFromProgramRestore As Boolean) As ReadDump_Result

		Dim szTemp As String = String.Empty
		Dim objRet As New ReadDump_Result
		Dim chars() As Char = Nothing
		Dim arrDateTime() As String = Nothing
		Dim arrTypes() As System.Data.SqlDbType = Nothing
		Dim arrFields() As String = Nothing
		Dim lRec As Int32
		Dim szTableName As String = String.Empty
		Dim sb As New StringBuilder()
		Dim arrFromFile(1) As String
		Dim objTemp As cRecordset = Nothing
		Dim lSize As Long
		Dim bytesize(7) As Byte
		Dim byteID(0) As Byte
		Dim byteData(0) As Byte
		Dim szLastField As String = String.Empty
		Dim szFieldName As String = String.Empty
		Dim datatoread() As Byte
		Dim objUtf As New System.Text.UnicodeEncoding()
		Dim dtTemp As New DateTime()
		Dim index As Integer
		Dim bFirstRecord As Boolean = True
		Dim objRecordset As cRecordset = Nothing
		Dim sbFields As New StringBuilder
		Dim lBytesRead As Int32
		Dim objFileStream As FileStream
		Dim position As Integer
		Dim sqlCmd As System.Data.SqlClient.SqlCommand
		Dim sqlCeCmd As SqlCeCommand
		Dim sqlCeResults As SqlCeResultSet
		Dim sqlCeRec As SqlCeUpdatableRecord
		Dim objType As Type
		Dim DatabaseObj As cRecordset
		Dim iPos As Integer
		Dim arrSplit() As String
		Dim i As Integer
		Dim j As Integer, iLimit As Integer
		Dim szFieldReplace As String
		Dim bTemp As Boolean
		Dim lVal As Long
		Dim dblVal As Double
		Dim iYear As Int32
		Dim iMonth As Int32
		Dim iDay As Int32

		If arrDatabaseTypes Is Nothing Then
			Dim Types() As System.Type = System.Reflection.Assembly.Load("EposDatabase").GetTypes()
			arrDatabaseTypes = New ArrayList
			For Each objType In Types
				If GetType(cRecordset) Is objType.BaseType Then
					arrDatabaseTypes.Add(objType)
				End If
			Next
		End If
		UpdateProgressBar(objProgBar, 0)

		objRet.szLastErr = String.Empty
		MemoryManagement.FlushAllMemory()

		objFileStream = cUtilities.OpenFileStream(szFile)
		If objFileStream Is Nothing Then
			objRet.szLastErr = "Cannot Open File: " & szFile
			objRet.lErrors += 1
			Return objRet
		End If

		If OpenConnection() = False Then
			objRet.szLastErr = "Cannot Open Database Connection"
			objRet.lErrors += 1
			cUtilities.CloseFileStream(objFileStream)
			Return objRet
		End If

		objRet.arrClasses = New ArrayList()

		sqlCmd = Nothing
		sqlCeCmd = Nothing
		sqlCeResults = Nothing
		sqlCeRec = Nothing

		Select Case m_eDatabase

			Case cRecordset.eDatabase.eSqlCompact

				sqlCeCmd = m_ObjCompactConnection.CreateCommand()

			Case cRecordset.eDatabase.eLocalDB

				sqlCmd = m_ObjFullConnection.CreateCommand

			Case cRecordset.eDatabase.eSQLServerFull

				sqlCmd = m_ObjFullConnection.CreateCommand

		End Select

		lRec = 0
		j = 0
		lVal = 0
		dblVal = 0
		iYear = 1900
		Do
			lBytesRead = objFileStream.Read(byteID, 0, byteID.Length)
			If lBytesRead = 0 Then Exit Do

			lBytesRead = objFileStream.Read(bytesize, 0, bytesize.Length)
			If lBytesRead = 0 Then Exit Do

			lSize = BitConverter.ToInt64(bytesize, 0)

			Try
				datatoread = New Byte(CInt(lSize - 1)) {}
			Catch ex As Exception
				cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
				datatoread = Nothing
			End Try

			If datatoread IsNot Nothing Then
				lBytesRead = objFileStream.Read(datatoread, 0, CInt(lSize))
			Else
				lBytesRead = 0
			End If

			If lBytesRead = 0 AndAlso lSize <> 0 Then
				datatoread = Nothing
			End If

			lBytesRead = objFileStream.Read(byteData, 0, 1)
			If lBytesRead = 0 Then
				objRet.szLastErr = "Unexpected End Of File: " & szFile
				objRet.lErrors += 1
				Exit Do
			End If

			If byteData(0) <> 2 Then
				Do
					lBytesRead = objFileStream.Read(byteData, 0, 1)
					If lBytesRead < 1 Then
						objRet.szLastErr = "Unexpected End Of File: " & szFile
						objRet.lErrors += 1
						Exit Do
					End If
				Loop While (byteData(0) <> 2)
			Else
				If byteID(0) = 0 Then
					'are we looking at a command data line?
					If datatoread IsNot Nothing Then
						szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
					Else
						szTemp = String.Empty
					End If
					iPos = szTemp.IndexOf("=")
					If iPos > -1 Then
						arrFromFile(0) = szTemp.Substring(0, iPos)
						arrFromFile(1) = szTemp.Substring(iPos + 1)
					Else
						arrFromFile(0) = String.Empty
						arrFromFile(1) = String.Empty
					End If
					If arrFromFile.Length = 2 Then
						Select Case arrFromFile(0)
							Case "TABLE"
								szTableName = arrFromFile(1)
								bFirstRecord = True
								UpdateControlText(objLabel, "Reading: " & szTableName)

								'Get the recordset
								'Find this class into our array
								objTemp = Nothing
								Dim objType1 As Type
								For Each objType1 In arrDatabaseTypes
									Try
										DatabaseObj = Activator.CreateInstance(objType1.UnderlyingSystemType)
									Catch ex As Exception
										DatabaseObj = Nothing
									End Try
									If DatabaseObj IsNot Nothing Then
										If DatabaseObj.TableName.ToLower() = szTableName.ToLower() Then
											objTemp = DatabaseObj
											Exit For
										End If
									End If
								Next

							Case "TYPES"
								If arrTypes IsNot Nothing Then arrTypes.Initialize()
								arrSplit = arrFromFile(1).Split(",")
								ReDim arrTypes(CType(arrSplit.Length - 1, Int32))
								iLimit = CInt(arrSplit.Length - 1)
								For i = 0 To iLimit
									arrTypes(i) = CType(CInt(Val(arrSplit(i))), SqlDbType)
								Next
								If arrSplit IsNot Nothing Then
									Array.Clear(arrSplit, 0, arrSplit.Length)
								End If

							Case "FIELDS"
								If arrFields IsNot Nothing Then arrFields.Initialize()
								arrFields = arrFromFile(1).Split(",")

							Case "EXECUTE"
								If Execute(arrFromFile(1), True) Then
								End If

							Case "END"
								objRet.arrClasses.Add(arrFromFile(1))
						End Select
					End If
				Else
					'We are pointing at data that belongs to the set above
					If bFirstRecord = True Then
						lRec = 0
						j = 0

						If objTemp IsNot Nothing Then
							lRec = 0
							iLimit = CInt(arrFields.Length - 1)
							For i = 0 To iLimit
								'Get a count of the fields
								If objTemp.HasField(arrFields(i)) = False Then
									arrFields(i) = Nothing
								Else
									lRec += 1
								End If
							Next
						ElseIf arrFields IsNot Nothing Then
							lRec = arrFields.Length
						End If

						szFieldName = String.Empty

						If sqlCmd IsNot Nothing Then sqlCmd.Parameters.Clear()
						If sqlCeCmd IsNot Nothing Then sqlCeCmd.Parameters.Clear()

						Select Case m_eDatabase
							Case cRecordset.eDatabase.eSqlCompact
								sqlCeCmd.CommandText = szTableName
								sqlCeCmd.CommandType = CommandType.TableDirect
								If sqlCeResults IsNot Nothing Then
									sqlCeResults.Close()
									sqlCeResults.Dispose()
									sqlCeResults = Nothing
								End If
								Try
									sqlCeResults = sqlCeCmd.ExecuteResultSet(ResultSetOptions.Updatable)
								Catch ex As Exception
									cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
									sqlCeResults = Nothing
								End Try
								If sqlCeResults IsNot Nothing Then
									sqlCeRec = sqlCeResults.CreateRecord()
								Else
									sqlCeRec = Nothing
								End If

							Case cRecordset.eDatabase.eLocalDB

								'Generates something like:-
								'Insert into GroupRecords(ID,Description,GroupNumber,BackgroundColor) VALUES(@ID,@Description,@GroupNumber,@BackgroundColor)
								sb.Remove(0, sb.Length)
								sb.Append("INSERT INTO ")
								sb.Append(szTableName)
								sb.Append(" (")
								j = 0
								If arrFields IsNot Nothing Then
									iLimit = CInt(arrFields.Length - 1)
									For i = 0 To iLimit
										If arrFields(i) IsNot Nothing Then
											j += 1
											sb.Append(arrFields(i))
											If j < lRec Then
												sb.Append(",")
											Else
												sb.Append(") VALUES (")
											End If
										End If
									Next
								End If

								j = 0
								If arrFields IsNot Nothing Then
									iLimit = CInt(arrFields.Length - 1)
									For i = 0 To iLimit
										If arrFields(i) IsNot Nothing Then
											j += 1
											szFieldName = "@" & arrFields(i)
											sb.Append(szFieldName)
											If sqlCmd IsNot Nothing Then
												sqlCmd.Parameters.Add(szFieldName, CType(arrTypes(i), System.Data.SqlDbType))
											End If
											If j < lRec Then
												sb.Append(",")
											Else
												sb.Append(")")
											End If
										End If
									Next
								End If
								If sqlCmd IsNot Nothing Then sqlCmd.CommandText = sb.ToString()

							Case cRecordset.eDatabase.eSQLServerFull

								sb.Remove(0, sb.Length)
								sb.Append("INSERT INTO ")
								sb.Append(szTableName)
								sb.Append(" (")
								j = 0
								If arrFields IsNot Nothing Then
									iLimit = CInt(arrFields.Length - 1)
									For i = 0 To iLimit
										If arrFields(i) IsNot Nothing Then
											j += 1
											sb.Append(arrFields(i))
											If j < lRec Then
												sb.Append(",")
											Else
												sb.Append(") VALUES (")
											End If
										End If
									Next
								End If

								j = 0
								If arrFields IsNot Nothing Then
									iLimit = CInt(arrFields.Length - 1)
									For i = 0 To iLimit
										If arrFields(i) IsNot Nothing Then
											j += 1
											szFieldName = "@" & arrFields(i)
											sb.Append(szFieldName)
											If sqlCmd IsNot Nothing Then
												sqlCmd.Parameters.Add(szFieldName, CType(arrTypes(i), System.Data.SqlDbType))
											End If
											If j < lRec Then
												sb.Append(",")
											Else
												sb.Append(")")
											End If
										End If
									Next
								End If

								If sqlCmd IsNot Nothing Then sqlCmd.CommandText = sb.ToString()

							Case cRecordset.eDatabase.eAccess

								'Assign the record set
								If objRecordset IsNot Nothing Then
									objRecordset.Close()
								End If
								objRecordset = New cRecordset()
								objRecordset.Open("Select * From " & szTableName & " Where ID = -1", False)
								objRecordset.AddNew()

						End Select
						bFirstRecord = False
					End If
					index = byteID(0) - 1

					'do we need to pick up this field?
					If arrFields IsNot Nothing Then
						If index < arrFields.Length AndAlso arrFields(index) IsNot Nothing Then
							szFieldName = "@" & arrFields(index)
							Select Case m_eDatabase
								Case cRecordset.eDatabase.eSqlCompact
									If sqlCeRec IsNot Nothing Then
										Try
											sqlCeRec.SetValue(index + 1, DBNull.Value)
										Catch ex As Exception
											cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
										End Try
									End If

								Case cRecordset.eDatabase.eLocalDB
									If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = DBNull.Value

								Case cRecordset.eDatabase.eSQLServerFull
									If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = DBNull.Value

								Case cRecordset.eDatabase.eAccess
									Try
										objRecordset.Fields(arrFields(index)) = DBNull.Value
									Catch ex As Exception
										cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
									End Try

							End Select

							Select Case arrTypes(index)
								Case System.Data.SqlDbType.Bit
									If datatoread(0) = 1 Then
										bTemp = True
									Else
										bTemp = False
									End If
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												Try
													sqlCeRec.SetBoolean(index + 1, bTemp)
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = bTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = bTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = bTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.Int

									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									Try
										lVal = CLng(szTemp)
									Catch ex As Exception
										lVal = 0
										cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
									End Try
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												Try
													sqlCeRec.SetDecimal(index + 1, CDec(lVal))
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then
												sqlCmd.Parameters(szFieldName).Value = lVal
												If lVal > 65535 Then
													sqlCmd.Parameters(szFieldName).DbType = DbType.Int64
												End If
											End If

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then
												sqlCmd.Parameters(szFieldName).Value = lVal
												If lVal > 65535 Then
													sqlCmd.Parameters(szFieldName).DbType = DbType.Int64
												End If
											End If

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = lVal
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.BigInt
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									Try
										lVal = CLng(szTemp)
									Catch ex As Exception
										lVal = 0
										cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
									End Try
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												Try
													sqlCeRec.SetDecimal(index + 1, CDec(lVal))
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = lVal

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = lVal

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = lVal
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.Float
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									Try
										dblVal = Val(szTemp)
									Catch ex As Exception
										cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
										dblVal = 0
									End Try
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												Try
													sqlCeRec.SetDecimal(index + 1, CDec(dblVal))
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = dblVal

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = dblVal

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = dblVal
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.Char
									If datatoread IsNot Nothing Then
										szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									Else
										szTemp = String.Empty
									End If
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												If szTemp.Length > 0 Then
													chars = szTemp.ToCharArray()
													Try
														sqlCeRec.SetChars(index + 1, 0, chars, 0, chars.Length)
													Catch ex As Exception
														cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
													End Try
												Else
													Try
														sqlCeRec.SetString(index + 1, String.Empty)
													Catch ex As Exception
														cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
													End Try
												End If
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = szTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.VarChar
									If datatoread IsNot Nothing Then
										szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									Else
										szTemp = String.Empty
									End If
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												If szTemp.Length > 0 Then
													chars = szTemp.ToCharArray()
													Try
														sqlCeRec.SetChars(index + 1, 0, chars, 0, chars.Length)
													Catch ex As Exception
														cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
													End Try
												Else
													Try
														sqlCeRec.SetString(index + 1, String.Empty)
													Catch ex As Exception
														cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
													End Try
												End If
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = szTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.DateTime
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									arrDateTime = szTemp.Split("-")
									If arrDateTime.Length = 1 Then
										arrDateTime = szTemp.Split("/")
									End If
									If arrDateTime.Length = 3 Then
										iYear = CInt(arrDateTime(2))
										iMonth = CInt(arrDateTime(0))
										iDay = CInt(arrDateTime(1))
									Else
										iYear = 1900
										iMonth = 1
										iDay = 1
									End If
									dtTemp = New DateTime(iYear, iMonth, iDay)
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												Try
													sqlCeRec.SetDateTime(index + 1, dtTemp)
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then
												If iYear > 1900 Then
													sqlCmd.Parameters(szFieldName).Value = dtTemp
												Else
													sqlCmd.Parameters(szFieldName).Value = DBNull.Value
												End If
											End If

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then
												If iYear > 1900 Then
													sqlCmd.Parameters(szFieldName).Value = dtTemp
												Else
													sqlCmd.Parameters(szFieldName).Value = DBNull.Value
												End If
											End If

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = dtTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.NChar
									If datatoread IsNot Nothing Then
										szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									Else
										szTemp = String.Empty
									End If
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												If szTemp <> String.Empty Then
													chars = szTemp.ToCharArray()
													Try
														sqlCeRec.SetChars(index + 1, 0, chars, 0, chars.Length)
													Catch ex As Exception
														cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
													End Try
												Else
													sqlCeRec(index + 1) = String.Empty
												End If
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = szTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.NText
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												chars = szTemp.ToCharArray()
												Try
													sqlCeRec.SetChars(index + 1, 0, chars, 0, chars.Length)
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = szTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.NVarChar
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												chars = szTemp.ToCharArray()
												Try
													sqlCeRec.SetChars(index + 1, 0, chars, 0, chars.Length)
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = szTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.SmallDateTime
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									arrDateTime = szTemp.Split("-")
									If arrDateTime.Length = 1 Then
										arrDateTime = szTemp.Split("/")
									End If
									If arrDateTime.Length = 3 Then
										iYear = CInt(arrDateTime(2))
										iMonth = CInt(arrDateTime(0))
										iDay = CInt(arrDateTime(1))
									Else
										iYear = 1900
										iMonth = 1
										iDay = 1
									End If

									If iYear <> 1900 Then
										Try
											dtTemp = New DateTime(iYear, iMonth, iDay)
										Catch ex As Exception
											cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											iYear = 1900
										End Try
									End If

									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												If iYear > 1900 Then
													Try
														sqlCeRec.SetDateTime(index + 1, dtTemp)
													Catch ex As Exception
														cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
													End Try
												End If
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then
												If iYear > 1900 Then
													sqlCmd.Parameters(szFieldName).Value = dtTemp
												Else
													sqlCmd.Parameters(szFieldName).Value = DBNull.Value
												End If
											End If

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then
												If iYear > 1900 Then
													sqlCmd.Parameters(szFieldName).Value = dtTemp
												Else
													sqlCmd.Parameters(szFieldName).Value = DBNull.Value
												End If
											End If

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = dtTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

								Case System.Data.SqlDbType.Text
									szTemp = objUtf.GetString(datatoread, 0, datatoread.Length)
									If bFromProgramRestore = True Then
										CheckFieldReplace(objTemp, objThisEcr, arrFields(index), szTemp, szLastField)
									End If
									Select Case m_eDatabase
										Case cRecordset.eDatabase.eSqlCompact
											If sqlCeRec IsNot Nothing Then
												chars = szTemp.ToCharArray()
												Try
													sqlCeRec.SetChars(index + 1, 0, chars, 0, chars.Length)
												Catch ex As Exception
													cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
												End Try
											End If

										Case cRecordset.eDatabase.eLocalDB
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eSQLServerFull
											If sqlCmd IsNot Nothing Then sqlCmd.Parameters(szFieldName).Value = szTemp

										Case cRecordset.eDatabase.eAccess
											Try
												objRecordset.Fields(arrFields(index)) = szTemp
											Catch ex As Exception
												cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											End Try

									End Select

							End Select
							szLastField = szTemp
						End If
					End If

					If arrFields IsNot Nothing Then
						If index = CInt(arrFields.Length - 1) Then

							Select Case m_eDatabase
								Case cRecordset.eDatabase.eSqlCompact
									If sqlCeResults IsNot Nothing Then
										Try
											sqlCeResults.Insert(sqlCeRec)
										Catch ex As Exception
											cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
											objRet.lErrors += 1
											objRet.szLastErr = ex.Message
										End Try
									End If

								Case cRecordset.eDatabase.eLocalDB
									Try
										If sqlCmd IsNot Nothing Then sqlCmd.ExecuteNonQuery()
									Catch ex As Exception
										cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
										objRet.lErrors += 1
										objRet.szLastErr = ex.Message
									End Try

								Case cRecordset.eDatabase.eSQLServerFull
									Try
										If sqlCmd IsNot Nothing Then sqlCmd.ExecuteNonQuery()
									Catch ex As Exception
										cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
										objRet.lErrors += 1
										objRet.szLastErr = ex.Message
									End Try

								Case cRecordset.eDatabase.eAccess
									If objRecordset IsNot Nothing Then
										objRecordset.Update()
										objRecordset.Close()
									End If
									bFirstRecord = True

							End Select
						End If
					End If
				End If
			End If
			If objFileStream.Length > 0 Then
				position = CInt(objFileStream.Position / objFileStream.Length * 100)
				UpdateProgressBar(objProgBar, position)
			End If

			datatoread = Nothing
		Loop

		If sqlCeResults IsNot Nothing Then
			sqlCeResults.Close()
			sqlCeResults.Dispose()
			sqlCeResults = Nothing
		End If

		If sqlCmd IsNot Nothing Then
			sqlCmd.Dispose()
			sqlCmd = Nothing
		End If
		If sqlCeCmd IsNot Nothing Then
			sqlCeCmd.Dispose()
			sqlCeCmd = Nothing
		End If
		If objRecordset IsNot Nothing Then
			objRecordset.Close()
		End If
		cUtilities.CloseFileStream(objFileStream)

		arrFields = Nothing
		arrTypes = Nothing
		MemoryManagement.FlushAllMemory()
		If bDeleteFileWhenComplete = True Then
			cUtilities.DeleteFile(szFile)
		End If

		Return objRet
	End Function
#End Region

End Class
