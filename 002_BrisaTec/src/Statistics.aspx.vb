' Builds a dated list of the statistics log files named "Stats" plus a date key, found in the Logs
' folder under the VistaPath setting, and shows one file as XML transformed by a stylesheet. A
' POST can also delete every file older than a posted date. Page_Load chooses the work from the
' numeric "Action" parameter, and a missing Action builds only the list. CreateOption and
' DeleteStat both fill the protected fields m_strOption, m_strMinDate and m_strMaxDate for the
' page. ShowStat calls CreateOption first, so the list is still filled while a file is shown, and
' CreateXmlNodeWithArray turns each log line into one STAT element.
Imports System.IO
Imports SyvonixCommon.AppSettings.eKey
Public Class Statistics
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strOption As String = String.Empty
    ''' <summary>
    ''' Holds the action parsed in Page_Load and stays eNone when no Action is posted.
    ''' </summary>
    Protected m_nAction As eAction = eAction.eNone
    Protected m_strMinDate As String = String.Empty
    Protected m_strMaxDate As String = String.Empty
    ''' <summary>
    ''' The values follow declaration order: eNone is 0, eShowStat is 1 and eDeleteStat is 2, and
    ''' these numbers arrive in the Action parameter.
    ''' </summary>
    Public Enum eAction
        eNone
        eShowStat
        eDeleteStat
    End Enum
    Private MyUserCollection As New SyvonixUsers.UserCollection
    Private MySurveyCollection As SyvonixSurvey.ISurveyCollection = SyvonixSurvey.SurveyFactory.GetCollection()
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents XmlList As System.Web.UI.WebControls.Xml
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()


    'REMARQUE : la procédure suivante est requise par le Concepteur Web Forms
    'Elle doit être placée dans le code HTML de la page Web Form .
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : Cet appel de méthode est requis par le Concepteur Web Form ASP.NET
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.Params("Action") <> "" Then
            ' CInt throws on a non-numeric Action, and a number outside 0 to 2 matches no Case, so
            ' nothing is built.
            m_nAction = CInt(Request.Params("Action"))
            ' Deletion runs only on a POST, so a GET carrying Action=2 falls back to building the
            ' list.
            If Request.HttpMethod <> "POST" And m_nAction = eAction.eDeleteStat Then m_nAction = eAction.eNone
            Select Case m_nAction
                Case eAction.eNone
                    CreateOption()
                Case eAction.eShowStat
                    ShowStat()
                Case eAction.eDeleteStat
                    DeleteStat()
            End Select
        Else
            CreateOption()
        End If
    End Sub

    Private Sub CreateOption()
        Dim strFiles() As String
        Dim strCurFileName As String
        Dim i As Integer
        Dim strYear As String
        Dim strMonth As String
        Dim strDay As String
        Dim strFullDate As String
        Dim strSelected As String = ""
        Dim strDate As String = ""

        strDate = Request.Params("sDate")

        strFiles = Directory.GetFiles(AppSettings.GetInstance()(VistaPath) & "Logs\")

        For i = 0 To strFiles.Length - 1
            ' A file counts only when its name contains "Stats" and its extension is "txt". The
            ' date key is what remains after "Stats" and ".txt" are removed.
            If (InStr(GetFileName(strFiles(i), False), "Stats") > 0) And (GetFileExtension(strFiles(i)) = "txt") Then
                strCurFileName = GetFileName(strFiles(i), False).Replace("Stats", "").Replace(".txt", "")
                ' The option whose key equals the posted sDate is marked selected, which keeps the
                ' choice after a ShowStat round trip.
                If strCurFileName = strDate Then
                    strSelected = " selected"
                Else
                    strSelected = ""
                End If
                ' Characters 1–4, 5–6 and 7–8 of the key are read as year, month and day, so a key
                ' in yyyyMMdd form displays as dd/MM/yyyy.
                strYear = Mid(strCurFileName, 1, 4)
                strMonth = Mid(strCurFileName, 5, 2)
                strDay = Mid(strCurFileName, 7, 2)
                strFullDate = strDay & "/" & strMonth & "/" & strYear
                ' m_strMinDate takes the first matching file and m_strMaxDate the last, in the
                ' order Directory.GetFiles returns them, since nothing here sorts them.
                If m_strMinDate = "" Then
                    m_strMinDate = strFullDate
                End If
                m_strMaxDate = strFullDate
                ' Each option is prepended, so the last file found ends up at the top of the list.
                m_strOption = "<option" & strSelected & " value=""" & strCurFileName & """>" & strFullDate & "</option>" & ControlChars.NewLine & m_strOption
            End If
        Next
        ' The placeholder with value -1 is added after the loop so it stays first.
        m_strOption = "<option value=""-1"">--------------&gt;</option>" & ControlChars.NewLine & m_strOption
    End Sub

    Private Sub ShowStat()
        Dim strDate As String = ""
        Dim strFilePath As String = ""
        Dim oStreamRead As StreamReader
        Dim strLine As String
        Dim strNode As String = ""

        Call CreateOption()
        strDate = Request.Params("sDate")

        strFilePath = AppSettings(VistaPath) & "Logs\Stats" & strDate & ".txt"
        ' The file is opened only when the path built from sDate stays inside the Logs folder and
        ' the file exists. Otherwise the XML is an empty ROOT.
        If IsInsideFolder(AppSettings(VistaPath) & "Logs\", strFilePath) AndAlso isFileExists(strFilePath) Then
            oStreamRead = New StreamReader(strFilePath)
            strLine = oStreamRead.ReadLine()
            ' Reading stops at the first empty line or at end of file, because a Nothing from
            ' ReadLine also compares equal to "".
            If strLine <> "" Then
                strNode = CreateXmlNodeWithArray(strLine)
                Do While strLine <> ""
                    strLine = oStreamRead.ReadLine()
                    If strLine <> "" Then
                        ' Each node is prepended, so the last lines of the file come first in the
                        ' XML.
                        strNode = CreateXmlNodeWithArray(strLine) & ControlChars.NewLine & strNode
                    End If
                Loop
            End If
            oStreamRead.Close()
        End If
        strNode = "<ROOT>" & ControlChars.NewLine & strNode & ControlChars.NewLine & "</ROOT>"
        XmlList.DocumentContent = strNode
        XmlList.TransformSource = "../../../../Styles/Xslt/StatsList.xslt"
    End Sub

    ''' <summary>
    ''' Expects at least eight tab-separated fields: hour, user id, survey id, duration in
    ''' milliseconds, then four values copied into QROW, QCOL, QEDGE and INTER.
    ''' </summary>
    Private Function CreateXmlNodeWithArray(ByVal Line As String) As String
        Dim arrySplit() As String
        Dim strSurvey As String = String.Empty
        Dim strItemNode As String = ""
        Dim oSurvey As SyvonixSurvey.ISurvey
        Dim strUser As String = String.Empty
        Dim strConnectionTime As String

        arrySplit = Line.Split(ControlChars.Tab)
        ' Any failure while converting or looking up the user id gives "UNKNOWN" instead of
        ' stopping the page.
        Try
            strUser = MyUserCollection.GetObjectById(CInt(arrySplit(1))).Name
        Catch
            strUser = "UNKNOWN"
        End Try
        strSurvey = String.Empty
        ' A survey that cannot be found gives "UNKNOWN", but a non-numeric survey id still throws
        ' from CInt.
        oSurvey = SyvonixSurvey.SurveyFactory.GetSurvey(CInt(arrySplit(2)))
        If Not IsNothing(oSurvey) Then
            strSurvey = oSurvey.Name
        Else
            strSurvey = "UNKNOWN"
        End If
        ' Milliseconds become seconds, so 1500 gives 1.5, formatted with the current culture.
        strConnectionTime = (CLng(arrySplit(3)) / 1000)
        strItemNode = "<STAT HOUR=""" & arrySplit(0) & """ SURVEY=""" & Server.HtmlEncode(strSurvey) & """ USER=""" & Server.HtmlEncode(strUser) & """ TIME=""" & strConnectionTime & """ QROW=""" & arrySplit(4) & """ QCOL=""" & arrySplit(5) & """ QEDGE=""" & arrySplit(6) & """ INTER=""" & arrySplit(7) & """/>"
        Return strItemNode
    End Function

    ''' <summary>
    ''' Files whose numeric key is strictly below dtOfDeletion in yyyyMMdd form are deleted, and a
    ''' file dated on that day is kept. The rest are listed as in CreateOption, but none is selected
    ''' and m_strMaxDate is not set.
    ''' </summary>
    Private Sub DeleteStat()
        Dim strFiles() As String
        Dim strCurFileName As String
        Dim i As Integer
        Dim strYear As String
        Dim strMonth As String
        Dim strDay As String
        Dim strSelected As String = ""
        Dim strDate As String = ""

        strDate = Request.Params("sDate")

        strFiles = Directory.GetFiles(AppSettings.GetInstance()(VistaPath) & "Logs\")
        For i = 0 To strFiles.Length - 1
            If (InStr(GetFileName(strFiles(i), False), "Stats") > 0) And (GetFileExtension(strFiles(i)) = "txt") Then
                strCurFileName = GetFileName(strFiles(i), False).Replace("Stats", "").Replace(".txt", "")
                ' CLng throws if a matching file name leaves a key that is not numeric.
                If CLng(strCurFileName) < CLng(TransformDateToString(Request.Params("dtOfDeletion"), "yyyyMMdd")) Then
                    Try
                        DeleteFile(strFiles(i), True)
                    Catch objExcep As Exception
                        Dim MyError As New csError(objExcep, "BrisaTec.Statistics.DeleteStats()", "Try to delete statistics file", "", csError.eCustomError.e_No_Error)
                        MyError.TreatError(csLog.eType.Errors)
                    End Try
                Else
                    strYear = Mid(strCurFileName, 1, 4)
                    strMonth = Mid(strCurFileName, 5, 2)
                    strDay = Mid(strCurFileName, 7, 2)
                    If m_strMinDate = "" Then
                        m_strMinDate = strDay & "/" & strMonth & "/" & strYear
                    End If
                    m_strOption = "<option" & strSelected & " value=""" & strCurFileName & """>" & strDay & "/" & strMonth & "/" & strYear & "</option>" & ControlChars.NewLine & m_strOption
                End If
            End If
        Next
        m_strOption = "<option value=""-1"">--------------&gt;</option>" & ControlChars.NewLine & m_strOption
    End Sub
End Class
