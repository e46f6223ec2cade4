<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="add.aspx.vb" Inherits="admin_privilegedaccounts_add" ViewStateEncryptionMode="Always" ValidateRequest="false" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
  <link href="~/App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" />
<script type="text/javascript" src="/App_JScript/jquery-1.9.1.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8136.min.js"></script>
    <title></title>
<asp:Literal id="litHead" runat="server" />
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server"><!-- *** POPUPWINDOW *** -->
<script type="text/javascript" language="JavaScript">
    <!--
    function browser_window(url) {
        window.open(url, 'passwordWindow', 'top=100,left=200,width=940,height=470,status=1,scrollbars=1,resizable=1,fullscreen=0,directories=0,toolbar=0,titlebar=0');
    }

    function OnClientFocus(sender, args) {
        $("iframe[name='parent']").contents().find("body").css("max-height", "600px");
    }

    $(document).ready(function () {
        $('#CheckPasswordButton').click(function () {
            ShowADCheckImage();
        });

    });

    function ShowADCheckImage() {
        setTimeout(function () {
            ShowAjaxLoadingImage();
        }, 1);
    }
    // -->

</script>
<!-- *** END OF POPUPWINDOW *** -->
</telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
     <telerik:RadScriptManager ID="RadScriptManager1" runat="server" AsyncPostBackTimeout="3600"></telerik:RadScriptManager>
     <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" AsyncPostBackTimeout="3600">
            <AjaxSettings>
                <telerik:AjaxSetting AjaxControlID="CheckPasswordButton">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="CheckPasswordButton" UpdatePanelRenderMode="Inline" />
                    </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="AccountTypes">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="AccountTypes" UpdatePanelRenderMode="Inline" />
                        <telerik:AjaxUpdatedControl ControlID="CheckPasswordButton" UpdatePanelRenderMode="Inline" />
                    </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="PasswordsComboBox">
                     <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="PasswordsComboBox" UpdatePanelRenderMode="Inline" />
                     </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="UserName">
                    <UpdatedControls>
                         <telerik:AjaxUpdatedControl ControlID="UserName" UpdatePanelRenderMode="Inline" />
                         <telerik:AjaxUpdatedControl ControlID="PasswordsComboBox" UpdatePanelRenderMode="Inline" />
                    </UpdatedControls>
                </telerik:AjaxSetting> 
                 <telerik:AjaxSetting AjaxControlID="SaveButton">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="MainPanel" UpdatePanelRenderMode="Inline" />
                    </UpdatedControls>
                </telerik:AjaxSetting>  
            </AjaxSettings>       
        </telerik:RadAjaxManager>
    <div id="outerPageContainer" class="outerPageContainer">
        <telerik:RadAjaxPanel ID="MainPanel" runat="server" Width="100%" Height="100%" CssClass="mainPanel">
        <div id="innerPageContainer" class="innerPageContainer" style="overflow: visible;">
            <div id="paddingContainer" class="paddingContainer">
         <div class="title"><asp:Image ID="Image2" runat="server" 
         ImageUrl="~/images/black-privileged-accounts-16.png" 
         ImageAlign="Baseline" style="margin-right: 7px;"  />Add Privileged Account Details</div> 
         <div class="line" style="width: 310px;"></div>  

        Please specify details as appropriate below, then click on the Save button. Once the record has been saved you need to apply permissions to it, specifying which users are allowed to use this account.<br /><br />
        <strong>Note: </strong>If no permissions are applied to this account, then it cannot be used to perform any Account Discovery or Password Resets.
        <br /><br />
        <table>
                <tr><td style="padding-left: 3px;">
                         
                <telerik:RadTabStrip runat="server" ID="RadTabStrip1" Orientation="HorizontalTop" SelectedIndex="0" 
                        MultiPageID="RadMultiPage1" Skin="Metro" CausesValidation="false" Width="742px">
                            <Tabs>
                                <telerik:RadTab Text="Privileged Account Credentials"></telerik:RadTab>
                                <telerik:RadTab Text="Public Key Authentication"></telerik:RadTab>
                            </Tabs>
                        </telerik:RadTabStrip>
                        <!-- no spaces between the tabstrip and multipage, in order to remove unnecessary whitespace -->
                        <telerik:RadMultiPage ID="RadMultiPage1" runat="server" SelectedIndex="0" Width="740px" CssClass="multiPage">

                        <!-- Beginning of Privileged User Account Tab -->

                            <telerik:RadPageView runat="server" ID="PrivilegedUserAccountPage">
                                <div style="padding: 10px;">
                                    Please specify appropriate details below, the click on the Save Button.
                                    <br /><br /><br />
                                    <table cellpadding="0" cellspacing="0">
                                        <tr>
                                            <td style="height: 35px; width: 150px;"><asp:Label ID="Label2" runat="server" Text="Description"></asp:Label><span class="requiredField">*</span>
                                            </td>
                                            <td style="height: 35px;"><asp:TextBox ID="Description" runat="server" Width="476px" MaxLength="200"></asp:TextBox>
                                            </td>
                                        </tr>
                                         <tr>
                                            <td style="height: 35px; width: 150px; vertical-align: top;"><asp:Label ID="Label1" runat="server" Text="UserName"></asp:Label><span class="requiredField">*</span>
                                            </td>
                                            <td style="height: 55px; vertical-align: top;"><asp:TextBox ID="UserName" runat="server" Width="476px" MaxLength="100" AutoPostBack="True" /><br />
                                                 For Active Directory Accounts, specify the format of domain\userid.<br />
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="height: 25px; width: 200px; vertical-align: top;"><asp:Label ID="Label11" runat="server" Text="Site Location"></asp:Label>
                                            </td>
                                            <td style="height: 25px; vertical-align: top;">
                                                 <telerik:RadComboBox ID="Sites" runat="server" Skin="Metro" Width="480px" 
                                                    MaxHeight="300px" AutoPostBack="True" CausesValidation="false" DropDownWidth="480px"
                                                    NoWrap="True" Filter="Contains" AllowCustomText="False" MarkFirstMatch="false">
                                                </telerik:RadComboBox>
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="height: 35px; width: 150px; vertical-align: top; padding-top: 7px;">Account Type</td>
                                            <td style="height: 35px; vertical-align: top; padding-top: 5px;">
                                                <telerik:RadComboBox ID="AccountTypes" runat="server" Skin="Metro" Width="480px" 
                                                    AutoPostBack="True" MaxHeight="220px" CausesValidation="false"
                                                    Filter="Contains" AllowCustomText="False" MarkFirstMatch="false" OnClientFocus="OnClientFocus">
                                                </telerik:RadComboBox>
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="height: 35px; width: 150px;"><asp:Label ID="Label3" runat="server" Text="Password"></asp:Label>
                                            </td>
                                            <td style="height: 35px;"><asp:TextBox ID="Password" 
                                                 runat="server" Width="476px" TextMode="Password" 
                                                    AutoCompleteType="Disabled" autocomplete="off"></asp:TextBox>
                                            <asp:ImageButton ID="CheckPasswordButton" runat="server" ImageUrl="~/images/checkpassword.png" 
                                                    ToolTip="Check the password matches" TabIndex="101" CausesValidation="false" 
                                                    OnClientClick="ShowADCheckImage();" ImageAlign="AbsMiddle" />
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="height: 35px; width: 150px;"><asp:Label ID="Label4" 
                                                     runat="server" Text="Confirm Password"></asp:Label>
                                            </td>
                                            <td style="height: 35px;"><asp:TextBox ID="ConfirmPassword" 
                                                 runat="server" Width="476px" TextMode="Password" 
                                                    AutoCompleteType="Disabled" autocomplete="off"></asp:TextBox>
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="width: 150px; vertical-align: top;"><asp:Label ID="Label5" 
                                                     runat="server" Text="Link To Password"></asp:Label>
                                            </td>
                                            <td>
                                                <telerik:RadComboBox ID="PasswordsComboBox" runat="server" 
                                                    Skin="Metro" Width="480px" DropDownAutoWidth="Enabled" 
                                                    AutoPostBack="True" CausesValidation="false" MaxHeight="320px">
                                                </telerik:RadComboBox>
                                                <br />
                                                If you link this Privileged Account to a password record which is enabled for Password Resets, then it will be updated here once the Password Reset is complete.<br />
                                                <strong>Note:</strong> Only passwords which have been enabled for Reset, plus match the UserName above, will be visible here.
                                            </td>
                                        </tr>
                                    </table>
                                </div>
                            </telerik:RadPageView>

                        <!-- End of Privileged User Account Tab -->

                        <!-- Beginning of Public Key Authentication Tab -->

                            <telerik:RadPageView runat="server" ID="PublicKeyPage">
                                <div style="padding: 10px;">
                                    Please specify appropriate details below for Public Key Authentication.
                                    <br /><br /><br />
                                    <table cellpadding="0" cellspacing="0">
                                        <tr>
                                            <td style="height: 30px; width: 130px; vertical-align: top;">Key Type:</td>
                                            <td style="height: 30px; vertical-align: top;">
                                                <asp:RadioButtonList ID="KeyType" runat="server" RepeatDirection="Horizontal" AutoPostBack="false">
                                                    <asp:ListItem Value="OpenSSH" Selected="True" Text="OpenSSH">
                                                    </asp:ListItem>
                                                    <asp:ListItem Value="Putty" Text="Putty">
                                                    </asp:ListItem>
                                                </asp:RadioButtonList>
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="height: 30px; width: 130px;"><asp:Label ID="Label8" runat="server" Text="PassPhrase:"></asp:Label>
                                            </td>
                                            <td style="height: 30px;"><asp:TextBox ID="PassPhrase" 
                                                 runat="server" Width="552px" TextMode="Password" 
                                                    AutoCompleteType="Disabled" autocomplete="off"></asp:TextBox>
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="height: 30px; width: 130px;"><asp:Label ID="Label9" 
                                                     runat="server" Text="Confirm PassPhrase:"></asp:Label>
                                            </td>
                                            <td style="height: 30px;"><asp:TextBox ID="ConfirmPassPhrase" 
                                                 runat="server" Width="552px" TextMode="Password" 
                                                    AutoCompleteType="Disabled" autocomplete="off"></asp:TextBox>
                                            </td>
                                        </tr>
                                        <tr>
                                            <td style="width: 130px; vertical-align: top;"><asp:Label ID="Label10" 
                                                     runat="server" Text="Private Key:"></asp:Label>
                                            </td>
                                            <td style="vertical-align: top;">
                                               <asp:TextBox ID="PrivateKey" runat="server" Width="550px" TextMode="MultiLine" 
                                                   Rows="10" AutoCompleteType="Disabled" autocomplete="off"></asp:TextBox>
                                            </td>
                                        </tr>
                                    </table>

                                </div>
                            </telerik:RadPageView>

                        </telerik:RadMultiPage>
                </td></tr>
                <tr><td align="right" style="padding-top: 5px;">
                    <asp:LinkButton ID="SaveButton" CssClass="stLink2" runat="server">Save</asp:LinkButton>
                    <asp:LinkButton ID="CancelButton" CssClass="stLink2" runat="server" CausesValidation="false">Cancel</asp:LinkButton>
                </td></tr>
                </table>
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" 
                 runat="server" ControlToValidate="Description" Display="None" 
                 ErrorMessage="Description is a required field"></asp:RequiredFieldValidator>
        <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="UserName" Display="None" ErrorMessage="UserName is a required field"></asp:RequiredFieldValidator>
        <asp:CompareValidator ID="CompareValidator1" runat="server" 
                        ControlToValidate="ConfirmPassword" ControlToCompare="Password" Display="None" 
                        ErrorMessage="The Password and Confirm Password fields must match.">
    </asp:CompareValidator> 
        <asp:CompareValidator ID="CompareValidator2" runat="server" 
                        ControlToValidate="ConfirmPassPhrase" ControlToCompare="PassPhrase" Display="None" 
                        ErrorMessage="The PassPhrase and Confirm PassPhrase fields must match.">
    </asp:CompareValidator> 
        <asp:ValidationSummary ID="ValidationSummary1" runat="server" Height="67px" ShowMessageBox="True" ShowSummary="false" />

        </div>
            </div>
       </telerik:RadAjaxPanel>

        </div>
        
    </form>
</body>
</html>
