Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Base window for the app's forms. The constructor sets font, scaling and background. OnLoad
''' themes the controls, fixes a minimum size and restores saved geometry. OnFormClosing records
''' geometry. Restoring and recording happen only when IsPersistable allows.
''' </summary>
Public Class ThemedForm
    Inherits Form

    ''' <summary>
    ''' Save-on-close geometry persistence. OFF by default: the application's MDI
    ''' shell does NOT consume ConfigService.WindowStates, so when this base class
    ''' saved every settings-type child form's geometry on close there was no
    ''' reader -- stale bounds flashed out on the next open and the shell's own
    ''' child placement was overridden. The machinery (RestoreWindowState/
    ''' SaveWindowState/ApplyWindowState/ClampToVisible, with ApplyWindowState
    ''' Friend for tests) is retained but dormant; flip this on only once the shell
    ''' adopts persisted geometry and WindowStates has a live reader end to end.
    ''' </summary>
    Public Shared Property PersistenceEnabled As Boolean = False

    ''' <summary>
    ''' MyBase.New runs first, and a derived form's constructor body, including its
    ''' InitializeComponent, runs after this one. Any font or colour a subclass sets therefore
    ''' overrides these defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Font = UiTheme.BaseFont
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = UiTheme.Surface
    End Sub

    ''' <summary>
    ''' MyBase.OnLoad raises the Load event first. A subclass's Load handlers therefore run before
    ''' theming, the minimum-size rule and the geometry restore.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Any exception from UiTheme.Apply is swallowed, so the form still opens, only without the
        ' theme pass.
        Try
            UiTheme.Apply(Me)
        Catch
        End Try
        ' Only for resizable borders, an unset MinimumSize becomes the size at load. This runs
        ' before RestoreWindowState, so ApplyWindowState floors stored sizes at it. For example, a
        ' form loading at 800x600 with a stored width of 300 reopens 800 wide.
        If Me.FormBorderStyle = FormBorderStyle.Sizable OrElse
           Me.FormBorderStyle = FormBorderStyle.SizableToolWindow Then
            If Me.MinimumSize = Size.Empty Then Me.MinimumSize = Me.Size
        End If
        RestoreWindowState()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Geometry is saved before MyBase.OnFormClosing raises FormClosing. It is therefore
        ' written even when a handler then sets e.Cancel and the form stays open.
        SaveWindowState()
        MyBase.OnFormClosing(e)
    End Sub

    ' --- Window-state persistence (restore + save-on-close) ---------------------
    ' Writes to ConfigService.WindowStates keyed by the form's type name. Saved as
    ' "X,Y,Width,Height,Maximized" so a maximised window restores maximised at its
    ' last bounds -- the "reopens at the wrong size" fix: it lands exactly where the
    ' user left it instead of an oversized maximised default. Restored by setting
    ' Bounds directly (StartPosition = Manual) AFTER Load; for a sized dialog
    ' ShowDialog() centres an auto-sized form BEFORE Load fires (so bounds set in
    ' OnLoad are silently dropped), while an explicit Manual start position survives.

    ' Persist only real, sizeable top-level windows -- fixed-size forms keep their
    ' defaults.
    Private Function IsPersistable() As Boolean
        ' Both the shared flag and a resizable border are required. With PersistenceEnabled False,
        ' RestoreWindowState and SaveWindowState return at once.
        Return PersistenceEnabled AndAlso
               (Me.FormBorderStyle = FormBorderStyle.Sizable OrElse
                Me.FormBorderStyle = FormBorderStyle.SizableToolWindow)
    End Function

    ''' <summary>
    ''' Parse a stored "X,Y,Width,Height,Maximized" geometry and return the bounds
    ''' actually applied. The bounds are CLAMPED to the nearest visible working area
    ''' (so an off-screen / disconnected-monitor window is brought back on screen)
    ''' and the size floored at the form's MinimumSize (so a maximised form that
    ''' reports its tiny normal RestoreBounds can never re-open collapsed). Malformed
    ''' or empty input is a no-op returning the current Bounds. Friend so the test
    ''' suite exercises the real branch.
    ''' </summary>
    Friend Function ApplyWindowState(raw As String) As Rectangle
        ' Nothing is treated as an empty string, which splits into one element and so fails the
        ' five-field check. Any fields after the fifth are ignored.
        Dim p = (If(raw, "")).Split(","c)
        Dim x As Int32, y As Int32, w As Int32, h As Int32
        If p.Length < 5 OrElse
           Not Int32.TryParse(p(0), x) OrElse Not Int32.TryParse(p(1), y) OrElse
           Not Int32.TryParse(p(2), w) OrElse Not Int32.TryParse(p(3), h) Then
            Return Me.Bounds
        End If
        Dim maximized As Boolean
        ' The TryParse result is ignored, so an unparsable flag leaves maximized False. It accepts
        ' the True/False text that Boolean.ToString writes in SaveWindowState.
        Boolean.TryParse(p(4), maximized)
        w = Math.Max(w, Me.MinimumSize.Width)
        h = Math.Max(h, Me.MinimumSize.Height)
        Dim b = ClampToVisible(New Rectangle(x, y, w, h))
        Me.StartPosition = FormStartPosition.Manual
        Me.Bounds = b
        ' Bounds are set while the window is still normal and only then maximised. Un-maximising
        ' therefore returns the window to b.
        If maximized Then Me.WindowState = FormWindowState.Maximized
        Return b
    End Function

    ' Apply a previously persisted geometry. A no-op when nothing relevant is stored.
    Private Sub RestoreWindowState()
        If Not IsPersistable() Then Return
        Try
            Dim cfg = ConfigService.Load()
            Dim raw As String = Nothing
            ' Entries are keyed by GetType().Name, the same key SaveWindowState writes. A missing
            ' dictionary, missing key or empty value leaves the form untouched.
            If cfg.WindowStates IsNot Nothing AndAlso
               cfg.WindowStates.TryGetValue(Me.GetType().Name, raw) AndAlso Not String.IsNullOrEmpty(raw) Then
                ApplyWindowState(raw)
            End If
        Catch
            ' Restoring geometry is cosmetic -- never let it block the form from loading.
        End Try
    End Sub

    ' Record the form's current geometry for next launch.
    Private Sub SaveWindowState()
        If Not IsPersistable() Then Return
        Try
            ' Persist the RESTORE geometry (the normal, un-maximised size) so a
            ' maximised window restores maximised AND sanely, not as whatever odd
            ' size it happened to hold when closed.
            Dim b = If(Me.WindowState = FormWindowState.Normal, Me.Bounds, Me.RestoreBounds)
            Dim maximized As Boolean = (Me.WindowState = FormWindowState.Maximized)
            Dim raw = String.Join(",", {b.X.ToString(), b.Y.ToString(),
                                        b.Width.ToString(), b.Height.ToString(), maximized.ToString()})
            Dim cfg = ConfigService.Load()
            ' A config without a WindowStates dictionary gets one here. This form's entry is then
            ' overwritten, and the whole config is loaded and saved on each close.
            If cfg.WindowStates Is Nothing Then cfg.WindowStates = New Dictionary(Of String, String)()
            cfg.WindowStates(Me.GetType().Name) = raw
            ConfigService.Save(cfg)
        Catch
            ' Persisting geometry is cosmetic; a failed save must never block closing.
        End Try
    End Sub

    ' Clamp bounds r to the nearest visible working area: keep an overlapping screen
    ' as-is (size capped to that screen); otherwise re-centre on the primary screen.
    ' An off-screen or disconnected-monitor window is brought back on screen; a valid
    ' on-screen placement is left exactly where the user put it.
    Private Shared Function ClampToVisible(r As Rectangle) As Rectangle
        ' The first screen in Screen.AllScreens order whose working area overlaps r wins, and r is
        ' shrunk and shifted inside it. For example, working area (0,0,1920,1040) and r
        ' (1800,100,400,300) give w=400, h=300, x=Max(0,Min(1800,1520))=1520 and y=100.
        For Each s In Screen.AllScreens
            If s.WorkingArea.IntersectsWith(r) Then
                Dim wa = s.WorkingArea
                Dim w = Math.Min(r.Width, wa.Width)
                Dim h = Math.Min(r.Height, wa.Height)
                Dim x = Math.Max(wa.Left, Math.Min(r.X, wa.Right - w))
                Dim y = Math.Max(wa.Top, Math.Min(r.Y, wa.Bottom - h))
                Return New Rectangle(x, y, w, h)
            End If
        Next
        ' When no screen overlaps r, the window is centred on the primary working area with its
        ' size capped to it. For example, r (5000,5000,800,600) on a primary area (0,0,1920,1040)
        ' yields (560,220,800,600).
        Dim p = Screen.PrimaryScreen.WorkingArea
        Dim pw = Math.Min(r.Width, p.Width)
        Dim ph = Math.Min(r.Height, p.Height)
        Return New Rectangle(p.Left + Math.Max(0, (p.Width - pw) \ 2),
                             p.Top + Math.Max(0, (p.Height - ph) \ 2),
                             pw, ph)
    End Function

End Class
