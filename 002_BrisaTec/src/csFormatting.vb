''' <summary>
''' Shared helpers that build HTML and JavaScript fragments: option tags, JavaScript string
''' escaping, URL encoding, and script tags whose query string carries a timestamp kept per path in
''' a shared cache.
''' </summary>
Public Class csFormatting
	Private Shared _ScriptsCache As Hashtable = Nothing
	Private Shared ReadOnly _ScriptsCacheLock As New Object

	Public Shared Function GetSelectOption(ByVal Id As String, ByVal Caption As String, Optional isSelected As Boolean = False, _
			Optional OtherAttributes As String = "") As String
		Dim strSelected As String = ""
		If isSelected Then
			strSelected = " selected "
		End If
		If OtherAttributes <> "" Then OtherAttributes = " " & OtherAttributes
		Return "<option " & strSelected & " value=""" & Id & """" & OtherAttributes & ">" & Caption & "</option>"
	End Function
	Public Shared Function JavaScriptEncode(ByVal Text As String) As String
		' Backslashes are escaped first so the later escapes are not doubled, and CrLf is replaced
		' before a lone LF so a Windows line break becomes a single \n.
		Return Text.Replace("\", "\\").Replace("""", "\""").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(Chr(13), "\r").Replace(Chr(39), "\'")
	End Function

	Public Shared Function UrlEncode(ByVal Value As String) As String
		Return System.Web.HttpUtility.UrlEncode(Value)
	End Function

	Public Shared Function UrlDecode(ByVal Value As String) As String
		Return System.Web.HttpUtility.UrlDecode(Value)
	End Function

	''' <summary>
	''' The stamp is taken the first time a path is asked for and then reused, so the URL stays the
	''' same while the shared cache lives; the lock stops two threads from creating the cache or
	''' adding the same path at once.
	''' </summary>
	Public Shared Function Script(ByVal Path As String) As String
		Dim Version As String
		SyncLock _ScriptsCacheLock
			If IsNothing(_ScriptsCache) Then
				_ScriptsCache = New Hashtable
			End If
			If Not _ScriptsCache.ContainsKey(Path) Then
				_ScriptsCache.Add(Path, Now.ToString("yyyyMMddHHmm"))
			End If
			Version = CType(_ScriptsCache(Path), String)
		End SyncLock
		Return "<script type=""text/javascript"" language=""javascript"" src=""" & Path & "?" & Version & """></script>"
	End Function

End Class
