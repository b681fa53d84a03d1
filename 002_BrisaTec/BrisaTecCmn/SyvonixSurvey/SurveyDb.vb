Imports SyvonixCommon
Imports SyvonixDAL
Namespace SyvonixSurvey

    ''' <summary>Database and file helpers of the survey classes.</summary>
    Friend Module SurveyDb

        ''' <summary>The rows of a SELECT; none when it fails.</summary>
        Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As DataRowCollection
            Dim table As New DataTable()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            If reader IsNot Nothing Then table.Load(reader)
            Return table.Rows
        End Function

        ''' <summary>Runs a statement; throws when it fails, so callers keep the exception.</summary>
        Sub Run(ByVal sql As String, ByVal ParamArray values() As Object)
            Dim query As Query = QueryFactory.GetQuery()
            If Not query.Execute(sql, values) Then Throw query.LastException
        End Sub

        ''' <summary>Runs an INSERT and gives the new row's key; throws when it fails.</summary>
        Function Insert(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Dim query As Query = QueryFactory.GetQuery(), id As Integer
            If Not query.Insert(sql, id, values) Then Throw query.LastException
            Return id
        End Function

        ''' <summary>A data file path as stored: a relative one lies in the SurveyDirectory setting.</summary>
        Function FullPath(ByVal path As String) As String
            If path = "" OrElse IO.Path.IsPathRooted(path) Then Return path
            Return AppSettings.GetInstance()(AppSettings.eKey.SurveyDirectory) & path
        End Function

        Function ToInt(ByVal value As Object) As Integer
            Return Converter.ToInt(value)
        End Function

    End Module

End Namespace
