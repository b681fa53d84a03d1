Imports System.Drawing
Imports SyvonixUsers
Imports SyvonixSurvey


''' <summary>
''' Builds, and later reads back, a six-sheet Excel workbook listing companies, groups, users,
''' rights, languages, packages and package allocations. Export creates the sheets in eExcelSheets
''' order, fills them from the database and zips the file. Import reopens a file with that layout
''' and rejects it unless its sheet names, headers and version cell match what Export writes. It
''' then saves packages, users and allocations in that order. Both public entry points keep a
''' session-activity task running for their whole duration, and most failures come back as a False
''' result with the reason in LastException.
''' </summary>
Public Class csCompanyImportExport

    ''' <summary>
    ''' Sheet positions. Each value is the zero-based index into the sheet arrays, and the value
    ''' plus one is the one-based worksheet index checked on import. FIRST and LATEST bound every
    ''' loop over sheets, so adding a sheet means moving LATEST, resizing the sheet arrays and
    ''' changing the sheet count checked in VerifyFileStructure.
    ''' </summary>
    Private Enum eExcelSheets
        FIRST
        Instruction = eExcelSheets.FIRST
        Users
        Rights
        Languages
        Packages
        PackageAllocations

        LATEST = PackageAllocations
    End Enum

    ''' <summary>
    ''' The column enums hold one-based spreadsheet column numbers. They are used both to address
    ''' cells and to index the header arrays, whose slot 0 is never set.
    ''' </summary>
    Private Enum eRightsCol
        FIRST = 1
        RightId = eRightsCol.FIRST
        RightName

        LATEST = RightName
    End Enum

    ''' <summary>
    ''' Users sheet columns A to K. For example, CompanyId = 1 is column A, UserEmail = 7 is G and
    ''' LanguageId = 11 is K, which is how the instruction text on the first sheet refers to them.
    ''' </summary>
    Private Enum eUsersCol
        FIRST = 1
        CompanyId = eUsersCol.FIRST
        CompanyName
        GroupId
        GroupName
        UserId
        UserName
        UserEmail
        UserLogin
        UserPassword
        RightId
        LanguageId

        LATEST = LanguageId
    End Enum

    ''' <summary>
    ''' Packages sheet columns A to E. Package rows fill A to C, and question rows fill D and E.
    ''' </summary>
    Private Enum ePackagesCol
        FIRST = 1
        PackageId = ePackagesCol.FIRST
        PackageName
        SurveyName
        VariableShortcut
        ResponseEntryCodes

        LATEST = ResponseEntryCodes
    End Enum

    Private Enum eLanguagesCol
        FIRST = 1
        LanguageId = eLanguagesCol.FIRST
        LanguageName

        LATEST = LanguageName
    End Enum

    ''' <summary>
    ''' Package allocations sheet columns A to C, with the survey name between the package name and
    ''' the group or user name.
    ''' </summary>
    Private Enum ePackageAllocationsCol
        FIRST = 1
        PackageName = ePackageAllocationsCol.FIRST
        SurveyName
        AllocatedName

        LATEST = AllocatedName
    End Enum

    ''' <summary>
    ''' Row kinds on the Packages sheet, as returned by GetPackageRowType. EmptyRow ends every scan
    ''' of that sheet, both in verification and in import.
    ''' </summary>
    Private Enum ePackageRowTypes
        EmptyRow = 0
        PackageRow = 1
        QuestionRow = 3
    End Enum

    ''' <summary>
    ''' One Users sheet row on export. Only the fields matching the row kind passed to AddExcelRow
    ''' are written. No password is held because that column is always written blank.
    ''' </summary>
    Private Structure ExcelRow
        Public CompanyId As Integer
        Public CompanyName As String
        Public GroupId As Integer
        Public GroupName As String
        Public UserId As Integer
        Public UserName As String
        Public UserEmail As String
        Public UserLogin As String
        Public RightId As Integer
        Public LanguageId As Integer
    End Structure

    ''' <summary>
    ''' One Packages sheet line before sorting. A package with no removed items gives a single
    ''' instance with no shortcut; a package with removed items gives one instance per removed key.
    ''' </summary>
    Private Structure PackageExcelRow
        Public PackageId As Integer
        Public PackageName As String
        Public SurveyName As String
        Public VariableShortcut As String
        Public ResponseEntryCodes As String
    End Structure

    ''' <summary>
    ''' PackageId is carried only for sorting; AddPackageAllocationRow does not write it to the
    ''' sheet.
    ''' </summary>
    Private Structure PackageAllocationExcelRow
        Public AllocatedName As String
        Public PackageId As Integer
        Public PackageName As String
        Public SurveyName As String
    End Structure

    ''' <summary>
    ''' VerifyFileStructure compares these names by exact text with the sheets of the opened
    ''' workbook, so renaming a sheet inside the file makes the import fail.
    ''' </summary>
    Private Const SHEETNAME_INSTRUCTION As String = "Instruction"
    Private Const SHEETNAME_RIGHTS As String = "Rights"
    Private Const SHEETNAME_USERS As String = "Users"
    Private Const SHEETNAME_LANGUAGES As String = "Languages"
    Private Const SHEETNAME_PACKAGES As String = "Packages"
    Private Const SHEETNAME_PACKAGE_ALLOCATIONS As String = "Package allocations"
    ''' <summary>
    ''' VERSION_ROW and VERSION_COL locate the cell where FillInstructions writes EXPORT_VERSION and
    ''' VerifyInstructions reads it back. Export and import must agree on this position.
    ''' </summary>
    Private Const VERSION_ROW As Integer = 3
    Private Const VERSION_COL As Integer = 2
    Private Const HEADER_ROW As Integer = 1

    ''' <summary>
    ''' A file is imported only if its version cell holds exactly this text, so changing it rejects
    ''' every file exported before the change.
    ''' </summary>
    Private Const EXPORT_VERSION As String = "1.3"

    ''' <summary>
    ''' Header texts indexed by the column enums. Each array's upper bound equals its enum's LATEST
    ''' value, so the last column index is valid.
    ''' </summary>
    Private m_arrRightHeader(2) As String
    Private m_arrLanguageHeader(2) As String
    Private m_arrUsersHeader(11) As String
    Private m_arrPackagesHeader(5) As String
    Private m_arrPackageAllocationsHeader(3) As String
    ''' <summary>
    ''' Last error recorded by any verify, treat or save step, exposed through LastException.
    ''' </summary>
    Private m_MyLastException As Exception

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    ''' <summary>
    ''' Query object that FillRights and FillLanguages use to open data readers.
    ''' </summary>
    Private MyQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()

    ''' <summary>
    ''' Spreadsheet engine and workbook, opened by CreateFile or OpenFile and released by
    ''' CloseAndZip or CloseFile.
    ''' </summary>
    Private m_MyXlsFile As xlsgen.CoXlsEngineClass
    Private m_MyXlsWorkBook As xlsgen.IXlsWorkbook
    ''' <summary>
    ''' Indexed by eExcelSheets. On export these hold the newly added sheets; on import
    ''' VerifyFileStructure replaces them with the sheets of the opened workbook, and every later
    ''' read goes through them.
    ''' </summary>
    Private m_arrSheets(6) As xlsgen.IXlsWorksheet
    Private m_arrSheetName(6) As String
    ''' <summary>
    ''' One enabled and one disabled style per sheet, created in CreateFile and used only while
    ''' writing.
    ''' </summary>
    Private m_arrEnableStyle(6) As xlsgen.IXlsStyle
    Private m_arrDisableStyle(6) As xlsgen.IXlsStyle
    ''' <summary>
    ''' Path containing the "[fileExt]" placeholder, which is replaced with ".xls" or "~dummy.xls"
    ''' before the workbook is opened or created.
    ''' </summary>
    Private m_strFilePath As String = String.Empty

    ''' <summary>
    ''' Lookup collections rebuilt at the start of every Import; they stay Nothing during Export.
    ''' </summary>
    Private m_MyCompanyCollection As CompanyCollection = Nothing
    Private m_MyGroupCollection As GroupCollection = Nothing
    Private m_MyUserCollection As UserCollection = Nothing
    Private m_MyRightCollection As RightCollection = Nothing
    Private m_MyLanguageCollection As SyvonixCommon.ILanguageCollection = Nothing
    Private m_MyPackageCollection As PackageCollection = Nothing
    ''' <summary>
    ''' Questions of the survey named on the most recent package row. GetOrCreatePackage sets this
    ''' list and FindQuestion searches it.
    ''' </summary>
    Private m_MyQuestionCollection As SyvonixSurvey.IQuestionCollection = Nothing
    Private m_MyPackageAllocationCollection As PackageAllocationCollection = Nothing
    ''' <summary>
    ''' Set by Import. When True, users created by TreatUser get default UI preferences and are
    ''' enabled after their first save.
    ''' </summary>
    Private m_enableNewUsers As Boolean = False

    Private Const DUMMY_FILE As String = "~dummy"

#Region "Constructor"
    ''' <summary>
    ''' Stores the file path and fills the sheet-name and header arrays. The same texts are written
    ''' on export and, for the Rights, Languages, Packages and Package allocations sheets, compared
    ''' on import. Changing any of them therefore makes files exported earlier fail verification.
    ''' </summary>
    Public Sub New(ByVal ExcelFilePath As String)

        m_strFilePath = ExcelFilePath


        m_arrSheetName(eExcelSheets.Instruction) = SHEETNAME_INSTRUCTION
        m_arrSheetName(eExcelSheets.Rights) = SHEETNAME_RIGHTS
        m_arrSheetName(eExcelSheets.Users) = SHEETNAME_USERS
        m_arrSheetName(eExcelSheets.Languages) = SHEETNAME_LANGUAGES
        m_arrSheetName(eExcelSheets.Packages) = SHEETNAME_PACKAGES
        m_arrSheetName(eExcelSheets.PackageAllocations) = SHEETNAME_PACKAGE_ALLOCATIONS


        'Headers of Rights sheet
        m_arrRightHeader(eRightsCol.RightId) = "Id Of right"
        m_arrRightHeader(eRightsCol.RightName) = "Name Of right"

        'Headers of languages sheet
        m_arrLanguageHeader(eLanguagesCol.LanguageId) = "Id Of language"
        m_arrLanguageHeader(eLanguagesCol.LanguageName) = "Name Of language"

        'Headers of Users sheet
        m_arrUsersHeader(eUsersCol.CompanyId) = "Id Of company"
        m_arrUsersHeader(eUsersCol.CompanyName) = "Name Of company"
        m_arrUsersHeader(eUsersCol.GroupId) = "Id Of group"
        m_arrUsersHeader(eUsersCol.GroupName) = "Name Of group"
        m_arrUsersHeader(eUsersCol.UserId) = "Id Of user"
        m_arrUsersHeader(eUsersCol.UserName) = "Name Of user"
        m_arrUsersHeader(eUsersCol.UserEmail) = "Email"
        m_arrUsersHeader(eUsersCol.UserLogin) = "Login"
        m_arrUsersHeader(eUsersCol.UserPassword) = "Password For New user"
        m_arrUsersHeader(eUsersCol.RightId) = "Id Of right"
        m_arrUsersHeader(eUsersCol.LanguageId) = "Id Of language"

        'Headers of Packages sheet
        m_arrPackagesHeader(ePackagesCol.PackageId) = "Id Of package"
        m_arrPackagesHeader(ePackagesCol.PackageName) = "Name Of package"
        m_arrPackagesHeader(ePackagesCol.SurveyName) = "Name Of survey"
        m_arrPackagesHeader(ePackagesCol.VariableShortcut) = "Shortcut Of variable"
        m_arrPackagesHeader(ePackagesCol.ResponseEntryCodes) = "Entry codes Of responses"

        'Header of Package allocations sheet
        m_arrPackageAllocationsHeader(ePackageAllocationsCol.PackageName) = "Name Of package"
        m_arrPackageAllocationsHeader(ePackageAllocationsCol.SurveyName) = "Name Of survey"
        m_arrPackageAllocationsHeader(ePackageAllocationsCol.AllocatedName) = "Name Of group/user"
    End Sub
#End Region

#Region "Export"
    ''' <summary>
    ''' Runs the export in a fixed order: create the workbook and its six sheets, fill each sheet,
    ''' then close and zip. True is reached only when no step throws; the Fill methods' own Boolean
    ''' results do not change it, so a sheet whose query gave no reader is simply left without data
    ''' rows. The Finally stops the session-activity task whether the export succeeds or throws.
    ''' </summary>
    Public Function [Export]() As Boolean
        'Activate session
        Dim cancellationTokenSource As System.Threading.CancellationTokenSource = StartSessionActivity()

        Try
            CreateFile()

            FillInstructions()
            FillUsers()
            FillRights()
            FillLanguages()

            FillPackages()
            FillPackageAllocations()

            CloseAndZip()

            Export = True
        Finally
            StopSessionActivity(cancellationTokenSource)
        End Try
    End Function

    ''' <summary>
    ''' Creates the workbook at the path with "[fileExt]" replaced by ".xls", then adds one sheet
    ''' per eExcelSheets value in enum order, the order VerifyFileStructure requires on import. Each
    ''' sheet gets two styles. The enabled style (upright black on white) marks editable cells. The
    ''' disabled style (italic blue on light grey) marks identifiers and fields the import does not
    ''' update.
    ''' </summary>
    Private Sub CreateFile()

        m_MyXlsFile = New xlsgen.CoXlsEngineClass()
        m_MyXlsWorkBook = m_MyXlsFile.[New](m_strFilePath.Replace("[fileExt]", ".xls"))
        For i As eExcelSheets = eExcelSheets.FIRST To eExcelSheets.LATEST
            m_arrSheets(i) = m_MyXlsWorkBook.AddWorksheet(m_arrSheetName(i))
            'Styles
            m_arrEnableStyle(i) = m_arrSheets(i).NewStyle()
            With m_arrEnableStyle(i)
                ' Italic takes a COM-style Boolean, where 0 means false and -1 means true.
                .Font.Italic = 0
                .Font.Color = Color.Black.ToArgb()
                .Pattern.BackgroundColor = Color.White.ToArgb()
            End With
            m_arrDisableStyle(i) = m_arrSheets(i).NewStyle()
            With m_arrDisableStyle(i)
                .Font.Italic = -1
                .Font.Color = Color.Blue.ToArgb()
                .Pattern.BackgroundColor = Color.LightGray.ToArgb()
            End With
        Next
    End Sub

    ''' <summary>
    ''' The workbook is closed before zipping so the file on disk is complete. The zip path is the
    ''' file path with ".xls" replaced by ".zip"; for example, a path ending in "users.xls" gives
    ''' "users.zip" beside it.
    ''' </summary>
    Private Sub CloseAndZip()
        m_MyXlsWorkBook.Close()
        m_MyXlsFile = Nothing

        Dim zip As New SyvonixCommon.Zipper()
        zip.ZipPath = m_strFilePath.Replace(".xls", ".zip")
        zip.AddFile(m_strFilePath)
        zip.Zip()
    End Sub
#End Region

#Region "Excel export - Instruction sheet"

    ''' <summary>
    ''' Writes the Instruction sheet: a header block with export date, export version and
    ''' application version, then guidance for editing the other sheets. Each Apply selects the
    ''' formatting for the labels written after it, so the red, bold black and enabled styles are
    ''' switched just before the lines they should format. Moving a Label call across an Apply
    ''' changes how that line looks. Only the version cell is read back on import.
    ''' </summary>
    Private Sub FillInstructions()
        Dim row As Integer = 1

        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "BrisaTec User's list exportation"
        row += 1

        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Date of exportation"
        m_arrSheets(eExcelSheets.Instruction).Date(row, 2) = Date.Now().ToString()

        row += 1

        ' The version label uses VERSION_ROW rather than row. row is 3 at this point, so both
        ' agree, and row keeps counting from there for the next line.
        m_arrSheets(eExcelSheets.Instruction).Label(VERSION_ROW, 1) = "Version of export"

        m_arrSheets(eExcelSheets.Instruction).Label(VERSION_ROW, VERSION_COL) = EXPORT_VERSION

        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Version of BrisaTec"
        m_arrSheets(eExcelSheets.Instruction).Label(row, VERSION_COL) = AppSettings.item(SyvonixCommon.AppSettings.eKey.email_version)

        row += 2

        ' Autofit covers only the header block in rows 1 to 4 of column A; the final width of
        ' column A is set at the end of the method.
        m_arrSheets(eExcelSheets.Instruction).Columns("A1:A4").AutoFit = True

        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "This file is generated by BrisaTec"
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "It will be used to edit or add new users, packages and package allocations to users and groups."
        row += 2

        ' redStyle and blackStyle belong to this sheet and are reapplied wherever a heading or
        ' warning line starts.
        Dim redStyle As xlsgen.IXlsStyle = m_arrSheets(eExcelSheets.Instruction).NewStyle()
        redStyle.Font.Color = Color.Red.ToArgb()
        redStyle.Font.Bold = True

        redStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "You must verify the content of this file before importing it."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Syvonix will not be responsible when errors appear if the information is incorrect"
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Please read the following instructions"
        row += 2

        Dim blackStyle As xlsgen.IXlsStyle = m_arrSheets(eExcelSheets.Instruction).NewStyle()
        blackStyle.Font.Color = Color.Black.ToArgb()
        blackStyle.Font.Bold = True
        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Sheet Instruction"
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Content of instructions (not editable)"
        row += 1

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Sheet Users"
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Row content of information about company, group or user."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "You cannot have multiple content on the same row."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "(One row for company, one for group and one for user)"
        row += 2
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The columns 'A', 'C' and 'E' have the IDs of companies, groups and users"
        row += 1
        redStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "!!Don't change these columns!!"
        row += 1
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "(While the ID cell is empty the system will add, otherwise the system will update the information)"
        row += 2
        redStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The order of rows is very important."
        row += 1
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "After a row of company, it must be a row of group."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "After a row of group, it must be a row of user."
        row += 2
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The informations is stored as a tree view."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "So the rows users depends on rows of groups, which depends on row of company."
        row += 2
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The columns 'G', 'H' and 'I' are only used for the creation of new user, they couldn't be use to edit existing user."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The columns 'J' and 'K' content are the IDs of rights and languages."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "You can retrieve these elements from the sheets 'Rights' and 'Languages'."
        row += 2

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Sheet Rights"
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Content of rights (not editable)"
        row += 1

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Sheet Languages"
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Content of languages (not editable)"
        row += 2

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Sheet Packages"
        redStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Important additions for building packages using bulk import"
        row += 1

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 1) = "Sheet Package allocations"
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "for Vista 6.0.6.3 and above versions"
        row += 2

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "For an import, please export first the excel file and build on it!"
        row += 1
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Do not start from scratch, for new users, packages, etc, please leave the ID cell empty,"
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "the system will allocate available ids automatically when import is done."
        row += 2

        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Do not use duplicated names for multiple packages belonging to the same survey."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "For packages to become available for that specific survey the survey structure needs to be regenerated."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "Please make sure that the languages available in 'Sheet Languages' worksheet are selected in Vista 5 admin mode."
        row += 2

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The functionality for removing responses from a package can be used only thru the import."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "DO NOT PRESS OK BUTTON if you import a package with responses, and you open this package in Vista5!"
        row += 1
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "If you do that, all responses in that package will be removed."
        row += 1
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "This is because the functionality does not exist in the interface of Vista5 and Vista5 will understand that the full variable needs to be removed."
        row += 2

        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "A user will be able to see and apply packages only for the users that belong to the same company."
        row += 1

        blackStyle.Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "All newly created users will have the question tree collapsed by default."
        row += 1
        m_arrEnableStyle(eExcelSheets.Instruction).Apply()
        m_arrSheets(eExcelSheets.Instruction).Label(row, 2) = "The 'Collapse questions by default' option will be ticked automatically, by default, for all new users created and imported thru bulk import."

        ' Sets a fixed width for column 1 so the section titles fit. This call comes after every
        ' label has been written.
        m_arrSheets(eExcelSheets.Instruction).ColWidth(1) = 35

    End Sub

    ''' <summary>
    ''' Writes Value in the top-left cell and merges the rectangle from (RowIndex, ColIndex) to
    ''' (RowIndex + RowSpan, ColIndex + ColSpan). The spans are added to the start position, so a
    ''' call at row 1, column 1 with the default spans of 1 merges R1C1:R2C2, a 2 by 2 block. A
    ''' single-cell label needs spans of 0.
    ''' </summary>
    Private Sub SetLabelInMergeCells(ByVal ExcelSheet As eExcelSheets, ByVal Value As String, Optional ByVal RowIndex As Integer = 1, Optional ByVal ColIndex As Integer = 1, Optional ByVal RowSpan As Integer = 1, Optional ByVal ColSpan As Integer = 1)
        m_arrSheets(ExcelSheet).Label(RowIndex, ColIndex) = Value
        Dim range As String = m_arrSheets(ExcelSheet).AreaToRangeR1C1(RowIndex, ColIndex, RowIndex + RowSpan, ColIndex + ColSpan)
        m_arrSheets(ExcelSheet).NewRange(range).NewMergedCells()
    End Sub
#End Region

#Region "Excel export - Rights sheet"
    ''' <summary>
    ''' Writes the Rights sheet: header row 1 from m_arrRightHeader, then one row per non-deleted
    ''' right from row 2 on. It returns False without writing anything when the query gives no
    ''' reader. VerifyRights later checks every id and name in this sheet against the current
    ''' rights, so the sheet must list them exactly as stored.
    ''' </summary>
    Private Function FillRights() As Boolean
        Dim strSQL As String


        strSQL = "SELECT RightId,RightName from AV_Rights where isDeleted=0"

        Dim MyReader As IDataReader = MyQuery.GetReader(strSQL)
        Dim col As eRightsCol

        If IsNothing(MyReader) Then Return False

        'header row
        Dim row As Integer = 1
        For col = eRightsCol.FIRST To eRightsCol.LATEST
            m_arrSheets(eExcelSheets.Rights).Label(row, col) = m_arrRightHeader(col)
        Next

        row += 1

        While MyReader.Read()
            ' The id goes into a number cell and the name into a text cell. Appending "" to the
            ' field value turns it into a string for the label.
            m_arrSheets(eExcelSheets.Rights).Float(row, eRightsCol.RightId) = CDbl(MyReader("RightId"))
            m_arrSheets(eExcelSheets.Rights).Label(row, eRightsCol.RightName) = MyReader("RightName") & ""

            row += 1
        End While

        MyReader.Close()
        Return True
    End Function
#End Region

#Region "Excel export - Languages sheet"
    ''' <summary>
    ''' Same layout as FillRights, for languages. Column B takes LanguageCaption, and
    ''' VerifyLanguages compares that cell with the language name on import.
    ''' </summary>
    Private Function FillLanguages() As Boolean
        Dim strSQL As String


        strSQL = "SELECT LanguageId,LanguageCaption from AV_Language WHERE isDeleted=0"

        Dim MyReader As IDataReader = MyQuery.GetReader(strSQL)
        Dim col As eLanguagesCol

        If IsNothing(MyReader) Then Return False

        'header row
        Dim row As Integer = 1
        For col = eLanguagesCol.FIRST To eLanguagesCol.LATEST
            m_arrSheets(eExcelSheets.Languages).Label(row, col) = m_arrLanguageHeader(col)
        Next

        row += 1

        While MyReader.Read()
            m_arrSheets(eExcelSheets.Languages).Float(row, eLanguagesCol.LanguageId) = CDbl(MyReader("LanguageId"))
            m_arrSheets(eExcelSheets.Languages).Label(row, eLanguagesCol.LanguageName) = MyReader("LanguageCaption") & ""

            row += 1
        End While

        MyReader.Close()
        Return True
    End Function
#End Region

#Region "Excel export - Packages sheet"
    ''' <summary>
    ''' Writes the Packages sheet. Each package of the current user gets one package row (id, name,
    ''' survey), followed by one question row per removed item (variable shortcut and
    ''' semicolon-separated response entry codes). All rows are collected first, sorted by package
    ''' id, and written from row 2, with a package row emitted each time the id changes.
    ''' ImportPackages reads back exactly this layout.
    ''' </summary>
    Private Function FillPackages() As Boolean
        WriteHeaderOfPackagesSheet()

        Dim rowIndex As Integer = 2

        'Fetch the packages of created users
        Dim packages As List(Of Package) = SyvonixUsers.PackageFactory.GetAllPackages(SyvonixCommon.AppContext.GetUserId())

        'Sort the packages by SurveyId to avoid opening/closing surveys
        packages = (From Package In packages
                    Order By Package.SurveyId
                    Select Package)?.ToList()
        'All Excel rows belonging to one Package
        Dim rows As New List(Of PackageExcelRow)()

        Dim i As Integer = 0
        Dim previousSurveyId As Integer = 0
        Dim currentSurvey As SyvonixSurvey.ISurvey = Nothing
        Dim currentSurveyQuestions As SyvonixSurvey.IQuestionCollection = Nothing

        ' The packages were sorted by SurveyId, so a survey is opened only when the id changes
        ' from the previous package. For example, survey ids 5, 5, 8 open survey 5 once and survey
        ' 8 once. The open survey's question list, in its default language, is reused for every
        ' package of that survey.
        For i = 0 To packages.Count - 1
            ' previousSurveyId is 0 before the first package, so the first package always opens
            ' its survey.
            If previousSurveyId = 0 Or previousSurveyId <> packages(i).SurveyId Then
                previousSurveyId = packages(i).SurveyId
                SyvonixCommon.AppContext.OpenSurvey(previousSurveyId)

                currentSurvey = SyvonixCommon.AppContext.GetSurvey()
                currentSurveyQuestions = SyvonixSurvey.QuestionFactory.GetEntireQuestionsList(currentSurvey.DefaultLanguageId)
            End If

            ' A package with no removed items still yields one row so its package row is written.
            ' That row has no shortcut, so no question row follows it.
            If packages(i).RemovedItems.IsEmpty Then
                Dim row_data As PackageExcelRow = InitPackageExcelRow(packages(i).Id, packages(i).Name, CType(currentSurvey, SyvonixDAL.IDbObject).Name)
                rows.Add(row_data)
            Else
                ' Each removed key is looked up among the survey's questions by Key. When a
                ' question is found, the row shows its shortcut and the excluded responses joined
                ' with ";". When none is found, the raw key is shown as the shortcut with no entry
                ' codes.
                For Each key As String In packages(i).RemovedItems
                    Dim row_data As PackageExcelRow = InitPackageExcelRow(packages(i).Id, packages(i).Name, CType(currentSurvey, SyvonixDAL.IDbObject).Name)

                    Dim q As SyvonixSurvey.IQuestion = Nothing

                    ' Linear search; the first question whose Key equals the removed key wins.
                    For Each cur_q As SyvonixSurvey.IQuestion In currentSurveyQuestions
                        If cur_q.Key = key Then
                            q = cur_q
                            Exit For
                        End If
                    Next

                    If q Is Nothing Then
                        row_data.VariableShortcut = key
                        row_data.ResponseEntryCodes = Nothing
                    Else
                        row_data.VariableShortcut = q.Shortcut
                        row_data.ResponseEntryCodes = String.Join(";", packages(i).RemovedItems.GetExcludedResponses(key))
                    End If
                    rows.Add(row_data)
                Next
            End If
        Next

        'Sort the Excel rows by PackageId
        rows = (From row As PackageExcelRow In rows
                Order By row.PackageId
                Select row)?.ToList()

        'Fill the rows in Excel file
        Dim currentPackageId As Integer = 0
        ' The LINQ sort by PackageId is stable, so each package keeps the order of its own rows.
        ' For example, package 7 with removed keys k1 and k2 fills row 2 with the package row of
        ' 7, row 3 with the shortcut of k1 and row 4 with the shortcut of k2; the next package
        ' starts at row 5.
        For Each item As PackageExcelRow In rows
            If currentPackageId <> item.PackageId Then
                AddPackageExcelRow(rowIndex, ePackageRowTypes.PackageRow, item)
                currentPackageId = item.PackageId
                rowIndex += 1
            End If
            ' Only rows with a non-empty shortcut produce a question row, so a package without
            ' removed items takes a single line.
            If item.VariableShortcut IsNot Nothing AndAlso item.VariableShortcut.Length > 0 Then
                AddPackageExcelRow(rowIndex, ePackageRowTypes.QuestionRow, item)
                rowIndex += 1
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Creates a row holding only the package fields; the shortcut and entry codes stay Nothing
    ''' until the caller sets them.
    ''' </summary>
    Private Function InitPackageExcelRow(ByVal packageId As Integer, ByVal packageName As String, ByVal surveyName As String) As PackageExcelRow
        Dim row_data As PackageExcelRow

        row_data = New PackageExcelRow()
        row_data.PackageId = packageId
        row_data.PackageName = packageName
        row_data.SurveyName = surveyName

        Return row_data
    End Function
#End Region

#Region "Excel export - Users sheet"

    ''' <summary>
    ''' Writes the Users sheet from row 2 as a tree: a company row, then for each of its groups a
    ''' group row followed by that group's user rows. Each row holds one entity only. On import,
    ''' GetRowType identifies the entity by which name column is filled, so this layout is what
    ''' makes the file re-importable. Companies, groups and users are filtered by availability
    ''' checks for the current user and right.
    ''' </summary>
    Private Function FillUsers() As Boolean
        WriteHeaderOfUsersSheet()

        Dim RowIndex As Integer = 2

        'Fetch information of created user
        Dim Admin As AdministrateEntity = New AdministrateEntity(SyvonixCommon.AppContext.GetUserId())
        ' Supplies each listed user's right so its level can be compared with the current right's
        ' level below.
        Dim MyRightCollection As RightCollection = New RightCollection()
        Dim CurrentRight As Right = SyvonixCommon.AppContext.GetRight()
        Dim MyCompanyCollection As CompanyCollection = New CompanyCollection()

        For i As Integer = 0 To MyCompanyCollection.Count - 1

            ' A company's groups are loaded only when the company passes the check, and a group's
            ' users only when the group passes, so hidden branches are never loaded.
            If mdUsefull.IsAvailableCompany(Admin, CurrentRight, MyCompanyCollection(i)) Then
                'Fill a row for each company. This row without user or groups informations
                Dim companyRow As ExcelRow = New ExcelRow()
                companyRow.CompanyId = MyCompanyCollection(i).Id
                companyRow.CompanyName = MyCompanyCollection(i).Name
                ' The row kind passed here decides which columns AddExcelRow fills. Company rows
                ' use VeryLowAdministrator, group rows LowAdministrator and user rows PluginLevel,
                ' the same values GetRowType returns on import.
                AddExcelRow(RowIndex, Right.eLevel.VeryLowAdministrator, companyRow)
                RowIndex += 1


                MyCompanyCollection(i).LoadGroups()
                'Select the groups for each company
                For j = 0 To MyCompanyCollection(i).Groups.Count - 1
                    If mdUsefull.IsAvailableGroup(Admin, CurrentRight, MyCompanyCollection(i).Groups(j)) Then
                        'Fill a row for each group. This row without user informations
                        Dim groupRow As ExcelRow = New ExcelRow()
                        groupRow.GroupId = MyCompanyCollection(i).Groups(j).Id
                        groupRow.GroupName = MyCompanyCollection(i).Groups(j).Name
                        AddExcelRow(RowIndex, Right.eLevel.LowAdministrator, groupRow)
                        RowIndex += 1

                        MyCompanyCollection(i).Groups(j).LoadUsers()
                        For z = 0 To MyCompanyCollection(i).Groups(j).Users.Count - 1
                            Dim CurrentUser As User = MyCompanyCollection(i).Groups(j).Users(z)
                            'Fetch the right of actual User
                            Dim CurrentUserRight As Right = MyRightCollection.GetObjectById(CurrentUser.RightId)

                            ' A user is listed only when available and when the level of their
                            ' right's "Users" administration entry is not above the current
                            ' right's level. The SHEETNAME_USERS constant doubles as the key of
                            ' that entry.
                            If mdUsefull.IsAvailableUser(Admin, CurrentRight, CurrentUser) And CurrentUserRight.Administration(SHEETNAME_USERS).Level <= CurrentRight.Administration(SHEETNAME_USERS).Level Then
                                Dim userRow As ExcelRow = New ExcelRow()
                                userRow.UserId = CurrentUser.Id
                                userRow.UserName = CurrentUser.Name
                                userRow.UserEmail = CurrentUser.Email
                                userRow.UserLogin = CurrentUser.Login
                                userRow.RightId = CurrentUser.RightId
                                userRow.LanguageId = CurrentUser.LanguageId
                                AddExcelRow(RowIndex, Right.eLevel.PluginLevel, userRow)
                                RowIndex += 1
                            End If
                        Next
                    End If
                Next
            End If
        Next

        Return True
    End Function

#End Region

#Region "Excel export - PackageAllocations sheet"
    ''' <summary>
    ''' Writes the Package allocations sheet from row 2, one row per allocation of the current
    ''' user's company, ordered by package id. The target column shows the group name when UserId is
    ''' 0 and the user name otherwise. TreatPackageAllocation later resolves that name by looking
    ''' for a user first and then for a group.
    ''' </summary>
    Private Function FillPackageAllocations() As Boolean
        WriteHeadersOfPackageAllocationsSheet()

        Dim rowIndex As Integer = 2

        'Fetch package allocations of created users
        Dim allocations As List(Of PackageAllocation) = SyvonixUsers.PackageAllocationFactory.GetPackageAllocationsForCompany(SyvonixCommon.AppContext.GetUserId())

        'Sort the packages by PackageId
        allocations = (From Allocation As PackageAllocation In allocations
                       Order By Allocation.PackageId
                       Select Allocation)?.ToList()

        'Fill the Excel data
        Dim excelData As New List(Of PackageAllocationExcelRow)

        For i As Integer = 0 To allocations.Count - 1
            Dim rowData As New PackageAllocationExcelRow()

            ' When the allocation has no survey name, it is looked up from SurveyId. The
            ' null-conditional leaves the name Nothing if no survey is returned, and the empty
            ' cell is then written in the disabled style.
            If String.IsNullOrEmpty(allocations(i).SurveyName) Then
                allocations(i).SurveyName = CType(SyvonixSurvey.SurveyFactory.GetSurvey(allocations(i).SurveyId), SyvonixDAL.IDbObject)?.Name
            End If

            rowData.PackageId = allocations(i).PackageId
            rowData.PackageName = allocations(i).PackageName
            rowData.SurveyName = allocations(i).SurveyName

            If allocations(i).UserId = 0 Then
                rowData.AllocatedName = allocations(i).GroupName
            Else
                rowData.AllocatedName = allocations(i).UserName
            End If

            excelData.Add(rowData)
        Next

        'Sort the Excel rows by PackageId
        excelData = (From row As PackageAllocationExcelRow In excelData
                     Order By row.PackageId
                     Select row)?.ToList()

        'Fill the rows in Excel file
        For Each item In excelData
            AddPackageAllocationRow(rowIndex, item)
            rowIndex += 1
        Next

        Return True
    End Function

    ''' <summary>
    ''' Writes the three header labels in bold in row 1. VerifyPackageAllocations compares them with
    ''' m_arrPackageAllocationsHeader on import.
    ''' </summary>
    Private Sub WriteHeadersOfPackageAllocationsSheet()
        Dim sheet As xlsgen.IXlsWorksheet = m_arrSheets(eExcelSheets.PackageAllocations)

        Dim blackStyle As xlsgen.IXlsStyle = sheet.NewStyle()
        blackStyle.Font.Bold = True

        Dim blueStyle As xlsgen.IXlsStyle = sheet.NewStyle()
        blueStyle.Font.Bold = True
        blueStyle.Font.Italic = True
        blueStyle.Font.Color = Color.Blue.ToArgb()
        blueStyle.Pattern.BackgroundColor = Color.LightGray.ToArgb()

        'Set headers in Excel file
        For col = ePackageAllocationsCol.FIRST To ePackageAllocationsCol.LATEST

            blackStyle.Apply()

            sheet.Label(HEADER_ROW, col) = m_arrPackageAllocationsHeader(col)
        Next
    End Sub

    ''' <summary>
    ''' The package name and group/user name are written in the enabled style as editable fields,
    ''' and the survey name in the disabled style. The final loop rewrites every cell that reads as
    ''' empty with an empty label in the disabled style, so blank cells appear greyed. A Nothing
    ''' value counts as empty too, because VB string comparison treats Nothing as equal to "".
    ''' </summary>
    Private Sub AddPackageAllocationRow(ByVal RowIndex As Integer, ByVal Row As PackageAllocationExcelRow)
        Dim sheet As xlsgen.IXlsWorksheet = m_arrSheets(eExcelSheets.PackageAllocations)

        m_arrEnableStyle(eExcelSheets.PackageAllocations).Apply()
        sheet.Label(RowIndex, ePackageAllocationsCol.PackageName) = Row.PackageName

        m_arrDisableStyle(eExcelSheets.PackageAllocations).Apply()
        sheet.Label(RowIndex, ePackageAllocationsCol.SurveyName) = Row.SurveyName

        m_arrEnableStyle(eExcelSheets.PackageAllocations).Apply()
        sheet.Label(RowIndex, ePackageAllocationsCol.AllocatedName) = Row.AllocatedName

        'If the cell content nothing, replace it by an empty string
        m_arrDisableStyle(eExcelSheets.PackageAllocations).Apply()
        For col = ePackageAllocationsCol.FIRST To ePackageAllocationsCol.LATEST
            If sheet.Label(RowIndex, col) = "" Then sheet.Label(RowIndex, col) = ""
        Next
    End Sub

#End Region

#Region "Generic methods for Excel export"
    ''' <summary>
    ''' Header row of the Users sheet. The id columns A, C and E get the blue italic style on grey,
    ''' matching the disabled style of their data cells; every other header is bold black.
    ''' </summary>
    Private Sub WriteHeaderOfUsersSheet()
        Dim sheet As xlsgen.IXlsWorksheet = m_arrSheets(eExcelSheets.Users)

        Dim blackStyle As xlsgen.IXlsStyle = sheet.NewStyle()
        blackStyle.Font.Bold = True

        Dim blueStyle As xlsgen.IXlsStyle = sheet.NewStyle()
        blueStyle.Font.Bold = True
        blueStyle.Font.Italic = True
        blueStyle.Font.Color = Color.Blue.ToArgb()
        blueStyle.Pattern.BackgroundColor = Color.LightGray.ToArgb()

        'Set headers in Excel file
        For col = eUsersCol.FIRST To eUsersCol.LATEST
            ' FIRST equals CompanyId, so listing it again in this Case adds no column.
            Select Case col
                Case eUsersCol.CompanyId, eUsersCol.GroupId, eUsersCol.UserId, eUsersCol.FIRST
                    blueStyle.Apply()
                Case Else
                    blackStyle.Apply()
            End Select
            sheet.Label(HEADER_ROW, col) = m_arrUsersHeader(col)
        Next
    End Sub

    ''' <summary>
    ''' Only column A, the package id, gets the blue header; the other four headers are bold black.
    ''' </summary>
    Private Sub WriteHeaderOfPackagesSheet()
        Dim sheet As xlsgen.IXlsWorksheet = m_arrSheets(eExcelSheets.Packages)

        Dim blackStyle As xlsgen.IXlsStyle = sheet.NewStyle()
        blackStyle.Font.Bold = True

        Dim blueStyle As xlsgen.IXlsStyle = sheet.NewStyle()
        blueStyle.Font.Bold = True
        blueStyle.Font.Italic = True
        blueStyle.Font.Color = Color.Blue.ToArgb()
        blueStyle.Pattern.BackgroundColor = Color.LightGray.ToArgb()

        'Set headers in Excel file
        For col = ePackagesCol.FIRST To ePackagesCol.LATEST
            If col = ePackagesCol.FIRST Then
                blueStyle.Apply()
            Else
                blackStyle.Apply()
            End If
            sheet.Label(HEADER_ROW, col) = m_arrPackagesHeader(col)
        Next
    End Sub

    ''' <summary>
    ''' Writes the cells of one Users row, with RowType selecting the entity. Company rows fill A
    ''' (id, disabled) and B (name, enabled); group rows fill C and D the same way. User rows fill E
    ''' to K: id, email, login and password in the disabled style, because TreatUser uses email,
    ''' login and password only when creating a user; name, right id and language id in the enabled
    ''' style. The password cell is always written empty. Any other RowType writes no data, only the
    ''' blank-cell pass.
    ''' </summary>
    Private Sub AddExcelRow(ByVal RowIndex As Integer, ByVal RowType As Integer, ByVal Row As ExcelRow)
        Dim sheet As xlsgen.IXlsWorksheet = m_arrSheets(eExcelSheets.Users)
        Select Case RowType
            Case Right.eLevel.VeryLowAdministrator
                m_arrDisableStyle(eExcelSheets.Users).Apply()
                sheet.[Number](RowIndex, eUsersCol.CompanyId) = Row.CompanyId
                m_arrEnableStyle(eExcelSheets.Users).Apply()
                sheet.Label(RowIndex, eUsersCol.CompanyName) = Row.CompanyName
            Case Right.eLevel.LowAdministrator
                m_arrDisableStyle(eExcelSheets.Users).Apply()
                sheet.[Number](RowIndex, eUsersCol.GroupId) = Row.GroupId
                m_arrEnableStyle(eExcelSheets.Users).Apply()
                sheet.Label(RowIndex, eUsersCol.GroupName) = Row.GroupName
            Case Right.eLevel.PluginLevel
                'ID of user
                m_arrDisableStyle(eExcelSheets.Users).Apply()
                sheet.[Number](RowIndex, eUsersCol.UserId) = Row.UserId
                'Name of user
                m_arrEnableStyle(eExcelSheets.Users).Apply()
                sheet.Label(RowIndex, eUsersCol.UserName) = Row.UserName
                'email
                m_arrDisableStyle(eExcelSheets.Users).Apply()
                sheet.Label(RowIndex, eUsersCol.UserEmail) = Row.UserEmail
                'Login
                sheet.Label(RowIndex, eUsersCol.UserLogin) = Row.UserLogin
                'Password
                sheet.Label(RowIndex, eUsersCol.UserPassword) = ""
                'Id of right
                m_arrEnableStyle(eExcelSheets.Users).Apply()
                sheet.[Number](RowIndex, eUsersCol.RightId) = Row.RightId
                'Id of language
                sheet.[Number](RowIndex, eUsersCol.LanguageId) = Row.LanguageId
        End Select
        'If the cell content nothing, replace it by an empty string
        m_arrDisableStyle(eExcelSheets.Users).Apply()
        ' The blank-cell pass covers all eleven columns, so on a company row columns C to K end up
        ' as greyed empty labels.
        For col As eUsersCol = eUsersCol.FIRST To eUsersCol.LATEST
            If sheet.Label(RowIndex, col) = "" Then sheet.Label(RowIndex, col) = ""
        Next
    End Sub

    ''' <summary>
    ''' Package rows fill A (id, disabled), B (name, enabled) and C (survey, disabled). Question
    ''' rows fill D and E, both enabled because they define the package's removed items. The
    ''' blank-cell pass then greys every empty column, for example A to C on a question row.
    ''' </summary>
    Private Sub AddPackageExcelRow(ByVal RowIndex As Integer, ByVal RowType As ePackageRowTypes, ByVal Row As PackageExcelRow)
        Dim sheet As xlsgen.IXlsWorksheet = m_arrSheets(eExcelSheets.Packages)
        Select Case RowType
            Case ePackageRowTypes.PackageRow
                m_arrDisableStyle(eExcelSheets.Packages).Apply()
                sheet.[Number](RowIndex, ePackagesCol.PackageId) = Row.PackageId
                m_arrEnableStyle(eExcelSheets.Packages).Apply()
                sheet.Label(RowIndex, ePackagesCol.PackageName) = Row.PackageName
                m_arrDisableStyle(eExcelSheets.Packages).Apply()
                sheet.Label(RowIndex, ePackagesCol.SurveyName) = Row.SurveyName
            Case ePackageRowTypes.QuestionRow
                m_arrEnableStyle(eExcelSheets.Packages).Apply()
                sheet.Label(RowIndex, ePackagesCol.VariableShortcut) = Row.VariableShortcut
                m_arrEnableStyle(eExcelSheets.Packages).Apply()
                sheet.Label(RowIndex, ePackagesCol.ResponseEntryCodes) = Row.ResponseEntryCodes
        End Select
        'If the cell content nothing, replace it by an empty string
        m_arrDisableStyle(eExcelSheets.Packages).Apply()
        For col As ePackagesCol = ePackagesCol.FIRST To ePackagesCol.LATEST
            If sheet.Label(RowIndex, col) = "" Then sheet.Label(RowIndex, col) = ""
        Next
    End Sub
#End Region

#Region "Import"
    ''' <summary>
    ''' Imports a file written by Export. It opens the workbook, builds the collections the verify
    ''' and treat methods look entities up in, runs ReadFile and closes the file. Success is logged
    ''' and returned, while a failure leaves its reason in LastException. EnableNewUser affects only
    ''' users created during this call. The Finally stops the session-activity task however the
    ''' method ends.
    ''' </summary>
    Public Function Import(Optional ByVal EnableNewUser As Boolean = False) As Boolean
        'Activate session
        Dim cancellationTokenSource As System.Threading.CancellationTokenSource = StartSessionActivity()

        Try
            m_enableNewUsers = EnableNewUser

            'Open the Excel file
            OpenFile()

            'Instantiate some collections
            m_MyCompanyCollection = New CompanyCollection()
            ' These collections are rebuilt on every call. The verify and treat methods look up
            ' right, user and language ids in them, and m_MyPackageCollection gathers every
            ' package loaded or created from the sheet.
            m_MyGroupCollection = New GroupCollection()
            m_MyRightCollection = New RightCollection()
            m_MyUserCollection = New UserCollection()
            m_MyLanguageCollection = SyvonixCommon.LanguageFactory.GetLanguageCollection()
            m_MyPackageCollection = PackageFactory.GetEmptyCollection()
            m_MyPackageAllocationCollection = PackageAllocationFactory.GetEmptyCollection()

            'Read the Excel file
            Dim imported As Boolean = ReadFile()

            'Close the Excel file
            CloseFile()

            If imported Then
                csLog.Trace(csLog.eType.Infos, "Importation of users list", "The importation of users list was successfully done.", "BrisaTec.csCompanyImportExport.Import()")
            End If
            Import = imported
        Finally
            StopSessionActivity(cancellationTokenSource)
        End Try
    End Function

    ''' <summary>
    ''' Opens the workbook from the ".xls" path and passes a second path with "~dummy.xls" in place
    ''' of the placeholder; CloseFile deletes that second file. The sheet array is bound to this
    ''' workbook only later, in VerifyFileStructure.
    ''' </summary>
    Private Sub OpenFile()
        m_MyXlsFile = New xlsgen.CoXlsEngineClass()
        m_MyXlsWorkBook = m_MyXlsFile.Open(m_strFilePath.Replace("[fileExt]", ".xls"), m_strFilePath.Replace("[fileExt]", "~dummy.xls"))
    End Sub

    Private Sub CloseFile()
        m_MyXlsWorkBook.Close()
        m_MyXlsFile = Nothing
        ' Removes the "~dummy.xls" file named in OpenFile once the workbook is closed.
        DeleteFile(m_strFilePath.Replace("[fileExt]", "~dummy.xls"), True)
    End Sub

    ''' <summary>
    ''' The file-level checks (sheet names, version cell, Rights, Languages, Packages ids and
    ''' allocation headers) all run before anything is written. Individual package and user rows are
    ''' checked as they are imported. The writes run in a required order: packages first, because
    ''' allocations find packages by name; users next, because allocations find users and groups by
    ''' name; allocations last. Each phase stops at its first failing row, and rows already saved
    ''' stay saved.
    ''' </summary>
    Private Function ReadFile() As Boolean
        If Not VerifyFileStructure() Then Return False

        If Not VerifyInstructions() Then Return False

        If Not VerifyRights() Then Return False

        If Not VerifyLanguages() Then Return False

        If Not VerifyPackages() Then Return False

        If Not VerifyPackageAllocations() Then Return False

        Dim added As Boolean = False

        added = ImportPackages()
        If Not added Then Return added

        added = ImportUsers()
        If Not added Then Return added

        added = ImportPackageAllocations()

        Return added
    End Function

    ''' <summary>
    ''' Walks the Packages sheet from row 2 until the first empty row, so anything below a blank
    ''' line is ignored. A package row loads or creates the package and makes it current, and each
    ''' question row after it adds a removed item to that package. For example, with rows 2 package,
    ''' 3 and 4 questions, 5 package and 6 empty, the first package is saved after row 4 and the
    ''' second after row 5.
    ''' </summary>
    Private Function ImportPackages() As Boolean
        Dim RowIndex As Integer = 2
        Dim RowType As Integer = GetPackageRowType(RowIndex)

        Dim CurrentPackage As Package = Nothing

        While RowType <> ePackageRowTypes.EmptyRow
            If Not VerifyPackageRow(RowIndex) Then Return False

            Select Case RowType
                Case ePackageRowTypes.PackageRow
                    ' GetOrCreatePackage also opens the package's survey and loads its questions,
                    ' against which the following question rows are resolved.
                    CurrentPackage = GetOrCreatePackage(RowIndex)
                    If CurrentPackage Is Nothing Then
                        ' If GetOrCreatePackage recorded an error, its message is wrapped with the
                        ' row number; otherwise a generic message naming the row is created.
                        If IsNothing(m_MyLastException) Then
                            m_MyLastException = New Exception("Cannot obtain the package for row " & RowIndex & ".")
                        Else
                            m_MyLastException = New Exception("Error in package (row " & RowIndex & "): " & m_MyLastException.Message)
                        End If
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ImportPackages()", "Try to import the package using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If
                Case ePackageRowTypes.QuestionRow
                    ' A question row that comes before any package row fails here, since there is
                    ' no package to attach it to.
                    If CurrentPackage Is Nothing OrElse Not RegisterRemovedItem(RowIndex, CurrentPackage) Then
                        If IsNothing(m_MyLastException) Then
                            m_MyLastException = New Exception("Cannot obtain the key of the question for row " & RowIndex & ".")
                        Else
                            m_MyLastException = New Exception("Error in question (row " & RowIndex & "): " & m_MyLastException.Message)
                        End If
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ImportPackages()", "Try to import the package using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If
            End Select

            RowIndex += 1
            RowType = GetPackageRowType(RowIndex)

            'End of page?
            If (RowType = ePackageRowTypes.EmptyRow Or RowType = ePackageRowTypes.PackageRow) AndAlso CurrentPackage IsNot Nothing Then
                ' Saving happens on the look-ahead to the next row, so each package is written
                ' once with all its removed items, and only after every one of its rows has passed
                ' VerifyPackageRow.
                CurrentPackage.Save()
                If CurrentPackage.LastException IsNot Nothing Then
                    m_MyLastException = CurrentPackage.LastException
                    Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ImportPackages()", "Try to import the package using Excel files", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Warnings)
                    Return False
                End If
            End If
        End While

        Return True
    End Function

    ''' <summary>
    ''' Walks the Users sheet from row 2 until a row with no company, group or user name. CompanyId
    ''' and GroupId hold the ids from the latest company and group rows, so each group is saved
    ''' under the company above it and each user under the company and group above it. For example,
    ''' if a row 2 company with an empty id is created as 12, the row 3 group is saved with company
    ''' 12 and the row 4 user with company 12 and that group's id.
    ''' </summary>
    Private Function ImportUsers() As Boolean
        Dim RowIndex As Integer = 2
        Dim RowType As Integer = GetRowType(RowIndex)

        ' Both ids start at 0, so a group row before any company row, or a user row before any
        ' group row, fails.
        Dim CompanyId As Integer = 0
        Dim GroupId As Integer = 0
        While RowType <> 0
            ' Each row is verified just before it is saved; a bad row stops the import with every
            ' row above it already saved.
            If Not VerifyUserRow(RowIndex) Then Return False

            Select Case RowType
                Case Right.eLevel.VeryLowAdministrator

                    CompanyId = TreatCompany(RowIndex)
                    If CompanyId <= 0 Then
                        If IsNothing(m_MyLastException) Then
                            m_MyLastException = New Exception("Cannot obtain the id of company")
                        Else
                            m_MyLastException = New Exception("Error in company (row " & RowIndex & "): " & m_MyLastException.Message)
                        End If
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ReadFile()", "Try to import the user using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If
                Case Right.eLevel.LowAdministrator

                    If CompanyId <= 0 Then
                        m_MyLastException = New Exception("The group is not into a company")
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ReadFile()", "Try to import the user using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If

                    GroupId = TreatGroup(RowIndex, CompanyId)
                    If GroupId <= 0 Then
                        If IsNothing(m_MyLastException) Then
                            m_MyLastException = New Exception("Cannot obtain the id of group")
                        Else
                            m_MyLastException = New Exception("Error in group (row " & RowIndex & "): " & m_MyLastException.Message)
                        End If
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ReadFile()", "Try to import the user using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If
                Case Right.eLevel.PluginLevel

                    If CompanyId <= 0 Or GroupId <= 0 Then
                        m_MyLastException = New Exception("The user is not into company or group")
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ReadFile()", "Try to import the user using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If

                    ' TreatUser returns 0 when the save produced no id, and that is treated as
                    ' failure here.
                    If TreatUser(RowIndex, CompanyId, GroupId) <= 0 Then
                        If IsNothing(m_MyLastException) Then
                            m_MyLastException = New Exception("Cannot obtain the id of user")
                        Else
                            m_MyLastException = New Exception("Error in user (row " & RowIndex & "): " & m_MyLastException.Message)
                        End If
                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.ReadFile()", "Try to import the user using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)
                        Return False
                    End If
            End Select
            RowIndex += 1
            RowType = GetRowType(RowIndex)

        End While

        Return True
    End Function

    ''' <summary>
    ''' Walks the allocation rows from row 2 while both the package name and the group/user name are
    ''' filled. VerifyPackageAllocations has already rejected rows with only one of them, so the
    ''' loop ends at the first row where both are empty.
    ''' </summary>
    Private Function ImportPackageAllocations() As Boolean
        Dim RowIndex As Integer = 2

        'Row cells
        Dim packageName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.PackageName)
        Dim allocatedName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.AllocatedName)

        While Not String.IsNullOrEmpty(packageName) And Not String.IsNullOrEmpty(allocatedName)
            If Not TreatPackageAllocation(RowIndex) Then Return False

            RowIndex += 1

            packageName = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.PackageName)
            allocatedName = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.AllocatedName)
        End While

        Return True
    End Function

    ''' <summary>
    ''' Creates the company when its id cell is empty; otherwise loads it by id. When the sheet name
    ''' equals the stored name, the company is left untouched and its id is returned without a save.
    ''' Otherwise the name is set and the company saved, the id after the save is returned, and a
    ''' save error is copied to m_MyLastException. The caller treats only a result of zero or less
    ''' as failure. VerifyUserRow has already checked that a non-empty id is numeric and exists.
    ''' </summary>
    Private Function TreatCompany(ByVal RowIndex As Integer) As Integer
        Dim id As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.CompanyId)
        Dim companyId As Integer = 0
        Dim name As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.CompanyName)
        Dim myCompany As Company = Nothing

        If id = "" Then
            myCompany = New Company()
        Else
            companyId = CInt(id)
            myCompany = New Company(companyId)
            If myCompany.Name = name Then myCompany = Nothing
        End If

        If Not IsNothing(myCompany) Then
            myCompany.Name = name
            myCompany.Save()
            companyId = myCompany.Id
            If Not IsNothing(myCompany.LastException) Then
                m_MyLastException = myCompany.LastException
            End If
        End If
        Return companyId
    End Function

    ''' <summary>
    ''' Same pattern as TreatCompany, for groups. An existing group is skipped only when both its
    ''' name and its company match the sheet and the company row above it. When saved, a group whose
    ''' id is 1 keeps its stored company and only its name changes. Every other group, including a
    ''' new one whose id is still 0, is assigned CompanyId.
    ''' </summary>
    Private Function TreatGroup(ByVal RowIndex As Integer, ByVal CompanyId As Integer) As Integer
        Dim id As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.GroupId)
        Dim groupId As Integer = 0
        Dim name As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.GroupName)
        Dim myGroup As Group = Nothing

        If id = "" Then
            myGroup = New Group()
        Else
            groupId = CInt(id)
            myGroup = New Group(groupId)
            If myGroup.Name = name And myGroup.CompanyId = CompanyId Then myGroup = Nothing
        End If

        If Not IsNothing(myGroup) Then
            With myGroup
                If groupId <> 1 Then .CompanyId = CompanyId
                .Name = name
                .Save()
            End With
            groupId = myGroup.Id

            If Not IsNothing(myGroup.LastException) Then
                m_MyLastException = myGroup.LastException
            End If
        End If
        Return groupId
    End Function

    ''' <summary>
    ''' Creates or updates the user of one row. An existing user is saved only when name, company,
    ''' group, language id or right id differ from the stored values. Email, login and password are
    ''' not compared, because they are written only for a new user. An unknown language id is
    ''' replaced before saving, and the user with id 1 keeps its company, group and right. The
    ''' returned id is 0 when the save produced none.
    ''' </summary>
    Private Function TreatUser(ByVal RowIndex As Integer, ByVal CompanyId As Integer, ByVal GroupId As Integer) As Integer
        Dim id As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserId)
        Dim userId As Integer = 0
        Dim name As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserName)
        ' Number returns a floating value, which is narrowed to Integer here; VerifyUserRow has
        ' already required both cells to be numeric.
        Dim languageId As Integer = m_arrSheets(eExcelSheets.Users).[Number](RowIndex, eUsersCol.LanguageId)
        Dim rightId As Integer = m_arrSheets(eExcelSheets.Users).[Number](RowIndex, eUsersCol.RightId)
        Dim email As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserEmail)
        Dim login As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserLogin)
        Dim password As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserPassword)
        Dim myUser As User = Nothing

        If id = String.Empty Then
            myUser = New User()
        Else
            userId = CInt(id)
            Dim storedUser As User = m_MyUserCollection.GetObjectById(userId)
            ' Stored values come from m_MyUserCollection, and VerifyUserRow has already rejected
            ' ids not found there, so storedUser is set. When nothing differs, myUser stays
            ' Nothing and the parsed id is returned unchanged.
            If storedUser.Name <> name Or storedUser.CompanyId <> CompanyId Or storedUser.GroupId <> GroupId Or storedUser.LanguageId <> languageId Or storedUser.RightId <> rightId Then
                myUser = m_MyUserCollection.GetObjectById(userId)
            End If
        End If

        If Not IsNothing(myUser) Then
            Dim exist As Boolean = False

            ' VerifyUserRow only checks that the language cell is numeric, so existence is decided
            ' here by scanning the language collection.
            For Each language As SyvonixCommon.ILanguage In m_MyLanguageCollection
                If language.Id = languageId Then
                    exist = True
                    Exit For
                End If
            Next

            If Not exist Then
                'If the selected language is not valid (does not exist in AV_Language anymore, we force the company language to en-UK
                languageId = eLanguageId.eng_uk
            End If

            ' newUser must be captured before Save, since saving gives the user its id.
            Dim newUser As Boolean = (myUser.Id = 0)
            With myUser
                ' For a new row userId is still 0, so company, group and right are always set on
                ' creation.
                If userId <> 1 Then
                    .CompanyId = CompanyId
                    .GroupId = GroupId
                    .RightId = rightId
                End If

                .LanguageId = languageId
                .Name = name

                If myUser.Id = 0 Then
                    .Email = email
                    .Login = login
                    ' A new user with a blank password cell gets a password from the password
                    ' policy generator instead.
                    If Not String.IsNullOrEmpty(password) Then
                        .Password = password
                    Else
                        .Password = SyvonixSecurity.PasswordPolicy.Generate()
                    End If
                End If

                .Save()
                userId = .Id

                ' An id of 0 after Save means the user was not stored. The error is logged at
                ' error level, and userId is already 0, so ImportUsers fails the row.
                If myUser.Id = 0 Then
                    Dim err As New csError(myUser.LastException, "BrisaTec.csCompanyImportExport.TreatUser()", "", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Errors)
                Else
                    'Set the collapse question by default, for a newly created user
                    If newUser And m_enableNewUsers Then
                        ' Reached only when Import was called with EnableNewUser. The preferences
                        ' string is a JSON object whose collapseQuestions is true. The user is
                        ' also enabled, then saved a second time because these values are set
                        ' after the first save.
                        .UIPreferences = "{""defaultView"":""standard"",""defaultStructure"": ""questions"",""collapseQuestions"":true,""collapseDistribution"":false,""hideRows"":false,""collapseRows"":false,""hideColumns"":false,""collapseColumns"":false,""hideEdges"":false,""hideProperties"":false,""collapseProperties"":false,""autoReplay"":true,""statusbar"":false}"

                        'To encourage the new user(s) to login to Vista 6
                        .IsDisabled = False
                        .Save()
                    End If
                End If
            End With

            If Not IsNothing(myUser.LastException) Then
                m_MyLastException = myUser.LastException
            End If
        End If
        Return userId
    End Function
#End Region

#Region "Verifications - Files"
    'Verify if the excel file not content some unexpected sheet
    Private Function VerifyFileStructure() As Boolean
        ' The export creates exactly six sheets, Instruction to Package allocations, so any other
        ' count is rejected before names are checked.
        If m_MyXlsWorkBook.WorksheetCount <> 6 Then
            m_MyLastException = New Exception("The Excel file not content the appropriate count of sheets")

            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyFileStructure()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
            err.TreatError(csLog.eType.Warnings)

            Return False
        End If

        ' The sheet with enum value i must sit at one-based position i + 1 with the exact name
        ' from m_arrSheetName; for example, Users (value 1) must be the second sheet. Each
        ' matching sheet is stored in m_arrSheets, which every later read on import goes through,
        ' so this check must run before any other verification.
        For i As eExcelSheets = eExcelSheets.FIRST To eExcelSheets.LATEST
            If Not m_arrSheetName(i) = m_MyXlsWorkBook.WorksheetByIndex(i + 1).Name Then
                m_MyLastException = New Exception("The name of sheets don't match")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyFileStructure()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            Else
                m_arrSheets(i) = m_MyXlsWorkBook.WorksheetByIndex(i + 1)
            End If
        Next

        Return True
    End Function

    'If the version are not good, it mean that an unauthorized edition was done
    Private Function VerifyInstructions() As Boolean
        ' The version cell written by FillInstructions must equal EXPORT_VERSION exactly; a file
        ' carrying any other version string fails here.
        If m_arrSheets(eExcelSheets.Instruction).Label(VERSION_ROW, VERSION_COL) <> EXPORT_VERSION Then
            m_MyLastException = New Exception("The information of version is incorrect")

            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyFileStructure()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
            err.TreatError(csLog.eType.Warnings)

            Return False
        End If

        Return True
    End Function

    Private Function VerifyRights() As Boolean
        Dim RowIndex As Integer = 1

        'Verify the header of the columns
        For col As eRightsCol = eRightsCol.FIRST To eRightsCol.LATEST
            ' Each header must match the constructor's text exactly, column by column.
            If Not m_arrRightHeader(col) = m_arrSheets(eExcelSheets.Rights).Label(HEADER_ROW, col) Then
                m_MyLastException = New Exception("The name of columns in the Rights sheet don't match")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
        Next
        RowIndex += 1

        Dim rightId As String = m_arrSheets(eExcelSheets.Rights).Label(RowIndex, eRightsCol.RightId)
        ' Data rows are read until the first empty id cell. Each id must be numeric, convertible
        ' to Integer, positive, present in m_MyRightCollection and not deleted, and its name must
        ' equal the name in the sheet. Since the export lists only non-deleted rights with their
        ' stored names, a failure means the right changed after export or the sheet was edited.
        While rightId <> ""
            'Verification of the type of right id
            If isNumber(rightId) = False Then
                m_MyLastException = New Exception("Incorrect right id")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
            Dim id As Integer = 0
            ' CInt can still fail after isNumber, for example on a value beyond the Integer range;
            ' the exception is recorded instead of escaping.
            Try
                id = CInt(rightId)
            Catch ex As Exception
                m_MyLastException = ex
                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End Try
            If id <= 0 Then
                m_MyLastException = New Exception("Incorrect right id")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If

            If IsNothing(m_MyRightCollection.GetObjectById(id)) Then
                m_MyLastException = New Exception("Cannot found the right with id " & id)

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If

            If m_MyRightCollection.GetObjectById(id).IsDeleted Then
                m_MyLastException = New Exception("The right with id " & id & " was deleted")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If

            'Verify if the name of the right was change...
            If Not m_MyRightCollection.GetObjectById(id).Name = m_arrSheets(eExcelSheets.Rights).Label(RowIndex, eRightsCol.RightName) Then
                m_MyLastException = New Exception("The name of right " & id & " was change, the excel files seems old")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyRights()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If

            RowIndex += 1

            rightId = m_arrSheets(eExcelSheets.Rights).Label(RowIndex, eRightsCol.RightId)
        End While

        Return True
    End Function

    Private Function VerifyLanguages() As Boolean
        ' Same checks as VerifyRights, for the Languages sheet, except that ids need not be
        ' positive and existence is checked by scanning m_MyLanguageCollection. The name cell must
        ' equal the name the language factory returns for that id.
        Dim RowIndex As Integer = 1

        'Verify the header of the columns
        For col As eLanguagesCol = eLanguagesCol.FIRST To eLanguagesCol.LATEST
            If Not m_arrLanguageHeader(col) = m_arrSheets(eExcelSheets.Languages).Label(HEADER_ROW, col) Then
                m_MyLastException = New Exception("The name of columns in the Languages sheet don't match")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyLanguages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
        Next
        RowIndex += 1

        Dim languageId As String = m_arrSheets(eExcelSheets.Languages).Label(RowIndex, eLanguagesCol.LanguageId)
        While languageId <> ""
            'Verification of the type of Language id
            If isNumber(languageId) = False Then
                m_MyLastException = New Exception("Incorrect language id")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyLanguages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
            Dim id As Integer = 0
            Try
                id = CInt(languageId)
            Catch ex As Exception
                m_MyLastException = ex
                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyLanguages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End Try

            Dim exist As Boolean = False

            For Each language As SyvonixCommon.ILanguage In m_MyLanguageCollection
                If language.Id = id Then
                    exist = True
                    Exit For
                End If
            Next

            If Not exist Then
                m_MyLastException = New Exception("Cannot found the language with id " & id)

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyLanguages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If

            'Verification if the language name was change
            If Not (SyvonixCommon.LanguageFactory.GetLanguage(id)).Name = m_arrSheets(eExcelSheets.Languages).Label(RowIndex, eLanguagesCol.LanguageName) Then
                m_MyLastException = New Exception("The name of language" & id & " was change, the excel files seems old")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyLanguages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If

            RowIndex += 1

            languageId = m_arrSheets(eExcelSheets.Languages).Label(RowIndex, eLanguagesCol.LanguageId)
        End While

        Return True
    End Function

    Private Function VerifyPackages() As Boolean
        ' Checks the Packages header, then every row until the first empty one. Rows with an empty
        ' id cell are skipped; these are question rows and new packages. A filled id must be
        ' numeric and positive, must load to a package with a positive id, and that package must
        ' not be deleted. Both branches advance the row, so each row is visited once.
        Dim RowIndex As Integer = 1

        'Verify the header of the columns
        For col As ePackagesCol = ePackagesCol.FIRST To ePackagesCol.LATEST
            If Not m_arrPackagesHeader(col) = m_arrSheets(eExcelSheets.Packages).Label(HEADER_ROW, col) Then
                m_MyLastException = New Exception("The name of columns in the Packages sheet don't match")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyLanguages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
        Next
        RowIndex += 1

        Dim RowType As Integer = GetPackageRowType(RowIndex)
        Dim packageId As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageId)
        While RowType <> ePackageRowTypes.EmptyRow
            If packageId = "" Then
                'We only test the ID for packages. If the ID of package is empty, that enables the creation of new package
                RowIndex += 1
                RowType = GetPackageRowType(RowIndex)
                packageId = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageId)
            Else
                'Verification of the type of the package ID
                If isNumber(packageId) = False Then
                    m_MyLastException = New Exception("Incorrect package id")

                    Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Warnings)

                    Return False
                End If
                Dim id As Integer = 0
                Try
                    id = CInt(packageId)
                Catch ex As Exception
                    m_MyLastException = ex

                    Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Warnings)

                    Return False
                End Try
                If id <= 0 Then
                    m_MyLastException = New Exception("Incorrect package id")

                    Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Warnings)

                    Return False
                End If

                'We test if the package is still available
                Dim myPackage As New Package(id)

                ' A package whose loaded Id is zero or less is treated as not found.
                If myPackage.Id <= 0 Then
                    m_MyLastException = New Exception("Cannot found the package with id " & id)

                    Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Warnings)

                    Return False
                End If

                If myPackage.IsDeleted Then
                    m_MyLastException = New Exception("The package with id " & id & " was deleted")

                    Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackages()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                    err.TreatError(csLog.eType.Warnings)

                    Return False
                End If

                RowIndex += 1

                RowType = GetPackageRowType(RowIndex)
                packageId = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageId)
            End If
        End While

        Return True
    End Function

    'Verify if the structure of the Sheet "PackageAllocations" is valid
    Private Function VerifyPackageAllocations() As Boolean
        ' Checks the allocation headers, then walks rows while either name cell is filled. A row
        ' with only a package name, or only a group/user name, fails with its row number. The
        ' survey column is optional here; TreatPackageAllocation checks it later.
        Dim RowIndex As Integer = 1

        'Verfiy the header of the columns
        For col As ePackageAllocationsCol = ePackageAllocationsCol.FIRST To ePackageAllocationsCol.LATEST
            If Not m_arrPackageAllocationsHeader(col) = m_arrSheets(eExcelSheets.PackageAllocations).Label(HEADER_ROW, col) Then
                m_MyLastException = New Exception("The name of columns in the Package allocations sheet don't match")

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageAllocations()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
        Next
        RowIndex += 1

        'Row cells
        Dim packageName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.PackageName)
        Dim allocatedName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.AllocatedName)
        Dim surveyName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.SurveyName)
        While Not String.IsNullOrEmpty(packageName) Or Not String.IsNullOrEmpty(allocatedName)
            If String.IsNullOrEmpty(packageName) Then
                m_MyLastException = New Exception("The package name cannot be null or empty on row:" & RowIndex)

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageAllocations()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If
            If String.IsNullOrEmpty(allocatedName) Then
                m_MyLastException = New Exception("The group/user name cannot be null or empty on row:" & RowIndex)

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageAllocations()", "Try to import the users using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return False
            End If


            RowIndex += 1

            packageName = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.PackageName)
            allocatedName = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.AllocatedName)
        End While

        Return True
    End Function
#End Region

    'type 0 : Empty line
    'type 3 : Company row
    'type 2 : Group Row
    'type 1 : User row
    Private Function GetRowType(ByVal RowIndex As Integer) As Integer
        ' Names are tested in the order company, group, user, so a row holding more than one name
        ' is typed by the first one found; VerifyUserRow then rejects it as having too much
        ' information.
        If m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.CompanyName) <> "" Then
            Return Right.eLevel.VeryLowAdministrator
        ElseIf m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.GroupName) <> "" Then
            Return Right.eLevel.LowAdministrator
        ElseIf m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserName) <> "" Then
            Return Right.eLevel.PluginLevel
        Else
            Return 0
        End If
    End Function

    'type 0 : Empty line
    'type 1 : Package name row
    'type 3 : Question index row
    Private Function GetPackageRowType(ByVal RowIndex As Integer) As Integer
        'We consider that an empty line in package sheet means another package
        If m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.VariableShortcut) <> "" Then
            ' The shortcut column is tested before the name column, so a row holding both is a
            ' question row and VerifyPackageRow rejects its package name.
            Return ePackageRowTypes.QuestionRow
        ElseIf m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageName) <> "" Then
            Return ePackageRowTypes.PackageRow
        Else
            Return ePackageRowTypes.EmptyRow
        End If
    End Function

    ''' <summary>
    ''' Checks one Users row against its kind before it is saved. Id columns must be numeric or
    ''' empty. Company and group names must be filled exactly on their own row kind. User name,
    ''' email, login, right id and language id must all be filled on user rows and empty on others,
    ''' so email and login are required even for existing users, although TreatUser ignores them
    ''' there. Finally, the row's own id, if given, must refer to an existing entity that is not
    ''' deleted.
    ''' </summary>
    Private Function VerifyUserRow(ByVal RowIndex As Integer) As Boolean
        Dim RowType As Integer = GetRowType(RowIndex)

        ' An empty row is never valid; the import loops stop before reaching one anyway.
        If RowType = 0 Then Return False
        Dim cellContent As String

        'Verify the cells of the row
        For col As eUsersCol = eUsersCol.FIRST To eUsersCol.LATEST
            cellContent = m_arrSheets(eExcelSheets.Users).Label(RowIndex, col)
            Select Case col
                Case eUsersCol.CompanyId, eUsersCol.GroupId, eUsersCol.UserId, eUsersCol.FIRST
                    'Ids must be numbers or empty
                    If cellContent <> "" AndAlso Not isNumber(cellContent) Then
                        m_MyLastException = New Exception("Incorrect format of id")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                Case eUsersCol.CompanyName
                    'Name must be in company type row
                    If cellContent = "" And RowType = Right.eLevel.VeryLowAdministrator Then
                        m_MyLastException = New Exception("Missing information for the company")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    If cellContent <> "" And RowType <> Right.eLevel.VeryLowAdministrator Then
                        m_MyLastException = New Exception("Too many informations on the same line")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                Case eUsersCol.GroupName
                    If cellContent = "" And RowType = Right.eLevel.LowAdministrator Then
                        m_MyLastException = New Exception("Missing information for the group")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    If cellContent <> "" And RowType <> Right.eLevel.LowAdministrator Then
                        m_MyLastException = New Exception("Too many informations on the same line")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                Case eUsersCol.UserName, eUsersCol.UserEmail, eUsersCol.UserLogin, eUsersCol.RightId, eUsersCol.LanguageId
                    'Verfifcation with Empty content
                    If cellContent = "" And RowType = Right.eLevel.PluginLevel Then
                        m_MyLastException = New Exception("Missing information for the user")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If

                    'If content isn't empty with wrong line
                    If cellContent <> "" And RowType <> Right.eLevel.PluginLevel Then
                        m_MyLastException = New Exception("Too many informations on the same line")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If

                    ' The right id must be numeric and refer to a non-deleted right in
                    ' m_MyRightCollection. The language id is checked only for being numeric, and
                    ' TreatUser substitutes a default for an unknown language.
                    If col = eUsersCol.RightId And RowType = Right.eLevel.PluginLevel Then
                        If isNumber(cellContent) = False Then
                            m_MyLastException = New Exception("Incorrect format of id")

                            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                            err.TreatError(csLog.eType.Warnings)

                            Return False
                        End If
                        Dim id As Integer = CInt(cellContent)
                        If IsNothing(m_MyRightCollection.GetObjectById(id)) Then
                            m_MyLastException = New Exception("Invalid right id")

                            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                            err.TreatError(csLog.eType.Warnings)

                            Return False
                        End If
                        If m_MyRightCollection.GetObjectById(id).IsDeleted Then
                            m_MyLastException = New Exception("The right " & m_MyRightCollection.GetObjectById(id).Id & " was deleted")

                            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                            err.TreatError(csLog.eType.Warnings)

                            Return False
                        End If
                    End If

                    If col = eUsersCol.LanguageId And RowType = Right.eLevel.PluginLevel Then
                        If isNumber(cellContent) = False Then
                            m_MyLastException = New Exception("Incorrect format of id")

                            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                            err.TreatError(csLog.eType.Warnings)

                            Return False
                        End If
                    End If
            End Select
        Next

        Select Case RowType
            Case Right.eLevel.VeryLowAdministrator
                Dim companyId As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.CompanyId)
                If Not companyId = "" Then
                    ' Company and group ids are checked for existence directly in their tables
                    ' before being loaded, while user ids are checked against m_MyUserCollection.
                    If SyvonixDAL.DbObjectComposite.IsExist("AV_Companies", "CompanyId", CInt(companyId)) = False Then
                        m_MyLastException = New Exception("Incorrect id of company")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    Dim myCompany As Company = New Company(CInt(companyId))

                    If myCompany.IsDeleted Then
                        m_MyLastException = New Exception("The company " & myCompany.Name & " was deleted")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                End If
            Case Right.eLevel.LowAdministrator
                Dim groupId As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.GroupId)
                If Not groupId = "" Then
                    If SyvonixDAL.DbObjectComposite.IsExist("AV_Groups", "GroupId", CInt(groupId)) = False Then
                        m_MyLastException = New Exception("Incorrect id of group")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    Dim myGroup As Group = New Group(CInt(groupId))

                    If myGroup.IsDeleted Then
                        m_MyLastException = New Exception("The group " & myGroup.Name & " was deleted")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                End If
            Case Right.eLevel.PluginLevel
                Dim userId As String = m_arrSheets(eExcelSheets.Users).Label(RowIndex, eUsersCol.UserId)

                If Not userId = "" Then
                    If IsNothing(m_MyUserCollection.GetObjectById(CInt(userId))) Then
                        m_MyLastException = New Exception("Incorrect id of user")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    'Only test if right and language is authorized could not be good or not
                    'No test on the password
                    If (m_MyUserCollection.GetObjectById(CInt(userId)).IsDeleted) Then
                        m_MyLastException = New Exception("The user " & m_MyUserCollection.GetObjectById(CInt(userId)).Name & " was deleted")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyUserRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Checks one Packages row before ImportPackages acts on it. The id column must be numeric or
    ''' empty. Package and survey names must be filled on package rows and empty on others. The
    ''' shortcut must be filled on question rows and empty on others. Entry codes are optional but
    ''' allowed only on question rows. A package row with an id must refer to an existing,
    ''' non-deleted package.
    ''' </summary>
    Private Function VerifyPackageRow(ByVal RowIndex As Integer) As Boolean
        Dim RowType As Integer = GetPackageRowType(RowIndex)

        If RowType = ePackageRowTypes.EmptyRow Then Return False

        Dim cellContent As String

        'Verify the cells of the row
        For col As ePackagesCol = ePackagesCol.FIRST To ePackagesCol.LATEST
            cellContent = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, col)
            Select Case col
                Case ePackagesCol.FIRST
                    'ID of package must be a number or empty
                    If cellContent <> "" AndAlso Not isNumber(cellContent) Then
                        m_MyLastException = New Exception("Incorrect format of id (PackageId)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                Case ePackagesCol.PackageName
                    'Verification with Empty content
                    If cellContent = "" And RowType = ePackageRowTypes.PackageRow Then
                        m_MyLastException = New Exception("Missing information for the package (PackageName)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If

                    'If content isn't empty with wrong line
                    If cellContent <> "" And RowType <> ePackageRowTypes.PackageRow Then
                        m_MyLastException = New Exception("Too many informations on the same line (PackageName)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                Case ePackagesCol.SurveyName
                    If cellContent = "" And RowType = ePackageRowTypes.PackageRow Then
                        m_MyLastException = New Exception("Missing information for the package (SurveyName)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    'If content isn't empty with wrong line
                    If cellContent <> "" And RowType <> ePackageRowTypes.PackageRow Then
                        m_MyLastException = New Exception("Too many informations on the same line (SurveyName)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If

                Case ePackagesCol.VariableShortcut
                    If cellContent = "" And RowType = ePackageRowTypes.QuestionRow Then
                        m_MyLastException = New Exception("Missing information for the question (VariableShortcut)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If

                    'If content isn't empty with wrong line
                    If cellContent <> "" And RowType <> ePackageRowTypes.QuestionRow Then
                        m_MyLastException = New Exception("Too many informations on the same line (VeriableShortcut)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                Case ePackagesCol.ResponseEntryCodes
                    'If content isn't empty with wrong line
                    If cellContent <> "" And RowType <> ePackageRowTypes.QuestionRow Then
                        m_MyLastException = New Exception("Too many informations on the same line (ResponseEntryCodes)")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
            End Select
        Next

        Select Case RowType
            Case ePackageRowTypes.PackageRow
                Dim packageId As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageId)
                If Not packageId = "" Then
                    If SyvonixDAL.DbObjectComposite.IsExist("AV_Packages", "PackageId", CInt(packageId)) = False Then
                        m_MyLastException = New Exception("Incorrect id of the package")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                    Dim myPackage As New Package(CInt(packageId))

                    If myPackage.IsDeleted Then
                        m_MyLastException = New Exception("The package " & myPackage.Name & " was deleted")

                        Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.VerifyPackageRow()", "Try to import the users using the Excel file", "", csError.eCustomError.e_No_Error)
                        err.TreatError(csLog.eType.Warnings)

                        Return False
                    End If
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Turns one package row into a Package object. The survey is found by the name in column C and
    ''' opened in the application context, and its full question list is stored in
    ''' m_MyQuestionCollection, where FindQuestion resolves the following question rows. A blank id
    ''' creates a new package and a filled id loads the stored one; either way the survey and name
    ''' come from the sheet. Returns Nothing on a missing survey or a load error.
    ''' </summary>
    Private Function GetOrCreatePackage(ByVal RowIndex As Integer) As Package
        Dim id As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageId)
        Dim myPackage As Package = Nothing
        Dim packageId As Integer = 0
        Dim name As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.PackageName)
        Dim surveyName As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.SurveyName)
        ' A survey name that finds no survey fails this row and stops ImportPackages.
        Dim oneSurvey As ISurvey = SyvonixSurvey.SurveyFactory.GetSurveyByName(surveyName)

        If oneSurvey Is Nothing Then
            m_MyLastException = New Exception("Cannot found the survey with name " & surveyName)

            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.GetOrCreatePackage()", "Try to import the package using Excel files", "", csError.eCustomError.e_No_Error)
            err.TreatError(csLog.eType.Warnings)
            Return Nothing
        End If

        'Init global variables
        Dim surveyId As Integer = CType(oneSurvey, SyvonixDAL.IDbObject).Id
        ' Opening the survey makes it the application context's current survey for the rest of the
        ' import; its question list is read in the survey's default language.
        SyvonixCommon.AppContext.OpenSurvey(surveyId)
        m_MyQuestionCollection = SyvonixSurvey.QuestionFactory.GetEntireQuestionsList(surveyId, oneSurvey.DefaultLanguageId)

        'Instantiate the Package with an existing ID or creating it
        If id = "" Then
            myPackage = New Package()
        Else
            packageId = CInt(id)
            myPackage = New Package(packageId)
            If Not myPackage.LastException Is Nothing Then
                m_MyLastException = myPackage.LastException
                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.GetOrCreatePackage()", "Try to import the package using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)

                Return Nothing
            End If
        End If

        If Not IsNothing(myPackage) Then
            myPackage.SurveyId = surveyId
            myPackage.Name = name
            ' Clearing the removed items makes the question rows that follow replace the package's
            ' stored list entirely; a package row with no question rows is saved with no removed
            ' items.
            myPackage.RemovedItems.Clear()
            m_MyPackageCollection.Add(myPackage)
        End If

        Return myPackage
    End Function

    ''' <summary>
    ''' Adds one removed item to the package from a question row. The shortcut is resolved to a
    ''' question of the current survey and its responses are refreshed. Entry codes listed in column
    ''' E are kept only if the question has a response with that exact code, in the question's
    ''' response order. The key is the question key, "#", then the kept codes joined by ";". For
    ''' example, codes "3;1;9" on a question with responses 1, 2 and 3 and key Q give "Q#1;3".
    ''' </summary>
    Private Function RegisterRemovedItem(ByVal RowIndex As Integer, ByVal targetPackage As Package) As Boolean
        Dim shortcut As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.VariableShortcut)
        Dim entry_codes As String = m_arrSheets(eExcelSheets.Packages).Label(RowIndex, ePackagesCol.ResponseEntryCodes)


        Dim question As SyvonixSurvey.IQuestion = FindQuestion(shortcut)

        If question Is Nothing Then
            m_MyLastException = New Exception(String.Format("Not found question with shortcut: '{0}'.", shortcut))

            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.RegisterRemovedItem()", "Try to import the packages using Excel files", "", csError.eCustomError.e_No_Error)
            err.TreatError(csLog.eType.Warnings)
            Return False
        End If

        question.Refresh()

        ' When the question has no responses, no codes are kept; an empty cell or no matching code
        ' also leaves the key ending in "#".
        Dim responsesOnFile As IList(Of SyvonixSurvey.IResponse) = If(question.Responses Is Nothing, Nothing, question.Responses.GetResponsesToList())
        Dim responsesToKeep As IList(Of String) = New List(Of String)

        If entry_codes <> "" And entry_codes IsNot Nothing Then
            responsesToKeep = entry_codes.Split(";"c)
        End If

        Dim semicolon_separated_entry_codes As String = Nothing

        If responsesOnFile IsNot Nothing And responsesToKeep.Count > 0 Then
            For idx As Integer = 0 To responsesOnFile.Count - 1
                ' Codes are compared as text without trimming, so "1; 3" keeps 1 but not " 3".
                If responsesToKeep.Contains(responsesOnFile(idx).EntryCode) Then
                    If semicolon_separated_entry_codes Is Nothing Then
                        semicolon_separated_entry_codes = responsesOnFile(idx).EntryCode
                    Else
                        semicolon_separated_entry_codes &= ";" & responsesOnFile(idx).EntryCode
                    End If
                End If
            Next
        End If

        Dim key As String = question.Key & "#" & semicolon_separated_entry_codes

        targetPackage.RemovedItems.Add(key)

        Return True
    End Function

    ''' <summary>
    ''' Returns the first question in m_MyQuestionCollection whose shortcut equals the given one
    ''' with leading and trailing spaces removed, or Nothing for an empty shortcut or no match.
    ''' m_MyQuestionCollection must already hold the current survey's questions, which
    ''' GetOrCreatePackage ensures.
    ''' </summary>
    Private Function FindQuestion(ByVal shortcut As String) As SyvonixSurvey.IQuestion
        If String.IsNullOrEmpty(shortcut) Then
            Return Nothing
        End If

        'Search the shortcut and return the key
        Dim question As SyvonixSurvey.IQuestion = Nothing

        For Each q As SyvonixSurvey.IQuestion In m_MyQuestionCollection
            If q.Shortcut = shortcut.TrimEnd().TrimStart() Then
                question = q
                Exit For
            End If
        Next

        Return question
    End Function

    ''' <summary>
    ''' Applies one allocation row. The package is found by name, and a given survey name must name
    ''' the package's survey. The group/user name is looked up as a user first and only then as a
    ''' group, so a user and a group with the same name resolve to the user. A user allocation uses
    ''' the user's group id and user id; a group allocation uses the group id and user id 0. The
    ''' allocation for that group, user and survey is then pointed at the package and saved.
    ''' </summary>
    Private Function TreatPackageAllocation(ByVal RowIndex As Integer) As Boolean
        Dim packageName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.PackageName)
        Dim surveyName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.SurveyName)
        Dim allocatedName As String = m_arrSheets(eExcelSheets.PackageAllocations).Label(RowIndex, ePackageAllocationsCol.AllocatedName)

        'declaration of the package
        Dim myPackage As Package = PackageFactory.GetPackageByName(packageName)
        If myPackage Is Nothing Then
            m_MyLastException = New Exception("Cannot found the package with name " & packageName)

            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.TreatPackageAllocation()", "Try to import the package allocations using Excel files", "", csError.eCustomError.e_No_Error)
            err.TreatError(csLog.eType.Warnings)
            Return False
        End If

        If Not String.IsNullOrEmpty(surveyName) Then
            Dim survey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurveyByName(surveyName)
            If survey Is Nothing Then
                m_MyLastException = New Exception("Cannot found the survey with name " & surveyName)

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.TreatPackageAllocation()", "Try to import the package allocations using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)
                Return False
            End If
            ' The survey name only confirms the package's survey; a mismatch fails the row, and
            ' otherwise the package found by name is used.
            If CType(survey, SyvonixDAL.IDbObject).Id <> myPackage.SurveyId Then
                m_MyLastException = New Exception("The package survey is not the same as the found survey. Found: " & surveyName & ", expected " & CType(survey, SyvonixDAL.IDbObject).Name)

                Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.TreatPackageAllocation()", "Try to import the package allocations using Excel files", "", csError.eCustomError.e_No_Error)
                err.TreatError(csLog.eType.Warnings)
                Return False
            End If
        End If

        Dim myGroup As Group = Nothing
        Dim myUser As User = SyvonixUsers.UserFactory.GetUserByName(allocatedName)
        If myUser Is Nothing Then
            myGroup = SyvonixUsers.GroupFactory.GetGroupByName(allocatedName)
        End If


        If myGroup Is Nothing And myUser Is Nothing Then
            m_MyLastException = New Exception("Cannot found the user or the group with name " & allocatedName)

            Dim err As New csError(m_MyLastException, "BrisaTec.csCompanyImportExport.TreatPackageAllocation()", "Try to import the package allocations using Excel files", "", csError.eCustomError.e_No_Error)
            err.TreatError(csLog.eType.Warnings)
            Return False
        End If

        Dim groupId As Integer = 0
        Dim userId As Integer = 0
        If myGroup Is Nothing Then
            groupId = myUser.GroupId
        Else
            groupId = myGroup.Id
        End If
        If myUser IsNot Nothing Then
            userId = myUser.Id
        End If

        'As a PackageAllocation cannot exist without package, we don't need to create them in this method
        Dim allocation As PackageAllocation = New PackageAllocation(groupId, userId, 0, myPackage.SurveyId)
        ' When the constructed allocation is empty, it gets its group and user ids explicitly
        ' before being saved.
        If allocation.IsEmpty() Then
            allocation.GroupId = groupId
            allocation.UserId = userId
        End If

        ' An allocation that already points at this package returns True without a save; otherwise
        ' the result of Save becomes the row result.
        If myPackage.Id = allocation.PackageId Then
            Return True
        Else
            allocation.PackageId = myPackage.Id
            allocation.SurveyId = myPackage.SurveyId

            Return allocation.Save()
        End If
    End Function

    ''' <summary>
    ''' The last error recorded by any step. Nothing in this class clears it, so after a successful
    ''' call it may still hold an earlier error; read it only after a False result.
    ''' </summary>
    Public ReadOnly Property LastException As Exception
        Get
            Return m_MyLastException
        End Get
    End Property

#Region "Session activation"
    ''' <summary>
    ''' Starts session activity
    ''' </summary>
    ''' <returns>A cancellation token source to cancel the sesion activity task</returns>
    Private Function StartSessionActivity() As System.Threading.CancellationTokenSource
        ' Starts a background task that reports session activity every 150 ms until the returned
        ' source is cancelled. Export and Import call this first and StopSessionActivity in their
        ' Finally blocks. Passing the token to StartNew means the task does not run at all if
        ' cancellation comes before it starts.
        Dim cancellationTokenSource As New System.Threading.CancellationTokenSource
        Dim token As System.Threading.CancellationToken = cancellationTokenSource.Token
        System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                         ' The session client and session id are fetched
                                                         ' once, inside the task, before the loop starts.
                                                         Dim exch As SyvonixExchange.ISessionCom = SyvonixExchange.SessionComFactory.GetClientSession()
                                                         Dim sessionId As String = SyvonixCommon.AppContext.GetSessionId()
                                                         While Not token.IsCancellationRequested
                                                             exch.SetActivity(sessionId)
                                                             System.Threading.Thread.Sleep(150)
                                                         End While
                                                         ' The loop ends only after cancellation, so this
                                                         ' always throws OperationCanceledException, which
                                                         ' ends the task in the cancelled state; nothing
                                                         ' waits on the task.
                                                         token.ThrowIfCancellationRequested()
                                                     End Sub,
                                                     token)
        Return cancellationTokenSource
    End Function

    ''' <summary>
    ''' Stops session activity
    ''' </summary>
    ''' <param name="cancellationTokenSource">The cancellation token source that cancel the session activity task</param>
    Private Sub StopSessionActivity(ByVal cancellationTokenSource As System.Threading.CancellationTokenSource)
        cancellationTokenSource.Cancel()
        ' The 300 ms pause equals two of the loop's 150 ms sleeps, giving the loop time to see the
        ' cancellation before the source is disposed.
        System.Threading.Thread.Sleep(300)
        cancellationTokenSource.Dispose()
    End Sub
#End Region

End Class
