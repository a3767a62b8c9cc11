Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

''' <summary>
''' Guard for test hooks: a test may not touch a control the user cannot. A form's test hook is
''' expected to drive the surface with real control operations (press a button, type into a
''' textbox, pick a grid row), and such an operation is only valid on a control that is enabled,
''' visible, accepts the interaction and, when it takes input, is keyboard reachable.
'''
''' It knows only whether a control is enabled/visible/ReadOnly/TabStop-able, not which feature or
''' test is using it. Business preconditions (permissions, required selections) stay in the forms.
''' </summary>
Public NotInheritable Class UiInteractable

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Everything a user could not do to <paramref name="c"/> right now, as caller-readable reasons
    ''' (or empty when they could drive it).
    ''' </summary>
    ''' <param name="expectEntry">True when this call is feeding a control data (a textbox, a grid
    ''' waiting for the new row); false/omitted when the user is pressing, selecting, or toggling it.</param>
    Public Shared Function BlockedReasons(c As Control, Optional expectEntry As Boolean = False) As List(Of String)
        Dim reasons As New List(Of String)
        ' A missing control yields a single reason and stops, so nothing below dereferences it.
        If c Is Nothing Then
            reasons.Add("the control does not exist")
            Return reasons
        End If
        ' Enabled/Visible inherit down the parent chain — a disabled or hidden ancestor (a hidden
        ' detail pane, a disabled group box) greys the button itself. A control on a form never
        ' shown reads Visible = False, so a test shows its form (hidden) before driving it; the
        ' Form's own Visible is not checked.
        Dim node As Control = c
        ' Walks from the control itself up through every ancestor, adding one reason per blocked
        ' node. Because Enabled already reflects a disabled parent, a button inside a disabled
        ' panel reports both "disabled" and "disabled (via its parent ...)".
        Do While node IsNot Nothing
            If Not node.Enabled Then
                reasons.Add("disabled" & Via(node, c))
            End If
            If Not node.Visible AndAlso Not TypeOf node Is Form Then
                reasons.Add("not visible" & Via(node, c))
            End If
            node = node.Parent
        Loop
        ' ReadOnly rules out typing into a text box; on a grid it means no cell can be entered.
        Dim tb As TextBoxBase = TryCast(c, TextBoxBase)
        ' TextBoxBase covers both TextBox and RichTextBox. ReadOnly blocks them whatever
        ' expectEntry says, so even a press on a read-only box is refused.
        If tb IsNot Nothing AndAlso tb.ReadOnly Then
            reasons.Add("ReadOnly")
        End If
        Dim dgv As DataGridView = TryCast(c, DataGridView)
        If dgv IsNot Nothing Then
            ' A ReadOnly grid still allows a row to be picked, so ReadOnly counts against it only
            ' when data is being entered.
            If dgv.ReadOnly AndAlso expectEntry Then
                reasons.Add("the grid is ReadOnly")
            End If
            ' An empty grid still accepts data only on the new-row placeholder; with that off, no row
            ' is there to enter a cell on.
            If expectEntry AndAlso Not dgv.AllowUserToAddRows AndAlso dgv.Rows.Count = 0 Then
                reasons.Add("the grid has no row to enter data into (AllowUserToAddRows = False and no existing rows)")
            End If
        End If
        ' TabStop is the keyboard-reach criterion. Display elements such as labels carry
        ' TabStop = False on purpose, so this applies only to controls that take input.
        If TakesInput(c) AndAlso Not c.TabStop Then
            reasons.Add("TabStop = False (not keyboard reachable)")
        End If
        Return reasons
    End Function

    Public Shared Function Can(c As Control, Optional expectEntry As Boolean = False) As Boolean
        ' True exactly when BlockedReasons finds nothing.
        Return BlockedReasons(c, expectEntry).Count = 0
    End Function

    Public Shared Function Explain(c As Control, Optional expectEntry As Boolean = False) As String
        ' Reasons are joined with "; ", for example "disabled; ReadOnly". An interactable control
        ' gives an empty string.
        Return String.Join("; ", BlockedReasons(c, expectEntry).ToArray())
    End Function

    ''' <summary>A guard to open every test hook with. Throws, naming the hook and every reason the
    ''' user could not interact with the control, instead of silently doing nothing.</summary>
    Public Shared Sub Guard(c As Control, hookName As String, Optional expectEntry As Boolean = False)
        ' Reasons are gathered once. Either all of them are reported in one
        ' InvalidOperationException that names the hook, or the call returns with no effect.
        Dim reasons As List(Of String) = BlockedReasons(c, expectEntry)
        If reasons.Count > 0 Then
            Throw New InvalidOperationException("[WA-12] " & hookName & " drove a control the user cannot interact with: " &
                                                String.Join("; ", reasons.ToArray()) & ". A test may not touch a control the user cannot.")
        End If
    End Sub

    Private Shared Function TakesInput(c As Control) As Boolean
        ' Labels, panels and other display controls are not listed, so their TabStop is never
        ' checked. A Button is listed, so a button with TabStop off is blocked.
        Return TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox OrElse TypeOf c Is CheckBox OrElse
               TypeOf c Is RadioButton OrElse TypeOf c Is Button OrElse TypeOf c Is DataGridView OrElse
               TypeOf c Is ListBox OrElse TypeOf c Is DateTimePicker OrElse TypeOf c Is NumericUpDown
    End Function

    Private Shared Function Via(blame As Control, subject As Control) As String
        ' The control's own problems get no suffix. An ancestor is named by its Name, or by its
        ' type when it has none, so an unnamed panel gives " (via its parent Panel)".
        If blame Is subject Then
            Return ""
        End If
        Dim name As String = blame.Name
        If String.IsNullOrEmpty(name) Then
            name = blame.GetType().Name
        End If
        Return " (via its parent " & name & ")"
    End Function

End Class
