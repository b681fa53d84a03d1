' Wraps an application error, which can be a caught exception, a numeric custom error code or
' both, together with a source and a comment, and turns it into display text and log entries. The
' constructors only store values. Message builds the text again on each read: it uses the
' exception message when no custom code is set or when the code is the database-open error, and
' otherwise a translated resource found by the code's numeric value. MessageForJS adapts that text
' for a double-quoted JavaScript string, and TreatError sends it to csLog with the stack trace.
Option Explicit On
Option Strict On

Public Class csError
#Region "Members"
	''' <summary>
	''' Generic fallback text that already contains an HTML line break, so it reads as intended only
	''' when rendered as HTML.
	''' </summary>
	Public Const FATAL_ERROR As String = "Sorry, but application has generated an error.<br>Please, try to reconnect later."
	Private m_Ex As Exception = Nothing
	''' <summary>
	''' Set when the instance is created, because field initializers run before the constructor
	''' body.
	''' </summary>
	Private m_dtNow As DateTime = Now
	Private m_strSource As String = ""
	Private m_strComment As String = ""
	Private m_strCustomMessage As String = ""
	''' <summary>
	''' Defaults to e_No_Error, which makes Message use the exception text whenever an exception was
	''' given.
	''' </summary>
	Private m_nCustomError As csError.eCustomError = eCustomError.e_No_Error
#End Region
#Region "Constructors"
	Public Sub New(Optional ByVal Ex As Exception = Nothing, _
			Optional ByVal Source As String = "", _
			Optional ByVal Comment As String = "", _
			Optional ByVal CustomMessage As String = "", _
			Optional ByVal CustomError As eCustomError = eCustomError.e_No_Error)
		m_Ex = Ex
		m_strSource = Source
		m_strComment = Comment
		m_strCustomMessage = CustomMessage
		m_nCustomError = CustomError
	End Sub

	''' <summary>
	''' Code-only form: the exception stays Nothing and the custom message stays empty, so Message
	''' has no exception text or extra message to add.
	''' </summary>
	Public Sub New(ByVal CustomError As eCustomError, _
			Optional ByVal Source As String = "", _
			Optional ByVal Comment As String = "")
		m_nCustomError = CustomError
		m_strSource = Source
		m_strComment = Comment
	End Sub
#End Region
#Region "Properties"
	''' <summary> Get the description of an error
	''' </summary>
	Public ReadOnly Property Message() As String
		Get
			Dim strMessage As String = String.Empty
			' Fetched up front because every path after the two exception branches builds its text
			' from translation keys.
			Dim translation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

			' The database-open code shows the exception's own message, with the custom message on
			' the next line when one is given, instead of a translated text; this branch reads
			' m_Ex, so an error with this code needs an exception.
			If m_nCustomError = eCustomError.eAdmin_DATABASE_CANNOTOPEN Then
				strMessage = m_Ex.Message.ToString
				If m_strCustomMessage <> "" Then
					If strMessage <> "" Then strMessage &= vbCrLf
					strMessage &= m_strCustomMessage
				End If
				Return strMessage
			End If

			' With no custom code, the exception's message is used as is; CrLf is added only when
			' both parts are non-empty, so neither part gets a stray blank line.
			If m_nCustomError = eCustomError.e_No_Error And Not IsNothing(m_Ex) Then
				strMessage = m_Ex.Message.ToString
				If m_strCustomMessage <> "" Then
					If strMessage <> "" Then strMessage &= vbCrLf
					strMessage &= m_strCustomMessage
				End If
				Return strMessage
			End If

			' Codes at or below -80000 (rights, data entry, administration, licence and unknown)
			' get a translated number label first. Example: eAdmin_DUPLICATE_SURVEY_NAME gives the
			' errErrorNumber text, a space and -90021, then a new line and the text for key
			' err-90021.
			If CInt(m_nCustomError) <= -80000 Then
				strMessage = translation("errErrorNumber") & " " & CInt(m_nCustomError)
			End If
			If strMessage <> "" Then strMessage &= vbCrLf
			' The key is the literal err followed by the signed code, for example err-40002, so
			' enum values must match the translation keys.
			strMessage &= translation("err" & CInt(m_nCustomError))

			Select Case m_nCustomError
				' No extra line for this code, so only the generic text is returned.
				Case eCustomError.eAdmin_LICENCE_FILE_IS_UNAVAILABLE
				' Missing user or apply-to codes get the errReconnectYou text on its own line.
				Case eCustomError.eProfile_APPLYTOID_NULL, eCustomError.eProfile_USERID_NULL
					If strMessage <> "" Then strMessage &= vbCrLf
					strMessage &= translation("errReconnectYou")
				' Missing definition or survey codes get the errReOpenSurvey text on its own line.
				Case eCustomError.eProfile_DEFINITION_NULL, eCustomError.eProfile_SURVEYID_NULL
					If strMessage <> "" Then strMessage &= vbCrLf
					strMessage &= translation("errReOpenSurvey")
				' Returns only the translated text for the code; e_No_Error gets here only when
				' there is no exception, and then it reads key err0.
				Case eCustomError.e_No_Error, eCustomError.eSystem_CANNOT_CREATE_FOLDER
					Return translation("err" & CInt(m_nCustomError))
				Case Else
			End Select
			Return strMessage
		End Get
	End Property

	Public ReadOnly Property MessageForJS() As String
		Get
			' Line breaks become <br> first, and backslashes are doubled before quotes are
			' escaped, so the backslash put in front of each quote is not doubled again. Example:
			' say "hi", a line break, c:\t becomes say \"hi\"<br>c:\\t.
			Return Message.Replace(vbCrLf, "<br>").Replace("\", "\\").Replace("""", "\""")
		End Get
	End Property

	''' <summary> Get the type of an error
	''' </summary>
	''' <returns> The type of the error</returns>
	Public ReadOnly Property ErrorType() As csError.eCustomError
		Get
			Return m_nCustomError
		End Get
	End Property
#End Region
#Region "Methods"
	''' <summary>
	''' Logs the message and, when an exception is present, its stack trace on the next line; the
	''' log type defaults to Errors.
	''' </summary>
	Public Sub TreatError(Optional ByVal Type As csLog.eType = csLog.eType.Errors)
		Dim strMessage As String = Message
		If Not IsNothing(m_Ex) Then strMessage &= vbCrLf & m_Ex.StackTrace
		' The arguments go to csLog.Trace in the order type, comment, message, source.
		csLog.Trace(Type, m_strComment, strMessage, m_strSource)
	End Sub
#End Region
#Region "Enumerations"
	''' <summary>
	''' Negative codes grouped by range. Message turns each value into a translation key and shows
	''' the number for values at or below -80000, so renumbering a member changes both its text and
	''' whether its number is shown.
	''' </summary>
	Public Enum eCustomError
#Region "System Error"
		e_No_Error = 0
		eSystem_CANNOT_CREATE_FOLDER = -11000
		eSystem_CANNOT_CREATE_FOLDER_OF_USER = -11001
		eSystem_CANNOT_CREATE_FOLDER_OF_GROUP = -11002
		eSystem_CANNOT_CREATE_FOLDER_OF_COMPANY = -11003
		eSystem_CANNOT_CREATE_XML_SURVEYS_OF_GROUP = -11004
		eSystem_CANNOT_CREATE_XML_MAIN_SURVEYS_LIST = -11005
		eSystem_CANNOT_CREATE_XML_MAIN_CALCULATION_LIST = -11006
		eSystem_CANNOT_SAVE_UPLOADED_FILE = -11100

		eSystem_CANNOT_FOUND_XML_SURVEY_FILE = -12000
		eSystem_CANNOT_FOUND_XML_CALCULATION_LIST = -12001
		eSystem_CANNOT_FOUND_XML_MAIN_SURVEYS_LIST = -12002
		eSystem_CANNOT_FOUND_UPDATER_FILE = -12003
		eSystem_CANNOT_FOUND_BRISATECUPDATER = -12004

		eSystem_CANNOT_RENAME_FILE_OR_FOLDER = -12005
		eSystem_CANNOT_DELETE_FILE_OR_FOLDER = -12006

		eSystem_NOT_AVAILABLEFILE_FOR_TRANSLATION = -13000
#End Region
#Region "AVSCTRL Errors"
		eAVS_SOCKET_NOT_READY = -20100
		eAVS_INIT_NOT_CALLED = -20101
		eAVS_NO_REPLY = -20102            'Timeout occurred
		eAVS_WRONG_RESPONSE = -20103      'PUSH received for a different survey
		eAVS_PATH_NOT_SET = -20104        'Cannot register a survey - Logical INSET file doesn't exist
		eAVS_COUNT_NOT_SIZE_OF_ARRAY = -20105 'Array paremeter size doesn't match count argument
		eAVS_INCORRECT_RESPONSE = -20106  'Uses internally, invalid sessionid in the REAL reply
		'Runtime Errors
		eAVS_NOT_OWNER_OF_RECORD = -21001  'Multiple users attempt to modify the same record
		eAVS_INVALID_PROFILE = -21002 'Invalid profile
		eAVS_DATABASE_ERROR = -21003 'Database error
		eAVS_NAME_CONFLICT = -21004 ' Insertion of an existing item is attempted
		eAVS_NO_RIGHT_FOR_APPLY = -21005 'Permission denied for APPLY
		eAVS_SURVEY_NOT_READY = -21006 'Attempted APPLY of a survey not ready (does not exist, does not have a valid date, or bug in the INSET)
		eAVS_OBJECT_UNKNOWN = -21007  'Error while processing an object in a profile definition (LOAD failed during APPLY or during INSERT of a record)
		eAVS_OBJECT_UNAVAILABLE = -21008 'Error while processing an object in a profile definition
		eAVS_INVALID_SURVEY = -21009 'Invalid survey code, either not part of the project or not existing
		eAVS_CONTROL_INCOMPATIBLE = -21010
		eAVS_INVALID_FIRST_QUESTION = -21011
		eAVS_INVALID_SECOND_QUESTION = -21012
		eAVS_CANNOT_PRODUCE_CALC = -21013
		eAVS_CANNOT_READ_PACKAGE = -21014
		eAVS_CANNOT_CREATE_FILE = -21015
		eAVS_WRITING_FILE = -21016
		eAVS_INVALID_FIRST_PROFILE = -21017
		eAVS_INVALID_SECOND_PROFILE = -21018
		eAVS_DATA_ERROR_FIRST_PROFILE = -21019
		eAVS_DATA_ERROR_SECOND_PROFILE = -21020
		eAVS_SCRIPT_SYNTAX_ERROR = -21021
		'AVS init Errors
		eAVS_CANNOT_INIT_AVSCTRL = -29000
#End Region
#Region "Profile Error"
		eProfile_ID_NULL = -40000
		eProfile_CAPTION_NULL = -40001
		eProfile_USERID_NULL = -40002
		eProfile_SURVEYID_NULL = -40003
		eProfile_DEFINITION_NULL = -40004
		eProfile_APPLYTOID_NULL = -40005
		eProfile_CANNOT_SAVE_XML = -40006
#End Region
#Region "Profile Reading Error"
		eProfile_CANNOT_READ_PROFILE = -41000
#End Region
#Region "Right Error"
		''' <summary>
		''' The first value at the -80000 threshold that Message uses to show the error number.
		''' </summary>
		eRightError_CANNOT_RIGHT_FOR_SAVE_PROFILE = -80000
		eRightError_CANNOT_RIGHT_FOR_DELETE_PROFILE = -80001
		eRightError_CANNOT_RIGHT_FOR_EDIT_PROFILE = -80002
		eRightError_MAX_PROFILE_SAVE_REACHED = -80010
		eRightError_MAX_VARIABLE_SAVE_REACHED = -80011
		eRightError_MAX_FOLDER_SAVE_REACHED = -80012
		eRightError_MAX_TABSTYLE_SAVE_REACHED = -80013
		eRightError_MAX_SUBPOPULATION_SAVE_REACHED = -80014
		eRightError_MAX_CALCULATIONS_SAVE_REACHED = -80015
		eRightError_MAX_TASKS_SAVE_REACHED = -80016
		eRightError_MAX_SETTINGS_SAVE_REACHED = -80017
		eRightError_MAX_CHARTTEMPLATES_SAVE_REACHED = -80018
#End Region
#Region "Data Entry Error"
		eDataEntry_ERROR_OF_DATA_ENTRY = -81000
		eDataEntry_NUMERICAL_VALUE_IS_AWAITED = -81001
		eDataEntry_MAX_NUMBER_OF_CHARS_REACHED = -81002
#End Region
#Region "Administartor Error"
#Region "Duplicate-Name"
		eAdmin_DUPLICATE_LOGIN_OF_USER = -90000
		eAdmin_CANNOT_DELETE_DEFAULTADMINISTRATOR = -90001
		eAdmin_CANNOT_DELETE_GROUPOFDEFAULTADMINISTRATOR = -90002
		eAdmin_CANNOT_DELETE_COMPANYOFDEFAULTADMINISTRATOR = -90003
		eAdmin_CANNOT_DELETE_RIGHTOFDEFAULTADMINISTRATOR = -90004
		eAdmin_CANNOT_DELETE_REFERENCELANGUAGE = -90005
		eAdmin_CANNOT_DELETE_STANDARDSTYLE = -90006
		eAdmin_DUPLICATE_SURVEY_NAME = -90021
		eAdmin_DUPLICATE_CATEGORY_NAME = -90022
		eAdmin_DUPLICATE_PACKAGE_NAME = -90023
		eAdmin_DUPLICATE_RIGHT_NAME = -90024
		eAdmin_DUPLICATE_LANGUAGE_NAME = -90025
		eAdmin_DUPLICATE_WEIGHTING_NAME = -90026
		eAdmin_DUPLICATE_SUBPOPULATION_NAME = -90027
		eAdmin_DUPLICATE_TABSTYLE_NAME = -90028
		eAdmin_DUPLICATE_FOLDER_NAME = -90029
		eAdmin_DUPLICATE_TASK_NAME = -90030
		eAdmin_DUPLICATE_EMAIL_NAME = -90031
		eAdmin_DUPLICATE_SETTINGS_NAME = -90032
		eAdmin_DUPLICATE_PROFILE_NAME = -90033
		eAdmin_DUPLICATE_CHARTTEMPLATES_NAME = -90034
		eAdmin_DUPLICATE_PLUGIN_NAME = -90035
		eAdmin_DUPLICATE_COMPANY_NAME = -90036
#End Region
#Region "Database error"
		eAdmin_DATABASE_FILE_NOT_FOUND = -98000
		eAdmin_DATABASE_CANNOT_COMPACTANDREPAIR_DATABASEOPEN = -98001
		''' <summary>
		''' Message handles this code on its own: it shows the exception text, not a translated
		''' resource.
		''' </summary>
		eAdmin_DATABASE_CANNOTOPEN = -98999
#End Region
#Region "Licence Error"
		eAdmin_LICENCE_FILE_IS_UNAVAILABLE = -99000
		eAdmin_LICENCE_TIME_EXPIRED = -99001
		eAdmin_LICENCE_USER_UNAVAILABLE = -99002
		eAdmin_LICENCE_SURVEY_UNAVAILABLE = -99003
		eAdmin_LICENCE_ISMULTIQES_UNAVAILABLE = -99004
		eAdmin_CANNOT_ADDUSER_LICENCE_REACHED = -99010
		eAdmin_CANNOT_ADDSURVEY_LICENCE_REACHED = -99011
#End Region
#Region "Others"
		eUNKNOWN = -99999
#End Region
#End Region
	End Enum

	Public Enum eEventType
		eInformation
		eError
		eExclamation
	End Enum
#End Region
End Class
