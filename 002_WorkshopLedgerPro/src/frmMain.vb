Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Main navigation shell — the clean, welcoming workshop cockpit.
'''
''' Design ("Apple-style focus"): a calm window with a deep-blue left
''' rail that stays put, glyph navigation buttons down the rail
''' (Jobs / Customers &amp; Vehicles / Inventory / Billing / Reports), a small
''' search strip at the top, and a clean content area beside it that
''' shows a WELCOME screen of big, friendly <b>quick-action tiles</b>. Picking
''' a tile (or a rail button) opens the real module in front. Rail buttons and
''' tiles are gated through the <see cref="AccessGuard"/>; those beyond the
''' user's role are not shown.
'''
''' One jargon mapping for the workshop user is kept entirely in the UI layer
''' (the data model is unchanged): the <em>Payments</em> tile opens
''' <em>Invoices</em> (<see cref="HomeActions"/>).
'''
''' <see cref="ShowHome"/> swaps the content area back to the welcome screen
''' after a search.
''' </summary>
Partial Public Class frmMain
    Inherits ThemedForm

    ''' <summary>
    ''' The signed-in user; its UserId and FullName are passed to most forms opened from here, and
    ''' its FullName and RoleName are shown in the status bar.
    ''' </summary>
    Private ReadOnly _user As AppUser
    ''' <summary>
    ''' Decides in Load which rail groups and welcome tiles get created, and is handed on to every
    ''' module that is opened.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _provider As IDbProvider
    ' The active licence (may be Nothing) — used to describe the loaded licence.
    Private ReadOnly _licence As LicenseContext
    ''' <summary>
    ''' Only passed on to navigation factories through ShellNavContext; it is Nothing when the
    ''' constructor's optional argument is omitted.
    ''' </summary>
    Private ReadOnly _gate As Syrara.Licensing.FeatureGate

    ''' <summary>Set to <c>True</c> when the user chose "Log Out" rather than "Exit".</summary>
    Public Property LogoutRequested As Boolean

    ''' <summary>
    ''' The fixed layout is built at once, but the rail and tiles stay empty until Load runs (or
    ''' TestInit calls the Load handler), because they depend on the guard checks made there.
    ''' </summary>
    Public Sub New(user As AppUser, guard As AccessGuard, provider As IDbProvider, licence As LicenseContext,
                   Optional gate As Syrara.Licensing.FeatureGate = Nothing)
        _user = user
        _guard = guard
        _provider = provider
        _licence = licence
        _gate = gate
        BuildUi()
    End Sub

    ''' <summary>
    ''' Controls are added in reverse of their docking priority. WinForms lays out docked controls
    ''' from the last added to the first, so the status bar takes the bottom, the top bar the full
    ''' width above, the rail the left side between them, and the content pane fills what remains.
    ''' </summary>
    Private Sub BuildUi()
        Text = "WorkshopLedger Pro"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(960, 600)
        MinimumSize = New Size(760, 480)
        Font = UiTheme.BaseFont

        ' --- central content area ---
        _content = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(28, 22, 28, 28), .BackColor = UiTheme.Surface}

        ' --- welcome quick-action tiles (laid out once nav/ready) ---
        _homeTiles = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .BackColor = UiTheme.Surface,
            .Padding = New Padding(0, 14, 0, 0), .AutoScroll = True
        }

        ' Docked to the top at 42 pixels, above the tiles.
        _lblContent = New Label With {
            .AutoSize = False, .Dock = DockStyle.Top, .Height = 42,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = UiTheme.HeaderFont, .ForeColor = UiTheme.Ink,
            .Text = "Welcome — quick actions"
        }
        ' The Fill tiles panel goes in before the Top heading, so the heading is laid out first
        ' and the tiles take the space below it; ShowHome repeats this exact order.
        _content.Controls.Add(_homeTiles)
        _content.Controls.Add(_lblContent)
        Controls.Add(_content)

        ' --- deep-blue icon rail (left) ---
        _rail = New FlowLayoutPanel With {
            .Dock = DockStyle.Left, .Width = 208,
            .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
            .Padding = New Padding(14, 18, 14, 18), .BackColor = UiTheme.Accent
        }
        ' A padding of 14 on each side of the 208-pixel rail leaves exactly 180 pixels, the width
        ' of every nav and action button, so the buttons fit the rail's width.
        Controls.Add(_rail)

        ' --- top strip ---
        Dim topBar As New Panel With {.Dock = DockStyle.Top, .Height = 56, .BackColor = Color.FromArgb(25, 33, 46)}
        ' Docked right at 340 pixels: the text box spans 8 to 248 and the button 254 to 332, which
        ' leaves an 8-pixel margin at the right edge.
        Dim searchStrip As New Panel With {.Dock = DockStyle.Right, .Width = 340, .BackColor = Color.FromArgb(25, 33, 46)}

        _txtSearch = New TextBox With {
            .Location = New Point(8, 16), .Size = New Size(240, 26),
            .Font = New Font("Segoe UI", 10.5F)
        }
        ' Applied after the initializer, so this sets the final position: y 15 with height 26
        ' centres the box in the 56-pixel top bar (15 + 26 + 15).
        _txtSearch.SetBounds(8, 15, 240, 26)
        ' Pressing Enter in the box runs the same search as the button.
        AddHandler _txtSearch.KeyDown, AddressOf OnSearchKeyDown

        ' A y of 14 with a height of 28 likewise centres the button in the 56-pixel bar.
        Dim btnSearch As New Button With {
            .Text = "Search", .Location = New Point(254, 14), .Size = New Size(78, 28),
            .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)
        }
        btnSearch.FlatAppearance.BorderSize = 0
        AddHandler btnSearch.Click, Sub(s, e) RunSearch()

        searchStrip.Controls.AddRange(New Control() {_txtSearch, btnSearch})

        Dim lblBrand As New Label With {
            .Text = "  WorkshopLedger Pro", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 14.0F, FontStyle.Bold)
        }
        ' The Fill brand label goes in before the right-docked search strip, so the strip is laid
        ' out first and the label takes the remaining width on the left.
        topBar.Controls.Add(lblBrand)
        topBar.Controls.Add(searchStrip)
        Controls.Add(topBar)
        ' --- status bar ---
        _status = New StatusStrip()
        ' The provider name is read once here, and these status items are not refreshed later.
        _status.Items.Add(New ToolStripStatusLabel("Provider: " & _provider.ProviderName))
        _status.Items.Add(New ToolStripStatusLabel("  |  ") With {.Spring = False})
        _status.Items.Add(New ToolStripStatusLabel("User: " & _user.FullName & " (" & _user.RoleName & ")"))
        ' Right-aligned, clickable licence readout — always visible, opens Licence Info.
        Dim lblLicence As New ToolStripStatusLabel(LicenceCaption()) With {
            .Spring = True, .TextAlign = ContentAlignment.MiddleRight, .IsLink = True
        }
        ' Each click opens a new licence dialog with the current SqlitePath and disposes it when
        ' closed; because it calls ShowDialog directly, test capture through _showModal does not
        ' intercept it.
        AddHandler lblLicence.Click, Sub(s, e)
                                         Using frm As New frmLicenceInfo(_licence, _provider, Nothing, Nothing,
                                                                         SqlitePath(), Nothing)
                                             frm.ShowDialog(Me)
                                         End Using
                                     End Sub
        ' The label springs to take the spare width and right-aligns its text, so its caption sits
        ' against the fixed DB label at the far right.
        _status.Items.Add(lblLicence)
        _status.Items.Add(New ToolStripStatusLabel("DB: connected"))
        Controls.Add(_status)
    End Sub

    ''' <summary>
    ''' Runs on Load; builds the rail buttons and welcome tiles.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ----- nav rail (each housing group the user may open) -----
        For Each grp As ShellNavGroup In ShellNavigation.Groups()
            ' A group whose PermissionKey the guard rejects gets no rail button at all.
            If _guard.CanAccess(grp.PermissionKey) Then
                _rail.Controls.Add(MakeNavButton(grp))
            End If
        Next

        ' ----- welcome quick-action tiles -----
        For Each act In HomeActions()
            ' Documentation is the only AlwaysAllowed entry, so its empty key never reaches the
            ' guard; every other tile needs its key granted. Tiles appear in the order of
            ' HomeActions.
            If act.AlwaysAllowed OrElse _guard.CanAccess(act.Key) Then
                _homeTiles.Controls.Add(MakeActionTile(act.Label, act.Glyph, act.Run))
            End If
        Next

        ' ----- action entry points -----
        _rail.Controls.Add(MakeRailAction("Log Out", AddressOf OnLogOut))
        ' Log Out and Exit are added after the group loop, so in the top-down rail they always sit
        ' below every permitted group.
        _rail.Controls.Add(MakeRailAction("Exit", AddressOf OnExitApp))
    End Sub

    ''' <summary>A bold rail row of plain text (used for Log Out / Exit).</summary>
    Private Function MakeRailAction(text As String, handler As EventHandler) As Button
        ' Same 180-pixel width as the nav buttons but 42 high; the 12-pixel top margin separates
        ' each action from the row above it.
        Dim b As New Button With {
            .Text = "  " & text, .Width = 180, .Height = 42, .Margin = New Padding(0, 12, 0, 0),
            .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = UiTheme.AccentDark,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = UiTheme.RailFont,
            .Padding = New Padding(10, 0, 0, 0)
        }
        b.FlatAppearance.BorderSize = 0
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(30, 84, 152)
        AddHandler b.Click, handler
        Return b
    End Function

    ''' <summary>
    ''' Records the logout in the audit log when it can; any exception from the audit write is
    ''' swallowed, so an audit failure never stops the logout.
    ''' </summary>
    Private Sub OnLogOut(sender As Object, e As EventArgs)
        Try
            Call New AuditRepository(_provider).LogLogout(_user.UserId, _user.Username)
        Catch ex As Exception
        End Try
        ' The flag is set before Close, so whatever reads it after the form has closed can tell a
        ' logout from an exit.
        LogoutRequested = True
        Close()
    End Sub

    Private Sub OnExitApp(sender As Object, e As EventArgs)
        ' Only a Yes answer closes the window; No leaves the form open and the flag unchanged.
        If MessageBox.Show(Me, "Exit WorkshopLedger Pro?", "Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            LogoutRequested = False
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Maps a rail group title to the glyph drawn on its button. Titles must match these strings
    ''' exactly, and any other title gets the fallback glyph instead of failing.
    ''' </summary>
    Private Shared Function GlyphFor(title As String) As String
        Select Case title
            Case "Jobs" : Return ChrW(&HE821)
            Case "Customers & Vehicles" : Return ChrW(&HE716)
            Case "Inventory" : Return ChrW(&HE7B8)
            Case "Billing" : Return ChrW(&HE8C7)
            Case "Reports" : Return ChrW(&HE9D9)
            Case Else : Return ChrW(&HE713)
        End Select
    End Function

    ' --- licence readout -------------------------------------------------
    ''' <summary>Live caption for the status-bar licence button.</summary>
    Private Function LicenceCaption() As String
        ' Examples: no licence gives Licence: Demo; EditionCode PRO with LicenceType Annual gives
        ' Licence: PRO (Annual); both empty gives Licence: Licensed.
        If _licence Is Nothing Then Return "Licence: Demo"
        Dim edition As String = If(String.IsNullOrEmpty(_licence.EditionCode), "Licensed", _licence.EditionCode)
        Dim kind As String = If(String.IsNullOrEmpty(_licence.LicenceType), "", " (" & _licence.LicenceType & ")")
        Return "Licence: " & edition & kind
    End Function

    ' --- rail nav ----------------------------------------------------------
    ''' <summary>
    ''' One large, glyph-labelled navigation button on the rail. Clicking it
    ''' opens the group's work (a single form, or a flat picker of its items).
    ''' </summary>
    Private Function MakeNavButton(grp As ShellNavGroup) As Button
        Dim b As New Button With {
            .Text = "  " & grp.Title, .Width = 180, .Height = 50, .Margin = New Padding(0, 0, 0, 6),
            .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White,
            .BackColor = UiTheme.AccentDark, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = UiTheme.RailFont,
            .Image = UiTheme.GlyphImage(GlyphFor(grp.Title), 15, Color.White),
            .ImageAlign = ContentAlignment.MiddleLeft, .TextImageRelation = TextImageRelation.ImageBeforeText,
            .Padding = New Padding(10, 0, 0, 0)
        }
        b.FlatAppearance.BorderSize = 0
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(30, 84, 152)
        ' The handler closes over this button, so OpenGroup can place its picker beside the button
        ' that was clicked.
        AddHandler b.Click, Sub(s, e) OpenGroup(grp, b)
        Return b
    End Function

    ' --- welcome quick actions ----------------------------------------------
    ''' <summary>A big tile for a quick action on the welcome screen.</summary>
    Private Function MakeActionTile(title As String, glyph As String, onClick As Action) As Button
        Dim tile As New Button With {
            .Text = title, .Width = 168, .Height = 132, .Margin = New Padding(0, 0, 18, 18),
            .FlatStyle = FlatStyle.Flat, .BackColor = UiTheme.Surface,
            .ForeColor = UiTheme.Ink, .Font = UiTheme.TileFont,
            .TextAlign = ContentAlignment.BottomCenter,
            .Image = UiTheme.GlyphImage(glyph, 32, UiTheme.Accent),
            .ImageAlign = ContentAlignment.TopCenter, .TextImageRelation = TextImageRelation.ImageAboveText,
            .Padding = New Padding(0, 18, 0, 14)
        }
        tile.FlatAppearance.BorderColor = UiTheme.Line
        tile.FlatAppearance.BorderSize = 1
        tile.FlatAppearance.MouseOverBackColor = UiTheme.SurfaceAlt
        ' The action runs inside a Click handler, so PerformClick from TestClickHomeAction takes
        ' exactly the same path as a user's click.
        AddHandler tile.Click, Sub(s, e) onClick()
        Return tile
    End Function

    ''' <summary>
    ''' The welcome-screen quick-action list. Each entry has an access key (empty
    ''' key for entries that never need permission). The one jargon
    ''' mapping for the workshop user is applied here: the <i>Payments</i> tile
    ''' opens <i>Invoices</i>.
    ''' </summary>
    Private Function HomeActions() As List(Of HomeAction)
        ' A fresh list is built on every call. The lambdas read _provider, _user and _guard only
        ' when a tile is clicked, so each click constructs a new module form.
        Return New List(Of HomeAction) From {
            New HomeAction("New Job", ChrW(&HE821), "JobCards.Create", AddressOf OnNewJobFromHome),
            New HomeAction("Find Vehicle", ChrW(&HE716), "Vehicles.View",
                Sub() ShowForm(New frmCustomers(_provider, _user.UserId, _user.FullName, _guard))),
            New HomeAction("Today's Jobs", ChrW(&HE821), "JobCards.View",
                Sub() ShowForm(New frmJobs(_provider, _user, _guard, True))),
            New HomeAction("Payments", ChrW(&HE8C7), "Payments.Record",
                Sub() ShowForm(New frmInvoices(_provider, _guard, _user.UserId, _user.FullName))),
            New HomeAction("Inventory", ChrW(&HE7B8), "Inventory.View",
                Sub() ShowForm(New frmInventory(_provider, _guard, _user.UserId, _user.FullName))),
            New HomeAction("Part Sale", ChrW(&HE8C7), "Invoices.Create", AddressOf OnPartSaleFromHome),
            New HomeAction("Reports", ChrW(&HE9D9), "Reports.View",
                Sub() ShowForm(New frmReports(_provider, _guard))),
            New HomeAction("Documentation", ChrW(&HE8A5), "",
                Sub() ShowForm(New frmDocumentation(Nothing, Nothing)), AlwaysAllowed:=True)
        }
    End Function

    ''' <summary>
    ''' "New Job" tile: pick/add a customer + vehicle first, then start a
    ''' prefilled job — the most common workshop entry point.
    ''' </summary>
    Private Sub OnNewJobFromHome()
        ' The IDs are copied out inside the Using block because the picker is disposed before the
        ' job form opens.
        Dim cust As Long, veh As Long
        Using pick As New frmPickCustomerVehicle(_provider, _user.UserId, _user.FullName, False)
            ' Any result other than OK opens nothing. In capture mode ShowModal returns Cancel, so
            ' a test captures the picker itself and no job form is built.
            If ShowModal(pick) <> DialogResult.OK Then Return
            cust = pick.PickedCustomerId
            veh = pick.PickedVehicleId
        End Using
        ShowForm(New frmJobCardEdit(_provider, _user, 0, cust, veh, _guard))
    End Sub

    ''' <summary>
    ''' "Part Sale" tile: for a walk-in parts-only sale — pick/add a customer
    ''' (no vehicle needed), then open a fresh, unsaved invoice on that customer.
    ''' </summary>
    Private Sub OnPartSaleFromHome()
        Dim cust As Long
        ' The final argument is True here and False in OnNewJobFromHome, and only the customer ID
        ' is read afterwards.
        Using pick As New frmPickCustomerVehicle(_provider, _user.UserId, _user.FullName, True)
            If ShowModal(pick) <> DialogResult.OK Then Return
            cust = pick.PickedCustomerId
        End Using
        ' If the picker returns OK but the customer ID is 0, no invoice is opened.
        If cust <> 0 Then ShowForm(New frmInvoiceView(_provider, _guard, 0, cust, _user.UserId, _user.FullName))
    End Sub

    ' --- test hooks --------------------------------------------------------
    ' A headless test calls the Load handler directly through this hook.
    Friend Sub TestInit()
        ' Calling the handler directly fills the rail and tiles without showing the form. Each
        ' call appends another full set, so run it once and only on a form that does not also
        ' load.
        frmMain_Load(Nothing, EventArgs.Empty)
    End Sub

    ' The visible welcome quick-action tile labels.
    Friend ReadOnly Property TestHomeActionLabels As List(Of String)
        Get
            ' Labels come back in the order the tiles were added: HomeActions order, minus any
            ' entries the guard filtered out.
            Dim list As New List(Of String)
            For Each c As Control In _homeTiles.Controls
                list.Add(c.Text)
            Next
            Return list
        End Get
    End Property

    ' --- test-surface display capture ---------------------------------------
    ' Tests cannot spin a WinForms message pump, so a tile's show never blocks:
    ' _showModal, when set by TestCaptureShows(), simply records the Form that
    ' WOULD have been shown and returns Cancel (so the pick-then-open flow sees
    ' "no selection").  Production leaves _showModal Nothing, so the real
    ' ShowDialog still runs.  The recorded Form is a real, validatable instance —
    ' tests inspect the captured form's params (e.g. prefilled customer/vehicle),
    ' proving behaviour without any UI interaction.
    Private _testLastShown As Form
    ''' <summary>
    ''' Nothing in production. Once TestCaptureShows sets it, ShowModal hands every form to it
    ''' instead of calling ShowDialog.
    ''' </summary>
    Private _showModal As Func(Of Form, DialogResult)
    ' The picker menu from the last multi-item rail click; replaced on the next click.
    Private _groupMenu As ContextMenuStrip

    ' Each quick action is on the welcome screen.  Run performs the action;
    ' AlwaysAllowed flags entries (such as Documentation) that never route
    ' through the access guard.
    Private NotInheritable Class HomeAction
        Public ReadOnly Label As String
        Public ReadOnly Glyph As String
        ''' <summary>
        ''' Checked against the guard unless AlwaysAllowed is True.
        ''' </summary>
        Public ReadOnly Key As String
        ''' <summary>
        ''' Invoked by the tile's Click handler.
        ''' </summary>
        Public ReadOnly Run As Action
        Public ReadOnly AlwaysAllowed As Boolean

        Public Sub New(label As String, glyph As String, key As String,
                       run As Action, Optional alwaysAllowed As Boolean = False)
            Me.Label = label
            Me.Glyph = glyph
            Me.Key = key
            Me.Run = run
            Me.AlwaysAllowed = alwaysAllowed
        End Sub
    End Class

    Friend Sub TestCaptureShows()
        _showModal = Function(f As Form)
                         ' Only the most recent form is kept; each capture overwrites the one
                         ' before it.
                         _testLastShown = f
                         Return DialogResult.Cancel
                     End Function
    End Sub

    ' The Form captured by the last _showModal for a tile click (Nothing if none).
    Friend ReadOnly Property TestLastShownForm As Form
        Get
            Return _testLastShown
        End Get
    End Property

    ' Click the tile with the given title (invokes the tile's action exactly
    ' like the user; the Form is captured via _showModal).
    ' Returns True if the tile was found and clicked.
    Friend Function TestClickHomeAction(label As String) As Boolean
        ' Cleared first, so a click that shows no form leaves Nothing rather than an earlier
        ' capture.
        _testLastShown = Nothing
        For Each c As Control In _homeTiles.Controls
            ' Matches the tile text exactly and stops at the first match; a label the guard
            ' filtered out has no tile, so the function returns False.
            If c.Text = label Then
                CType(c, Button).PerformClick()
                Return True
            End If
        Next
        Return False
    End Function

    ' Opens a navigation group.  groups of one open their form directly; groups
    ' with several items show a flat picker next to the anchor button — more
    ' comfortable for one-hand stylus / touch use.
    Private Sub OpenGroup(grp As ShellNavGroup, anchor As Control)
        ' Shell navigation factories start modules through this context; nothing
        ' here enforces additional security.
        Dim ctx As New ShellNavContext(_provider, _user, _guard, SqlitePath(), _gate, _licence)
        ' The context is rebuilt on every click, so factories always receive the current
        ' SqlitePath.
        If grp.Items.Count = 1 Then
            ' A group with one item skips the picker and builds its form straight away.
            ShowForm(grp.Items(0).Factory(ctx))
            Return
        End If
        ' With several items, each menu entry builds its form only when it is chosen. A group with
        ' no items also lands here and shows an empty menu.
        If _groupMenu IsNot Nothing Then _groupMenu.Dispose()
        Dim menu As New ContextMenuStrip
        _groupMenu = menu
        For Each itm In grp.Items
            menu.Items.Add(itm.Label, Nothing, Sub(s, e) ShowForm(itm.Factory(ctx)))
        Next
        ' The point (anchor.Width, 0) is in the anchor's own coordinates, so the menu opens level
        ' with the button's top edge, just past its right edge.
        menu.Show(anchor, New Point(anchor.Width, 0))
    End Sub

    ' Run a form to completion, then dispose it.
    Private Sub ShowForm(f As Form)
        ' Disposal follows the return of ShowModal, whichever path ShowModal took.
        Using f
            ShowModal(f)
        End Using
    End Sub

    ''' <summary>
    ''' The single entry point for modal display, so tests can intercept it. The licence dialog and
    ''' the search-result editor call ShowDialog themselves and are not captured.
    ''' </summary>
    Private Function ShowModal(f As Form) As DialogResult
        If _showModal IsNot Nothing Then
            Return _showModal(f)
        End If
        Return f.ShowDialog(Me)
    End Function

    ''' <summary>The live SQLite file path, or Nothing when not using SQLite.</summary>
    Private Shared Function SqlitePath() As String
        ' The comparison ignores case, so sqlite or SQLITE in the config also counts as SQLite;
        ' any other provider yields Nothing.
        If Not String.Equals(Startup.Config.DatabaseProvider, "SQLite", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        ' An empty or missing configured path falls back to AppPaths.DefaultSqlitePath.
        Return If(String.IsNullOrEmpty(Startup.Config.SQLiteDatabasePath),
                  AppPaths.DefaultSqlitePath, Startup.Config.SQLiteDatabasePath)
    End Function

    ' --- search --------------------------------------------------------------
    Private Sub OnSearchKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the single-line TextBox as a
            ' character, so only the search runs.
            e.SuppressKeyPress = True
            RunSearch()
        End If
    End Sub

    Private Sub ShowHome()
        ' Clearing detaches and disposes the search grid and results bar. The tiles and heading are then re-added
        ' in the BuildUi order, so the heading docks on top and the tiles fill the space beneath.
        ClearContent()
        _content.Controls.Add(_homeTiles)
        _content.Controls.Add(_lblContent)
    End Sub

    Private Sub ClearContent()
        Dim old As New List(Of Control)
        For Each c As Control In _content.Controls
            If c IsNot _homeTiles AndAlso c IsNot _lblContent Then old.Add(c)
        Next
        _content.Controls.Clear()
        If old.Count = 0 Then Return
        Dim disposeOld As Action = Sub()
                                       For Each x In old
                                           x.Dispose()
                                       Next
                                   End Sub
        If IsHandleCreated Then BeginInvoke(disposeOld) Else disposeOld()
    End Sub

    Private Sub DisposeGroupMenu(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If _groupMenu IsNot Nothing Then
            _groupMenu.Dispose()
            _groupMenu = Nothing
        End If
    End Sub

    Private Sub RunSearch()
        Dim term = _txtSearch.Text.Trim()
        ' A blank or whitespace-only term does nothing and leaves the current content in place.
        If term.Length = 0 Then Return
        Dim hits = New SearchService(_provider).Search(term)

        ' Results replace the whole content pane, and ShowHome, reached through Close or Escape,
        ' puts the welcome screen back.
        ClearContent()
        Dim grid As New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' CustomerId stays in the table so a double-click can find the customer, even though the
        ' column is hidden from view.
        Dim tbl As New DataTable()
        tbl.Columns.Add("CustomerId", GetType(Long))
        tbl.Columns.Add("Kind", GetType(String))
        tbl.Columns.Add("Result", GetType(String))
        tbl.Columns.Add("Detail", GetType(String))
        For Each h In hits
            tbl.Rows.Add(h.CustomerId, h.Kind, h.Title, h.Subtitle)
        Next
        grid.DataSource = tbl
        ' Hidden only after binding, because the grid generates its columns when DataSource is
        ' set.
        If grid.Columns.Contains("CustomerId") Then grid.Columns("CustomerId").Visible = False
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex < 0 OrElse grid.CurrentRow Is Nothing Then Return
                                             Dim cidObj = grid.CurrentRow.Cells("CustomerId").Value
                                             ' Rows without a customer ID, which are stored as
                                             ' DBNull, are ignored, so only customer-linked hits
                                             ' open the customer editor.
                                             If cidObj Is Nothing OrElse Convert.IsDBNull(cidObj) Then Return
                                             Using frm As New frmCustomerEdit(_provider, Convert.ToInt64(cidObj), _user.UserId, _user.FullName)
                                                 frm.ShowDialog(Me)
                                             End Using
                                         End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     ' Escape works only while the grid has focus, which is why
                                     ' focus moves to the grid at the end.
                                     If e.KeyCode = Keys.Escape Then ShowHome()
                                 End Sub
        Dim resultsBar As New Panel With {.Dock = DockStyle.Top, .Height = 32, .BackColor = UiTheme.Surface}
        ' For 3 hits on ford, the hint reads 3 result(s) for "ford", with the term wrapped in
        ' double quotes.
        Dim lblHint As New Label With {.Dock = DockStyle.Fill, .Text = "  " & hits.Count & " result(s) for " & Chr(34) & term & Chr(34), .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        AddHandler lblHint.Disposed, Sub(s, e) lblHint.Font.Dispose()
        Dim btnClose As New Button With {.Text = "✕ Close", .Dock = DockStyle.Right, .Width = 90}
        AddHandler btnClose.Click, Sub(s, e)
                                       ShowHome()
                                   End Sub
        resultsBar.Controls.Add(lblHint)
        resultsBar.Controls.Add(btnClose)
        ' The Fill grid goes in before the Top results bar, so the bar docks first and the grid
        ' takes the rest.
        _content.Controls.Add(grid)
        _content.Controls.Add(resultsBar)
        grid.Focus()
    End Sub
End Class

    ''' <summary>
    ''' The bundle handed to every ShellNavItem factory, rebuilt by OpenGroup on each click. Gate
    ''' and Licence may be Nothing, so factories must allow for that.
    ''' </summary>
    Public NotInheritable Class ShellNavContext
        Public ReadOnly Provider As IDbProvider
        Public ReadOnly User As AppUser
        Public ReadOnly Guard As AccessGuard
        ''' <summary>Live SQLite DB file path, or Nothing when not using SQLite.</summary>
        Public ReadOnly SqlitePath As String
        ''' <summary>Live feature gate (may be Nothing).</summary>
        Public ReadOnly Gate as Syrara.Licensing.FeatureGate
        ''' <summary>The active licence (may be Nothing).</summary>
        Public ReadOnly Licence as Syrara.Licensing.LicenseContext

        Public Sub New(provider As IDbProvider, user As AppUser,
                       guard As AccessGuard, sqlitePath As String,
                       Optional gate as Syrara.Licensing.FeatureGate = Nothing,
                       Optional licence as Syrara.Licensing.LicenseContext = Nothing)
            Me.Provider = provider
            Me.User = user
            Me.Guard = guard
            Me.SqlitePath = sqlitePath
            Me.Gate = gate
            Me.Licence = licence
        End Sub
    End Class

    ''' <summary>
    ''' One entry in a nav rail group: its label, its access-gate keys, and a
    ''' factory that builds the form so only the one the user opens is
    ''' constructed.
    ''' </summary>
    Public NotInheritable Class ShellNavItem
        Public ReadOnly Label As String
        ''' <summary>
        ''' Access-gate keys for this item.
        ''' </summary>
        Public ReadOnly GateKeys As String()
        ''' <summary>
        ''' Called only when the user opens the item, so the module form is built on demand and then
        ''' disposed by ShowForm.
        ''' </summary>
        Public ReadOnly Factory As Func(Of ShellNavContext, Form)
        Public Sub New(label As String, gateKeys As String(), factory As Func(Of ShellNavContext, Form))
            Me.Label = label : Me.GateKeys = gateKeys : Me.Factory = factory
        End Sub
    End Class

    ''' <summary>
    ''' One rail group: a title, the access key that shows it on the rail, and
    ''' its items.  One item opens directly; several open a flat picker.
    ''' </summary>
    Public NotInheritable Class ShellNavGroup
        ''' <summary>
        ''' PermissionKey is what Load checks to decide whether the group gets a rail button; Title
        ''' also selects the glyph in GlyphFor.
        ''' </summary>
        Public ReadOnly Title As String, PermissionKey As String
        Public ReadOnly Items As List(Of ShellNavItem)
        Public Sub New(title As String, permissionKey As String, items As ShellNavItem())
            Me.Title = title : Me.PermissionKey = permissionKey
            ' The items array is copied into a new list, so later changes to the array that was
            ' passed in do not affect the group.
            Me.Items = New List(Of ShellNavItem)(items)
        End Sub
    End Class
