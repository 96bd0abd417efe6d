<%@ Page Language="VB" AutoEventWireup="false" Inherits="Reasontext_ReasonText" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Reason Text</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h3><asp:Label ID="Label1" runat="server" Text="Reason Text" /></h3>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:GridView ID="GvReasonGroup" runat="server" AutoGenerateColumns="False" DataKeyNames="ReasonGroupID" ShowHeader="False">
                    <Columns>
                        <asp:TemplateField>
                            <ItemTemplate>
                                <asp:ImageButton ID="ImgSearch" runat="server" ImageUrl="~/images/menu_plus.gif" OnClick="ImgSearch_Click" />
                                <%# Eval("ReasonGroupName") %>
                                <asp:GridView ID="GvReason" runat="server" AutoGenerateColumns="False" DataKeyNames="ReasonID" ShowHeader="False" Visible="False">
                                    <Columns>
                                        <asp:TemplateField>
                                            <ItemTemplate>
                                                <asp:ImageButton ID="ImgUp" runat="server" ImageUrl='<%# Eval("ImgUp") %>' OnClick="ImgUp_Click" />
                                                <asp:ImageButton ID="ImgDown" runat="server" ImageUrl='<%# Eval("ImgDown") %>' OnClick="ImgDown_Click" />
                                                <%# Eval("ReasonText") %>
                                                <asp:LinkButton ID="LbntEdit" runat="server" Text="Edit" OnClick="LbntEdit_Click" />
                                                <asp:LinkButton ID="LbntDeleted" runat="server" Text="Delete" OnClick="LbntDeleted_Click" />
                                            </ItemTemplate>
                                        </asp:TemplateField>
                                    </Columns>
                                </asp:GridView>
                                <asp:Panel ID="PnAddReason" runat="server" Visible="False">
                                    <asp:Label ID="LblReason" runat="server" Text="Add Reason" />
                                    <asp:TextBox ID="TxtReason" runat="server" />
                                    <asp:Button ID="BtnAddReason" runat="server" Text="Add" OnClick="BtnAddReason_Click" />
                                    <asp:Button ID="BtnEditReason" runat="server" Text="Save" OnClick="BtnEditReason_Click" Visible="False" />
                                    <asp:Button ID="BtnCancel" runat="server" Text="Cancel" OnClick="BtnCancel_Click" Visible="False" />
                                </asp:Panel>
                            </ItemTemplate>
                        </asp:TemplateField>
                    </Columns>
                </asp:GridView>
                <asp:Label ID="LblErr" runat="server" ForeColor="Red" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
