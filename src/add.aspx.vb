' Serves the page for adding a privileged account credential: it fills the site, account type and
' linkable-password lists, can check an Active Directory user name and password against the
' directory, and saves the entered values. On the first request Page_Load checks the session and
' security admin role, then fills the three combo boxes. The fill order matters because
' QueryPasswordtoLinkTo filters on the UserName text, and the check-password button's visibility
' depends on the Sites and AccountTypes selections together. Postbacks then drive the rest:
' changing the user name refills the password list, the two selection handlers show or hide the
' check button, and Save or Cancel leave for default.aspx.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.DirectoryServices
Imports Telerik.Web.UI

Public Class admin_privilegedaccounts_add
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Designer-style control fields; each name matches a control ID in the markup, and WithEvents
    ''' lets the Handles clauses below attach to them.
    ''' </summary>
    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents RadTabStrip1 As Global.Telerik.Web.UI.RadTabStrip
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Description As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label11 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Sites As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents AccountTypes As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Password As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CheckPasswordButton As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ConfirmPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PasswordsComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents PrivilegedUserAccountPage As Global.Telerik.Web.UI.RadPageView
    Protected WithEvents KeyType As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PassPhrase As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label9 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ConfirmPassPhrase As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label10 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PrivateKey As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents PublicKeyPage As Global.Telerik.Web.UI.RadPageView
    Protected WithEvents RadMultiPage1 As Global.Telerik.Web.UI.RadMultiPage
    Protected WithEvents SaveButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents CancelButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator1 As Global.System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator2 As Global.System.Web.UI.WebControls.CompareValidator
    Protected WithEvents ValidationSummary1 As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Setup runs only on the first request; on postbacks the lists keep their items from view
        ' state, so refilling them here would wipe the user's selections.
        If Page.IsPostBack = False Then

            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & Passwordstate.Common.ReturnCSSStyling

            ' Redirect with True ends the response, so a user without this role never reaches the
            ' list queries below.
            If Passwordstate.SecurityAdmin.QueryIfSecurityAdminRole("PS Privileged Account Credentials") = False Then
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If

            QuerySites()
            QueryPasswordtoLinkTo()
            QueryAccountTypes()

            ' On a passive node the Save link is greyed out, and its client-side click script is
            ' cleared so no client script runs from it.
            If Session("PassiveNode") = True Then
                SaveButton.Enabled = False
                SaveButton.OnClientClick = Nothing
                SaveButton.CssClass = "stLink2_Disabled"
            End If

        End If
    
    End Sub

    Protected Sub SaveButton_Click(sender As Object, e As System.EventArgs) Handles SaveButton.Click

        ' At least one secret is required. A user name with only a private key and no passphrase
        ' is rejected here too, because only Password and PassPhrase are checked.
        If PassPhrase.Text = "" And Password.Text = "" Then
            RadAjaxManager1.Alert("You must either being specifying a Password or PassPhrase value.")
            Exit Sub
        End If

        ' The linked-password value is converted with CInt; the default "-- Not Required --" entry
        ' has value "0", so an unlinked account passes 0. The site value passes as a string, "0"
        ' for Internal.
        Passwordstate.PrivilegedAccount.AddPrivilegedAccountCredentials(Description.Text, UserName.Text, Password.Text, AccountTypes.SelectedItem.Text, CInt(PasswordsComboBox.SelectedValue), KeyType.SelectedValue, PassPhrase.Text, PrivateKey.Text, Sites.SelectedValue)
        Response.Redirect("default.aspx")

    End Sub

    Protected Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Response.Redirect("default.aspx")
    End Sub

    Protected Sub QueryAccountTypes()

        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim i As Integer = 1
        Dim rowData As DataRow

        AccountTypes.Items.Clear()

        ' The prompt sits at index 0 with an empty value, and rows are then inserted from index 1
        ' upward, so they stay in query order below it.
        Dim newItem As New Telerik.Web.UI.RadComboBoxItem  ' Add a prompt to the top of the list - only required if not using a default value above
        newItem.Text = "- Select Account Type -"
        newItem.Value = ""
        newItem.Font.Italic = True
        AccountTypes.Items.Insert(0, newItem)

        Try

            ' On any failure the error text and stack trace go to the session and a debug entry is
            ' logged. The list then keeps only the prompt plus any rows added before the failure,
            ' and the page still renders.
            dt = Passwordstate.AccountType.QueryAccountTypes("", True)

            For Each rowData In dt.Rows
                Dim item As New Telerik.Web.UI.RadComboBoxItem
                item.Text = rowData("AccountType")
                item.Value = rowData("AccountTypeID")
                item.ImageUrl = "/images/LookupImages/" & rowData("ImageFileName").ToString
                AccountTypes.Items.Insert(i, item)
                i = i + 1
            Next

        Catch ex As Exception
            HttpContext.Current.Session("ErrorCode") = ex.Message
            HttpContext.Current.Session("stacktrace") = ex.StackTrace
            Passwordstate.Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
        Finally
            ' dt starts as a new DataTable, so Dispose still has an object to work on even when
            ' the query throws before assigning it.
            dt.Dispose()
        End Try

    End Sub

    Protected Sub CheckPasswordButton_Click(sender As Object, e As ImageClickEventArgs) Handles CheckPasswordButton.Click

        Dim DomainNetBIOS As String = ""

        If UserName.Text.Contains("\") Then

            Dim arrUserName As String() = UserName.Text.Split("\"c)
            DomainNetBIOS = arrUserName(0)

            If UserName.Text = "" Then
                RadAjaxManager1.Alert("'UserName' field is blank, so account validation cannot occur.")
                CheckPasswordButton.ImageUrl = "~/images/checkpassword.png"
                Exit Sub
            End If

            Dim ValidUser As Boolean = AuthenticateAccount(DomainNetBIOS)

            ' The result is shown by swapping the button image and queuing a call to the client
            ' function ShowVerifyStatus, which runs when the response loads.
            If ValidUser Then
                CheckPasswordButton.ImageUrl = "~/images/checkpassword_ok.png"
                Dim strMessage As String = "ShowVerifyStatus('UserName and Password matches');"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ShowMessage", strMessage, True)
            Else
                CheckPasswordButton.ImageUrl = "~/images/checkpassword_error.png"
                Dim strMessage As String = "ShowVerifyStatus('Domain or Account not found, or UserName/Password do not match.');"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ShowMessage", strMessage, True)
            End If

        Else

            If UserName.Text = "" Then
                RadAjaxManager1.Alert("'UserName' field is blank, so account validation cannot occur.")
                CheckPasswordButton.ImageUrl = "~/images/checkpassword.png"
                Exit Sub
            End If

            ' Only element 1 is taken, so "a@b@c" gives FQDN "b". A name without "@" gives no FQDN
            ' and is rejected just below.
            Dim arrFQDN As String() = UserName.Text.Split("@"c)
            Dim FQDN As String = ""
            If arrFQDN.Length > 1 Then
                FQDN = arrFQDN(1)
            End If

            If FQDN = "" Then
                RadAjaxManager1.Alert("Could not determine FQDN for 'UserName', so account validation cannot occur.")
                CheckPasswordButton.ImageUrl = "~/images/checkpassword.png"
                Exit Sub
            End If

            Dim ValidUser As Boolean = AuthenticateAccountFQDN(FQDN)

            If ValidUser Then
                CheckPasswordButton.ImageUrl = "~/images/checkpassword_ok.png"
                Dim strMessage As String = "ShowVerifyStatus('UserName and Password matches');"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ShowMessage", strMessage, True)
            Else
                CheckPasswordButton.ImageUrl = "~/images/checkpassword_error.png"
                Dim strMessage As String = "ShowVerifyStatus('Domain or Account not found, or UserName/Password do not match.');"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ShowMessage", strMessage, True)
            End If

        End If

    End Sub

    Public Sub QuerySites()

        Dim rowData As DataRow

        ' A single empty filter is passed, which is taken as asking for every site location.
        Dim filters(0) As String
        filters(0) = ""

        Dim dt As DataTable = Passwordstate.SiteLocation.QuerySiteLocations(filters)

        Dim i As Integer = 0
        For Each rowData In dt.Rows
            Dim item As New Telerik.Web.UI.RadComboBoxItem
            item.Text = rowData("SiteLocation").ToString
            item.Value = rowData("SiteID")
            Sites.Items.Insert(i, item)
            i = i + 1
        Next

        ' "Internal" is inserted at index 0 after the query rows and is selected by default. Its
        ' value "0" is what the selection handlers test to allow the credential check.
        Dim newItem As New Telerik.Web.UI.RadComboBoxItem
        newItem.Text = "Internal"
        newItem.Value = "0"
        newItem.Selected = True
        Sites.Items.Insert(0, newItem)
        Sites.DataBind()

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Returns True only when a secure bind with the typed user name and password succeeds and a
    ''' sAMAccountName search then finds the account. Any exception, including a rejected bind, is
    ''' caught and gives False, so False covers a bad password, an unknown domain and a missing
    ''' account alike.
    ''' </summary>
    Function AuthenticateAccount(ByVal ADDomainNetBIOS As String) As Boolean

        Dim FQDN As String = ""
        Dim ADDomainLDAP As String = ""
        Dim ADAccountFound As Boolean = False

        Try

            Dim arrUserName As String() = UserName.Text.Split("\"c)
            Dim AccountUserName = arrUserName(1)

            ' First we need to determine what the FQDN's of all our domains are
            Dim dt As DataTable = Passwordstate.ActiveDirectory.QueryADDomainByNetBIOSName(ADDomainNetBIOS)
            ' If several rows match, the last row's values win. If none match, FQDN stays empty
            ' and the LDAP path has no server part.
            For Each rowData As DataRow In dt.Rows
                FQDN = rowData("FQDN").ToString
                ADDomainLDAP = rowData("ADDomainLDAP").ToString
            Next
            dt.Dispose()

            Dim lcUserName As String = LCase(UserName.Text)

            ' Disposing the Using block releases the directory binding once the search is done.
            Using objEntry As New System.DirectoryServices.DirectoryEntry("LDAP://" & FQDN, lcUserName, Password.Text, AuthenticationTypes.Secure)
                Dim AccountSearch As New DirectorySearcher(objEntry)
                AccountSearch.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(AccountUserName) & ")"
                AccountSearch.PropertiesToLoad.Add("cn")
                Dim AccountResult As SearchResult = AccountSearch.FindOne
                If AccountResult Is Nothing Then
                    ADAccountFound = False
                Else
                    ADAccountFound = True
                End If
                AccountResult = Nothing
                AccountSearch.Dispose()
                AccountSearch = Nothing
            End Using

        Catch ex As Exception
            ADAccountFound = False
        End Try

        Return ADAccountFound

    End Function

    ''' <summary>
    ''' Works like AuthenticateAccount but binds to the given FQDN and searches on
    ''' userPrincipalName, using the whole lower-cased user name as the value.
    ''' </summary>
    Function AuthenticateAccountFQDN(ByVal FQDN As String) As Boolean

        Dim ADAccountFound As Boolean = False

        Try

            Dim lcUserName As String = LCase(UserName.Text)

            Using objEntry As New System.DirectoryServices.DirectoryEntry("LDAP://" & FQDN, lcUserName, Password.Text, AuthenticationTypes.Secure)
                Dim AccountSearch As New DirectorySearcher(objEntry)
                AccountSearch.Filter = "(userPrincipalName=" & EscapeLdapFilterValue(lcUserName) & ")"
                AccountSearch.PropertiesToLoad.Add("cn")
                Dim AccountResult As SearchResult = AccountSearch.FindOne
                If AccountResult Is Nothing Then
                    ADAccountFound = False
                Else
                    ADAccountFound = True
                End If
                AccountResult = Nothing
                AccountSearch.Dispose()
                AccountSearch = Nothing
            End Using

        Catch ex As Exception
            ADAccountFound = False
        End Try

        Return ADAccountFound

    End Function

    ''' <summary>
    ''' Escapes the LDAP filter special characters so user input cannot change the filter's
    ''' structure. Backslash is replaced first; otherwise the backslashes added for the other
    ''' characters would be escaped again. Example: "a*b(c)" becomes "a\2ab\28c\29". Nothing becomes
    ''' an empty string.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Refills the linkable passwords whenever the user name changes, since the query is filtered
    ''' by that name.
    ''' </summary>
    Protected Sub UserName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UserName.TextChanged
        QueryPasswordtoLinkTo()
    End Sub

    Public Sub QueryPasswordtoLinkTo()

        ' Cleared first because this runs again on each user name change.
        PasswordsComboBox.Items.Clear()

        Dim rowData As DataRow
        Dim dt As DataTable

        dt = Passwordstate.Password.QueryResetEnabledPasswords(UserName.Text)
        Dim i = 0

        For Each rowData In dt.Rows
            Dim item As New Telerik.Web.UI.RadComboBoxItem
            ' Each entry reads, for example, "Path\jsmith (Title -> Description)". Rows without an
            ' image file get the generic key bullet.
            item.Text = rowData("TreePathUserName").ToString & " (" & rowData("Title").ToString & " -> " & rowData("Description").ToString & ")"
            item.Value = rowData("PasswordID")
            If rowData("ImageFileName").ToString = "" Then
                item.ImageUrl = "~/images/bullet_key.png"
            Else
                item.ImageUrl = "/images/LookupImages/" & rowData("ImageFileName").ToString
            End If
            PasswordsComboBox.Items.Insert(i, item)
            i = i + 1
        Next

        ' The "-- Not Required --" default is inserted at index 0 after the rows and selected. Its
        ' value "0" is what SaveButton_Click converts when no password is linked.
        Dim newItem As New Telerik.Web.UI.RadComboBoxItem
        newItem.Text = "-- Not Required --"
        newItem.Value = "0"
        newItem.Selected = True
        PasswordsComboBox.Items.Insert(0, newItem)

        dt.Dispose()

    End Sub

    Private Sub Sites_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles Sites.SelectedIndexChanged

        ' The same rule is applied in both selection handlers, so it holds whichever combo changes
        ' last. The check button is shown only for the "Active Directory" type on the Internal
        ' site, and its image is reset to the neutral icon so an earlier result is not left
        ' showing.
        If AccountTypes.SelectedItem.Text = "Active Directory" Then
            CheckPasswordButton.ImageUrl = "/images/checkpassword.png"

            If Sites.SelectedValue = "0" Then
                CheckPasswordButton.Visible = True
            Else
                CheckPasswordButton.Visible = False
            End If

        Else
            CheckPasswordButton.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Same visibility rule as Sites_SelectedIndexChanged. It compares against the displayed item
    ''' text, so an account type renamed in the lookup data would no longer show the button.
    ''' </summary>
    Private Sub AccountTypes_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles AccountTypes.SelectedIndexChanged

        If AccountTypes.SelectedItem.Text = "Active Directory" Then
            CheckPasswordButton.ImageUrl = "/images/checkpassword.png"

            If Sites.SelectedValue = "0" Then
                CheckPasswordButton.Visible = True
            Else
                CheckPasswordButton.Visible = False
            End If

        Else
            CheckPasswordButton.Visible = False
        End If

    End Sub

End Class
