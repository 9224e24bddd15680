' Rewrites a SELECT into two queries: one that returns no rows, handed back through emptyQuery,
' and one that reads a given result table and combines its rows again under the column aliases.
' BuildEmptyResultQuery drives the work: it rejects some keywords, strips modifiers and cuts the
' text into clauses by keyword position. It then calls ParseColumnList on the select list, and
' SplitTopLevelList and ResolveOrderColumn on the GROUP BY and ORDER BY lists. The columns and
' aliases arrays share indexes, and ResolveOrderColumn relies on that pairing.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Module SqlQueryRewriter
	
	''' <summary>
	''' Splits a select list into expressions and backtick-quoted aliases with matching indexes:
	''' "t.id, COUNT(*) as n, CONCAT(a,b)" gives "t.id"/`id`, "COUNT(*)"/`n` and
	''' "CONCAT(a,b)"/`CONCAT(a,b)`.
	''' </summary>
	Sub ParseColumnList(ByVal columnList As String, ByRef columns() As String, ByRef aliases() As String)
		
		Dim idx As Integer
		Dim parts(1) As String
		Dim buffer As New System.Text.StringBuilder
		Dim parenDepth As Integer
		Dim inQuotes As Boolean
		Dim i As Integer
		
		buffer.Append(columnList)
		
		parenDepth = 0
		inQuotes = False
		' Either quote character flips inQuotes, and parentheses are only counted outside quotes.
		For i = 0 To buffer.Length - 1
			If (buffer.Chars(i) = "(" And inQuotes = False) Then
				parenDepth = parenDepth + 1
			ElseIf (buffer.Chars(i) = ")" And inQuotes = False) Then 
				parenDepth = parenDepth - 1
			ElseIf (buffer.Chars(i) = """" Or buffer.Chars(i) = "'") Then 
				If inQuotes = True Then
					inQuotes = False
				Else
					inQuotes = True
				End If
			End If
			
			' A nested or quoted comma becomes a tab so the Split below passes over it; each item
			' turns tabs back into commas afterwards.
			If (buffer.Chars(i) = "," And (parenDepth > 0 Or inQuotes = True)) Then 
				buffer.Chars(i) = vbTab
			End If
		Next 
		
		columns = Split(buffer.ToString, ",")
		ReDim aliases(UBound(columns))
		
		For idx = 0 To UBound(columns)
			
			columns(idx) = Replace(columns(idx), vbTab, ",")
			' CompareMethod.Text lets " AS " match too; only an item with exactly one separator
			' counts as aliased, since two or more give UBound above 1.
			parts = Split(columns(idx), " as ", - 1, CompareMethod.Text)
			
			If UBound(parts) = 1 Then
				'found "as" alias
				columns(idx) = Trim(parts(0))
				aliases(idx) = "`" & Trim(parts(1)) & "`"
			Else
				columns(idx) = Trim(columns(idx))
				' A bare qualified name takes the text after its last dot: for "db.t.col",
				' InStrRev is 5 and the length is 8 - 5 = 3, so Mid returns "col"; IsNumeric keeps
				' "1.5" whole.
				If InStr(columns(idx), ".") > 0 And InStr(columns(idx), " ") = 0 And Not IsNumeric(columns(idx)) And InStr(columns(idx), "(") = 0 Then
					aliases(idx) = "`" & Mid(columns(idx), InStrRev(columns(idx), ".") + 1, Len(columns(idx)) - InStrRev(columns(idx), ".")) & "`"
				Else
					'Ok, just set it:
					aliases(idx) = "`" & Trim(columns(idx)) & "`"
				End If
			End If
			
		Next 
	End Sub
	
	''' <summary>
	''' Uses the same comma masking as ParseColumnList but only trims the items, with no alias
	''' handling.
	''' </summary>
	Sub SplitTopLevelList(ByVal list As String, ByRef items() As String)
		
		Dim idx As Integer
		Dim buffer As New System.Text.StringBuilder
		Dim parenDepth As Integer
		Dim inQuotes As Boolean
		Dim i As Integer
		
		buffer.Append(list)
		
		parenDepth = 0
		inQuotes = False
		For i = 0 To buffer.Length - 1
			If (buffer.Chars(i) = "(" And inQuotes = False) Then
				parenDepth = parenDepth + 1
			ElseIf (buffer.Chars(i) = ")" And inQuotes = False) Then 
				parenDepth = parenDepth - 1
			ElseIf (buffer.Chars(i) = """" Or buffer.Chars(i) = "'") Then 
				If inQuotes = True Then
					inQuotes = False
				Else
					inQuotes = True
				End If
			End If
			
			If (buffer.Chars(i) = "," And (parenDepth > 0 Or inQuotes = True)) Then 
				buffer.Chars(i) = vbTab
			End If
		Next 
		
		items = Split(buffer.ToString, ",")
		
		For idx = 0 To UBound(items)
			items(idx) = Replace(items(idx), vbTab, ",")
			items(idx) = Trim(items(idx))
		Next 
		
	End Sub
	
	''' <summary>
	''' For columns "t.id" with aliases "`id`", the item "t.id desc" gives "`id` DESC", while the
	''' unknown "n desc" gives "n DESC"; the direction always comes back upper case.
	''' </summary>
	Function ResolveOrderColumn(ByVal item As String, ByRef columns() As String, ByRef aliases() As String) As String
		
		'Checks if input is matching from the list arrays
		'if found returns the matching alias
		'if not, just return the same item
		
		Dim idx As Integer
		Dim result As String
		Dim baseItem As String
		Dim direction As String
		
		result = ""
		baseItem = item
		direction = ""
		
		'Deal with ASC and DESC
		If UCase(VB.Right(baseItem, 4)) = " ASC" Then
			direction = " ASC"
			baseItem = Trim(Left(baseItem, Len(baseItem) - 4))
		End If
		If UCase(VB.Right(baseItem, 5)) = " DESC" Then
			direction = " DESC"
			baseItem = Trim(Left(baseItem, Len(baseItem) - 5))
		End If
		
		' The loop does not stop at a match, so if two columns are equal the alias of the later
		' one wins.
		For idx = 0 To UBound(columns)
			If LCase(columns(idx)) = LCase(baseItem) Then
				result = aliases(idx)
			End If
		Next 
		
		If result = "" Then
			result = baseItem
		End If
		
		ResolveOrderColumn = result & direction
		
	End Function
	
	''' <summary>
	''' Returns the rewritten query, or an error text for an unsupported keyword, in which case
	''' emptyQuery is left unset.
	''' </summary>
	Public Function BuildEmptyResultQuery(ByVal query As String, ByRef emptyQuery As String, ByVal resultTable As String) As String
		
		'Shall construct the query for a 0=1 where statement.
		
		Dim idx As Integer
		Dim unsupported() As String
		Dim hasUnsupported As Boolean
		Dim skippable() As String
		Dim keyword As String
		Dim buffer As New System.Text.StringBuilder
		Dim sql As String
		Dim sqlLen As Integer
		Dim pos As Integer
		Dim matched As String
		Dim selectPos As Integer
		Dim intoPos As Integer
		Dim fromPos As Integer
		Dim wherePos As Integer
		Dim groupPos As Integer
		Dim havingPos As Integer
		Dim orderPos As Integer
		Dim limitPos As Integer
		Dim selectList As String
		Dim intoTarget As String
		Dim fromClause As String
		Dim whereClause As String
		Dim groupClause As String
		Dim havingClause As String
		Dim orderClause As String
		Dim limitClause As String
		Dim result As String
		Dim fieldList As String
		Dim columns() As String
		Dim aggregates() As String
		Dim aliases() As String
		Dim groupItems() As String
		Dim groupResolved() As String
		Dim groupList As String
		Dim orderItems() As String
		Dim orderResolved() As String
		Dim orderList As String
		Dim isDistinct As Boolean
		Dim isAll As Boolean
		Dim isDistinctRow As Boolean
		
		'Unsupported keywords, these are reported as an error:
		unsupported = New String() {"AVG(", "STD(", "STD_DEV(", "BIT_OR(", "BIT_AND(", "UNION "}
		
		'skippable is for keywords that can be skipped:
		skippable = New String() {" STRAIGHT_JOIN ", " SQL_SMALL_RESULT ", " SQL_BIG_RESULT ", " SQL_BUFFER_RESULT ", " SQL_CACHE ", " SQL_NO_CACHE ", " SQL_CALC_FOUND_ROWS ", " HIGH_PRIORITY "}
		
		buffer.Append(query)
		
		hasUnsupported = False
		' After Exit For, keyword still holds the hit, so the message can name it without its "(",
		' as in "AVG".
		For Each keyword In unsupported
			pos = InStr(query, keyword, CompareMethod.Text)
			If pos > 0 Then
				hasUnsupported = True
				Exit For
			End If
		Next keyword
		
		If hasUnsupported = True Then
			Return "Error 9990, Unsupported SQL Keyword Used: " & Replace(keyword, "(", "")
		End If
		
		'Remove specific keywords:
		buffer.Replace(vbTab, " ")
		' Tabs and line breaks become spaces so a keyword next to a line break still matches
		' the " KEYWORD " searches below, which find whole words only.
		buffer.Replace(vbLf, " ")
		buffer.Replace(vbCr, " ")
		' InStr is 1-based and StringBuilder.ToString(start, length) is 0-based, hence pos - 1.
		' The text is read back in its own casing because StringBuilder.Replace matches exactly,
		' and it then replaces every occurrence of that spelling.
		pos = InStr(buffer.ToString, " DISTINCTROW ", CompareMethod.Text)
		If pos > 0 Then
			matched = buffer.ToString(pos - 1, Len(" DISTINCTROW "))
			buffer.Replace(matched, " ")
			' The flags let the rewritten query put the removed modifier back after SELECT.
			isDistinctRow = True
		Else
			isDistinctRow = False
		End If
		pos = InStr(buffer.ToString, " DISTINCT ", CompareMethod.Text)
		If pos > 0 Then
			matched = buffer.ToString(pos - 1, Len(" DISTINCT "))
			buffer.Replace(matched, " ")
			isDistinct = True
		Else
			isDistinct = False
		End If
		pos = InStr(buffer.ToString, " ALL ", CompareMethod.Text)
		If pos > 0 Then
			matched = buffer.ToString(pos - 1, Len(" ALL "))
			buffer.Replace(matched, " ")
			isAll = True
		Else
			isAll = False
		End If
		
		For Each keyword In skippable
			
			pos = InStr(buffer.ToString, keyword, CompareMethod.Text)
			If pos > 0 Then
				matched = buffer.ToString(pos - 1, Len(keyword))
				buffer.Replace(matched, " ")
			End If
		Next keyword
		
		sql = buffer.ToString
		sqlLen = Len(sql)
		
		'Find the most important parts of the query:
		selectPos = InStr(sql, "SELECT ", CompareMethod.Text)
		intoPos = InStr(sql, "INTO ", CompareMethod.Text)
		fromPos = InStr(sql, "FROM ", CompareMethod.Text)
		wherePos = InStr(sql, "WHERE ", CompareMethod.Text)
		groupPos = InStr(sql, "GROUP BY ", CompareMethod.Text)
		havingPos = InStr(sql, "HAVING ", CompareMethod.Text)
		orderPos = InStr(sql, "ORDER BY ", CompareMethod.Text)
		limitPos = InStr(sql, "LIMIT ", CompareMethod.Text)
		
		' Each clause runs from the end of its keyword to the next present keyword in the order
		' INTO, FROM, WHERE, GROUP BY, HAVING, ORDER BY, LIMIT, or to the end of the text.
		If intoPos > 0 Then
			selectList = Trim(Mid(sql, selectPos + 7, intoPos - selectPos - 7 - 1))
			intoTarget = Trim(Mid(sql, intoPos + 5, fromPos - intoPos - 5 - 1))
		Else
			' For "SELECT a FROM t", selectPos 1 and fromPos 10 give Mid(sql, 8, 10 - 1 - 7 - 1 =
			' 1), which is "a"; the extra 1 drops the space before FROM.
			selectList = Trim(Mid(sql, selectPos + 7, fromPos - selectPos - 7 - 1))
			intoTarget = ""
		End If
		
		If wherePos > 0 Then
			fromClause = Trim(Mid(sql, fromPos + 5, wherePos - fromPos - 5 - 1))
		ElseIf groupPos > 0 Then 
			fromClause = Trim(Mid(sql, fromPos + 5, groupPos - fromPos - 5 - 1))
		ElseIf havingPos > 0 Then 
			fromClause = Trim(Mid(sql, fromPos + 5, havingPos - fromPos - 5 - 1))
		ElseIf orderPos > 0 Then 
			fromClause = Trim(Mid(sql, fromPos + 5, orderPos - fromPos - 5 - 1))
		ElseIf limitPos > 0 Then 
			fromClause = Trim(Mid(sql, fromPos + 5, limitPos - fromPos - 5 - 1))
		Else
			' With nothing after FROM, the length runs to the end: in "SELECT a FROM t", 15 - 10 -
			' 4 = 1 covers only "t".
			fromClause = Trim(Mid(sql, fromPos + 5, sqlLen - fromPos - 4))
		End If
		
		'find Where clause:
		If wherePos > 0 Then
			If groupPos > 0 Then
				whereClause = Trim(Mid(sql, wherePos + 6, groupPos - wherePos - 6 - 1))
			ElseIf havingPos > 0 Then 
				whereClause = Trim(Mid(sql, wherePos + 6, havingPos - wherePos - 6 - 1))
			ElseIf orderPos > 0 Then 
				whereClause = Trim(Mid(sql, wherePos + 6, orderPos - wherePos - 6 - 1))
			ElseIf limitPos > 0 Then 
				whereClause = Trim(Mid(sql, wherePos + 6, limitPos - wherePos - 6 - 1))
			Else
				whereClause = Trim(Mid(sql, wherePos + 6, sqlLen - wherePos - 5))
			End If
		Else
			whereClause = ""
		End If
		
		'group, this to Having
		If groupPos > 0 Then
			If havingPos > 0 Then
				groupClause = Trim(Mid(sql, groupPos + 9, havingPos - groupPos - 9 - 1))
			ElseIf orderPos > 0 Then 
				groupClause = Trim(Mid(sql, groupPos + 9, orderPos - groupPos - 9 - 1))
			ElseIf limitPos > 0 Then 
				groupClause = Trim(Mid(sql, groupPos + 9, limitPos - groupPos - 9 - 1))
			Else
				groupClause = Trim(Mid(sql, groupPos + 9, sqlLen - groupPos - 8))
			End If
		Else
			groupClause = ""
		End If
		
		If havingPos > 0 Then
			If orderPos > 0 Then
				havingClause = Trim(Mid(sql, havingPos + 7, orderPos - havingPos - 7 - 1))
			ElseIf limitPos > 0 Then 
				havingClause = Trim(Mid(sql, havingPos + 7, limitPos - havingPos - 7 - 1))
			Else
				havingClause = Trim(Mid(sql, havingPos + 7, sqlLen - havingPos - 6))
			End If
		Else
			havingClause = ""
		End If
		
		'And order by till limit or end
		If orderPos > 0 Then
			If limitPos > 0 Then
				orderClause = Trim(Mid(sql, orderPos + 9, limitPos - orderPos - 9 - 1))
			Else
				orderClause = Trim(Mid(sql, orderPos + 9, sqlLen - orderPos - 8))
			End If
		Else
			orderClause = ""
		End If
		
		'And limit till end:
		If limitPos > 0 Then
			limitClause = Trim(Mid(sql, limitPos + 6, sqlLen - limitPos - 5))
		End If
		
		'Ok, now lets construct the query that returns 0 records:
		emptyQuery = "SELECT " & selectList & " "
		' The zero-row query keeps the select list, FROM and GROUP BY and puts 0=1 in place of any
		' WHERE, so it gives the result's columns with no rows.
		emptyQuery = emptyQuery & "FROM " & fromClause & " "
		emptyQuery = emptyQuery & "WHERE 0=1 "
		
		If groupClause <> "" Then
			emptyQuery = emptyQuery & "GROUP BY " & groupClause & " "
		End If
		
		
		'First, convert a "," in the list to "`,`" always !, and get the Field names as they should be:
		Call ParseColumnList(selectList, columns, aliases)
		
		'Now create a SUM() for the group by:
		ReDim aggregates(UBound(columns))
		For idx = 0 To UBound(columns)
			' COUNT becomes SUM over its alias, so counts stored in resultTable rows are added up;
			' SUM, MIN and MAX are applied again to their alias, and any other item is taken as
			' its alias unchanged.
			If Left(UCase(columns(idx)), 6) = "COUNT(" Then
				'If count(*) repace with sum(X) where X is the named field:
				aggregates(idx) = "SUM(" & aliases(idx) & ")"
				'Try to do it the same way:
			ElseIf Left(UCase(columns(idx)), 4) = "SUM(" Then 
				aggregates(idx) = "SUM(" & aliases(idx) & ")"
			ElseIf Left(UCase(columns(idx)), 4) = "MIN(" Then 
				aggregates(idx) = "MIN(" & aliases(idx) & ")"
			ElseIf Left(UCase(columns(idx)), 4) = "MAX(" Then 
				aggregates(idx) = "MAX(" & aliases(idx) & ")"
			Else
				'Just put it as it is:
				aggregates(idx) = aliases(idx)
			End If
		Next 
		
		'Build the SQL again:
		fieldList = ""
		' Items are joined without spaces, e.g. "`cat` AS `cat`,SUM(`n`) AS `n`".
		For idx = 0 To UBound(columns)
			If idx < UBound(columns) Then
				fieldList = fieldList & aggregates(idx) & " AS " & aliases(idx) & ","
			Else
				fieldList = fieldList & aggregates(idx) & " AS " & aliases(idx)
			End If
		Next 
		
		If groupClause <> "" Then
			'Make an array of the group by list:
			Call SplitTopLevelList(groupClause, groupItems)
			ReDim groupResolved(UBound(groupItems))
			For idx = 0 To UBound(groupItems)
				' Items equal to a select expression are swapped for its alias; others are kept as
				' written.
				groupResolved(idx) = ResolveOrderColumn(groupItems(idx), columns, aliases)
			Next 
			groupList = VB.Join(groupResolved, ",")
		End If
		
		If orderClause <> "" Then
			Call SplitTopLevelList(orderClause, orderItems)
			ReDim orderResolved(UBound(orderItems))
			For idx = 0 To UBound(orderItems)
				orderResolved(idx) = ResolveOrderColumn(orderItems(idx), columns, aliases)
			Next 
			orderList = VB.Join(orderResolved, ",")
		End If
		
		' "SELECT t.cat, COUNT(*) AS n FROM t GROUP BY t.cat ORDER BY n DESC" with resultTable "r"
		' gives "SELECT `cat` AS `cat`,SUM(`n`) AS `n` FROM r GROUP BY `cat` ORDER BY n DESC ",
		' with a trailing space.
		result = "SELECT "
		
		If isDistinct = True Then
			result = result & "DISTINCT "
		End If
		
		If isDistinctRow = True Then
			result = result & "DISTINCTROW "
		End If
		
		If isAll = True Then
			result = result & "ALL "
		End If
		
		result = result & fieldList & " "
		
		If intoTarget <> "" Then
			result = result & "INTO " & intoTarget & " "
		End If
		
		result = result & "FROM " & resultTable & " "
		
		If groupClause <> "" Then
			result = result & "GROUP BY " & groupList & " "
		End If
		
		If orderClause <> "" Then
			result = result & "ORDER BY " & orderList & " "
		End If
		
		' Without LIMIT, limitClause is never assigned; VB treats Nothing as equal to "", so the
		' clause is skipped.
		If limitClause <> "" Then
			result = result & "LIMIT " & limitClause & " "
		End If
		
		Return result
		
	End Function
End Module
