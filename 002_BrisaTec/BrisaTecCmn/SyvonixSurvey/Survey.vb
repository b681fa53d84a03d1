Imports SyvonixCommon
Imports SyvonixSurvey.Data

Namespace SyvonixSurvey

    ''' <summary>A survey of AV_Surveys. Its structure and interviews come from its data file, read once and
    ''' kept for every instance until reloaded.</summary>
    Friend Class Survey
        Implements ISurvey, SyvonixDAL.IDbObject

        ''' <summary>
        ''' The cache is shared by all instances, keyed by survey id, and guarded by locking _data.
        ''' _states also tells Data() whether a load was already attempted.
        ''' </summary>
        Private Shared ReadOnly _data As New Dictionary(Of Integer, SurveyDataFile)
        Private Shared ReadOnly _states As New Dictionary(Of Integer, eSurveyGlobalState)
        Private _id As Integer
        Private _isDeleted As Boolean
        Private _lastException As Exception
        ''' <summary>
        ''' This holds the path and type of the main data file; Save writes both, and LoadData reads
        ''' the path.
        ''' </summary>
        Private ReadOnly _dataSource As New SurveyDataSource()

        Public Property Name As String = "" Implements ISurvey.Name, SyvonixDAL.IDbObject.Name
        Public ReadOnly Property DeletionDate As Double Implements SyvonixDAL.IDbObject.DeletionDate
        Public Property Description As String = "" Implements ISurvey.Description
        Public Property CaptionInTree As eCaptionType Implements ISurvey.CaptionInTree
        Public Property CaptionInProfile As eCaptionType Implements ISurvey.CaptionInProfile
        Public Property IsShowDK As Boolean = True Implements ISurvey.IsShowDK
        Public Property IsShowNA As Boolean = True Implements ISurvey.IsShowNA
        Public Property SelectDKByDefault As Boolean Implements ISurvey.SelectDKByDefault
        Public Property SelectNAByDefault As Boolean Implements ISurvey.SelectNAByDefault
        Public Property ShowCompletedOnly As Boolean Implements ISurvey.ShowCompletedOnly
        Public Property UseInvertData As Boolean Implements ISurvey.UseInvertData
        Public Property DefaultLanguageId As Integer = eLanguageId.eng_uk Implements ISurvey.DefaultLanguageId
        Public Property ServerId As Integer Implements ISurvey.ServerId
        Public Property CCAServerId As Integer Implements ISurvey.CCAServerId
        Public Property CCASurveyId As Integer Implements ISurvey.CCASurveyId
        Public Property DataStorageType As eDataStorageType Implements ISurvey.DataStorageType

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal row As DataRow)
            _id = ToInt(row("SurveyId"))
            Name = row("Name") & ""
            Description = row("Description") & ""
            CaptionInTree = CType(ToInt(row("CaptionInTree")), eCaptionType)
            CaptionInProfile = CType(ToInt(row("CaptionInProfile")), eCaptionType)
            IsShowDK = ToInt(row("IsShowDK")) <> 0
            IsShowNA = ToInt(row("IsShowNA")) <> 0
            SelectDKByDefault = ToInt(row("SelectDKByDefault")) <> 0
            SelectNAByDefault = ToInt(row("SelectNAByDefault")) <> 0
            ShowCompletedOnly = ToInt(row("ShowCompletedOnly")) <> 0
            UseInvertData = ToInt(row("UseInvertData")) <> 0
            DefaultLanguageId = ToInt(row("DefaultLanguageId"))
            ServerId = ToInt(row("ServerId"))
            CCAServerId = ToInt(row("CCAServerId"))
            CCASurveyId = ToInt(row("CCASurveyId"))
            DataStorageType = CType(ToInt(row("DataStorageType")), eDataStorageType)
            _dataSource.Path = row("DataSource") & ""
            _dataSource.Type = CType(ToInt(row("DataSourceType")), eDataSourceType)
            _isDeleted = ToInt(row("isDeleted")) <> 0
        End Sub

        Public ReadOnly Property Id As Integer Implements ISurvey.Id, SyvonixDAL.IDbObject.Id
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property DataSource As ISurveyDataSource Implements ISurvey.DataSource
            Get
                Return _dataSource
            End Get
        End Property

        Public ReadOnly Property LastException As Exception Implements ISurvey.LastException
            Get
                Return _lastException
            End Get
        End Property

        ''' <summary>The data file's content, read when first needed; Nothing when it cannot be read.</summary>
        Friend Function Data() As SurveyDataFile
            ' The lock is re-entrant on the same thread, so the nested lock inside LoadData does
            ' not block.
            SyncLock _data
                ' A load happens only when neither content nor state exists. After a failed load,
                ' Data() returns Nothing without retrying until Reload or ReloadData is called.
                If Not _data.ContainsKey(_id) AndAlso Not _states.ContainsKey(_id) Then LoadData()
                Return If(_data.ContainsKey(_id), _data(_id), Nothing)
            End SyncLock
        End Function

        Private Function LoadData() As Boolean
            SyncLock _data
                ' Removing the entry first means a failed reload leaves no stale content behind,
                ' so Data() then returns Nothing.
                _data.Remove(_id)
                Try
                    ' If the load throws, the exception goes to LastException and the state
                    ' becomes eLoadingInError.
                    _data(_id) = SurveyDataFile.Load(FullPath(_dataSource.Path))
                    _states(_id) = eSurveyGlobalState.eLoaded
                    Return True
                Catch ex As Exception
                    _lastException = ex
                    _states(_id) = eSurveyGlobalState.eLoadingInError
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>In the recycle bin.</summary>
        Public ReadOnly Property IsDeleted As Boolean Implements ISurvey.IsDeleted
            Get
                Return _isDeleted
            End Get
        End Property

        Public ReadOnly Property IsHierarchyFile As Boolean Implements ISurvey.IsHierarchyFile
            Get
                ' Reading this property can trigger the first load of the data file.
                Return Data() IsNot Nothing AndAlso Data().IsHierarchy
            End Get
        End Property

        ''' <summary>The languages of the data file; those in AV_Survey_RemovedLanguages are not visible.</summary>
        Public ReadOnly Property Languages As ISurveyLanguageCollection Implements ISurvey.Languages
            Get
                Dim removed As New List(Of Integer)
                ' The removed languages are queried from the database on every access to the
                ' property.
                For Each row As DataRow In Rows("SELECT LanguageId FROM AV_Survey_RemovedLanguages WHERE SurveyId=?", _id)
                    removed.Add(ToInt(row(0)))
                Next
                Dim list As New SurveyLanguageCollection()
                If Data() IsNot Nothing Then
                    ' Only languages found in the data file appear, so an unreadable file gives an
                    ' empty list.
                    list.AddRange(Data().Languages.Select(Function(l) New SurveyLanguage With {.Id = l.Id, .Name = l.Name, .Visible = Not removed.Contains(l.Id)}))
                End If
                Return list
            End Get
        End Property

        Public ReadOnly Property Questions As IQuestionCollection Implements ISurvey.Questions
            Get
                ' A new collection is built on every read, and it receives Nothing when the data
                ' file cannot be read.
                Return New QuestionCollection(Data())
            End Get
        End Property

        Public Function GetSurveyState() As ISurveyState Implements ISurvey.GetSurveyState
            Dim state As eSurveyGlobalState = eSurveyGlobalState.eNotLoaded
            SyncLock _data
                _states.TryGetValue(_id, state)
            End SyncLock
            ' A deleted survey reports eToBeDeleted whatever its load state is.
            Return New SurveyState With {.State = If(_isDeleted, eSurveyGlobalState.eToBeDeleted, state)}
        End Function

        ''' <summary>Inserts the survey (its data file must exist) or updates it.</summary>
        Public Function Save() As Boolean Implements ISurvey.Save, SyvonixDAL.IDbObject.Save
            ' The order of values must match COLUMNS one to one, because both the INSERT and the
            ' UPDATE bind parameters by position.
            Dim values As Object() = {Name, Description, ServerId, _dataSource.Path, _dataSource.Type, DefaultLanguageId, CaptionInTree, CaptionInProfile,
                IsShowDK, IsShowNA, SelectDKByDefault, SelectNAByDefault, ShowCompletedOnly, UseInvertData, CCAServerId, CCASurveyId, DataStorageType}
            Const COLUMNS As String = "Name,Description,ServerId,DataSource,DataSourceType,DefaultLanguageId,CaptionInTree,CaptionInProfile,IsShowDK,IsShowNA,SelectDKByDefault,SelectNAByDefault,ShowCompletedOnly,UseInvertData,CCAServerId,CCASurveyId,DataStorageType"
            Try
                If _id = 0 Then
                    ' Only new surveys are checked against the license and for an existing data
                    ' file; updates skip both checks.
                    If LicenseFactory.GetLicense().MaxSurveys <= SurveyFactory.GetSurveyCount() Then Throw New InvalidOperationException(AppContext.GetTranslation()("err-99011"))
                    If Not IO.File.Exists(FullPath(_dataSource.Path)) Then Throw New IO.FileNotFoundException("Survey data file not found: " & _dataSource.Path)
                    ' One "?" is generated per value, and the value returned by Insert becomes the
                    ' new id.
                    _id = Insert("INSERT INTO AV_Surveys (" & COLUMNS & ") VALUES (" & String.Join(",", values.Select(Function(v) "?")) & ")", values)
                Else
                    ' Replace turns "Name,Description,…" into
                    ' "Name=?,Description=?,…,DataStorageType=?", and _id is appended as the last
                    ' parameter for the WHERE clause.
                    Run("UPDATE AV_Surveys SET " & COLUMNS.Replace(",", "=?,") & "=? WHERE SurveyId=?", values.Concat({_id}).ToArray())
                End If
                Return True
            Catch ex As Exception
                ' On any failure the exception is kept in LastException and the caller gets False.
                _lastException = ex
                Return False
            End Try
        End Function

        ''' <summary>Sends the survey to the recycle bin.</summary>
        Public Function Delete() As Boolean Implements ISurvey.Delete, SyvonixDAL.IDbObject.Delete
            Try
                ' The row is kept: only the flag and the deletion time, as an OLE Automation date,
                ' are set.
                Run("UPDATE AV_Surveys SET isDeleted=1, DeletionDate=? WHERE SurveyId=?", Date.Now.ToOADate(), _id)
                _isDeleted = True
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        ''' <summary>Reads the stored options and the data file again.</summary>
        Public Function Reload() As Boolean Implements ISurvey.Reload
            Dim found As DataRowCollection = Rows("SELECT * FROM AV_Surveys WHERE SurveyId=?", _id)
            If found.Count = 0 Then
                _lastException = New ArgumentException("Survey " & _id & " not found")
                Return False
            End If
            ' A fresh instance is built from the stored row, and its values are copied into this
            ' one.
            Dim stored As New Survey(found(0))
            ' Every writable public property is copied by reflection, so any new settable property
            ' is reloaded without further code; read-only ones such as DeletionDate are not
            ' copied.
            For Each p As Reflection.PropertyInfo In GetType(Survey).GetProperties().Where(Function(x) x.CanWrite)
                p.SetValue(Me, p.GetValue(stored))
            Next
            ' The data source and the deleted flag are not writable properties, so they are copied
            ' by hand.
            _dataSource.Path = stored._dataSource.Path
            _dataSource.Type = stored._dataSource.Type
            _isDeleted = stored._isDeleted
            ' The return value comes from the data-file reload; the options have already been
            ' replaced even if that reload fails.
            Return LoadData()
        End Function

        Public Function ReloadData() As Boolean Implements ISurvey.ReloadData
            Return LoadData()
        End Function

        ''' <summary>A new survey takes the path as its data file; a saved one adds it as a category.</summary>
        Public Function AddDataSource(ByVal path As String, ByVal type As eDataSourceType) As Boolean Implements ISurvey.AddDataSource
            ' An unsaved survey only records the path and type. The file's existence is checked
            ' later, when Save inserts the survey.
            If _id = 0 Then
                _dataSource.Path = path
                _dataSource.Type = type
                Return True
            End If
            Try
                If Not IO.File.Exists(FullPath(path)) Then Throw New IO.FileNotFoundException("File not found: " & path)
                ' SortOrder is set to the current number of categories, which places the new one
                ' after the existing ones.
                Run("INSERT INTO AV_Survey_DataSources (SurveyId,Path,Type,SortOrder) VALUES (?,?,?,?)", _id, path, type, SurveyFactory.GetSurveyDataSources(_id).Count)
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        Public Function RemoveDataSource(ByVal id As Integer) As Boolean Implements ISurvey.RemoveDataSource
            Try
                ' Checking the survey id first makes sure the category belongs to this survey; the
                ' delete itself then filters by category id alone.
                If Rows("SELECT 1 FROM AV_Survey_DataSources WHERE DataSourceId=? AND SurveyId=?", id, _id).Count = 0 Then Throw New ArgumentException("Category " & id & " not found")
                Run("DELETE FROM AV_Survey_DataSources WHERE DataSourceId=?", id)
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        ''' <summary>Orders the categories as the ids given ("3;1;2").</summary>
        Public Function SetDataSourcesOrder(ByVal ids As String) As Boolean Implements ISurvey.SetDataSourcesOrder
            Try
                Dim order As Integer = 1
                ' For example, "3;1;2" gives category 3 order 1, category 1 order 2 and category 2
                ' order 3. Commas also separate ids, and empty parts are skipped.
                For Each id As String In (ids & "").Split(";"c, ","c).Where(Function(s) s <> "")
                    ' CInt throws on a non-numeric part, which leaves the earlier updates in place
                    ' and makes the method return False. Ids belonging to another survey match no
                    ' row.
                    Run("UPDATE AV_Survey_DataSources SET SortOrder=? WHERE DataSourceId=? AND SurveyId=?", order, CInt(id), _id)
                    order += 1
                Next
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

    End Class

End Namespace
