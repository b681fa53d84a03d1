Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Analysis.XTab
Imports SyvonixCommon.Converter
Imports SyvonixCommon.Functions
Imports SyvonixCommon

''' <summary>
''' Class that defines the Results Index control (eg.used by Table, bar chart...) 
''' </summary>
''' <remarks>This class defines the methods and properties to position in a multi-pages context</remarks>
<CLSCompliant(False)> _
Public Class ResultsIndexControl
    Inherits System.Web.UI.UserControl

#Region "Variables"
    Protected WithEvents rptResultIndex As Repeater

    Protected m_strTempUrl As String = String.Empty
    Protected m_strRelPath As String = "../../../"
    Protected m_strInputKey As String = String.Empty
    Protected m_strOutputKey As String = String.Empty

    Protected m_nPageCount As Integer = 0
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
#End Region

#Region "Events Functions"

    ''' <summary>
    ''' Load event function for this control 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        m_strTempUrl = SyvonixCommon.AppContext.GetPathAsUrl(SyvonixCommon.AppContext.GetTempDirectory)
    End Sub

#End Region

#Region " Methods and properties list "

    ''' <summary>
    ''' Load the result index control 
    ''' </summary>
    ''' <param name="InputKey">Identification of tha analysis</param>
    Public Sub LoadResults(ByVal InputKey As String)
        Me.LoadResults(XTabFactory.GetResults(InputKey))
    End Sub

    Public Sub LoadResults(ByVal Results As IXTabResults)
        Dim MyArray As ArrayList
        Dim MyResultPage As IXTabResultPage
        Dim MyEnum As IEnumerator(Of IXTabResultPage)
        Dim MyhashTable As Hashtable
        Dim strTypePicture As String

        m_strInputKey = Results.InputKey
        Session.Remove("XTabResults")
        Session.Add("XTabResults", Results)
        ' Set session with XTabResultPages

        m_strOutputKey = Results.OutputKey
        m_nPageCount = Results.Count
        MyArray = New ArrayList
        MyEnum = Results.GetEnumerator
        While MyEnum.MoveNext
            MyResultPage = MyEnum.Current
            strTypePicture = CStr(IIf(MyResultPage.Type = eXTabResultType.e_XTabListing, "TabList.png", "Graph.png"))

            MyhashTable = New Hashtable()
            MyhashTable.Add("index", MyResultPage.Context.CurrentPage - 1)
            MyhashTable.Add("name", RemoveHTML(MyResultPage.Context.Title))
            MyhashTable.Add("icon", strTypePicture)
            MyArray.Add(MyhashTable)
            MyResultPage = Nothing

        End While
        Me.rptResultIndex.DataSource = MyArray
        Me.rptResultIndex.DataBind()
    End Sub

    Public Property RelativePath() As String
        Get
            Return Me.m_strRelPath
        End Get
        Set(ByVal Value As String)
            Me.m_strRelPath = Value
        End Set
    End Property

#End Region

End Class
