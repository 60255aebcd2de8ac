<%@ Control Language="C#" AutoEventWireup="false" Inherits="Alrelin.NewsArticles.HandoutSettings" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<%@ Register TagPrefix="dnn" TagName="SectionHead" Src="~/controls/SectionHeadControl.ascx" %>
<table>
  <tr>
    <td><dnn:Label ID="plModuleID" runat="server" ControlName="drpModuleID" /></td>
    <td><asp:DropDownList ID="drpModuleID" runat="server" AutoPostBack="true" /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plSuggestedUsername" runat="server" ControlName="txtSuggestedUsername" /></td>
    <td><asp:TextBox ID="txtSuggestedUsername" runat="server" />
      <asp:CustomValidator ID="valUsernameIsValid" runat="server" ControlToValidate="txtSuggestedUsername" Display="Dynamic" ErrorMessage="There is no user of that name." /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plCategories" runat="server" ControlName="lstCategories" /></td>
    <td><asp:RadioButtonList ID="lstCategoryMode" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" />
      <asp:ListBox ID="lstCategories" runat="server" SelectionMode="Multiple" Rows="6" DataValueField="CategoryID" DataTextField="Name" /><br />
      <asp:Label ID="lblSelectMultiple" runat="server" Text="Hold Ctrl to select more than one." /></td>
  </tr>
</table>
<dnn:SectionHead ID="dshSecuritySettings" runat="server" Section="tblSecuritySettings" />
<table id="tblSecuritySettings" runat="server">
  <tr>
    <td><dnn:Label ID="plPermissions" runat="server" ControlName="grdPermissions" /></td>
    <td><asp:DataGrid ID="grdPermissions" runat="server" AutoGenerateColumns="false" DataKeyField="Value">
        <Columns>
          <asp:BoundColumn DataField="Text" HeaderText="Role" />
          <asp:TemplateColumn HeaderText="May submit">
            <ItemTemplate><asp:CheckBox ID="chkSubmit" runat="server" /></ItemTemplate>
          </asp:TemplateColumn>
        </Columns>
      </asp:DataGrid></td>
  </tr>
</table>
<dnn:SectionHead ID="dshPdfSettings" runat="server" Section="tblPdfSettings" />
<table id="tblPdfSettings" runat="server">
  <tr>
    <td><dnn:Label ID="plPageSize" runat="server" ControlName="drpPageSize" /></td>
    <td><asp:DropDownList ID="drpPageSize" runat="server" /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plPageOrientation" runat="server" ControlName="drpPageOrientation" /></td>
    <td><asp:DropDownList ID="drpPageOrientation" runat="server" /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plPageCompression" runat="server" ControlName="drpPageCompression" /></td>
    <td><asp:DropDownList ID="drpPageCompression" runat="server" /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plMarginLeft" runat="server" ControlName="txtMarginLeft" /></td>
    <td><asp:TextBox ID="txtMarginLeft" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valMarginLeft" runat="server" ControlToValidate="txtMarginLeft" Display="Dynamic" ErrorMessage="A margin is required." />
      <asp:CompareValidator ID="valMarginLeftIsNumber" runat="server" ControlToValidate="txtMarginLeft" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The margin must be a number." /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plMarginRight" runat="server" ControlName="txtMarginRight" /></td>
    <td><asp:TextBox ID="txtMarginRight" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valMarginRight" runat="server" ControlToValidate="txtMarginRight" Display="Dynamic" ErrorMessage="A margin is required." />
      <asp:CompareValidator ID="valMarginRightIsNumber" runat="server" ControlToValidate="txtMarginRight" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The margin must be a number." /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plMarginBottom" runat="server" ControlName="txtMarginBottom" /></td>
    <td><asp:TextBox ID="txtMarginBottom" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valMarginBottom" runat="server" ControlToValidate="txtMarginBottom" Display="Dynamic" ErrorMessage="A margin is required." />
      <asp:CompareValidator ID="valMarginBottomIsNumber" runat="server" ControlToValidate="txtMarginBottom" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The margin must be a number." /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plMarginTop" runat="server" ControlName="txtMarginTop" /></td>
    <td><asp:TextBox ID="txtMarginTop" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valMarginTop" runat="server" ControlToValidate="txtMarginTop" Display="Dynamic" ErrorMessage="A margin is required." />
      <asp:CompareValidator ID="valMarginTopIsNumber" runat="server" ControlToValidate="txtMarginTop" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The margin must be a number." /></td>
  </tr>
</table>
<dnn:SectionHead ID="dshHeaderSettings" runat="server" Section="tblHeaderSettings" />
<table id="tblHeaderSettings" runat="server">
  <tr>
    <td><dnn:Label ID="plShowHeader" runat="server" ControlName="lstHeaderOptions" /></td>
    <td><asp:RadioButtonList ID="lstHeaderOptions" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" /></td>
  </tr>
  <tr>
    <td><dnn:Label ID="plHeaderCoverPage" runat="server" ControlName="chkHeaderCoverPage" /></td>
    <td><asp:CheckBox ID="chkHeaderCoverPage" runat="server" /></td>
  </tr>
  <tr id="trHeaderHeight" runat="server">
    <td><dnn:Label ID="plHeaderHeight" runat="server" ControlName="txtHeaderHeight" /></td>
    <td><asp:TextBox ID="txtHeaderHeight" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valHeaderHeight" runat="server" ControlToValidate="txtHeaderHeight" Display="Dynamic" ErrorMessage="A height is required." />
      <asp:CompareValidator ID="valHeaderHeightIsNumber" runat="server" ControlToValidate="txtHeaderHeight" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The height must be a number." /></td>
  </tr>
  <tr id="trHeaderText" runat="server">
    <td><dnn:Label ID="plHeaderText" runat="server" ControlName="txtHeader" /></td>
    <td><asp:TextBox ID="txtHeader" runat="server" Columns="40" /></td>
  </tr>
  <tr id="trHeaderTextFont" runat="server">
    <td><dnn:Label ID="plHeaderTextFont" runat="server" ControlName="drpHeaderFont" /></td>
    <td><asp:DropDownList ID="drpHeaderFont" runat="server" /></td>
  </tr>
  <tr id="trHeaderTextColor" runat="server">
    <td><dnn:Label ID="plHeaderTextColor" runat="server" ControlName="drpHeaderColor" /></td>
    <td><asp:DropDownList ID="drpHeaderColor" runat="server" /></td>
  </tr>
  <tr id="trHeaderTextSize" runat="server">
    <td><dnn:Label ID="plHeaderTextSize" runat="server" ControlName="txtHeaderTextSize" /></td>
    <td><asp:TextBox ID="txtHeaderTextSize" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valHeaderTextSize" runat="server" ControlToValidate="txtHeaderTextSize" Display="Dynamic" ErrorMessage="A text size is required." />
      <asp:CompareValidator ID="valHeaderTextSizeIsNumber" runat="server" ControlToValidate="txtHeaderTextSize" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The text size must be a number." /></td>
  </tr>
</table>
<dnn:SectionHead ID="dshFooterSettings" runat="server" Section="tblFooterSettings" />
<table id="tblFooterSettings" runat="server">
  <tr>
    <td><dnn:Label ID="plShowFooter" runat="server" ControlName="lstFooterOptions" /></td>
    <td><asp:RadioButtonList ID="lstFooterOptions" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" /></td>
  </tr>
  <tr id="trFooterCoverPage" runat="server">
    <td><dnn:Label ID="plFooterCoverPage" runat="server" ControlName="chkFooterCoverPage" /></td>
    <td><asp:CheckBox ID="chkFooterCoverPage" runat="server" /></td>
  </tr>
  <tr id="trFooterHeight" runat="server">
    <td><dnn:Label ID="plFooterHeight" runat="server" ControlName="txtFooterHeight" /></td>
    <td><asp:TextBox ID="txtFooterHeight" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valFooterHeight" runat="server" ControlToValidate="txtFooterHeight" Display="Dynamic" ErrorMessage="A height is required." />
      <asp:CompareValidator ID="valFooterHeightIsNumber" runat="server" ControlToValidate="txtFooterHeight" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The height must be a number." /></td>
  </tr>
  <tr id="trFooterText" runat="server">
    <td><dnn:Label ID="plFooterText" runat="server" ControlName="txtFooter" /></td>
    <td><asp:TextBox ID="txtFooter" runat="server" Columns="40" /></td>
  </tr>
  <tr id="trFooterTextFont" runat="server">
    <td><dnn:Label ID="plFooterTextFont" runat="server" ControlName="drpFooterTextFont" /></td>
    <td><asp:DropDownList ID="drpFooterTextFont" runat="server" /></td>
  </tr>
  <tr id="trFooterTextColor" runat="server">
    <td><dnn:Label ID="plFooterTextColor" runat="server" ControlName="drpFooterColor" /></td>
    <td><asp:DropDownList ID="drpFooterColor" runat="server" /></td>
  </tr>
  <tr id="trFooterTextSize" runat="server">
    <td><dnn:Label ID="plFooterTextSize" runat="server" ControlName="txtFooterTextSize" /></td>
    <td><asp:TextBox ID="txtFooterTextSize" runat="server" Columns="5" />
      <asp:RequiredFieldValidator ID="valFooterTextSize" runat="server" ControlToValidate="txtFooterTextSize" Display="Dynamic" ErrorMessage="A text size is required." />
      <asp:CompareValidator ID="valFooterTextSizeIsNumber" runat="server" ControlToValidate="txtFooterTextSize" Display="Dynamic" Operator="DataTypeCheck" Type="Double" ErrorMessage="The text size must be a number." /></td>
  </tr>
  <tr id="trFooterPageNumber" runat="server">
    <td><dnn:Label ID="plFooterPageNumber" runat="server" ControlName="chkFooterPageNumber" /></td>
    <td><asp:CheckBox ID="chkFooterPageNumber" runat="server" /></td>
  </tr>
</table>
