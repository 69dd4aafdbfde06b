Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' The admin back-office: each tab reads and writes its rows through the backend's REST calls
''' (/rest/v1/&lt;table&gt;); licence codes are asked of the server, which alone makes them.
''' FormMain opens it for admin licence holders only.
''' </summary>
Partial Public Class FormAdmin
    Inherits ClassRemoteControlV2FormBase

    Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
    Private Shared ReadOnly LicenseTypes As String() = {"CW", "REMOTE", "COMPETITION", "RHC", "BETA", "ADMIN"}
    Private _customersDt As DataTable

    Public Sub New()
        InitializeComponent()
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        CboLicenseType.Items.AddRange(LicenseTypes)
        CboSalesLicenseType.Items.AddRange(LicenseTypes)
        CboLicenseType.SelectedIndex = 0
        CboSalesLicenseType.SelectedIndex = 0
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "ADMIN", .StatusText = Text}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
    End Sub

#Region "Server"

    ''' <summary>The backend of the custom-servers profile, else ServerUrl, with its anon key.</summary>
    Private Shared Function Backend() As (Url As String, Key As String)
        Dim profile = ClassBackendProfileProvider.GetEffectiveProfile()
        Dim url = If(profile?.SupabaseUrl, "").Trim().TrimEnd("/"c)
        If url.Length = 0 Then Return (ServerUrl, AnonKey)
        Return (url, If(String.IsNullOrWhiteSpace(profile.SupabaseAnonKey), AnonKey, profile.SupabaseAnonKey))
    End Function

    ''' <summary>One call to the server; a failure throws with the server's own error text.</summary>
    Private Shared Async Function SendAsync(method As String, path As String, Optional body As JToken = Nothing) As Task(Of JToken)
        Dim server = Backend()
        Using request As New HttpRequestMessage(New HttpMethod(method), server.Url & path)
            request.Headers.TryAddWithoutValidation("apikey", server.Key)
            request.Headers.TryAddWithoutValidation("Authorization", "Bearer " & server.Key)
            request.Headers.TryAddWithoutValidation("Prefer", "return=representation")
            If body IsNot Nothing Then request.Content = New StringContent(body.ToString(Formatting.None), Encoding.UTF8, "application/json")
            Using response = Await Http.SendAsync(request)
                Dim text = Await response.Content.ReadAsStringAsync()
                Dim json = If(String.IsNullOrWhiteSpace(text), Nothing, JToken.Parse(text))
                If Not response.IsSuccessStatusCode Then
                    Dim message = CStr(TryCast(json, JObject)?("error"))
                    Throw New InvalidOperationException(If(String.IsNullOrEmpty(message), $"The server answered {CInt(response.StatusCode)}.", message))
                End If
                Return json
            End Using
        End Using
    End Function

    Private Shared Async Function GetRowsAsync(table As String, Optional column As String = Nothing, Optional value As String = Nothing) As Task(Of List(Of JObject))
        Dim query = "?select=*" & If(column Is Nothing, "", "&" & column & "=eq." & Uri.EscapeDataString(If(value, "")))
        Return CType(Await SendAsync("GET", "/rest/v1/" & table & query), JArray).OfType(Of JObject)().ToList()
    End Function

    ''' <summary>Inserts the row, or updates the row of that id; returns the id of the row written.</summary>
    Private Shared Async Function SaveRowAsync(table As String, id As String, row As JObject) As Task(Of String)
        Dim written = If(String.IsNullOrEmpty(id),
                         Await SendAsync("POST", "/rest/v1/" & table, row),
                         Await SendAsync("PATCH", "/rest/v1/" & table & "?id=eq." & Uri.EscapeDataString(id), row))
        Return If(CStr(TryCast(written, JArray)?.FirstOrDefault()?("id")), id)
    End Function

    Private Shared Function DeleteRowAsync(table As String, id As String) As Task(Of JToken)
        Return SendAsync("DELETE", "/rest/v1/" & table & "?id=eq." & Uri.EscapeDataString(id))
    End Function

    ''' <summary>Shows "Working…" while the job runs, then its result, or the error.</summary>
    Private Shared Async Function RunAsync(status As Label, job As Func(Of Task(Of String))) As Task
        status.Text = "Working…"
        Try
            status.Text = Await job()
        Catch ex As Exception
            status.Text = "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>Runs the change, reloads the rows it touched, then shows the change's result.</summary>
    Private Shared Async Function ChangeAsync(status As Label, change As Func(Of Task(Of String)), reload As Func(Of Task)) As Task
        Dim message As String = Nothing
        Await RunAsync(status,
            Async Function()
                message = Await change()
                Return message
            End Function)
        Await reload()
        If message IsNot Nothing Then status.Text = message
    End Function

#End Region

#Region "Grids"

    ''' <summary>The rows as a table of text columns, one for each field any row has.</summary>
    Private Shared Function ToTable(rows As List(Of JObject)) As DataTable
        Dim table As New DataTable()
        For Each field In rows.SelectMany(Function(r) r.Properties().Select(Function(p) p.Name)).Distinct()
            table.Columns.Add(field, GetType(String))
        Next
        For Each row In rows
            Dim values = table.NewRow()
            For Each p In row.Properties()
                If p.Value.Type = JTokenType.Null Then Continue For
                values(p.Name) = If(TypeOf p.Value Is JValue, CStr(p.Value), p.Value.ToString(Formatting.None))
            Next
            table.Rows.Add(values)
        Next
        Return table
    End Function

    Private Shared Function Bind(grid As DataGridView, rows As List(Of JObject), Optional reselectId As String = Nothing) As DataTable
        Dim table = ToTable(rows)
        grid.DataSource = table
        If Not String.IsNullOrEmpty(reselectId) Then
            For Each gridRow As DataGridViewRow In grid.Rows
                If CStr(Cell(gridRow, "id")) = reselectId Then
                    grid.CurrentCell = gridRow.Cells(0)
                    Exit For
                End If
            Next
        End If
        Return table
    End Function

    Private Shared Function Cell(gridRow As DataGridViewRow, column As String) As String
        Dim view = TryCast(gridRow?.DataBoundItem, DataRowView)
        If view Is Nothing OrElse Not view.Row.Table.Columns.Contains(column) Then Return ""
        Return If(TryCast(view(column), String), "")
    End Function

    ''' <summary>The row's value in the column, Nothing where it has none.</summary>
    Private Shared Function CellOrNothing(gridRow As DataGridViewRow, column As String) As String
        Dim value = Cell(gridRow, column)
        Return If(value = "", Nothing, value)
    End Function

    ''' <summary>The id of the grid's current row, Nothing when no row is current.</summary>
    Private Shared Function SelectedId(grid As DataGridView) As String
        Return CellOrNothing(grid.CurrentRow, "id")
    End Function

    ''' <summary>
    ''' Shows the rows that hold the text in any column (ignoring case), and only the customer's
    ''' rows when a customer id is given.
    ''' </summary>
    Private Shared Sub ApplyFilter(table As DataTable, text As String, Optional customerId As String = Nothing)
        If table Is Nothing Then Return
        Dim terms As New List(Of String)
        Dim pattern = Regex.Replace(If(text, "").Trim().Replace("'", "''"), "[\[\]%*]", "[$0]")
        If pattern.Length > 0 AndAlso table.Columns.Count > 0 Then
            terms.Add("(" & String.Join(" OR ", table.Columns.Cast(Of DataColumn)().Select(Function(c) $"[{c.ColumnName}] LIKE '%{pattern}%'")) & ")")
        End If
        If Not String.IsNullOrEmpty(customerId) Then
            terms.Add(If(table.Columns.Contains("customer_id"), $"[customer_id] = '{customerId.Replace("'", "''")}'", "FALSE"))
        End If
        table.DefaultView.RowFilter = String.Join(" AND ", terms)
    End Sub

#End Region

#Region "Tabs"

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Text
    End Sub

    ''' <summary>A tab's rows are read the first time it shows.</summary>
    Private Async Sub TabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabMain.SelectedIndexChanged
        If tabMain.SelectedTab Is tabPageNews AndAlso Not _newsLoaded Then
            Await LoadNewsAsync()
        ElseIf tabMain.SelectedTab Is tabPageCustomers AndAlso Not _customersLoaded Then
            Await LoadCustomersAsync()
        ElseIf tabMain.SelectedTab Is tabPageSales AndAlso Not _salesOrdersLoaded Then
            Await LoadSalesOrdersAsync()
        ElseIf tabMain.SelectedTab Is tabPageWebScores AndAlso Not _webScoresLoaded Then
            Await LoadWebScoresAsync()
        ElseIf tabMain.SelectedTab Is tabPageAudit AndAlso Not _auditLoaded Then
            Await LoadAuditAsync()
        End If
    End Sub

#End Region

#Region "Generate"

    ''' <summary>The request for codes: an RHC code given no valid days runs AutoRhcDays.</summary>
    Friend Function GenerateRequest() As JObject
        Dim validDays = CInt(NudValidDays.Value)
        If CboLicenseType.Text = "RHC" AndAlso validDays = 0 Then validDays = AutoRhcDays
        Return New JObject(
            New JProperty("license_type", CboLicenseType.Text),
            New JProperty("count", CInt(NudCount.Value)),
            New JProperty("valid_days", validDays),
            New JProperty("valid_from", If(DtpValidFrom.Checked, DtpValidFrom.Value.ToString("yyyy-MM-dd"), Nothing)),
            New JProperty("valid_to", If(DtpValidTo.Checked, DtpValidTo.Value.ToString("yyyy-MM-dd"), Nothing)),
            New JProperty("mac_address", TxtMacAddress.Text.Trim()),
            New JProperty("note", TxtNote.Text.Trim()),
            New JProperty("purchase_id", TxtPurchaseId.Text.Trim()),
            New JProperty("sales_order_id", _generateSalesOrderId),
            New JProperty("sales_order_item_id", _generateSalesOrderItemId),
            New JProperty("customer_id", _generateSalesCustomerId),
            New JProperty("woo_order_id", _generateSalesWooOrderId))
    End Function

    Private Async Sub BtnGenerate_Click(sender As Object, e As EventArgs) Handles BtnGenerate.Click
        TxtGeneratedCodes.Clear()
        Await RunAsync(LblGenerateStatus,
            Async Function()
                Dim answer = Await SendAsync("POST", "/functions/v1/admin-generate-codes", GenerateRequest())
                Dim codes = If(TryCast(answer?("codes"), JArray)?.Select(Function(c) If(TypeOf c Is JObject, CStr(c("code")), CStr(c))).ToArray(), {})
                TxtGeneratedCodes.Text = String.Join(Environment.NewLine, codes)
                Return $"{codes.Length} code(s) generated."
            End Function)
    End Sub

    Private Sub TxtMacAddress_TextChanged(sender As Object, e As EventArgs) Handles TxtMacAddress.TextChanged
        If _suppressMacUpper OrElse TxtMacAddress.Text = TxtMacAddress.Text.ToUpperInvariant() Then Return
        _suppressMacUpper = True
        Dim caret = TxtMacAddress.SelectionStart
        TxtMacAddress.Text = TxtMacAddress.Text.ToUpperInvariant()
        TxtMacAddress.SelectionStart = caret
        _suppressMacUpper = False
    End Sub

#End Region

#Region "Notes"

    ''' <summary>Notes of one code, device or customer, in the table admin_notes.</summary>
    Private Shared Async Function LoadNotesAsync(kind As String, refId As String, grid As DataGridView, status As Label) As Task
        If String.IsNullOrEmpty(refId) Then
            grid.DataSource = Nothing
            Return
        End If
        Await RunAsync(status,
            Async Function()
                Dim rows = (Await GetRowsAsync("admin_notes", "ref_id", refId)).Where(Function(r) CStr(r("kind")) = kind).ToList()
                Bind(grid, rows)
                Return $"{rows.Count} note(s)"
            End Function)
    End Function

    Private Shared Async Function AddNoteAsync(kind As String, refId As String, input As TextBox, grid As DataGridView, status As Label) As Task
        If String.IsNullOrEmpty(refId) OrElse input.Text.Trim() = "" Then Return
        Dim text = input.Text.Trim()
        Await RunAsync(status,
            Async Function()
                Await SaveRowAsync("admin_notes", Nothing, New JObject(New JProperty("kind", kind), New JProperty("ref_id", refId), New JProperty("note", text)))
                input.Clear()
                Return "Note added."
            End Function)
        Await LoadNotesAsync(kind, refId, grid, status)
    End Function

    Private Shared Async Function DeleteNoteAsync(kind As String, refId As String, grid As DataGridView, status As Label) As Task
        Dim id = SelectedId(grid)
        If id Is Nothing Then Return
        Await RunAsync(status,
            Async Function()
                Await DeleteRowAsync("admin_notes", id)
                Return "Note deleted."
            End Function)
        Await LoadNotesAsync(kind, refId, grid, status)
    End Function

    Private Async Sub BtnAddCodesNote_Click(sender As Object, e As EventArgs) Handles BtnAddCodesNote.Click
        Await AddNoteAsync("code", _selectedLicenseCodeId, TxtNewCodesNote, DgvCodesNotes, LblCodesNotesStatus)
    End Sub

    Private Async Sub BtnDelCodesNote_Click(sender As Object, e As EventArgs) Handles BtnDelCodesNote.Click
        Await DeleteNoteAsync("code", _selectedLicenseCodeId, DgvCodesNotes, LblCodesNotesStatus)
    End Sub

    Private Async Sub BtnAddHardwareNote_Click(sender As Object, e As EventArgs) Handles BtnAddHardwareNote.Click
        Await AddNoteAsync("hardware", _selectedHwId, TxtNewHardwareNote, DgvHardwareNotes, LblHardwareNotesStatus)
    End Sub

    Private Async Sub BtnDelHardwareNote_Click(sender As Object, e As EventArgs) Handles BtnDelHardwareNote.Click
        Await DeleteNoteAsync("hardware", _selectedHwId, DgvHardwareNotes, LblHardwareNotesStatus)
    End Sub

    Private Async Sub BtnAddCustomerNote_Click(sender As Object, e As EventArgs) Handles BtnAddCustomerNote.Click
        Await AddNoteAsync("customer", _selectedCustomerId, TxtNewCustomerNote, DgvCustomerNotes, LblCustomerNotesStatus)
    End Sub

    Private Async Sub BtnDelCustomerNote_Click(sender As Object, e As EventArgs) Handles BtnDelCustomerNote.Click
        Await DeleteNoteAsync("customer", _selectedCustomerId, DgvCustomerNotes, LblCustomerNotesStatus)
    End Sub

#End Region

#Region "Codes"

    Private Async Function LoadCodesAsync() As Task
        Dim reselect = _selectedLicenseCodeId
        Await RunAsync(LblCodesStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("license_codes")
                Bind(DgvCodes, rows, reselect)
                Return $"{rows.Count} code(s)"
            End Function)
    End Function

    Private Async Sub BtnRefreshCodes_Click(sender As Object, e As EventArgs) Handles BtnRefreshCodes.Click
        Await LoadCodesAsync()
    End Sub

    Private Async Sub DgvCodes_SelectionChanged(sender As Object, e As EventArgs) Handles DgvCodes.SelectionChanged
        Dim id = SelectedId(DgvCodes)
        If id = _selectedLicenseCodeId Then Return
        _selectedLicenseCodeId = id
        TxtCodesNote.Text = Cell(DgvCodes.CurrentRow, "note")
        TxtCodesPurchaseId.Text = Cell(DgvCodes.CurrentRow, "purchase_id")
        LblActivationsCaption.Text = If(id Is Nothing, "Activations — select a code above", "Activations — " & Cell(DgvCodes.CurrentRow, "code"))
        Await LoadNotesAsync("code", id, DgvCodesNotes, LblCodesNotesStatus)
        If id Is Nothing Then Return
        Await RunAsync(LblActivationsStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("license_activations", "license_code_id", id)
                Bind(DgvActivations, rows)
                Return $"{rows.Count} activation(s)"
            End Function)
    End Sub

    Private Async Sub BtnSaveCodesMeta_Click(sender As Object, e As EventArgs) Handles BtnSaveCodesMeta.Click
        Dim id = _selectedLicenseCodeId
        If id Is Nothing Then Return
        Dim fields As New JObject(New JProperty("note", TxtCodesNote.Text.Trim()), New JProperty("purchase_id", TxtCodesPurchaseId.Text.Trim()))
        Await ChangeAsync(LblCodesStatus,
            Async Function()
                Await SaveRowAsync("license_codes", id, fields)
                Return "Saved."
            End Function, AddressOf LoadCodesAsync)
    End Sub

    Private Async Sub BtnSearchMachineId_Click(sender As Object, e As EventArgs) Handles BtnSearchMachineId.Click
        Dim machineId = TxtSearchMachineId.Text.Trim()
        If machineId = "" Then Return
        LblActivationsCaption.Text = "Activations — machine " & machineId
        Await RunAsync(LblActivationsStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("license_activations", "machine_id", machineId)
                Bind(DgvActivations, rows)
                Return $"{rows.Count} activation(s)"
            End Function)
    End Sub

#End Region

#Region "Hardware"

    Private Async Function LoadHardwareAsync() As Task
        Dim reselect = _selectedHwId
        Await RunAsync(LblHardwareStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("hardware_devices")
                _hardwareDt = Bind(DgvHardware, rows, reselect)
                ApplyFilter(_hardwareDt, TxtHardwareFilter.Text, _hwFilterCustomerId)
                Return $"{rows.Count} device(s)"
            End Function)
    End Function

    Private Async Sub BtnRefreshHardware_Click(sender As Object, e As EventArgs) Handles BtnRefreshHardware.Click
        Await LoadHardwareAsync()
    End Sub

    Private Sub TxtHardwareFilter_TextChanged(sender As Object, e As EventArgs) Handles TxtHardwareFilter.TextChanged
        ApplyFilter(_hardwareDt, TxtHardwareFilter.Text, _hwFilterCustomerId)
    End Sub

    Private Sub BtnClearHardwareFilter_Click(sender As Object, e As EventArgs) Handles BtnClearHardwareFilter.Click
        _hwFilterCustomerId = Nothing
        TxtHardwareFilter.Clear()
        ApplyFilter(_hardwareDt, "")
    End Sub

    Private Async Sub DgvHardware_SelectionChanged(sender As Object, e As EventArgs) Handles DgvHardware.SelectionChanged
        Dim id = SelectedId(DgvHardware)
        If id = _selectedHwId Then Return
        _selectedHwId = id
        Dim row = DgvHardware.CurrentRow
        TxtHardwareNote.Text = Cell(row, "note")
        TxtHardwarePurchaseId.Text = Cell(row, "purchase_id")
        TxtHwSerial.Text = Cell(row, "serial")
        TxtHwDescription.Text = Cell(row, "description")
        LblHwCustomer.Text = If(Cell(row, "customer_id") = "", "No customer linked", "Customer " & Cell(row, "customer_id"))
        Await LoadNotesAsync("hardware", id, DgvHardwareNotes, LblHardwareNotesStatus)
    End Sub

    Private Async Function UpdateHardwareAsync(fields As JObject, done As String) As Task
        Dim id = _selectedHwId
        If id Is Nothing Then Return
        Await ChangeAsync(LblHardwareStatus,
            Async Function()
                Await SaveRowAsync("hardware_devices", id, fields)
                Return done
            End Function, AddressOf LoadHardwareAsync)
    End Function

    Private Async Sub BtnSaveHardwareMeta_Click(sender As Object, e As EventArgs) Handles BtnSaveHardwareMeta.Click
        Await UpdateHardwareAsync(New JObject(
            New JProperty("note", TxtHardwareNote.Text.Trim()), New JProperty("purchase_id", TxtHardwarePurchaseId.Text.Trim()),
            New JProperty("serial", TxtHwSerial.Text.Trim()), New JProperty("description", TxtHwDescription.Text.Trim())), "Saved.")
    End Sub

    ''' <summary>Links the device to the customer whose callsign or email is typed.</summary>
    Private Async Sub BtnLinkCustomer_Click(sender As Object, e As EventArgs) Handles BtnLinkCustomer.Click
        Dim search = TxtHwCustomerSearch.Text.Trim()
        If _selectedHwId Is Nothing OrElse search = "" Then Return
        Dim customer As JObject = Nothing
        Await RunAsync(LblHardwareStatus,
            Async Function()
                customer = (Await GetRowsAsync("customers")).FirstOrDefault(
                    Function(c) String.Equals(CStr(c("callsign")), search, StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(CStr(c("email")), search, StringComparison.OrdinalIgnoreCase))
                Return If(customer Is Nothing, "No customer with callsign or email " & search, "")
            End Function)
        If customer IsNot Nothing Then Await UpdateHardwareAsync(New JObject(New JProperty("customer_id", CStr(customer("id")))), "Linked to " & search)
    End Sub

    Private Async Sub BtnUnlinkCustomer_Click(sender As Object, e As EventArgs) Handles BtnUnlinkCustomer.Click
        Await UpdateHardwareAsync(New JObject(New JProperty("customer_id", Nothing)), "Customer unlinked.")
    End Sub

    Private Async Sub BtnRemoveDevice_Click(sender As Object, e As EventArgs) Handles BtnRemoveDevice.Click
        Dim id = _selectedHwId
        If id Is Nothing Then Return
        Await ChangeAsync(LblHardwareStatus,
            Async Function()
                Await DeleteRowAsync("hardware_devices", id)
                Return "Device removed."
            End Function, AddressOf LoadHardwareAsync)
    End Sub

#End Region

#Region "Customers"

    Private Async Function LoadCustomersAsync() As Task
        _customersLoaded = True
        Dim reselect = If(_reSelectCustomerId, _selectedCustomerId)
        _reSelectCustomerId = Nothing
        _selectedCustomerId = Nothing
        Await RunAsync(LblCustomersStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("customers")
                _customersDt = Bind(DgvCustomers, rows, reselect)
                ApplyFilter(_customersDt, TxtCustomerSearch.Text)
                Return $"{rows.Count} customer(s)"
            End Function)
    End Function

    Private Async Sub BtnRefreshCustomers_Click(sender As Object, e As EventArgs) Handles BtnRefreshCustomers.Click
        Await LoadCustomersAsync()
    End Sub

    Private Sub BtnSearchCustomers_Click(sender As Object, e As EventArgs) Handles BtnSearchCustomers.Click
        ApplyFilter(_customersDt, TxtCustomerSearch.Text)
    End Sub

    Private Sub TxtCustomerSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtCustomerSearch.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        ApplyFilter(_customersDt, TxtCustomerSearch.Text)
    End Sub

    Private Function CustomerBoxes() As (Field As String, Box As TextBox)()
        Return {("callsign", TxtCustCallsign), ("first_name", TxtCustFirstName), ("last_name", TxtCustLastName),
                ("email", TxtCustEmail), ("phone", TxtCustPhone), ("company", TxtCustCompany),
                ("address_1", TxtCustAddress1), ("city", TxtCustCity), ("postcode", TxtCustPostcode), ("country", TxtCustCountry)}
    End Function

    Private Async Sub DgvCustomers_SelectionChanged(sender As Object, e As EventArgs) Handles DgvCustomers.SelectionChanged
        Dim id = SelectedId(DgvCustomers)
        If id = _selectedCustomerId Then Return
        _selectedCustomerId = id
        _editingCustomerId = id
        For Each f In CustomerBoxes()
            f.Box.Text = Cell(DgvCustomers.CurrentRow, f.Field)
        Next
        Dim wooId = Cell(DgvCustomers.CurrentRow, "woo_customer_id")
        LblCustWooInfo.Text = If(wooId = "", "", "WooCommerce customer " & wooId)
        Await LoadNotesAsync("customer", id, DgvCustomerNotes, LblCustomerNotesStatus)
    End Sub

    Private Sub BtnNewCustomer_Click(sender As Object, e As EventArgs) Handles BtnNewCustomer.Click
        DgvCustomers.ClearSelection()
        DgvCustomers.CurrentCell = Nothing
        _editingCustomerId = Nothing
        For Each f In CustomerBoxes()
            f.Box.Clear()
        Next
        LblCustWooInfo.Text = ""
        LblCustomerEditStatus.Text = "New customer"
        TxtCustCallsign.Focus()
    End Sub

    Private Async Sub BtnSaveCustomer_Click(sender As Object, e As EventArgs) Handles BtnSaveCustomer.Click
        Dim row As New JObject()
        For Each f In CustomerBoxes()
            row(f.Field) = If(f.Field = "callsign", f.Box.Text.Trim().ToUpperInvariant(), f.Box.Text.Trim())
        Next
        Dim id = _editingCustomerId
        Await RunAsync(LblCustomerEditStatus,
            Async Function()
                _reSelectCustomerId = Await SaveRowAsync("customers", id, row)
                Return "Saved."
            End Function)
        Await LoadCustomersAsync()
    End Sub

    Private Async Sub BtnDeleteCustomer_Click(sender As Object, e As EventArgs) Handles BtnDeleteCustomer.Click
        Dim id = _editingCustomerId
        If id Is Nothing Then Return
        Await RunAsync(LblCustomerEditStatus,
            Async Function()
                Await DeleteRowAsync("customers", id)
                Return "Deleted."
            End Function)
        Await LoadCustomersAsync()
    End Sub

    ''' <summary>Shows the hardware of the customer double-clicked.</summary>
    Private Async Sub DgvCustomers_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvCustomers.CellDoubleClick
        If e.RowIndex < 0 Then Return
        _hwFilterCustomerId = Cell(DgvCustomers.Rows(e.RowIndex), "id")
        tabMain.SelectedTab = tabPageHardware
        Await LoadHardwareAsync()
    End Sub

    ''' <summary>Brings the shop's customers in through WooCommerce's REST API, matched on their Woo id.</summary>
    Private Async Sub BtnImportWoo_Click(sender As Object, e As EventArgs) Handles BtnImportWoo.Click
        Dim shop = TxtWooUrl.Text.Trim().TrimEnd("/"c)
        If shop = "" OrElse TxtWooKey.Text.Trim() = "" OrElse TxtWooSecret.Text.Trim() = "" Then
            LblCustomersStatus.Text = "Shop URL, consumer key and secret are needed."
            Return
        End If
        Dim auth = Convert.ToBase64String(Encoding.UTF8.GetBytes(TxtWooKey.Text.Trim() & ":" & TxtWooSecret.Text.Trim()))
        Await RunAsync(LblCustomersStatus,
            Async Function()
                Dim known = (Await GetRowsAsync("customers")).Where(Function(c) CStr(c("woo_customer_id")) <> "").
                    ToDictionary(Function(c) CStr(c("woo_customer_id")), Function(c) CStr(c("id")))
                Dim count = 0
                For page = 1 To 100
                    Dim batch As JArray
                    Using request As New HttpRequestMessage(HttpMethod.Get, $"{shop}/wp-json/wc/v3/customers?per_page=100&page={page}")
                        request.Headers.TryAddWithoutValidation("Authorization", "Basic " & auth)
                        Using response = Await Http.SendAsync(request)
                            If Not response.IsSuccessStatusCode Then Throw New InvalidOperationException($"The shop answered {CInt(response.StatusCode)}.")
                            batch = JArray.Parse(Await response.Content.ReadAsStringAsync())
                        End Using
                    End Using
                    If batch.Count = 0 Then Exit For
                    For Each woo As JObject In batch
                        Dim billing = If(TryCast(woo("billing"), JObject), New JObject())
                        Dim row As New JObject(
                            New JProperty("woo_customer_id", CStr(woo("id"))), New JProperty("email", CStr(woo("email"))),
                            New JProperty("first_name", CStr(woo("first_name"))), New JProperty("last_name", CStr(woo("last_name"))),
                            New JProperty("phone", CStr(billing("phone"))), New JProperty("company", CStr(billing("company"))),
                            New JProperty("address_1", CStr(billing("address_1"))), New JProperty("city", CStr(billing("city"))),
                            New JProperty("postcode", CStr(billing("postcode"))), New JProperty("country", CStr(billing("country"))))
                        Dim id As String = Nothing
                        known.TryGetValue(CStr(woo("id")), id)
                        Await SaveRowAsync("customers", id, row)
                        count += 1
                    Next
                Next
                Return $"{count} customer(s) imported."
            End Function)
        Await LoadCustomersAsync()
    End Sub

#End Region

#Region "Sales"

    Private Async Function LoadSalesOrdersAsync() As Task
        _salesOrdersLoaded = True
        Dim reselect = _selectedSalesOrderId
        Await RunAsync(LblSalesStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("sales_orders")
                Bind(DgvSalesOrders, rows, reselect)
                Return $"{rows.Count} order(s)"
            End Function)
    End Function

    Private Async Sub BtnRefreshSalesOrders_Click(sender As Object, e As EventArgs) Handles BtnRefreshSalesOrders.Click
        Await LoadSalesOrdersAsync()
    End Sub

    Private Async Sub DgvSalesOrders_SelectionChanged(sender As Object, e As EventArgs) Handles DgvSalesOrders.SelectionChanged
        Dim id = SelectedId(DgvSalesOrders)
        If id = _selectedSalesOrderId Then Return
        Dim row = DgvSalesOrders.CurrentRow
        _selectedSalesOrderId = id
        _selectedSalesCustomerId = CellOrNothing(row, "customer_id")
        _selectedSalesWooOrderId = CellOrNothing(row, "woo_order_id")
        _selectedSalesOrderNumber = Cell(row, "order_number")
        _selectedSalesOrderItemId = Nothing
        If id Is Nothing Then
            DgvSalesItems.DataSource = Nothing
            Return
        End If
        Await RunAsync(LblSalesStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("sales_order_items", "order_id", id)
                Bind(DgvSalesItems, rows)
                Return $"{rows.Count} item(s) in order {_selectedSalesOrderNumber}"
            End Function)
    End Sub

    Private Sub DgvSalesItems_SelectionChanged(sender As Object, e As EventArgs) Handles DgvSalesItems.SelectionChanged
        _selectedSalesOrderItemId = SelectedId(DgvSalesItems)
    End Sub

    Private Sub BtnSalesUseConnectedMac_Click(sender As Object, e As EventArgs) Handles BtnSalesUseConnectedMac.Click
        Dim mac = ClassHardware.Instance.ConnectedDeviceMAC
        If String.IsNullOrEmpty(mac) Then
            LblSalesStatus.Text = "No Box is connected."
        Else
            TxtSalesMac.Text = mac
        End If
    End Sub

    ''' <summary>Fills the Generate tab from the selected order, for review before generating.</summary>
    Private Sub BtnSalesPrefillGenerate_Click(sender As Object, e As EventArgs) Handles BtnSalesPrefillGenerate.Click
        If _selectedSalesOrderId Is Nothing Then
            LblSalesStatus.Text = "Select an order first."
            Return
        End If
        _generateSalesOrderId = _selectedSalesOrderId
        _generateSalesOrderItemId = _selectedSalesOrderItemId
        _generateSalesCustomerId = _selectedSalesCustomerId
        _generateSalesWooOrderId = _selectedSalesWooOrderId
        CboLicenseType.SelectedItem = CboSalesLicenseType.SelectedItem
        TxtMacAddress.Text = TxtSalesMac.Text.Trim()
        TxtPurchaseId.Text = _selectedSalesOrderNumber
        TxtNote.Text = "Order " & _selectedSalesOrderNumber
        tabMain.SelectedTab = tabPageGenerate
    End Sub

    Private Async Sub BtnSalesMarkDone_Click(sender As Object, e As EventArgs) Handles BtnSalesMarkDone.Click
        Dim id = _selectedSalesOrderId
        If id Is Nothing Then Return
        Await ChangeAsync(LblSalesStatus,
            Async Function()
                Await SaveRowAsync("sales_orders", id, New JObject(New JProperty("status", "done")))
                Return "Order marked done."
            End Function, AddressOf LoadSalesOrdersAsync)
    End Sub

#End Region

#Region "Web scores"

    Private Async Function LoadWebScoresAsync() As Task
        _webScoresLoaded = True
        Await RunAsync(LblWebScoresStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("web_scores")
                _webScoresDt = Bind(DgvWebScores, rows)
                ApplyFilter(_webScoresDt, TxtWebScoreFilter.Text)
                Return $"{rows.Count} score(s)"
            End Function)
    End Function

    Private Async Sub BtnRefreshWebScores_Click(sender As Object, e As EventArgs) Handles BtnRefreshWebScores.Click
        Await LoadWebScoresAsync()
    End Sub

    Private Sub TxtWebScoreFilter_TextChanged(sender As Object, e As EventArgs) Handles TxtWebScoreFilter.TextChanged
        ApplyFilter(_webScoresDt, TxtWebScoreFilter.Text)
    End Sub

    Private Sub BtnClearWebScoreFilter_Click(sender As Object, e As EventArgs) Handles BtnClearWebScoreFilter.Click
        TxtWebScoreFilter.Clear()
    End Sub

    Private Sub DgvWebScores_SelectionChanged(sender As Object, e As EventArgs) Handles DgvWebScores.SelectionChanged
        Dim view = TryCast(DgvWebScores.CurrentRow?.DataBoundItem, DataRowView)
        BtnDeleteWebScore.Enabled = view IsNot Nothing
        TxtWebScoreDetails.Text = If(view Is Nothing, "", String.Join(Environment.NewLine,
            view.Row.Table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & ": " & If(TryCast(view(c.ColumnName), String), ""))))
    End Sub

    Private Async Sub BtnDeleteWebScore_Click(sender As Object, e As EventArgs) Handles BtnDeleteWebScore.Click
        Dim id = SelectedId(DgvWebScores)
        If id Is Nothing Then Return
        Await ChangeAsync(LblWebScoresStatus,
            Async Function()
                Await DeleteRowAsync("web_scores", id)
                Return "Score deleted."
            End Function, AddressOf LoadWebScoresAsync)
    End Sub

#End Region

#Region "News"

    Private Async Function LoadNewsAsync(Optional selectId As String = Nothing) As Task
        _newsLoaded = True
        Await RunAsync(LblSaveNewsStatus,
            Async Function()
                _newsItems = Await GetRowsAsync("news")
                LstNews.Items.Clear()
                For Each item In _newsItems
                    LstNews.Items.Add(If(item.Value(Of Boolean?)("active") = False, "(inactive) ", "") & CStr(item("title")))
                Next
                If selectId IsNot Nothing Then LstNews.SelectedIndex = _newsItems.FindIndex(Function(n) CStr(n("id")) = selectId)
                Return $"{_newsItems.Count} news item(s)"
            End Function)
    End Function

    Private Sub LstNews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstNews.SelectedIndexChanged
        If _newsItems Is Nothing OrElse LstNews.SelectedIndex < 0 OrElse LstNews.SelectedIndex >= _newsItems.Count Then Return
        Dim item = _newsItems(LstNews.SelectedIndex)
        _editingNewsId = CStr(item("id"))
        TxtNewsTitle.Text = CStr(item("title"))
        TxtNewsBody.Text = CStr(item("body"))
        Dim expires As DateTime
        DtpNewsExpires.Checked = DateTime.TryParse(CStr(item("expires_at")), expires)
        If DtpNewsExpires.Checked Then DtpNewsExpires.Value = expires
        ChkNewsActive.Checked = item.Value(Of Boolean?)("active") <> False
    End Sub

    Private Sub BtnNewNews_Click(sender As Object, e As EventArgs) Handles BtnNewNews.Click
        LstNews.ClearSelected()
        _editingNewsId = Nothing
        TxtNewsTitle.Clear()
        TxtNewsBody.Clear()
        DtpNewsExpires.Checked = False
        ChkNewsActive.Checked = True
        LblSaveNewsStatus.Text = "New item"
        TxtNewsTitle.Focus()
    End Sub

    Private Async Sub BtnSaveNews_Click(sender As Object, e As EventArgs) Handles BtnSaveNews.Click
        If TxtNewsTitle.Text.Trim() = "" Then
            LblSaveNewsStatus.Text = "A title is needed."
            Return
        End If
        Dim row As New JObject(
            New JProperty("title", TxtNewsTitle.Text.Trim()), New JProperty("body", TxtNewsBody.Text.Trim()),
            New JProperty("expires_at", If(DtpNewsExpires.Checked, DtpNewsExpires.Value.ToString("yyyy-MM-dd"), Nothing)),
            New JProperty("active", ChkNewsActive.Checked))
        Dim id = _editingNewsId
        Dim savedId As String = Nothing
        Await ChangeAsync(LblSaveNewsStatus,
            Async Function()
                savedId = Await SaveRowAsync("news", id, row)
                Return "Saved."
            End Function, Function() LoadNewsAsync(savedId))
    End Sub

    Private Async Sub BtnDeleteNews_Click(sender As Object, e As EventArgs) Handles BtnDeleteNews.Click
        Dim id = _editingNewsId
        If id Is Nothing Then Return
        _editingNewsId = Nothing
        Await ChangeAsync(LblSaveNewsStatus,
            Async Function()
                Await DeleteRowAsync("news", id)
                Return "Deleted."
            End Function, Function() LoadNewsAsync())
    End Sub

#End Region

#Region "Version and audit"

    Private Sub BtnUseBuildVersion_Click(sender As Object, e As EventArgs) Handles BtnUseBuildVersion.Click
        TxtAppVersion.Text = ClassAppVersion.GetInstalledVersion()
    End Sub

    ''' <summary>Saves the version record that the version check answers with.</summary>
    Private Async Sub BtnSaveVersion_Click(sender As Object, e As EventArgs) Handles BtnSaveVersion.Click
        Dim row As New JObject(
            New JProperty("app_version", TxtAppVersion.Text.Trim()), New JProperty("firmware_min_date", TxtFirmwareVersion.Text.Trim()),
            New JProperty("download_url", TxtDownloadUrl.Text.Trim()), New JProperty("firmware_update_url", TxtFirmwareUpdateUrl.Text.Trim()),
            New JProperty("release_notes", TxtReleaseNotes.Text.Trim()))
        Await RunAsync(LblVersionStatus,
            Async Function()
                Await SaveRowAsync("app_versions", Nothing, row)
                Return "Saved."
            End Function)
    End Sub

    Private Async Function LoadAuditAsync() As Task
        _auditLoaded = True
        Await RunAsync(LblAuditStatus,
            Async Function()
                Dim rows = Await GetRowsAsync("audit_log")
                Bind(DgvAudit, rows)
                Return $"{rows.Count} entries"
            End Function)
    End Function

    Private Async Sub BtnRefreshAudit_Click(sender As Object, e As EventArgs) Handles BtnRefreshAudit.Click
        Await LoadAuditAsync()
    End Sub

#End Region

End Class
End Namespace
