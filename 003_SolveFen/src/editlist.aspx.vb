Imports System.Web
Imports System.Data.SqlServerCe
Partial Public Class editlist
    Inherits System.Web.UI.Page

    ' Display OK Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Display OK Page
        If Not Page.IsPostBack Then
            DisplayItems()
        End If
    End Sub

    Sub DisplayItems()
        '   Display existing items
        Dim sNewEditContent As String
        '  Check Values
        '  Get projectName
        Dim sProjectName As String = Request.QueryString("projectname")
        ' Pull Project Path
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)
        Dim sProjectPath As String = sProjectsPath & ProjectFolderName(sProjectName) & "\"
        ' Get the Selected Dataset from the calling request 
        Dim sTableName As String = Request.QueryString("dataset")
        ' Get the Selected Field from the calling request 
        Dim sFieldName As String = Request.QueryString("fieldname")
        Dim myConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        '   Open Connection to database
        myConn.Open()

        '   Check to see if the Dataset table already exists
        '   If not def the table
        If Not _Misc.DataTableExists(myConn, "_ListItems") Then
            _Dataset.CreateListItemsTable(myConn)
        End If

        '   Read the list items of the field
        Dim sSQLSelectCmd As String = "Select * from [_ListItems] where [field] = @field and [dataset] = @dataset order by [field], [ID]"
        Dim myCmd As New SqlCeCommand(sSQLSelectCmd, myConn)
        myCmd.Parameters.AddWithValue("@field", If(sFieldName, ""))
        myCmd.Parameters.AddWithValue("@dataset", If(sTableName, ""))
        Dim dr As SqlCeDataReader

        '   Read Table and write to memory
        dr = myCmd.ExecuteReader()

        '   Read each row
        While dr.Read()
            '   Create Edit source
            sNewEditContent = sNewEditContent & dr("value") & Chr(13) & Chr(10)
        End While

        '   Save list
        txtItems.Text = sNewEditContent

        ' Close the Reader
        dr.Close()
        ' Dispose
        myCmd.Dispose()
        ' Close the connection
        myConn.Close()

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        '  Get projectName
        Dim sProjectName As String = Request.QueryString("projectname")
        ' Pull Project Path
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)
        Dim sProjectPath As String = sProjectsPath & ProjectFolderName(sProjectName) & "\"
        ' Get the Selected Dataset from the calling request 
        Dim sTableName As String = Request.QueryString("dataset")
        ' Get the Selected Field from the calling request 
        Dim sFieldName As String = Request.QueryString("fieldname")
        ' Get the edited list items
        Dim sNewEditContent As String = txtItems.Text

        ' Return to caller Script
        Dim sScript As String

        '  Place new code in caller. And destroy this window
        Dim sParent As String
        If UCase(Session(sProjectName & "_format")) = "FRAMES" Then
            sParent = "parent.frame_page."
        Else
            sParent = "parent."
        End If

        sScript = "<SCRIPT type='text/javascript'>"
        If UCase(sFieldName) = "_PAGETYPE" And UCase(sTableName) = "_PAGETYPE" Then
            sScript = sScript & "parent.document.getElementById('lstPageType').length=2;"
        Else
            sScript = sScript & sParent & "document.getElementById('" & HttpUtility.JavaScriptStringEncode(sFieldName) & "').length=2;"
        End If

        '  Create Connection Object
        Dim myConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        '   Open Connection to database
        myConn.Open()

        ' First Delete the entry in the listitems Table
        Dim sSQLDelCmd As String = "Delete from [_ListItems] where [field] = @field and [dataset] = @dataset"
        Dim myDelCmd As New SqlCeCommand(sSQLDelCmd, myConn)
        myDelCmd.Parameters.AddWithValue("@field", If(sFieldName, ""))
        myDelCmd.Parameters.AddWithValue("@dataset", If(sTableName, ""))
        myDelCmd.ExecuteNonQuery()

        Dim iLinefeedStart As Integer
        Dim iLinefeedEnd As Integer
        Dim sThisItem As String
        Dim sThisSafeItem As String

        If Not Trim(sNewEditContent) = "" Then
            sNewEditContent = Chr(13) & Chr(10) & sNewEditContent
            iLinefeedStart = InStr(sNewEditContent, Chr(13) & Chr(10))
            While Not iLinefeedStart = 0
                iLinefeedEnd = InStr(iLinefeedStart + 1, sNewEditContent, Chr(13) & Chr(10))
                If iLinefeedEnd = 0 Then
                    iLinefeedEnd = Len(sNewEditContent) + 1
                End If
                sThisItem = Mid(sNewEditContent, iLinefeedStart + 2, iLinefeedEnd - iLinefeedStart - 2)
                '   SQL Inject check
                If Not UCase(Left(sThisItem, 7)) = "SELECT " Then
                    sThisItem = Left(sThisItem, 100)
                    sThisItem = Replace(sThisItem, "<", "_")
                    sThisItem = Replace(sThisItem, ">", "_")
                    sThisSafeItem = Replace(sThisItem, "'", "''")
                Else
                    ' If is select...
                    sThisSafeItem = sThisItem
                    sThisSafeItem = Replace(sThisItem, "'", "''")
                End If

                If Not Trim(sThisItem) = "" Then

                    ' Second Insert the entry in the listitems Table
                    sSQLDelCmd = "INSERT INTO [_ListItems] ([dataset],[field],[value]) VALUES (@dataset, @field, '" & sThisSafeItem & "')"
                    myDelCmd = New SqlCeCommand(sSQLDelCmd, myConn)
                    myDelCmd.Parameters.AddWithValue("@dataset", If(sTableName, ""))
                    myDelCmd.Parameters.AddWithValue("@field", If(sFieldName, ""))
                    myDelCmd.ExecuteNonQuery()
                    ' Dispose
                    myDelCmd.Dispose()
                    If UCase(sFieldName) = "_PAGETYPE" And UCase(sTableName) = "_PAGETYPE" Then
                        sScript = AddItemtoCode("parent.", sScript, sProjectName, sProjectPath, sThisItem, "lstPageType")
                    Else
                        sScript = AddItemtoCode(sParent, sScript, sProjectName, sProjectPath, sThisItem, HttpUtility.JavaScriptStringEncode(sFieldName))
                    End If
                End If
                iLinefeedStart = InStr(iLinefeedStart + 1, sNewEditContent, Chr(13) & Chr(10))
            End While
        End If
        '  Dispose
        myDelCmd.Dispose()
        '  Close connB
        myConn.Close()

        If UCase(sFieldName) = "_PAGETYPE" And UCase(sTableName) = "_PAGETYPE" Then
            'Javascript Requires date pulled from control not Text
            sScript = sScript & "parent.document.getElementById(""lstPageType"").options.selectedIndex = parent.document.getElementById(""lstPageType"").data;"
        End If

        sScript = sScript & "getRadWindow().close();"
        ' End Script
        sScript = sScript & "</Script>"

        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)

    End Sub

    Public Function AddItemtoCode(ByVal sParent As String, ByVal sCode As String, ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sThisItem As String, ByVal sFieldName As String) As String
        ' Add new option for Code
        Dim sReturnString As String = sCode

        '   Check if Read from a table
        Dim myConnD As SqlCeConnection = Nothing
        Dim myCmdD As SqlCeCommand = Nothing
        On Error GoTo NOTSELECT
        If UCase(Left(sThisItem, 7)) = "SELECT " Then
            myConnD = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
            myConnD.Open()
            '   Create command - Values from the selected Dataset
            Dim sSQLSelectCmd As String = sThisItem
            myCmdD = New SqlCeCommand(sSQLSelectCmd, myConnD)
            Dim dr As SqlCeDataReader
            dr = myCmdD.ExecuteReader()
            '   Read the tables to add
            While dr.Read()

                sReturnString = sReturnString & "sitem = " & Chr(34) & HttpUtility.JavaScriptStringEncode(Convert.ToString(dr(0))) & Chr(34) & ";"
                sReturnString = sReturnString & "newOpt  = new Option(sitem, sitem);"
                sReturnString = sReturnString & "selLength = " & sParent & "document.getElementById('" & sFieldName & "').length;"
                sReturnString = sReturnString & sParent & "document.getElementById('" & sFieldName & "').options[selLength] = newOpt;"

            End While
            ' Close the Reader
            dr.Close()
            ' Dispose
            myCmdD.Dispose()
            ' Close the connection
            myConnD.Close()

        Else

            sThisItem = Replace(sThisItem, Chr(34), "\" & Chr(34))
            sReturnString = sReturnString & "sitem = " & Chr(34) & sThisItem & Chr(34) & ";"
            sReturnString = sReturnString & "newOpt  = new Option(sitem, sitem);"
            sReturnString = sReturnString & "selLength = " & sParent & "document.getElementById('" & sFieldName & "').length;"
            sReturnString = sReturnString & sParent & "document.getElementById('" & sFieldName & "').options[selLength] = newOpt;"

        End If
        Return sReturnString

        '   Error return
NOTSELECT:
        If myCmdD IsNot Nothing Then myCmdD.Dispose()
        If myConnD IsNot Nothing Then myConnD.Close()
        sReturnString = sReturnString & "sitem = " & Chr(34) & sThisItem & Chr(34) & ";"
        sReturnString = sReturnString & "newOpt  = new Option(sitem, sitem);"
        sReturnString = sReturnString & "selLength = " & sParent & "document.getElementById('" & sFieldName & "').length;"
        sReturnString = sReturnString & sParent & "document.getElementById('" & sFieldName & "').options[selLength] = newOpt;"
        Return sReturnString

    End Function

    Private Function ProjectFolderName(ByVal sName As String) As String
        Dim sFolder As String = System.IO.Path.GetFileName(If(sName, ""))
        If sFolder = "." Or sFolder = ".." Then sFolder = ""
        Return sFolder
    End Function

End Class
