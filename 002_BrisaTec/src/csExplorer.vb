' Gets a directory listing from the remote BrisaTec service and saves it as a flat XML file of
' numbered entries. For survey file types the request goes to the first survey-browsing server;
' for other types it goes through the default remote call. The XML reply is parsed into a HashList
' whose keys are paths and whose values mark directories with dir. Each entry becomes a node under
' ROOT, with type 0 for directories and 1 for files, and the Boolean result reports whether the
' file was written.
Option Explicit On
Option Strict Off

Imports System.Web.UI
Imports System.Web
Imports System.IO
Imports SyvonixCommon.XMLTools

Public Class csExplorer
	Public Shared Function WriteDirContentInXml(ByVal DirectoryToBrowse As String, ByVal FilePath As String, Optional ByVal FileType As eFileType = eFileType.All, Optional ByVal IsShowDirectories As Boolean = True) As Boolean
		Dim bWriten As Boolean
		' True for the survey file types, which are browsed on a survey server instead of the
		' default route.
		Dim bOxipaqAvs As Boolean = False
		Dim hashDir As SyvonixCommon.HashList
		Dim hashParams As New SyvonixCommon.HashList
		hashParams.Add("DirPath", DirectoryToBrowse)
		Dim remote As SyvonixExchange.IRemoteCall = SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.BrisaTec)

		Select Case FileType
			Case eFileType.SyvonixSurvey
				hashParams.Add("syvonixSurvey", True)
				bOxipaqAvs = True
			Case eFileType.DIMENSION
				hashParams.Add("dimensionSurvey", True)
				bOxipaqAvs = True
			Case eFileType.Images
				hashParams.Add("images", True)
		End Select

		Dim res As String = String.Empty
		If bOxipaqAvs Then
			Dim listOptimonSurvey As SyvonixExchange.IServerCollection = SyvonixExchange.ServerFactory.GetServersForSurveyBrowsing()

			' With no survey server available, nothing is written and False is returned.
			If listOptimonSurvey.Count = 0 Then Return False
			res = remote.CallAndWaitResponse(listOptimonSurvey(0), "GetDirContent", hashParams)

		Else
			res = remote.CallAndWaitResponse("GetDirContent", hashParams)
		End If
		' An empty reply, or one that FromXml cannot parse, also returns False and leaves the file
		' untouched.
		If res = String.Empty Then
			Return False
		End If
		hashDir = New SyvonixCommon.HashList
		bWriten = hashDir.FromXml(res)
		If Not bWriten Then
			Return False
		End If

		Dim objStringBuilder As System.Text.StringBuilder
		Dim nCpt As Integer
		Dim strName As String
		Dim strType As String
		Dim bIsDir As Boolean
		objStringBuilder = New System.Text.StringBuilder
		objStringBuilder.Append("<ROOT>")
		nCpt = 0
		For nCpt = 0 To hashDir.Count - 1
			bIsDir = (hashDir.Item(nCpt).ToString = "dir")
			' Numbering uses the original index, so skipped directories leave gaps: with a
			' directory at index 0 and a file at index 1, only node 2 is written.
			If Not IsShowDirectories And bIsDir Then
				Continue For
			End If
			strName = hashDir.GetKey(nCpt)
			strType = IIf(bIsDir, "0", "1")
			' The browsed path is removed from the key, so names are written relative to it.
			objStringBuilder.Append(mdUsefull.GetXmlNodeListAsString(CStr(nCpt + 1), strName.Replace(DirectoryToBrowse, String.Empty), strType, ""))
		Next nCpt
		objStringBuilder.Append("</ROOT>")
		'Write a file which content list of avs file which running 
		Try
			' False overwrites any existing file; a write error is logged and returns False.
			Using sw As New StreamWriter(FilePath, False, mdUsefull.getEncoding)
				sw.Write(objStringBuilder)
			End Using
		Catch exp As Exception
			SyvonixLogs.LogEvent.AddEvent(exp, SyvonixLogs.LogEvent.eType.Errors, "Cannot write the xml file with the content of directory")
			Return False
		End Try
		Return True
	End Function
#Region "Enumeration"
	''' <summary>
	''' All and LayOut add no request flag and take the default remote route.
	''' </summary>
	Public Enum eFileType
		All = -1
		SyvonixSurvey = 0
		DIMENSION = 1
		LayOut = 2
		Images = 99
	End Enum
#End Region
End Class
