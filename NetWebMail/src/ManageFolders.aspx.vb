' Lists the signed-in user's personal mail folders in a list box and passes add, edit and delete
' requests to ManageFolder.aspx through the query string. Every request loads the language token
' map. The first request also focuses the Add button, makes a double-click on the list post back,
' and fills the list from the folder DataSet. On a later postback, a double-click opens the edit
' action for the selected folder. Each list item holds the indented folder name as its text and
' the folder's relative path as its value, and the handlers URL-encode both into the redirect.
Option Strict Off
Option Explicit On 

Imports System.Web.UI.WebControls

Public Class ManageFolders
	Inherits System.Web.UI.Page
	
	Public oLanguageTokens As CylaTia.LanguageTokens
       Protected WithEvents lbFolders As System.Web.UI.WebControls.ListBox
       Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
       Protected WithEvents btnEdit As System.Web.UI.WebControls.Button
       Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
	Protected UscCapImg As uscCapImg
       Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
	
	
#Region " Web Form Designer Generated Code "
	
	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		
	End Sub
	
	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object
	
	'NOTE: The following procedure is required by the Web Form Designer
	'It can be modified using the Web Form Designer.  
	'Do not modify it using the code editor.
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub
	
#End Region
	
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim oReg As New CylaTia.RegistryAccess()
           Dim sTokenPath As String

           ' The token map file name combines the registry application directory with the session
           ' language, so each language needs its own map file in that directory.
           sTokenPath = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" _
           & Session("lang") & ".map"
           oLanguageTokens = New CylaTia.LanguageTokens(sTokenPath)

           UscCapImg.Text = "[ME_TXT-PersonalFolders]"
		
		If Not Page.IsPostBack Then
			Dim sScript As String = "<script language=JavaScript>" & vbCrLf
			sScript = sScript & "var oText=document.getElementById('" & btnAdd.UniqueID & "');" & vbCrLf
			sScript = sScript & "if (oText != null)" & vbCrLf
			sScript = sScript & "oText.focus();" & vbCrLf
			sScript = sScript & "</script>"
			RegisterStartupScript("FocusScript", sScript)
			
			' The double-click posts back with the list box's UniqueID as the event target, which
			' the postback branch below tests for.
			lbFolders.Attributes.Add("ondblClick", "__doPostBack('" & lbFolders.UniqueID & "','')")
			ListFolders()
		Else
			' Button postbacks carry other event targets and go to their Click handlers instead.
			' The list items survive the postback through view state, because ListFolders runs
			' only on the first request.
			If Request.Item("__EVENTTARGET") = lbFolders.UniqueID Then
				If Not lbFolders.SelectedItem Is Nothing Then
					Response.Redirect("ManageFolder.aspx?FolderAction=Edit&CurrentFolder=" & Server.UrlEncode(lbFolders.SelectedItem.Text) & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
				End If
			End If
		End If
	End Sub
	
	Private Sub ListFolders()
		Dim sPwd, sDomain, sUserName As String
		Dim iIndentCount As Integer
		Dim oUtil As New CylaTia.Utilities()
		
		' An empty user name means the session has ended, and Response.Redirect stops the request
		' here.
		If Len(Session("AUTH_USERNAME")) <= 0 Then Response.Redirect("Timeout.aspx")
		
		sDomain = Session("POSTOFFICE")
		sUserName = Session("AUTH_USERNAME")
		sPwd = Session("AUTH_PASSWORD")
		
		
		Dim olFolders As New CylaTia.MailFolders()
		
		' If a ME root dir is stored in a session var, use it,
		' otherwise use the default.
		If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then olFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
		
		Dim oData As DataSet = olFolders.GetFolders(sDomain, sUserName, sPwd, "\")
		' The root path that GetFolders ends up using is saved to the session so later calls reuse
		' it.
		Session("POSTOFFICE_ROOT_PATH") = olFolders.PostofficeRootPath
		
		Dim iCounter As Integer
		If oData.Tables(0).Rows.Count > 0 Then
			
			Dim oRow As DataRow
			Dim sRelativeFolderPath, sFolderName, sMandatory As String
			For Each oRow In oData.Tables(0).Rows
				' The parent path and name are joined and upper-cased before the comparison.
				' Top-level "Inbox" under "\" gives "\INBOX" and is hidden, but "Inbox" inside
				' another folder is still listed.
				sMandatory = UCase(oRow.Item("FolderParentRelativePath").ToString & oRow.Item("FolderName").ToString)
				
				If sMandatory <> "\CONTACTS" AndAlso sMandatory <> "\INBOX" AndAlso sMandatory <> "\SENT ITEMS" AndAlso _
				sMandatory <> "\DELETED ITEMS" AndAlso sMandatory <> "\DRAFTS" AndAlso sMandatory <> "\CALENDAR" Then
					' Indent depth comes from the number of "\"-separated fields in the parent
					' path, offset by 2.
					iIndentCount = oUtil.GetFieldCount(oRow.Item("FolderParentRelativePath"), "\") - 2
					iCounter = iCounter + 1
					sFolderName = oRow.Item("FolderName").ToString
					sRelativeFolderPath = oRow.Item("FolderParentRelativePath").ToString & sFolderName
					lbFolders.Items.Add(New ListItem(oUtil.GetIndentSpaces(iIndentCount) & sFolderName, sRelativeFolderPath))
				End If
			Next
			' If every row was a mandatory folder, one placeholder item is shown and the list is
			' disabled. If the table has no rows at all, this block is skipped and the list stays
			' empty and enabled.
			If iCounter <= 0 Then
				lbFolders.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]"), oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]")))
				lbFolders.Enabled = False
			End If
			
		End If
		oUtil = Nothing
		
	End Sub
	
	Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
		Response.Redirect("ManageFolder.aspx?FolderAction=Add")
	End Sub
	
	Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
		' With no selection, the click does nothing and the page simply renders again.
		If Not lbFolders.SelectedItem Is Nothing Then Response.Redirect("ManageFolder.aspx?FolderAction=Edit&CurrentFolder=" & Server.UrlEncode(lbFolders.SelectedItem.Text) & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
	End Sub
	
	
	Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
		' The folder is not deleted here; ManageFolder.aspx performs the delete action for the
		' selected path.
		If Not lbFolders.SelectedItem Is Nothing Then Response.Redirect("ManageFolder.aspx?FolderAction=Delete&CurrentFolder=" & Server.UrlEncode(lbFolders.SelectedItem.Text) & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
	End Sub
End Class
