Imports Analysis.XTab
Imports Analysis.XTab.XTabFactory
Imports SyvonixDAL
Imports SyvonixSurvey
Imports SyvonixSurvey.SurveySettingsFactory
Imports SyvonixCommon

''' <summary>
''' Serves small asynchronous requests on saved cross-tab settings, choosing the work from the
''' action parameter. Every outcome, good or bad, comes back as one XML element built by
''' WriteSuccess or WriteError.
''' </summary>
Public Class AsynchProfileSettings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Placeholders: {0} is the status (0 from WriteSuccess, 1 from WriteError), {1} the message,
    ''' {2} the action echoed back and {3} the settings id. For example, a successful save that
    ''' leaves id 7 writes &lt;r id="0" act="sv" k="7"&gt;&lt;/r&gt;.
    ''' </summary>
    Private Const RESPONSE_FORMAT As String = "<r id=""{0}"" act=""{2}"" k=""{3}"">{1}</r>"

    Private Const PARAM_ACTION As String = "action"
    
    Private Const PARAM_ID As String = "k"
    Private Const PARAM_NAME As String = "n"
    Private Const PARAM_SAVE_LEVEL As String = "lvl"
    Private Const PARAM_NEW_ID As String = "nk"
    Private Const PARAM_SURVEY_ID As String = "sry"

    ' ACTION VALUE
    Private Const ACTION_SAVE As String = "sv"
    Private Const ACTION_CHANGE As String = "ch"
    Private Const ACTION_SET_AS_DEFAULT As String = "df"
    Private Const ACTION_DELETE As String = "dl"

    ' EXCEPTIONS
    Private Const EXCEPTION_UNDEFINED_ACTION As String = "Undefined action"
    Private Const EXCEPTION_UNDEFINED_SETTINGS_ID As String = "Undefined settings id"
    Private Const EXCEPTION_CANNOT_FOUND_THE_SETTINGS As String = "Cannot found the settings"
    Private Const EXCEPTION_CANNOT_FOUND_THE_MERGE_OPTIONS As String = "Cannot found the merge options"
    Private Const EXCEPTION_CANNOT_FOUND_THE_CALCULATIONS As String = "Cannot found the calculations"
    Private Const EXCEPTION_UNKNOWN As String = "Unknown error"

    ''' <summary>
    ''' Stays -1 when no id was sent. SaveSettings and DeleteSettings overwrite it, so the k
    ''' attribute reports the id the client should use next.
    ''' </summary>
    Private m_nSettingsId As Int32 = -1
    Private m_strAction As String = String.Empty

    '-----------------------------------------------------------------------
    '	Page_Load
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Clears any buffered output so the body holds only the single result element.
        Response.Clear()
        ' An absent parameter comes back as Nothing, and VB string equality treats Nothing as
        ' equal to String.Empty, so a missing action also takes this branch.
        If Request.Params(PARAM_ACTION) = String.Empty Then
            WriteError(EXCEPTION_UNDEFINED_ACTION)

        Else
            If Request.Params(PARAM_ID) <> String.Empty Then
                ' CInt throws on a non-numeric id rather than falling back to -1.
                m_nSettingsId = CInt(Request.Params(PARAM_ID))
            End If
            m_strAction = Request.Params(PARAM_ACTION)

            Select Case m_strAction
                Case ACTION_SAVE
                    SaveSettings()
                Case ACTION_SET_AS_DEFAULT
                    SetAsDefault()
                Case ACTION_CHANGE
                    ChangeSettings()
                Case ACTION_DELETE
                    DeleteSettings()
            End Select
        End If
    End Sub

    '-----------------------------------------------------------------------
    '	SaveSettings
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Sub SaveSettings()
        ' GetSettings has already written the error response when it returns Nothing, so nothing
        ' more is done here.
        Dim settings As IXTabSettings = GetSettings()

        If Not IsNothing(settings) Then
            ' The merge options and calculations are read from the web cache, where ChangeSettings
            ' stored them for the settings being edited.
            Dim tmp As Object = WebCache.GetValue("MergeOptions")

            If IsNothing(tmp) Then
                WriteError(EXCEPTION_CANNOT_FOUND_THE_MERGE_OPTIONS)

            Else
                Dim options As IMergeOptions = CType(tmp, IMergeOptions)

                tmp = WebCache.GetValue("Calculations")

                If IsNothing(tmp) Then
                    WriteError(EXCEPTION_CANNOT_FOUND_THE_CALCULATIONS)

                Else
                    Dim calc As ICalculationCollection = CType(tmp, ICalculationCollection)

                    ' Settings with id 1 keep their name and ApplyTo value. DeleteSettings also
                    ' uses id 1 as its fallback. Every other id takes both values from the
                    ' request.
                    If settings.Id <> 1 Then
                        settings.Name = Request.Params(PARAM_NAME)
                        settings.ApplyTo = CInt(Request.Params(PARAM_SAVE_LEVEL))
                    End If
                    settings.MergeOptions = options
                    settings.Calculations = calc

                    If settings.Save() Then
                        ' The id is read again after Save, so the response carries whatever id the
                        ' settings hold once they are stored.
                        m_nSettingsId = settings.Id
                        WriteSuccess()
                    Else
                        ' LastException may be empty after a failed save, so a generic message
                        ' stands in.
                        If IsNothing(settings.LastException) Then
                            WriteError(EXCEPTION_UNKNOWN)
                        Else
                            WriteError(settings.LastException.Message)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    '-----------------------------------------------------------------------
    '	SetAsDefault
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Sub SetAsDefault()
        Dim settings As IXTabSettings = GetSettings()

        If Not IsNothing(settings) Then
            ' The survey id is converted with CInt, so an absent or non-numeric sry parameter
            ' throws here.
            Dim surveySettings As ISurveySettings = GetByUser(CInt(Request.Params(PARAM_SURVEY_ID)), AppContext.GetUser())

            ' Makes these settings the user's default for that survey by storing their id in the
            ' user's survey settings.
            surveySettings.UserSettings.SettingsId = settings.Id

            If surveySettings.UserSettings.Save() Then
                WriteSuccess()

            Else
                If IsNothing(surveySettings.UserSettings.LastException) Then
                    WriteError(EXCEPTION_UNKNOWN)

                Else
                    WriteError(surveySettings.UserSettings.LastException.Message)
                End If
            End If
        End If
    End Sub

    '-----------------------------------------------------------------------
    '	ChangeSettings
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Sub ChangeSettings(Optional ByVal Settings As IXTabSettings = Nothing)
        Dim objSettings As IXTabSettings

        ' GetSettings runs only when no settings object is passed. DeleteSettings passes its
        ' replacement because the id in the request now names the deleted settings.
        objSettings = If(Settings, GetSettings())

        If Not IsNothing(objSettings) Then
            Dim strXml As String
            Dim strFile As String

            ' Caching the merge options here is what lets a later save action find them.
            WebCache.SetValue("MergeOptions", objSettings.MergeOptions)

            ' The calculations are turned into XML and written to a new temporary file, so the
            ' client can load them from a URL.
            strXml = CType(CalculationTransformerFactory.GetTransformer(), IObjectCollectionTransformer(Of ICalculation, ICalculationCollection)).GetXml(objSettings.Calculations)
            strFile = AppContext.GetTempFile(".xml")

            ' Passing False to StreamWriter overwrites rather than appends, and the file uses the
            ' application's chosen encoding.
            With New IO.StreamWriter(strFile, False, mdUsefull.getEncoding())
                .Write(strXml)
                .Close()
            End With

            ' The temp path becomes a URL prefixed with "../../..", and it is sent back as the
            ' success message.
            strFile = "../../.." & AppContext.GetPathAsUrl(strFile)

            ' Caches the calculations for the next save.
            WebCache.SetValue("Calculations", objSettings.Calculations)

            WriteSuccess(strFile)
        End If
    End Sub

    '-----------------------------------------------------------------------
    '	DeleteSettings
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Sub DeleteSettings()
        Dim settings As IXTabSettings = GetSettings()

        If Not IsNothing(settings) Then
            If settings.Delete Then
                ' Picks the settings to show next from the nk parameter. If that id finds nothing,
                ' it falls back to id 1.
                Dim alternatives As IXTabSettings = XTabSettingsFactory.GetSettings(CInt(Request.Params(PARAM_NEW_ID)))

                If IsNothing(alternatives) Then
                    alternatives = XTabSettingsFactory.GetSettings(1)
                End If

                ' The id is set before ChangeSettings so that the k attribute in its success
                ' response names the replacement, not the deleted settings.
                m_nSettingsId = alternatives.Id
                ChangeSettings(alternatives)

            Else
                If IsNothing(settings.LastException) Then
                    WriteError(EXCEPTION_UNKNOWN)

                Else
                    WriteError(settings.LastException.Message)
                End If
            End If
        End If
    End Sub

    '-----------------------------------------------------------------------
    '	GetSettings
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Function GetSettings() As Analysis.XTab.IXTabSettings
        Dim objSettings As Analysis.XTab.IXTabSettings

        ' This checks the raw parameter, not m_nSettingsId, so a missing id is reported even
        ' though the field holds -1.
        If Request.Params(PARAM_ID) = String.Empty Then
            WriteError(EXCEPTION_UNDEFINED_SETTINGS_ID)
            objSettings = Nothing

        Else
            objSettings = Analysis.XTab.XTabSettingsFactory.GetSettings(m_nSettingsId)

            If IsNothing(objSettings) Then
                WriteError(EXCEPTION_CANNOT_FOUND_THE_SETTINGS)
                objSettings = Nothing
            End If
        End If

        Return objSettings
    End Function

    '-----------------------------------------------------------------------
    '	WriteSuccess
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Sub WriteSuccess(Optional ByVal Message As String = "")
        ' The success message is written unencoded, because here it is a generated file URL.
        ' Response.End stops the request, so no code after a Write call runs.
        Response.Write(String.Format(RESPONSE_FORMAT, 0, Message, m_strAction, m_nSettingsId.ToString()))
        Response.End()
    End Sub

    '-----------------------------------------------------------------------
    '	WriteError
    '-----------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------
    Private Sub WriteError(ByVal Message As String)
        ' Error text is HTML-encoded because it can carry exception messages that would otherwise
        ' break the XML element.
        Response.Write(String.Format(RESPONSE_FORMAT, 1, Converter.HTMLEncode(Message), m_strAction, m_nSettingsId.ToString()))
        Response.End()
    End Sub

End Class
