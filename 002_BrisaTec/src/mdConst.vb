' Holds the application's shared constants: XML element and attribute names, result-document
' header text, relative resource paths, default identifiers, millisecond conversions, a
' semicolon-separated list of predefined gradient names and an export-kind enumeration. Most XML
' names come in pairs, a short current literal and a long upper-case "Old" literal, so code
' reading older files has to try both spellings. Several short literals are reused for different
' meanings ("c", "t", "v", "r", "st", "cr"), so whether a node is a cell, column, caption or
' centre can only be told from where it sits in the tree. Public Const values are copied into each
' assembly that uses them when that assembly is compiled, so changing any value here means
' rebuilding those callers as well.
Imports VISTA.Cmn

''' <summary>
''' Members of a Public Module are shared and can be used by name alone, without writing mdConst
''' before them, wherever the module's namespace is in scope.
''' </summary>
Public Module mdConst

    Public Const SYVONIX_SUPPORT_EMAIL As String = "support@vendor.example"
    Public Const SYVONIX_WEBSITE As String = "http://www.vendor.example"

    ''' <summary>
    ''' Composite format string with a single slot, {0}, placed after the fixed start of the range
    ''' and filled through String.Format; it already holds HTML entities (&amp;#169; and
    ''' &amp;nbsp;), so it must be written into HTML unescaped.
    ''' </summary>
    Public Const SYVONIX_COPYRIGHT As String = "Copyright &#169; 1994-{0} Survey Software Ltd &nbsp;"


    ' ===============================================================
    '=== COLOR HEXA CODES ===========================================
    ' ===============================================================
    Public Const COLOR_HEXA_BLACK As String = "#000000"
    ''' <summary>
    ''' Both colours are lower-case six-digit "#rrggbb" strings, the same form a colour written as
    ''' "#" followed by hex digits will take.
    ''' </summary>
    Public Const COLOR_HEXA_WHITE As String = "#ffffff"

    ' ===============================================================
    '=== Gradient Name =============================================
    ' ===============================================================
    Public Const cPredefinedGradientName As String = "White On Black;" & _
                                                     "White On Red;" & _
                                                     "White On Green;" & _
                                                     "White On Blue;" & _
                                                     "Red;" & _
                                                     "Green;" & _
                                                     "Blue;" & _
                                                     "Sunset;" & _
                                                     "Night Fall;" & _
                                                     "Night Fall 2;" & _
                                                     "Ocean 1;" & _
                                                     "Ocean 2;" & _
                                                     "Ocean 3;" & _
                                                     "Ocean 4;" & _
                                                     "Calm Water 1;" & _
                                                     "Calm Water 2;" & _
                                                     "Desert 1;" & _
                                                     "Desert 2;" & _
                                                     "Fire 1;" & _
                                                     "Fire 2;" & _
                                                     "Fog 1;" & _
                                                     "Fog 2;" & _
                                                     "Mahagony 1;" & _
                                                     "Mahagony 2"

    ' ===============================================================
    '=== XML KEYWORDS ==============================================
    ' ===============================================================
    Public Const cXmlHeader As String = "<?xml version=""1.0""?>"
    ''' <summary>
    ''' Holds the result-document version that came just before cXmlResultVersion.
    ''' </summary>
    Public Const cXmlResultPrevVersion As String = "1.0.0"
    Public Const cXmlResultVersion As String = "1.0.1"
    ''' <summary>
    ''' The header text and the "1.0.1" in this literal are typed in again rather than built from
    ''' cXmlHeader and cXmlResultVersion, so changing either of those constants leaves this root as
    ''' it was unless it is edited too; it also leaves RESULT open for cXmlResultCloseRoot to close.
    ''' </summary>
    Public Const cXmlResultRoot As String = "<?xml version=""1.0""?>" & _
                                            "<RESULT v=""1.0.1"">"
    Public Const cXmlResultCloseRoot As String = "</RESULT>"


    '*******************************************************************
    ' Chart manifest    
    ' Without any version zero (Old obsolete manifest file)
    '                           <ROOT>
    '                               <TITLE>
    '                                   [Chart Title]
    '                               </TITLE>
    '                               <HEADER>
    '                                   [Chart CrossId]
    '                               </HEADER>  
    '                               <FOOTER>
    '                                   [Chart SubpopulationId]
    '                               </FOOTER>
    '                               <DATA>
    '                                   <ROW>
    '                                       <ITEM COLID="[ColId]">
    '                                       </ITEM>
    '                                   </ROW>
    '                               </DATA>
    '                               <DEFINITION>
    '                                   [Chart Definition]
    '                               </DEFINITION>
    '                           </ROOT>
    ' Version 1  (Only for the Chart Definition ->  [Gracing] task)
    '                           <t 
    '                               c="[Chart Type]"
    '                               cId="[Chart CrossId]"
    '                               sGId="[Chart SubpopulationId]">
    '                               [Chart Title]
    '                           </t>
    '*******************************************************************
    Public Const cXmlNameAppConf As String = "configuration"
    ''' <summary>
    ''' These two literals are the standard element names of a .NET application configuration file,
    ''' which hold the configuration root and its key/value settings.
    ''' </summary>
    Public Const cXmlNameAppSettings As String = "appSettings"
    Public Const cXmlNameTasks As String = "tasks"
    Public Const cXmlNameRoot As String = "ROOT"
    ''' <summary>
    ''' "t" is the version-1 title element from the manifest sketch above, while "TITLE" is its form
    ''' in the unversioned manifest.
    ''' </summary>
    Public Const cXmlNameTitle As String = "t"
    Public Const cXmlNameOldTitle As String = "TITLE"
    Public Const cXmlNameHeader As String = "h"
    Public Const cXmlNameOldHeader As String = "HEADER"
    Public Const cXmlNameFooter As String = "f"
    Public Const cXmlNameOldFooter As String = "FOOTER"
    ''' <summary>
    ''' The same "r" also serves as cXmlNameChartRow and as the attribute constant cXmlAttChartRow.
    ''' </summary>
    Public Const cXmlNameRow As String = "r"
    Public Const cXmlNameOldRow As String = "ROW"
    ''' <summary>
    ''' "c" is shared with the chart column, the chart cell, the caption attribute and the centre
    ''' value, so a lookup by this name alone matches any of them.
    ''' </summary>
    Public Const cXmlNameCell As String = "c"

    ' Two important roots used for the [Result] Method
    Public Const cXmlNameResult As String = "RESULT"

    'version title
    Public Const cXmlNameVersion As String = "VERSION"

    ' Version attributes
    Public Const cXmlAttManifest_VersionNumber As String = "NUMBER"

    '-------------------------------------------------------------------------
    ' Cell node caption
    ' <["item"] [QnX="QnXCode" QnY="QnYCode" QnZ="QnZCode"]>[HtmlCellContent]</["item"]> 
    Public Const cXmlNameItem As String = "item"
    Public Const cXmlNameQuestionInRow As String = "QnX"
    Public Const cXmlNameQuestionInCol As String = "QnY"
    Public Const cXmlNameQuestionInEdge As String = "QnZ"

    Public Const cXmlNameChartDef As String = "def"
    Public Const cXmlNameOldChartDef As String = "DEFINITION"

    ' Chart Data
    Public Const cXmlNameChartData As String = "data"
    ''' <summary>
    ''' The current name differs from the old one only by letter case, and XML names are
    ''' case-sensitive, so matching one will not find the other.
    ''' </summary>
    Public Const cXmlNameOldChartData As String = "DATA"
    Public Const cXmlNameChartCol As String = "c"
    Public Const cXmlNameOldChartCol As String = "COL"
    Public Const cXmlNameChartRow As String = "r"
    Public Const cXmlNameOldChartRow As String = "ROW"
    ''' <summary>
    ''' In the short format the cell and column names are both "c", so the separate "CELL" and "COL"
    ''' nodes of the old format can no longer be told apart by name.
    ''' </summary>
    Public Const cXmlNameOldChartCell As String = "CELL"
    Public Const cXmlNameChartCell As String = "c"

    ' Folder XML File
    Public Const cXmlAttFolderId As String = "fId"
    Public Const cXmlAttFolderContentId As String = "fcId"
    Public Const cXmlAttEmail As String = "eml"
    ''' <summary>
    ''' Unlike its neighbours, this name is not an abbreviation and has no Old counterpart.
    ''' </summary>
    Public Const cXmlEncryptUsrId As String = "encUsrId"

    Public Const cXmlAttIsSubPopulation As String = "isSP"
    Public Const cXmlAttSubPopSaveLevel As String = "SPSL"

    ''' <summary>
    ''' "st" is the same literal as cXmlAttStyle and cXmlAttChartBorderStyle.
    ''' </summary>
    Public Const cXmlAttResultStyle As String = "st"
    Public Const cXmlAttResultTitle As String = "title"
    Public Const cXmlAttResultLSWU As String = "lswu"
    Public Const cXmlAttResultSettingsId As String = "setId"

    ' Attribute of the Double variable. 
    ' Used to identify the variable id of the resulting chart(s)
    Public Const cXmlAttResultChartId As String = "chartId"

    '-------------------------------------------------------------------------
    ' Chart data node 
    ' <ROW>
    '   <COLUMN VALUE="">          ---> Old version
    '   <COL VALUE="">             ---> Re-versioning (Reduce file size)
    ' </ROW>
    ' <r>                                                   (ROW)
    '   <c v=""/>    OR   <c v=""></c>  OR  <c></c>         (COLUMN)
    ' </r>
    Public Const cXmlAttChartRow As String = "r"
    ''' <summary>
    ''' These attribute constants hold exactly the same strings as the element constants
    ''' cXmlNameChartRow and cXmlNameChartCol.
    ''' </summary>
    Public Const cXmlAttOldChartRow As String = "ROW"
    Public Const cXmlAttChartCol As String = "c"
    Public Const cXmlAttOldChartCol As String = "COL"
    '-------------------------------------------------------------------------
    Public Const cXmlAttChartValue As String = "v"
    ''' <summary>
    ''' "v" is shared with cXmlAttValue and cXmlAttVersion, and cXmlResultRoot writes it as the
    ''' version attribute of RESULT.
    ''' </summary>
    Public Const cXmlAttOldChartValue As String = "VALUE"

    ' Attributes for Chart Definition node 
    ' <["Column"] [TYPE="" VALUE="" DESCRIPITION="" ID=""]></["Column"]> 
    Public Const cXmlAttType As String = "t"
    ''' <summary>
    ''' "t" is also the title element name and the tab-type attribute (cXmlAttTabType).
    ''' </summary>
    Public Const cXmlAttValue As String = "v"
    Public Const cXmlAttDescription As String = "d"

    ' Node Attributes
    Public Const cXmlAttId As String = "id"
    Public Const cXmlAttOldId As String = "ID"

    ''' <summary>
    ''' Matches the v="1.0.1" attribute that cXmlResultRoot places on the RESULT root.
    ''' </summary>
    Public Const cXmlAttVersion As String = "v"
    Public Const cXmlAttCaption As String = "c"
    Public Const cXmlAttOldCaption As String = "CAPTION"
    Public Const cXmlAttAlign As String = "al"
    Public Const cXmlAttOldAlign As String = "ALIGN"
    Public Const cXmlAttIsVisible As String = "isV"
    Public Const cXmlAttOldIsVisible As String = "VISIBLE"

    ''' <summary>
    ''' The short forms l, c and r each shorten their old upper-case word, and "c" and "r" collide
    ''' with the cell and row names.
    ''' </summary>
    Public Const cXmlAttLeft As String = "l"
    Public Const cXmlAttOldLeft As String = "LEFT"
    Public Const cXmlAttCenter As String = "c"
    Public Const cXmlAttOldCenter As String = "CENTER"
    Public Const cXmlAttRight As String = "r"
    Public Const cXmlAttOldRight As String = "RIGHT"

    Public Const cXmlAttColSpan As String = "cs"
    Public Const cXmlAttOldColSpan As String = "COLSPAN"
    Public Const cXmlAttRowSpan As String = "rs"
    Public Const cXmlAttOldRowSpan As String = "ROWSPAN"
    Public Const cXmlAttBorderBottom As String = "brB"
    ''' <summary>
    ''' Unlike the others, the old border names carry the word CLASS, which the short forms brB and
    ''' brR drop.
    ''' </summary>
    Public Const cXmlAttOldBorderBottom As String = "BDRCLASSBOTTOM"
    Public Const cXmlAttBorderRight As String = "brR"
    Public Const cXmlAttOldBorderRight As String = "BDRCLASSRIGHT"

    Public Const cXmlAttClassName As String = "cl"
    Public Const cXmlAttOldClassName As String = "CLASSNAME"

    Public Const cXmlAttTabType As String = "t"

    Public Const cXmlAttHeight As String = "h"
    Public Const cXmlAttOldHeight As String = "HEIGHT"
    Public Const cXmlAttWidth As String = "w"
    Public Const cXmlAttOldWidth As String = "WIDTH"

    ''' <summary>
    ''' These four old names (ISSHOW, COLID, STYLE and the preceding ones) stand alone with no short
    ''' form defined; STYLE's short equivalent is cXmlAttStyle just below.
    ''' </summary>
    Public Const cXmlAttOldIsShow As String = "ISSHOW"
    Public Const cXmlAttOldColId As String = "COLID"
    Public Const cXmlAttOldStyle As String = "STYLE"
    Public Const cXmlAttStyle As String = "st"


    '=== ChartData ===
    Public Const cXmlNameChartBorder As String = "brd"
    ''' <summary>
    ''' Attributes of the "brd" border node; "st" and "cr" repeat literals used by the result style
    ''' and the fill colour.
    ''' </summary>
    Public Const cXmlAttChartBorderSize As String = "sz"
    Public Const cXmlAttChartBorderStyle As String = "st"
    Public Const cXmlAttChartBorderColor As String = "cr"

    '=== ChartSeries ===
    Public Const cXmlNameChartSeries As String = "chartSeries"

    'FillStyle
    Public Const cXmlNameChartFillFx As String = "fxItem"
    Public Const cXmlAttFFType As String = "tp"
    ''' <summary>
    ''' "cr" is the same literal as cXmlAttChartBorderColor, so it must be read from a fxItem node
    ''' to mean fill colour.
    ''' </summary>
    Public Const cXmlAttFFColor As String = "cr"
    Public Const cXmlAttFFGradientType As String = "grT"
    Public Const cXmlAttFFGradientVariant As String = "grV"
    ''' <summary>
    ''' Begin and end colours go together with the gradient type and variant attributes to describe
    ''' a two-colour gradient fill.
    ''' </summary>
    Public Const cXmlAttFFBeginColor As String = "bCr"
    Public Const cXmlAttFFEndColor As String = "eCr"
    Public Const cXmlAttFFPreGradient As String = "pGr"
    Public Const cXmlAttFFBorderStyle As String = "brdst"
    Public Const cXmlAttFFBorderColor As String = "brdcr"
    Public Const cXmlAttFFBorderSize As String = "brdsz"
    Public Const cXmlAttFFTransparency As String = "tranp"

    ' ===============================================================
    ' === END OF XML ================================================
    ' ===============================================================


    ' ===============================================================
    ' === PATHS =====================================================
    ' ===============================================================
    Public Const DIRECTORY_CHARTTEMPLATES As String = "UserResources\Charts\"
    ''' <summary>
    ''' Every entry is lower-case and begins with a dot, and no semicolon follows the last one, so
    ''' splitting on ";" gives 18 entries with no empty one; a case-sensitive compare against this
    ''' list would not match ".PNG".
    ''' </summary>
    Public Const AVAILABLE_UPLOAD_EXTENSIONS As String = ".ai;.bmp;.fits;.gif;.ico;.jpeg;.jpg;.mco;.pcx;.png;.ppm;.psd;.psp;.raw;.svg;.tiff;.tif;.xcf"

    ''' <summary>
    ''' A relative Windows path ending in a backslash, so a file name can be appended straight onto
    ''' it without adding a separator.
    ''' </summary>
    Public Const cDirPath_EmailResources As String = "UserResources\EmailResources\"

    ''' <summary>
    ''' A bracketed marker token rather than an actual extension, so it can be found by a plain
    ''' string search and replaced.
    ''' </summary>
    Public Const cFileName_ReplaceFileExt As String = "[fileExt]"

    ' ===============================================================
    ' === KEYS ======================================================
    ' ===============================================================
    Public Const cDefaultChartId As Integer = 0
    ''' <summary>
    ''' The default chart id (0) differs from the first numbered chart id (1), so code can tell the
    ''' default from the first chart.
    ''' </summary>
    Public Const cDefaultFirstChartId As Integer = 1

    Public Const cDefaultSettingsId As Integer = 1
    Public Const cDefaultTabStyleId As Integer = 1
    Public Const cDefaultLevelId As Integer = 0
    ''' <summary>
    ''' Negative defaults cannot clash with positive database-style ids; universe uses -2 so it
    ''' stays distinct from the -1 used for sub-population and weighting.
    ''' </summary>
    Public Const cDefaultSubPopId As Integer = -1
    Public Const cDefaultWeightingId As Integer = -1
    Public Const cDefaultUniverseId As Integer = -2
    ''' <summary>
    ''' All four response defaults share -10, so an equality test cannot tell which kind of id a -10
    ''' came from.
    ''' </summary>
    Public Const cDefaultResponseLevelId As Integer = -10
    Public Const cDefaultResponseSubPopId As Integer = -10
    Public Const cDefaultResponseWeightingId As Integer = -10
    Public Const cDefaultResponseUniverseId As Integer = -10

    Public Const cDefaultSurveyId As Integer = 0

    ''' <summary>
    ''' Package and version default to -1, while survey and folder content default to 0.
    ''' </summary>
    Public Const cDefaultPackageId As Integer = -1
    Public Const cDefaultVersionId As Integer = -1

    Public Const cDefaultFolderContentId As Integer = 0
    Public Const cDefaultNotAllowedQuestionInProfile As Integer = -1

    ' ===============================================================
    ' === CONVERSION TIME ===========================================
    ' ===============================================================
    Public Const cOneSecondInMs As Double = 1000
    ''' <summary>
    ''' Typed Double so the derived products stay Double: the minute is 60000 ms, the hour 3600000
    ''' ms, and 90 minutes times cOneMinuteInMs gives 5400000 ms.
    ''' </summary>
    Public Const cOneMinuteInMs As Double = cOneSecondInMs * 60
    Public Const cOneHourInMs As Double = cOneMinuteInMs * 60
    ''' <summary>
    ''' Unlike the millisecond constants this one is Integer, so arithmetic with it stays integral.
    ''' </summary>
    Public Const cOneHourInMinute As Integer = 60

    ' ===============================================================
    ' === MISC KEY VALUES ===========================================
    ' ===============================================================

    ' LOCAL HOST ADDRESSE
    Public Const IP_LOCAL As String = "127.0.0.1"

    ' Define the number of days before expired licences
    Public Const DAYS_BEFORE_ALERT_LICENCE As Integer = 15

    ''' <summary>
    ''' No member has an explicit value, so they take 0, 1 and 2 in declaration order; inserting or
    ''' reordering members changes any number already stored for them.
    ''' </summary>
    Public Enum eExportType
        eTabExport
        eAllTabsExport
        eFolderExport
    End Enum

    ''' <summary>
    ''' Being a Const, the string is built into every assembly that reads it, so changing it takes
    ''' effect only after those assemblies are rebuilt.
    ''' </summary>
    Public Const ENCRYPTION_KEY_HASH As String = "YOUR-ENCRYPTION-KEY-HASH"

End Module
