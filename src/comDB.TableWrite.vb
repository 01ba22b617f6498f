Option Compare Text

Imports System.Text
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports garvavan.com.comDef
Imports garvavan.com.common

Partial Public Class comDB
	'**********************************************************
	'* Subroutine: getKeyWhere
	'* Argument:
	'*   ARG1 - INT - The mode of Key, 0 defined key, 1 error fields
	'*   ARG2 - String - The table ID of definded key
	'*   ARG3 - dataRow - the data row to get record
	'*   ARG4 - String - table alias, if no setting is Null or ""
	'* Purpose: getKeyWhere - Get keywhere = 'A' and BBB = 'B'
	'**********************************************************
	Public Shared Function getKeyWhere(lMode As Integer, lTableid As String, lDataRow As DataRow, lAlias As String) As String
		Dim lFld As Integer = 0
		Dim hasKey As Boolean = False

		Dim keywhere As String
		Dim sqlwhere As StringBuilder
		Dim tablealias, tmpStr, lDataValue As String

		keywhere = ""
		sqlwhere = New StringBuilder
		' Any runtime error below, including a failed conversion while reading or filling a key
		' column, jumps to L5, and the function returns an empty string that callers can test with
		' Len.
		On Error GoTo L5
		' The lookup in DBKeyHash and the call to the two-argument overload always use the
		' lowercase form of the id.
		lTableid = LCase(lTableid)
		' Len treats Nothing like an empty string, so either one gives no prefix. An alias such as
		' "t" becomes "t.", and every column is then written as t.code.
		Select Case Len(lAlias)
			Case 0
				tablealias = ""
			Case Else
				tablealias = Trim(lAlias) & "."
		End Select
		hasKey = False
		' Only the Case Else branch returns this result of the two-argument overload. In modes 0
		' and 1, tmpStr is reused below as scratch text for escaped values.
		tmpStr = getKeyWhere(lMode, lTableid)
		Select Case lMode
			Case 0, 1 '依照keyset查keywhere 
				hasKey = DBKeyHash.Contains(lTableid)
				If hasKey Then
					Dim keyInfo As DBIdxCls = DBKeyHash(lTableid)
					With keyInfo
						.mark = 1
						For lFld = 0 To .count - 1
							' Key fields that the row's table lacks are skipped without error, so
							' the condition then covers only the fields that are present. If none
							' are present, the column scan further down takes over.
							If lDataRow.Table.Columns.Contains(.keyfld(lFld)) = True Then

								' attr holds the getDataType code: below 10 is numeric, 10 is
								' string, 20 is binary or other, and 30 is date. The checks below
								' use < 10 to choose unquoted output.
								.attr(lFld) = getDataType(lDataRow.Table.Columns(.keyfld(lFld)).DataType)

								' A null key value is written back into the caller's row as 0 or
								' an empty string before it is used. The row is therefore changed,
								' and the condition compares against 0 or N''.
								If IsDBNull(lDataRow(.keyfld(lFld))) = True Then
									If .attr(lFld) < 10 Then
										lDataRow(.keyfld(lFld)) = 0
									Else
										lDataRow(.keyfld(lFld)) = ""
									End If
								End If
								sqlwhere.Append(" and ").Append(tablealias).Append(.keyfld(lFld))
								If .attr(lFld) < 10 Then
									' Numeric zero is written as "=0 ", and any other number goes
									' through Format with no pattern. For example, 12.5 gives
									' "=12.5" with no trailing space, and the next term still
									' opens with a space.
									If lDataRow(.keyfld(lFld)) = 0 Then
										sqlwhere.Append("=0 ")
									Else
										sqlwhere.Append("=").Append(Format(lDataRow(.keyfld(lFld))))
									End If
								Else
									' Strings are only right-trimmed and have single quotes
									' doubled, so "O'Neil  " is matched as N'O''Neil' and any
									' leading spaces are kept.
									lDataValue = RTrim(lDataRow(.keyfld(lFld)))
									tmpStr = getReplace(lDataValue, "'", "''")
									sqlwhere.Append("=N'").Append(tmpStr).Append("' ")
								End If
							End If
						Next
					End With

					keywhere = sqlwhere.ToString
					If Len(keywhere) > 0 Then
						' Every term starts with " and ", and Mid from position 5 drops the first
						' four characters. So " and code=N'A'  and no=3" becomes " code=N'A'  and
						' no=3".
						keywhere = Mid(keywhere, 5)
					End If
				End If

				' This is the fallback when no key definition exists or none of its fields are in
				' the row's table: the condition is built from the row's own column values
				' instead.
				If Len(keywhere) = 0 Then
					With lDataRow.Table
						For lFld = 0 To .Columns.Count - 1
							' Only the first sixteen columns, indexes 0 to 15, take part.
							If lFld > 15 Then
								Exit For
							End If
							' Columns whose name contains "sys" anywhere, in any letter case, are
							' left out of the condition.
							If InStr(1, .Columns(lFld).ColumnName, "sys", CompareMethod.Text) = 0 Then
								' The type is taken from the value in the row rather than from the
								' column, through getDataKeyType. Values coded 20, such as byte
								' arrays, add no term.
								Select Case getDataKeyType(lDataRow(lFld))
									Case 0 To 9
										sqlwhere.Append(" and ").Append(.Columns(lFld).ColumnName)
										' The pattern prints up to fifteen decimals and drops
										' trailing zeros, so 3.50 becomes "=3.5" and 7 becomes
										' "=7".
										sqlwhere.Append("=").Append(Format(lDataRow(lFld), "#0.###############"))
									' Date values, coded 30, are compared as trimmed text literals
									' in the same way as strings.
									Case 10 To 19, 30 To 39
										sqlwhere.Append(" and ").Append(.Columns(lFld).ColumnName)
										lDataValue = Trim(lDataRow(lFld))
										tmpStr = getReplace(lDataValue, "'", "''")
										sqlwhere.Append("=N'").Append(tmpStr).Append("' ")
								End Select
							End If
						Next
					End With

					keywhere = sqlwhere.ToString
					If Len(keywhere) > 0 Then
						keywhere = Mid(keywhere, 5)
					End If
				End If
				Return keywhere
			' Modes other than 0 and 1 return the two-argument overload's result unchanged.
			Case Else 'dictionary method, total defainedreader 
				Return tmpStr
		End Select
		Return ""
		'轉換錯誤時不回傳不完整的條件
L5:
		Return ""
	End Function

	''' <summary>
	''' Maps a column's .NET type to the code that the insert, update and key builders test: 1 for
	''' integer types, 2 for floating and decimal types, 10 for String, 30 for dates, and 20 for
	''' byte arrays and every other type. Callers read 0-9 as unquoted numbers, 10-19 and 30-39 as
	''' quoted text, and 20-29 as parameters.
	''' </summary>
	Public Shared Function getDataType(lVal As Type) As Integer
		Dim ltype As String = Convert.ToString(lVal)
		Dim iResult As Integer
		' Byte arrays are recognised by type name before the Select. Any unlisted type, such as
		' Boolean, Char or Guid, also falls to 20 below, so such columns are sent as parameters
		' rather than literals.
		If ltype.IndexOf("System.Byte[]") >= 0 Then
			Return 20
		Else
			Select Case lVal
				Case GetType(String)
					iResult = 10
				Case GetType(Integer), GetType(Byte), GetType(SByte), GetType(Short), GetType(UShort), GetType(UInteger), GetType(ULong), GetType(Long)
					iResult = 1
				Case GetType(Single), GetType(Double), GetType(Decimal), GetType(SqlTypes.SqlMoney)
					iResult = 2
				Case GetType(SqlTypes.SqlByte)
					iResult = 1
				Case GetType(SqlTypes.SqlDateTime), GetType(DateTime)
					iResult = 30
				Case Else
					iResult = 20
			End Select
			Return iResult
		End If
	End Function

	''' <summary>
	''' Classifies a runtime value rather than a column type. Unlike getDataType, Boolean counts as
	''' numeric (1) and Char as text (10), while unsigned integers, SByte, DBNull and Empty fall to
	''' 10.
	''' </summary>
	Public Shared Function getDataKeyType(lVal As Object) As Integer
		Dim tmptype As TypeCode = Convert.GetTypeCode(lVal)
		Select Case tmptype
			Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
				Return 1
			Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
				Return 2
			Case TypeCode.String, TypeCode.Char
				Return 10
			Case TypeCode.DateTime
				Return 30
			Case TypeCode.Object
				Return 20
			Case Else
				Return 10
		End Select

	End Function

	''' <summary>
	''' The column is created with only a name, so its DataType is String and getDataType reports it
	''' as 10.
	''' </summary>
	Public Shared Sub tableAddColumn(lTable As DataTable, lColName As String)
		Dim tmpColumn As New DataColumn(lColName)
		lTable.Columns.Add(tmpColumn)
	End Sub

	''' <summary>
	''' Copies lData into a new row by position, so lData needs at least one entry per column, and
	''' extra entries are ignored. A negative lrow appends the row; otherwise it is inserted at
	''' index lrow.
	''' </summary>
	Public Shared Sub tableAddRow(LTable As DataTable, lData() As String, lrow As Integer)
		Dim lFld As Integer

		Dim tmpRow As DataRow = LTable.NewRow
		With LTable
			For lFld = 0 To .Columns.Count - 1
				tmpRow(lFld) = lData(lFld)
			Next
		End With
		If lrow < 0 Then
			LTable.Rows.Add(tmpRow)
		Else
			LTable.Rows.InsertAt(tmpRow, lrow)
		End If
	End Sub

	''' <summary>
	''' Doubles each single quote and wraps the value in preChar and a closing quote plus a space,
	''' so "it's" becomes N'it''s' followed by a space.
	''' </summary>
	Public Shared Function getFldValue(lVal As String) As String
		Dim tmpStr As String
		tmpStr = Replace(lVal, "'", "''")
		getFldValue = preChar & tmpStr & "' "
	End Function

	''' <summary>
	''' Opening text for string literals. The insert and update builders copy it into pchar and swap
	''' in a plain quote when the connection mode is 2.
	''' </summary>
	Public Shared preChar As String = "N'"

	''' <summary>
	''' Replaces DBNull with 0 in numeric columns and with an empty string in string and date
	''' columns. Columns coded 20, such as binary ones, stay null.
	''' </summary>
	Public Shared Sub rowInit(lTable As DataTable, lRow As DataRow)
		Dim lFld As Integer
		With lTable
			For lFld = 0 To .Columns.Count - 1
				If IsDBNull(lRow(lFld)) = True Then
					Select Case getDataType(.Columns(lFld).DataType)
						Case 0 To 9
							lRow(lFld) = 0
						Case 10 To 19, 30 To 39
							lRow(lFld) = ""
					End Select
				End If
			Next
		End With
	End Sub

	''' <summary>
	''' In mode 3, a value of zero makes each insert or update without binary columns run at once
	''' through executeCommand. Any other value hands the statement to executeSql and reports
	''' success with ret = 1.
	''' </summary>
	Public Shared batchOn As Integer

	''' <summary>
	''' Builds one INSERT covering every column of the table registered at TblSet(lDsIdx), reading
	''' values from lData by column position, so lData must have the same column layout. Returns -1
	''' when the execution result is zero or more, and 0 otherwise.
	''' </summary>
	Public Shared Function tableInsert(lDsIdx As Integer, lData As DataRow) As Integer
		Dim lTable As DataTable
		Dim execSql As String = ""

		Dim valuesText As String = ""

		Dim pvalue As String
		Dim blobFldCount As Integer = 0, colcount As Integer

		Dim dbIdx As Integer = TblSet(lDsIdx).dbidx
		Dim pchar As String = preChar
		Dim insertSql As String
		Dim ret As Integer = 0

		Dim colStr As StringBuilder = New StringBuilder
		Dim valueStr As StringBuilder = New StringBuilder
		Dim sqlCmd As SqlCommand
		Dim oleCmd As OleDbCommand

		' The DataSet table is found by TblSet's tableid, while the statement is written against
		' orgtbl, so the local table name and the database table name can differ.
		lTable = DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid)
		Select Case DBSet(dbIdx).mode
			Case 2
				pchar = "'"
		End Select


		' executeSqlCommit runs before this statement is built, so whatever it handles goes ahead
		' of the insert.
		executeSqlCommit()


		insertSql = "insert into " & TblSet(lDsIdx).orgtbl

		For colcount = 0 To lTable.Columns.Count - 1
			colStr.Append(",").Append(lTable.Columns(colcount).ColumnName)
			Select Case getDataType(lTable.Columns(colcount).DataType)
				Case 0 To 9
					' Null, and anything whose Val is 0 (including non-numeric text), is written
					' as 0. Other values pass through getValue and Format.
					If IsDBNull(lData(colcount)) = True Then
						valueStr.Append(",").Append("0")
					ElseIf Val(lData(colcount)) = 0 Then
						valueStr.Append(",").Append("0")
					Else

						valueStr.Append(",").Append(Format(getValue(lData(colcount))))
					End If
				Case 10 To 19, 30 To 39
					' Null or blank text is stored as a single space in plain quotes. Other text
					' has its quotes doubled, is trimmed and gets the pchar prefix, so "O'Neil "
					' becomes N'O''Neil'.
					If IsDBNull(lData(colcount)) = True Then
						valueStr.Append(",").Append("' '")
					ElseIf Len(Trim(lData(colcount))) = 0 Then
						valueStr.Append(",").Append("' '")
					Else
						pvalue = Replace(lData(colcount), "'", "''")

						If Len(pvalue) < 256 Then
							valueStr.Append(",").Append(pchar).Append(Trim(pvalue)).Append("'")
						Else
							valueStr.Append(",").Append(pchar).Append(Trim(pvalue)).Append("'")
						End If
					End If
				' Binary-coded columns get a placeholder instead of a literal: "?" for mode 2 and
				' @Name@ otherwise. The parameters added later walk the columns in the same order,
				' which the positional "?" form relies on.
				Case 20 To 29
					Select Case DBSet(dbIdx).mode
						Case 2
							valueStr.Append(",?")
							blobFldCount = blobFldCount + 1
						Case Else
							valueStr.Append(",@").Append(lTable.Columns(colcount).ColumnName).Append("@")
							blobFldCount = blobFldCount + 1
					End Select
			End Select
		Next
		execSql = insertSql
		pvalue = colStr.ToString
		valuesText = valueStr.ToString

		' Mid from position 2 drops the leading comma of each list, giving for example "insert
		' into T ( a,b ) values ( 1,N'x')". The text is kept in the shared curExecSql.
		curExecSql = insertSql & " ( " & Mid(pvalue, 2) & " ) values ( " & Mid(valuesText, 2) & ")"

		' Modes 0 and 1 build a SqlCommand and mode 2 an OleDbCommand from the same getSqlCommand
		' call. Mode 3 keeps only the SQL text in execSql.
		Select Case DBSet(dbIdx).mode
			Case 0, 1
				sqlCmd = getSqlCommand(dbIdx, curExecSql)
			Case 2
				oleCmd = getSqlCommand(dbIdx, curExecSql)
			Case 3

				execSql = curExecSql & ""
		End Select

		If blobFldCount > 0 Then '具有blob field
			For colcount = 0 To lTable.Columns.Count - 1
				Select Case getDataType(lTable.Columns(colcount).DataType)
					Case 20 To 29
						Select Case DBSet(dbIdx).mode
							Case 0, 1
								pvalue = "@" & lTable.Columns(colcount).ColumnName & "@"
								' The parameter name repeats the @Name@ marker placed in the
								' values list, and its value is the raw column value.
								sqlCmd.Parameters.Add(pvalue, SqlDbType.Image)
								sqlCmd.Parameters.Item(pvalue).Value = lData(colcount)

							Case 2

								' OleDb parameters are bound to the "?" marks by position, not by
								' the name given here.
								oleCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter(lTable.Columns(colcount).ColumnName, lData(colcount)))
							Case 3
								' Mode 3 has no command object. Each binary value is therefore
								' appended to the statement text after "|||" as the marker name,
								' "[" and encodeText's output, and a null value is encoded from an
								' empty string.
								pvalue = "@" & lTable.Columns(colcount).ColumnName & "@"

								If IsDBNull(lData(colcount)) = True Then
									execSql = execSql & "|||" & pvalue & "[" & encodeText(0, "")
								Else
									execSql = execSql & "|||" & pvalue & "[" & encodeText(0, lData(colcount))
								End If
						End Select
				End Select
			Next
		End If

		Select Case DBSet(dbIdx).mode
			Case 0, 1
				' The message text goes to executeCommand as its third argument; the update
				' functions call it without one.
				ret = executeCommand(TblSet(lDsIdx).dbidx, sqlCmd, "新增資料鍵值重複")
			Case 2
				ret = executeCommand(TblSet(lDsIdx).dbidx, oleCmd, "新增資料鍵值重複")
			Case 3
				' With binary values, executeSqlCommit runs first and the statement is executed at
				' once, even when batchOn is set.
				If batchOn = 0 Or blobFldCount > 0 Then
					If blobFldCount > 0 Then
						executeSqlCommit()
					End If
					curExecSql = execSql & ""
					ret = executeCommand(TblSet(lDsIdx).dbidx, execSql, "新增資料鍵值重複")
				Else
					executeSql(TblSet(lDsIdx).dbidx, execSql)
					ret = 1
				End If
		End Select
		' Returns -1, the VB value of True, on success and 0 on failure.
		If ret >= 0 Then
			tableInsert = -1
		Else
			tableInsert = 0
		End If
	End Function

	''' <summary>
	''' Updates every column of the registered table, using lKey as the complete WHERE condition
	''' text. An empty lKey shows a message and returns 0 without contacting the database. Here
	''' executeSqlCommit is called only on the mode 3 binary path.
	''' </summary>
	Public Shared Function tableUpdate(lDsIdx As Integer, lData As DataRow, lKey As String) As Integer
		Dim lTable As DataTable
		Dim execSql As String = ""
		Dim blobParamName As String

		Dim pvalue As String
		Dim blobFldCount As Integer = 0, colcount As Integer

		Dim dbIdx As Integer = TblSet(lDsIdx).dbidx

		Dim updateSql As String
		Dim pchar As String
		Dim setStr As StringBuilder = New StringBuilder
		Dim sqlCmd As SqlClient.SqlCommand
		Dim oleCmd As OleDb.OleDbCommand
		Dim ret As Integer = 0

		If Len(lKey) = 0 Then
			showDBMessage("資料鍵值未定義 (" & TblSet(lDsIdx).orgtbl & ")")
			Return 0
		End If

		pchar = preChar
		Select Case DBSet(dbIdx).mode
			Case 2
				pchar = "'"
		End Select
		lTable = DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid)
		updateSql = "update " & TblSet(lDsIdx).orgtbl
		For colcount = 0 To lTable.Columns.Count - 1
			setStr.Append(",").Append(lTable.Columns(colcount).ColumnName).Append("=")
			Select Case getDataType(lTable.Columns(colcount).DataType)
				Case 0 To 9
					If IsDBNull(lData(colcount)) = True Then
						setStr.Append("0")
					ElseIf Val(lData(colcount)) = 0 Then
						setStr.Append("0")
					Else
						setStr.Append(Format(getValue(lData(colcount))))
					End If
				Case 10 To 19, 30 To 39
					If IsDBNull(lData(colcount)) = True Then
						setStr.Append("' '")
					Else
						' The trimmed value is written back into lData, so the caller's row
						' changes; text that is blank after trimming becomes ' '.
						lData(colcount) = Trim(lData(colcount))
						pvalue = getReplace(lData(colcount), "'", "''")
						If Len(pvalue) = 0 Then
							setStr.Append("' '")
						Else

							If Len(pvalue) < 256 Then
								setStr.Append(pchar).Append(pvalue).Append("'")
							Else
								setStr.Append(pchar).Append(pvalue).Append("'")
							End If
						End If
					End If
				Case 20 To 29
					Select Case DBSet(dbIdx).mode
						Case 2
							setStr.Append("?")
							blobFldCount = blobFldCount + 1
						Case Else
							setStr.Append("@").Append(lTable.Columns(colcount).ColumnName).Append("@")
							blobFldCount = blobFldCount + 1
					End Select
			End Select
		Next

		execSql = updateSql
		pvalue = setStr.ToString

		' lKey is appended as given. For example, "code=N'A'" yields "update T set a=1,b=N'x'
		' where code=N'A'".
		curExecSql = updateSql & " set " & Mid(pvalue, 2) & " where " & lKey

		Select Case DBSet(dbIdx).mode
			Case 0, 1
				sqlCmd = getSqlCommand(dbIdx, curExecSql)
			Case 2
				oleCmd = getSqlCommand(dbIdx, curExecSql)
			Case 3
				execSql = curExecSql & ""
		End Select


		If blobFldCount > 0 Then '具有blob field
			For colcount = 0 To lTable.Columns.Count - 1
				Select Case getDataType(lTable.Columns(colcount).DataType)
					Case 20 To 29
						Select Case DBSet(dbIdx).mode
							Case 0, 1
								blobParamName = "@" & lTable.Columns(colcount).ColumnName & "@"
								sqlCmd.Parameters.Add(blobParamName, SqlDbType.Image)
								sqlCmd.Parameters.Item(blobParamName).Value = lData(colcount)
							Case 2
								oleCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter(lTable.Columns(colcount).ColumnName, lData(colcount)))
							Case 3

								blobParamName = "@" & lTable.Columns(colcount).ColumnName & "@"
								If IsDBNull(lData(colcount)) = True Then
									execSql = execSql & "|||" & blobParamName & "[" & encodeText(0, "")
								Else
									execSql = execSql & "|||" & blobParamName & "[" & encodeText(0, lData(colcount))
								End If
						End Select
				End Select
			Next
		End If

		' For modes 0 to 2, execSql still holds only "update " and the table name at this point,
		' so that short text is what curExecSql keeps while the command runs. Mode 3 has the full
		' statement here.
		curExecSql = execSql

		Select Case DBSet(dbIdx).mode
			Case 0, 1
				ret = executeCommand(TblSet(lDsIdx).dbidx, sqlCmd)
			Case 2
				ret = executeCommand(TblSet(lDsIdx).dbidx, oleCmd)
			Case 3
				curExecSql = execSql & ""
				If batchOn = 0 Or blobFldCount > 0 Then
					If blobFldCount > 0 Then
						executeSqlCommit()
					End If
					ret = executeCommand(TblSet(lDsIdx).dbidx, execSql)
				Else
					executeSql(TblSet(lDsIdx).dbidx, execSql)
					ret = 1
				End If
		End Select
		If ret >= 0 Then
			tableUpdate = -1
		Else
			tableUpdate = 0
		End If

	End Function

	''' <summary>
	''' Uses the registered orgtbl as the table id for the key lookup.
	''' </summary>
	Public Shared Function tableUpdate(lDsIdx As Integer, lData As DataRow, lOldData As DataRow) As Integer
		tableUpdate = tableUpdate(lDsIdx, TblSet(lDsIdx).orgtbl, lData, lOldData)

	End Function

	''' <summary>
	''' Writes only the columns whose value in lData differs from lOldData, plus every column coded
	''' 20, so a row with no changes leads to no database call.
	''' </summary>
	Public Shared Function tableUpdate(lDsIdx As Integer, lTableId As String, lData As DataRow, lOldData As DataRow) As Integer
		Dim lTable As DataTable
		Dim execSql As String = ""
		Dim dbIdx As Integer = TblSet(lDsIdx).dbidx
		Dim keyWhere As String

		Dim blobParamName As String

		Dim pvalue As String
		Dim blobFldCount As Integer = 0, colcount As Integer
		Dim fieldCount As Integer = 0
		Dim sqlCmd As SqlCommand

		Dim setStr As StringBuilder = New StringBuilder
		Dim updateSql As String
		Dim pchar As String
		Dim oleCmd As OleDbCommand
		Dim ret As Integer = 0

		pchar = preChar
		Select Case DBSet(dbIdx).mode
			Case 2
				pchar = "'"

		End Select
		executeSqlCommit()

		lTable = DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid)
		updateSql = "update " & TblSet(lDsIdx).orgtbl
		For colcount = 0 To lTable.Columns.Count - 1
			' Columns are compared by position, so lData and lOldData must share the table's
			' layout.
			If getDataType(lTable.Columns(colcount).DataType) = 20 OrElse lData(colcount) <> lOldData(colcount) Then
				fieldCount = fieldCount + 1
				setStr.Append(",").Append(lTable.Columns(colcount).ColumnName).Append("=")
				Select Case getDataType(lTable.Columns(colcount).DataType)
					Case 0 To 9
						If IsDBNull(lData(colcount)) = True Then
							setStr.Append("0")
						ElseIf Val(lData(colcount)) = 0 Then
							setStr.Append("0")
						Else
							setStr.Append(Format(getValue(lData(colcount))))
						End If
					Case 10 To 19, 30 To 39
						If IsDBNull(lData(colcount)) = True Then
							setStr.Append("' '")

						Else
							' As in the lKey overload, the trimmed text is stored back into lData.
							lData(colcount) = Trim(lData(colcount))
							pvalue = getReplace(lData(colcount), "'", "''")
							If Len(pvalue) = 0 Then
								setStr.Append("' '")
							Else
								If Len(pvalue) < 256 Then
									setStr.Append(pchar).Append(pvalue).Append("'")
								Else
									setStr.Append(pchar).Append(pvalue).Append("'")
								End If
							End If
						End If
					Case 20 To 29
						Select Case DBSet(dbIdx).mode
							Case 2
								setStr.Append("?")
								blobFldCount = blobFldCount + 1
							Case Else
								setStr.Append("@").Append(lTable.Columns(colcount).ColumnName).Append("@")
								blobFldCount = blobFldCount + 1
						End Select

				End Select
			End If

		Next
		execSql = updateSql
		pvalue = setStr.ToString

		' With no changed columns, the function returns -1 without building a key or running
		' anything.
		If fieldCount > 0 Then
			' The key condition comes from the old row, so a row whose key columns were edited is
			' still found by its previous key values.
			keyWhere = getKeyWhere(1, lTableId, lOldData)

			' An empty condition stops the update with a message and returns 0.
			If Len(keyWhere) = 0 Then
				showDBMessage("資料鍵值未定義 (" & TblSet(lDsIdx).orgtbl & ")")
				Return 0
			End If

			curExecSql = updateSql & " set " & Mid(pvalue, 2) & " where " & keyWhere
			Select Case DBSet(dbIdx).mode
				Case 0, 1
					sqlCmd = getSqlCommand(dbIdx, curExecSql)
				Case 2
					oleCmd = getSqlCommand(dbIdx, curExecSql)
				Case 3
					execSql = curExecSql & ""
			End Select
			If blobFldCount > 0 Then '具有blob field
				For colcount = 0 To lTable.Columns.Count - 1
					Select Case getDataType(lTable.Columns(colcount).DataType)
						Case 20 To 29
							Select Case DBSet(dbIdx).mode
								Case 0, 1
									blobParamName = "@" & lTable.Columns(colcount).ColumnName & "@"
									sqlCmd.Parameters.Add(blobParamName, SqlDbType.Image)
									sqlCmd.Parameters.Item(blobParamName).Value = lData(colcount)
								Case 2
									oleCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter(lTable.Columns(colcount).ColumnName, lData(colcount)))
								Case 3

									blobParamName = "@" & lTable.Columns(colcount).ColumnName & "@"
									If IsDBNull(lData(colcount)) = True Then
										execSql = execSql & "|||" & blobParamName & "[" & encodeText(0, "")
									Else
										execSql = execSql & "|||" & blobParamName & "[" & encodeText(0, lData(colcount))
									End If
							End Select
					End Select
				Next
			End If


			Select Case DBSet(dbIdx).mode
				Case 0, 1
					ret = executeCommand(TblSet(lDsIdx).dbidx, sqlCmd)
				Case 2
					ret = executeCommand(TblSet(lDsIdx).dbidx, oleCmd)
				Case 3
					curExecSql = execSql & ""
					' Binary values force executeSqlCommit and an immediate run, as in
					' tableInsert; otherwise batchOn decides whether the statement runs now.
					If batchOn = 0 Or blobFldCount > 0 Then
						If blobFldCount > 0 Then
							executeSqlCommit()
						End If
						ret = executeCommand(TblSet(lDsIdx).dbidx, execSql)
					Else
						executeSql(TblSet(lDsIdx).dbidx, execSql)
						ret = 1
					End If
			End Select
			If ret >= 0 Then
				Return -1
			Else
				Return 0
			End If
		Else
			Return -1
		End If
	End Function

End Class
