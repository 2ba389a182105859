<%@ Page Language="C#" Inherits="InputControlsExample.ExamplePage" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Input controls</title></head>
<body>
<form id="form1" runat="server">
  <asp:ScriptManager ID="scripts" runat="server" />
  <ic:ParticipantToolbar ID="toolbar" runat="server" UseTable="true" />
  <ic:EditCaseSubNav ID="caseNav" runat="server" ShowPersonalInfo="true" ShowProgram="true" ShowSupportBroker="true"
      ShowEmployeeInfo="true" SelectedButton="Personal" InvalidTabs="Program" />
  <ic:FinancialSubNav ID="financialNav" runat="server" UseTable="true" ShowBudgetInfo="true" ShowViewSpendingPlan="true"
      ShowHistory="true" InvalidTabs="History" />
  <ic:ValidationErrorSummary ID="summary" runat="server" Message="Please check these fields." />
  <p><asp:Literal ID="results" runat="server" /></p>
  <ic:GenericInputControl ID="lastName" runat="server" ControlType="TEXT" Title="Last Name" Required="true" />
  <ic:GenericInputControl ID="active" runat="server" ControlType="CHECKBOX" Title="Active" />
  <ic:GenericInputControl ID="county" runat="server" ControlType="DROPDOWN" Title="County" />
  <ic:GenericInputControl ID="gender" runat="server" ControlType="RADIO" Title="Gender" />
  <ic:GenericInputControl ID="months" runat="server" ControlType="CHECKBOXLIST" Title="Months" />
  <ic:GenericInputControl ID="born" runat="server" ControlType="DATE" Title="Date of Birth" />
  <ic:GenericInputControl ID="ssn" runat="server" ControlType="SSN" Title="SSN" />
  <ic:GenericInputControl ID="phone" runat="server" ControlType="PHONE" Title="Phone" />
  <ic:GenericInputControl ID="caseNumber" runat="server" ControlType="TEXT" Title="Case Number" Editable="false" />
  <ic:ScrollingGridView ID="grid" runat="server" AutoGenerateColumns="false" AllowSorting="true" BorderColor="#777777">
    <HeaderStyle BorderColor="#333333" />
    <Columns>
      <asp:BoundField DataField="Key" HeaderText="Name" SortExpression="Key" />
      <asp:BoundField DataField="Value" HeaderText="City" />
    </Columns>
  </ic:ScrollingGridView>
  <asp:Button ID="save" runat="server" Text="Save" />
</form>
</body>
</html>
