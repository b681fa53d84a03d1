Namespace SyvonixProcess

    ''' <summary>AV_Tasks.Type; the numbers shared with the site's csTasks.eType mean the same work.</summary>
    Public Enum eTaskType
        None = 0
        ReloadData = 6
        AdministrativTask = 7
        AnalyseData = 8
        LaunchAfterMapping = 10
        LaunchBeforeMapping = 11
        LaunchAcquisition = 12
        InverseSurvey = 13
        BackupSurvey = 14
    End Enum

End Namespace
