' The data classes that add.aspx.vb calls, over the SQLite database made from App_Data/schema.sql.
Namespace Passwordstate

    ''' <summary>Runs SQL with its values as parameters on the database named by the "Database" connection string.</summary>
    Friend Class Database

        Private Shared Function Command(ByVal strSQL As String, ByVal values As Object()) As SqliteCommand
            Dim conn As New SqliteConnection(ConfigurationManager.ConnectionStrings("Database").ConnectionString)
            conn.Open()
            Dim cmd As New SqliteCommand(strSQL, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Shared Function Query(ByVal strSQL As String, ByVal ParamArray values As Object()) As DataTable
            Dim dt As New DataTable
            Using cmd As SqliteCommand = Command(strSQL, values), conn As SqliteConnection = cmd.Connection
                Using adapter As New SqliteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Public Shared Sub Execute(ByVal strSQL As String, ByVal ParamArray values As Object())
            Using cmd As SqliteCommand = Command(strSQL, values), conn As SqliteConnection = cmd.Connection
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

    Public Class Common

        ''' <summary>Sends a visitor with no signed-in user to the sign-in page, and keeps the install's PassiveNode setting in the session.</summary>
        Public Shared Sub QuerySessionStatus(ByVal path As String)
            Dim context As HttpContext = HttpContext.Current
            If context.Session("PassiveNode") Is Nothing Then
                context.Session("PassiveNode") = CBool(ConfigurationManager.AppSettings("PassiveNode"))
            End If
            If context.Session("UserID") Is Nothing Then
                context.Response.Redirect("/logon.aspx?ReturnUrl=" & HttpUtility.UrlEncode(path), True)
            End If
        End Sub

        ''' <summary>A style block of the styling that the install keeps in the database.</summary>
        Public Shared Function ReturnCSSStyling() As String
            Dim css As New Text.StringBuilder
            For Each rowData As DataRow In Database.Query("SELECT Selector, Declarations FROM Styling").Rows
                css.AppendLine(rowData("Selector") & " { " & rowData("Declarations") & " }")
            Next
            Return "<style type=""text/css"">" & Environment.NewLine & css.ToString & "</style>"
        End Function

        Public Shared Sub AddDebugInfoData(ByVal category As String, ByVal details As String, ByVal level As String)
            Database.Execute("INSERT INTO DebugInfo (DateTime, Category, Details, Level) VALUES (@p0, @p1, @p2, @p3)", DateTime.Now, category, details, level)
        End Sub

    End Class

    Public Class SecurityAdmin

        ''' <summary>True when the signed-in user holds the role.</summary>
        Public Shared Function QueryIfSecurityAdminRole(ByVal role As String) As Boolean
            Return Database.Query("SELECT UserID FROM SecurityAdmins WHERE UserID = @p0 AND Role = @p1", HttpContext.Current.Session("UserID"), role).Rows.Count > 0
        End Function

    End Class

    Public Class AccountType

        ''' <summary>The account types whose name contains the filter, sorted by name or by ID.</summary>
        Public Shared Function QueryAccountTypes(ByVal filter As String, ByVal sortByName As Boolean) As DataTable
            Return Database.Query("SELECT AccountTypeID, AccountType, ImageFileName FROM AccountTypes WHERE AccountType LIKE '%' || @p0 || '%' ORDER BY " & If(sortByName, "AccountType", "AccountTypeID"), filter)
        End Function

    End Class

    Public Class SiteLocation

        ''' <summary>The sites whose name contains the first filter.</summary>
        Public Shared Function QuerySiteLocations(ByVal filters As String()) As DataTable
            Return Database.Query("SELECT SiteID, SiteLocation FROM SiteLocations WHERE SiteLocation LIKE '%' || @p0 || '%' ORDER BY SiteLocation", filters(0))
        End Function

    End Class

    Public Class Password

        ''' <summary>The passwords enabled for resets whose user name matches.</summary>
        Public Shared Function QueryResetEnabledPasswords(ByVal userName As String) As DataTable
            Return Database.Query("SELECT PasswordID, TreePath || '\' || UserName AS TreePathUserName, Title, Description, ImageFileName FROM Passwords WHERE ResetEnabled = 1 AND UserName = @p0 ORDER BY TreePath, Title", userName)
        End Function

    End Class

    Public Class ActiveDirectory

        Public Shared Function QueryADDomainByNetBIOSName(ByVal netBIOSName As String) As DataTable
            Return Database.Query("SELECT FQDN, ADDomainLDAP FROM ADDomains WHERE NetBIOSName = @p0", netBIOSName)
        End Function

    End Class

    Public Class PrivilegedAccount

        ''' <summary>Stores the account, its type resolved from its display text to its ID.</summary>
        Public Shared Sub AddPrivilegedAccountCredentials(ByVal description As String, ByVal userName As String, ByVal password As String, ByVal accountType As String, ByVal passwordID As Integer, ByVal keyType As String, ByVal passPhrase As String, ByVal privateKey As String, ByVal siteID As String)
            Database.Execute("INSERT INTO PrivilegedAccounts (Description, UserName, Password, AccountTypeID, PasswordID, KeyType, PassPhrase, PrivateKey, SiteID) " &
                "VALUES (@p0, @p1, @p2, (SELECT AccountTypeID FROM AccountTypes WHERE AccountType = @p3), @p4, @p5, @p6, @p7, @p8)",
                description, userName, password, accountType, passwordID, keyType, passPhrase, privateKey, CInt(siteID))
        End Sub

    End Class

End Namespace
