' Shows a paged guestbook as a DataGrid of posts, each with its replies, and lets visitors post
' and reply and an admin delete items. OnLoad loads the Posts and Replies tables into one DataSet,
' links them with the relation "FKID" and caches the DataSet in session, so later postbacks reuse
' it instead of querying again. A text template file is split on "[--Delimiter--]" into sections:
' 0 header, 1 post, 2 reply, 3 reply form, 4 separator, 5 footer and 6 new-post form. The nested
' template class fills these sections while each row is data-bound. Browser scripts post back with
' targets named after ClientID; CaptureEvent turns the target into a private event whose handler
' writes to the database and the cached DataSet. OnLoad then calls DataBind last, so that change
' is shown in the same response.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Miberix

''' <summary>
''' A DataGrid subclass whose settings are kept in ViewState. It binds to the Posts DefaultView and
''' uses two columns: a template column for the content and a push-button Delete column that only
''' admins see.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:Guestbook runat=server></{0}:Guestbook>"), System.ComponentModel.DefaultProperty("Source")> Public Class Guestbook
    Inherits System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' Builds one template role: header, item, edit item or footer. Assigning a WithEvents field
    ''' moves its handlers onto the new control, so the handlers always act on the controls from the
    ''' latest InstantiateIn call. Each row must therefore be bound before the next row is
    ''' instantiated.
    ''' </summary>
    Private Class DataGridTemplate
        Implements ITemplate

        ''' <summary>
        ''' The role this instance builds. BindDataPost also reads it so that an edit item gets no
        ''' Reply link.
        ''' </summary>
        Private templateType As ListItemType
        ''' <summary>
        ''' The owning grid. Its settings, template sections and row counter are read when the row
        ''' is bound, not when this template is created.
        ''' </summary>
        Private ParentObject As Guestbook
        ''' <summary>
        ''' The password box, message label and login button exist only in a header built while the
        ''' user is not admin.
        ''' </summary>
        Private TextBoxPwd As TextBox
        Private LabelLoginMsg As Label
        Private WithEvents LinkLogin As Button

        Public Sub New(ByVal type As ListItemType, ByRef theParentObject As Guestbook)
            templateType = type
            ParentObject = theParentObject
        End Sub

        ''' <summary>
        ''' Selects the markup CreateCommandHTML produces: a validating link, a positioned delete
        ''' button, or a plain postback link.
        ''' </summary>
        Public Enum CommandType
            SendReply
            DeleteReply
            Others
        End Enum
        ''' <summary>
        ''' Header and footer text is set here from the template sections. Item and edit item only
        ''' add empty controls, which their DataBinding handlers fill later. HiddenPostID must stay
        ''' the first control in item and edit-item cells, because Guestbook_DeleteCommand reads
        ''' Controls(0) of cell 0 as the post ID label.
        ''' </summary>
        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            Select Case templateType
                Case ListItemType.Header
                    If ParentObject.ShowLoginInterface = True Then
                        container.Controls.Add(New LiteralControl("<p style='margin:20px' align=center>"))
                        ' OnLoad sets AllowAdmin from session before DataBind, so the header shows
                        ' either Logout or the password form.
                        If ParentObject.AllowAdmin = True Then
                            LinkLogout = New Button()
                            LinkLogout.Text = "Log out"
                            container.Controls.Add(LinkLogout)
                        Else
                            container.Controls.Add(New LiteralControl("Admin Login: "))
                            TextBoxPwd = New TextBox()

                            TextBoxPwd.TextMode = TextBoxMode.Password
                            TextBoxPwd.Width = 100
                            container.Controls.Add(TextBoxPwd)
                            container.Controls.Add(New LiteralControl("&nbsp;&nbsp;"))

                            LinkLogin = New Button()
                            LinkLogin.Text = "Login"
                            container.Controls.Add(LinkLogin)
                        End If
                        container.Controls.Add(New LiteralControl("<br>"))

                        LabelLoginMsg = New Label()
                        LabelLoginMsg.ForeColor = Color.Red
                        LabelLoginMsg.Text = "&nbsp;"
                        container.Controls.Add(LabelLoginMsg)
                        container.Controls.Add(New LiteralControl("</p>"))
                    End If
                    ' Takes section 0 of EachTemplate as it stands when the header is created.
                    HeaderHTML = New Literal()
                    HeaderHTML.Text = ParentObject.EachTemplate(0)
                    container.Controls.Add(HeaderHTML)
                Case ListItemType.Item
                    HiddenPostID = New Label()
                    PostHTML = New Literal()
                    BetweenHTML = New Literal()
                    container.Controls.Add(HiddenPostID)
                    container.Controls.Add(PostHTML)
                    container.Controls.Add(BetweenHTML)
                    ' Guestbook_DataBinding resets the counter to -1, so the first row on a page
                    ' gets 0. BindDataPost and BindBetween read it for the row being bound.
                    ParentObject.CurrentRowIndex += 1
                Case ListItemType.EditItem
                    HiddenPostID = New Label()
                    PostHTML = New Literal()
                    SendReplyHTML = New Literal()
                    BetweenHTML = New Literal()
                    container.Controls.Add(HiddenPostID)
                    container.Controls.Add(PostHTML)
                    container.Controls.Add(SendReplyHTML)
                    container.Controls.Add(BetweenHTML)
                    ParentObject.CurrentRowIndex += 1
                Case ListItemType.Footer
                    FooterHTML = New Literal()
                    ' Section 5 is the footer; section 6 is written in Render, after the grid.
                    FooterHTML.Text = ParentObject.EachTemplate(5)
                    container.Controls.Add(FooterHTML)
            End Select
        End Sub

        Private WithEvents PostHTML As Literal
        Private WithEvents SendReplyHTML As Literal
        Private WithEvents FooterHTML As Literal
        Private WithEvents HeaderHTML As Literal
        Private WithEvents BetweenHTML As Literal
        Private WithEvents HiddenPostID As Label

        ''' <summary>
        ''' Login works only when AdminPassword is non-empty and matches exactly. On success the
        ''' flag is kept in session under ClientID &amp; "_admin", so later requests stay admin.
        ''' Rebinding at once swaps the header to Logout and shows the Delete column.
        ''' </summary>
        Private Sub AdminLogin(ByVal sender As Object, ByVal e As EventArgs) Handles LinkLogin.Click

            If ParentObject.AdminPassword <> "" And TextBoxPwd.Text = ParentObject.AdminPassword Then
                ParentObject.AllowAdmin = True
                ParentObject.Page.Session.Add(ParentObject.ClientID & "_admin", True)
                ParentObject.DataBind()
            Else
                ' The only feedback on failure; the red label was created in the header.
                LabelLoginMsg.Text = "Wrong Password!!"
            End If
        End Sub

        Private WithEvents LinkLogout As Button
        ''' <summary>
        ''' Clears the session flag and rebinds, which hides the Delete column and the reply delete
        ''' buttons again.
        ''' </summary>
        Private Sub AdminLogout(ByVal sender As Object, ByVal e As EventArgs) Handles LinkLogout.Click
            ParentObject.Page.Session.Add(ParentObject.ClientID & "_admin", False)
            ParentObject.AllowAdmin = False
            ParentObject.DataBind()
        End Sub

        ''' <summary>
        ''' Holds the post ID in a label that is not rendered but stays in the control tree, where
        ''' Guestbook_DeleteCommand reads it.
        ''' </summary>
        Private Sub BindPostID(ByVal sender As Object, ByVal e As EventArgs) Handles HiddenPostID.DataBinding
            HiddenPostID.Visible = False
            HiddenPostID.Text = GetDBColumn("ID")
        End Sub

        ''' <summary>
        ''' Fills section 1 by plain string replacement of the placeholders. Example:
        ''' "[MessageTopic] at [MessageTime]" with topic "Hi" becomes "Hi at " followed by
        ''' MessageTime formatted with DateFormat. The message goes in as stored; the submit code
        ''' HTML-encoded it and turned CRLF into &lt;br&gt; before saving. Topic, name and email are
        ''' encoded here.
        ''' </summary>
        Private Sub BindDataPost(ByVal sender As Object, ByVal e As EventArgs) Handles PostHTML.DataBinding
            Dim theItem As DataGridItem = CType(PostHTML.NamingContainer, DataGridItem)
            Dim theRowView As DataRowView = CType(theItem.DataItem, DataRowView)

            'Render a Post
            Dim theTEMPPost As String = Replace(ParentObject.EachTemplate(1), "[Message]", theRowView.Item("Message").ToString)
            theTEMPPost = Replace(theTEMPPost, "[MessageTime]", Format(theRowView.Item("MessageTime"), ParentObject.DateFormat))
            theTEMPPost = ReplaceEmailName(theTEMPPost, ParentObject.EmailDisplayType, theRowView.Item("Email").ToString, theRowView.Item("Name").ToString, ParentObject.EmailImagePath)
            theTEMPPost = Replace(theTEMPPost, "[MessageTopic]", EncodeText(theRowView.Item("MessageTopic").ToString))

            ' Only plain items get the Reply link. Its argument is the row's index within the
            ' current page, which Guestbook_ShowReply uses as EditItemIndex.
            If ParentObject.AllowReply = True And templateType = ListItemType.Item Then _
                theTEMPPost = Replace(theTEMPPost, "[ShowReply]", CreateCommandHTML("ShowReply", ParentObject.CurrentRowIndex, ParentObject.ShowReply, DataGridTemplate.CommandType.Others)) _
            Else theTEMPPost = Replace(theTEMPPost, "[ShowReply]", "")

            ' Replies come through the "FKID" relation that OnLoad builds from Posts.ID to
            ' Replies.ReplyTo.
            Dim theChildRows() As DataRow = theRowView.Row.GetChildRows("FKID")


            Dim j As Integer
            For j = 0 To theChildRows.Length - 1
                Dim theTEMPReply As String = ""

                ' For admins each reply is wrapped in a hover div. ShowDeleteButton shows the
                ' first div inside it, so the delete-button div must stay the first div in the
                ' wrapper.
                If ParentObject.AllowAdmin = True Then
                    theTEMPReply = "<div onmouseover='ShowDeleteButton(this)' onmouseout='HideDeleteButton(this)'>" & vbCrLf
                    theTEMPReply &= "<div align=center style=""width:'100%';position:absolute;display:none;z-index:100;"">"
                    theTEMPReply &= CreateCommandHTML("DeleteReply", theChildRows(j).Item("ID"), "Delete", CommandType.DeleteReply) & "</div>"
                End If

                ' Section 2 is the reply template; it is filled once per reply and appended after
                ' the post.
                theTEMPReply &= Replace(ParentObject.EachTemplate(2), "[Message]", theChildRows(j).Item("Message"))
                theTEMPReply = Replace(theTEMPReply, "[MessageTime]", Format(theChildRows(j).Item("MessageTime"), ParentObject.DateFormat))
                theTEMPReply = ReplaceEmailName(theTEMPReply, ParentObject.EmailDisplayType, theChildRows(j).Item("Email").ToString, theChildRows(j).Item("Name").ToString, ParentObject.EmailImagePath)
                ' Closes the admin wrapper div opened above.
                If ParentObject.AllowAdmin = True Then theTEMPReply &= "</div>"
                theTEMPPost &= theTEMPReply
            Next
            PostHTML.Text = theTEMPPost
        End Sub
        ''' <summary>
        ''' Fills section 3 with inputs named ClientID_ReplyMessage, ClientID_ReplyName and
        ''' ClientID_ReplyEmail. GetValidReplyJS checks these names and Guestbook_SendReply reads
        ''' them. Send passes the post ID to ValidateSendReply; Cancel posts back ClientID_Cancel
        ''' with argument 0.
        ''' </summary>
        Private Sub BindDataSendReply(ByVal sender As Object, ByVal e As EventArgs) Handles SendReplyHTML.DataBinding
            Dim theTEMPReply As String = Replace(ParentObject.EachTemplate(3), "[Message]", CreateTextBoxHTML("ReplyMessage", ParentObject.ClientID, 50, 7))
            theTEMPReply = Replace(theTEMPReply, "[Name]", CreateTextBoxHTML("ReplyName", ParentObject.ClientID, 150))
            theTEMPReply = Replace(theTEMPReply, "[Email]", CreateTextBoxHTML("ReplyEmail", ParentObject.ClientID, 200))
            theTEMPReply = Replace(theTEMPReply, "[SendReply]", CreateCommandHTML("SendReply", GetDBColumn("ID"), ParentObject.SendReply, DataGridTemplate.CommandType.SendReply))
            theTEMPReply = Replace(theTEMPReply, "[Cancel]", CreateCommandHTML("Cancel", 0, ParentObject.Cancel, DataGridTemplate.CommandType.Others))
            SendReplyHTML.Text = theTEMPReply
        End Sub
        ''' <summary>
        ''' Adds the section 4 separator after every row except the last one on the page. Example:
        ''' PageSize 10, 23 posts, page index 2 shows rows 0 to 2. Row 2 equals 23 - 1 - 2*10, so it
        ''' gets no separator. On a full page, row 9 matches PageSize - 1 instead.
        ''' </summary>
        Private Sub BindBetween(ByVal sender As Object, ByVal e As EventArgs) Handles BetweenHTML.DataBinding
            If (ParentObject.CurrentRowIndex = ParentObject.PageSize - 1 Or ParentObject.CurrentRowIndex = ParentObject.AllMessages.Tables("Posts").Rows.Count - 1 - ParentObject.CurrentPageIndex * ParentObject.PageSize) Then _
                BetweenHTML.Text = "" _
            Else _
                BetweenHTML.Text = ParentObject.EachTemplate(4)
        End Sub

        ''' <summary>
        ''' Replace the name or Email with proper link.
        ''' </summary>
        ''' <param name="theTemplate">Original template</param>
        ''' <param name="theType">What type of Name process should be used</param>
        ''' <param name="theEmail">Email Address</param>
        ''' <param name="theName">Name of the User</param>
        ''' <param name="thePath">Image path</param>
        ''' <returns>A template replaced with name of the user</returns>
        Private Function ReplaceEmailName(ByVal theTemplate As String, ByVal theType As EnumEmailDisplayType, ByVal theEmail As String, ByVal theName As String, ByVal thePath As String) As String

            ' Both values are encoded before use, since they end up inside single-quoted href
            ' attributes and in text.
            theEmail = EncodeText(theEmail)
            theName = EncodeText(theName)

            ' Text always wraps [Email] in a mailto link, even when it is empty. Image shows the
            ' icon link only for a non-empty address. WithName makes the name itself the link and
            ' does not touch [Email].
            Select Case theType
                Case EnumEmailDisplayType.Text
                    theTemplate = Replace(theTemplate, "[Name]", theName)
                    theTemplate = Replace(theTemplate, "[Email]", "<a href='mailto:" & theEmail & "'>" & theEmail & "</a>")
                Case EnumEmailDisplayType.Image
                    theTemplate = Replace(theTemplate, "[Name]", theName)
                    If theEmail <> "" Then theTemplate = Replace(theTemplate, "[Email]", "<a href='mailto:" & theEmail & "'><img border=0 src='" & thePath & "'></a>") Else theTemplate = Replace(theTemplate, "[Email]", "")
                Case EnumEmailDisplayType.WithName
                    If theEmail = "" Then
                        theTemplate = Replace(theTemplate, "[Name]", theName)
                    Else
                        theTemplate = Replace(theTemplate, "[Name]", "<a href='mailto:" & theEmail & "'>" & theName & "</a>")
                    End If
            End Select

            Return theTemplate
        End Function

        ''' <summary>
        ''' HtmlEncode followed by apostrophe to &amp;#39;, so the value cannot end a single-quoted
        ''' attribute such as href='mailto:...'.
        ''' </summary>
        Private Shared Function EncodeText(ByVal theText As String) As String
            Return Replace(System.Web.HttpUtility.HtmlEncode(theText), "'", "&#39;")
        End Function

        ''' <summary>
        ''' Reads a column of the row that owns the current PostHTML. It is valid only while an item
        ''' or edit item is being bound.
        ''' </summary>
        Private Function GetDBColumn(ByVal DBColumnName As String) As String
            Dim theItem As DataGridItem = CType(PostHTML.NamingContainer, DataGridItem)
            Return CType(theItem.DataItem, DataRowView).Item(DBColumnName).ToString
        End Function

        ''' <summary>
        ''' The postback target is ClientID_LinkName, matching the names compared in CaptureEvent.
        ''' Example: ClientID "Guestbook1", LinkName "ShowReply" and argument 3 give
        ''' __doPostBack('Guestbook1_ShowReply','3'). For SendReply the link runs ValidateSendReply
        ''' with the row ID instead of posting back directly.
        ''' </summary>
        Private Function CreateCommandHTML(ByVal LinkName As String, ByVal EventArgument As String, ByVal Caption As String, ByVal theCommandType As CommandType) As String

            Dim theEvent As String = ParentObject.ClientID & "_" & LinkName
            Dim theHyperlink, theEventScript As String
            theEventScript = "__doPostBack('" & theEvent & "','" & EventArgument & "')"

            If theCommandType = CommandType.SendReply Then theHyperlink = "<a href='javascript:ValidateSendReply(" & GetDBColumn("ID") & ")' class='" & LinkName & "'>" & Caption & "</a>" _
            Else If theCommandType = CommandType.DeleteReply Then theHyperlink = "<button style='position:relative;top:15px;' onclick=""javascript:" & theEventScript & """>" & Caption & "</button>" _
            Else theHyperlink = "<a href=""javascript:" & theEventScript & """ class='" & LinkName & "'>" & Caption & "</a>"

            Return theHyperlink
        End Function

        ''' <summary>
        ''' Reads the whole file using the system's default ANSI encoding. When the file does not
        ''' exist it returns Nothing.
        ''' </summary>
        Public Shared Function ReadFile(ByVal FilePath As String) As String

            If System.IO.File.Exists(FilePath) = True Then
                Dim FileReader As System.IO.Stream = System.IO.File.OpenRead(FilePath)
                Dim theResult As String

                Dim theReader As New System.IO.StreamReader(FileReader, System.Text.Encoding.Default)
                theResult = theReader.ReadToEnd()
                theReader.Close()
                FileReader.Close()
                Return theResult
            End If
        End Function

        ''' <summary>
        ''' The name attribute ClientID_TextBoxName is the key the server reads from Request. The
        ''' class is the bare name, so the stylesheet can style it.
        ''' </summary>
        Public Shared Function CreateTextBoxHTML(ByVal TextBoxName As String, ByVal theClientID As String, ByVal theWidth As Integer) As String
            Return "<Input class='" & TextBoxName & "' Name='" & theClientID & "_" & TextBoxName & "' style='width:" & theWidth & "px'>"
        End Function

        ''' <summary>
        ''' Textarea overload with columns and rows; it uses the same naming rule as the single-line
        ''' input.
        ''' </summary>
        Public Shared Function CreateTextBoxHTML(ByVal TextBoxName As String, ByVal theClientID As String, ByVal theCols As Integer, ByVal theRows As Integer)
            Return "<Textarea class='" & TextBoxName & "' Name='" & theClientID & "_" & TextBoxName & "' Cols='" & theCols & "' Rows='" & theRows & "'></Textarea>"
        End Function
    End Class

#Region " Member Declaration "
    ''' <summary>
    ''' These events are raised only by CaptureEvent and handled inside this class;
    ''' ConfigureDataGrid attaches the handlers.
    ''' </summary>
    Private Event OnSubmitNewMessage()
    Private Event OnShowReply(ByVal theRowIndex As Integer)
    Private Event OnSendReply(ByVal PostID As Integer)
    Private Event OnCancelReply()
    Private Event OnDeleteReply(ByVal ReplyID As Integer)
    ''' <summary>
    ''' Replaced on every ConnectToAccessDB call. The business methods open and close this field, so
    ''' they must use it only after their own ConnectToAccessDB call.
    ''' </summary>
    Private conn As OleDbConnection
    Private da As OleDbDataAdapter
    ''' <summary>
    ''' Holds tables Posts and Replies plus relation "FKID". The same instance is kept in session,
    ''' so changes made here remain visible on later postbacks without a reload.
    ''' </summary>
    Private AllMessages As New DataSet
    Private DataSourceType As String
    ''' <summary>
    ''' A view of Posts sorted by ID, so Find can locate a post by its ID. It is rebuilt on every
    ''' load.
    ''' </summary>
    Private ViewSortByID As DataView
    ''' <summary>
    ''' Template sections in the order given by the file; Guestbook_DataBinding replaces the array
    ''' with the result of Split.
    ''' </summary>
    Dim EachTemplate(7) As String
    ''' <summary>
    ''' Reset to False in OnInit and restored from session in OnLoad. It controls the Delete column,
    ''' the reply delete buttons and whether DeleteReply postbacks are acted on.
    ''' </summary>
    Public AllowAdmin As Boolean
    Enum EnumEmailDisplayType
        Text
        WithName
        Image
    End Enum

#End Region

#Region " Property "
    ''' <summary>
    ''' Every setting lives in ViewState, so values set at run time survive postbacks.
    ''' </summary>
    <System.ComponentModel.Category("Guestbook_Source"), System.ComponentModel.Editor(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.Description("The path to the guestbook database.")> Public Property DBSource() As String
        Get
            Return CStr(ViewState.Item("DBSource"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("DBSource") = Value
        End Set
    End Property

    <System.ComponentModel.Category("Guestbook_Source"), System.ComponentModel.Description("The path to the guestbook template."), System.ComponentModel.Editor(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property TemplateSource() As String
        Get
            Return CStr(ViewState.Item("TemplateSource"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("TemplateSource") = Value
        End Set
    End Property
    <System.ComponentModel.Description("The path to the guestbook style sheet."), System.ComponentModel.Editor(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.Category("Guestbook_Source")> Public Property StyleSheetSource() As String
        Get
            Return CStr(ViewState("StyleSheetSource"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("StyleSheetSource") = Value
        End Set
    End Property

    ''' <summary>
    ''' Added in hours to the server's Now when posts and replies are stamped. When unset,
    ''' CInt(Nothing) gives 0.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0), System.ComponentModel.Description("The difference of hours compared to the eastern time."), System.ComponentModel.Category("Guestbook_Custom")> Public Property HourAdjustment() As Integer
        Get
            Return CInt(ViewState.Item("HourAdjustment"))
        End Get
        Set(ByVal Value As Integer)
            ViewState.Item("HourAdjustment") = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads as True until a value is stored.
    ''' </summary>
    <System.ComponentModel.Category("Guestbook_Custom"), System.ComponentModel.DefaultValue(True), System.ComponentModel.Description("Allow users to reply the posts on the guestbook.")> Public Property AllowReply() As Boolean
        Get
            If ViewState.Item("AllowReply") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState.Item("AllowReply"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Item("AllowReply") = Value
        End Set
    End Property

    ''' <summary>
    ''' When False, no login form is rendered and OnLoad does not read the session flag, so
    ''' AllowAdmin stays as OnInit left it.
    ''' </summary>
    <System.ComponentModel.Category("Guestbook_Admin"), System.ComponentModel.Description("Show the interface for authentication"), System.ComponentModel.DefaultValue(True)> Public Property ShowLoginInterface() As Boolean
        Get
            Return CBool(ViewState.Item("EnableInterface"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Item("EnableInterface") = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty value makes AdminLogin always fail.
    ''' </summary>
    <System.ComponentModel.Description("The password to execute the admin commands"), System.ComponentModel.Category("Guestbook_Admin")> Public Property AdminPassword() As String
        Get
            Return CStr(ViewState.Item("AdminPassword"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("AdminPassword") = Value
        End Set
    End Property


    ''' <summary>
    ''' A blank or all-space alert turns this check off in both validation scripts. Otherwise the
    ''' text is placed inside a single-quoted script string.
    ''' </summary>
    <System.ComponentModel.Category("Guestbook_Validation"), System.ComponentModel.Description("The message which will show if a user don't input his name. Blank means no validation."), System.ComponentModel.DefaultValue("Please enter your Name!!")> Public Property RequireNameAlert() As String
        Get
            Return CStr(ViewState.Item("RequireNameAlert"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("RequireNameAlert") = Value
        End Set
    End Property

    <System.ComponentModel.Category("Guestbook_Validation"), System.ComponentModel.DefaultValue("Please enter your Email!!"), System.ComponentModel.Description("The message which will show if a user don't input his email. Blank means no validation.")> Public Property RequireEmailAlert() As String
        Get
            Return CStr(ViewState.Item("RequireEmailAlert"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("RequireEmailAlert") = Value
        End Set
    End Property
    <System.ComponentModel.Description("The message which will show if a user don't input his Topic. Blank means no validation."), System.ComponentModel.DefaultValue("Please enter your Topic!!"), System.ComponentModel.Category("Guestbook_Validation")> Public Property RequireTopicAlert() As String
        Get
            Return CStr(ViewState.Item("RequireTopicAlert"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("RequireTopicAlert") = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue("Please enter  your Message!!"), System.ComponentModel.Description("The message which will show if a user don't input his message content. Blank means no validation."), System.ComponentModel.Category("Guestbook_Validation")> Public Property RequireMessageAlert() As String
        Get
            Return CStr(ViewState.Item("RequireMessageAlert"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("RequireMessageAlert") = Value
        End Set
    End Property

    ''' <summary>
    ''' An unset value converts to 0, which is the Text mode.
    ''' </summary>
    <System.ComponentModel.Description("The way to display Email address in the guestbook."), System.ComponentModel.Category("Guestbook_Custom")> Public Property EmailDisplayType() As EnumEmailDisplayType
        Get
            Return CInt(ViewState.Item("EmailDisplayType"))
        End Get
        Set(ByVal Value As EnumEmailDisplayType)
            ViewState.Item("EmailDisplayType") = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Description("The path to the image to display Email. Only valid when EmailDisplaytype is set as ""Image"""), System.ComponentModel.Editor(GetType(System.Web.UI.Design.ImageUrlEditor), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.Category("Guestbook_Custom")> Public Property EmailImagePath() As String
        Get
            Return CStr(ViewState.Item("EmailImagePath"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("EmailImagePath") = Value
        End Set
    End Property

    <System.ComponentModel.Description("The parameter to format the date information. If empty means no formatting."), System.ComponentModel.Category("Guestbook_Custom"), System.ComponentModel.DefaultValue("")> Public Property DateFormat() As String
        Get
            Return CStr(ViewState.Item("DateFormat"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("DateFormat") = Value
        End Set
    End Property

    <System.ComponentModel.Description("The caption of the link which pops up the Reply block."), System.ComponentModel.DefaultValue("Reply"), System.ComponentModel.Category("Guestbook_Caption")> Public Property ShowReply() As String
        Get
            Return CStr(ViewState.Item("ShowReply"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("ShowReply") = Value
        End Set
    End Property

    <System.ComponentModel.Category("Guestbook_Caption"), System.ComponentModel.DefaultValue("Send"), System.ComponentModel.Description("The caption of the link which sends a Reply.")> Public Property SendReply() As String
        Get
            Return CStr(ViewState.Item("SendReply"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("SendReply") = Value
        End Set
    End Property

    <System.ComponentModel.Description("The caption of the link which cancels the sending of Reply."), System.ComponentModel.DefaultValue("Cancel"), System.ComponentModel.Category("Guestbook_Caption")> Public Property Cancel() As String
        Get
            Return CStr(ViewState.Item("Cancel"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("Cancel") = Value
        End Set
    End Property

    <System.ComponentModel.Category("Guestbook_Caption"), System.ComponentModel.DefaultValue("Submit"), System.ComponentModel.Description("The caption of the link which submits a new post.")> Public Property Submit() As String
        Get
            Return CStr(ViewState.Item("Submit"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("Submit") = Value
        End Set
    End Property

    ''' <summary>
    ''' False until OnLoad, so any binding before OnLoad skips reading the template file.
    ''' </summary>
    Dim RenderTheBlock As Boolean = False
#End Region

#Region " Render Method "

    ''' <summary>
    ''' With absolute positioning, the output is wrapped in a div that takes over Top and Left, and
    ''' the grid is set to static so it flows inside that div. After the grid, the new-post form
    ''' from section 6 is written.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        Dim IsAbsolute As Boolean = Me.Style("POSITION") = "absolute"
        If IsAbsolute Then
            output.AddStyleAttribute("Top", Me.Style("TOP"))
            output.AddStyleAttribute("Left", Me.Style("LEFT"))
            output.AddStyleAttribute("POSITION", "Absolute")
            output.AddStyleAttribute("z-Index", "100")
            output.RenderBeginTag("div")
        End If
        Me.Style("position") = "static"

        output.Write("<LINK href='" & StyleSheetSource & "' type='text/css' rel='stylesheet'>")
        MyBase.Render(output)


        Dim theSubmit, theForm As String
        ' The button runs ValidateSubmitPost, which posts back ClientID_SubmitPost when every
        ' required field is filled.
        theSubmit = "<button class='Submit' ID='" & Me.ClientID & "_Submit' onclick=""javascript:ValidateSubmitPost();"">" & Submit & "</button>"

        ' Field names ClientID_NewName, ClientID_NewEmail, ClientID_NewMessageTopic and
        ' ClientID_NewMessage are the keys that Guestbook_SubmitNewMessage reads.
        theForm = Replace(EachTemplate(6), "[Name]", DataGridTemplate.CreateTextBoxHTML("NewName", Me.ClientID, 150))
        theForm = Replace(theForm, "[Email]", DataGridTemplate.CreateTextBoxHTML("NewEmail", Me.ClientID, 200))
        theForm = Replace(theForm, "[MessageTopic]", DataGridTemplate.CreateTextBoxHTML("NewMessageTopic", Me.ClientID, 300))
        theForm = Replace(theForm, "[Message]", DataGridTemplate.CreateTextBoxHTML("NewMessage", Me.ClientID, 60, 7))
        theForm = Replace(theForm, "[Submit]", theSubmit)

        output.Write(theForm)
        output.Write("</div>")

        If IsAbsolute Then output.RenderEndTag()

    End Sub
#End Region

#Region " Private JS "
    ''' <summary>
    ''' Checks fields in order (name, email, topic, message) and stops at the first empty one with
    ''' its alert. Fields are found as document.Form1.&lt;name&gt;, so the page form must be named
    ''' Form1. Example: with only RequireMessageAlert set, an empty message shows that alert and
    ''' nothing is posted.
    ''' </summary>
    Private Function GetValidPostJS() As String
        Dim theJS As String = "<script>" & vbCrLf
        theJS &= "function ValidateSubmitPost(){" & vbCrLf

        If Trim(RequireNameAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_NewName.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireNameAlert & "');return;}" & vbCrLf
        End If
        If Trim(RequireEmailAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_NewEmail.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireEmailAlert & "');return}" & vbCrLf
        End If
        If Trim(RequireTopicAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_NewMessageTopic.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireTopicAlert & "');return;}" & vbCrLf
        End If
        If Trim(RequireMessageAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_NewMessage.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireMessageAlert & "');return;}" & vbCrLf
        End If
        theJS &= "__doPostBack('" & Me.ClientID & "_SubmitPost','');}"
        theJS &= "</script>"
        Return theJS
    End Function

    ''' <summary>
    ''' Same as the post check but with no topic test. The post ID passed in becomes the postback
    ''' argument read by CaptureEvent.
    ''' </summary>
    Private Function GetValidReplyJS() As String
        Dim theJS As String = "<script>" & vbCrLf
        theJS &= "function ValidateSendReply(theID){" & vbCrLf
        If Trim(RequireNameAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_ReplyName.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireNameAlert & "');return;}" & vbCrLf
        End If

        If Trim(RequireEmailAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_ReplyEmail.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireEmailAlert & "');return;}" & vbCrLf
        End If

        If Trim(RequireMessageAlert) <> "" Then
            theJS &= "if (document.Form1." & Me.ClientID & "_ReplyMessage.value==''){" & vbCrLf
            theJS &= "window.alert('" & RequireMessageAlert & "');return;}" & vbCrLf
        End If
        theJS &= "__doPostBack('" & Me.ClientID & "_SendReply',theID);}"
        theJS &= "</script>"
        Return theJS
    End Function

    ''' <summary>
    ''' Hover handlers for the admin wrappers built in BindDataPost. They show or hide the first
    ''' inner div and add or remove a red border.
    ''' </summary>
    Private Function GetDeleteReplyJS() As String
        Dim theJS As String
        theJS &= "<script language='Javascript'>" & vbCrLf
        theJS &= "function ShowDeleteButton(theReplyDiv){" & vbCrLf
        theJS &= "var theDeleteDiv=theReplyDiv.getElementsByTagName('div')[0];" & vbCrLf
        theJS &= "theDeleteDiv.style.display='block';" & vbCrLf
        theJS &= "theReplyDiv.style.border='1px red solid';" & vbCrLf
        theJS &= "}" & vbCrLf
        theJS &= "function HideDeleteButton(theReplyDiv){" & vbCrLf
        theJS &= "var theDeleteDiv=theReplyDiv.getElementsByTagName('div')[0];" & vbCrLf
        theJS &= "theDeleteDiv.style.display='none';" & vbCrLf
        theJS &= "theReplyDiv.style.border='1px red none';" & vbCrLf
        theJS &= "}" & vbCrLf
        theJS &= "</script>"
        Return theJS
    End Function
#End Region

#Region " Page's Method "

    ''' <summary>
    ''' Order matters: register scripts, load or restore data, configure columns, set admin state,
    ''' handle the posted event, then bind. Binding after CaptureEvent makes new rows and
    ''' EditItemIndex changes show at once. Script keys include UniqueID so that each instance
    ''' registers its own copy.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        RenderTheBlock = True
        Page.RegisterStartupScript(Me.UniqueID & "_SubmitPost", GetValidPostJS())
        Page.RegisterStartupScript(Me.UniqueID & "_SendReply", GetValidReplyJS())
        Page.RegisterStartupScript(Me.UniqueID & "_DeleteReply", GetDeleteReplyJS())

        MyBase.OnLoad(e)

        ' Read data from database only for the first time,then from session

        If Not Page.IsPostBack Or Page.Session(Me.UniqueID & "_DataSet") Is Nothing Then
            da = ConnectToAccessDB("select * from Posts")
            da.Fill(AllMessages, "Posts")
            ' Sorting by LastReplyTime descending puts the most recently active threads first; the
            ' grid binds to this DefaultView.
            AllMessages.Tables("Posts").DefaultView.Sort = "LastReplyTime desc"

            da.SelectCommand.CommandText = "Select * from Replies"
            da.Fill(AllMessages, "Replies")
            ' DefaultView.Find in Guestbook_DeleteReply needs the view sorted on ID, which this
            ' sort provides.
            AllMessages.Tables("Replies").DefaultView.Sort = "ID desc"
            ' The relation lets a post reach its replies and a reply reach its post through
            ' GetChildRows and GetParentRow.
            AllMessages.Relations.Add("FKID", AllMessages.Tables("Posts").Columns("ID"), AllMessages.Tables("Replies").Columns("ReplyTo"), True)
            ConfigureDataGrid()
            Page.Session(Me.UniqueID & "_DataSet") = AllMessages
            Me.DataSource = AllMessages.Tables("Posts").DefaultView
        Else
            ' Columns are not kept across requests here, so the grid is configured again before
            ' the cached DataSet is bound.
            ConfigureDataGrid()
            AllMessages = CType(Page.Session(Me.UniqueID & "_DataSet"), DataSet)
            Me.DataSource = AllMessages.Tables("Posts").DefaultView

        End If
        ViewSortByID = New DataView(AllMessages.Tables("Posts"))
        ViewSortByID.Sort = "ID"
        If ShowLoginInterface = True Then
            ' A missing session value does not equal True, so admin stays off.
            If Page.Session(Me.ClientID & "_admin") = True Then
                AllowAdmin = True
            Else
                AllowAdmin = False
            End If
        End If

        SaveScrollPosition()
        ' At most one business event runs per request, chosen by the posted target.
        CaptureEvent()

        DataBind()
    End Sub

    ''' <summary>
    ''' Compares __EVENTTARGET with the target names built in CreateCommandHTML and the scripts. The
    ''' argument goes through CInt, so it must be numeric for ShowReply, SendReply and DeleteReply.
    ''' DeleteReply is ignored unless the user is admin.
    ''' </summary>
    Private Sub CaptureEvent()
        Dim theEvent As String = Page.Request("__EVENTTARGET")

        If theEvent = Me.ClientID & "_SubmitPost" Then RaiseEvent OnSubmitNewMessage() _
        Else If theEvent = Me.ClientID & "_ShowReply" Then RaiseEvent OnShowReply(CInt(Page.Request("__EVENTARGUMENT"))) _
        Else If theEvent = Me.ClientID & "_SendReply" Then RaiseEvent OnSendReply(CInt(Page.Request("__EVENTARGUMENT"))) _
        Else If theEvent = Me.ClientID & "_Cancel" Then RaiseEvent OnCancelReply() _
        Else If theEvent = Me.ClientID & "_DeleteReply" And AllowAdmin = True Then RaiseEvent OnDeleteReply(CInt(Page.Request("__EVENTARGUMENT")))
    End Sub

    ''' <summary>
    ''' Column 0 holds the templated content; column 1 is the Delete button column, whose clicks
    ''' reach Guestbook_DeleteCommand. Called once per request from OnLoad, so each event gets one
    ''' handler.
    ''' </summary>
    Private Sub ConfigureDataGrid()

        ' Show Reply link template column

        Dim theTemplateColumn As New TemplateColumn
        theTemplateColumn.ItemTemplate = New DataGridTemplate(ListItemType.Item, Me)
        theTemplateColumn.EditItemTemplate = New DataGridTemplate(ListItemType.EditItem, Me)
        theTemplateColumn.HeaderTemplate = New DataGridTemplate(ListItemType.Header, Me)
        theTemplateColumn.FooterTemplate = New DataGridTemplate(ListItemType.Footer, Me)

        Columns.Add(theTemplateColumn)

        Dim theDeleteColumn As New ButtonColumn

        theDeleteColumn.ButtonType = ButtonColumnType.PushButton
        theDeleteColumn.CommandName = "Delete"
        theDeleteColumn.Text = "Delete"

        theDeleteColumn.ItemStyle.Width = Unit.Pixel(50)
        theDeleteColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Center
        theDeleteColumn.ItemStyle.VerticalAlign = VerticalAlign.Middle

        Columns.Add(theDeleteColumn)

        AddHandler OnSubmitNewMessage, AddressOf Guestbook_SubmitNewMessage
        AddHandler OnShowReply, AddressOf Guestbook_ShowReply
        AddHandler OnSendReply, AddressOf Guestbook_SendReply
        AddHandler OnCancelReply, AddressOf Guestbook_CancelReply
        AddHandler OnDeleteReply, AddressOf Guestbook_DeleteReply


    End Sub

#End Region

#Region "Guestbook Business Method"

    ''' <summary>
    ''' The index is the row within the current page; the grid renders that row with the edit-item
    ''' template, which holds the reply form.
    ''' </summary>
    Private Sub Guestbook_ShowReply(ByVal theRowIndex As Integer)
        EditItemIndex = theRowIndex
        SetScrollPosition()
    End Sub

    Private Sub Guestbook_CancelReply()
        EditItemIndex = -1
        SetScrollPosition()
    End Sub

    ''' <summary>
    ''' Saves a reply and moves its post to the top. Name and email are stored raw and encoded on
    ''' display. The message is encoded here, with line breaks turned into &lt;br&gt;. The row goes
    ''' into the cached table first, then into the database through a command-builder insert, and
    ''' the new ID comes from the database.
    ''' </summary>
    Private Sub Guestbook_SendReply(ByVal PostID As Integer)
        Dim theRow As DataRow = AllMessages.Tables("Replies").NewRow

        theRow("Name") = Page.Request(Me.ClientID & "_ReplyName")
        theRow("Email") = Page.Request(Me.ClientID & "_ReplyEmail")
        theRow("Message") = Replace(System.Web.HttpUtility.HtmlEncode(Page.Request(Me.ClientID & "_ReplyMessage")), Chr(13) & Chr(10), "<br>")
        theRow("MessageTime") = DateAdd(DateInterval.Hour, HourAdjustment, Now)
        theRow("ReplyTo") = PostID
        AllMessages.Tables("Replies").Rows.Add(theRow)
        da = ConnectToAccessDB("select * from Replies")
        Dim upCode As New OleDbCommandBuilder(da)
        ' Opened before Update so the insert and the following @@IDENTITY query share one
        ' connection, which @@IDENTITY needs to return this insert's ID.
        conn.Open()
        da.Update(AllMessages, "Replies")
        Dim SelectNewID As New OleDbCommand("Select @@IDENTITY", conn)
        Dim theID As Integer = CType(SelectNewID.ExecuteScalar, Integer)
        ' Relies on the just-added reply being the last row of the table.
        AllMessages.Tables("Replies").Rows(AllMessages.Tables("Replies").Rows.Count - 1).Item("ID") = theID
        ' Marks the row unchanged, so a later Update on this cached table does not insert it
        ' again.
        AllMessages.Tables("Replies").AcceptChanges()
        Dim thePostIndex As Integer = ViewSortByID.Find(PostID)
        ViewSortByID.Item(thePostIndex).Item("LastReplyTime") = theRow("MessageTime")
        AllMessages.Tables("Posts").AcceptChanges()
        ' OLE DB "?" parameters bind by position, so LastReplyTime must be added before ID.
        SelectNewID = New OleDbCommand("Update Posts SET LastReplytime=? WHERE ID=?", conn)
        SelectNewID.Parameters.Add("LastReplyTime", OleDbType.Date).Value = theRow("MessageTime")
        SelectNewID.Parameters.Add("ID", OleDbType.Integer).Value = PostID
        SelectNewID.ExecuteNonQuery()
        conn.Close()
        ' Closes the reply form for the bind that follows in OnLoad.
        EditItemIndex = -1

    End Sub

    ''' <summary>
    ''' Same flow as a reply. LastReplyTime starts equal to MessageTime, so the new post sorts by
    ''' its own time. OnLoad's DataBind after CaptureEvent shows it.
    ''' </summary>
    Private Sub Guestbook_SubmitNewMessage()

        Dim theRow As DataRow = AllMessages.Tables("Posts").NewRow

        theRow("Name") = Page.Request(Me.ClientID & "_NewName")
        theRow("Email") = Page.Request(Me.ClientID & "_NewEmail")
        theRow("Message") = Replace(System.Web.HttpUtility.HtmlEncode(Page.Request(Me.ClientID & "_NewMessage")), Chr(13) & Chr(10), "<br>")
        theRow("MessageTopic") = Page.Request(Me.ClientID & "_NewMessageTopic")
        theRow("MessageTime") = DateAdd(DateInterval.Hour, HourAdjustment, Now)
        theRow("LastReplyTime") = theRow("MessageTime")
        AllMessages.Tables("Posts").Rows.Add(theRow)

        da = ConnectToAccessDB("select * from Posts order by MessageTime desc")
        Dim upCode As New OleDbCommandBuilder(da)
        conn.Open()
        da.Update(AllMessages, "Posts")
        Dim SelectNewID As New OleDbCommand("Select @@IDENTITY", conn)

        Dim theID As Integer = CType(SelectNewID.ExecuteScalar, Integer)
        AllMessages.Tables("Posts").Rows(AllMessages.Tables("Posts").Rows.Count - 1).Item("ID") = theID
        AllMessages.Tables("Posts").AcceptChanges()
        conn.Close()

    End Sub

    ''' <summary>
    ''' The parent post is fetched before the reply row is deleted, while the row can still be read.
    ''' Example: after a delete leaves replies from 3 May and 5 May, LastReplyTime becomes 5 May.
    ''' With no replies left, the 1950/1/1 sentinel stays and LastReplyTime goes back to the post's
    ''' MessageTime.
    ''' </summary>
    Private Sub Guestbook_DeleteReply(ByVal theReplyID As Integer)
        Dim theReplyIndex As Integer = AllMessages.Tables("Replies").DefaultView.Find(theReplyID)
        Dim theRow As DataRowView = AllMessages.Tables("Replies").DefaultView.Item(theReplyIndex)
        Dim thePostRow As DataRow = theRow.Row.GetParentRow("FKID")
        theRow.Row.Delete()
        da = ConnectToAccessDB("select * from Replies")

        Dim upCode = New OleDbCommandBuilder(da)
        ' No explicit Open here; the adapter opens and closes the connection itself.
        da.Update(AllMessages, "Replies")
        AllMessages.Tables("Replies").AcceptChanges()

        ' After AcceptChanges the deleted reply is gone from the children, so the maximum covers
        ' only the remaining replies.
        Dim theReplies() As DataRow = thePostRow.GetChildRows("FKID")
        Dim maxDate As Date = CDate("1950/1/1")
        Dim i As Integer = 0
        For i = 0 To theReplies.Length - 1
            If theReplies(i).Item("MessageTime") > maxDate Then
                maxDate = theReplies(i).Item("MessageTime")
            End If
        Next
        If maxDate <> CDate("1950/1/1") Then
            thePostRow.Item("LastReplyTime") = maxDate
        Else
            thePostRow.Item("LastReplyTime") = thePostRow("MessageTime")
        End If

        da = ConnectToAccessDB("select * from Posts")

        upCode = New OleDbCommandBuilder(da)
        da.Update(AllMessages, "Posts")
        AllMessages.Tables("Posts").AcceptChanges()
        SetScrollPosition()
        DataBind()
    End Sub
    ''' <summary>
    ''' Takes the post ID from the hidden label in cell 0, deletes its replies and then the post in
    ''' the cache. It saves Replies before Posts so the child rows leave the database before their
    ''' parent.
    ''' </summary>
    Private Sub Guestbook_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles MyBase.DeleteCommand

        Dim theCell As WebControls.Label = CType(CType(e.Item, WebControls.TableRow).Cells(0).Controls(0), WebControls.Label)
        Dim theIndex As Integer = CInt(theCell.Text)
        Dim theViewIndex As Integer = ViewSortByID.Find(theIndex)
        Dim theRow() As DataRow = ViewSortByID.Item(theViewIndex).Row.GetChildRows("FKID")
        Dim i As Integer = 0
        For i = 0 To theRow.Length - 1
            theRow(i).Delete()
        Next
        ViewSortByID.Item(theViewIndex).Row.Delete()
        da = ConnectToAccessDB("select * from Replies")
        Dim upCode = New OleDbCommandBuilder(da)
        da.Update(AllMessages, "Replies")
        da = ConnectToAccessDB("select * from Posts")
        upCode = New OleDbCommandBuilder(da)
        da.Update(AllMessages, "Posts")
        SetScrollPosition()
        DataBind()

    End Sub

    ''' <summary>
    ''' Builds an OLE DB connection string from DBSource mapped to a physical path, and stores the
    ''' new connection in conn. With ContinueUpdateOnError set to False, Update throws at the first
    ''' row that fails.
    ''' </summary>
    Private Function ConnectToAccessDB(ByVal SQL As String) As OleDbDataAdapter
        Dim Path As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Page.Request.MapPath(DBSource)
        conn = New OleDbConnection(Path)
        Dim theda As New OleDbDataAdapter(SQL, conn)
        theda.ContinueUpdateOnError = False
        Return theda
    End Function

    Private Function UpdateDataSource() As Integer
    End Function

#End Region

#Region " Scroll Position "
    ''' <summary>
    ''' Keeps the page's scroll offset in hidden field __SCROLLLOC, updated on every scroll, so it
    ''' is posted back with the next postback.
    ''' </summary>
    Private Sub SaveScrollPosition()
        Page.RegisterHiddenField("__SCROLLLOC", "0")
        Dim sb As New System.Text.StringBuilder
        sb.Append("<script language='javascript'>")
        sb.Append("function SaveScrollLocation () {")
        sb.Append("     document.forms[0].__SCROLLLOC.value = document.body.scrollTop;")
        sb.Append("}")
        sb.Append("document.body.onscroll=SaveScrollLocation ;")
        sb.Append("</script>")
        Page.RegisterStartupScript("saveScroll", sb.ToString)
    End Sub

    ''' <summary>
    ''' Scrolls back to the posted offset after a postback. When the field is missing or not a
    ''' number, TryParse leaves 0 and the page opens at the top.
    ''' </summary>
    Private Sub SetScrollPosition()
        Dim sb As New System.Text.StringBuilder
        Dim theScrollTop As Integer
        Integer.TryParse(Page.Request("__SCROLLLOC"), theScrollTop)
        sb.Append("<script language='javascript'>")
        sb.Append("     window.scrollTo(0," & theScrollTop & ");")
        sb.Append("</script>")
        Page.RegisterStartupScript("setScroll", sb.ToString)
    End Sub
#End Region

#Region " DataGridEvent "
    ''' <summary>
    ''' BindBetween uses CurrentPageIndex, so the page is set before rebinding.
    ''' </summary>
    Private Sub Guestbook_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles Me.PageIndexChanged
        MyBase.CurrentPageIndex = e.NewPageIndex
        DataBind()
    End Sub

    ''' <summary>
    ''' Zero-based position of the row being bound within the page; -1 before the first item.
    ''' </summary>
    Private CurrentRowIndex As Integer

    ''' <summary>
    ''' Re-reads and splits the template on every bind after OnLoad, so edits to the file show
    ''' without a restart. The Delete column is shown only for admins.
    ''' </summary>
    Private Sub Guestbook_DataBinding(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DataBinding
        If RenderTheBlock = True Then
            Dim TemplateFile As String = DataGridTemplate.ReadFile(Page.Request.MapPath(TemplateSource))
            EachTemplate = Split(TemplateFile, "[--Delimiter--]")
            If AllowAdmin = True Then
                Columns(1).Visible = True
            Else
                Columns(1).Visible = False

            End If

        End If
        CurrentRowIndex = -1

    End Sub

#End Region

    ''' <summary>
    ''' Writes the defaults into ViewState, including a page size of 10 and numeric paging.
    ''' Attributes in page markup are applied after construction and override them.
    ''' </summary>
    Public Sub New()
        PageSize = 10
        PagerStyle.Mode = PagerMode.NumericPages
        BorderWidth = Unit.Pixel(0)
        BackColor = Color.Transparent
        FooterStyle.VerticalAlign = VerticalAlign.Top
        HeaderStyle.VerticalAlign = VerticalAlign.Bottom
        AllowPaging = True


        EmailDisplayType = EnumEmailDisplayType.Text
        RequireEmailAlert = ""
        RequireMessageAlert = "Please enter your Message!!"
        RequireNameAlert = "Please enter your name!!"
        RequireTopicAlert = ""
        Submit = "Submit"
        SendReply = "Send"
        ShowReply = "Reply"
        Cancel = "Cancel"

        TemplateSource = "Database/GuestbookTemplate.txt"
        DBSource = "Database/GuestbookDB.mdb"
        StyleSheetSource = "Database/GuestbookStyle.css"
        ShowLoginInterface = True
    End Sub
    ''' <summary>
    ''' Fixes the grid layout the templates rely on: no generated columns, with header and footer
    ''' shown. It also starts each request as non-admin until OnLoad reads the session.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        AutoGenerateColumns = False
        ShowHeader = True
        ShowFooter = True
        Me.CellPadding = 0
        Me.CellSpacing = 0
        AllowAdmin = False
    End Sub

End Class

End Namespace
