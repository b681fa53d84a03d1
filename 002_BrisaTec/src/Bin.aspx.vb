''' <summary>
''' Lists the items in the recycle bin and carries out the remove, restore and empty actions posted
''' back to the page. Page_Load reads the posted Action and lets DoAction change the bin before
''' LoadRecycleBin runs, so the list written afterwards already shows the change. LoadRecycleBin
''' writes the items to a temporary XML file and leaves its URL in m_strFileName. GetContextualMenu
''' appends the client menu script to m_strContextualMenu. Failures are not thrown: m_nErrorId is
''' set to -1 and the text goes into m_strErrorDescription.
''' </summary>
Public Class Bin
    Inherits System.Web.UI.Page

    Protected m_nAction As eAction = eAction.eNone
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strContextualMenu As String = String.Empty
    Protected m_strFileName As String = String.Empty

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Enum eAction
        eNone = 0
        eRemoveItem = 1
        eRestoreItem = 2
        eEmptyBin = 3
    End Enum

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The posted text converts to the enum through its number, so "3" gives eEmptyBin, and a
        ' non-numeric value throws. Any other number except 0, such as 7, still reaches DoAction,
        ' where neither Remove nor Restore runs and result stays False.
        If Request.HttpMethod = "POST" And Request.Params("Action") <> String.Empty Then
            m_nAction = CType(Request.Params("Action"), eAction)
        End If

        If m_nAction <> eAction.eNone Then
            DoAction()
        End If

        LoadRecycleBin()

        'Contextual menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        ' GetContextualMenu appends with &= after the prefix above, which declares the
        ' MyContextMenu bar its menu attaches to. If it ran before the prefix is assigned, its
        ' script would be overwritten.
        GetContextualMenu()

    End Sub

    ''' <summary>
    ''' Builds one &lt;item&gt; per bin object inside &lt;ROOT&gt;. For Id 12, type name Contact and
    ''' Name Smith the element gets id="12-Contact", c and d set to Smith, t set to Contact and dt
    ''' the deletion time. Joining the number and the type keeps equal ids of different types apart.
    ''' An empty bin still writes &lt;ROOT&gt;&lt;/ROOT&gt;.
    ''' </summary>
    Private Sub LoadRecycleBin()
        Dim oBin As New SyvonixDAL.RecycleBin()
        Dim deletionDate As DateTime
        Dim strBin As String = "<ROOT>"

        For i As Integer = 0 To oBin.Count - 1
            Dim iDbObject As SyvonixDAL.IDbObject = oBin(i)
            ' DeletionDate holds an OLE Automation date, a day count whose fraction is the time of
            ' day, so a value ending in .5 comes out at 12:00:00.
            deletionDate = DateTime.FromOADate(iDbObject.DeletionDate)
            strBin &= String.Format("<item id=""{0}-{1}"" c=""{2}"" t=""{3}"" d=""{4}"" dt=""{5}""/>", iDbObject.Id, SyvonixCommon.Converter.HTMLEncode(iDbObject.GetType().Name),
                                  SyvonixCommon.Converter.HTMLEncode(iDbObject.Name), SyvonixCommon.Converter.HTMLEncode(iDbObject.GetType().Name),
                                  SyvonixCommon.Converter.HTMLEncode(iDbObject.Name), deletionDate.ToString("dd/MM/yyyy HH:mm:ss"))
            iDbObject = Nothing
        Next

        strBin &= "</ROOT>"

        m_strFileName = SyvonixCommon.AppContext.GetTempFile(".xml")
        Dim fs As New System.IO.StreamWriter(m_strFileName, False, System.Text.Encoding.UTF8)
        fs.Write(strBin)
        fs.Close()

        ' m_strFileName held the disk path until now and from here holds the URL, prefixed with
        ' "../../../.." like the style and icon paths of this page.
        m_strFileName = String.Concat("../../../..", SyvonixCommon.AppContext.GetPathAsUrl(m_strFileName))
    End Sub

    ''' <summary>
    ''' Emptying needs no further input. Removing or restoring needs ItemType, mapped to a table
    ''' name, and ItemId. Each RecycleBin call returns False on failure. The DAL's LastException, if
    ''' set, is then logged through csError, and its message for JavaScript becomes the error text.
    ''' </summary>
    Private Sub DoAction()
        Dim oBin As New SyvonixDAL.RecycleBin()
        Dim itemId As Integer

        If m_nAction = eAction.eEmptyBin Then
            If oBin.RemoveAll() = False Then
                m_nErrorId = -1
                If IsNothing(oBin.LastException) = False Then
                    Dim oErr As New csError(oBin.LastException, "BrisaTec.Bin.aspx.vb.doAction()", "Try to clear recycle bin", "", csError.eCustomError.e_No_Error)
                    oErr.TreatError(csLog.eType.Errors)
                    m_strErrorDescription = oErr.MessageForJS
                Else
                    m_strErrorDescription = "Unkwown error"
                End If
            End If
        Else
            Dim itemType As String = Request.Params("ItemType")
            Dim tableName As String = SyvonixDAL.DbMap.FieldsSearch.GetTableName(itemType)
            ' An unknown item type stops here with a logged warning, before any RecycleBin call.
            If tableName = String.Empty Then
                m_nErrorId = -1
                m_strErrorDescription = "Cannot retrieve the name of table of type " & itemType
                SyvonixLogs.LogEvent.AddEvent(SyvonixLogs.LogEvent.eType.e_Def_Warning, "Operation in recycle bin", m_strErrorDescription, "BrisaTec.Bin.aspx.vb.doAction()")
            Else
                ' A missing ItemId converts to 0, and a non-numeric one throws.
                itemId = CType(Request.Params("ItemId"), Integer)
                Dim result As Boolean = False

                If m_nAction = eAction.eRemoveItem Then
                    result = oBin.Remove(tableName, itemId)
                ElseIf m_nAction = eAction.eRestoreItem Then
                    result = oBin.Restore(tableName, itemId)
                End If

                If result = False Then
                    m_nErrorId = -1
                    If IsNothing(oBin.LastException) = False Then
                        Dim oErr As New csError(oBin.LastException, "BrisaTec.Bin.aspx.vb.doAction()", "Try to clear recycle bin", "", csError.eCustomError.e_No_Error)
                        oErr.TreatError(csLog.eType.Errors)
                        m_strErrorDescription = oErr.MessageForJS
                    Else
                        m_strErrorDescription = "Unkwown error"
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each item's Action names a client-side function. MenuBarName must match the MyContextMenu
    ''' variable declared in Page_Load's script, after which this menu's script is appended.
    ''' </summary>
    Private Sub GetContextualMenu()
        Dim oJsMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        oJsMenu.MenuBarName = "MyContextMenu"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRestore", m_MyTranslation("mnuRestore")))
        oJsMenu("mnuRestore").Action = "restoreItem"

        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRefresh", m_MyTranslation("mnuReloadList")))
        oJsMenu("mnuRefresh").Action = "refreshList"
        oJsMenu("mnuRefresh").IconSrc = "../../../../Styles/Images/Icon16x/Refresh.png"

        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        oJsMenu("mnuDelete").IconSrc = "../../../../styles/images/Icon16x/Delete.png"
        oJsMenu("mnuDelete").Action = "removeItem"

        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuEmptyRecycleBin", m_MyTranslation("mnuEmptyRecycleBin")))
        oJsMenu("mnuEmptyRecycleBin").Action = "removeAllItems"
        m_strContextualMenu &= oJsMenu.GetJSMenu(False)
    End Sub

End Class
