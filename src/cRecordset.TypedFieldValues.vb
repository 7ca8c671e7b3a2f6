' Typed read-only accessors that read one named column from the recordset's current record and
' convert it to Double, Byte, Long, Integer, String, DateTime or Color. ColourValue reuses
' IntValue; each other accessor branches on m_eDatabase. The SQL Compact, LocalDB and full SQL
' Server cases read from the matching data reader when one is held, and otherwise from m_drow. The
' Access case reads through m_ODBC_Dr or m_drow. Nulls, unknown column names, failed conversions
' and a closed reader all give a default (zero, String.Empty or the default DateTime) instead of
' an exception, so a stored zero looks the same as a failed read. Nothing here opens or advances a
' reader or sets m_drow, so the record must already be positioned before any of these are read.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib
Imports EposDatabase.cComboItem.eDatatype

Partial Public Class cRecordset

#Region "Get Data From Fields"
  ''' <summary>
  ''' Returns the field as a Double. Numeric types widen, and a string such as "12.50" is parsed by
  ''' the Visual Basic conversion rules under the current culture. Anything that cannot be converted
  ''' leaves the preset 0.0.
  ''' </summary>
  Public ReadOnly Property DoubleValue(ByVal szFieldName As String) As Double
    Get
      ' The preset covers every path that assigns nothing: a closed reader, a Nothing m_drow, or
      ' an m_eDatabase value that matches none of the four cases.
      DoubleValue = 0.0

      ' Only m_eDatabase picks the source, so reader fields that belong to other backends are
      ' ignored even when they are set.
      Select Case m_eDatabase
        Case eDatabase.eSqlCompact


          ' A held reader takes priority over m_drow. If the reader exists but is closed, m_drow
          ' is never consulted and 0.0 is returned.
          If Not m_ObjCompactDataReader Is Nothing Then
            If Not m_ObjCompactDataReader.IsClosed Then
              Try
                ' Item throws when the reader has no column of that name, and this outer catch
                ' turns that into 0.0, so a misspelled field name reads as zero.
                If Not m_ObjCompactDataReader.Item(szFieldName) Is DBNull.Value Then
                  ' This inner catch guards only the conversion; it gives the same 0.0 as the
                  ' outer one.
                  Try
                    DoubleValue = CType(m_ObjCompactDataReader.Item(szFieldName), Double)
                  Catch ex As Exception
                    DoubleValue = 0.0
                  End Try
                Else
                  DoubleValue = 0.0
                End If
              Catch ex As Exception
                DoubleValue = 0.0
              End Try
            End If

          Else

            Try
              ' m_drow is the fallback when no Compact reader is held. If neither is set, the
              ' result stays at the preset.
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  Try
                    DoubleValue = CType(m_drow.Item(szFieldName), Double)
                  Catch ex As Exception
                    DoubleValue = 0.0
                  End Try
                Else
                  DoubleValue = 0.0
                End If
              End If
            Catch ex As Exception
              DoubleValue = 0.0
            End Try
          End If



        ' This branch and the eSQLServerFull branch read the same m_ObjFullDataReader with
        ' identical logic, so a change made to only one of them makes the two backends behave
        ' differently.
        Case eDatabase.eLocalDB



          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  DoubleValue = CType(m_ObjFullDataReader.Item(szFieldName), Double)
                Else
                  DoubleValue = 0.0
                End If
              Catch ex As Exception
                DoubleValue = 0.0
              End Try
            End If

          Else
            ' The empty catch is enough: an exception from Item or CType is raised before the
            ' assignment, so the preset 0.0 stands.
            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  DoubleValue = CType(m_drow.Item(szFieldName), Double)
                Else
                  DoubleValue = 0.0
                End If
              End If
            Catch ex As Exception

            End Try
          End If

        Case eDatabase.eSQLServerFull

          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  DoubleValue = CType(m_ObjFullDataReader.Item(szFieldName), Double)
                Else
                  DoubleValue = 0.0
                End If
              Catch ex As Exception
                DoubleValue = 0.0
              End Try
            End If

          Else
            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  DoubleValue = CType(m_drow.Item(szFieldName), Double)
                Else
                  DoubleValue = 0.0
                End If
              End If
            Catch ex As Exception

            End Try
          End If



        ' The Access path has no DBNull test and does not check IsClosed. A null field goes to
        ' CType, which rejects DBNull, and the catch returns 0.0.
        Case eDatabase.eAccess
          If Not m_ODBC_Dr Is Nothing Then
            Try
              DoubleValue = CType(m_ODBC_Dr.Item(szFieldName), Double)
            Catch ex As Exception
              DoubleValue = 0.0
            End Try
          Else
            Try
              If Not m_drow Is Nothing Then
                ' When m_drow is Nothing, nothing is assigned here and the preset is returned.
                DoubleValue = CType(m_drow.Item(szFieldName), Double)
              End If
            Catch ex As Exception
              DoubleValue = 0.0
            End Try
          End If
      End Select

    End Get
  End Property
  ''' <summary>
  ''' Returns the field as a Byte. A value outside 0 to 255, such as 300 or -1, overflows the
  ''' conversion and is caught as 0. Fractional values round half to even, so 2.5 gives 2.
  ''' </summary>
  Public ReadOnly Property ByteValue(ByVal szFieldName As String) As Byte
    Get
      ByteValue = 0

      Select Case m_eDatabase
        Case eDatabase.eSqlCompact

          If Not m_ObjCompactDataReader Is Nothing Then
            If Not m_ObjCompactDataReader.IsClosed Then
              Try
                If Not m_ObjCompactDataReader.Item(szFieldName) Is DBNull.Value Then
                  ByteValue = CType(m_ObjCompactDataReader.Item(szFieldName), Byte)
                End If
              Catch ex As Exception
                ByteValue = 0
              End Try
            End If

          Else

            ' This fallback has no DBNull test, so a null in m_drow fails the cast and reaches the
            ' catch as 0, the same result the other branches give explicitly.
            Try
              If Not m_drow Is Nothing Then
                ByteValue = CType(m_drow.Item(szFieldName), Byte)
              End If
            Catch ex As Exception
              ByteValue = 0
            End Try
          End If

        Case eDatabase.eLocalDB


          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  ByteValue = CType(m_ObjFullDataReader.Item(szFieldName), Byte)
                End If
              Catch ex As Exception
                ByteValue = 0
              End Try
            End If

          Else

            ' A Nothing m_drow skips the block and leaves the preset 0. A missing column makes
            ' DataRow.Item throw, which the catch also turns into 0.
            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  ByteValue = CType(m_drow.Item(szFieldName), Byte)
                Else
                  ByteValue = 0
                End If
              End If
            Catch ex As Exception
              ByteValue = 0
            End Try

          End If

        Case eDatabase.eSQLServerFull


          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  ByteValue = CType(m_ObjFullDataReader.Item(szFieldName), Byte)
                End If
              Catch ex As Exception
                ByteValue = 0
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  ByteValue = CType(m_drow.Item(szFieldName), Byte)
                Else
                  ByteValue = 0
                End If
              End If
            Catch ex As Exception
              ByteValue = 0
            End Try

          End If



        ' The same pattern as DoubleValue's Access case: nulls and reader problems are left to the
        ' catch.
        Case eDatabase.eAccess
          If Not m_ODBC_Dr Is Nothing Then
            Try
              ByteValue = CType(m_ODBC_Dr.Item(szFieldName), Byte)
            Catch ex As Exception
              ByteValue = 0
            End Try
          Else
            Try
              If Not m_drow Is Nothing Then
                ByteValue = CType(m_drow.Item(szFieldName), Byte)
              End If
            Catch ex As Exception
              ByteValue = 0
            End Try
          End If
      End Select
    End Get

  End Property

  ''' <summary>
  ''' Reads the stored integer as a packed 32-bit ARGB value with alpha in the top byte. For
  ''' example, &amp;HFFFF0000, which IntValue returns as -65536, gives opaque red.
  ''' </summary>
  Public ReadOnly Property ColourValue(ByVal szFieldName As String) As Color
    Get
      ' Any failure inside IntValue yields 0, and FromArgb turns 0 into black with alpha 0. An
      ' unreadable colour therefore comes back fully transparent instead of raising an error.
      Return Color.FromArgb(IntValue(szFieldName))
    End Get
  End Property


  ''' <summary>
  ''' Returns the field as a Long, so 64-bit columns keep their full range. A fractional source
  ''' rounds half to even: 6.5 gives 6 and 7.5 gives 8.
  ''' </summary>
  Public ReadOnly Property LongValue(ByVal szFieldName As String) As Long


    Get
      LongValue = 0

      Select Case m_eDatabase
        Case eDatabase.eSqlCompact


          If Not m_ObjCompactDataReader Is Nothing Then
            If Not m_ObjCompactDataReader.IsClosed Then
              Try
                If Not m_ObjCompactDataReader.Item(szFieldName) Is DBNull.Value Then
                  LongValue = CType(m_ObjCompactDataReader.Item(szFieldName), Long)
                End If
              Catch ex As Exception
                LongValue = 0
              End Try
            End If

          Else

            Try
              ' A Nothing m_drow or a DBNull field leaves the preset 0. Only a failed lookup or a
              ' failed cast reaches the catch.
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  LongValue = CType(m_drow.Item(szFieldName), Long)
                End If
              End If
            Catch ex As Exception
              LongValue = 0
            End Try
          End If

        Case eDatabase.eLocalDB


          ' Shares m_ObjFullDataReader with the eSQLServerFull case below. As before, a closed
          ' reader returns 0 without falling back to m_drow.
          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  LongValue = CType(m_ObjFullDataReader.Item(szFieldName), Long)
                End If
              Catch ex As Exception
                LongValue = 0
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  LongValue = CType(m_drow.Item(szFieldName), Long)
                Else
                  LongValue = 0
                End If
              End If
            Catch ex As Exception
              LongValue = 0
            End Try
          End If

        Case eDatabase.eSQLServerFull


          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  LongValue = CType(m_ObjFullDataReader.Item(szFieldName), Long)
                End If
              Catch ex As Exception
                LongValue = 0
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  LongValue = CType(m_drow.Item(szFieldName), Long)
                Else
                  LongValue = 0
                End If
              End If
            Catch ex As Exception
              LongValue = 0
            End Try
          End If



        ' There is no DBNull test, so a null field fails the Long cast and the catch supplies 0.
        Case eDatabase.eAccess
          If Not m_ODBC_Dr Is Nothing Then
            Try
              LongValue = CType(m_ODBC_Dr.Item(szFieldName), Long)
            Catch ex As Exception
              LongValue = 0
            End Try
          Else
            Try
              If Not m_drow Is Nothing Then
                LongValue = CType(m_drow.Item(szFieldName), Long)
              End If
            Catch ex As Exception
              LongValue = 0
            End Try
          End If
      End Select

    End Get
  End Property

  ''' <summary>
  ''' Returns the field as an Integer; ColourValue also reads through this. A value beyond Integer
  ''' range, such as 3000000000 from a bigint column, overflows and becomes 0. Fractional values
  ''' round half to even, so 2.5 reads as 2.
  ''' </summary>
  Public ReadOnly Property IntValue(ByVal szFieldName As String) As Integer
    Get
      IntValue = 0

      Select Case m_eDatabase
        Case eDatabase.eSqlCompact

          If Not m_ObjCompactDataReader Is Nothing Then
            If Not m_ObjCompactDataReader.IsClosed Then
              Try
                If Not m_ObjCompactDataReader.Item(szFieldName) Is DBNull.Value Then
                  ' The explicit DBNull branch gives the same 0 as the preset; the later branches
                  ' rely on the preset alone.
                  IntValue = CType(m_ObjCompactDataReader.Item(szFieldName), Integer)
                Else
                  IntValue = 0
                End If

              Catch ex As Exception
                IntValue = 0
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  IntValue = CType(m_drow.Item(szFieldName), Integer)
                Else
                  IntValue = 0
                End If
              End If
            Catch ex As Exception
              IntValue = 0
            End Try
          End If

        Case eDatabase.eLocalDB


          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  IntValue = CType(m_ObjFullDataReader.Item(szFieldName), Integer)
                End If
              Catch ex As Exception
                IntValue = 0
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  IntValue = CType(m_drow.Item(szFieldName), Integer)
                Else
                  IntValue = 0
                End If
              End If
            Catch ex As Exception
              IntValue = 0
            End Try
          End If

        Case eDatabase.eSQLServerFull

          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  IntValue = CType(m_ObjFullDataReader.Item(szFieldName), Integer)
                End If
              Catch ex As Exception
                IntValue = 0
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  IntValue = CType(m_drow.Item(szFieldName), Integer)
                Else
                  IntValue = 0
                End If
              End If
            Catch ex As Exception
              IntValue = 0
            End Try
          End If


        ' Because the Access path does no null check, a null field and an out-of-range value both
        ' come back as 0 through the catch.
        Case eDatabase.eAccess
          If Not m_ODBC_Dr Is Nothing Then
            Try
              IntValue = CType(m_ODBC_Dr.Item(szFieldName), Integer)
            Catch ex As Exception
              IntValue = 0
            End Try
          Else
            Try
              If Not m_drow Is Nothing Then
                IntValue = CType(m_drow.Item(szFieldName), Integer)
              End If
            Catch ex As Exception
              IntValue = 0
            End Try
          End If
      End Select

    End Get
  End Property

  ''' <summary>
  ''' Returns the field as text, so a numeric column holding 42 reads as "42". After the branch
  ''' logic the result is never Nothing, and it is trimmed at both ends.
  ''' </summary>
  Public ReadOnly Property StringValue(ByVal szFieldName As String) As String
    Get
      ' The preset covers a closed reader and an unrecognised m_eDatabase, which assign nothing.
      StringValue = String.Empty

      Select Case m_eDatabase
        Case eDatabase.eSqlCompact

          If Not m_ObjCompactDataReader Is Nothing Then
            If Not m_ObjCompactDataReader.IsClosed Then
              Try
                If Not m_ObjCompactDataReader.Item(szFieldName) Is DBNull.Value Then
                  StringValue = CType(m_ObjCompactDataReader.Item(szFieldName), String)
                Else
                  StringValue = String.Empty
                End If
              Catch ex As Exception
                StringValue = String.Empty
              End Try
            End If
          Else

            Try
              ' m_drow is used here with no Nothing test. If it is Nothing, the resulting
              ' exception is caught and String.Empty is returned, the same outcome as the other
              ' fallbacks.
              If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                StringValue = CType(m_drow.Item(szFieldName), String)
              Else
                StringValue = String.Empty
              End If
            Catch ex As Exception
              StringValue = String.Empty
            End Try
          End If


        Case eDatabase.eLocalDB

          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  StringValue = CType(m_ObjFullDataReader.Item(szFieldName), String)
                Else
                  StringValue = String.Empty
                End If
              Catch ex As Exception
                StringValue = String.Empty
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  StringValue = CType(m_drow.Item(szFieldName), String)
                Else
                  StringValue = String.Empty
                End If
              End If
            Catch ex As Exception
              StringValue = String.Empty
            End Try
          End If

        Case eDatabase.eSQLServerFull

          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  StringValue = CType(m_ObjFullDataReader.Item(szFieldName), String)
                Else
                  StringValue = String.Empty
                End If
              Catch ex As Exception
                StringValue = String.Empty
              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  StringValue = CType(m_drow.Item(szFieldName), String)
                Else
                  StringValue = String.Empty
                End If
              End If
            Catch ex As Exception
              StringValue = String.Empty
            End Try
          End If


        Case eDatabase.eAccess
          If Not m_ODBC_Dr Is Nothing Then
            Try
              ' CType rejects DBNull as a String source, so a null Access field reaches the catch
              ' and becomes String.Empty.
              StringValue = CType(m_ODBC_Dr.Item(szFieldName), String)
            Catch ex As Exception
              StringValue = String.Empty
            End Try
          Else
            Try
              If Not m_drow Is Nothing Then
                ' If m_drow is Nothing, the preset String.Empty stands and is then passed through
                ' the normalisation below.
                StringValue = CType(m_drow.Item(szFieldName), String)
              End If
            Catch ex As Exception
              StringValue = String.Empty
            End Try
          End If
      End Select


      ' CType on a Nothing item yields Nothing, so this step converts it to String.Empty. Every
      ' other result, from any backend, is trimmed, so "  Cola  " becomes "Cola".
      If StringValue Is Nothing Then
        StringValue = String.Empty
      Else
        ' This is the Visual Basic Trim function, so the trailing spaces that fixed-width
        ' character columns carry are removed before the caller sees the value.
        StringValue = Trim(StringValue)
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns the field as a DateTime. Unlike the other accessors there is no explicit preset, so a
  ''' null, missing or unconvertible field returns the default DateTime value instead of a zero.
  ''' </summary>
  Public ReadOnly Property DateValue(ByVal szFieldName As String) As DateTime

    Get
      ' The same failure cases apply as in the numeric accessors (closed reader, Nothing row,
      ' unknown m_eDatabase). In each, the implicit return variable keeps its default.
      Select Case m_eDatabase
        Case eDatabase.eSqlCompact

          If Not m_ObjCompactDataReader Is Nothing Then
            If Not m_ObjCompactDataReader.IsClosed Then
              Try
                If Not m_ObjCompactDataReader.Item(szFieldName) Is DBNull.Value Then
                  ' A string field in a date format the Visual Basic conversion recognises is
                  ' parsed. Any other value throws, and the empty catch leaves the default.
                  DateValue = CType(m_ObjCompactDataReader.Item(szFieldName), DateTime)
                End If
              Catch ex As Exception

              End Try
            End If

          Else

            Try
              ' As in StringValue's Compact fallback, a Nothing m_drow raises an exception that is
              ' caught, so the default DateTime is returned.
              If Not m_drow.Item(szFieldName) Is DBNull.Value Then
                DateValue = CType(m_drow.Item(szFieldName), DateTime)
              End If
            Catch ex As Exception

            End Try

          End If

        Case eDatabase.eLocalDB

          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  DateValue = CType(m_ObjFullDataReader.Item(szFieldName), DateTime)
                End If
              Catch ex As Exception

              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                ' A DBNull field is skipped, not converted, which again leaves the default
                ' DateTime for the caller.
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  DateValue = CType(m_drow.Item(szFieldName), DateTime)
                End If
              End If
            Catch ex As Exception

            End Try
          End If

        Case eDatabase.eSQLServerFull

          If Not m_ObjFullDataReader Is Nothing Then
            If Not m_ObjFullDataReader.IsClosed Then
              Try
                If Not m_ObjFullDataReader.Item(szFieldName) Is DBNull.Value Then
                  DateValue = CType(m_ObjFullDataReader.Item(szFieldName), DateTime)
                End If
              Catch ex As Exception

              End Try
            End If

          Else

            Try
              If Not m_drow Is Nothing Then
                If m_drow.Item(szFieldName) IsNot DBNull.Value Then
                  DateValue = CType(m_drow.Item(szFieldName), DateTime)
                End If
              End If
            Catch ex As Exception

            End Try
          End If


        ' Access reads use Date, the Visual Basic alias for DateTime, with no DBNull test. A null
        ' is rejected by the cast, and the catch keeps the default.
        Case eDatabase.eAccess
          If Not m_ODBC_Dr Is Nothing Then
            Try
              DateValue = CType(m_ODBC_Dr.Item(szFieldName), Date)
            Catch ex As Exception

            End Try
          Else
            Try
              If Not m_drow Is Nothing Then

                ' With m_drow set, a null here also fails the cast into the empty catch. The
                ' default DateTime is returned, the same as in every other branch.
                DateValue = CType(m_drow.Item(szFieldName), Date)

              End If
            Catch ex As Exception

            End Try
          End If
      End Select
    End Get

  End Property


#End Region


End Class
