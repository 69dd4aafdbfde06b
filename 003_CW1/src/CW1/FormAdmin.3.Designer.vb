Namespace CW1
Partial Class FormAdmin
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents TxtNewHardwareNote As TextBox
    Friend WithEvents BtnAddHardwareNote As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDelHardwareNote As ClassRemoteControlV2RigButton
    Friend WithEvents LblHardwareNotesStatus As Label
    Friend WithEvents TxtHwSerial As TextBox
    Friend WithEvents TxtHwDescription As TextBox
    Friend WithEvents TxtHwCustomerSearch As TextBox
    Friend WithEvents BtnLinkCustomer As ClassRemoteControlV2RigButton
    Friend WithEvents BtnUnlinkCustomer As ClassRemoteControlV2RigButton
    Friend WithEvents LblHwCustomer As Label
    Friend WithEvents tabPageCustomers As TabPage
    Friend WithEvents PnlCustomersBar As Panel
    Friend WithEvents BtnRefreshCustomers As ClassRemoteControlV2RigButton
    Friend WithEvents BtnNewCustomer As ClassRemoteControlV2RigButton
    Friend WithEvents BtnImportWoo As ClassRemoteControlV2RigButton
    Friend WithEvents TxtCustomerSearch As TextBox
    Friend WithEvents BtnSearchCustomers As ClassRemoteControlV2RigButton
    Friend WithEvents LblCustomersStatus As Label
    Friend WithEvents TxtWooUrl As TextBox
    Friend WithEvents TxtWooKey As TextBox
    Friend WithEvents TxtWooSecret As TextBox
    Friend WithEvents ScCustomers As SplitContainer
    Friend WithEvents DgvCustomers As DataGridView
    Friend WithEvents PnlCustomerEdit As Panel
    Friend WithEvents TlpCustomerEdit As TableLayoutPanel
    Friend WithEvents TxtCustCallsign As TextBox
    Friend WithEvents TxtCustFirstName As TextBox
    Friend WithEvents TxtCustLastName As TextBox
    Friend WithEvents TxtCustEmail As TextBox
    Friend WithEvents TxtCustPhone As TextBox
    Friend WithEvents TxtCustCompany As TextBox
    Friend WithEvents TxtCustAddress1 As TextBox
    Friend WithEvents TxtCustCity As TextBox
    Friend WithEvents TxtCustPostcode As TextBox
    Friend WithEvents TxtCustCountry As TextBox
    Friend WithEvents LblCustWooInfo As Label
    Friend WithEvents BtnSaveCustomer As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDeleteCustomer As ClassRemoteControlV2RigButton
    Friend WithEvents LblCustomerEditStatus As Label
    Friend WithEvents PnlCustomerNotes As Panel
    Friend WithEvents LblCustomerNotesCaption As Label
    Friend WithEvents DgvCustomerNotes As DataGridView
    Friend WithEvents PnlCustomerNotesInput As Panel
    Friend WithEvents TxtNewCustomerNote As TextBox
    Friend WithEvents BtnAddCustomerNote As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDelCustomerNote As ClassRemoteControlV2RigButton
    Friend WithEvents LblCustomerNotesStatus As Label
    Friend WithEvents tabPageSales As TabPage
    Friend WithEvents PnlSalesBar As Panel
    Friend WithEvents BtnRefreshSalesOrders As ClassRemoteControlV2RigButton
    Friend WithEvents TxtSalesMac As TextBox
    Friend WithEvents BtnSalesUseConnectedMac As ClassRemoteControlV2RigButton
    Friend WithEvents CboSalesLicenseType As ComboBox
    Friend WithEvents BtnSalesPrefillGenerate As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSalesProvision As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSalesMarkDone As ClassRemoteControlV2RigButton
End Class
End Namespace
