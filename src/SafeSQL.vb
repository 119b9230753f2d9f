Public Class SafeSQL
	''' <summary>
	''' Doubling keeps a quote literal inside a quoted SQL string: O'Brien becomes O''Brien.
	''' </summary>
	Function SimpleSafeSQL(ByVal strSQL As String) As String
		' single quote (will end the sql string statement)
		strSQL = strSQL.Replace("'", "''")
		Return strSQL
	End Function
	Function SafeSQL(ByVal strSQL As String) As String
		' percent sign first, so that text already holding %27 and the like decodes to itself
		strSQL = strSQL.Replace("%", "%25")

		' single quote (will end the sql string statement)
		strSQL = strSQL.Replace("'", "%27")

		' SQL comment (can be used for nasty stuff)
		strSQL = strSQL.Replace("--", "%2D%2D")

		' slash, can be used for nasty stuff, also looks for escape comments
		strSQL = strSQL.Replace("/", "%2F")

		' Asterick, can be used for nasty stuff, also looks for escape comments
		strSQL = strSQL.Replace("*", "%2A")

		Return strSQL
	End Function
	Function decodeSafeSQL(ByVal SQLreturn As String) As String
		' single quote 
		SQLreturn = SQLreturn.Replace("%27", "'")

		' SQL comment
		SQLreturn = SQLreturn.Replace("%2D%2D", "--")

		' slash 
		SQLreturn = SQLreturn.Replace("%2F", "/")

		' Asterick 
		SQLreturn = SQLreturn.Replace("%2A", "*")

		' percent sign last
		SQLreturn = SQLreturn.Replace("%25", "%")

		Return SQLreturn
	End Function

End Class
