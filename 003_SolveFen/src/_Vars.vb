Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Module _Vars
    ''' <summary>
    ''' Opens config\Application.sdf under sEnginePath and copies each recognised row of
    ''' [_ApplicationProperties] into Application state. Rows whose name matches none of the listed
    ''' keys are ignored, and a repeated name overwrites the earlier value because rows are applied
    ''' in read order.
    ''' </summary>
    Public Function Set_App_Variables(ByVal sEnginePath As String, ByVal Application As HttpApplicationState) As Boolean
        Dim cn As SqlCeConnection = Nothing
        ' The service pack label is a fixed string rather than a database value.
        Application("AppServicePack") = "Service Pack 3"
        ' These five keys are reset before reading so that a key absent from the table ends up
        ' empty instead of keeping a value left in Application state by an earlier call. Keys such
        ' as "key" or "HostedSMTPServer" are not reset and keep any earlier value when their row
        ' is missing.
        Application("Eval_Start") = ""
        Application("AppName") = ""
        Application("AppVersion") = ""
        Application("HelpURL") = ""
        ' sEnginePath is concatenated directly with "config\", so it must already end with a path
        ' separator.
        cn = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
        cn.Open()
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sEntry As String
        Dim sSQL = "Select * from [_ApplicationProperties]"
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader
        Do While dreader.Read
            ' Upper-casing the name makes the match case-insensitive, so a row named "Product Key"
            ' or "product key" both land in Application("key").
            sEntry = UCase(dreader("name"))
            If sEntry = "PRODUCT KEY" Then
                ' Prefixing with "" turns the field into a string and makes a DBNull value come
                ' out as an empty string instead of being stored as DBNull.
                Application("key") = "" & dreader("value")
            ElseIf sEntry = "NAMED USERS KEY" Then
                Application("NamedUsersKey") = "" & dreader("value")
            ElseIf sEntry = "AUTHORS KEY" Then
                Application("AuthorsKey") = "" & dreader("value")
            ElseIf sEntry = "EVAL START" Then
                Application("Eval_Start") = "" & dreader("value")
            ElseIf sEntry = "APPLICATION NAME" Then
                Application("AppName") = "" & dreader("value")
            ElseIf sEntry = "APPLICATION VERSION" Then
                Application("AppVersion") = "" & dreader("value")
            ElseIf sEntry = "SKIN COLLECTION URL" Then
                Application("SkinCollectionURL") = "" & dreader("value")
            ElseIf sEntry = "HOSTED ADMIN PASSWORD" Then
                Application("HostedAdminPassword") = "" & dreader("value")
            ElseIf sEntry = "HOSTED SMTP SERVER" Then
                Application("HostedSMTPServer") = "" & dreader("value")
            ElseIf sEntry = "HOSTED SMTP EMAIL" Then
                Application("HostedSMTPEmail") = "" & dreader("value")
            ElseIf sEntry = "HOSTED SMTP PASSWORD" Then
                Application("HostedSMTPpassword") = "" & dreader("value")
            End If
        Loop
        ' When no application name row was found or it was blank, a fixed default name is used and
        ' the version is cleared, so the long application name never shows a version without a
        ' product name.
        If Application("AppName") = "" Then
            Application("AppName") = "SolveFen"
            Application("AppVersion") = ""
        End If
        ' The reader is closed before the connection because a SqlCeConnection cannot be closed
        ' cleanly while a reader is still attached to it.
        dreader.Close()
        cmd.Dispose()
        cn.Close()
    End Function
    ''' <summary>
    ''' Reads every row of [_Properties] through the caller's open connection and stores each
    ''' recognised one in Session under sProjectName &amp; "_prop_...", so several projects open in
    ''' one session keep separate settings. After the read it applies the hosted-account override,
    ''' fills defaults for empty properties, switches to the mobile skin when appropriate and flags
    ''' locked projects. The connection is left open for the caller.
    ''' </summary>
    Public Sub GetProjProperties(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal Session As HttpSessionState, ByVal Application As System.Web.HttpApplicationState, ByVal request As HttpRequest, ByRef cn As SqlCeConnection)
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sEntry As String
        ' The PayPal code is cleared on every call, so a value from a previously loaded project
        ' never carries over.
        Session("paypal code") = ""
        Dim sEnginePAth As String
        Dim sProjectRootPath As String
        Dim sSQL As String = "Select * from [_Properties]"
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader
        ' Strips "\" plus the project name from the end of the project path to get the folder that
        ' holds all projects. With sProjectPath "C:\site\proj\" and sProjectName "proj", Len 13 -
        ' 4 - 1 = 8 gives "C:\site\", so the path is expected to end with a separator.
        sProjectRootPath = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sEnginePAth = sProjectRootPath & "_engine\"
        Do While dreader.Read
            ' This table keys rows by a "property" column, unlike the application table which uses
            ' "name"; upper-casing again makes the match case-insensitive.
            sEntry = UCase(dreader("property"))

            If sEntry = "DEFAULT SKIN" Then
                ' Most properties are stored as the raw field object; only the start page ID is
                ' forced to a string with "" &.
                Session(sProjectName & "_Prop_defaultskin") = dreader("value")
            ElseIf sEntry = "STARTUP PAGE" Then
                Session(sProjectName & "_prop_StartPageID") = "" & dreader("value")
            ElseIf sEntry = "HELP FORMAT" Then
                Session(sProjectName & "_prop_HelpFormat") = dreader("value")
            ElseIf sEntry = "DEFAULT SEARCH CONDITION" Then
                Session(sProjectName & "_prop_DefaultSearchCondition") = dreader("value")
            ElseIf sEntry = "PAGE LOAD MODE" Then
                Session(sProjectName & "_prop_PageLoadMode") = dreader("value")
            ElseIf sEntry = "DRAFT MODE" Then
                Session(sProjectName & "_prop_DraftMode") = dreader("value")
            ElseIf sEntry = "ALLOW SCRIPTS" Then
                Session(sProjectName & "_prop_AllowScripts") = dreader("value")
            ElseIf sEntry = "DEFAULT COMMENT STATUS" Then
                Session(sProjectName & "_prop_DefaultCommentStatus") = dreader("value")
            ElseIf sEntry = "HELP URL" Then
                Session(sProjectName & "_prop_HelpURL") = dreader("value")
            ElseIf sEntry = "RESTRICTED" Then
                Session(sProjectName & "_prop_Restricted") = dreader("value")
            ElseIf sEntry = "USERS DATASET" Then
                Session(sProjectName & "_prop_UsersDataset") = dreader("value")
            ElseIf sEntry = "TEMPLATE NAME" Then
                ' The stored value of this row is not read; whenever the row exists the fixed
                ' label "Help System" is stored, the same value the default step below uses.
                Session(sProjectName & "_prop_TemplateName") = "Help System"
            ElseIf sEntry = "SMTP SERVER" Then
                Session(sProjectName & "_prop_SMTPServer") = dreader("value")
            ElseIf sEntry = "SMTP USERNAME" Then
                Session(sProjectName & "_prop_SMTPUsername") = dreader("value")
            ElseIf sEntry = "SMTP PASSWORD" Then
                Session(sProjectName & "_prop_SMTPPassword") = dreader("value")
            ElseIf sEntry = "SMTP ENABLESSL" Then
                Session(sProjectName & "_prop_SMTPEnableSSL") = dreader("value")
            ElseIf sEntry = "SMTP PORT" Then
                Session(sProjectName & "_prop_SMTPPort") = dreader("value")
            ElseIf sEntry = "FRAMES BROWSER TITLE" Then
                Session(sProjectName & "_prop_FramesBrowserTitle") = dreader("value")
            ElseIf sEntry = "FLAT BROWSER TITLE" Then
                Session(sProjectName & "_prop_FlatBrowserTitle") = dreader("value")
            ElseIf sEntry = "DOCUMENT EXTENSIONS" Then
                Session(sProjectName & "_prop_DocumentExtensions") = dreader("value")
            ElseIf sEntry = "HOSTED ACCOUNT" And UCase(Application("AppName")) = "SOLVEFEN.COM" Then
                Session(sProjectName & "_prop_HostedAccountName") = dreader("value")
            End If
        Loop
        ' For the hosted site the account details are fetched through the engine folder and the
        ' stored account name; the branch is skipped when no account name was stored for this
        ' project.
        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
            If Session(sProjectName & "_prop_HostedAccountName") <> "" Then
                Dim MaxUsers As Integer
                Dim sProduct As String
                Dim sKey As String
                GetAccountInfo(sEnginePAth, Session(sProjectName & "_prop_HostedAccountName"), MaxUsers, sKey, sProduct)
                ' A product name that is empty or "TRIAL" in any case leaves Session("appedition")
                ' untouched, so trial accounts keep whatever edition the session already had.
                If sProduct <> "" And UCase(sProduct) <> "TRIAL" Then
                    Session("appedition") = sProduct
                End If
                Session(sProjectName & "_SubscriptionCode") = sKey
            End If
            ' On the hosted site the three SMTP settings read from the project table are replaced
            ' by fixed values, regardless of what the table held.
            Session(sProjectName & "_prop_SMTPServer") = "smtp.mailhost.example"
            Session(sProjectName & "_prop_SMTPUsername") = "admin@mailhost.example"
            Session(sProjectName & "_prop_SMTPPassword") = "password"
        End If
        ' Defaults are applied only after the whole table has been read, so a value from the
        ' database always wins over them; a missing key compares equal to "" in Visual Basic and
        ' also gets the default.
        If Session(sProjectName & "_prop_HelpFormat") = "" Then
            Session(sProjectName & "_prop_HelpFormat") = "FRAMES"
        End If
        If Session(sProjectName & "_prop_DraftMode") = "" Then
            Session(sProjectName & "_prop_DraftMode") = "off"
        End If
        If Session(sProjectName & "_prop_AllowScripts") = "" Then
            Session(sProjectName & "_prop_AllowScripts") = "False"
        End If
        If Session(sProjectName & "_prop_DefaultCommentStatus") = "" Then
            Session(sProjectName & "_prop_DefaultCommentStatus") = "VISIBLE"
        End If
        If Session(sProjectName & "_prop_TemplateName") = "" Then
            Session(sProjectName & "_prop_TemplateName") = "Help System"
        End If
        If Session(sProjectName & "_prop_FramesBrowserTitle") = "" Then
            Session(sProjectName & "_prop_FramesBrowserTitle") = "[project name] - Powered By [Application Name]"
        End If
        If Session(sProjectName & "_prop_FlatBrowserTitle") = "" Then
            Session(sProjectName & "_prop_FlatBrowserTitle") = "[page name] - [project name]"
        End If
        ' This runs after the defaults on purpose: for a mobile browser it overrides both the skin
        ' and the help format, but only when the project folder has a skin_mobile.htm file.
        If isMobileBrowser() Then
            If System.IO.File.Exists(sProjectPath & "\skin_mobile.htm") = True Then
                Session(sProjectName & "_Prop_defaultskin") = "mobile"
                Session(sProjectName & "_prop_HelpFormat") = "flat"
            End If
        End If
        ' A data\locked.txt file marks the project as locked; this method only ever sets the flag
        ' and never clears it, so it stays for the rest of the session.
        If File.Exists(sProjectPath & "\data\locked.txt") Then
            Session(sProjectName & "_prop_ProjectMode") = "locked"
        End If
        ' Only the reader and command are released; cn belongs to the caller and stays open.
        dreader.Close()
        cmd.Dispose()
    End Sub
    ''' <summary>
    ''' Decides whether the current request comes from a mobile device by trying four independent
    ''' checks on HttpContext.Current, each of which can only set the flag to True. There is no
    ''' early exit, so every check runs even after one has matched. It needs a live request context,
    ''' since HttpContext.Current is used directly.
    ''' </summary>
    Public Function isMobileBrowser() As Boolean
        Dim bIsMobile = False
        'GETS THE CURRENT USER CONTEXT
        Dim context As HttpContext = HttpContext.Current

        'FIRST TRY BUILT IN ASP.NT CHECK
        If context.Request.Browser.IsMobileDevice Then
            bIsMobile = True
        End If
        'THEN TRY CHECKING FOR THE HTTP_X_WAP_PROFILE HEADER
        If context.Request.ServerVariables("HTTP_X_WAP_PROFILE") IsNot Nothing Then
            bIsMobile = True
        End If
        'THEN TRY CHECKING THAT HTTP_ACCEPT EXISTS AND CONTAINS WAP
        If context.Request.ServerVariables("HTTP_ACCEPT") IsNot Nothing AndAlso context.Request.ServerVariables("HTTP_ACCEPT").ToLower().Contains("wap") Then
            bIsMobile = True
        End If
        'THEN TRY CHECKING THE HTTP_USER_AGENT HEADER
        If context.Request.ServerVariables("HTTP_USER_AGENT") IsNot Nothing Then
            'LIST OF ALL MOBILE TYPES, MOSTLY '2' and '3' G PHONES      
            Dim mobiles As String() = New String() {"midp", "j2me", "avant", "docomo", "novarra", "palmos", "palmsource", "240x320", "opwv", "chtml", "pda", "windows ce", "mmp/", "blackberry", "mib/", "symbian", "wireless", "nokia", "hand", "mobi", "phone", "cdm", "up.b", "audio", "SIE-", "SEC-", "samsung", "HTC", "mot-", "mitsu", "sagem", "sony", "alcatel", "lg", "eric", "vx", "NEC", "philips", "mmm", "xx", "panasonic", "sharp", "wap", "sch", "rover", "pocket", "benq", "java", "pt", "pg", "vox", "amoi", "bird", "compal", "kg", "voda", "sany", "kdd", "dbt", "sendo", "sgh", "gradi", "jb", "dddi", "moto", "iphone"}
            'LOOP THROUGH THIS LIST
            For Each s As String In mobiles
                ' Both the agent string and each token are lower-cased, so mixed-case entries such
                ' as "HTC" or "SIE-" still match. The test is a plain substring search, so short
                ' tokens like "lg" or "pt" match anywhere inside the agent string; for example an
                ' agent containing "Mobile" matches "mobi".
                If context.Request.ServerVariables("HTTP_USER_AGENT").ToLower().Contains(s.ToLower()) Then
                    bIsMobile = True
                End If
            Next
        End If
        ' Returns False only when none of the four checks matched.
        Return bIsMobile
    End Function
    ''' <summary>
    ''' Builds the site-wide token table as a String(2, n) array, with row 1 holding token names,
    ''' row 2 their values, and data from column 1. It runs in three stages: fixed system variables
    ''' (when bIncludeSystemVars), user variables from [_Variables] (when bIncludeUserVars), then
    ''' one "translation:&lt;label&gt;" entry for every built-in label. Heavy tokens are only
    ''' rendered when sHTML is empty or contains the token, compared case-insensitively. Otherwise
    ''' the value is the bracketed token itself, so replacing it leaves the text unchanged. The
    ''' function has no As clause, so callers receive the array as Object.
    ''' </summary>
    Public Function GetVariableValues(ByVal sHTML As String, ByVal sProjectPath As String, ByVal sSkinName As String, ByVal Session As HttpSessionState, ByVal Application As HttpApplicationState, ByVal bIncludeSystemVars As Boolean, _
                                      ByVal bIncludeUserVars As Boolean, ByVal sHelpFormat As String, ByVal bForSkin As Boolean, ByRef cn As SqlCeConnection, ByVal Request As System.Web.HttpRequest, ByVal sFilterPageID As String)
        Dim sRetHTML As String
        Dim sAllLabels(,) As String
        Dim i As Integer
        Dim c As Integer
        Dim r As Integer
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sTranslationLabel As String
        ' Starts as a (2, 1) array so UBound(sAllVars, 2) is 1 when system variables are skipped;
        ' user variables then start at column 2 and column 1 stays empty.
        Dim sAllVars(,) As String = New String(2, 1) {}
        ' Both lists start with one unused slot at index 0; real rows are appended from index 1,
        ' which is why the copy loop below runs from 1.
        Dim sVarNames() As String = New String(0) {}
        Dim sVarValues() As String = New String(0) {}
        Dim sModifiedBy As String
        Dim sSQL As String
        Dim sVarName As String
        Dim sVarValue As String
        Dim sProjectName As String
        sRetHTML = ""
        sProjectName = ProjName(sProjectPath)

        If bIncludeSystemVars = True Then
            ' ReDim (2, 32) gives columns 0 to 32. Columns 1 to 17 and 19 to 30 are filled below,
            ' while 18, 31 and 32 stay empty, so with system variables on the first user variable
            ' lands in column 33.
            c = 31
            ReDim sAllVars(2, c + 1)
            sAllVars(1, 1) = "Project Name"
            sAllVars(2, 1) = sProjectName
            sAllVars(1, 2) = "Username"
            sAllVars(2, 2) = Session(sProjectName & "_username")
            sAllVars(1, 3) = "Short Date"
            ' Dates and times use the server's current culture patterns and are taken at the
            ' moment this method runs.
            sAllVars(2, 3) = Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            sAllVars(1, 4) = "Long Date"
            sAllVars(2, 4) = Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern)
            sAllVars(1, 5) = "Short Time"
            sAllVars(2, 5) = Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            sAllVars(1, 6) = "Long Time"
            sAllVars(2, 6) = Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern)
            sAllVars(1, 7) = "Fullname"
            sAllVars(2, 7) = Session(sProjectName & "_fullname")
            sAllVars(1, 8) = "Welcome User"
            ' Must come after columns 2 and 7, because the welcome markup is built from the
            ' username and full name just stored there.
            sAllVars(2, 8) = "<div id=""divwelcome"">" & GetVar_WelcomeUser(Session, sAllVars(2, 2), sAllVars(2, 7), sProjectPath, sSkinName, Request) & "</div>"
            sAllVars(1, 9) = "Application Name Short"
            sAllVars(2, 9) = Application("AppName")
            sAllVars(1, 10) = "Application Name"
            sModifiedBy = Session(sProjectName & "_prop_TemplateName")
            ' The long name joins name, version and edition; for example AppName "X", version "5"
            ' and edition "Pro" give "X 5 - Pro", and " (eval)" is appended when an evaluation
            ' edition is set.
            sAllVars(2, 10) = Application("AppName") & " " & Application("AppVersion") & " - " & Session("appedition")
            If Session("eval_edition") <> "" Then
                sAllVars(2, 10) = sAllVars(2, 10) & " (eval)"
            End If
            sAllVars(1, 11) = "Popular Pages"
            ' CompareMethod.Text makes the search case-insensitive, so "[Popular Pages]" in the
            ' skin matches. "[popular pages]" is not found inside "[popular pages and views]"
            ' because the bracket closes right after "pages", so the two tokens are decided
            ' separately.
            If sHTML = "" Or InStr(sHTML, "[popular Pages]", CompareMethod.Text) > 0 Then
                sAllVars(2, 11) = GetVar_MostPopularPages(sProjectName, sProjectPath, False, sSkinName, Session, Request, sHelpFormat, cn, sFilterPageID)
            Else
                ' Storing the token itself as the value means a later replacement of "[Popular
                ' Pages]" by this value changes nothing, while the database query is avoided.
                sAllVars(2, 11) = "[Popular Pages]"
            End If
            sAllVars(1, 12) = "Popular Pages and Views"
            If sHTML = "" Or InStr(sHTML, "[popular Pages and views]", CompareMethod.Text) > 0 Then
                sAllVars(2, 12) = GetVar_MostPopularPages(sProjectName, sProjectPath, True, sSkinName, Session, Request, sHelpFormat, cn, sFilterPageID)
            Else
                sAllVars(2, 12) = "[Popular Pages and Views]"
            End If
            sAllVars(1, 13) = "Search"
            If sHTML = "" Or InStr(sHTML, "[search]", CompareMethod.Text) > 0 Then
                ' The "parent." prefix decision uses the session's format key, not sHelpFormat;
                ' sHelpFormat only decides whether suggest handlers are added.
                sAllVars(2, 13) = GetVar_Search(Session(sProjectName & "_format"), bForSkin, sHelpFormat)
            Else
                sAllVars(2, 13) = "[Search]"
            End If
            sAllVars(1, 14) = "Index"
            ' The [translation:...] tokens inside these four buttons are replaced near the end of
            ' this method with the project's translated text for Index, Bookmark, Print and Link.
            sAllVars(2, 14) = "<span class=""index_button"" title=""[translation:index]"" onclick=""DisplayIndex()"">[translation:index]</span>"
            sAllVars(1, 15) = "Bookmark"
            sAllVars(2, 15) = "<span class=""bookmark_button"" title=""[translation:bookmark]"" onclick=""addtofav()"">[translation:bookmark]</span>"
            sAllVars(1, 16) = "Print"
            sAllVars(2, 16) = "<span class=""print_button"" title=""[translation:print]"" onclick=""printpage('" & sSkinName & "')"">[translation:print]</span>"
            sAllVars(1, 17) = "Link"
            ' The Link button is only produced for the STATIC format; for any other format the
            ' value is empty, so the [link] token disappears from the output.
            If UCase(sHelpFormat) = "STATIC" Then
                sAllVars(2, 17) = "<span class=""link_button"" title=""[translation:link]"" onclick=""showpageurl()"">[translation:link]</span>"
            Else
                sAllVars(2, 17) = ""
            End If
            sAllVars(1, 19) = "ProjectURL"
            ' The project URL is derived from the URL of the current request, not from
            ' configuration.
            sAllVars(2, 19) = GetVar_ProjectURL(Request, sProjectName)
            sAllVars(1, 20) = "Top Menu"
            If sHTML = "" Or InStr(sHTML, "[top menu]", CompareMethod.Text) <> 0 Then
                sAllVars(2, 20) = GetVar_TopMenu(sProjectPath, sProjectName, sHelpFormat, bForSkin, sFilterPageID, cn, Session)
            Else
                sAllVars(2, 20) = "[top menu]"
            End If
            sAllVars(1, 21) = "Client Login"
            If sHTML = "" Or InStr(sHTML, "[client login]", CompareMethod.Text) <> 0 Then
                sAllVars(2, 21) = GetVar_ClientLogin(sProjectName, Session(sProjectName & "_format"))
            Else
                sAllVars(2, 21) = "[client login]"
            End If
            sAllVars(1, 22) = "Contents Tabs"
            If sHTML = "" Or InStr(sHTML, "[contents tabs]", CompareMethod.Text) <> 0 Then
                sAllVars(2, 22) = GetVar_ContentsTabs()
            Else
                sAllVars(2, 22) = "[contents tabs]"
            End If
            sAllVars(1, 23) = "skin"
            sAllVars(2, 23) = sSkinName
            sAllVars(1, 24) = "expand"
            sAllVars(2, 24) = "<a id=""Link_Expand_All"" href=""#"" onclick=""expand_Toggle_Panels();return false"">[translation:expand all]</a><a id=""Link_Collapse_All"" href=""#"" style=""display:none"" onclick=""collapse_Toggle_Panels();return false;"">[translation:collapse all]</a>"
            sAllVars(1, 25) = "Home"
            If sHTML = "" Or InStr(sHTML, "[home]", CompareMethod.Text) <> 0 Then
                sAllVars(2, 25) = GetVar_Home(cn, sProjectName, bForSkin, Session)
            Else
                sAllVars(2, 25) = "[home]"
            End If
            sAllVars(1, 26) = "Yesterday"
            ' Yesterday is the current time minus one day, formatted with the short date pattern
            ' only.
            sAllVars(2, 26) = Now.AddDays(-1).ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            sAllVars(1, 27) = "Top Menu List"
            If sHTML = "" Or InStr(sHTML, "[top menu list]", CompareMethod.Text) <> 0 Then
                sAllVars(2, 27) = GetVar_TopMenuList(sProjectPath, sProjectName, sHelpFormat, bForSkin, sFilterPageID, cn, Session)
            Else
                sAllVars(2, 27) = "[top menu list]"
            End If
            sAllVars(1, 28) = "Report List"
            If sHTML = "" Or InStr(sHTML, "[Report List]", CompareMethod.Text) <> 0 Then
                sAllVars(2, 28) = GetVar_ReportList(sProjectName, sProjectPath, Request)
            Else
                sAllVars(2, 28) = "[Report List]"
            End If
            sAllVars(1, 29) = "Expand Contents"
            sAllVars(2, 29) = "<span class=""ExpandContentsLink"" onclick=""ExpandContents()"">[translation:expand]</span><span class=""CollapseContentsLink"" onclick=""CollapseContents()"">[translation:collapse]</span>"

            sAllVars(1, 30) = "Language List"
            ' Inserts a Google Translate widget with a fixed list of offered languages; the script
            ' is loaded from Google's public endpoint when the page renders in the browser.
            sAllVars(2, 30) = "<div id=""google_translate_element"" style=""margin-right: 25px;""></div><script>" & _
                "function googleTranslateElementInit() {" & _
                   "new google.translate.TranslateElement({ includedLanguages: 'en,af,sq,ar,hy,az,eu,be,bn,bg,ca,zh-CN,zh-TW,hr,cs,da,nl,eo,et,tl,fi,fr,gl,ka,de,el,gu,ht,iw,hi,hu,is,id,ga,it,ja,kn,ko,la,lv,lt,mk,ms,mt,no,fa,pl,pt,ro,ru,sr,sk,sl,es,sw,sv,ta,te,th,tr,uk,ur,vi,cy,yi', " & _
                   " autoDisplay: false  " & _
                 "}, 'google_translate_element');  } </script><script src=""http://translate.google.com/translate_a/element.js?cb=googleTranslateElementInit""></script>"
        End If

        If bIncludeUserVars = True Then
            ' User variables are read sorted by name, and this table also holds any
            ' "translation:<label>" override rows, which the translation stage below relies on.
            sSQL = "Select * from [_Variables] order by [variable name]"
            cmd = New SqlCeCommand(sSQL, cn)
            dreader = cmd.ExecuteReader
            Do While dreader.Read
                Dim iUbound As Integer
                ' Each row grows both arrays by one with ReDim Preserve, so names and values
                ' always stay at matching indexes.
                iUbound = UBound(sVarNames, 1) + 1
                'ADD ANOTHER ITEM TO THE ARRAY
                ReDim Preserve sVarNames(iUbound)
                ReDim Preserve sVarValues(iUbound)
                sVarNames(iUbound) = dreader("variable name")
                sVarValues(iUbound) = dreader("variable value")
                If Session(sProjectName & "_CustomVar_" & sVarNames(iUbound)) <> "" Then
                    sVarValues(iUbound) = Session(sProjectName & "_CustomVar_" & sVarNames(iUbound))
                End If
                If Request.QueryString(sVarNames(iUbound)) <> "" Then
                    ' Values have three sources in rising priority: table value, then a non-empty
                    ' session override under "_CustomVar_<name>", then a non-empty query-string
                    ' parameter with the same name. For table "red", session "blue" and
                    ' ?Color=green, variable Color ends up "green". Only the query-string value is
                    ' HTML-encoded.
                    sVarValues(iUbound) = HttpUtility.HtmlEncode(Request.QueryString(sVarNames(iUbound)))
                End If
            Loop

            'now loop through all variables, applying the values
            Dim iVar As Integer
            iVar = 0
            ' With an empty [_Variables] table UBound is 0, so this loop does not run and no user
            ' variables are added.
            For i = 1 To UBound(sVarNames, 1)
                sVarName = sVarNames(i)
                sVarValue = sVarValues(i)

                'if a prompt then change to name of variable (displayed as prompt when editing in skin area)
                If UCase(Left(sVarValue, 7)) = "PROMPT:" Then
                    ' A value starting with "PROMPT:" in any case is replaced by the variable's
                    ' own name; for example variable "Customer" with value "prompt:Enter name"
                    ' shows "Customer".
                    sVarValue = sVarName
                End If

                'add this variable to array of all variables for this project
                iVar = UBound(sAllVars, 2) + 1
                ' Each user variable is appended after the current last column, which is 33 for
                ' the first one when system variables are on.
                ReDim Preserve sAllVars(2, iVar)
                sAllVars(1, iVar) = sVarName
                sAllVars(2, iVar) = sVarValue
            Next
            dreader.Close()
            cmd.Dispose()
        End If

        'ADD TRANSLATION FIELDS TO LIST OF VARIABLES
        sAllLabels = GetTranslationLabels()
        Dim bOverRidden As Boolean
        ' Every built-in label is either matched to a user override or added with the label text
        ' as its own value, so each label always has a "translation:" entry afterwards.
        For r = 1 To UBound(sAllLabels, 2)
            ' The label array is sized to column 43 but only columns 1 to 42 are filled, so the
            ' empty last column is skipped here.
            If sAllLabels(1, r) <> "" Then
                sTranslationLabel = sAllLabels(1, r)
                bOverRidden = False
                'SEE IF THIS HAS BEEN OVER-RIDDEN USING [translation:] VARIABLES
                For c = 1 To UBound(sAllVars, 2)
                    ' The override check is case-insensitive, so a user variable
                    ' "Translation:PRINT" overrides the built-in "Print" label.
                    If UCase("translation:" & sTranslationLabel) = UCase(sAllVars(1, c)) Then
                        ' Override values have "<", ">" and "&" each replaced by "?", so a
                        ' translated label cannot inject markup; for example "A & B" becomes "A ?
                        ' B".
                        sAllVars(2, c) = Replace(sAllVars(2, c), "<", "?")
                        sAllVars(2, c) = Replace(sAllVars(2, c), ">", "?")
                        sAllVars(2, c) = Replace(sAllVars(2, c), "&", "?")
                        bOverRidden = True
                    End If
                Next
                'IF NOT FOUND, ADD IT HERE
                If bOverRidden = False Then
                    ' A label without an override gets a new column whose value is the label text
                    ' itself, e.g. name "translation:Print" and value "Print".
                    i = UBound(sAllVars, 2) + 1
                    ReDim Preserve sAllVars(2, i)
                    sAllVars(1, i) = "translation:" & sTranslationLabel
                    sAllVars(2, i) = sTranslationLabel
                End If
            End If
        Next

        ' This final pass depends on the fixed column numbers 14 to 17 used above for Index,
        ' Bookmark, Print and Link; moving those system variables to other columns would break it.
        If bIncludeSystemVars = True Then
            'SET THE DEFAULT VALUES FOR THESE SYSTEM VARIABLES

            For c = 1 To UBound(sAllVars, 2)
                ' Substitutes the translated text into the button markup. The replace is
                ' case-insensitive, and an empty Link value (non-STATIC formats) simply stays
                ' empty.
                If UCase(sAllVars(1, c)) = "TRANSLATION:INDEX" Then sAllVars(2, 14) = Replace(sAllVars(2, 14), "[translation:index]", sAllVars(2, c), , , CompareMethod.Text)
                If UCase(sAllVars(1, c)) = "TRANSLATION:BOOKMARK" Then sAllVars(2, 15) = Replace(sAllVars(2, 15), "[translation:bookmark]", sAllVars(2, c), , , CompareMethod.Text)
                If UCase(sAllVars(1, c)) = "TRANSLATION:PRINT" Then sAllVars(2, 16) = Replace(sAllVars(2, 16), "[translation:print]", sAllVars(2, c), , , CompareMethod.Text)
                If UCase(sAllVars(1, c)) = "TRANSLATION:LINK" Then sAllVars(2, 17) = Replace(sAllVars(2, 17), "[translation:link]", sAllVars(2, c), , , CompareMethod.Text)
            Next
        End If

        ' Returned as a (2, n) array: row 1 names, row 2 values, column 0 unused.
        Return sAllVars
    End Function
    ''' <summary>
    ''' Returns help text for a variable name, matched case-insensitively. Some entries apply only
    ''' to skins (bForSkin True) and "EXPAND" only to pages (bForSkin False). When a name matches
    ''' nothing, or only the wrong bForSkin case, the result is Nothing.
    ''' </summary>
    Public Function GetVarDesc(ByVal sVarName As String, ByVal bForSkin As Boolean) As String
        Dim sVarDesc As String
        If UCase(sVarName) = "PROJECT NAME" Then
            sVarDesc = "Displays the current project name."
        ElseIf UCase(sVarName) = "USERNAME" Then
            sVarDesc = "Displays the current username. Username is shown as 'public' if not logged in. Example: JSmith"
        ElseIf UCase(sVarName) = "SHORT DATE" Then
            sVarDesc = "Displays the current date. The format is based on server regional settings. Example: 11/21/2014"
        ElseIf UCase(sVarName) = "LONG DATE" Then
            sVarDesc = "Displays a long date. The format is based on regional settings. Example: Monday, November 21, 2014"
        ElseIf UCase(sVarName) = "SHORT TIME" Then
            sVarDesc = "Displays the current time. Example: 12:18 PM"
        ElseIf UCase(sVarName) = "LONG TIME" Then
            sVarDesc = "Displays the current time in long format. Example: 12:18:25 PM"
        ElseIf UCase(sVarName) = "FULLNAME" Then
            sVarDesc = "Displays the name of the current user that is logged in. Example: John Smith"
        ElseIf UCase(sVarName) = "WELCOME USER" And bForSkin = True Then
            sVarDesc = "Displays tools, publish and skin buttons. Usually inserted into a skin."
        ElseIf UCase(sVarName) = "APPLICATION NAME SHORT" Then
            sVarDesc = "Displays Application short name. Example: SolveFen"
        ElseIf UCase(sVarName) = "APPLICATION NAME" Then
            sVarDesc = "Displays Application long name. Example: SolveFen XX - Enterprise Edition"
        ElseIf UCase(sVarName) = "POPULAR PAGES" Then
            sVarDesc = "Displays a list of the top 10 most viewed pages"
        ElseIf UCase(sVarName) = "POPULAR PAGES AND VIEWS" Then
            sVarDesc = "Displays a list of the top 10 most viewed pages in a table format."
        ElseIf UCase(sVarName) = "SEARCH" Then
            sVarDesc = "Displays a search textbox. Can be inserted into skins and pages."
        ElseIf UCase(sVarName) = "INDEX" And bForSkin = True Then
            sVarDesc = "Displays a link to the keyword index. Can be inserted into skins, but not pages."
        ElseIf UCase(sVarName) = "BOOKMARK" And bForSkin = True Then
            sVarDesc = "Displays a link which allows users to bookmark the current page. Can only be inserted into skins."
        ElseIf UCase(sVarName) = "PRINT" And bForSkin = True Then
            sVarDesc = "Displays a link which allows users to print the current page. Can only be inserted into skins."
        ElseIf UCase(sVarName) = "LINK" And bForSkin = True Then
            sVarDesc = "Displays the url for the current page. Can only be inserted into skins."
        ElseIf UCase(sVarName) = "PROJECTURL" Then
            sVarDesc = "Displays the full URL for the current project."
        ElseIf UCase(sVarName) = "TOP MENU" And bForSkin = True Then
            sVarDesc = "Generates a menu from the top level folders and pages in the contents. Can only be inserted into skins."
        ElseIf UCase(sVarName) = "CLIENT LOGIN" Then
            sVarDesc = "Displays username prompt. Can be inserted into pages and skins."
        ElseIf UCase(sVarName) = "CONTENTS TABS" And bForSkin = True Then
            sVarDesc = "Displays 'contents', 'search' and 'index' tabs. Can only be inserted into skins."
        ElseIf UCase(sVarName) = "SKIN" Then
            sVarDesc = "Displays the current skin name."
        ElseIf UCase(sVarName) = "EXPAND" And bForSkin = False Then
            sVarDesc = "When clicked, all toggle panels on the page are expanded."
        ElseIf UCase(sVarName) = "BREADCRUMBS" Then
            sVarDesc = "Displays breadcrumb links for the current page."
        ElseIf UCase(sVarName) = "CHILD PAGE LIST" Then
            sVarDesc = "Lists child pages of the current page (if any)."
        ElseIf UCase(sVarName) = "CHILD ICON LIST" Then
            sVarDesc = "Lists child pages of the current page (with large icons)."
        ElseIf UCase(sVarName) = "SIBLING PAGE LIST" Then
            sVarDesc = "Lists pages at the same level as the current page."
        ElseIf UCase(sVarName) = "SIBLING ICON LIST" Then
            sVarDesc = "Lists pages at the same level as the current page (with large icons)."
        ElseIf UCase(sVarName) = "MENU" Then
            sVarDesc = "Displays all pages in the contents in a menu format."
        ElseIf UCase(sVarName) = "ARTICLE DETAILS" Then
            sVarDesc = "Displays a table showing page views, author, date created and date modified."
        ElseIf UCase(sVarName) = "PAGE NAME" Then
            sVarDesc = "Displays the current page name."
        ElseIf UCase(sVarName) = "PAGE VIEWS" Then
            sVarDesc = "Displays the number of page views for the current page."
        ElseIf UCase(sVarName) = "AUTHOR" Then
            sVarDesc = "Displays the username of the person that created the page."
        ElseIf UCase(sVarName) = "DATE CREATED" Then
            sVarDesc = "Displays the date that the page was created."
        ElseIf UCase(sVarName) = "DATE MODIFIED" Then
            sVarDesc = "Displays the date that the page was last modified."
        ElseIf UCase(sVarName) = "MODIFIED_BY" Then
            sVarDesc = "Displays the username of the person that last modified the page."
        ElseIf UCase(sVarName) = "PARENT PAGE LINK" Then
            sVarDesc = "Displays the link for the parent page. If there is no parent, the home page is loaded."
        ElseIf UCase(sVarName) = "POPULAR CHILD PAGES" Then
            sVarDesc = "Displays the top 10 most viewed child pages."
        ElseIf UCase(sVarName) = "COMMENTS" Then
            sVarDesc = "Allows readers to view and submit comments. "
        ElseIf UCase(sVarName) = "PAGE URL" Then
            sVarDesc = "Displays the full URL of the current page."
        ElseIf UCase(sVarName) = "CHILD MENU" Then
            sVarDesc = "Lists the child folders and pages in a menu format."
        ElseIf UCase(sVarName) = "WAS THIS HELPFUL" Then
            sVarDesc = "Asks the reader if the page was helpful and allows them to add a comment."
        ElseIf UCase(sVarName) = "PAGE ID" Then
            sVarDesc = "Displays the ID of the page."
        ElseIf UCase(sVarName) = "NEXT PAGE" Then
            sVarDesc = "Displays a link to the next page in the contents."
        ElseIf UCase(sVarName) = "PREVIOUS PAGE" Then
            sVarDesc = "Displays a link to the previous page in the contents."
        ElseIf UCase(sVarName) = "NEXT PAGEID" Then
            sVarDesc = "Displays the ID of the next page in the contents."
        ElseIf UCase(sVarName) = "PREVIOUS PAGEID" Then
            sVarDesc = "Displays the ID of the previous page in the contents."
        ElseIf UCase(sVarName) = "HOME" Then
            sVarDesc = "Displays a link to the start page. By default shows 'Home' but can be styled to display an image."
        End If
        Return sVarDesc
    End Function
    ''' <summary>
    ''' Builds the page-level token table for one page as a fixed String(2, 26) array in the same
    ''' name/value layout as GetVariableValues. A page ID of the form "project:id" from another
    ''' project folder is resolved against that project's database through a second connection,
    ''' opened here and closed at the end. Details, views and rating use that connection, while the
    ''' other lists use the contents XML and the caller's connection. Most tokens are only rendered
    ''' when the HTML contains them.
    ''' </summary>
    Public Function GetPageVariableValues(ByVal sHTML As String, ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sPageID As String, ByVal sPageName As String, ByVal sContentsXML As String, ByVal Session As HttpSessionState, _
                                          ByVal sHelpFormat As String, ByRef cn As SqlCeConnection, ByVal Request As System.Web.HttpRequest)
        Dim sAllVars(,) As String = New String(2, 1) {}
        Dim dtCreated As Date
        Dim dtModified As Date
        Dim sCreatedBy As String = Nothing
        Dim sModifiedBy As String = Nothing
        Dim iPos As Integer
        Dim sViews As String = Nothing
        Dim cn2 As SqlCeConnection
        Dim sPageID_Project As String
        Dim sPageID_ID As String
        ' Same derivation as in GetProjProperties: removes "\" plus the project name to get the
        ' folder holding all projects, which assumes sProjectPath ends with a separator.
        Dim sProjectRootPath = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        iPos = InStr(sPageID, ":")
        ' The "EXTERNAL:" prefix is excluded case-insensitively. For "manual:p12" the project part
        ' is "manual" and the ID part is "p12"; when no folder "manual" exists under the root both
        ' parts are cleared and the full ID is used with the local connection.
        If iPos > 0 And Left(UCase(sPageID), 9) <> "EXTERNAL:" Then
            sPageID_Project = Mid(sPageID, 1, iPos - 1)
            If Directory.Exists(sProjectRootPath & sPageID_Project) Then
                sPageID_ID = Mid(sPageID, iPos + 1)
                ' cn2 is only opened when the project folder exists, and the same non-empty
                ' sPageID_Project test guards its later use and its Close.
                cn2 = New SqlCeConnection("Data Source = " & sProjectRootPath & sPageID_Project & "\data\project.sdf")
                cn2.Open()
            Else
                sPageID_Project = ""
                sPageID_ID = ""
            End If
        End If

        ' All 26 columns are allocated up front; every one is filled below, either with a value or
        ' with its own token text.
        ReDim sAllVars(2, 26)


        ' One database read serves all six date, author and details tokens; when none of them is
        ' present, the date variables keep the default Date value and are still formatted into
        ' columns 11 and 12.
        If InStr(sHTML, "[page views]", CompareMethod.Text) <> 0 Or _
            InStr(sHTML, "[date created]", CompareMethod.Text) <> 0 Or _
            InStr(sHTML, "[date modified]", CompareMethod.Text) <> 0 Or _
            InStr(sHTML, "[modified_by]", CompareMethod.Text) <> 0 Or _
            InStr(sHTML, "[article details]", CompareMethod.Text) <> 0 Or _
            InStr(sHTML, "[author]", CompareMethod.Text) <> 0 Then
                If sPageID_Project = "" Then
                    ' A local page is looked up by its full ID on the caller's connection, an
                    ' imported page by the bare ID on the imported project's connection.
                    GetVar_PageDetails(sPageID, sProjectPath, dtCreated, dtModified, sCreatedBy, sModifiedBy, cn)
                Else
                    GetVar_PageDetails(sPageID_ID, sProjectPath, dtCreated, dtModified, sCreatedBy, sModifiedBy, cn2)
                End If
        End If

        If InStr(sHTML, "[page views]", CompareMethod.Text) <> 0 Or _
                      InStr(sHTML, "[article details]", CompareMethod.Text) <> 0 Then
            If sPageID_Project = "" Then
                GetVar_PageViews(sPageID, sProjectPath, sViews, cn)
            Else
                GetVar_PageViews(sPageID_ID, sProjectPath, sViews, cn2)
            End If
        End If

        sAllVars(1, 1) = "Breadcrumbs"
        ' Breadcrumbs and the list tokens below always use the full page ID and this project's
        ' contents XML, even for imported pages.
        If InStr(sHTML, "[Breadcrumbs]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 1) = GetVar_BreadCrumbs(sPageID, sProjectPath, sContentsXML, sHelpFormat, cn)
        Else
            sAllVars(2, 1) = "[breadcrumbs]"
        End If
        sAllVars(1, 2) = "Child Page List"
        If InStr(sHTML, "[child page list]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 2) = GetVar_ChildPageList(sPageID, sProjectName, sProjectPath, False, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 2) = "[child page list]"
        End If
        sAllVars(1, 3) = "Child Icon List"
        If InStr(sHTML, "[child icon list]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 3) = GetVar_ChildPageList(sPageID, sProjectName, sProjectPath, True, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 3) = "[child icon list]"
        End If
        sAllVars(1, 4) = "Sibling Page List"
        If InStr(sHTML, "[sibling page list]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 4) = GetVar_SiblingPageList(sPageID, sProjectPath, False, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 4) = "[sibling page list]"
        End If
        sAllVars(1, 5) = "Sibling Icon List"
        If InStr(sHTML, "[sibling icon list]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 5) = GetVar_SiblingPageList(sPageID, sProjectPath, True, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 5) = "[sibling icon list]"
        End If
        sAllVars(1, 6) = "Menu"
        If InStr(sHTML, "[menu]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 6) = GetVar_Menu(sPageID, sProjectPath, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 6) = "[menu]"
        End If
        sAllVars(1, 7) = "Article Details"
        If InStr(sHTML, "[Article Details]", CompareMethod.Text) <> 0 Then
            Dim sTable As String
            ' [Article Details] is also in the fetch conditions above, so author, dates and views
            ' are already loaded when this table is built.
            sTable = "<table cellpadding=""4"" cellspacing=""0"" border=""0"" style=""border:1px solid #C4DEF5"">"
            sTable = sTable & "<tr><td colspan=2 bgcolor=#C4DEF5><font face=arial color=#006897><strong>Article Information</strong></font></td></tr>"
            sTable = sTable & "<tr><td>Author:</td><td>" & sCreatedBy & "</td></tr>"
            sTable = sTable & "<tr><td>Created:</td><td>" & dtCreated.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & " " & dtCreated.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern) & "</td></tr>"
            sTable = sTable & "<tr><td>Modified:</td><td>" & dtModified.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & " " & dtModified.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern) & "</td></tr>"
            sTable = sTable & "<tr><td>Views:</td><td>" & sViews & "</td></tr>"
            sTable = sTable & "</table>"

            sAllVars(2, 7) = sTable
        Else
            sAllVars(2, 7) = "[Article Details]"
        End If
        sAllVars(1, 8) = "Page Name"
        ' The page name comes from the caller; an empty name leaves the token unchanged so it
        ' shows as written.
        If sPageName <> "" Then
            sAllVars(2, 8) = sPageName
        Else
            sAllVars(2, 8) = "[Page Name]"
        End If
        sAllVars(1, 9) = "Page Views"
        ' Columns 9 to 13 are always filled from whatever the fetch above produced, even when
        ' their tokens are absent.
        sAllVars(2, 9) = sViews
        sAllVars(1, 10) = "Author"
        sAllVars(2, 10) = sCreatedBy
        sAllVars(1, 11) = "Date Created"
        sAllVars(2, 11) = dtCreated.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & " " & dtCreated.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        sAllVars(1, 12) = "Date Modified"
        sAllVars(2, 12) = dtModified.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & " " & dtModified.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        sAllVars(1, 13) = "Modified_By"
        sAllVars(2, 13) = sModifiedBy
        sAllVars(1, 14) = "Popular Child Pages"
        ' Passing the current page ID as the filter limits popular pages to those under this page
        ' and leaves the page itself out of the list.
        If sHTML = "" Or InStr(sHTML, "[popular Child Pages]", CompareMethod.Text) > 0 Then
            sAllVars(2, 14) = GetVar_MostPopularPages(sProjectName, sProjectPath, False, Session(sProjectName & "_skin"), Session, Request, sHelpFormat, cn, sPageID)
        Else
            sAllVars(2, 14) = "[Popular Child Pages]"
        End If
        sAllVars(1, 15) = "Comments"
        If sHTML = "" Or InStr(sHTML, "[comments]", CompareMethod.Text) > 0 Then
            sAllVars(2, 15) = GetVar_Comments(sProjectPath, sPageID, Session, sHelpFormat, cn)
        Else
            sAllVars(2, 15) = "[Comments]"
        End If
        sAllVars(1, 16) = "Page URL"
        If sHTML = "" Or InStr(sHTML, "[Page URL]", CompareMethod.Text) > 0 Then
            sAllVars(2, 16) = GetVar_PageURL(sProjectName, sPageID, Request)
        Else
            sAllVars(2, 16) = "[Page URL]"
        End If
        sAllVars(1, 17) = "Child Menu"
        If InStr(sHTML, "[child menu]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 17) = GetVar_ChildMenu(sPageID, sProjectPath, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 17) = "[child menu]"
        End If
        sAllVars(1, 18) = "Was This Helpful"
        ' GetVar_WasThisHelpful produces markup only for the DYNAMIC format, so this token renders
        ' empty elsewhere.
        If sHTML = "" Or InStr(sHTML, "[was this helpful]", CompareMethod.Text) > 0 Then
            sAllVars(2, 18) = GetVar_WasThisHelpful(sPageID, sProjectPath, sHelpFormat)
        Else
            sAllVars(2, 18) = "[was this helpful]"
        End If
        sAllVars(1, 19) = "Page ID"
        sAllVars(2, 19) = sPageID
        sAllVars(1, 20) = "Previous Page"
        ' The same two helpers serve the link and the ID forms; the last argument True makes them
        ' return the bare page ID instead of an anchor.
        If sHTML = "" Or InStr(sHTML, "[Previous Page]", CompareMethod.Text) > 0 Then
            sAllVars(2, 20) = GetVar_PreviousPage(sPageID, sContentsXML, sHelpFormat, False)
        Else
            sAllVars(2, 20) = "[Previous Page]"
        End If
        sAllVars(1, 21) = "Next Page"
        If sHTML = "" Or InStr(sHTML, "[Next Page]", CompareMethod.Text) > 0 Then
            sAllVars(2, 21) = GetVar_NextPage(sPageID, sContentsXML, sHelpFormat, False)
        Else
            sAllVars(2, 21) = "[Next Page]"
        End If
        sAllVars(1, 22) = "Previous PageID"
        If sHTML = "" Or InStr(sHTML, "[Previous PageID]", CompareMethod.Text) > 0 Then
            sAllVars(2, 22) = GetVar_PreviousPage(sPageID, sContentsXML, sHelpFormat, True)
        Else
            sAllVars(2, 22) = "[Previous PageID]"
        End If
        sAllVars(1, 23) = "Next PageID"
        If sHTML = "" Or InStr(sHTML, "[Next PageID]", CompareMethod.Text) > 0 Then
            sAllVars(2, 23) = GetVar_NextPage(sPageID, sContentsXML, sHelpFormat, True)
        Else
            sAllVars(2, 23) = "[Next PageID]"
        End If
        sAllVars(1, 24) = "Parent Page Link"
        If InStr(sHTML, "[Parent Page Link]", CompareMethod.Text) <> 0 Then
            sAllVars(2, 24) = GetVar_ParentPageLink(sPageID, sProjectPath, sContentsXML, sHelpFormat, cn)
        Else
            sAllVars(2, 24) = "[parent page link]"
        End If
        sAllVars(1, 25) = "Rate Page"
        If InStr(sHTML, "[Rate Page]", CompareMethod.Text) <> 0 Then
            ' The rating lookup uses the bare ID on the owning project's connection, while the raw
            ' ID with its project prefix goes into the client-side click handler.
            If sPageID_Project = "" Then
                sAllVars(2, 25) = GetVar_RatePage(sPageID, sPageID, cn)
            Else
                sAllVars(2, 25) = GetVar_RatePage(sPageID_ID, sPageID, cn2)
            End If
        Else
            sAllVars(2, 25) = "[Rate Page]"
        End If
        sAllVars(1, 26) = "RootMenu"
        If InStr(sHTML, "[rootmenu]", CompareMethod.Text) <> 0 Then
            ' "root" tells GetVar_Menu to start from the first node in the contents XML, so the
            ' whole run of nodes from the top is rendered.
            sAllVars(2, 26) = GetVar_Menu("root", sProjectPath, sContentsXML, sHelpFormat)
        Else
            sAllVars(2, 26) = "[rootmenu]"
        End If

        ' Only closes the imported connection when one was opened; the caller's cn stays open.
        If sPageID_Project <> "" Then
            'CLOSE THE IMPORTED PROJECT DB CONNECTION
            cn2.Close()
        End If
        Return sAllVars
    End Function
    ''' <summary>
    ''' Reads author, last editor and the two dates of one page from [_HelpPages] through the given
    ''' connection and returns them through the ByRef parameters. When no row matches, the outputs
    ''' keep whatever values the caller passed in.
    ''' </summary>
    Public Sub GetVar_PageDetails(ByVal sPageID_RAW As String, ByVal sProjectPath As String, ByRef dtDateCreated As DateTime, ByRef dtDateModified As DateTime, ByRef sCreatedBy As String, ByRef sModifiedBy As String, ByRef cn As SqlCeConnection)
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sSQL As String
        Dim i As Integer

        Dim sProjectName As String = ProjName(sProjectPath)

        Dim sPageID_Project As String
        Dim sPageID_ID As String
        Dim sProjectRootPath As String
        ' A "project:id" value is split at the first colon, so "manual:p12" is looked up as ID
        ' "p12"; an ID without a colon is used unchanged.
        i = InStr(sPageID_RAW, ":")
        If i > 0 Then
            sPageID_Project = Mid(sPageID_RAW, 1, i - 1)
            sPageID_ID = Mid(sPageID_RAW, i + 1)
            sProjectRootPath = Replace(sProjectPath, "\" & sProjectName, "\" & sPageID_Project)
        Else
            sProjectRootPath = sProjectPath
            sPageID_ID = sPageID_RAW
        End If

        ' Single quotes are doubled so an ID such as O'Brien becomes the literal 'O''Brien' inside
        ' the SQL text.
        sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID_ID, "'", "''") & "'"
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader
        If dreader.Read = True Then
            sCreatedBy = "" & dreader("created by")
            sModifiedBy = "" & dreader("modified by")
            ' IsDate guards against DBNull or unparsable values; in that case the current time is
            ' returned instead of failing.
            If IsDate(dreader("created date")) = True Then
                dtDateCreated = dreader("created date")
            Else
                dtDateCreated = Now
            End If
            If IsDate(dreader("modified date")) = True Then
                dtDateModified = dreader("modified date")
            Else
                dtDateModified = Now
            End If
        End If
        ' The connection stays open; only the reader and the command are released.
        dreader.Close()
        cmd.Dispose()
    End Sub
    ''' <summary>
    ''' Returns the view count of one page as a string through sViews; a DBNull count becomes an
    ''' empty string and a missing row leaves sViews unchanged.
    ''' </summary>
    Public Sub GetVar_PageViews(ByVal sPageID As String, ByVal sProjectPath As String, ByRef sViews As String, ByRef cn As SqlCeConnection)
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sSQL As String = "Select * from [_HelpPages] where id='" & Replace(sPageID, "'", "''") & "'"
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader
        If dreader.Read = True Then
            sViews = "" & dreader("views")
        End If
        dreader.Close()
        cmd.Dispose()
    End Sub
    ''' <summary>
    ''' Finds the node whose Value equals sPageID (case-insensitive) and looks at the very next node
    ''' read. When that node is one level deeper it is the first child, and GetVar_Menu is asked to
    ''' render from it, which yields all children of the page and their descendants. Otherwise a
    ''' fixed "no child pages" text is returned. When the page is not found the result is Nothing.
    ''' </summary>
    Public Function GetVar_ChildMenu(ByVal sPageID As String, ByVal sProjectPath As String, ByVal sContentsXML As String, ByVal sHelpFormat As String) As String
        Dim reader As XmlTextReader = Nothing
        Dim stringReader As StringReader
        Dim sChildCode As String = Nothing
        Dim iDepth As Integer
        Dim sValue As String
        Dim sChildPageID As String

        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" And reader.IsStartElement Then
                sValue = reader.GetAttribute("Value")
                If UCase(sValue) = UCase(sPageID) Then
                    'GET DEPTH OF THIS NODE
                    iDepth = reader.Depth
                    'READ ONE MORE NODE
                    reader.Read()
                    'IF DEPTH IS GREATER, THEN THIS IS A CHILD PAGE
                    If reader.Depth = iDepth + 1 Then
                        ' Only the first child's ID is needed, because GetVar_Menu renders that
                        ' child together with its siblings and their subtrees.
                        sChildPageID = reader.GetAttribute("Value")
                        sChildCode = GetVar_Menu(sChildPageID, sProjectPath, sContentsXML, sHelpFormat)
                    Else
                        ' An empty element such as <node ... /> has no children, so the next node
                        ' read is at the same or a shallower depth and this text is returned.
                        sChildCode = "- No child pages found -"
                    End If
                    Exit Do
                End If
            End If
        Loop
        reader.Close()
        Return sChildCode
    End Function
    ''' <summary>
    ''' Renders a table of the nodes around sPageID in two passes over the XML. Pass one records the
    ''' depth of the matching node, and the last match wins. Pass two emits every node at that depth
    ''' or deeper, clearing the output whenever a shallower node appears before the target and
    ''' stopping at the first shallower node after it. The result is the target, its siblings and
    ''' all their descendants under the same parent. If the ID is not found, the depth stays 0 and
    ''' every node is rendered.
    ''' </summary>
    Public Function GetVar_Menu(ByVal sPageID As String, ByVal sProjectPath As String, ByVal sContentsXML As String, ByVal sHelpFormat As String) As String
        Dim reader As XmlTextReader = Nothing
        Dim stringReader As StringReader
        Dim i As Integer
        Dim iParentDepth As Integer
        Dim bFoundParent As Boolean
        Dim sHTML As String = Nothing
        Dim sClassName As String
        Dim sValue As String
        Dim sImage As String
        Dim sText As String
        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        'LOOP THROUGH AND GET THE DEPTH OF THE PARENT
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" And reader.IsStartElement Then
                sValue = reader.GetAttribute("Value")
                ' For "ROOT" the first node's Value becomes the target; sPageID then no longer
                ' equals "ROOT", so only the first node is used.
                If UCase(sPageID) = "ROOT" Then
                    sPageID = sValue
                End If
                If UCase(sValue) = UCase(sPageID) Then
                    'FOUND RECORD FOR THIS PAGEID
                    iParentDepth = reader.Depth
                End If
            End If
        Loop
        reader.Close()
        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" And reader.IsStartElement Then
                ' A shallower node marks the end of a parent's subtree: before the target was seen
                ' the collected rows belonged to another branch and are dropped, after it the menu
                ' is complete.
                If reader.Depth < iParentDepth Then
                    If bFoundParent = True Then Exit Do
                    sHTML = ""
                End If
                If reader.Depth >= iParentDepth Then
                    sValue = reader.GetAttribute("Value")
                    If UCase(sValue) = UCase(sPageID) Then
                        bFoundParent = True
                    End If
                    'OVERRIDE URL WITH EXTERNAL LINK
                    If reader.GetAttribute("externalURL") <> "" Then
                        ' The target test above uses the real page ID, so an external URL only
                        ' replaces the link target, not the matching.
                        sValue = reader.GetAttribute("externalURL")
                    End If
                    sImage = reader.GetAttribute("ImageUrl")
                    ' Without an explicit ImageUrl the icon depends on whether the node has
                    ' children: an empty element is a page, any other is a folder. The image path
                    ' is relative to the output for STATIC and points into the engine folder
                    ' otherwise.
                    If sImage = "" Then
                        If reader.IsEmptyElement Then
                            If UCase(sHelpFormat) = "STATIC" Then
                                sImage = "images/tree_page.png"
                            Else
                                sImage = "../_engine/images/tree_page.png"
                            End If
                        Else
                            If UCase(sHelpFormat) = "STATIC" Then
                                sImage = "images/tree_openfolder.png"
                            Else
                                sImage = "../_engine/images/tree_openfolder.png"
                            End If
                        End If
                    End If
                    sText = reader.GetAttribute("Text")
                    ' The CSS level is the depth relative to the target plus one, capped at 4; for
                    ' example a grandchild of a sibling (relative depth 2) gets
                    ' "var_menu_node_level3", and anything deeper than 3 gets level4.
                    If reader.Depth - iParentDepth > 3 Then
                        sClassName = "var_menu_node_level4"
                    Else
                        sClassName = "var_menu_node_level" & reader.Depth - iParentDepth + 1
                    End If
                    ' GetHref returns only the opening tag, so the text and "</a>" are appended
                    ' here.
                    sHTML = sHTML & "<tr>" & _
                                    "<td class=""" & sClassName & """>" & _
                                     "<div class=""var_menu_node_text"" style=""background-image:url(" & sImage & ");background-repeat:no-repeat;"">" & _
                                        GetHref(sValue, "", "", sHelpFormat) & _
                                        sText & "</a>" & _
                                    "</div>" & _
                                    "</td>" & _
                                    "</tr>"
                End If

            End If
        Loop
        reader.Close()
        ' The rows are wrapped in the container table even when no node matched, giving an empty
        ' table.
        sHTML = "<table class=""var_menu_container"" border=""0"" cellpadding=""0"" cellspacing=""0"">" & sHTML & "</table>"

        Return sHTML
    End Function
    ''' <summary>
    ''' Lists the pages that share the target's parent, using two passes like GetVar_Menu. Pass one
    ''' records the target's depth. Pass two collects nodes at exactly that depth, clears the list
    ''' when a shallower node appears before the target and stops at the first shallower node after
    ''' it. The target itself is left out, and deeper descendants are ignored.
    ''' </summary>
    Public Function GetVar_SiblingPageList(ByVal sPageID As String, ByVal sProjectPath As String, ByVal bDisplayIcons As Boolean, ByVal sContentsXML As String, ByVal sHelpFormat As String) As String
        Dim reader As XmlTextReader = Nothing
        Dim stringReader As StringReader
        Dim sThisLargeIcon As String
        Dim iParentDepth As Integer
        Dim bMoveToNexLevelUp As Boolean
        Dim sValue As String
        Dim sList As String = Nothing
        Dim sText As String

        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        'LOOP THROUGH AND GET THE DEPTH OF THE PARENT
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If UCase(reader.Name.ToString) = "NODE" Then
                If reader.IsStartElement Then
                    sValue = reader.GetAttribute("Value")
                    ' The last node with a matching Value decides the depth, because the loop does
                    ' not stop at the first match.
                    If UCase(sValue) = UCase(sPageID) Then
                        'FOUND RECORD FOR THIS PAGEID
                        iParentDepth = reader.Depth
                    End If
                End If
            End If
        Loop
        reader.Close()
        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If UCase(reader.Name.ToString) = "NODE" Then
                If reader.IsStartElement Then
                    ' A shallower node closes the current parent's group, so the siblings
                    ' collected so far are either discarded (target not yet seen) or final.
                    If reader.Depth < iParentDepth Then
                        If bMoveToNexLevelUp = True Then Exit Do
                        sList = ""
                    End If
                    ' Only nodes at the target's own depth are listed; children of siblings never
                    ' appear.
                    If reader.Depth = iParentDepth Then
                        sValue = reader.GetAttribute("Value")
                        sThisLargeIcon = reader.GetAttribute("LargeIcon")
                        If reader.GetAttribute("externalURL") <> "" Then
                            sValue = reader.GetAttribute("externalURL")
                        End If
                        sText = reader.GetAttribute("Text")
                        ' The target is skipped but still marks that its group has been found, so
                        ' the next shallower node ends the list.
                        If UCase(sValue) <> UCase(sPageID) Then
                            sList = sList & AddPageToList(sProjectPath, sValue, sText, bDisplayIcons, sThisLargeIcon, sHelpFormat)
                        End If
                        If UCase(sValue) = UCase(sPageID) Then
                            bMoveToNexLevelUp = True
                        End If
                    End If
                End If
            End If
        Loop
        reader.Close()
        ' The icon layout ends with a clearing div so the floated icon panels do not spill into
        ' following content; the plain layout is wrapped in its own container div.
        If bDisplayIcons = True Then
            sList = sList & "<div style=""clear:both;""></div>"
        Else
            sList = "<div class=""var_Sibling_Page_List"">" & sList & "</div>"
        End If
        Return sList
    End Function
    ''' <summary>
    ''' Returns the anchor of the crumb just before the current page by cutting it out of the
    ''' breadcrumb HTML. For crumbs "Home &gt; Parent &gt; Child" the text is cut before the last "
    ''' &gt; &lt;a href=", leaving "...Parent&lt;/a&gt;", and the result starts at the last
    ''' remaining "&lt;a href=". For a top-level page the only earlier crumb is Home, so the Home
    ''' link is returned.
    ''' </summary>
    Public Function GetVar_ParentPageLink(ByVal sPageID As String, ByVal sProjectPath As String, ByVal sContentsXML As String, ByVal sHelpFormat As String, ByRef cn As SqlCeConnection) As String
        Dim sParentHref As String
        Dim iPos As Integer
        Dim sBreadCrumbs As String
        sBreadCrumbs = GetVar_BreadCrumbs(sPageID, sProjectPath, sContentsXML, sHelpFormat, cn)
        ' The search is done on a lower-cased copy so "<A HREF=" also matches; the index it
        ' returns is used on the original string.
        iPos = sBreadCrumbs.ToLower.LastIndexOf("&nbsp;&gt;&nbsp;<a href=")
        sBreadCrumbs = Mid(sBreadCrumbs, 1, iPos)
        ' LastIndexOf is 0-based while Mid is 1-based, hence the + 1 when taking the text from the
        ' last link to the end.
        iPos = sBreadCrumbs.ToLower.LastIndexOf("<a href=")
        sParentHref = Mid(sBreadCrumbs, iPos + 1)
        Return sParentHref
    End Function
    ''' <summary>
    ''' Renders a five-star rating widget for one page from the RateCount and RateScore columns of
    ''' [_HelpPages]. Older databases lacking either column get them added with ALTER TABLE on first
    ''' use. The average rating is drawn as a yellow overlay whose pixel width is stars times 20,
    ''' and five 20-pixel cells pass the chosen star number and the raw ID to client script.
    ''' </summary>
    Public Function GetVar_RatePage(ByVal sPageID As String, ByVal sPageID_RAW As String, ByRef cn As SqlCeConnection) As String
        Dim sHTML As String
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sSQL As String
        Dim iDepth As Integer
        Dim bHasRateCount As Boolean
        Dim bHasRateScore As Boolean
        Dim fRateCount As Single = 0
        Dim fRateScore As Single = 0
        Dim iScore As Integer = 0
        'SEE IF THIS PAGE HAS BEEN RATED
        sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID, "'", "''") & "'"
        ' The same query serves both the schema check and the rating read.
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader


        'UPDATE OLD DATABASE BY ADDING RATING FIELDS IF THEY ARE MISSING
        'CHECK FOR FIELDS
        bHasRateCount = False
        bHasRateScore = False
        ' The reader's column names reveal whether the rating columns exist; the loop counter is
        ' only a column index here.
        For iDepth = 0 To dreader.FieldCount - 1
            If UCase(dreader.GetName(iDepth)) = "RATECOUNT" Then
                bHasRateCount = True
            End If
            If UCase(dreader.GetName(iDepth)) = "RATESCORE" Then
                bHasRateScore = True
            End If
        Next
        ' The reader must be closed before the ALTER TABLE statements can run on the same
        ' connection.
        If bHasRateCount = False Or bHasRateScore = False Then
            dreader.Close()
            cmd.Dispose()
            If bHasRateCount = False Then
                sSQL = "ALTER TABLE [_HelpPages] ADD [RateCount] DOUBLE"
                cmd = New SqlCeCommand(sSQL, cn)
                cmd.ExecuteNonQuery()
            End If
            If bHasRateScore = False Then
                sSQL = "ALTER TABLE [_HelpPages] ADD [RateScore] DOUBLE"
                cmd = New SqlCeCommand(sSQL, cn)
                cmd.ExecuteNonQuery()
            End If
        End If

        ' When RateCount was missing at the start, no rating is read on this call, so the widget
        ' shows zero stars.
        If bHasRateCount = True Then
            'GET TOTAL NUMBER OF RATINGS AND TOTAL NUMBER OF STARS
            If dreader.Read = True Then
                If IsNumeric(dreader("RateCount")) = True Then
                    fRateCount = dreader("RateCount")
                End If
                If IsNumeric(dreader("RateScore")) = True Then
                    fRateScore = dreader("RateScore")
                End If
                'CALCULATE STAR RATING
                If fRateScore > 0 And fRateCount > 0 Then
                    ' The average is rounded to whole stars and scaled to 20 pixels per star; for
                    ' example a score of 13 from 4 ratings gives 3.25, rounded to 3, which is 60
                    ' pixels of the 100-pixel bar.
                    iScore = Math.Round(fRateScore / fRateCount, 0) * 20
                End If
            End If
            dreader.Close()
        End If
        cmd.Dispose()
        sHTML = ""
        ' Three stacked layers: grey stars as the 100 by 18 background, yellow stars clipped to
        ' the score width, and a red layer starting at 1 pixel wide that client script can widen
        ' on hover.
        sHTML = sHTML & "<div style=""width:100px;height:18px;background-image:url(../_engine/images/greystars.png)"">"
        'ORANGE STAR OVERLAY SHOWING RATING
        sHTML = sHTML & "<div id=""divorangestars"" style=""background-image:url(../_engine/images/yellowstars.png);width:" & iScore & "px;height:18px"">"
        'RED STAR OVERLAY SHOWING WHERE THEY RATED (JUST TO SHOW THE POSSIBILITY)
        sHTML = sHTML & "<div id=""divredstars"" style=""background-image:url(../_engine/images/redstars.png);width:1px;height:18px"">"
        ' The tooltip shows the total number of ratings, 0 for unrated pages.
        sHTML = sHTML & "<table id=""tblrate"" style=""width:100px;height:18px"" title=" & Chr(34) & fRateCount & " Ratings" & Chr(34) & " border=""0"" cellpadding=""0"" cellspacing=""0""><tr>"
        ' Hover widths 20 to 100 match stars 1 to 5, which are passed to ProcessStarSelection with
        ' the raw page ID.
        sHTML = sHTML & "<td style=""width:20px;cursor:pointer"" onmouseover=""ShowStarSelection('20')"" onmouseout=""HideStarSelection()"" onclick=""ProcessStarSelection('" & sPageID_RAW & "',1)""></td>"
        sHTML = sHTML & "<td style=""width:20px;cursor:pointer"" onmouseover=""ShowStarSelection('40')"" onmouseout=""HideStarSelection()"" onclick=""ProcessStarSelection('" & sPageID_RAW & "',2)""></td>"
        sHTML = sHTML & "<td style=""width:20px;cursor:pointer"" onmouseover=""ShowStarSelection('60')"" onmouseout=""HideStarSelection()"" onclick=""ProcessStarSelection('" & sPageID_RAW & "',3)""></td>"
        sHTML = sHTML & "<td style=""width:20px;cursor:pointer"" onmouseover=""ShowStarSelection('80')"" onmouseout=""HideStarSelection()"" onclick=""ProcessStarSelection('" & sPageID_RAW & "',4)""></td>"
        sHTML = sHTML & "<td style=""width:20px;cursor:pointer"" onmouseover=""ShowStarSelection('100')"" onmouseout=""HideStarSelection()"" onclick=""ProcessStarSelection('" & sPageID_RAW & "',5)""></td>"
        sHTML = sHTML & "</tr></table>"
        sHTML = sHTML & "</div></div></div>"
        Return sHTML
    End Function
    ''' <summary>
    ''' Lists the direct children of sPageID in one pass: the match sets the wanted depth to its own
    ''' depth plus one. Each later node at that depth is added, and the first shallower node resets
    ''' the wanted depth to 0, which ends the listing. External URLs may contain "[project name]",
    ''' which is replaced with the current project name.
    ''' </summary>
    Public Function GetVar_ChildPageList(ByVal sPageID As String, ByVal sProjectName As String, ByVal sProjectPath As String, ByVal bDisplayIcons As Boolean, ByVal sContentsXML As String, ByVal sHelpFormat As String) As String
        Dim reader As XmlTextReader = Nothing
        Dim stringReader As StringReader
        Dim sThisLargeIcon As String
        Dim iParentDepth As Integer
        Dim sValue As String
        Dim sList As String = Nothing
        Dim sText As String

        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" Then
                If reader.IsStartElement Then
                    sValue = reader.GetAttribute("Value")
                    sThisLargeIcon = reader.GetAttribute("LargeIcon")
                    ' The large-icon attribute is read before this test, so it always belongs to
                    ' the node being processed.
                    If UCase(sValue) = UCase(sPageID) Then
                        'GOT PARENT. NOW LIST ALL CHILDREN (SPECIFIC DEPTH)
                        iParentDepth = reader.Depth + 1
                    Else
                        ' Grandchildren are deeper than the wanted depth and fall through both
                        ' branches, so only direct children are listed.
                        If reader.Depth = iParentDepth Then
                            sText = reader.GetAttribute("Text")

                            sValue = reader.GetAttribute("Value")
                            'OVERRIDE URL WITH EXTERNAL LINK
                            If reader.GetAttribute("externalURL") <> "" Then
                                sValue = reader.GetAttribute("externalURL")
                                'CHECK FOR PROJECTNAME VARIABLE IN URL IN CASE OF SOLVEFEN.COM ADMIN AREA
                                sValue = Replace(sValue, "[project name]", sProjectName, 1, -1, CompareMethod.Text)
                            End If

                            sList = sList & AddPageToList(sProjectPath, sValue, sText, bDisplayIcons, sThisLargeIcon, sHelpFormat)
                        ElseIf reader.Depth < iParentDepth Then
                            ' Setting the wanted depth to 0 stops further matches once the
                            ' parent's subtree has ended.
                            iParentDepth = 0
                        End If
                    End If
                End If
            End If
        Loop
        reader.Close()
        ' As in the sibling list, icons get a trailing clearing div and the plain list gets a
        ' wrapper div.
        If bDisplayIcons = True Then
            sList = sList & "<div style=""clear:both;""></div>"
        Else
            sList = "<div class=""var_Child_Page_List"">" & sList & "</div>"
        End If
        Return sList
    End Function
    ''' <summary>
    ''' Builds a "Home &gt; ... &gt; page" trail by walking the contents XML in order and
    ''' remembering, per depth, the link of the latest node seen at that depth. At each node the
    ''' trail is rebuilt from depth 1 to the node's depth, so entries from earlier branches are
    ''' overwritten or ignored. The walk stops at the target. The Home link points to the first node
    ''' and uses the "Home" translation. If the target is never found, the trail of the last node in
    ''' the document is returned.
    ''' </summary>
    Public Function GetVar_BreadCrumbs(ByVal sPageID As String, ByVal sProjectPath As String, ByVal sContentsXML As String, ByVal sHelpFormat As String, ByRef cn As SqlCeConnection) As String
        Dim reader As XmlTextReader = Nothing
        Dim stringReader As StringReader
        Dim i As Integer
        Dim sLink As String = Nothing
        ' Holds one link per depth for depths 0 to 50.
        Dim dict(50) As String
        Dim sValue As String
        Dim sFirstOne As String = Nothing
        Dim sText As String
        Dim sTranslation As String

        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If UCase(reader.Name) = "NODE" Then
                If reader.IsStartElement Then
                    sValue = reader.GetAttribute("Value")
                    'OVERRIDE URL WITH EXTERNAL LINK
                    If reader.GetAttribute("externalURL") <> "" Then
                        sValue = reader.GetAttribute("externalURL")
                    End If
                    sText = reader.GetAttribute("Text")

                    ' The first node's ID (or the first one after a "[FIRST PAGE]" placeholder)
                    ' becomes the target of the Home link.
                    If sFirstOne = "" Or UCase(sFirstOne) = "[FIRST PAGE]" Then sFirstOne = sValue
                    ' The link stored at a depth replaces any earlier branch's link at the same
                    ' depth.
                    dict(reader.Depth) = GetHref(sValue, "", "", sHelpFormat) & sText & "</a>"
                    sLink = ""
                    ' Rebuilds the trail from depth 1 up to the current node; for a page at depth
                    ' 2 under a folder at depth 1 this gives the folder link, the separator, then
                    ' the page link.
                    For i = 1 To reader.Depth
                        sLink = sLink & dict(i) & "&nbsp;&gt;&nbsp;"
                    Next
                    ' Removes the trailing separator, which is exactly 16 characters long
                    ' ("&nbsp;&gt;&nbsp;").
                    sLink = Left(sLink, Len(sLink) - 16)

                    ' Once the target matches, the trail built for it is kept.
                    If UCase(sPageID) = UCase(sValue) Then Exit Do
                End If
            End If
        Loop
        reader.Close()

        ' The "Home" caption comes from the project's translation override, or "Home" when there
        ' is none.
        sTranslation = GetTranslationValue(sProjectPath, "Home", "Home", cn)
        ' The Home link is always followed by a separator, so even a top-level page shows as "Home
        ' > Page".
        sLink = GetHref(sFirstOne, "", "", sHelpFormat) & sTranslation & "</a>&nbsp;&gt;&nbsp;" & sLink

        sLink = "<span class=""var_breadcrumbs"">" & sLink & "</span>"
        Return sLink
    End Function
    ''' <summary>
    ''' Returns the built-in translatable labels as a (2, 43) array: row 1 is the label, also used
    ''' as the lookup key "translation:&lt;label&gt;" and as its default text, and row 2 is a
    ''' description for editors. Columns 1 to 42 are filled and column 43 is left empty. The
    ''' function has no As clause, so it returns Object.
    ''' </summary>
    Public Function GetTranslationLabels()
        Dim sAllLabels(2, 43) As String
        sAllLabels(1, 1) = "Contents"
        sAllLabels(2, 1) = "Label displayed above contents"
        sAllLabels(1, 2) = "Index"
        sAllLabels(2, 2) = "Label displayed above Keyword Index"
        sAllLabels(1, 3) = "Search Results"
        sAllLabels(2, 3) = "Label displayed above search results"
        sAllLabels(1, 4) = "Print"
        sAllLabels(2, 4) = "Caption of print icon in skin"
        sAllLabels(1, 5) = "Link"
        sAllLabels(2, 5) = "Caption of link icon in skin"
        sAllLabels(1, 6) = "Bookmark"
        sAllLabels(2, 6) = "Caption of bookmark icon in skin"
        sAllLabels(1, 7) = "Page Link"
        sAllLabels(2, 7) = "Page Link dialog heading"
        sAllLabels(1, 8) = "Page URL"
        sAllLabels(2, 8) = "Page link dialog caption"
        sAllLabels(1, 9) = "No Matches found for"
        sAllLabels(2, 9) = "Search - No matches found message"
        sAllLabels(1, 10) = "Add Comment"
        sAllLabels(2, 10) = "Add Comment button caption"
        sAllLabels(1, 11) = "Comment Description"
        sAllLabels(2, 11) = "Add Comment dialog heading"
        sAllLabels(1, 12) = "Personal Comment only visible to"
        sAllLabels(2, 12) = "Comment Dialog option text"
        sAllLabels(1, 13) = "Pending Comment Message"
        sAllLabels(2, 13) = "Displayed if comments are configured to be pending"
        sAllLabels(1, 14) = "Said"
        sAllLabels(2, 14) = "Comment text on page (Admin said:)"
        sAllLabels(1, 15) = "Most Popular Pages"
        sAllLabels(2, 15) = "Text for 'popular pages and views' variable"
        sAllLabels(1, 16) = "Views"
        sAllLabels(2, 16) = "Text for 'popular pages and views' variable"
        sAllLabels(1, 17) = "Username"
        sAllLabels(2, 17) = "Username label for 'client login' variable"
        sAllLabels(1, 18) = "Password"
        sAllLabels(2, 18) = "password label for 'client login' variable"
        sAllLabels(1, 19) = "Login"
        sAllLabels(2, 19) = "Login button caption for 'client login' variable"
        sAllLabels(1, 20) = "Search for"
        sAllLabels(2, 20) = "Search text label"
        sAllLabels(1, 21) = "Condition"
        sAllLabels(2, 21) = "Seach Condition"
        sAllLabels(1, 22) = "Filter"
        sAllLabels(2, 22) = "Seach Filter"
        sAllLabels(1, 23) = "Exact Phrase"
        sAllLabels(2, 23) = "Search Condition Option"
        sAllLabels(1, 24) = "All Words"
        sAllLabels(2, 24) = "Search Condition Option"
        sAllLabels(1, 25) = "Any Words"
        sAllLabels(2, 25) = "Search Condition Option"
        sAllLabels(1, 26) = "Page Names Only"
        sAllLabels(2, 26) = "Search Condition Option"
        sAllLabels(1, 27) = "all sections"
        sAllLabels(2, 27) = "Search Filter Option"
        sAllLabels(1, 28) = "Search"
        sAllLabels(2, 28) = "Search Tab label"
        sAllLabels(1, 29) = "Expand All"
        sAllLabels(2, 29) = "Label for 'Expand' variable"
        sAllLabels(1, 30) = "Collapse All"
        sAllLabels(2, 30) = "Label for 'Expand' variable"
        sAllLabels(1, 31) = "The page '[page]' is locked"
        sAllLabels(2, 31) = "Message that appears when a page is locked."
        sAllLabels(1, 32) = "Yes"
        sAllLabels(2, 32) = "Yes - This information was helpful."
        sAllLabels(1, 33) = "No"
        sAllLabels(2, 33) = "No - This information was not helpful."
        sAllLabels(1, 34) = "Was this information helpful?"
        sAllLabels(2, 34) = "Question to ask if info was helpful."
        sAllLabels(1, 35) = "Please tell us why?"
        sAllLabels(2, 35) = "Ask why the info was helpful or not."
        sAllLabels(1, 36) = "Submit"
        sAllLabels(2, 36) = "Was this helpful - submit button."
        sAllLabels(1, 37) = "Thanks for your feedback."
        sAllLabels(2, 37) = "Displayed after adding 'was this helpful' comment."
        sAllLabels(1, 38) = "Chapter"
        sAllLabels(2, 38) = "Chapter label displayed in PDF table of contents."
        sAllLabels(1, 39) = "Expand"
        sAllLabels(2, 39) = "Label for 'Expand Contents' variable"
        sAllLabels(1, 40) = "Collapse"
        sAllLabels(2, 40) = "Label for 'Expand Contents' variable"
        sAllLabels(1, 41) = "Home"
        sAllLabels(2, 41) = "Label for 'Home' in Breadcrumbs variable"
        sAllLabels(1, 42) = "Record Added Successfully"
        sAllLabels(2, 42) = "Msg displayed after dataset record added"
        Return sAllLabels
    End Function
    ''' <summary>
    ''' Renders the Contents, Index and Search tab strip, with an "up" and a "down" cell per tab of
    ''' which only one is visible. Initially Contents shows its down cell while Index and Search
    ''' show their up cells. The [translation:...] captions are left as tokens for the token tables
    ''' to replace.
    ''' </summary>
    Public Function GetVar_ContentsTabs() As String
        Dim sHTML As String
        sHTML = "<table id=""tblContentsTabs"" cellpadding=""0"" cellspacing=""0"">"
        sHTML = sHTML & "<tr>"
        sHTML = sHTML & "<td id=""tab_contents_up"" class=""tab_contents_up"" style=""display:none"" onclick=""DisplayContents();"">[translation:Contents]</td>"
        sHTML = sHTML & "<td id=""tab_contents_down"" class=""tab_contents_down"" onclick=""DisplayContents()"">[translation:Contents]</td>"
        sHTML = sHTML & "<td class=""tab_spacer""></td>"
        sHTML = sHTML & "<td id=""tab_index_up"" class=""tab_index_up"" onclick=""DisplayIndex()"">[translation:Index]</td>"
        sHTML = sHTML & "<td id=""tab_index_down"" class=""tab_index_down"" style=""display:none"" onclick=""DisplayIndex()"">[translation:Index]</td>"
        sHTML = sHTML & "<td class=""tab_spacer""></td>"
        sHTML = sHTML & "<td id=""tab_search_up"" class=""tab_search_up"" onclick=""DisplaySearchTab()"">[translation:Search]</td>"
        sHTML = sHTML & "<td id=""tab_search_down"" class=""tab_search_down"" style=""display:none"" onclick=""DisplaySearchTab()"">[translation:Search]</td>"
        sHTML = sHTML & "</tr>"
        sHTML = sHTML & "</table>"
        Return sHTML
    End Function
    Public Function GetVar_ClientLogin(ByVal sProjectName As String, ByVal sHelpFormat As String) As String
        ' Embeds the engine's login page in an iframe, passing project name and format in the
        ' query string with the fromvar flag.
        Return "<iframe class=""clientlogin"" src=""../_engine/login.aspx?projectname=" & sProjectName & "&amp;helpformat=" & sHelpFormat & "&amp;fromvar=true"" frameborder=""0"" allowtransparency=""true""></iframe>"
    End Function
    ''' <summary>
    ''' Renders one menu cell per top-level node (depth 1) of a contents XML that has been reduced
    ''' for the current viewer. Each cell is written only when the next top-level node starts, or
    ''' after the loop for the last one. The delay lets the selected state pick up any descendant
    ''' that matches the current page. A cell is highlighted when its own node or any node beneath
    ''' it is the page in Session("&lt;project&gt;_CurrentPageID").
    ''' </summary>
    Public Function GetVar_TopMenu(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sHelpFormat As String, ByVal bForSkin As Boolean, ByVal sFilterPageID As String, ByRef cn As SqlCeConnection, ByVal Session As HttpSessionState) As String
        Dim reader As XmlTextReader = Nothing
        Dim sHTML As String = Nothing
        Dim sClassName As String
        Dim bSelected As Boolean
        Dim sMenuID As String
        Dim arrEmbeddedProjects(0) As String
        Dim sSkin As String
        Dim sValue As String
        Dim sHref As String
        Dim sText As String
        Dim sContentsXML_original As String
        Dim stringReader As StringReader

        ' The skin and current page come from the session, so the menu reflects the page the user
        ' is viewing rather than a parameter.
        sSkin = Session(sProjectName & "_skin")
        sValue = Session(sProjectName & "_CurrentPageID")
        ' The contents are filtered in a fixed order: hidden nodes for this skin, then embedded
        ' projects merged in, then admin nodes removed, then the optional filter page applied.
        sContentsXML_original = GetContentsXML(cn)
        sContentsXML_original = GetXML_noHidden(sContentsXML_original, sSkin)
        sContentsXML_original = getEmbeddedProjects(sProjectPath, sProjectName, sContentsXML_original, arrEmbeddedProjects, Session, False)
        sContentsXML_original = GetXML_noAdmin(sContentsXML_original)
        If sFilterPageID <> "" Then
            sContentsXML_original = GetXML_applyFilter(sContentsXML_original, sFilterPageID)
        End If

        stringReader = New StringReader(sContentsXML_original)
        reader = New XmlTextReader(stringReader)

        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" Then
                If reader.IsStartElement Then
                    'ONLY SHOW TOP MENUS
                    If reader.Depth = 1 Then
                        ' A new top-level node means the previous one is complete, so its cell is
                        ' written with the state collected so far; the spacer goes after each cell
                        ' except the last.
                        If sMenuID <> "" Then
                            sHTML = sHTML & "<td id=""tdmenu_" & sMenuID & """ class=""" & sClassName & """ align=""center"" onclick=""loadpage('" & sMenuID & "','" & sHref & "');"">" & sText & "</td><td class=""menu_spacer""></td>"
                        End If
                        bSelected = False
                        sMenuID = reader.GetAttribute("Value")
                        ' For the STATIC format a "project:id" ID has its colons turned into
                        ' underscores, e.g. "manual:p12" becomes "manual_p12", so it can be used
                        ' in an element ID and file name.
                        If UCase(sHelpFormat) = "STATIC" And InStr(sMenuID, ":") > 0 Then
                            sMenuID = Replace(sMenuID, ":", "_")
                        End If
                        sText = reader.GetAttribute("Text")
                        ' Ampersands in the menu text are escaped so the cell HTML stays
                        ' well-formed.
                        sText = Replace(sText, "&", "&amp;")
                        'OVERRIDE URL WITH EXTERNAL LINK
                        sHref = reader.GetAttribute("externalURL")
                    End If
                    'HILIGHT IF THIS PAGE SELECTED
                    If UCase(reader.GetAttribute("Value")) = UCase(sValue) Then
                        ' This test runs for every node, top-level or not, so selecting any page
                        ' inside a branch highlights that branch's top menu cell.
                        bSelected = True
                    End If
                    If bSelected = True Then
                        sClassName = "menu_selected"
                    Else
                        sClassName = "menu_notselected"
                    End If
                End If
            End If
        Loop
        ' The last top-level node is written after the loop; if no depth-1 node existed, a single
        ' cell with empty text is still produced.
        sHTML = sHTML & "<td id=""tdmenu_" & sMenuID & """ class=""" & sClassName & """ align=""center"" onclick=""loadpage('" & sMenuID & "','" & sHref & "');"">" & sText & "</td>"
        reader.Close()
        'SURROUND IT WITH A SINGLE CELL TABLE
        sHTML = "<table id=""tablemenu_container"" class=""menu_container"" style=""table-layout:fixed"" cellspacing=""0"" cellpadding=""0"" border=""0""><tr>" & sHTML & "</tr></table>"
        ' The cells are returned inside a single-row fixed-layout table.
        Return sHTML
    End Function
    ''' <summary>
    ''' Renders the top-level nodes as options of a select list, using the same delayed-write
    ''' pattern as GetVar_TopMenu so a branch is marked selected when the current page lies anywhere
    ''' inside it. Unlike the top menu, admin nodes are not removed from the contents first.
    ''' </summary>
    Public Function GetVar_TopMenuList(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sHelpFormat As String, ByVal bForSkin As Boolean, ByVal sFilterPageID As String, ByRef cn As SqlCeConnection, ByVal Session As HttpSessionState) As String
        Dim reader As XmlTextReader = Nothing
        Dim sHTML As String = Nothing
        Dim sSelected As String
        Dim bSelected As Boolean
        Dim sMenuID As String
        Dim arrEmbeddedProjects(0) As String
        Dim sSkin As String
        Dim sValue As String
        Dim sHref As String
        Dim sText As String
        Dim sContentsXML_original As String
        Dim stringReader As StringReader

        sSkin = Session(sProjectName & "_skin")
        sValue = Session(sProjectName & "_CurrentPageID")
        sContentsXML_original = GetContentsXML(cn)
        sContentsXML_original = GetXML_noHidden(sContentsXML_original, sSkin)
        ' Embedded projects are merged after hidden nodes are removed, and the filter page is
        ' applied last.
        sContentsXML_original = getEmbeddedProjects(sProjectPath, sProjectName, sContentsXML_original, arrEmbeddedProjects, Session, False)
        If sFilterPageID <> "" Then
            sContentsXML_original = GetXML_applyFilter(sContentsXML_original, sFilterPageID)
        End If

        stringReader = New StringReader(sContentsXML_original)
        reader = New XmlTextReader(stringReader)
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" And reader.IsStartElement Then
                ' Reaching a new top-level node writes the option for the previous one with the
                ' selection state gathered from its whole subtree.
                If reader.Depth = 1 Then
                    If sHref = "" Then
                        sHTML = sHTML & "<option " & sSelected & " value=""" & sMenuID & """>" & sText & "</option>"
                    Else
                        ' Nodes with an external URL carry "id:url" as the option value so the
                        ' change handler gets both the page and the link.
                        sHTML = sHTML & "<option " & sSelected & " value=""" & sMenuID & ":" & sHref & """>" & sText & "</option>"
                    End If

                    bSelected = False
                    sMenuID = reader.GetAttribute("Value")
                    sText = reader.GetAttribute("Text")
                    sText = Replace(sText, "&", "&amp;")
                    'OVERRIDE URL WITH EXTERNAL LINK
                    sHref = reader.GetAttribute("externalURL")

                End If
                ' The comparison with the current page runs for every node, so a selected
                ' descendant marks its top-level option as selected.
                If UCase(reader.GetAttribute("Value")) = UCase(sValue) Then
                    bSelected = True
                End If
                If bSelected = True Then
                    sSelected = "selected=""selected"""
                Else
                    sSelected = ""
                End If
            End If
        Loop
        ' The last top-level option is written after the loop, mirroring the write inside it.
        If sHref = "" Then
            sHTML = sHTML & "<option " & sSelected & " value=""" & sMenuID & """>" & sText & "</option>"
        Else
            sHTML = sHTML & "<option " & sSelected & " value=""" & sMenuID & ":" & sHref & """>" & sText & "</option>"
        End If
        reader.Close()
        'SURROUND IT WITH A SELECT LIST
        sHTML = "<select id=""lstTopMenuList"" onchange=""MenuListSelect()"" class=""TopMenuList"">" & sHTML & "</select>"

        Return sHTML
    End Function
    ''' <summary>
    ''' Lists up to 10 most-viewed pages across this project and its embedded projects. Each project
    ''' database is queried by views in descending order. Pages missing from the filtered contents
    ''' XML or equal to the filter page are skipped, and up to 10 kept rows per project are inserted
    ''' into one list sorted by views. The first 10 entries of that merged list are rendered. With
    ''' bDisplayViews a two-column table with translated headers is produced, otherwise one link per
    ''' line with a views tooltip.
    ''' </summary>
    Public Function GetVar_MostPopularPages(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal bDisplayViews As Boolean, ByVal sSkinName As String, ByVal Session As HttpSessionState, ByVal Request As System.Web.HttpRequest, ByVal sHelpFormat As String, _
                                            ByRef cn As SqlCeConnection, ByVal sFilterPageID As String) As String
        Dim sHTML As String
        Dim cn2 As SqlCeConnection
        Dim cmd2 As SqlCeCommand
        Dim dreader2 As SqlCeDataReader
        Dim sSQL2 As String
        Dim sPageName As String
        Dim sPageID As String
        Dim iRows As Integer
        Dim i As Integer
        Dim v As Integer
        Dim iItem As Integer
        Dim sProjectPath2 As String
        Dim sSkin As String
        Dim arrEmbeddedProjects(0) As String
        Dim sStyle As String
        Dim arrList As New ArrayList
        Dim lViews As Long
        Dim sHeaderText As String
        Dim sViewsText As String
        sHTML = Nothing
        sStyle = Nothing

        'GET PROJECTS FOLDER PATH
        sProjectPath2 = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)

        ' The session skin decides which hidden nodes are removed from the contents used for the
        ' existence check.
        sSkin = Session(sProjectName & "_skin")

        ' Only the table form has headers; both captions come from the project's translation
        ' overrides or fall back to English.
        If bDisplayViews = True Then
            sHeaderText = GetTranslationValue(sProjectPath, "Most Popular Pages", "Most Popular Pages", cn)
            sViewsText = GetTranslationValue(sProjectPath, "Views", "Views", cn)
            sHTML = "<table cellpadding=""4"" cellspacing=""0"" border=""0"" style=""border:1px solid #C4DEF5"">"
            sHTML = sHTML & "<tr>"
            sHTML = sHTML & "<td style=""background-color:#C4DEF5;color:#006897;font-family:arial""><strong>" & sHeaderText & "</strong></td>"
            sHTML = sHTML & "<td style=""background-color:#C4DEF5;color:#006897;font-family:arial""><strong>" & sViewsText & "</strong></td>"
            sHTML = sHTML & "</tr>"
        End If

        Dim sContentsXML_original As String
        ' Embedded projects are merged before hidden nodes and the filter are applied, so the
        ' existence test below covers pages from every included project.
        sContentsXML_original = GetContentsXML(cn)
        sContentsXML_original = getEmbeddedProjects(sProjectPath, sProjectName, sContentsXML_original, arrEmbeddedProjects, Session, False)
        sContentsXML_original = GetXML_noHidden(sContentsXML_original, sSkin)
        If sFilterPageID <> "" Then
            sContentsXML_original = GetXML_applyFilter(sContentsXML_original, sFilterPageID)
        End If

        ' One database per entry in the embedded-project list; entry 0 is opened the same way but
        ' its IDs are used without a project prefix.
        For v = 0 To UBound(arrEmbeddedProjects)
            i = 0
            'PROJECT DB CONNECTION
            cn2 = New SqlCeConnection("Data Source = " & sProjectPath2 & arrEmbeddedProjects(v) & "\data\project.sdf")
            ' Each project's connection is opened, read and closed inside this loop iteration,
            ' separate from the caller's cn.
            cn2.Open()
            'GET ALL PAGES IN DATABASE, SORTED BY VIEWS
            sSQL2 = "Select * from [_HelpPages] where [views]>0 order by [views] DESC"
            ' Pages with no views or NULL views are excluded by the query itself, so never-viewed
            ' pages cannot appear.
            cmd2 = New SqlCeCommand(sSQL2, cn2)
            dreader2 = cmd2.ExecuteReader
            Do While dreader2.Read = True
                'GET FULL ID
                If v = 0 Then
                    ' Pages from embedded projects get "project:id" IDs so links and the existence
                    ' check address the right project.
                    sPageID = "" & dreader2("id")
                Else
                    sPageID = arrEmbeddedProjects(v) & ":" & dreader2("id")
                End If
                'GET PAGE NAME
                sPageName = "" & dreader2("PageName")
                'MAKE SURE PAGE EXISTS
                If InStr(sContentsXML_original, "Value=""" & sPageID & """", CompareMethod.Text) = 0 Then
                    ' The existence check is a case-insensitive text search for Value="<id>" in
                    ' the filtered XML; a page that is hidden, filtered out or deleted clears its
                    ' name and is skipped.
                    sPageName = ""
                Else
                    'GET VIEWS
                    If IsDBNull(dreader2("views")) = False Then
                        lViews = dreader2("views")
                    Else
                        lViews = 0
                    End If
                End If
                ' The filter page itself is never listed, only pages beneath it.
                If sFilterPageID <> "" And UCase(sFilterPageID) = UCase(sPageID) Then sPageName = ""
                If sPageName <> "" Then
                    'ADD TO ARRAYLIST BASED ON # OF VIEWS
                    Dim bInserted As Boolean
                    bInserted = False
                    ' Insertion sort by views: the new entry goes before the first entry with
                    ' fewer views, so ties keep their arrival order. For example views 50 goes
                    ' between existing 80 and 30.
                    For iItem = 0 To arrList.Count - 1
                        'IF VIEWS IS GREATER THAN VIEWS IN ARRAY ITEM, THEN INSERT BEFORE
                        If lViews > GetValueItem("views", arrList(iItem)) Then
                            arrList.Insert(iItem, "views{" & lViews & "}pageid{" & sPageID & "}pagename{" & sPageName & "}")
                            bInserted = True
                            Exit For
                        End If
                    Next
                    ' An entry with no more views than all current entries is appended at the end.
                    If bInserted = False Then arrList.Add("views{" & lViews & "}pageid{" & sPageID & "}pagename{" & sPageName & "}")

                    'ONLY RECORD TOP 10 PER PROJECT
                    i = i + 1
                    ' Only kept rows count towards the limit of 10 per project, so skipped rows do
                    ' not use up places.
                    If i = 10 Then
                        Exit Do
                    End If
                End If
            Loop
            dreader2.Close()
            cmd2.Dispose()
            'CLOSE THE IMPORTED PROJECT DB CONNECTION
            cn2.Close()
        Next
        'NOW GENERATE THE LIST
        i = 0
        ' The merged list is already sorted, so its first 10 entries are the overall top 10.
        For v = 0 To arrList.Count - 1
            lViews = GetValueItem("views", arrList(v))
            sPageID = GetValueItem("pageid", arrList(v))
            sPageName = GetValueItem("pagename", arrList(v))
            If bDisplayViews = True Then
                ' Table rows alternate between two background colours; since the style starts as
                ' Nothing, the first row gets #F8F8F8.
                If UCase(sStyle) = "#F8F8F8" Then
                    sStyle = "#FFFFFF"
                Else
                    sStyle = "#F8F8F8"
                End If
                ' Each row links the page name and shows its view count in a second cell.
                sHTML = sHTML & "<tr style=""background-color:" & sStyle & """><td>" & GetHref(sPageID, "", "", sHelpFormat) & sPageName & "</a></td><td>" & lViews & "</td></tr>"
            Else
                'USE A DIV HERE FOR SKIN FOOTER
                sHTML = sHTML & GetHref(sPageID, lViews & " views", "", sHelpFormat) & sPageName & "</a><br/>"
            End If
            i = i + 1
            'ONLY SHOW TOP 10
            If i = 10 Then
                Exit For
            End If
        Next
        If bDisplayViews = True Then
            sHTML = sHTML & "</table>"
        End If
        ' Without the table form, the result is just the links joined with line breaks, or Nothing
        ' when no page qualified.
        Return sHTML
    End Function
    ''' <summary>
    ''' Renders the search box and button. Inside a FRAMES page (sFormat "FRAMES" and not for a
    ''' skin) the client handlers are called on "parent." so they run in the surrounding frameset.
    ''' The STATIC format gets only the keypress handler, while other formats also get the
    ''' suggestion handlers that drive the hidden divSuggest box.
    ''' </summary>
    Public Function GetVar_Search(ByVal sFormat As String, ByVal bForSkin As Boolean, ByVal sHelpFormat As String) As String
        Dim sSearchFrame As String
        Dim sHTML As String
        ' sSearchFrame stays Nothing otherwise, which concatenates as an empty prefix.
        If UCase(sFormat) = "FRAMES" And bForSkin = False Then
            sSearchFrame = "parent."
        End If
        sHTML = "<table class=""search_container"" cellspacing=""0"" border=""0"" cellpadding=""0"">"
        sHTML = sHTML & "<tr>"
        sHTML = sHTML & "<td class=""search_textbox_cell"">"
        ' Static output has no server to answer suggestions, so only Enter-key handling is wired
        ' there.
        If UCase(sHelpFormat) = "STATIC" Then
            sHTML = sHTML & "<input id=""txtsearch"" class=""search_textbox"" title=""[translation:search]"" onkeypress=""return " & sSearchFrame & "SearchKeyPress(this.value, event);"" />"
        Else
            sHTML = sHTML & "<input id=""txtsearch"" class=""search_textbox"" autocomplete=""off"" title=""[translation:search]"" onkeypress=""return " & sSearchFrame & "SearchKeyPress(this.value, event);"" onkeyup=""" & sSearchFrame & "SearchSuggest(this.value, '" & sSearchFrame & "')"" onmousedown=""this.style.backgroundImage='none'"" onblur=""document.getElementById('divSuggest').style.display='none';""/>"
        End If
        sHTML = sHTML & "<div id=""divSuggest"" class=""search_suggestbox"" style=""display:none""></div>"
        sHTML = sHTML & "</td>"
        ' The button cell reads the textbox by its fixed ID "txtsearch", so only one search box
        ' per document works correctly.
        sHTML = sHTML & "<td class=""search_button_cell"" title=""[translation:search]"" onclick=""" & sSearchFrame & "DisplaySearch(document.getElementById('txtsearch').value,'','')""></td>"
        sHTML = sHTML & "</tr>"
        sHTML = sHTML & "</table>"
        Return sHTML
    End Function
    ''' <summary>
    ''' Returns only the opening &lt;a&gt; tag for a page ID or URL; callers append the link text
    ''' and "&lt;/a&gt;". An ID containing a dot is treated as a ready URL or file name and used as
    ''' is. Otherwise STATIC output links to "&lt;id&gt;.htm", passed through
    ''' ValidateStaticFileName, and other formats link to default.aspx?pageid=&lt;id&gt;.
    ''' </summary>
    Public Function GetHref(ByVal sPageID As String, ByVal sToolTip As String, ByVal sTarget As String, ByVal sHelpFormat As String) As String
        Dim sHref As String
        ' Spaces are encoded first, so "page 1" becomes "page%201" in every link form.
        sPageID = Replace(sPageID, " ", "%20")
        ' Any dot counts, so external URLs and file names pass straight through, and so does a
        ' page ID that happens to contain a dot.
        If InStr(sPageID, ".") > 0 Then
            sHref = "<a href=""" & sPageID & """"
        Else
            If UCase(sHelpFormat) = "STATIC" Then
                Dim sFileString As String
                sFileString = sPageID & ".htm"
                sFileString = ValidateStaticFileName(sFileString)
                sHref = "<a href=""" & sFileString & """"
            Else
                sHref = "<a href=""default.aspx?pageid=" & sPageID & """"
            End If
        End If
        ' The title attribute is always written, with an empty tooltip when none is given.
        sHref = sHref & " title=""" & sToolTip & """"

        If sTarget <> "" Then
            sHref = sHref & " target=""" & sTarget & """"
        End If
        ' The tag is left open for the caller's text.
        sHref = sHref & ">"
        Return sHref
    End Function
    Public Function GetVar_ProjectURL(ByVal Request As HttpRequest, ByVal sProjectName As String) As String
        Dim sURL As String
        Dim sHREF As String
        sURL = Request.Url.AbsoluteUri
        ' Already we are using substring period to get the base url
        sHREF = sURL.Substring(0, sURL.LastIndexOf("/"))
        ' The second cut removes the current project folder, giving the level that holds all
        ' project folders.
        sHREF = sHREF.Substring(0, sHREF.LastIndexOf("/"))
        sHREF = sHREF & "/" & sProjectName & "/default.aspx"
        Return sHREF
    End Function
    ''' <summary>
    ''' Renders the login or welcome area of a skin. An anonymous user (username empty or "public")
    ''' gets a Login link and, while the admin account has no password and the skin is not mobile,
    ''' an edit tip. A logged-in user gets a welcome with the full name and a logout link.
    ''' </summary>
    Public Function GetVar_WelcomeUser(ByVal session As HttpSessionState, ByVal sUserName As String, ByVal sFullName As String, ByVal sProjectPath As String, ByVal sSkin As String, ByVal Request As HttpRequest) As String
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim bHasPassword As String
        bHasPassword = session(sProjectName & "_AdminHasPassword")
        Dim str As String
        Dim sLoginText As String
        ' Passing Nothing makes GetTranslationValue open and close its own connection to the
        ' project database for this one lookup.
        sLoginText = GetTranslationValue(sProjectPath, "Login", "Login", Nothing)
        ' UCase of Nothing is "", so a missing username is also treated as anonymous.
        If UCase(sUserName) = "PUBLIC" Or UCase(sUserName) = "" Then
            str = str & "<a class=""login_link"" href=""#"" onclick=""Login();return false;"">" & sLoginText & "</a>"
            ' The session flag is compared as text, so only a value that reads "TRUE" in any case
            ' hides the tip.
            If UCase(bHasPassword) <> "TRUE" And UCase(session(sProjectName & "_skin")) <> "MOBILE" Then
                str = str & "<div class=""login_tip"" onclick=""window.open('default.aspx?username=admin','_self')""><img src=""../_engine/images/edit.png"" style=""vertical-align:middle;""/>&nbsp;To Edit, login as 'Admin' with no password. --&gt;&nbsp;</div>"
            End If
        Else
            ' The welcome text and "logout" are fixed English, unlike the translated Login
            ' caption.
            str = str & "<span class=""welcome_username"">Welcome " & sFullName & "&nbsp;</span>"
            str = str & " <a class=""login_link"" href=""#"" onclick=""project_logout();return false;"">logout</a>"
        End If
        Return str
    End Function
    Public Function GetVar_PageURL(ByVal sProjectName As String, ByVal sPageID As String, ByVal Request As HttpRequest) As String
        Dim sURL As String
        Dim sHREF As String
        sURL = Request.Url.AbsoluteUri
        ' Already we are using substring period to get the base url
        sHREF = sURL.Substring(0, sURL.LastIndexOf("/"))
        sHREF = sHREF.Substring(0, sHREF.LastIndexOf("/"))
        sHREF = Replace(sHREF, "http://", "", 1, -1, CompareMethod.Text)
        sHREF = sHREF & "/" & sProjectName & "/default.aspx?pageid=" & sPageID
        Return sHREF
    End Function
    ''' <summary>
    ''' Produces one list entry: a plain link plus line break, or an icon panel with an image link
    ''' and a text link. The icon is taken from the project's images folder when the named file
    ''' exists there, otherwise a default page icon is used. sProjectPath must end with a separator
    ''' since "images\" is appended directly.
    ''' </summary>
    Public Function AddPageToList(ByVal sProjectPath As String, ByVal sPageID As String, ByVal sName As String, ByVal bDisplayIcons As Boolean, ByVal sThisLargeIcon As String, ByVal sHelpFormat As String) As String
        Dim sList As String = Nothing
        Dim sIconPath As String
        If bDisplayIcons = False Then
            sList = sList & GetHref(sPageID, "", "", sHelpFormat) & sName & "</a><br>"
        Else
            ' An empty or missing icon name makes the path point at the images folder itself,
            ' which File.Exists reports as not existing, so the default icon is chosen.
            If File.Exists(sProjectPath & "images\" & sThisLargeIcon) = False Then
                sThisLargeIcon = ""
            End If
            If sThisLargeIcon <> "" Then
                sIconPath = "images/" & sThisLargeIcon
            Else
                sIconPath = "images/default_pageicon.png"
            End If
            sList = sList & "<div class=""iconpanel"">"
            sList = sList & "<div align=center>"
            sList = sList & GetHref(sPageID, "", "", sHelpFormat) & "<img src=""" & sIconPath & """ border=""0""></a>"
            sList = sList & "</div>"
            sList = sList & "<div align=center>"
            sList = sList & GetHref(sPageID, "", "", sHelpFormat) & sName & "</a>"
            sList = sList & "</div>"
            sList = sList & "</div>"
        End If
        Return sList
    End Function
    ''' <summary>
    ''' Returns the edition stored in the session as a string, empty when none is set.
    ''' </summary>
    Public Function AppEdition(ByVal sProjectName As String, ByVal Session As HttpSessionState) As String
        Return "" & Session("appedition")
    End Function
    ''' <summary>
    ''' Renders the "Was this helpful?" question with Yes and No cells, each revealing its own
    ''' hidden comment box and hiding the question. Each box's Submit button sends the page ID,
    ''' "yes" or "no", and the typed text to AddHelpfulComment. All captions come from translation
    ''' overrides. Only the DYNAMIC format gets this markup; every other format returns an empty
    ''' string.
    ''' </summary>
    Public Function GetVar_WasThisHelpful(ByVal sPageID As String, ByVal sProjectPath As String, ByVal sHelpFormat As String) As String
        Dim bHTML As String
        bHTML = ""
        If UCase(sHelpFormat) <> "DYNAMIC" Then
            Return ""
        End If
        Dim sHelpfulYes As String
        Dim sHelpfulNo As String
        Dim sHelpFulQuestion As String
        Dim sTellUsWhy As String
        Dim sSubmit As String
        Dim sThankYou As String
        ' Each lookup passes Nothing, so every caption opens and closes its own connection to the
        ' project database.
        sHelpfulYes = GetTranslationValue(sProjectPath, "Yes", "Yes", Nothing)
        sHelpfulNo = GetTranslationValue(sProjectPath, "No", "No", Nothing)
        sHelpFulQuestion = GetTranslationValue(sProjectPath, "Was this information helpful?", "Was this information helpful?", Nothing)
        sTellUsWhy = GetTranslationValue(sProjectPath, "Please tell us why?", "Please tell us why?", Nothing)
        sSubmit = GetTranslationValue(sProjectPath, "Submit", "Submit", Nothing)
        sThankYou = GetTranslationValue(sProjectPath, "Thanks for your feedback.", "Thanks for your feedback.", Nothing)
        bHTML = "<table id=""tblHelpfulMessage"" cellspacing=""1"" cellpadding=""4"">"
        bHTML = bHTML & "<tr>"
        bHTML = bHTML & "<td class=""WasThisHelpful_Label"">" & sHelpFulQuestion & "</td>"
        ' Yes and No only toggle visibility on the client; nothing is recorded until a Submit
        ' button is clicked.
        bHTML = bHTML & "<td class=""WasThisHelpful_Yes"" align=""middle"" onclick=""document.getElementById('tblWasHelpfulComment').style.display='';document.getElementById('tblNotHelpfulComment').style.display='none';document.getElementById('tblHelpfulMessage').style.display='none';"">" & sHelpfulYes & "</td>"
        bHTML = bHTML & "<td class=""WasThisHelpful_No"" align=""middle"" onclick=""document.getElementById('tblWasHelpfulComment').style.display='none';document.getElementById('tblNotHelpfulComment').style.display='';document.getElementById('tblHelpfulMessage').style.display='none';"">" & sHelpfulNo & "</td>"
        bHTML = bHTML & "</tr>"
        bHTML = bHTML & "</table>"
        bHTML = bHTML & "<table id=""tblWasHelpfulComment"" style=""display:none"">"
        bHTML = bHTML & "<tr>"
        bHTML = bHTML & "<td colspan=""2"" class=""WasThisHelpful_Why"">" & sTellUsWhy & "</td>"
        bHTML = bHTML & "</tr>"
        bHTML = bHTML & "<tr>"
        bHTML = bHTML & "<td><textarea id=""txtWasHelpfulComment"" class=""WasHelpfulComment""></textarea></td>"
        bHTML = bHTML & "<td><input class=""WasHelpfulComment_button"" type=""button"" value=""" & sSubmit & """ onclick=""AddHelpfulComment('" & sPageID & "','yes',document.getElementById('txtWasHelpfulComment').value)""/></td>"
        bHTML = bHTML & "</tr>"
        bHTML = bHTML & "</table>"
        bHTML = bHTML & "<table id=""tblNotHelpfulComment"" style=""display:none"">"
        bHTML = bHTML & "<tr>"
        bHTML = bHTML & "<td colspan=""2"" class=""WasThisHelpful_Why"">" & sTellUsWhy & "</td>"
        bHTML = bHTML & "</tr>"
        bHTML = bHTML & "<tr>"
        bHTML = bHTML & "<td><textarea id=""txtNotHelpfulComment"" class=""WasHelpfulComment"" ></textarea></td>"
        bHTML = bHTML & "<td><input class=""WasHelpfulComment_button"" type=""button"" value=""" & sSubmit & """ onclick=""AddHelpfulComment('" & sPageID & "','no',document.getElementById('txtNotHelpfulComment').value)""/></td>"
        bHTML = bHTML & "</tr>"
        bHTML = bHTML & "</table>"
        bHTML = bHTML & "<span id=""spanhelpfulmessage"" style=""font-size:12pt;display:none"">" & sThankYou & "</span>"
        Return bHTML
    End Function
    ''' <summary>
    ''' Renders a page's comment thread plus the add-comment controls for the Enterprise edition
    ''' only. The current user is the project login, or the Windows identity without its domain when
    ''' anonymous. Comments are shown when visible, when personal and written by this user (tagged
    ''' "(personal)"), or always for users with the approve-comments permission. In DYNAMIC format
    ''' approvers also get a status drop-down and a delete icon, and authors can delete their own
    ''' personal comments.
    ''' </summary>
    Public Function GetVar_Comments(ByVal sProjectPath As String, ByVal sPageID As String, ByVal Session As HttpSessionState, ByVal sHelpFormat As String, ByRef cn As SqlCeConnection) As String
        'GET PAGE COMMENTS 
        Dim sList As String
        Dim sAddCommentButton As String
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader
        Dim sSQL As String
        Dim sText As String
        Dim sCommentStatus As String
        Dim sCommentID As String

        'NOT AVAILABLE IN PRO AND STANDARD EDITIONS
        If UCase(Session("appedition")) <> "ENTERPRISE EDITION" Then
            ' Any other edition value, including an empty one, returns an empty string before the
            ' database is touched.
            Return ""
        End If

        Dim sFullname As String
        Dim dDate As Date
        Dim iPosition As Integer
        Dim iList As Integer

        Dim sProjName As String = ProjName(sProjectPath)

        'GET USERNAME. IF PUBLIC, GET DOMAIN USERNAME
        Dim sCurrentUsername As String
        sCurrentUsername = Session(sProjName & "_username")
        ' An anonymous project user falls back to the Windows login name so personal comments can
        ' still be matched to their author.
        If UCase(sCurrentUsername) = "PUBLIC" Or sCurrentUsername = "" Then
            sCurrentUsername = HttpContext.Current.User.Identity.Name.ToString()
            'TRIM OFF DOMAIN
            iPosition = InStr(sCurrentUsername, "\")
            ' Only the part after the first backslash is kept, so "DOMAIN\jsmith" becomes
            ' "jsmith".
            If iPosition > 0 Then
                sCurrentUsername = Mid(sCurrentUsername, iPosition + 1)
            End If
        End If

        Dim sAddpageChapter As String
        Dim sHeader As String
        Dim sCommentKeyword As String
        ' The submit caption reuses the "Submit" translation and opens its own connection because
        ' Nothing is passed, while the other captions use the caller's open connection.
        sAddpageChapter = GetTranslationValue(sProjectPath, "Submit", "Submit", Nothing)
        sHeader = GetTranslationValue(sProjectPath, "Add Comment", "Add Comment", cn)

        sCommentKeyword = GetTranslationValue(sProjectPath, "said", "said", cn)

        ' The page ID has its quotes doubled before it goes into the SQL text.
        sSQL = "Select * from [_Comments] where [pageid]='" & Replace(sPageID, "'", "''") & "'"
        ' Outside DYNAMIC only rows with status "visible" are fetched, so static output never
        ' carries pending, hidden or personal comments.
        If UCase(sHelpFormat) <> "DYNAMIC" Then
            sSQL = sSQL & " and [status] = 'visible'"
        End If

        ' Comments are listed oldest first.
        sSQL = sSQL & " order by [created date]"
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader
        Dim sLinkTarget As String
        If UCase(Session(sProjName & "_format")) = "FRAMES" Then
            sLinkTarget = "parent."
        Else
            sLinkTarget = ""
        End If

        sList = "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0"">"

        Do While dreader.Read = True

            sFullname = "" & dreader("fullname")
            sText = "" & dreader("comment")
            dDate = dreader("created date")

            sCommentStatus = "" & dreader("status")

            sCommentID = dreader("ID")
            ' Windows line breaks in the stored text become <br> so multi-line comments keep their
            ' layout.
            sText = Replace(sText, vbCrLf, "<br>")
            Dim sPendingSelected As String = ""
            Dim sHiddenSelected As String = ""
            Dim sVisibleSelected As String = ""
            Dim sPersonalSelected As String = ""
            ' Exactly one option string gets " Selected " so the status drop-down opens on the
            ' comment's current status; an unknown status selects none.
            If UCase(sCommentStatus) = "PENDING" Then
                sPendingSelected = " Selected "
            ElseIf UCase(sCommentStatus) = "HIDDEN" Then
                sHiddenSelected = " Selected "
            ElseIf UCase(sCommentStatus) = "VISIBLE" Then
                sVisibleSelected = " Selected "
            ElseIf UCase(sCommentStatus) = "PERSONAL" Then
                sPersonalSelected = " Selected "
            End If
            Dim sSimpleDate As String
            ' PDF output shows the full date, because a relative "x days ago" would be wrong once
            ' the document is read later.
            If UCase(sHelpFormat) = "PDF" Then
                sSimpleDate = dDate
            Else
                sSimpleDate = GetSimpleDate(dDate)
            End If

            Dim sStatusOptionsHTML As String = ""
            Dim bHasAuthority As Boolean
            bHasAuthority = False

            Dim bCanDelete As Boolean
            bCanDelete = False

            'ADD STATUS OPTIONS
            If UCase(Session(sProjName & "_perm_approvecomments")) = "TRUE" And UCase(sHelpFormat) = "DYNAMIC" Then
                ' Approvers in DYNAMIC format may change the status and delete any comment.
                bHasAuthority = True
                bCanDelete = True
            End If
            'IF PERSONAL COMMENT FROM THIS USER, ADD THE DELETE ICON
            If UCase(sCommentStatus) = "PERSONAL" And UCase(sCurrentUsername) = UCase(dreader("username")) Then
                ' The author of a personal comment may delete it even without approve permission;
                ' the username test is case-insensitive.
                bCanDelete = True
            End If
            ' The status drop-down calls ChangeCommentStatus with the comment ID on change; its
            ' options are fixed English words.
            If bHasAuthority = True Then
                sStatusOptionsHTML = "<span style=""font-family:'Segoe UI', Arial;font-size:10pt;color:orange; padding-left:10px;padding-right:5px"">Status:</span>"
                sStatusOptionsHTML = sStatusOptionsHTML & "<select id=""lstcommentstatus" & sCommentID & """ onchange=""ChangeCommentStatus('" & sCommentID & "')"" style=""border-width:0px;background-color:transparent; font-family:'Segoe UI', Arial;font-size:10pt;color:orange; padding-top:2px"">"
                sStatusOptionsHTML = sStatusOptionsHTML & "<option" & sPendingSelected & ">Pending</option>"
                sStatusOptionsHTML = sStatusOptionsHTML & "<option" & sVisibleSelected & ">Visible</option>"
                sStatusOptionsHTML = sStatusOptionsHTML & "<option" & sHiddenSelected & ">Hidden</option>"
                sStatusOptionsHTML = sStatusOptionsHTML & "<option" & sPersonalSelected & ">Personal</option>"
                sStatusOptionsHTML = sStatusOptionsHTML & "</select>&nbsp;"
            End If
            If bCanDelete = True Then
                sStatusOptionsHTML = sStatusOptionsHTML & "<img src=""../_engine/images/delete.gif"" style=""cursor:pointer; padding-top:2px"" onclick=""DeleteComment('" & sCommentID & "')"" alt=""Delete Comment"">"
            End If

            'SHOW THIS COMMENT
            Dim bShowThisComment As Boolean
            bShowThisComment = False
            ' Visible comments are shown to everyone.
            If UCase(sCommentStatus) = "VISIBLE" Then
                bShowThisComment = True
            Else
                'SHOW PERSONAL COMMENTS THAT ARE FOR THIS USER
                If UCase(sCommentStatus) = "PERSONAL" And UCase(sCurrentUsername) = UCase(dreader("username")) Then
                    ' A personal comment appears only to its author, with "(personal)" added to
                    ' the displayed name.
                    bShowThisComment = True
                    sFullname = sFullname & " (personal)"
                Else
                    ' Approvers see pending, hidden and other users' personal comments as well.
                    If UCase(Session(sProjName & "_perm_approvecomments")) = "TRUE" Then
                        bShowThisComment = True
                    End If
                End If
            End If

            If bShowThisComment = True Then
                sList = sList & "<tr id=""trComment" & sCommentID & """>"
                sList = sList & "<td style=""width:48px; height:48px;vertical-align:top; padding-top:30px"">"
                ' The avatar path is relative for static output and points into the engine folder
                ' for dynamic and PDF output.
                If UCase(sHelpFormat) <> "DYNAMIC" And UCase(sHelpFormat) <> "PDF" Then
                    sList = sList & "<img src=""images/commentuser.png"" style=""width:48px;height:48px"">"
                Else
                    sList = sList & "<img src=""../_engine/images/commentuser.png"" style=""width:48px;height:48px"">"
                End If
                sList = sList & "</td>"
                sList = sList & "<td style=""vertical-align:top; padding-top:30px; padding-left:12px"">"
                sList = sList & "<span class=""comment_heading"">" & sFullname & "</span>"
                sList = sList & "<span class=""comment_time"" title=""" & dDate & """>" & sSimpleDate & "</span>" & sStatusOptionsHTML
                sList = sList & "<div class=""comment_body"">" & sText & "</div>"
                sList = sList & "</td>"
                sList = sList & "</tr>"
                ' Counts the comments actually shown, which decides whether a second Add Comment
                ' button is placed above the list.
                iList = iList + 1
            End If
        Loop
        sList = sList & "</table>"
        dreader.Close()
        cmd.Dispose()

        'ADD COMMENTING BOX
        Dim sMessage As String

        ' The add-comment controls are built only for the DYNAMIC format.
        If UCase(sHelpFormat) = "DYNAMIC" Then

            Dim sApprove As String

            sAddCommentButton = sAddCommentButton & "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0"">"
            sMessage = GetTranslationValue(sProjectPath, "Pending Comment Message", "Your comment has been submitted, and will be published after being reviewed.", cn)
            sApprove = "false"

            ' An anonymous commenter's comment is sent as needing approval when the project's
            ' default comment status is PENDING; logged-in users always send "false".
            If UCase(Session(sProjName & "_username")) = "PUBLIC" Or Session(sProjName & "_username") = "" Then
                If UCase(Session(sProjName & "_prop_DefaultCommentStatus")) = "PENDING" Then
                    sApprove = "true"
                End If
            End If
            ' The extra top button appears only when more than one comment is shown, so long
            ' threads can be commented on without scrolling down.
            If iList > 1 Then sAddCommentButton = sAddCommentButton & "<tr><td><input type=""button"" class=""AddCommentButton"" onclick=""ShowCommentBox()"" value=""" & sHeader & """/></td></tr>"
            sAddCommentButton = sAddCommentButton & "<tr><td>" & sList & "</td></tr>"
            sAddCommentButton = sAddCommentButton & "<tr><td style=""padding-top:30px"">"
            sAddCommentButton = sAddCommentButton & "<input type=""button"" class=""AddCommentButton"" onclick=""ShowCommentBox()"" value=""" & sHeader & """/>"
            sAddCommentButton = sAddCommentButton & "<table id=""tblCommentWindow"" style=""display:none""><tr>"
            sAddCommentButton = sAddCommentButton & "<td valign=""top""><textarea id=""txtPageCommentBox"" class=""PageCommentBox""></textarea></td>"
            ' The submit button passes the page ID and the approval flag to AddPageComment on the
            ' client.
            sAddCommentButton = sAddCommentButton & "<td valign=""top""><input id=""btnSubmitPageComment"" class=""PageCommentBox_button"" type=""button"" value=""" & sAddpageChapter & """ onclick=""AddPageComment('" & sPageID & "','" & sApprove & "')""/></td>"
            sAddCommentButton = sAddCommentButton & "</tr></table>"
            sAddCommentButton = sAddCommentButton & "</td></tr>"
            sAddCommentButton = sAddCommentButton & "<tr id=""trCommentThankyouMessage"" style=""display:none""><td>" & sMessage & "</td></tr>"
            sAddCommentButton = sAddCommentButton & "</table>"

        End If
        Return sAddCommentButton
    End Function
    ''' <summary>
    ''' Turns a date into a rough relative age by trying ever larger units until one is below its
    ''' threshold: under 60 minutes, 24 hours, 30 days, 8 weeks or 12 months, else years. DateDiff
    ''' counts unit boundaries crossed rather than full units, so 23:00 to 01:00 the next day is 120
    ''' minutes and shows "2 hours ago". A future date gives negative minutes, which are below 60,
    ''' e.g. "-5 minutes ago".
    ''' </summary>
    Public Function GetSimpleDate(ByVal dtDate As Date) As String
        Dim dDate As Date
        dDate = dtDate
        Dim dDateNow As Date
        dDateNow = Now
        Dim lMinutes As Long
        lMinutes = DateDiff("n", dDate, dDateNow)
        Dim sHTML As String
        sHTML = lMinutes.ToString & " minutes ago"
        ' For a comment 20 days old, minutes and hours exceed their limits and the days test
        ' returns "20 days ago".
        If lMinutes < 60 Then Return sHTML
        Dim lHours As Long
        lHours = DateDiff("h", dDate, dDateNow)
        sHTML = lHours.ToString & " hours ago"
        If lHours < 24 Then Return sHTML
        Dim lDays As Long
        lDays = DateDiff("d", dDate, dDateNow)
        sHTML = lDays.ToString & " days ago"
        If lDays < 30 Then Return sHTML
        Dim lWeeks As Long
        ' Weeks follow Visual Basic's default week start, so the count depends on how many week
        ' boundaries lie between the two dates.
        lWeeks = DateDiff("ww", dDate, dDateNow)
        sHTML = lWeeks.ToString & " weeks ago"
        If lWeeks < 8 Then Return sHTML
        Dim lMonths As Long
        lMonths = DateDiff("m", dDate, dDateNow)
        sHTML = lMonths.ToString & " months ago"
        If lMonths < 12 Then Return sHTML
        Dim lYears As Long
        lYears = DateDiff("yyyy", dDate, dDateNow)
        sHTML = lYears.ToString & " years ago"
        Return sHTML
    End Function
    ''' <summary>
    ''' Returns the project's override for a built-in label from the [_variables] row named
    ''' "translation:&lt;label&gt;", or sDefaultValue when no such row exists. When cn is Nothing a
    ''' connection to &lt;project&gt;\data\project.sdf is opened and closed here. Because cn is
    ''' ByRef, a caller variable that was Nothing comes back holding that closed connection object.
    ''' </summary>
    Public Function GetTranslationValue(ByVal sProjectPath As String, ByVal sLabel As String, ByVal sDefaultValue As String, ByRef cn As SqlCeConnection) As String
        Dim cONNECTED As Boolean
        ' The flag means "this call opened the connection", so only a connection created here is
        ' closed at the end.
        If IsNothing(cn) = True Then cONNECTED = True
        If cONNECTED = True Then
            cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
            cn.Open()
        End If

        Dim sTranslation As String
        Dim sSQL As String
        Dim cmd As SqlCeCommand
        Dim dreader As SqlCeDataReader

        ' Quotes in the label are doubled, which matters for labels such as "The page '[page]' is
        ' locked".
        sLabel = Replace(sLabel, "'", "''")
        ' The lookup uses the same table as user variables, so translations and user variables
        ' share one name space.
        sSQL = "Select * from [_variables] where [variable name] = 'translation:" & sLabel & "'"
        cmd = New SqlCeCommand(sSQL, cn)
        dreader = cmd.ExecuteReader
        If dreader.Read = True Then
            sTranslation = dreader("variable value")
        Else
            sTranslation = sDefaultValue
        End If
        dreader.Close()
        cmd.Dispose()
        ' A connection supplied by the caller is left open.
        If cONNECTED = True Then cn.Close()
        Return sTranslation
    End Function
    ''' <summary>
    ''' Handles one user action: looks up the action in the _ActivityLog settings of [_ListItems] to
    ''' decide whether to log it and whom to email. It inserts an [_ActivityLog] row when logging is
    ''' on, and sends an email through the session's SMTP settings when recipients are set. The send
    ''' result is logged as an "Email" action. The SMTP values come from GetProjProperties, which
    ''' must therefore have run for this project in the session.
    ''' </summary>
    Public Sub RecordAction(ByVal sProjectName As String, ByRef cn As SqlCeConnection, ByVal sPageid As String, ByVal sAction As String, ByVal sDesc As String, ByVal Session As HttpSessionState, ByVal Request As HttpRequest)

        Dim sHTML As String
        Dim bLogAction As Boolean = False
        Dim sEmailTo As String = ""
        Dim sSelect As String
        Dim cmd, cmd2 As SqlCeCommand
        Dim dreader, dreader2 As SqlCeDataReader
        Dim sProjectRoot As String = Request.PhysicalApplicationPath
        ' Each action name has its own settings row, whose value packs the switches into one
        ' string.
        sSelect = "Select * from [_ListItems] where dataset='_ActivityLog' and field='" & Replace(sAction, "'", "''") & "'"
        cmd = New SqlCeCommand(sSelect, cn)
        dreader = cmd.ExecuteReader
        If dreader.Read = True Then
            ' The first character of the value switches logging on when it is "1".
            If Left(dreader("value"), 1) = "1" Then
                bLogAction = True
            End If
            'CHECK FOR EMAIL ASWELL
            sEmailTo = "" & dreader("value")
            ' Everything after the first character is the recipient list; for example a value of
            ' just "1" logs without email, while "0" followed by recipients emails without
            ' logging.
            sEmailTo = Mid(sEmailTo, 2)
        End If
        dreader.Close()
        cmd.Dispose()

        Dim sIP As String = Request.UserHostAddress
        Dim sUser As String = Session(sProjectName & "_username")

        ' The log time comes from GETDATE() on the database side; every inserted string has its
        ' quotes doubled.
        If bLogAction = True Then
            'ESCAPE SINGLE QUOTES
            Dim sDescSQL As String = Replace(sDesc, "'", "''")
            ' The description is escaped separately above, then inserted together with page, user,
            ' IP address and action.
            sSelect = "INSERT INTO [_ActivityLog] ([time],[pageid],[user],[IP Address],[action],[description]) SELECT GETDATE(),'" & Replace(sPageid, "'", "''") & "', '" & Replace(sUser, "'", "''") & "','" & Replace(sIP, "'", "''") & "','" & Replace(sAction, "'", "''") & "','" & sDescSQL & "'"
            cmd2 = New SqlCeCommand(sSelect, cn)
            cmd2.ExecuteNonQuery()
            cmd2.Dispose()
        End If
        Dim sError As String
        If sEmailTo <> "" Then
            Dim sHTML2 As String
            Dim sSubject As String
            Dim sEmailFrom As String = ""

            ' An optional "FromEmail" row supplies the sender.
            sSelect = "Select * from [_ListItems] where dataset='_ActivityLog' and field='FromEmail'"
            cmd2 = New SqlCeCommand(sSelect, cn)
            dreader2 = cmd2.ExecuteReader
            If dreader2.Read = True Then
                sEmailFrom = "" & dreader2("value")
            End If
            dreader2.Close()
            cmd2.Dispose()
            ' Without a configured sender the first recipient string doubles as sender.
            If Trim(sEmailFrom) = "" Then
                sEmailFrom = sEmailTo
            End If

            ' The email body comes from an HTML template in the engine folder with [time],
            ' [pageid], [user], [ip address], [action] and [description] replaced
            ' case-insensitively; without the template, body and subject stay unset.
            If System.IO.File.Exists(sProjectRoot & "_engine/System_ActivityEmailTemplate.htm") = True Then
                Dim tr As StreamReader = New StreamReader(sProjectRoot & "_engine/System_ActivityEmailTemplate.htm")
                sHTML = tr.ReadToEnd
                tr.Close()
                sHTML = Replace(sHTML, "[time]", Now, 1, -1, CompareMethod.Text)
                sHTML = Replace(sHTML, "[pageid]", sPageid, 1, -1, CompareMethod.Text)
                sHTML = Replace(sHTML, "[user]", sUser, 1, -1, CompareMethod.Text)
                sHTML = Replace(sHTML, "[ip address]", sIP, 1, -1, CompareMethod.Text)
                sHTML = Replace(sHTML, "[action]", sAction, 1, -1, CompareMethod.Text)
                sHTML = Replace(sHTML, "[description]", sDesc, 1, -1, CompareMethod.Text)
                sSubject = "SolveFen " & sAction
            End If

            ' SendEmail returns an empty string on success and an error text otherwise, which
            ' decides the log description below.
            sError = SendEmail(sEmailTo, sEmailFrom, sSubject, sHTML, Session(sProjectName & "_prop_SMTPServer"), Session(sProjectName & "_prop_SMTPUserName"), Session(sProjectName & "_prop_SMTPPassword"), Session(sProjectName & "_prop_SMTPEnableSSL"), Session(sProjectName & "_prop_SMTPPort"))
            If sError = "" Then
                sAction = "Email"
                sDesc = "Email '" & sSubject & "' successfully sent to " & sEmailTo
            Else
                sAction = "Email"
                sDesc = sError
            End If
            'LOG THAT EMAIL WAS SENT (OR ATTEMPTED AND FAILED)
            sDesc = Replace(sDesc, "'", "''")
            ' The outcome is logged unconditionally, even when logging was switched off for the
            ' original action.
            sSelect = "INSERT INTO [_ActivityLog] ([time],[pageid],[user],[IP Address],[action],[description]) SELECT GETDATE(),'" & Replace(sPageid, "'", "''") & "', '" & Replace(sUser, "'", "''") & "','" & Replace(sIP, "'", "''") & "','" & Replace(sAction, "'", "''") & "','" & sDesc & "'"
            cmd2 = New SqlCeCommand(sSelect, cn)
            cmd2.ExecuteNonQuery()
            cmd2.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Adds one view to a page in [_HelpPages]; an empty page ID does nothing.
    ''' </summary>
    Public Function RecordPageView(ByVal sProjectPath As String, ByVal sPageID As String, ByRef cn As SqlCeConnection) As Boolean
        Dim cmd As SqlCeCommand
        ' The Boolean result is never assigned, so callers get the default value in every case.
        If sPageID = "" Then
            Exit Function
        End If
        Dim sUpdate As String
        'ADD A ZERO WHERE VIEWS IS NULL
        sUpdate = "UPDATE [_HelpPages] SET [views] = 0 WHERE views Is Null AND [ID] = '" & Replace(sPageID, "'", "''") & "'"
        ' SQL arithmetic on NULL yields NULL, so a page that was never viewed is first set to 0;
        ' without this step the increment below would leave its count NULL for ever.
        cmd = New SqlCeCommand(sUpdate, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        'INCREMENT VIEWS
        sUpdate = "UPDATE [_HelpPages] SET [views] = [views]+1 WHERE [id] = '" & Replace(sPageID, "'", "''") & "'"
        ' The increment is a single UPDATE on the database, so the count is raised in place rather
        ' than read and written back.
        cmd = New SqlCeCommand(sUpdate, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Function
    ''' <summary>
    ''' Returns the node that comes before sPageID in document order of the contents XML, either as
    ''' a bare ID (bID True) or as a link with its text. Because the order is the flattened tree, a
    ''' first child's previous is its parent and a folder's previous is the last descendant of the
    ''' preceding branch. The first node has no predecessor and returns itself. Despite its name,
    ''' sNextPageID holds the link text here. The function has no As clause, so it returns Object.
    ''' </summary>
    Public Function GetVar_PreviousPage(ByVal sPageID As String, ByVal sContentsXML As String, ByVal sHelpFormat As String, ByVal bID As Boolean)
        Dim reader As XmlTextReader
        Dim stringReader As StringReader
        ' Empty contents give Nothing without parsing.
        If sContentsXML = "" Then Exit Function
        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Dim sNextPageID As String
        Dim sCurrentPageID As String
        Dim sPreviousPageID As String
        Dim sPreviousPageName As String
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" And reader.IsStartElement Then
                ' The comparison uses the target's real Value; the remembered previous node may
                ' already have been swapped to its external URL.
                If UCase(reader.GetAttribute("Value")) = UCase(sPageID) Then
                    ' No earlier node means the target is the first one, so it links to itself.
                    If sPreviousPageID = "" Then
                        sCurrentPageID = reader.GetAttribute("Value")
                        sNextPageID = reader.GetAttribute("Text")
                        Exit Do
                    Else
                        sCurrentPageID = sPreviousPageID
                        sNextPageID = sPreviousPageName
                        Exit Do
                    End If
                End If
                ' Every start node becomes the previous candidate for the next one, regardless of
                ' depth.
                sPreviousPageID = reader.GetAttribute("Value")
                sPreviousPageName = reader.GetAttribute("Text")
                'OVERRIDE URL WITH EXTERNAL LINK
                If reader.GetAttribute("externalURL") <> "" Then
                    sPreviousPageID = reader.GetAttribute("externalURL")
                End If
            End If
        Loop
        reader.Close()
        ' bID only selects the output form; both forms use the same node.
        If bID = True Then
            Return sCurrentPageID
        Else
            Return GetHref(sCurrentPageID, "", "", sHelpFormat) & sNextPageID & "</a>"
        End If
    End Function
    ''' <summary>
    ''' Returns the first node that follows sPageID in document order, either as a bare ID or as a
    ''' link. The next node can be the page's first child, a sibling or a node in a following
    ''' branch. An external URL replaces the link target. If the target is the last node or is
    ''' absent, the ID and text stay Nothing. The function has no As clause, so it returns Object.
    ''' </summary>
    Public Function GetVar_NextPage(ByVal sPageID As String, ByVal sContentsXML As String, ByVal sHelpFormat As String, ByVal bID As Boolean)
        Dim reader As XmlTextReader
        Dim stringReader As StringReader
        If sContentsXML = "" Then Exit Function
        stringReader = New StringReader(sContentsXML)
        reader = New XmlTextReader(stringReader)
        Dim sNextPageID As String
        Dim sNextPageName As String
        Dim sCurrentPageID As String
        Do While (reader.Read())
            'FIND NODE WITH THIS PAGEID
            If LCase(reader.Name) = "node" And reader.IsStartElement Then
                ' A repeated node with the same Value simply resets the match, so the node after
                ' the last consecutive copy is taken.
                If UCase(reader.GetAttribute("Value")) = UCase(sPageID) Then
                    sCurrentPageID = reader.GetAttribute("Value")
                Else
                    ' Nodes before the match are skipped; the first start node after it ends the
                    ' search.
                    If sCurrentPageID <> "" Then
                        sNextPageID = reader.GetAttribute("Value")
                        sNextPageName = reader.GetAttribute("Text")
                        'OVERRIDE URL WITH EXTERNAL LINK
                        If reader.GetAttribute("externalURL") <> "" Then
                            sNextPageID = reader.GetAttribute("externalURL")
                        End If
                        Exit Do
                    End If
                End If
            End If
        Loop
        reader.Close()
        ' With bID False the link is built even when nothing followed, giving an anchor with no
        ' text.
        If bID = True Then
            Return sNextPageID
        Else
            Return GetHref(sNextPageID, "", "", sHelpFormat) & sNextPageName & "</a>"
        End If
    End Function
    ''' <summary>
    ''' Renders the home button as a div whose click calls loadpage with the start page. The start
    ''' page ID stored in Session is checked against the contents XML read through cn. When
    ''' GetXMLPageID returns an ID that ID is used, otherwise sStartPageName is used. Inside a
    ''' FRAMES page (not a skin) the call goes to "parent." so the frameset loads it.
    ''' </summary>
    Public Function GetVar_Home(ByVal cn As SqlCeConnection, ByVal sProjectName As String, ByVal bForSkin As Boolean, ByVal Session As HttpSessionState) As String
        Dim sContentsXML As String = GetContentsXML(cn)
        Dim sStartPageName As String
        Dim sStartPageURL As String
        Dim sStartPageID_temp As String
        Dim sPageID As String
        Dim sSkinName As String
        Dim sSearchFrame As String
        ' The start page ID comes from the "STARTUP PAGE" property loaded by GetProjProperties.
        sStartPageID_temp = Session(sProjectName & "_prop_StartPageID")
        'CHECK IF STARTPAGEID EXISTS
        sPageID = GetXMLPageID(sStartPageID_temp, sStartPageName, sContentsXML, sStartPageURL)
        ' An empty result from GetXMLPageID falls back to sStartPageName for the loadpage
        ' argument.
        If sPageID <> "" Then
            sStartPageID_temp = sPageID
        Else
            sStartPageID_temp = sStartPageName
        End If
        If bForSkin = False And UCase(Session(sProjectName & "_format")) = "FRAMES" Then
            sSearchFrame = "parent."
        End If
        ' The div has no inner text, so its look depends entirely on the "homelink" CSS class.
        Return "<div class=""homelink"" onclick=""" & sSearchFrame & "loadpage('" & sStartPageID_temp & "')""></div>"
    End Function
    ''' <summary>
    ''' Lists the report files in the engine's reports folder. An .htm report is linked through
    ''' page.aspx with pageid=reports and sys set to the report name, while an .aspx report is
    ''' linked directly with the project name in the query string. Any other file is ignored. With
    ''' no matching files the result is Nothing, and a missing reports folder makes GetFiles throw.
    ''' </summary>
    Public Function GetVar_ReportList(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal Request As HttpRequest) As String
        Dim sHTML As String
        Dim di As System.IO.DirectoryInfo
        Dim sFileName As System.IO.FileInfo
        Dim sEnginePath As String
        ' Same root-path derivation as elsewhere: the project path minus "\" and the project name,
        ' which assumes a trailing separator.
        Dim sProjectRootPAth = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sEnginePath = sProjectRootPAth & "_engine\"
        Dim sReportName As String
        'CLIENT REPORTS
        di = New System.IO.DirectoryInfo(sEnginePath & "reports\")
        ' Files are listed in the order the file system returns them.
        For Each sFileName In di.GetFiles
            ' The extension test is case-insensitive, and the report name is the file name minus
            ' its 4-character extension, e.g. "Usage.htm" gives "Usage".
            If UCase(Right(sFileName.Name, 4)) = ".HTM" Then
                sReportName = Left(sFileName.Name, Len(sFileName.Name) - 4)
                sHTML = sHTML & "<div class=""ReportRow""><a href='page.aspx?pageid=reports&sys=" & sReportName & "'>" & sReportName & "</a></div>"
            ElseIf UCase(Right(sFileName.Name, 5)) = ".ASPX" Then
                ' For .aspx files the 5-character extension is stripped and then added back in the
                ' link path.
                sReportName = Left(sFileName.Name, Len(sFileName.Name) - 5)
                sHTML = sHTML & "<div class=""ReportRow""><a href='../_engine/reports/" & sReportName & ".aspx?projectname=" & sProjectName & "'>" & sReportName & "</a></div>"
            End If
        Next
        Return sHTML
    End Function
End Module
