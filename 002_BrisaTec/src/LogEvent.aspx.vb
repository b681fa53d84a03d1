Imports System.IO
Imports System.Configuration.ConfigurationSettings

''' <summary>
''' Lists log files whose names start with a yyyymmdd date followed by an identifier, and deletes
''' those older than a chosen date.
''' </summary>
Public Class LogEvent
    Inherits System.Web.UI.Page
    Public Enum eAction
        None = 0
        DeleteLogs = 1
        ChangetLogsType = 2
    End Enum
    Public Enum eLogsType
        ByDefault = 0
        Emailing = 1
    End Enum
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Protected m_nLogType As eLogsType = eLogsType.ByDefault
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nAction As eAction = eAction.None
    Protected m_strDateOption As String = ""
    Protected m_strDateMin As String = ""
    Protected m_strDateMax As String = ""
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

#Region " Code généré par le Concepteur Web Form "

    '''<summary>
    ''' Méthode requise pour le support du Concepteur - ne modifiez pas
    ''' le contenu de cette méthode avec l'éditeur de code.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : requis par le Concepteur Web Form
        'Ne la modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' "action" and "logsType" must be numeric; CType throws on other text.
        If Request.HttpMethod = "POST" And Request.Params.Item("action") <> "" Then
            m_nAction = CType(Request.Params.Item("action"), eAction)
        End If
        If Request.Params.Item("logsType") <> "" Then
            m_nLogType = CType(Request.Params.Item("logsType"), eLogsType)
        End If

        Select Case m_nAction
            Case eAction.DeleteLogs
                DeleteLogFile()
            ' None and ChangetLogsType only relist. The log type is already applied through
            ' m_nLogType above.
            Case eAction.None
            Case eAction.ChangetLogsType
        End Select

        ' Listing runs after deletion so removed files are not offered.
        CreateDateList()
    End Sub

    Private Sub CreateDateList()
        ' ClientDirectory is concatenated directly and must end with a separator.
        Dim Logs() As String = Directory.GetFiles(AppSettings.Item(SyvonixCommon.AppSettings.eKey.ClientDirectory) & "Logs\")
        Dim strIdentifier As String = "_TraceLog.xml"


        If m_nLogType = eLogsType.Emailing Then
            strIdentifier = "_TraceEmail.xml"
        End If

        Try
            Dim nIndex As Integer = 0
            ' Reverse the order to put last log file in first
            System.Array.Sort(Logs)
            System.Array.Reverse(Logs)

            For nIndex = 0 To UBound(Logs)
                ' The identifier is searched in the full path, not only in the file name.
                If InStr(Logs(nIndex), strIdentifier) > 0 Then
                    ' Put just the filename
                    Logs(nIndex) = mdUsefull.GetFileName(Logs(nIndex), False)

                    ' Put just the date
                    Dim strDate As String = Logs(nIndex).Replace(strIdentifier, "")

                    ' format the date
                    strDate = TransformToDate(strDate, "dd/mm/yyyy")


                    ' keep first date for min date: the files come newest first, so the last one met is the oldest
                    m_strDateMin = strDate
                    ' keep last date as max date: the first one met is the newest
                    If m_strDateMax = "" Then m_strDateMax = strDate


                    m_strDateOption &= csFormatting.GetSelectOption(Logs(nIndex), strDate, False, "")

                End If
            Next
        Catch ex As Exception
            ' Any error replaces the options already built with a single placeholder.
            m_strDateOption = "<option value=""-1"">---------------&gt;</option>"
        End Try
    End Sub
    ''' <summary>
    ''' Characters 1-4 are the year, 5-6 the month and 7-8 the day. Shorter input gives shorter or
    ''' empty parts.
    ''' </summary>
    Private Function TransformToDate(ByVal DateInString As String, ByVal sFormat As String) As String
        Dim Year As String = Mid(DateInString, 1, 4)
        Dim Month As String = Mid(DateInString, 5, 2)
        Dim day As String = Mid(DateInString, 7, 2)
        Return sFormat.Replace("dd", day).Replace("mm", Month).Replace("yyyy", Year)
    End Function
    Private Sub DeleteLogFile()
        Dim Path As String = AppSettings.Item(SyvonixCommon.AppSettings.eKey.ClientDirectory) & "Logs\"
        Dim Logs() As String = System.IO.Directory.GetFiles(Path)
        Dim strIdentifier As String = "_TraceLog.xml"

        If m_nLogType = eLogsType.Emailing Then
            strIdentifier = "_TraceEmail.xml"
        End If

        ' Both sides of the comparison below are in yyyymmdd form, so numeric order matches date
        ' order.
        Dim DateOfDeletion As String = mdUsefull.TransformDateToString(Request.Params.Item("dtOfDeletion"), "yyyyMMdd")

        Try
            Dim nIndex As Integer = 0
            ' Reverse the order to put last log file in first
            System.Array.Reverse(Logs)

            For nIndex = 0 To UBound(Logs)
                If InStr(Logs(nIndex), strIdentifier) > 0 Then
                    ' Put just the filename
                    Logs(nIndex) = mdUsefull.GetFileName(Logs(nIndex), False)

                    ' Put just the date
                    Dim strDate As String = Logs(nIndex).Replace(strIdentifier, "")

                    ' format the date 
                    strDate = TransformToDate(strDate, "dd/mm/yyyy")

                    ' Strict less-than keeps the log of the chosen date itself.
                    If CLng(mdUsefull.TransformDateToString(strDate, "yyyyMMdd")) < CLng(DateOfDeletion) Then
                        Try
                            ' A file that cannot be deleted is logged, and the loop continues with
                            ' the rest.
                            System.IO.File.Delete(Path & Logs(nIndex))
                        Catch ex As Exception
                            Dim Err As csError = New csError(ex, "BrisaTec.LogEvents.aspx.DeleteLogFile()", "Try to delete logs events files", "File path : " & Path & Logs(nIndex), csError.eCustomError.e_No_Error)
                            Err.TreatError(csLog.eType.Errors)
                        End Try
                    End If

                End If
            Next
            ' Written even when no file matched. The outer catch skips this trace, for example
            ' when CLng meets a non-numeric name.
            csLog.Trace(csLog.eType.Infos, "Deletion of log file", "Deletion of logs events files before " & Request.Params.Item("dtOfDeletion"), "BrisaTec.LogEvent.aspx.DeleteLogFile()")
        Catch ex As Exception
            'Message d'err n'ayant pas d'importance lors de la suppression
        End Try


    End Sub


End Class
