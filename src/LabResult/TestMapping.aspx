<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="TestMapping.aspx.vb" Inherits="LabResult_TestMapping" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title>Test Mapping</title>
    <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../css/NSStyle.css" rel="stylesheet" type="text/css" />
    <script src="../node_modules/jquery/dist/jquery.min.js" type="text/javascript"></script>
    <script src="../js/TestMapping.js" type="text/javascript"></script>

    <style type="text/css">
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:ScriptManager ID="ScriptManager1" runat="server"></asp:ScriptManager>

            <asp:UpdatePanel ID="UpdPanel" runat="server">
                <ContentTemplate>
                                 <input type="hidden" id="hdnChanged" runat="server" />
                                <div style="width: 134px; padding-left: 3px; box-sizing: border-box; color: black; font-weight: bold; margin-right: 11px;">

                                    <asp:DropDownList ID="ddlAnalyzer" runat="server" class="Mandatory" Width="200px"
                                        AutoPostBack="true" OnSelectedIndexChanged="ddlAnalyzer_SelectedIndexChanged"></asp:DropDownList>
                                    <asp:HiddenField ID="hidEqTypeCode" runat="server" />

                                </div>
                                <div id="divLabAnalyzer" class="InnerHeight  " style="padding: 3px; width: 100%; box-sizing: border-box;">
                                    <asp:Repeater ID="rptLabAnalyzer" runat="server">
                                        <HeaderTemplate>
                                            <table id="tblLabAnalyzer" style="width: 100%">
                                            <thead>
                                            <tr>
                                                <th>Procedure Name</th>
                                                <th>Analyzer Procedure Code</th>
                                                <th>Analyzer Sample Code</th>
                                                <th>Send to Analyzer</th>
                                                <th>Result Formula</th>
                                                <th></th>
                                            </tr>
                                            </thead>
                                            <tbody>
                                        </HeaderTemplate>
                                        <ItemTemplate>
                                            <tr>
                                                <td style="width: 40% !important; white-space: normal !important">
                                                    <asp:Label ID="lblProcedureName" runat="server" Text='<%# Container.DataItem("PDC_DESC") %>'></asp:Label>
                                                    <input id="hidProcedureCode" type="hidden" runat="server" value='<%# Container.DataItem("PD_CODE") %>' />
                                                    <input id="hidPGCode" type="hidden" runat="server" value='<%# Container.DataItem("PG_CODE") %>' />
                                                </td>

                                                <td style="width: 15% !important; white-space: normal !important">
                                                    <asp:Label ID="lblAnalyzerprocedureCode" runat="server" Text='<%# Container.DataItem("EPC_PDCODE") %>'></asp:Label>
                                                </td>

                                                <td style="width: 15% !important; white-space: normal !important">
                                                    <asp:Label ID="lblAnalyzerSampleCode" runat="server" Text='<%# Container.DataItem("EPC_SMCODE") %>'></asp:Label>
                                                </td>

                                                <td style="width: 10% !important; white-space: normal !important">
                                               <asp:Label style="color:red;text-align:right;font-weight:bold;margin-left:60px;" ID="lblSendtoAnalyzer" runat="server" Text='<%# Container.DataItem("EPC_SEND") %>'></asp:Label>
                                                
                                                <td style="width: 20% !important; white-space: normal !important">
                                                    <asp:Label ID="lblResultFormula" runat="server" Text='<%# Container.DataItem("EPC_FORMULA") %>'></asp:Label>
                                                    
                                                    <asp:ImageButton ID="imgRemove" runat="server" BorderStyle="None" CssClass="NewButton"
                                                        Style="padding: 0px; margin-top: 1px; margin-left: 1px; width: 18px;"
                                                        CommandName="Remove" CommandArgument='<%# Container.ItemIndex %>' src="../Img/boxclose.png" ToolTip="Remove Item" />
                                                </td>

                                            </tr>
                                        </ItemTemplate>
                                        <FooterTemplate>

                                            <tr class="">

                                                <td style="width: 40%">
                                                    <input type="text" class="detail Mandatory" autocomplete="off" maxlength="50" name="txtProcedureName" id="txtProcedureName" runat="server" style="width: 98%; box-sizing: border-box" />
                                                     <input type="hidden" value="" id="hidFooterProcedureCode" runat="server" />
                                                     <input type="hidden" value="" id="hidFooterPGCode" runat="server" />
                                                     <div id="divProcedureList" class="SearchList"></div>
                                                </td>
                                                <td style="width: 15%">
                                                    <input type="text" class="detail Mandatory" autocomplete="off" maxlength="4" name="txtProcedureCode" id="txtProcedureCode" runat="server" style="width: 98%; box-sizing: border-box" />
                                                </td>
                                                <td style="width: 15%">
                                                    <input type="text" class="detail" autocomplete="off" maxlength="4" name="txtEquipmentCode" id="txtEquipmentCode" runat="server" style="width: 98%; box-sizing: border-box" />
                                                </td>

                                                <td style="width: 10%; text-align: center">
                                                    <input type="checkbox" id="chkSendtoAnalyzer" runat="server" />
                                                </td>

                                                  <td style="width: 20%">
                                                    <input type="text" class="detail" autocomplete="off" maxlength="100" name="txtResultFormula" id="txtResultFormula" runat="server" style="width: 98%; box-sizing: border-box" />
                                                </td>

                                                <td style="width: 5%">
                                                    <asp:ImageButton ID="imgAdd" runat="server" CssClass="NewButton"
                                                        Style="padding: 3px; margin-top: 1px; margin-left: 1px; width: 12px;"
                                                        BorderStyle="None" CommandName="Add" CommandArgument="" ToolTip="Add Item" src="../Img/Ok.png" />
                                                </td>
                                            </tr>
                                            </tbody>
                                        </table>
                                        </FooterTemplate>
                                    </asp:Repeater>
                                </div>
                            </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btSave" EventName="Click" />
                </Triggers>
            </asp:UpdatePanel>

            <asp:Button ID="btSave" runat="server" CssClass="NewButton" Text="Save[Alt+S]"
                Style="margin-right: 2px; min-width: 100px; height: 30px;" />

        </div>
    </form>
</body>
</html>
