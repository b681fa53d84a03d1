Namespace SyvonixProcess

    ''' <summary>
    ''' Implemented by Task over an AV_Tasks row; setters change memory only until Save is called.
    ''' </summary>
    Public Interface ITask
        ReadOnly Property Id As Integer
        Property Name As String
        Property Description As String
        Property Type As eTaskType
        Property IsDisabled As Boolean
        ReadOnly Property Periodicity As Periodicity
        Property SuccessTaskId As Integer
        Property FailTaskId As Integer
        Property EmailId As Integer
        Property SurveyId As Integer
        Property Parameters As String
        Property InversionType As SyvonixSurvey.eInversionType
        ReadOnly Property LastException As Exception
        ReadOnly Property IsRunning As Boolean
        ''' <summary>
        ''' Both are OLE Automation dates held as Doubles; in Task, NextExecution is 0 when the task
        ''' is disabled or not planned.
        ''' </summary>
        ReadOnly Property LastExecution As Double
        ReadOnly Property NextExecution As Double
        ReadOnly Property Report As Object
        Function Save() As Boolean
        Function Delete() As Boolean
        ''' <summary>
        ''' In Task, true from the second attempt on.
        ''' </summary>
        Function IsResuming() As Boolean
    End Interface

End Namespace
