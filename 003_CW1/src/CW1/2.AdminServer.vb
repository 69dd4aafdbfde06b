' Declares the controls and per-instance state for an administration form built on
' ClassRemoteControlV2FormBase, split into pages for generating codes, listing codes with their
' activations, hardware, and news plus sales orders. Every field here is only declared, with no
' initializer, so each String, DataTable, ChromeBar and List starts as Nothing and each Boolean
' starts as False. The HTTP and JSON imports bring in HttpClient, header types and Newtonsoft's
' JObject, which the news list field uses. Because the class is Partial, the handlers and loading
' code that use these fields live in other parts of the same class.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class FormAdmin
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' WithEvents lets any part of this partial class attach handlers to these controls with
    ''' Handles clauses; replacing a field's value moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents tabSelector As ClassRemoteControlV2TabStrip
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    ''' <summary>
    ''' Inputs on the generate page: a type combo, a count, validity days, from and to dates, a MAC
    ''' address with a hint label, a note and a purchase id, plus a button, a status label and a
    ''' text box for the output codes.
    ''' </summary>
    Friend WithEvents tabPageGenerate As System.Windows.Forms.TabPage
    Friend WithEvents TlpGenerate As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LblType As System.Windows.Forms.Label
    Friend WithEvents CboLicenseType As System.Windows.Forms.ComboBox
    Friend WithEvents LblCount As System.Windows.Forms.Label
    Friend WithEvents NudCount As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblValidDays As System.Windows.Forms.Label
    Friend WithEvents NudValidDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblValidFrom As System.Windows.Forms.Label
    Friend WithEvents DtpValidFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents LblValidTo As System.Windows.Forms.Label
    Friend WithEvents DtpValidTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents LblMac As System.Windows.Forms.Label
    Friend WithEvents TxtMacAddress As System.Windows.Forms.TextBox
    Friend WithEvents LblMacHint As System.Windows.Forms.Label
    Friend WithEvents LblNote As System.Windows.Forms.Label
    Friend WithEvents TxtNote As System.Windows.Forms.TextBox
    Friend WithEvents LblPurchaseId As System.Windows.Forms.Label
    Friend WithEvents TxtPurchaseId As System.Windows.Forms.TextBox
    Friend WithEvents BtnGenerate As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents LblGenerateStatus As System.Windows.Forms.Label
    Friend WithEvents TxtGeneratedCodes As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The codes page has a button bar, a codes grid, note and purchase-id editors with a save
    ''' button, a machine-id search, and a split container declared alongside the activations bar
    ''' and grid.
    ''' </summary>
    Friend WithEvents tabPageCodes As System.Windows.Forms.TabPage
    Friend WithEvents PnlCodesBar As System.Windows.Forms.Panel
    Friend WithEvents BtnRefreshCodes As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents BtnRevoke As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents LblCodesStatus As System.Windows.Forms.Label
    Friend WithEvents DgvCodes As System.Windows.Forms.DataGridView
    Friend WithEvents TxtCodesNote As System.Windows.Forms.TextBox
    Friend WithEvents TxtCodesPurchaseId As System.Windows.Forms.TextBox
    Friend WithEvents BtnSaveCodesMeta As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents TxtSearchMachineId As System.Windows.Forms.TextBox
    Friend WithEvents BtnSearchMachineId As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents ScCodes As System.Windows.Forms.SplitContainer
    Friend WithEvents PnlActivationsBar As System.Windows.Forms.Panel
    Friend WithEvents LblActivationsCaption As System.Windows.Forms.TextBox
    Friend WithEvents BtnDeactivateActivation As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents LblActivationsStatus As System.Windows.Forms.Label
    Friend WithEvents DgvActivations As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' The hardware page pairs its grid with refresh, clear-provisioning and remove buttons, a text
    ''' filter with its own clear button, and note and purchase-id editors.
    ''' </summary>
    Friend WithEvents tabPageHardware As System.Windows.Forms.TabPage
    Friend WithEvents PnlHardwareBar As System.Windows.Forms.Panel
    Friend WithEvents BtnRefreshHardware As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents BtnClearProvisioning As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents BtnRemoveDevice As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents LblHardwareStatus As System.Windows.Forms.Label
    Friend WithEvents TxtHardwareNote As System.Windows.Forms.TextBox
    Friend WithEvents TxtHardwareFilter As System.Windows.Forms.TextBox
    Friend WithEvents BtnClearHardwareFilter As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents TxtHardwarePurchaseId As System.Windows.Forms.TextBox
    Friend WithEvents BtnSaveHardwareMeta As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents DgvHardware As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' The news page fields are declared next to the sales status label and a split container
    ''' holding separate order and item grids.
    ''' </summary>
    Friend WithEvents tabPageNews As System.Windows.Forms.TabPage
    Friend WithEvents TlpNews As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PnlNewsList As System.Windows.Forms.Panel
    Friend WithEvents LblSalesStatus As System.Windows.Forms.Label
    Friend WithEvents ScSales As System.Windows.Forms.SplitContainer
    Friend WithEvents DgvSalesOrders As System.Windows.Forms.DataGridView
    Friend WithEvents DgvSalesItems As System.Windows.Forms.DataGridView

    ''' <summary>
    ''' Compile-time constants, so any change to the base address or key needs a rebuild.
    ''' </summary>
    Private Const ServerUrl As String = "https://api.shack-backend.example"
    Private Const AnonKey As String = "YOUR_SUPABASE_ANON_KEY"
    ''' <summary>
    ''' Selection and editing ids are held as strings; Nothing means no row is selected or being
    ''' edited.
    ''' </summary>
    Private _editingNewsId As String
    Private _editingCustomerId As String
    Private _reSelectCustomerId As String
    Private _selectedHwId As String
    Private _selectedLicenseCodeId As String
    Private _selectedCustomerId As String
    ''' <summary>
    ''' Hardware rows are kept in a DataTable next to a customer id used as a filter value.
    ''' </summary>
    Private _hardwareDt As DataTable
    Private _hwFilterCustomerId As String
    Private _salesOrdersLoaded As Boolean
    ''' <summary>
    ''' One set of four sales ids tracks the current grid selection, and a second, parallel set
    ''' starting with _generateSalesOrderId holds its own values, so changing the selection does not
    ''' overwrite ids stored for generation.
    ''' </summary>
    Private _selectedSalesOrderId As String
    Private _selectedSalesOrderItemId As String
    Private _selectedSalesCustomerId As String
    Private _selectedSalesWooOrderId As String
    Private _selectedSalesOrderNumber As String
    Private _generateSalesOrderId As String
    Private _generateSalesOrderItemId As String
    Private _generateSalesCustomerId As String
    Private _generateSalesWooOrderId As String
    Private _webScoresDt As DataTable
    Private _webScoresLoaded As Boolean
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _newsLoaded As Boolean
    Private _suppressMacUpper As Boolean
    Private Const AutoRhcDays As Integer = 365
    ''' <summary>
    ''' Not initialized, so it must be assigned a new list before any Add call or it throws
    ''' NullReferenceException.
    ''' </summary>
    Private _newsItems As List(Of JObject)
    Private _auditLoaded As Boolean
    Private _customersLoaded As Boolean
End Class
End Namespace
