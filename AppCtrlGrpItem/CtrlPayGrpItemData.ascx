<%@ Control AutoEventWireup="false" Inherits="AppCtrlGrpItem.CtrlPayGrpItemData" %>
<fieldset><legend>附件</legend>
  <asp:CheckBoxList ID="CBLItem" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" />
</fieldset>
