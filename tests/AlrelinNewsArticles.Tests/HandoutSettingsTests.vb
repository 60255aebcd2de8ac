Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Alrelin.NewsArticles
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports Xunit

''' <summary>
''' Each test is the settings control of the handout module (20) as the example page hosts it: the
''' class inherits the control to reach its controls, made as its markup makes them. A fresh site
''' holds news modules 10 (Home) and 11 (Home -> News) that the current user "editor" may edit, 12
''' that only administrators may edit, and their categories.
''' </summary>
Public Class HandoutSettingsTests
    Inherits HandoutSettings

    ''' <summary>
    ''' Climbs four directories from the assembly's base directory, which the constructor makes
    ''' current, to reach the scripts and resource file the tests load.
    ''' </summary>
    Private Const Root As String = "../../../../"

    ''' <summary>
    ''' A new instance is built for each test, so each test gets its own site. It resets and seeds
    ''' the database, then builds the request context, and only then hosts the control, which reads
    ''' both.
    ''' </summary>
    Public Sub New()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        ' Removes the database file and its two side files, so no rows from an earlier run
        ' survive. File.Delete does nothing for a file that is not there.
        For Each name As String In {"test-site.db", "test-site.db-wal", "test-site.db-shm"}
            File.Delete(name)
        Next
        ' The platform schema runs before the module's script, and the seed rows below need tables
        ' from both.
        DataProvider.Instance().ExecuteScript(File.ReadAllText(Root & "stubs/DotNetNuke/Install/DotNetNuke.SqlDataProvider"))
        DataProvider.Instance().ExecuteScript(File.ReadAllText(Root & "AlrelinNewsArticles/sql/NewsArticles.SqlDataProvider"))
        ' Role 3 (Editors) holds user 3. Modules 10 and 11 grant EDIT to that role, and 12 grants
        ' it to role 1 only. Categories 1 and 2 belong to module 10, 3 and 4 to module 11, and
        ' module 12 has none.
        DataProvider.Instance().ExecuteScript("INSERT INTO Roles VALUES (3, 0, 'Editors');
            INSERT INTO Users (UserID, Username) VALUES (3, 'editor');
            INSERT INTO UserPortals VALUES (3, 0);
            INSERT INTO UserRoles (UserID, RoleID) VALUES (3, 3);
            INSERT INTO Tabs VALUES (2, 0, 'News', '//Home//News', 1, 0), (3, 0, 'Private', '//Private', -1, 0);
            INSERT INTO Modules (ModuleID, ModuleDefID, PortalID) VALUES (10, 1, 0), (11, 1, 0), (12, 1, 0), (20, 2, 0);
            INSERT INTO TabModules (TabModuleID, TabID, ModuleID, ModuleTitle) VALUES (10, 1, 10, 'Headlines'), (11, 2, 11, 'Sport'), (12, 3, 12, 'Board'), (20, 1, 20, 'Handout');
            INSERT INTO ModulePermission (ModuleID, PermissionKey, RoleID) VALUES (10, 'EDIT', 3), (11, 'EDIT', 3), (12, 'EDIT', 1);
            INSERT INTO NewsArticles_Category (CategoryID, ModuleID, Name) VALUES (1, 10, 'Politics'), (2, 10, 'Arts'), (3, 11, 'Tennis'), (4, 11, 'Football')")
        ' The response writes to TextWriter.Null, so any output is discarded. Portal 0 and the
        ' user "editor" are placed in Items, where the platform looks up the current portal and
        ' user.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/ModuleSettings.aspx", ""), New HttpResponse(TextWriter.Null))
        HttpContext.Current.Items("PortalSettings") = New PortalSettings(0)
        HttpContext.Current.Items("UserInfo") = UserController.GetUserByName(0, "editor")
        Host()
    End Sub

    ''' <summary>
    ''' The control as a later request of the page has it, on the same site.
    ''' </summary>
    Private Sub New(sameSite As Boolean)
        ' Skips the reset and seeding. The second control therefore reads the database and context
        ' left by the instance that creates it.
        Host()
    End Sub

    ''' <summary>
    ''' Stands in for what the markup would do: it sets up the page and module, creates every child
    ''' control, and configures the lists and the grid.
    ''' </summary>
    Private Sub Host()
        Dim request As HttpContext = HttpContext.Current
        ' The Page is constructed while HttpContext.Current is Nothing. The saved context is
        ' restored straight after, so the rest of the setup and the test run under it.
        HttpContext.Current = Nothing
        Page = New Page()
        HttpContext.Current = request
        ' Handout module 20 becomes the configuration, and the Stored helper reads this module's
        ' settings back.
        ModuleConfiguration = New ModuleController().GetModule(20, -1)
        LocalResourceFile = Root & "AlrelinNewsArticles/src/App_LocalResources/HandoutSettings.ascx"
        ' Only non-public instance properties declared on HandoutSettings are walked, so inherited
        ' members such as Page are left alone. Each one of a Control type gets a new instance of
        ' its declared type, so none stays Nothing.
        For Each field As PropertyInfo In GetType(HandoutSettings).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If GetType(Control).IsAssignableFrom(field.PropertyType) Then field.SetValue(Me, Activator.CreateInstance(field.PropertyType))
        Next
        ' The list binds CategoryInfo rows: the value is the ID and the text is the name. So
        ' selecting Football stores "4".
        lstCategories.DataValueField = "CategoryID"
        lstCategories.DataTextField = "Name"
        grdPermissions.DataKeyField = "Value"
        Dim submit As New TemplateColumn()
        ' Each grid row gets a checkbox with ID chkSubmit. Submit finds it again, but only after
        ' LoadSettings has bound the grid.
        submit.ItemTemplate = New CompiledTemplateBuilder(Sub(cell) cell.Controls.Add(New CheckBox() With {.ID = "chkSubmit"}))
        grdPermissions.Columns.Add(submit)
    End Sub

    ''' <summary>
    ''' Returns the item texts in list order, so the assertions also check sorting.
    ''' </summary>
    Private Shared Function Texts(list As ListControl) As String()
        Return list.Items.Cast(Of ListItem)().Select(Function(item) item.Text).ToArray()
    End Function

    Private Function Submit(row As Integer) As CheckBox
        Return CType(grdPermissions.Items(row).FindControl("chkSubmit"), CheckBox)
    End Function

    ''' <summary>
    ''' Tab-module settings hold the tab and module picked as the source. Every other value sits in
    ''' module 20's own settings.
    ''' </summary>
    Private Shared Function Stored(name As String, Optional tabModule As Boolean = False) As String
        Dim controller As New ModuleController()
        Return CStr(If(tabModule, controller.GetTabModuleSettings(20), controller.GetModuleSettings(20))(name))
    End Function

    ''' <summary>
    ''' Module 12 is not offered, because editor holds no EDIT right on it. Categories come sorted
    ''' by name: Arts comes before Politics although Politics has ID 1. The value "2-11" is tab 2
    ''' and module 11, stored as NewsHandoutTabID 2 and NewsHandoutModuleID 11. The username
    ''' "editor" is stored as its user ID, 3.
    ''' </summary>
    <Fact>
    Public Sub OpensChangesAndSavesTheSettings()
        LoadSettings()
        Assert.Equal({"Home -> Headlines", "Home -> News -> Sport"}, Texts(drpModuleID))
        Assert.Equal({"Arts", "Politics"}, Texts(lstCategories))
        drpModuleID.SelectedValue = "2-11"
        drpModuleID_SelectedIndexChanged(drpModuleID, EventArgs.Empty)
        Assert.Equal({"Football", "Tennis"}, Texts(lstCategories))
        lstCategoryMode.SelectedValue = "Specific"
        lstCategoryMode_SelectedIndexChanged(lstCategoryMode, EventArgs.Empty)
        Assert.True(lstCategories.Enabled)
        lstFooterOptions.SelectedValue = "None"
        lstFooterOptions_SelectedIndexChanged(lstFooterOptions, EventArgs.Empty)
        Assert.False(trFooterHeight.Visible)
        lstCategories.Items(0).Selected = True
        txtSuggestedUsername.Text = "editor"
        drpPageSize.SelectedValue = "Letter"
        txtMarginLeft.Text = "5"
        UpdateSettings()

        Assert.Equal("2", Stored("NewsHandoutTabID", True))
        Assert.Equal("11", Stored("NewsHandoutModuleID", True))
        ' Module 20 ends up with 26 module settings.
        Assert.Equal(26, New ModuleController().GetModuleSettings(20).Count)
        Assert.Equal("3", Stored("NewsHandoutUserID"))
        Assert.Equal("Specific", Stored("NewsHandoutFilterMode"))
        Assert.Equal("4", Stored("NewsHandoutCategories"))
        Assert.Equal("None", Stored("NewsHandoutFooter"))
        Assert.Equal("Letter", Stored("NewsHandoutPageSize"))
        Assert.Equal("5", Stored("NewsHandoutMarginLeft"))
    End Sub

    ''' <summary>
    ''' With both of module 11's categories selected, the stored value is "4,3". That is list order
    ''' (Football, then Tennis), not ID order.
    ''' </summary>
    <Fact>
    Public Sub CategoryAndRoleListsRoundTrip()
        LoadSettings()
        drpModuleID.SelectedValue = "2-11"
        drpModuleID_SelectedIndexChanged(drpModuleID, EventArgs.Empty)
        For Each item As ListItem In lstCategories.Items
            item.Selected = True
        Next
        ' Only row 1 is ticked, yet the stored roles start with Administrators.
        Submit(1).Checked = True
        UpdateSettings()
        Assert.Equal("4,3", Stored("NewsHandoutCategories"))
        Assert.Equal("Administrators;Editors", Stored("NewsHandoutSubmissionRoles"))

        ' Writes the roles straight into the table. This shows that loading reads the stored
        ' value: row 1 comes back unticked, and row 0 stays ticked and disabled.
        DataProvider.Instance().ExecuteScript("UPDATE ModuleSettings SET SettingValue = 'Registered Users' WHERE SettingName = 'NewsHandoutSubmissionRoles'")
        Dim reloaded As New HandoutSettingsTests(True)
        reloaded.LoadSettings()
        Assert.Equal({"Football", "Tennis"}, Texts(reloaded.lstCategories))
        Assert.True(reloaded.lstCategories.Items.Cast(Of ListItem)().All(Function(item) item.Selected))
        Assert.Equal({True, False, True}, {0, 1, 2}.Select(Function(row) reloaded.Submit(row).Checked))
        Assert.False(reloaded.Submit(0).Enabled)
    End Sub

    ''' <summary>
    ''' With nothing stored, each field shows its default. Footer options default to Text, so the
    ''' footer page-number row is visible.
    ''' </summary>
    <Fact>
    Public Sub OpensWithTheDefaults()
        LoadSettings()
        Assert.Equal({"All categories", "Only the selected categories"}, Texts(lstCategoryMode))
        Assert.Equal("All", lstCategoryMode.SelectedValue)
        Assert.False(lstCategories.Enabled)
        Assert.Equal("", txtSuggestedUsername.Text)
        Assert.Equal({"A4", "Portrait", "Normal"}, {drpPageSize.SelectedValue, drpPageOrientation.SelectedValue, drpPageCompression.SelectedValue})
        Assert.Equal({"20", "20", "20", "20"}, {txtMarginLeft.Text, txtMarginRight.Text, txtMarginBottom.Text, txtMarginTop.Text})
        Assert.Equal({"Template", "100", "Helvetica", "Black", "18"}, {lstHeaderOptions.SelectedValue, txtHeaderHeight.Text, drpHeaderFont.SelectedValue, drpHeaderColor.SelectedValue, txtHeaderTextSize.Text})
        Assert.Equal({"Text", "100", "HelveticaOblique", "Black", "8", "[NAME]"}, {lstFooterOptions.SelectedValue, txtFooterHeight.Text, drpFooterTextFont.SelectedValue, drpFooterColor.SelectedValue, txtFooterTextSize.Text, txtFooter.Text})
        Assert.Equal({False, False, True}, {chkHeaderCoverPage.Checked, chkFooterCoverPage.Checked, chkFooterPageNumber.Checked})
        Assert.Equal({True, False}, {trHeaderHeight.Visible, trHeaderText.Visible})
        Assert.True(trFooterPageNumber.Visible)
    End Sub

    ''' <summary>
    ''' The second save keeps 12 and 100 because "-3" and "-1" are negative. The third save stores
    ''' A5 but leaves the header at Template. It also appends a literal containing "Error" as the
    ''' control's last child.
    ''' </summary>
    <Fact>
    Public Sub ANegativeMarginKeepsTheStoredOneAndANonNumericOneStopsTheSave()
        LoadSettings()
        txtMarginLeft.Text = "12"
        UpdateSettings()
        txtMarginLeft.Text = "-3"
        txtHeaderHeight.Text = "-1"
        UpdateSettings()
        Assert.Equal("12", Stored("NewsHandoutMarginLeft"))
        Assert.Equal("100", Stored("NewsHandoutHeaderHeight"))

        drpPageSize.SelectedValue = "A5"
        txtMarginRight.Text = "wide"
        lstHeaderOptions.SelectedValue = "None"
        UpdateSettings()
        Assert.Contains("Error", CType(Controls(Controls.Count - 1), LiteralControl).Text)
        Assert.Equal("A5", Stored("NewsHandoutPageSize"))
        Assert.Equal("Template", Stored("NewsHandoutHeader"))
    End Sub

End Class
