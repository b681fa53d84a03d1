Imports SyvonixUsers

''' <summary>The users workbook (csCompanyImportExport) as ExportCenter and ImportUser run it, through the xlsgen stand-in.</summary>
Public Class WorkbookTests

    ''' <summary>
    ''' Initialised once, before any test reads Folder, so the sample survey is copied and the
    ''' survey directory setting points at the test database folder before the first export.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Prepare()

    ''' <summary>The seeded sample survey (its package hides question 5) reads stubs/SurveyData/Sample.qes.</summary>
    Private Shared Function Prepare() As String
        ' Walks up from the test binaries folder until it reaches the folder holding BrisaTec.sln,
        ' so the stubs folder is found relative to the solution whatever the build output path.
        Dim root As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(root.FullName, "BrisaTec.sln"))
            root = root.Parent
        End While
        ' Overwrite is True, so every run starts from the same seeded survey file.
        File.Copy(Path.Combine(root.FullName, "stubs", "SurveyData", "Sample.qes"), TestDatabase.Folder & "Sample.qes", True)
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.SurveyDirectory) = TestDatabase.Folder
        Return TestDatabase.Folder
    End Function

    ''' <summary>An exported workbook whose Users sheet holds the administrators' company, group and administrator as named.</summary>
    Private Shared Function Exported(ByVal userName As String) As String
        ' A fresh name for each call keeps the workbooks of different tests apart in the shared
        ' folder.
        Dim path As String = Folder & Guid.NewGuid().ToString("N") & ".xls"
        Assert.True(New BrisaTec.csCompanyImportExport(path).Export())
        ' Export also leaves a zip beside the workbook, with the same name but the .zip extension.
        Assert.True(File.Exists(path.Replace(".xls", ".zip")))
        Dim book As xlsgen.IXlsWorkbook = New xlsgen.CoXlsEngineClass().Open(path, path)
        ' Sheet index 2 is the Users sheet. Row 2 holds company 1, row 3 group 1 and row 4 user 1,
        ' and each level's id and name sit two columns to the right of its parent's.
        Dim users As xlsgen.IXlsWorksheet = book.WorksheetByIndex(2)
        users.Number(2, 1) = 1
        users.Label(2, 2) = "Administration"
        users.Number(3, 3) = 1
        users.Label(3, 4) = "Administrators"
        users.Number(4, 5) = 1
        users.Label(4, 6) = userName
        users.Label(4, 7) = "admin@localhost"
        users.Label(4, 8) = "admin"
        users.Number(4, 10) = 1
        users.Number(4, 11) = 2057
        ' The workbook is closed before its path is returned, so the caller can open the same file
        ' again.
        book.Close()
        Return path
    End Function

    ''' <summary>Edits an exported workbook and checks that its import is refused with that message.</summary>
    Private Shared Sub AssertRefused(ByVal edit As Action(Of xlsgen.IXlsWorkbook), ByVal message As String)
        ' Starting from a valid export means only the edit can make the import fail.
        Dim path As String = Exported("Administrator")
        Dim book As xlsgen.IXlsWorkbook = New xlsgen.CoXlsEngineClass().Open(path, path)
        edit(book)
        book.Close()
        Dim import As New BrisaTec.csCompanyImportExport(path)
        ' Import reports failure by returning False and keeping the exception in LastException,
        ' whose message must match exactly.
        Assert.False(import.Import())
        Assert.Equal(message, import.LastException.Message)
    End Sub

    <Fact>
    Public Sub ExportedWorkbookWithARenamedUserIsImportedBack()
        Dim path As String = Exported("Chief administrator")
        Dim book As xlsgen.IXlsWorkbook = New xlsgen.CoXlsEngineClass().Open(path, path)
        ' Six sheets are expected, and sheet 1 holds the format version "1.3" at row 3, column 2;
        ' the import checks this value (see the version test).
        Assert.Equal(6, book.WorksheetCount)
        Assert.Equal("1.3", book.WorksheetByIndex(1).Label(3, 2))
        Dim import As New BrisaTec.csCompanyImportExport(path)
        ' The failure message is passed as the assertion text, so a refused import shows why it
        ' was refused.
        Assert.True(import.Import(), import.LastException?.Message)
        Assert.Equal("Chief administrator", New User(1).Name)
        ' Importing a fresh export named "Administrator" puts user 1's name back for the other
        ' tests that share the database.
        Assert.True(New BrisaTec.csCompanyImportExport(Exported("Administrator")).Import())
    End Sub

    <Fact>
    Public Sub WorkbookOfAnotherVersionOrWithABadRightIdIsRefused()
        ' Each edit alone makes the import fail: version "1.2" on sheet 1, or a non-numeric right
        ' id on sheet 3.
        AssertRefused(Sub(book) book.WorksheetByIndex(1).Label(3, 2) = "1.2", "The information of version is incorrect")
        AssertRefused(Sub(book) book.WorksheetByIndex(3).Label(2, 1) = "x", "Incorrect right id")
    End Sub

    <Fact>
    Public Sub UserRowOutsideAGroupIsRefused()
        AssertRefused(Sub(book)
                          ' Blanks the group on row 3 and fills that row's user columns 6 to 11,
                          ' so a user row comes straight after the company row with no group
                          ' between them.
                          book.WorksheetByIndex(2).Label(3, 4) = ""
                          book.WorksheetByIndex(2).Label(3, 3) = ""
                          For Each cell As String() In {({"6", "Someone"}), ({"7", "someone@localhost"}), ({"8", "someone"}), ({"10", "1"}), ({"11", "2057"})}
                              book.WorksheetByIndex(2).Label(3, CInt(cell(0))) = cell(1)
                          Next
                      End Sub, "The user is not into company or group")
    End Sub

    <Fact>
    Public Sub ImportedRightAloneChangesTheUsersRight()
        Dim path As String = Exported("Administrator")
        Dim book As xlsgen.IXlsWorkbook = New xlsgen.CoXlsEngineClass().Open(path, path)
        Dim users As xlsgen.IXlsWorksheet = book.WorksheetByIndex(2)
        ' Adds company 2 on row 5, group 2 on row 6 and user 2 "Analyst" on row 7, laid out like
        ' rows 2 to 4; every value is written as a label.
        For Each cell As String() In {({"5", "1", "2"}), ({"5", "2", "Client company"}), ({"6", "3", "2"}), ({"6", "4", "Analysts"}), ({"7", "5", "2"}), ({"7", "6", "Analyst"}),
                                      ({"7", "7", "analyst@localhost"}), ({"7", "8", "analyst"}), ({"7", "10", "1"}), ({"7", "11", "2057"})}
            users.Label(CInt(cell(0)), CInt(cell(1))) = cell(2)
        Next
        book.Close()
        Dim import As New BrisaTec.csCompanyImportExport(path)
        Assert.True(import.Import(), import.LastException?.Message)
        ' User 2's imported right id is 1, the value put in column 10 of row 7.
        Assert.Equal(1, New User(2).RightId)
        ' Saving right id 2 afterwards must succeed, and it leaves user 2 with right 2 in the
        ' shared database.
        Dim user As New User(2) With {.RightId = 2}
        Assert.True(user.Save())
    End Sub

    <Fact>
    Public Sub AllocationOfAnUnknownPackageOrAQuestionRowBeforeAnyPackageIsRefused()
        AssertRefused(Sub(book)
                          ' Sheet 6 names the package in column 1, and an unknown name is refused
                          ' with a message that quotes it.
                          book.WorksheetByIndex(6).Label(2, 1) = "No such package"
                          book.WorksheetByIndex(6).Label(2, 3) = "Analyst"
                      End Sub, "Cannot found the package with name No such package")
        AssertRefused(Sub(book)
                          ' Blanking columns 1 to 3 of row 2 on sheet 5 and leaving only a comment
                          ' makes the first row a question row with no package before it.
                          For Each cell As String() In {({"1", ""}), ({"2", ""}), ({"3", ""}), ({"4", "comment"})}
                              book.WorksheetByIndex(5).Label(2, CInt(cell(0))) = cell(1)
                          Next
                      End Sub, "Cannot obtain the key of the question for row 2.")
    End Sub

End Class
