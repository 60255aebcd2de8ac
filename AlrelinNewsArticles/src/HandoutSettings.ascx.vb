Imports ExpertPdf.HtmlToPdf
Imports System.Drawing
Imports System.Web.UI.WebControls

Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.FileSystem
Imports DotNetNuke.UI

Partial Public Class HandoutSettings
    Inherits DotNetNuke.Entities.Modules.ModuleSettingsBase

#Region " Private Methods "

    Private Sub AdjustCategoryVisibility()
        If (lstCategoryMode.SelectedValue = "All") Then
            ' All only disables the list. Its selections stay and are still saved.
            lstCategories.Enabled = False
        Else
            lstCategories.Enabled = True
        End If
    End Sub

    Private Sub AdjustFooterVisibility()
        ' The item values are HandoutOptionType names from BindOptions, so Enum.Parse
        ' round-trips them. A selection must exist before this runs.
        Dim headerType As HandoutOptionType = CType(System.Enum.Parse(GetType(HandoutOptionType), lstHeaderOptions.SelectedValue), HandoutOptionType)
        ' Height applies to any header other than None. Text, font, colour and size apply only
        ' to Text.
        trHeaderHeight.Visible = (headerType <> HandoutOptionType.None)
        trHeaderText.Visible = (headerType = HandoutOptionType.Text)
        trHeaderTextFont.Visible = (headerType = HandoutOptionType.Text)
        trHeaderTextColor.Visible = (headerType = HandoutOptionType.Text)
        trHeaderTextSize.Visible = (headerType = HandoutOptionType.Text)


        Dim footerType As HandoutOptionType = CType(System.Enum.Parse(GetType(HandoutOptionType), lstFooterOptions.SelectedValue), HandoutOptionType)
        ' The footer has the same rules as the header. In addition, the cover-page row shows
        ' for any non-None type, and the page-number row shows only for Text.
        trFooterCoverPage.Visible = (footerType <> HandoutOptionType.None)
        trFooterHeight.Visible = (footerType <> HandoutOptionType.None)
        trFooterText.Visible = (footerType = HandoutOptionType.Text)
        trFooterTextFont.Visible = (footerType = HandoutOptionType.Text)
        trFooterTextColor.Visible = (footerType = HandoutOptionType.Text)
        trFooterTextSize.Visible = (footerType = HandoutOptionType.Text)
        trFooterPageNumber.Visible = (footerType = HandoutOptionType.Text)
    End Sub

    Private Sub BindCategories()
        lstCategories.Items.Clear()
        If (drpModuleID.Items.Count > 0) Then
            Dim moduleID As String = drpModuleID.SelectedValue
            ' The dropdown value has the form "TabID-ModuleID", so split(1) is the module ID.
            ' "52-417" gives categories of module 417.
            Dim split() As String = moduleID.Split(Convert.ToChar("-"))

            Dim objCategoryController As New CategoryController()
            lstCategories.DataSource = objCategoryController.GetCategoryListAll(Convert.ToInt32(split(1)), Null.NullInteger, CategorySortType.Name)
            lstCategories.DataBind()
        End If
    End Sub

    Private Sub BindCategoryMode()
        For Each enumValue As Integer In [Enum].GetValues(GetType(HandoutFilterType))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(HandoutFilterType), enumValue)
            ' The resource key is the member name plus "Filter", so All looks up "AllFilter".
            lstItem.Text = Localization.GetString([Enum].GetName(GetType(HandoutFilterType), enumValue) & "Filter", LocalResourceFile)
            lstCategoryMode.Items.Add(lstItem)
        Next
    End Sub

    Private Sub BindModules()
        Dim objDesktopModuleController As New DesktopModuleController()
        ' If this desktop module is not installed, the dropdown stays empty. UpdateSettings
        ' then saves nothing.
        Dim objDesktopModuleInfo As DesktopModuleInfo = objDesktopModuleController.GetDesktopModuleByModuleName("EvnoNor - NewsArticles")

        If (objDesktopModuleInfo Is Nothing) Then
            Return
        End If

        Dim objTabController As New DotNetNuke.Entities.Tabs.TabController()
        Dim tabs As System.Collections.ArrayList = objTabController.GetTabs(PortalId)

        For Each objTabInfo As DotNetNuke.Entities.Tabs.TabInfo In tabs
            If (objTabInfo IsNot Nothing) Then
                If (objTabInfo.IsDeleted = False) Then

                    Dim objModuleController As New DotNetNuke.Entities.Modules.ModuleController()
                    Dim modules As Dictionary(Of Integer, DotNetNuke.Entities.Modules.ModuleInfo) = objModuleController.GetTabModules(objTabInfo.TabID)

                    For Each kvp As KeyValuePair(Of Integer, DotNetNuke.Entities.Modules.ModuleInfo) In modules

                        Dim objModuleInfo As DotNetNuke.Entities.Modules.ModuleInfo = kvp.Value

                        If (objModuleInfo.IsDeleted = False) Then
                            If (objModuleInfo.DesktopModuleID = objDesktopModuleInfo.DesktopModuleID) Then

                                ' Only modules the current user may edit are offered.
                                Dim hasAccess As Boolean = (DotNetNuke.Security.PortalSecurity.IsInRoles(objModuleInfo.AuthorizedEditRoles) And (objModuleInfo.IsDeleted = False))
                                If (hasAccess) Then

                                    Dim tabbedModuleName As String = objTabInfo.TabName
                                    Dim objTab As DotNetNuke.Entities.Tabs.TabInfo = objTabInfo
                                    ' Walks up the parent tabs to build a breadcrumb such as
                                    ' "Home -> News -> Latest". It stops early if a parent tab
                                    ' cannot be found.
                                    Do While objTab.ParentId <> Null.NullInteger
                                        objTab = objTabController.GetTab(objTab.ParentId, objTabInfo.PortalID, False)
                                        If (objTab Is Nothing) Then
                                            Exit Do
                                        End If
                                        tabbedModuleName = objTab.TabName & " -> " & tabbedModuleName
                                    Loop


                                    Dim lstItem As New ListItem()
                                    ' This "TabID-ModuleID" format is what BindCategories and
                                    ' UpdateSettings split on "-".
                                    lstItem.Value = objModuleInfo.TabID.ToString() & "-" & objModuleInfo.ModuleID.ToString()
                                    lstItem.Text = tabbedModuleName & " -> " & objModuleInfo.ModuleTitle
                                    drpModuleID.Items.Add(lstItem)

                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

    End Sub

    Private Sub BindOptions()

        For Each enumValue As Integer In [Enum].GetValues(GetType(HandoutOptionType))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(HandoutOptionType), enumValue)
            ' None uses its bare name as the resource key in both lists.
            ' Other members add "Footer" or "Header", for example "TextFooter".
            If (enumValue <> HandoutOptionType.None) Then
                lstItem.Text = Localization.GetString([Enum].GetName(GetType(HandoutOptionType), enumValue) & "Footer", LocalResourceFile)
            Else
                lstItem.Text = Localization.GetString([Enum].GetName(GetType(HandoutOptionType), enumValue), LocalResourceFile)
            End If
            lstFooterOptions.Items.Add(lstItem)
        Next

        For Each enumValue As Integer In [Enum].GetValues(GetType(HandoutOptionType))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(HandoutOptionType), enumValue)
            If (enumValue <> HandoutOptionType.None) Then
                lstItem.Text = Localization.GetString([Enum].GetName(GetType(HandoutOptionType), enumValue) & "Header", LocalResourceFile)
            Else
                lstItem.Text = Localization.GetString([Enum].GetName(GetType(HandoutOptionType), enumValue), LocalResourceFile)
            End If
            lstHeaderOptions.Items.Add(lstItem)
        Next

    End Sub

    Private Sub BindPageCompression()
        For Each enumValue As Integer In [Enum].GetValues(GetType(PdfCompressionLevel))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(PdfCompressionLevel), enumValue)
            lstItem.Text = Localization.GetString([Enum].GetName(GetType(PdfCompressionLevel), enumValue), LocalResourceFile)
            drpPageCompression.Items.Add(lstItem)
        Next
    End Sub

    Private Sub BindPageOrientation()
        For Each enumValue As Integer In [Enum].GetValues(GetType(PDFPageOrientation))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(PDFPageOrientation), enumValue)
            lstItem.Text = Localization.GetString([Enum].GetName(GetType(PDFPageOrientation), enumValue), LocalResourceFile)
            drpPageOrientation.Items.Add(lstItem)
        Next
    End Sub

    Private Sub BindPageSize()
        For Each enumValue As Integer In [Enum].GetValues(GetType(PdfPageSize))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(PdfPageSize), enumValue)
            lstItem.Text = Localization.GetString([Enum].GetName(GetType(PdfPageSize), enumValue), LocalResourceFile)
            drpPageSize.Items.Add(lstItem)
        Next
    End Sub

    Private Sub BindRoles()

        Dim objRoleController As New DotNetNuke.Security.Roles.RoleController()
        Dim arrList As New ArrayList()

        Dim roles As System.Collections.ArrayList = objRoleController.GetPortalRoles(PortalId)
        If (roles IsNot Nothing) Then
            For Each objRole As DotNetNuke.Security.Roles.RoleInfo In roles
                arrList.Add(New ListItem(objRole.RoleName, objRole.RoleName))
            Next
        End If

        grdPermissions.DataSource = arrList
        grdPermissions.DataBind()

    End Sub

    Private Sub BindTextColor()

        ' Both colour dropdowns get every KnownColor name, so the "Black" default in
        ' LoadSettings is always present.
        Dim colors As Type = GetType(KnownColor)
        Dim names() As String = System.Enum.GetNames(colors)
        Dim i As Integer
        Dim colorName As String

        i = 0
        Do While (i < names.Length)
            colorName = names(i)
            drpFooterColor.Items.Add(colorName)
            drpHeaderColor.Items.Add(colorName)
            i = (i + 1)
        Loop

    End Sub

    Private Sub BindTextFont()
        ' Text and value are both the raw enum name; no localisation is applied here.
        For Each enumValue As Integer In [Enum].GetValues(GetType(PdfFontType))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(PdfFontType), enumValue)
            lstItem.Text = [Enum].GetName(GetType(PdfFontType), enumValue)
            drpFooterTextFont.Items.Add(lstItem)
        Next

        For Each enumValue As Integer In [Enum].GetValues(GetType(PdfFontType))
            Dim lstItem As New ListItem()
            lstItem.Value = [Enum].GetName(GetType(PdfFontType), enumValue)
            lstItem.Text = [Enum].GetName(GetType(PdfFontType), enumValue)
            drpHeaderFont.Items.Add(lstItem)
        Next

    End Sub

    ''' <summary>
    ''' Exact string match of roleName against each entry. An empty array returns False.
    ''' </summary>
    Private Function IsInRole(ByVal roleName As String, ByVal roles As String()) As Boolean
        For Each eachRole As String In roles
            If (roleName = eachRole) Then
                Return (True)
            End If
        Next

        Return False
    End Function

    Private Sub grdPermissions_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grdPermissions.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then

            Dim role As ListItem = CType(e.Item.DataItem, ListItem)
            If (role IsNot Nothing) Then

                Dim roleName As String = role.Value
                Dim chkSubmit As CheckBox = CType(e.Item.FindControl("chkSubmit"), CheckBox)

                ' The administrator role is always shown checked and locked, whatever the
                ' stored role list says.
                If (role.Value = PortalSettings.AdministratorRoleName.ToString()) Then
                    chkSubmit.Enabled = False
                    chkSubmit.Checked = True
                Else

                    If (Settings.Contains("NewsHandoutSubmissionRoles") = True) Then
                        ' The stored list is role names joined by ";", as built in
                        ' UpdateSettings. "Registered Users;Editors" checks exactly those two
                        ' rows.
                        chkSubmit.Checked = IsInRole(roleName, Settings("NewsHandoutSubmissionRoles").ToString().Split(";"c))
                    End If
                End If

            End If
        End If
    End Sub

#End Region

#Region " Base Method Implementations "

    ''' <summary>
    ''' Loads the settings.
    ''' </summary>
    Public Overrides Sub LoadSettings()
        Try
            ' The Bind methods only add items and never clear them. Running them again on
            ' postback would duplicate every list, so later loads keep their state from
            ' ViewState.
            If (Page.IsPostBack = False) Then

                BindModules()
                BindCategoryMode()

                BindOptions()

                BindPageCompression()
                BindPageOrientation()
                BindPageSize()

                BindRoles()

                BindTextColor()
                BindTextFont()

                If (Settings.Contains("NewsHandoutModuleID") = True And Settings.Contains("NewsHandoutTabID") = True) Then
                    If (drpModuleID.Items.FindByValue(Settings("NewsHandoutTabID").ToString() & "-" & Settings("NewsHandoutModuleID").ToString()) IsNot Nothing) Then
                        drpModuleID.SelectedValue = Settings("NewsHandoutTabID").ToString() & "-" & Settings("NewsHandoutModuleID").ToString()
                    End If
                End If
                BindCategories()

                If (Settings.Contains("NewsHandoutUserID")) Then
                    ' A stored Null.NullInteger means no default author. Those values are
                    ' written by UpdateSettings when the name is blank or unknown.
                    Dim userID As Integer = Convert.ToInt32(Settings("NewsHandoutUserID").ToString())
                    If (userID <> Null.NullInteger) Then
                        Dim objUser As DotNetNuke.Entities.Users.UserInfo = DotNetNuke.Entities.Users.UserController.GetUser(PortalId, userID, False)
                        If (objUser IsNot Nothing) Then
                            txtSuggestedUsername.Text = objUser.Username
                        End If
                    End If
                End If

                Dim filterType As HandoutFilterType = HandoutFilterType.All
                If (Settings.Contains("NewsHandoutFilterMode") = True) Then
                    ' A stored name that is not a HandoutFilterType member makes Enum.Parse
                    ' throw. The catch at the end of this method then reports it.
                    filterType = CType([Enum].Parse(GetType(HandoutFilterType), Settings("NewsHandoutFilterMode").ToString()), HandoutFilterType)
                End If
                lstCategoryMode.SelectedValue = filterType.ToString()
                AdjustCategoryVisibility()
                Dim categoryList As String = ""
                If (Settings.Contains("NewsHandoutCategories") = True) Then
                    categoryList = Settings("NewsHandoutCategories").ToString()
                    ' Stored IDs are comma-separated. "3,7,12" selects the list items whose
                    ' values are 3, 7 and 12. IDs with no matching item are skipped.
                    For Each category As String In categoryList.Split(Convert.ToChar(","))
                        For Each item As System.Web.UI.WebControls.ListItem In lstCategories.Items
                            If (item.Value = category) Then
                                item.Selected = True
                            End If
                        Next
                    Next
                End If

                ' The default is selected first and replaced only when the stored value is
                ' still in the list. A value that no longer matches falls back to the default.
                drpPageSize.SelectedValue = PdfPageSize.A4.ToString()
                If (Settings.Contains("NewsHandoutPageSize")) Then
                    If (drpPageSize.Items.FindByValue(Settings("NewsHandoutPageSize").ToString()) IsNot Nothing) Then
                        drpPageSize.SelectedValue = Settings("NewsHandoutPageSize").ToString()
                    End If
                End If

                drpPageOrientation.SelectedValue = PDFPageOrientation.Portrait.ToString()
                If (Settings.Contains("NewsHandoutPageOrientation")) Then
                    If (drpPageOrientation.Items.FindByValue(Settings("NewsHandoutPageOrientation").ToString()) IsNot Nothing) Then
                        drpPageOrientation.SelectedValue = Settings("NewsHandoutPageOrientation").ToString()
                    End If
                End If

                ' Defaults to whichever PdfCompressionLevel member has value 0.
                drpPageCompression.SelectedValue = CType(0, PdfCompressionLevel).ToString()
                If (Settings.Contains("NewsHandoutPageCompression")) Then
                    If (drpPageCompression.Items.FindByValue(Settings("NewsHandoutPageCompression").ToString()) IsNot Nothing) Then
                        drpPageCompression.SelectedValue = Settings("NewsHandoutPageCompression").ToString()
                    End If
                End If

                ' Margins default to 20. Stored text is copied without checking and is checked
                ' only when saved.
                txtMarginLeft.Text = (20).ToString()
                txtMarginRight.Text = (20).ToString()
                txtMarginBottom.Text = (20).ToString()
                txtMarginTop.Text = (20).ToString()
                If (Settings.Contains("NewsHandoutMarginLeft")) Then
                    txtMarginLeft.Text = Settings("NewsHandoutMarginLeft").ToString()
                End If
                If (Settings.Contains("NewsHandoutMarginRight")) Then
                    txtMarginRight.Text = Settings("NewsHandoutMarginRight").ToString()
                End If
                If (Settings.Contains("NewsHandoutMarginBottom")) Then
                    txtMarginBottom.Text = Settings("NewsHandoutMarginBottom").ToString()
                End If
                If (Settings.Contains("NewsHandoutMarginTop")) Then
                    txtMarginTop.Text = Settings("NewsHandoutMarginTop").ToString()
                End If

                ' The header defaults to Template and the footer to Text when nothing valid is
                ' stored.
                lstHeaderOptions.SelectedValue = HandoutOptionType.Template.ToString()
                If (Settings.Contains("NewsHandoutHeader")) Then
                    If (lstHeaderOptions.Items.FindByValue(Settings("NewsHandoutHeader").ToString()) IsNot Nothing) Then
                        lstHeaderOptions.SelectedValue = Settings("NewsHandoutHeader").ToString()
                    End If
                End If

                lstFooterOptions.SelectedValue = HandoutOptionType.Text.ToString()
                If (Settings.Contains("NewsHandoutFooter")) Then
                    If (lstFooterOptions.Items.FindByValue(Settings("NewsHandoutFooter").ToString()) IsNot Nothing) Then
                        lstFooterOptions.SelectedValue = Settings("NewsHandoutFooter").ToString()
                    End If
                End If

                ' Header and footer heights both default to 100.
                txtHeaderHeight.Text = (100).ToString()
                txtFooterHeight.Text = (100).ToString()
                If (Settings.Contains("NewsHandoutHeaderHeight")) Then
                    txtHeaderHeight.Text = Settings("NewsHandoutHeaderHeight").ToString()
                End If
                If (Settings.Contains("NewsHandoutFooterHeight")) Then
                    txtFooterHeight.Text = Settings("NewsHandoutFooterHeight").ToString()
                End If

                chkHeaderCoverPage.Checked = False
                chkFooterCoverPage.Checked = False
                If (Settings.Contains("NewsHandoutShowHeaderCoverPage")) Then
                    chkHeaderCoverPage.Checked = Convert.ToBoolean(Settings("NewsHandoutShowHeaderCoverPage").ToString())
                End If
                If (Settings.Contains("NewsHandoutShowFooterCoverPage")) Then
                    chkFooterCoverPage.Checked = Convert.ToBoolean(Settings("NewsHandoutShowFooterCoverPage").ToString())
                End If

                If (Settings.Contains("NewsHandoutHeaderText")) Then
                    txtHeader.Text = Settings("NewsHandoutHeaderText").ToString()
                End If

                ' The header font defaults to the member with value 0, and the footer font to
                ' the member with value 2.
                drpHeaderFont.SelectedValue = CType(0, PdfFontType).ToString()
                If (Settings.Contains("NewsHandoutHeaderTextFont")) Then
                    If (drpHeaderFont.Items.FindByValue(Settings("NewsHandoutHeaderTextFont").ToString()) IsNot Nothing) Then
                        drpHeaderFont.SelectedValue = Settings("NewsHandoutHeaderTextFont").ToString()
                    End If
                End If

                drpHeaderColor.SelectedValue = "Black"
                If (Settings.Contains("NewsHandoutHeaderTextColor")) Then
                    If (drpHeaderColor.Items.FindByValue(Settings("NewsHandoutHeaderTextColor").ToString()) IsNot Nothing) Then
                        drpHeaderColor.SelectedValue = Settings("NewsHandoutHeaderTextColor").ToString()
                    End If
                End If

                txtHeaderTextSize.Text = (18).ToString()
                If (Settings.Contains("NewsHandoutHeaderTextSize")) Then
                    txtHeaderTextSize.Text = Settings("NewsHandoutHeaderTextSize").ToString()
                End If

                ' "[NAME]" is the default footer text and is stored as typed.
                txtFooter.Text = "[NAME]"
                If (Settings.Contains("NewsHandoutFooterText")) Then
                    txtFooter.Text = Settings("NewsHandoutFooterText").ToString()
                End If

                drpFooterTextFont.SelectedValue = CType(2, PdfFontType).ToString()
                If (Settings.Contains("NewsHandoutFooterTextFont")) Then
                    If (drpFooterTextFont.Items.FindByValue(Settings("NewsHandoutFooterTextFont").ToString()) IsNot Nothing) Then
                        drpFooterTextFont.SelectedValue = Settings("NewsHandoutFooterTextFont").ToString()
                    End If
                End If

                drpFooterColor.SelectedValue = "Black"
                If (Settings.Contains("NewsHandoutFooterTextColor")) Then
                    If (drpFooterColor.Items.FindByValue(Settings("NewsHandoutFooterTextColor").ToString()) IsNot Nothing) Then
                        drpFooterColor.SelectedValue = Settings("NewsHandoutFooterTextColor").ToString()
                    End If
                End If

                ' The footer text size defaults to 8, the header text size to 18.
                txtFooterTextSize.Text = (8).ToString()
                If (Settings.Contains("NewsHandoutFooterTextSize")) Then
                    txtFooterTextSize.Text = Settings("NewsHandoutFooterTextSize").ToString()
                End If

                ' Page numbers are on unless a stored setting says otherwise.
                ' Convert.ToBoolean expects "True" or "False", as written by UpdateSettings.
                chkFooterPageNumber.Checked = True
                If (Settings.Contains("NewsHandoutFooterPageNumber")) Then
                    chkFooterPageNumber.Checked = Convert.ToBoolean(Settings("NewsHandoutFooterPageNumber").ToString())
                End If

                ' Must run after both option lists have a selection, because it parses their
                ' SelectedValue.
                AdjustFooterVisibility()

            End If
        Catch exc As Exception
            ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the settings.
    ''' </summary>
    Public Overrides Sub UpdateSettings()
        Try
            Dim objModules As New DotNetNuke.Entities.Modules.ModuleController()
            ' Nothing at all is saved when no news module is listed. The author, categories,
            ' roles and PDF options all sit inside this check.
            If (drpModuleID.Items.Count > 0) Then
                Dim sourceModule As String = drpModuleID.SelectedValue

                ' The value is "TabID-ModuleID", as built in BindModules. "52-417" splits into
                ' tab 52 and module 417. Any other shape saves neither ID and leaves the
                ' previous pair in place.
                Dim split() As String = sourceModule.Split(Convert.ToChar("-"))
                If (split.Length = 2) Then
                    ' The source tab and module are stored as tab-module settings. Every other
                    ' value in this method is stored as a module setting.
                    objModules.UpdateTabModuleSetting(TabModuleId, "NewsHandoutTabID", split(0))
                    objModules.UpdateTabModuleSetting(TabModuleId, "NewsHandoutModuleID", split(1))
                End If

                ' A blank or unknown username clears the default author rather than keeping
                ' the old one.
                If (txtSuggestedUsername.Text.Trim() <> "") Then
                    Dim objUser As DotNetNuke.Entities.Users.UserInfo = DotNetNuke.Entities.Users.UserController.GetUserByName(PortalId, txtSuggestedUsername.Text.Trim())
                    If (objUser IsNot Nothing) Then
                        objModules.UpdateModuleSetting(ModuleId, "NewsHandoutUserID", objUser.UserID.ToString())
                    Else
                        objModules.UpdateModuleSetting(ModuleId, "NewsHandoutUserID", Null.NullInteger.ToString())
                    End If
                Else
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutUserID", Null.NullInteger.ToString())
                End If

                ' The filter mode and the selected categories are saved independently.
                ' Selections made before switching to All are still written.
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFilterMode", lstCategoryMode.SelectedValue)
                Dim categoryList As String = ""
                ' Selected category IDs are joined with ",", for example "3,7,12". With
                ' nothing selected, an empty string is stored.
                For Each lstItem As ListItem In lstCategories.Items
                    If (lstItem.Selected = True) Then
                        If (categoryList = "") Then
                            categoryList = lstItem.Value
                        Else
                            categoryList = categoryList & "," & lstItem.Value
                        End If
                    End If
                Next
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutCategories", categoryList)

                Dim roleList As String = ""
                ' Checked rows are joined with ";", for example "Editors;Authors". An empty
                ' string means no row was checked.
                For Each dgrItem As DataGridItem In grdPermissions.Items
                    Dim permissionKey As String = grdPermissions.DataKeys(dgrItem.ItemIndex).ToString()
                    Dim chkSubmit As CheckBox = CType(dgrItem.FindControl("chkSubmit"), CheckBox)
                    If (chkSubmit.Checked = True) Then
                        If (roleList = "") Then
                            roleList = permissionKey
                        Else
                            roleList = roleList & ";" & permissionKey
                        End If
                    End If
                Next
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutSubmissionRoles", roleList)

                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutPageSize", drpPageSize.SelectedValue)
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutPageOrientation", drpPageOrientation.SelectedValue)
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutPageCompression", drpPageCompression.SelectedValue)

                ' Convert.ToInt32 throws on non-integer text, and the catch below reports it.
                ' From that point on, the settings that follow in this method are not saved.
                If (Convert.ToInt32(txtMarginLeft.Text) >= 0) Then
                    ' A negative margin is not written, so the previously stored value stays.
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutMarginLeft", txtMarginLeft.Text)
                End If
                If (Convert.ToInt32(txtMarginRight.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutMarginRight", txtMarginRight.Text)
                End If
                If (Convert.ToInt32(txtMarginBottom.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutMarginBottom", txtMarginBottom.Text)
                End If
                If (Convert.ToInt32(txtMarginTop.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutMarginTop", txtMarginTop.Text)
                End If

                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutHeader", lstHeaderOptions.SelectedValue)
                ' As with the margins, a negative height keeps the earlier stored height.
                If (Convert.ToInt32(txtHeaderHeight.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutHeaderHeight", txtHeaderHeight.Text)
                End If

                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooter", lstFooterOptions.SelectedValue)
                If (Convert.ToInt32(txtFooterHeight.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooterHeight", txtFooterHeight.Text)
                End If

                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutShowHeaderCoverPage", chkHeaderCoverPage.Checked.ToString())
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutShowFooterCoverPage", chkFooterCoverPage.Checked.ToString())
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutHeaderText", txtHeader.Text)
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutHeaderTextFont", drpHeaderFont.SelectedValue)
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutHeaderTextColor", drpHeaderColor.SelectedValue)
                If (Convert.ToInt32(txtHeaderTextSize.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutHeaderTextSize", txtHeaderTextSize.Text)
                End If

                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooterText", txtFooter.Text)
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooterTextFont", drpFooterTextFont.SelectedValue)
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooterTextColor", drpFooterColor.SelectedValue)
                If (Convert.ToInt32(txtFooterTextSize.Text) >= 0) Then
                    objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooterTextSize", txtFooterTextSize.Text)
                End If
                objModules.UpdateModuleSetting(ModuleId, "NewsHandoutFooterPageNumber", chkFooterPageNumber.Checked.ToString())

            End If
        Catch exc As Exception
            ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

#End Region

#Region " Event Handlers "

    Protected Sub valUsernameIsValid_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valUsernameIsValid.ServerValidate
        ' A blank name is valid and means no default author. Otherwise the name must exist in
        ' this portal.
        If (Trim(args.Value) = "") Then
            args.IsValid = True
        Else
            args.IsValid = False
            Dim objUser As DotNetNuke.Entities.Users.UserInfo = DotNetNuke.Entities.Users.UserController.GetUserByName(PortalId, args.Value)
            If (objUser IsNot Nothing) Then
                args.IsValid = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebinding clears the category list, so earlier selections are lost when the source
    ''' module changes.
    ''' </summary>
    Protected Sub drpModuleID_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpModuleID.SelectedIndexChanged
        BindCategories()
    End Sub

    Protected Sub lstFooterOptions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFooterOptions.SelectedIndexChanged
        AdjustFooterVisibility()
    End Sub

    ''' <summary>
    ''' The header and footer share one method that recomputes the visibility of all their rows.
    ''' </summary>
    Protected Sub lstHeaderOptions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstHeaderOptions.SelectedIndexChanged
        AdjustFooterVisibility()
    End Sub

    Protected Sub lstCategoryMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstCategoryMode.SelectedIndexChanged
        AdjustCategoryVisibility()
    End Sub

#End Region

End Class
